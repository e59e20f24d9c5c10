' Imports supplier debit notes from Excel files in the import folder, one document per distinct
' AcSupDebitNoteMID, then saves and posts each new one. DoSyncData checks each file's columns
' against the list from DoInit_ExpectedColumnList, splits the rows by document, and passes each
' document's header and line tables to DoCalculate, which checks tax codes and amounts and builds
' the AcSupDebitNoteM and AcSupDebitNoteD objects. DoSaveToDatabase inserts them in one
' transaction, and DoPostingTransaction posts them on a separate connection. DoCalculate reports a
' rejected document through the shared isHasError and ErrorMsg fields, which DoSyncData reads and
' resets after each call.
Imports ValbeRo.EldeNix.DynaMod.Models
Imports FlexCel.Core
Imports SmartEInvoiceRestClient
Imports System.Data.SqlClient
Imports System.IO

Public Class SmartIntegrationTaskRun_BRAVATEC_IMPORT_SUP_DEBIT_NOTE : Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced at the start of DoSyncData by a connection on the task's connection string, before
    ''' anything reads from it. The company setting, the AcSupplier object and DoCalculate's
    ''' currency and tax lookups all use that instance. The data adapters in DoCalculate open it for
    ''' each Fill when it is closed and close it again afterwards, so nothing here keeps it open
    ''' between documents.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection()
    ''' <summary>
    ''' Filled by DoInit_ExpectedColumnList at the start of each run and read by
    ''' IsValidExcelColumns. The header and line column arrays in DoSyncData pass their names to
    ''' ToTable, so each name they use must also be in this list, or a file that lacks it would
    ''' reach ToTable instead of going to Error.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Set by DoCalculate when a document fails a check or a value conversion, and cleared by
    ''' DoSyncData once it has logged ErrorMsg. DoSyncData tests this field before it looks at the
    ''' return value, so a rejected document is handled as a file error and does not abort the run.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Message that goes with isHasError. DoSyncData writes it to the task log and to SyncErrorLog,
    ''' prefixed with the document number, and then resets it to empty.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Marks the current file for the Error folder once DoCalculate rejects any of its documents.
    ''' The other documents in that file are still processed. The flag is read only after the file's
    ''' last document and reset once the file has been moved.
    ''' </summary>
    Private isMoveToError As Boolean = False

    ''' <summary>
    ''' Adds nothing to the base implementation; the trigger method is passed straight through.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Sets this task's own entry of the base class's task enumeration when the object is created.
    ''' </summary>
    Public Sub New()
        MyBase.New
        Me.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.BRAVATEC_IMPORT_SUP_DEBIT_NOTE
    End Sub

    ''' <summary>
    ''' Runs one import pass over every matching file. For each file it imports the workbook,
    ''' rejects the file if columns are missing, and then builds, saves and posts each document
    ''' whose number is not yet in the database. A document rejected by DoCalculate sends the whole
    ''' file to Error after its last document. A failed save or post, or any other unexpected
    ''' exception, ends the whole run through the outer Catch and leaves the current file in the
    ''' import folder.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' The three shared flags are reset at the start of each pass. A run that ended in the
        ' outer Catch can leave isMoveToError set, and this stops such a value from reaching the
        ' first file of the next run.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim dtNow As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim postedRowCount As Integer = 0
        Dim msgPrefix As String = String.Empty

        ' Must run before any file is checked. It clears and refills the list, so a second run on
        ' the same object does not add the same names again.
        DoInit_ExpectedColumnList()

        ' A new connection object for each run replaces the field. It has to exist before the
        ' company setting below and DoCalculate use it.
        Me.myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        ' Loaded once per run and passed into every DoCalculate call. It supplies the location,
        ' the account numbers, the department and job, and the buyer-side e-invoice details of
        ' each document built in this run.
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Created once per run. DoCalculate reads only its EInvoiceVersion, which it copies onto
        ' each header.
        Dim EInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            ' Kept for the whole run, not reset per file. Once True, the run ends as Failed.
            Dim isHasDuplicate As Boolean = False

            Dim myManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim CountFile As Integer = 0
            Dim TotalFiles As Integer = 0

            With Me
                Dim vFilePath = ImportPath
                Dim vFileFormat = FileFormatFileName

                ' Error and Processed are subfolders of the import folder. Each is created the
                ' first time a file is moved there.
                Dim vErrorPath = Path.Combine(vFilePath, "Error")

                Dim vProcessPath = Path.Combine(vFilePath, "Processed")

                ' Takes only files directly in the import folder that match the configured file
                ' name pattern. Because the search is top-directory only, files already moved into
                ' the Error and Processed subfolders are not picked up again.
                Dim vFiles = Directory.GetFiles(vFilePath, vFileFormat, SearchOption.TopDirectoryOnly)

                ' Sorting the names fixes the processing order, so the file whose name sorts first
                ' is imported first. If a document number appears in two files, the earlier file
                ' builds it and the later file meets it at the existence check.
                Array.Sort(vFiles)
                TotalFiles = vFiles.Length

                ' The progress bar counts files, not documents. With 3 files, Maximum is 3 and
                ' each pass of the loop moves it one step.
                pbarMaster.Properties.Maximum = TotalFiles
                pbarMaster.Position = 0
                For Each vFile In vFiles
                    ' Set back to Success for each file, but the final status is decided after the
                    ' loop from isHasDuplicate. This value therefore matters only while the loop
                    ' is still running.
                    SyncStatus = SyncStatusEnum.Success
                    ' Per-file flag. Its only effect is to keep the file in the import folder
                    ' after its copy to Processed.
                    Dim isFileHasDuplicate As Boolean = False
                    CountFile += 1
                    postedRowCount += 1
                    ' Counts use the n0 format, so the file number and total show thousand
                    ' separators, for example 1,200 of 1,500 files.
                    lblProgress.Text = $"Processing file: {vFile} [{CountFile.ToString("n0")}/{TotalFiles.ToString("n0")} files]"
                    DoAddLog(lblProgress.Text)
                    pbarMaster.Position += 1
                    ' DoEvents lets the form redraw the progress label and process pending
                    ' messages during this long loop. It follows most log steps below for the same
                    ' reason.
                    Application.DoEvents()

                    Dim myStringBuilder As New System.Text.StringBuilder
                    Dim myExcel As New SmartExcelLib
                    ' The workbook is read in full. From here on only the first table of
                    ' DatasetForProcessing is used: the column check, the document list and both
                    ' DataViews all read Tables(0).
                    myExcel.DoImportFile(vFile, True)
                    Dim myDs = myExcel.DatasetForProcessing
                    Dim myColumnsNotFound As New List(Of String)

                    ' A file missing any expected column is moved to Error before any of its
                    ' documents is read. The run is marked as failed through isHasDuplicate.
                    If Not IsValidExcelColumns(myDs, myColumnsNotFound) Then
                        myStringBuilder.AppendLine()
                        myStringBuilder.AppendLine($"Invalid File Format: {vFile}{vbCrLf}Columns must exists for:")
                        ' SyncErrorLog collects messages for the whole run. Entries added here
                        ' stay even if the run later ends in the outer Catch.
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine($"Invalid File Format: {vFile}{vbCrLf}Columns must exists for:")

                        For Each col In myColumnsNotFound
                            myStringBuilder.AppendLine($"{col}")
                            SyncErrorLog.AppendLine($"{col}")
                        Next
                        DoAddLog(myStringBuilder.ToString)

                        If Not Directory.Exists(vErrorPath) Then
                            Directory.CreateDirectory(vErrorPath)
                        End If

                        ' Copy with overwrite followed by delete acts as a move that replaces any
                        ' earlier file of the same name in Error. If the delete fails, the copy
                        ' stays in Error, the original stays in the import folder, and it is read
                        ' again on the next run.
                        Try
                            File.Copy(vFile, Path.Combine(vErrorPath, Path.GetFileName(vFile)), True)
                            File.Delete(vFile)
                        Catch ex As Exception
                            SyncErrorLog.AppendLine($"Failed to move file to {vErrorPath}. {ex.Message}")
                        End Try
                        isHasDuplicate = True
                        ' Skips to the next file; nothing from this file reaches the database.
                        Continue For
                    End If

                    ' Field(Of String) reads each document number as text. A column whose cells
                    ' hold non-text values makes it throw, and that ends the run through the outer
                    ' Catch. Distinct then yields each number once: rows carrying A, B, A, C give
                    ' three documents, A, B and C.
                    Dim myListOfSupDebitNoteMID = (From row As DataRow In myDs.Tables(0).Rows
                                                   Select row.Field(Of String)("AcSupDebitNoteMID")).Distinct.ToList
                    Dim TotDocCounter As Integer = 0
                    ' Used only for the progress text of each document.
                    Dim EndLoopDoc As Integer = myListOfSupDebitNoteMID.Count

                    For Each currentSupDebitNoteMID In myListOfSupDebitNoteMID
                        TotDocCounter += 1
                        lblProgress.Text = $"Processing document: {currentSupDebitNoteMID} [{TotDocCounter.ToString("n0")}/{EndLoopDoc.ToString("n0")} documents]"
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        ' Only numbers for which this lookup returns False are built. The others
                        ' are logged as existing and skipped, without changing any status flag.
                        If SmartIntegrationLib.IsExists_AcSupDebitNoteMID(currentSupDebitNoteMID, Me.myDBConnection) = False Then
                            DoAddLog($"Creating New Document: {currentSupDebitNoteMID}")
                            Application.DoEvents()

                            ' A view over the whole first table; the filter set below limits it to
                            ' the current document's rows.
                            Dim dvExcel As New DataView(myDs.Tables(0))
                            ' The filter text comes from SymeTra. The same script is reused
                            ' for the line view below, so header and lines always select the same
                            ' rows.
                            Dim myCommand As New SymeTra("[AcSupDebitNoteMID] = @DocumentNumber#s")
                            myCommand.SetParameter("DocumentNumber", currentSupDebitNoteMID, True)
                            dvExcel.RowFilter = myCommand.GenerateScript
                            ' ToTable with distinct set to False keeps one row per Excel line; the
                            ' grouping below reduces them. ToTable throws when a listed column is
                            ' absent; every one of them is in FExpectedColumnList, so a file
                            ' without one has already gone to Error.
                            Dim myColumns1 As String() = {"AcSupDebitNoteMID", "DocumentDate", "TaxType", "MatchDocumentNo", "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID", "EInvoiceRegName_Supplier", "EInvoiceRegTIN_Supplier", "EInvoiceRegNumber_Supplier", "EInvoiceSupplierRegType", "EInvoiceRegSSTNumber_Supplier",
                            "EInvoiceRegEmail_Supplier", "EInvoiceAddressLine0_Supplier", "EInvoiceAddressLine1_Supplier", "EInvoiceAddressLine2_Supplier", "EInvoiceAddressPostalZone_Supplier", "EInvoiceAddressCityName_Supplier", "AcEInvoiceAddressStateID_Supplier", "AcEInvoiceAddressCountryID_Supplier", "EInvoiceRegContactNumber_Supplier", "CurrencyCode", "CurrencyRate"}
                            Dim dtHeader As DataTable = dvExcel.ToTable(False, myColumns1)

                            ' Groups the document's lines on these three fields only. All lines
                            ' of one document must agree on AcSupDebitNoteMID, DocumentDate and
                            ' MatchDocumentNo. If two lines carry different dates, two groups
                            ' result and the document is skipped below. TaxType, supplier, address
                            ' and currency fields are not keys, so First takes them from the first
                            ' line of each group.
                            Dim groupedHeaders = dtHeader.AsEnumerable().GroupBy(Function(row) New With {
                                Key .AcSupDebitNoteMID = row("AcSupDebitNoteMID"),
                                Key .DocumentDate = row("DocumentDate"),
                                Key .MatchDocumentNo = row("MatchDocumentNo")
                            }).Select(Function(grp) grp.First())

                            ' dtHeader now has one row for each distinct combination of the three
                            ' keys. For a document whose lines all agree, that is exactly one row.
                            dtHeader = groupedHeaders.CopyToDataTable()

                            ' Example: document X has three lines, two carrying one date and the
                            ' third a different date. This gives two groups, so X is skipped. The
                            ' other documents of the file go on, and the file later goes to
                            ' Processed but also stays in the import folder.
                            If dtHeader.Rows.Count > 1 Then
                                DoAddLog("----------------------------------------------------------------------------------------------------")
                                DoAddLog($"Record skipped due to Duplicate AcSupDebitNoteMID within the Excel: {currentSupDebitNoteMID}")
                                DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                                Application.DoEvents()

                                ' Both flags are set. The run-wide flag fails the final status,
                                ' and the file flag keeps the file in the import folder after its
                                ' copy to Processed.
                                isHasDuplicate = True
                                isFileHasDuplicate = True

                            Else
                                ' On this branch dtHeader has exactly one row, so this loop body
                                ' runs once per document.
                                For Each dtRow As DataRow In dtHeader.Rows
                                    ' The values logged in this block are the raw header cells and
                                    ' fixed placeholders. DoCalculate sets its own values and
                                    ' takes the location from the company setting, not the NA
                                    ' shown here.
                                    Dim DocumentDate As String = dtRow("DocumentDate").ToString
                                    Dim AcSupplierID As String = "SUPPLIER"
                                    Dim AcLocationID As String = "NA"
                                    Dim AcTermID As String = "CASH"
                                    Dim DocumentReference As String = String.Empty
                                    Dim DocumentRemark As String = String.Empty
                                    Dim MatchDocumentNo As String = dtRow("MatchDocumentNo").ToString
                                    DoAddLog($"Document Date: {DocumentDate}")
                                    DoAddLog($"Supplier ID : {AcSupplierID}")
                                    DoAddLog($"Salesman ID : {AcLocationID}")
                                    DoAddLog($"AcTerm ID : {AcTermID}")
                                    DoAddLog($"Document Reference : {DocumentReference}")
                                    DoAddLog($"Document Remark : {DocumentRemark}")
                                    DoAddLog($"Match Document No : {MatchDocumentNo}")
                                    Application.DoEvents()

                                    ' A second view with the same filter, reduced to the line
                                    ' columns. It keeps every Excel row of the document, one row
                                    ' per line.
                                    Dim dvExcelD As New DataView(myDs.Tables(0))
                                    dvExcelD.RowFilter = myCommand.GenerateScript
                                    Dim myColumns As String() = {"ItemRemark1", "ItemQuantity", "ItemUnitPrice", "ItemDiscountAmount", "TaxType", "ItemTaxAmount", "AcEInvoiceItemClassificationID", "MatchDocumentNo", "AcEInvoiceItemTaxTypeID", "ItemGrossTotal", "ItemTotalPrice"}
                                    ' dt is passed to DoCalculate as the line table. The order of
                                    ' its rows sets ItemNo 1, 2, 3 and so on.
                                    Dim dt As DataTable = dvExcelD.ToTable(False, myColumns)

                                    Dim ItemNo As Integer = 0
                                    ' Logging only; the numbers are parsed again in DoCalculate. A
                                    ' cell that is not numeric makes Convert.ToDecimal throw here;
                                    ' its message is logged, and DoCalculate fails the document on
                                    ' the same value.
                                    For Each dtRowD As DataRow In dt.Rows
                                        ItemNo += 1
                                        ' Stock and UOM are empty for every line of this import. A
                                        ' line carries only a remark, amounts and tax codes, and
                                        ' DoCalculate also stores empty stock and UOM IDs.
                                        Dim Stock As String = String.Empty
                                        Dim UOM As String = String.Empty
                                        Dim ItemRemark1 As String = dtRowD("ItemRemark1").ToString
                                        ' foc receives the ItemQuantity cell. It is shown in the
                                        ' log below as the quantity.
                                        Dim foc As Decimal = 0
                                        Dim price As Decimal = 0
                                        Dim Discount As Decimal = 0
                                        Dim TaxType As String = dtRowD("TaxType").ToString
                                        Dim TaxAmt As Decimal = 0
                                        Dim Classification As String = dtRowD("AcEInvoiceItemClassificationID").ToString

                                        Try
                                        ' An empty cell leaves the value at 0. A DBNull cell also
                                        ' counts as empty, because its ToString is an empty
                                        ' string.
                                        If Not String.IsNullOrEmpty(dtRowD("ItemTaxAmount").ToString) Then
                                            ' Convert.ToDecimal keeps a numeric cell's value and
                                            ' parses a text cell with the current culture.
                                            TaxAmt = Convert.ToDecimal(dtRowD("ItemTaxAmount"))
                                        End If

                                        If Not String.IsNullOrEmpty(dtRowD("ItemQuantity").ToString) Then
                                            foc = Convert.ToDecimal(dtRowD("ItemQuantity"))
                                        End If

                                        If Not String.IsNullOrEmpty(dtRowD("ItemUnitPrice").ToString) Then
                                            price = Convert.ToDecimal(dtRowD("ItemUnitPrice"))
                                        End If

                                        If Not String.IsNullOrEmpty(dtRowD("ItemDiscountAmount").ToString) Then
                                            Discount = Convert.ToDecimal(dtRowD("ItemDiscountAmount"))
                                        End If
                                        Catch exLog As Exception
                                            ' All four conversions share one Try, so only the
                                            ' first bad value of a line is logged. The fields
                                            ' after it stay 0 in the log output that follows.
                                            DoAddLog(exLog.Message)
                                        End Try

                                        DoAddLog($"   Item No: {ItemNo.ToString}")
                                        DoAddLog($"   Stock ID: {Stock}")
                                        DoAddLog($"   UOM ID: {UOM}")
                                        DoAddLog($"   Item Remark 1 : {ItemRemark1}")
                                        ' The quantity is logged with no decimals, so 2.4 shows as
                                        ' 2 here while 2.4 is used in the amounts. Prices,
                                        ' discount and tax are shown to two places.
                                        DoAddLog($"   Quantity : {foc.ToString("N0")}")
                                        DoAddLog($"   Unit Price : {price.ToString("N2")}")
                                        DoAddLog($"   Discount : {Discount.ToString("N2")}")
                                        DoAddLog($"   Tax : {TaxType}")
                                        DoAddLog($"   TaxAmt : {TaxAmt.ToString("N2")}")
                                        DoAddLog($"   Classification : {Classification}")
                                        Application.DoEvents()
                                    Next

                                    Dim mySupDebitNoteM As New AcSupDebitNoteM
                                    Dim mySupDebitNoteD As New List(Of AcSupDebitNoteD)

                                    Dim isSuccess As Boolean = False
                                    Dim myError As String = String.Empty
                                    ' DoCalculate fills the two ByRef objects only after every
                                    ' line of the document has passed. On a rejection they keep
                                    ' the empty instances created just above, and they are not
                                    ' used.
                                    isSuccess = DoCalculate(dtHeader, dt, mySupDebitNoteM, mySupDebitNoteD, myCompanySetting, EInvoiceApiClient, myError)

                                    ' Tested before isSuccess because a rejected document also
                                    ' returns False. This branch has to take it first, or the
                                    ' Throw below would end the whole run.
                                    If isHasError Then
                                        DoAddLog("----------------------------------------------------------------------------------------------------")
                                        DoAddLog(ErrorMsg)
                                        SyncErrorLog.AppendLine($"{currentSupDebitNoteMID}: {ErrorMsg}")
                                        ' A rejected document also fails the run's final status,
                                        ' through the same flag that duplicates and missing
                                        ' columns set.
                                        isHasDuplicate = True
                                        DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                                        ' Clearing both fields before the next document stops one
                                        ' rejection from being reported again for every later
                                        ' document of the file.
                                        isHasError = False
                                        ErrorMsg = ""
                                        isMoveToError = True

                                        ' Exit For leaves only the header loop, which has one row.
                                        ' The loop over document numbers continues, so later valid
                                        ' documents of the same file are still saved and posted
                                        ' before the file goes to Error.
                                        Exit For
                                    End If

                                    ' Any exception text from DoCalculate aborts the whole run
                                    ' through the outer Catch. A date or amount that does not
                                    ' convert took the isHasError path above.
                                    If isSuccess = False Then Throw New Exception(myError)

                                    ' From here on a failure no longer goes to the Error folder:
                                    ' save and posting errors are thrown and end the run.
                                    lblProgress.Text = $"Saving document: {currentSupDebitNoteMID}..."
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim myMessage As String = String.Empty
                                    ' A failed save throws with the save's message. The outer
                                    ' Catch records it in SyncErrorLog, and the current file stays
                                    ' in the import folder.
                                    If DoSaveToDatabase(mySupDebitNoteM, mySupDebitNoteD, myMessage, dtHeader) = False Then Throw New Exception(myMessage)

                                    lblProgress.Text = $"Posting document: {currentSupDebitNoteMID}..."
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim myPostMessage As String = String.Empty
                                    ' DoPostingTransaction runs on a new connection after the save
                                    ' has committed. A posting failure therefore ends the run with
                                    ' this document already saved but not posted.
                                    If DoPostingTransaction(mySupDebitNoteM, myPostMessage) = False Then Throw New Exception(myPostMessage)

                                Next
                            End If
                        Else
                            ' Skipping an existing document leaves every flag unchanged. A file
                            ' whose documents all exist already goes to Processed, and the run can
                            ' still end as Success.
                            DoAddLog($"Record skipped due to Document already exists: {currentSupDebitNoteMID}")
                            Application.DoEvents()
                        End If
                    Next

                    ' Decided once per file, after all its documents. One rejection anywhere sends
                    ' the whole file to Error, even though the file's other documents may have
                    ' been saved, and it also decides over a skipped duplicate, so such a file
                    ' leaves the import folder.
                    If isMoveToError Then
                        If Not Directory.Exists(vErrorPath) Then
                            Directory.CreateDirectory(vErrorPath)
                        End If

                        Try
                            ' Same copy-then-delete move as for a file with missing columns; a
                            ' file of the same name already in Error is overwritten.
                            File.Copy(vFile, Path.Combine(vErrorPath, Path.GetFileName(vFile)), True)
                            File.Delete(vFile)
                        Catch ex As Exception
                            SyncErrorLog.AppendLine($"Failed to move file to {vErrorPath}. {ex.Message}")
                        End Try

                        ' Cleared so the next file starts clean. The per-document isHasError was
                        ' already cleared when the rejection was logged.
                        isMoveToError = False

                    Else
                        ' Reached by every file with no rejected document, including files in
                        ' which a document was skipped as a duplicate or as existing.
                        If Not Directory.Exists(vProcessPath) Then
                            Directory.CreateDirectory(vProcessPath)
                        End If

                        Try
                            ' Overwrites any file of the same name already in Processed.
                            File.Copy(vFile, Path.Combine(vProcessPath, Path.GetFileName(vFile)), True)
                            ' Delete is skipped when a duplicate was seen in this file. The file
                            ' then stays in the import folder as well as in Processed, and it is
                            ' read again on the next run. On that run its saved documents are
                            ' skipped as existing and the conflicting ones are skipped again.
                            If Not isFileHasDuplicate Then
                                ' Runs only for files without a duplicate. Those with one are
                                ' copied but left in place, and the existing comment above
                                ' describes what happens to them on the next run.
                                File.Delete(vFile)
                            End If
                        Catch ex As Exception
                            ' A failure here goes to the task log and to SyncErrorLog, and fails
                            ' the run.
                            DoAddLog(ex.Message)
                            SyncErrorLog.AppendLine($"Failed to move file to {vProcessPath}. {ex.Message}")
                            SyncStatus = SyncStatusEnum.Failed
                            isHasDuplicate = True
                            Application.DoEvents()
                        End Try
                    End If

                Next 'Loop through file and Post

            End With

            ' Status depends only on isHasDuplicate, which a file with missing columns, a failed
            ' check of a document (its file is in Error) and a failed move to Processed also set.
            If Not isHasDuplicate Then
                ' Success is reported only when no file or document in the whole run set
                ' isHasDuplicate.
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Reached by an exception from a save, a posting, a file read, a database lookup or a
            ' message thrown after DoCalculate. Processing stops at the current document. Files
            ' handled earlier have already been moved, and the current file is neither moved nor
            ' deleted.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one header and its lines from a document's header table (one row after grouping) and
    ''' its line table. It returns True only when every line passes. A failed check sets isHasError
    ''' and ErrorMsg and leaves through Exit Function, returning False with paramError empty. Any
    ''' other exception returns False with paramError set, and the caller throws that message.
    ''' </summary>
    Private Function DoCalculate(ByVal paramSupDebitNoteM As DataTable,
                                 ByVal paramSupDebitNoteD As DataTable,
                                 ByRef paramAcSupDebitNoteM As AcSupDebitNoteM,
                                 ByRef paramAcSupDebitNoteD As List(Of AcSupDebitNoteD),
                                 ByVal paramCompanySetting As SmartCompanySystemSetting,
                                 ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                 ByRef paramError As String) As Boolean

        ' False stays the result for every Exit Function below, because those leave before the
        ' final assignment at the end.
        DoCalculate = False 'default value

        Dim myResult As Boolean = False

        Dim myCompany As SmartCompanySystemSetting = paramCompanySetting

        Try
            ' SMART is written as creator and editor on the header and on every line.
            Dim SystemUser As String = "SMART"
            ' Read once, so the header and all its lines share the same create and edit timestamp.
            Dim myNow As Date = Now

            ' In practice paramSupDebitNoteM holds one row, so the loop builds one document. With
            ' more rows, the ByRef outputs would end up holding the last one.
            For Each dtRow As DataRow In paramSupDebitNoteM.Rows
                Dim AcCompanyID = Me.AcCompanyID
                Dim AcSupDebitNoteMID As String = dtRow("AcSupDebitNoteMID").ToString
                ' DocumentDate must arrive as text in exactly day/month/four-digit-year form, with
                ' two-digit day and month. A missing leading zero, another separator or a trailing
                ' time part makes ParseExact throw, which fails the document, and the caller
                ' sends the file to Error.
                Dim DocumentDate As Date = Date.ParseExact(dtRow.Item("DocumentDate").ToString(), "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                Dim AcLocationID As String = myCompany.AcLocationID
                ' Supplier and term are fixed for this import. The Excel supplier columns fill the
                ' header's supplier e-invoice fields at save time; they do not choose the supplier
                ' account.
                Dim AcSupplierID As String = "SUPPLIER"
                Dim AcTermID As String = "CASH"

                Dim DocumentReference As String = String.Empty
                Dim DocumentRemark As String = String.Empty
                Dim currencyCode As String = dtRow("CurrencyCode").ToString
                ' The rate cell's text is converted implicitly with the current culture, so 4.5
                ' becomes 4.5. An empty or non-numeric rate throws an invalid cast, which the
                ' Catch treats as a rejected document.
                Dim currencyRate As Decimal = dtRow("CurrencyRate").ToString
                ' The document number is reused as the supplier invoice number on the header.
                Dim ExtraRermark1 As String = AcSupDebitNoteMID
                Dim MatchDocumentNo As String = dtRow("MatchDocumentNo").ToString
                ' NA replaces an empty match number, both on the header's AcSupInvoiceMID and on
                ' every line's MatchDocumentNo.
                If String.IsNullOrEmpty(MatchDocumentNo) Then MatchDocumentNo = "NA"

                'Currency Check
                If dtRow.Table.Columns.IndexOf("CurrencyCode") >= 0 AndAlso dtRow("CurrencyCode").ToString <> String.Empty Then
                    Dim dtCurrencyCode As New DataTable
                    Dim dtCurrencyCodeCommand As New SymeTra("SELECT AcCurrencyID FROM AcCurrency WHERE AcCurrencyID=@AcCurrencyID#s")
                    dtCurrencyCodeCommand.SetParameter("AcCurrencyID", dtRow("CurrencyCode").ToString, True)
                    Dim dtCurrencyCodeScript As String = dtCurrencyCodeCommand.GenerateScript
                    ' The adapter runs on the shared connection and opens it for the Fill if it is
                    ' closed. A database error here is not a conversion error, so it ends the run
                    ' through the caller.
                    Using sad As New System.Data.SqlClient.SqlDataAdapter(dtCurrencyCodeScript, myConnection)
                        sad.Fill(dtCurrencyCode)
                        Application.DoEvents()
                    End Using

                    ' An unknown code rejects the document with a fixed message, and the caller
                    ' later sends the file to Error.
                    If dtCurrencyCode.Rows.Count = 0 Then
                        isHasError = True
                        ErrorMsg = "Currency Code not found in DB, Import failed."
                        Exit Function
                    End If
                End If


                ' A new header and line list for each row. They are handed to the ByRef parameters
                ' only at the end of the loop body.
                Dim mySupDebitNoteM As New AcSupDebitNoteM
                Dim mySupDebitNoteD As New List(Of AcSupDebitNoteD)
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager

                myEInvoiceApiClient = paramEInvoiceApiClient

                Dim myAcSupplier As New AcSupplier(AcSupplierID, Me.myConnection)

                mySupDebitNoteM.AcSupDebitNoteMID = AcSupDebitNoteMID
                mySupDebitNoteM.AcSupplierID = AcSupplierID
                mySupDebitNoteM.AcLocationID = AcLocationID
                mySupDebitNoteM.DocumentDate = DocumentDate
                mySupDebitNoteM.AcTermID = AcTermID
                mySupDebitNoteM.SupplierDONumber = String.Empty
                mySupDebitNoteM.SupplierInvoiceNumber = ExtraRermark1
                ' The amount fields start at zero and are replaced by sums of the lines after the
                ' line loop. An empty line table gives zero sums, so the zeros would stay.
                mySupDebitNoteM.DocumentItemGrossTotal = 0.0
                mySupDebitNoteM.DocumentItemDiscountTotal = 0.0
                mySupDebitNoteM.DocumentItemTaxTotal = 0.0
                mySupDebitNoteM.DocumentItemTotalPrice = 0.0
                mySupDebitNoteM.DocumentDiscountType = String.Empty
                mySupDebitNoteM.DocumentDiscountAmount = 0.0
                mySupDebitNoteM.DocumentNetAmount = 0.0
                mySupDebitNoteM.DocumentCentBalance = 0.0
                mySupDebitNoteM.DocumentFinalAmount = 0.0
                mySupDebitNoteM.AcCurrencyID = currencyCode
                mySupDebitNoteM.CurrencyRate = currencyRate
                mySupDebitNoteM.DocumentLocalItemTaxTotal = 0.0
                mySupDebitNoteM.DocumentLocalItemTotalPrice = 0.0
                mySupDebitNoteM.DocumentLocalDiscountAmount = 0.0
                mySupDebitNoteM.DocumentLocalNetAmount = 0.0
                mySupDebitNoteM.DocumentLocalCentBalance = 0.0
                mySupDebitNoteM.DocumentLocalFinalAmount = 0.0
                ' AcSupInvoiceMID receives the match document number, or NA when it is empty.
                mySupDebitNoteM.AcSupInvoiceMID = MatchDocumentNo
                mySupDebitNoteM.DocumentReason = String.Empty
                mySupDebitNoteM.RefDocumentNo = DocumentReference
                mySupDebitNoteM.DocumentRemark = DocumentRemark
                mySupDebitNoteM.ExtraRemark1 = String.Empty
                mySupDebitNoteM.ExtraRemark2 = String.Empty
                mySupDebitNoteM.ExtraRemark3 = String.Empty
                mySupDebitNoteM.ExtraRemark4 = String.Empty
                mySupDebitNoteM.DocumentNote = String.Empty
                mySupDebitNoteM.IsCancel = "N"
                mySupDebitNoteM.CreateBy = SystemUser
                mySupDebitNoteM.CreateDate = myNow
                mySupDebitNoteM.EditBy = SystemUser
                mySupDebitNoteM.EditDate = myNow
                mySupDebitNoteM.Stamp = 0
                mySupDebitNoteM.ImportDeclarationNumber = String.Empty
                mySupDebitNoteM.AcCompanyID = AcCompanyID
                ' The GST, SVT and SLT flags on the header are all N, while the line tax amounts
                ' are still carried over from Excel.
                mySupDebitNoteM.IsEnableGST = "N"
                mySupDebitNoteM.DocumentItemGrossTotalWithGST = 0.0
                mySupDebitNoteM.DocumentItemGrossTotalWithoutGST = 0.0
                mySupDebitNoteM.DocumentItemDiscountAmountWithGST = 0.0
                mySupDebitNoteM.DocumentItemDiscountAmountWithoutGST = 0.0
                mySupDebitNoteM.DocumentItemTotalPriceWithGST = 0.0
                mySupDebitNoteM.DocumentItemTotalPriceWithoutGST = 0.0
                mySupDebitNoteM.DocumentItemGSTAmount = 0.0
                mySupDebitNoteM.DocumentItemLocalGSTAmount = 0.0
                mySupDebitNoteM.DocumentLocalItemGrossTotal = 0.0
                mySupDebitNoteM.DocumentLocalItemGrossTotalWithGST = 0.0
                mySupDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = 0.0
                mySupDebitNoteM.DocumentLocalItemDiscountTotalWithGST = 0.0
                mySupDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0.0

                ' Account numbers, department and job come from the company setting and are the
                ' same for every imported document.
                mySupDebitNoteM.AccountNoTrade = myCompany.AccountNoTradeCreditorControl
                mySupDebitNoteM.AcAccountDepartmentID = myCompany.AcAccountDepartmentID
                mySupDebitNoteM.AcAccountJobID = myCompany.AcAccountJobID
                mySupDebitNoteM.AccountNoDiscount = myCompany.AccountNoSalesDiscount
                mySupDebitNoteM.AccountNoTax = myCompany.AccountNoSalesTax
                mySupDebitNoteM.IsDeferredGST = "N"
                mySupDebitNoteM.GSTDocumentDate = DocumentDate
                mySupDebitNoteM.DocumentItemGSTAdjustmentAmount = 0
                mySupDebitNoteM.DocumentItemLocalGSTAdjustmentAmount = 0
                mySupDebitNoteM.DocumentItemGSTSystemAmount = 0
                mySupDebitNoteM.DocumentItemLocalGSTSystemAmount = 0
                mySupDebitNoteM.AcPurchaseGroupMID = "SYSTEM"
                mySupDebitNoteM.SSTExemptionCertNumber = ""
                mySupDebitNoteM.IsEnableSVT = "N"
                mySupDebitNoteM.IsEnableSLT = "N"

                ' The e-invoice flag follows the company's effective-date check for this
                ' document's date, so documents in one file can get different values.
                If myCompany.IsEInvoiceMYSEffective(DocumentDate) Then
                    mySupDebitNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    mySupDebitNoteM.IsEnableEInvoiceMYS = "N"
                End If
                ' A new document starts in the Open flow with no e-invoice status. The submission,
                ' validation and cancel fields below are blank or Nothing, and DoSaveToDatabase
                ' turns the Nothing dates into database nulls.
                mySupDebitNoteM.AcEInvoiceDocumentFlowID = "Open"
                mySupDebitNoteM.AcEInvoiceDocumentStatusID = String.Empty
                mySupDebitNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty
                mySupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                mySupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                mySupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                mySupDebitNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                mySupDebitNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                mySupDebitNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                mySupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                mySupDebitNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                mySupDebitNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                mySupDebitNoteM.EInvoiceEligibleCancelDateTo = Nothing
                mySupDebitNoteM.IsConsolidatedEInvoice = "N"
                mySupDebitNoteM.EInvoiceDocumentNumber_Consolidated = Nothing

                ' Supplier and buyer e-invoice details are both filled from the company's own
                ' registration here. At save time the supplier name, TIN, registration number and
                ' type, SST number, email, address and contact number come from the Excel header
                ' row instead, so for those fields the values set here are not stored.
                mySupDebitNoteM.EInvoiceRegName_Supplier = myCompany.EInvoiceRegName
                mySupDebitNoteM.EInvoiceRegName_Buyer = myCompany.EInvoiceRegName
                mySupDebitNoteM.EInvoiceRegTIN_Supplier = myCompany.EInvoiceRegTIN
                mySupDebitNoteM.EInvoiceRegNumber_Supplier = myCompany.EInvoiceRegNumber
                mySupDebitNoteM.EInvoiceSupplierIsMalaysian = myCompany.EInvoiceIsMalaysian
                mySupDebitNoteM.EInvoiceSupplierRegType = myCompany.EInvoiceRegType
                mySupDebitNoteM.EInvoiceSupplierRegNumber_NRIC = myCompany.EInvoiceRegNumber_NRIC
                mySupDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT = myCompany.EInvoiceRegNumber_PASSPORT
                mySupDebitNoteM.EInvoiceSupplierRegNumber_BRN = myCompany.EInvoiceRegNumber_BRN
                mySupDebitNoteM.EInvoiceSupplierRegNumber_ARMY = myCompany.EInvoiceRegNumber_ARMY
                ' An empty SST or tourism tax number in the company setting becomes NA. The
                ' supplier SST value is later replaced from Excel; the tourism tax and buyer SST
                ' values are saved as set.
                If Not String.IsNullOrEmpty(myCompany.EInvoiceRegSSTNumber) Then
                    mySupDebitNoteM.EInvoiceRegSSTNumber_Supplier = myCompany.EInvoiceRegSSTNumber
                Else
                    mySupDebitNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(myCompany.EInvoiceRegTourismTaxRegNumber) Then
                    mySupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompany.EInvoiceRegTourismTaxRegNumber
                Else
                    mySupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                mySupDebitNoteM.EInvoiceRegEmail_Supplier = myCompany.EInvoiceRegEmail
                mySupDebitNoteM.AcEInvoiceSupplierMSICID_Supplier = myCompany.AcEInvoiceSupplierMSICID
                mySupDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier = myCompany.EInvoiceRegBusinessActivityDescription

                mySupDebitNoteM.EInvoiceRegTIN_Buyer = myCompany.EInvoiceRegTIN
                mySupDebitNoteM.EInvoiceRegNumber_Buyer = myCompany.EInvoiceRegNumber
                mySupDebitNoteM.EInvoiceBuyerIsMalaysian = myCompany.EInvoiceIsMalaysian
                mySupDebitNoteM.EInvoiceBuyerRegType = myCompany.EInvoiceRegType
                mySupDebitNoteM.EInvoiceBuyerRegNumber_NRIC = myCompany.EInvoiceRegNumber_NRIC
                mySupDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT = myCompany.EInvoiceRegNumber_PASSPORT
                mySupDebitNoteM.EInvoiceBuyerRegNumber_BRN = myCompany.EInvoiceRegNumber_BRN
                mySupDebitNoteM.EInvoiceBuyerRegNumber_ARMY = myCompany.EInvoiceRegNumber_ARMY
                If Not String.IsNullOrEmpty(myCompany.EInvoiceRegSSTNumber) Then
                    mySupDebitNoteM.EInvoiceRegSSTNumber_Buyer = myCompany.EInvoiceRegSSTNumber
                Else
                    mySupDebitNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                mySupDebitNoteM.EInvoiceRegEmail_Buyer = myCompany.EInvoiceRegEmail

                mySupDebitNoteM.EInvoiceAddressLine0_Supplier = myCompany.EInvoiceAddressLine0
                mySupDebitNoteM.EInvoiceAddressLine1_Supplier = myCompany.EInvoiceAddressLine1
                mySupDebitNoteM.EInvoiceAddressLine2_Supplier = myCompany.EInvoiceAddressLine2
                mySupDebitNoteM.EInvoiceAddressPostalZone_Supplier = myCompany.EInvoiceAddressPostalZone
                mySupDebitNoteM.EInvoiceAddressCityName_Supplier = myCompany.EInvoiceAddressCityName
                mySupDebitNoteM.AcEInvoiceAddressStateID_Supplier = myCompany.AcEInvoiceAddressStateID
                mySupDebitNoteM.AcEInvoiceAddressCountryID_Supplier = myCompany.AcEInvoiceAddressCountryID
                mySupDebitNoteM.EInvoiceAddressLine0_Buyer = myCompany.EInvoiceAddressLine0
                mySupDebitNoteM.EInvoiceAddressLine1_Buyer = myCompany.EInvoiceAddressLine1
                mySupDebitNoteM.EInvoiceAddressLine2_Buyer = myCompany.EInvoiceAddressLine2
                mySupDebitNoteM.EInvoiceAddressPostalZone_Buyer = myCompany.EInvoiceAddressPostalZone
                mySupDebitNoteM.EInvoiceAddressCityName_Buyer = myCompany.EInvoiceAddressCityName
                mySupDebitNoteM.AcEInvoiceAddressStateID_Buyer = myCompany.AcEInvoiceAddressStateID
                mySupDebitNoteM.AcEInvoiceAddressCountryID_Buyer = myCompany.AcEInvoiceAddressCountryID

                mySupDebitNoteM.EInvoiceRegContactNumber_Supplier = myCompany.EInvoiceRegContactNumber
                mySupDebitNoteM.EInvoiceRegContactNumber_Buyer = myCompany.EInvoiceRegContactNumber

                mySupDebitNoteM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                ' Fixed document type code, the same for every imported debit note.
                mySupDebitNoteM.AcEInvoiceDocumentTypeID = "13"
                ' The e-invoice document number is the debit note number itself.
                mySupDebitNoteM.EInvoiceDocumentNumber = mySupDebitNoteM.AcSupDebitNoteMID
                mySupDebitNoteM.EInvoiceValidationUUID_Original = String.Empty
                mySupDebitNoteM.EInvoiceCancelReason = String.Empty
                mySupDebitNoteM.EInvoiceDate = DocumentDate
                ' The date part comes from the document and the time of day from the clock when
                ' the header is built.
                mySupDebitNoteM.EInvoicedatetime = New Date(DocumentDate.Year, DocumentDate.Month, DocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                mySupDebitNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency and rate repeat the document's own currency and rate.
                mySupDebitNoteM.AcEInvoiceCurrencyID = currencyCode
                mySupDebitNoteM.EInvoiceCurrencyRate = currencyRate
                mySupDebitNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                mySupDebitNoteM.EInvoiceBillingPeriodStartDate = Nothing
                mySupDebitNoteM.EInvoiceBillingPeriodEndDate = Nothing
                ' The document-level tax type is always 06, the same code a line must carry when
                ' its TaxType cell is empty.
                mySupDebitNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
                mySupDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                mySupDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                mySupDebitNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                mySupDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                mySupDebitNoteM.EInvoiceTotalExcludingTax = 0
                mySupDebitNoteM.EInvoiceTotalIncludingTax = 0
                mySupDebitNoteM.EInvoiceTotalNetAmount = 0
                mySupDebitNoteM.EInvoiceTotalDiscountValue = 0
                mySupDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
                mySupDebitNoteM.EInvoiceTotalTaxAmount = 0
                mySupDebitNoteM.EInvoiceTotalPayableAmount = 0
                mySupDebitNoteM.EInvoiceRoundingAmount = 0
                mySupDebitNoteM.AcEInvoicePaymentModeID = String.Empty
                mySupDebitNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                mySupDebitNoteM.EInvoicePaymentTerms = String.Empty
                mySupDebitNoteM.EInvoicePrePaymentAmount = 0
                mySupDebitNoteM.EInvoicePrePaymentDate = Nothing
                mySupDebitNoteM.EInvoicePrePaymentdatetime = Nothing
                mySupDebitNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                mySupDebitNoteM.EInvoiceBillReferenceNumber = Nothing
                mySupDebitNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                mySupDebitNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                mySupDebitNoteM.EInvoiceShippingRecipientName = String.Empty
                mySupDebitNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                mySupDebitNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                mySupDebitNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                mySupDebitNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                mySupDebitNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                mySupDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                mySupDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                mySupDebitNoteM.EInvoiceShippingRecipientTIN = String.Empty
                mySupDebitNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                mySupDebitNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                mySupDebitNoteM.EInvoiceShippingRecipientRegType = "BRN"
                mySupDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                mySupDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                mySupDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                mySupDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                mySupDebitNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                mySupDebitNoteM.EInvoiceIncoterms = String.Empty
                mySupDebitNoteM.EInvoiceFreeTradeAgreement = String.Empty
                mySupDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                mySupDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                mySupDebitNoteM.EInvoiceAdditionalDiscountAmount = 0
                mySupDebitNoteM.EInvoiceAdditionalFeeAmount = 0
                mySupDebitNoteM.EInvoiceOtherChargesIsEnabled = "N"
                mySupDebitNoteM.EInvoiceOtherChargesAmount = 0
                mySupDebitNoteM.EInvoiceOtherChargesReason = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionUUID = String.Empty
                mySupDebitNoteM.EInvoiceValidationUUID = String.Empty
                mySupDebitNoteM.EInvoiceValidationdatetime = Nothing
                mySupDebitNoteM.EInvoiceValidationDate = Nothing
                mySupDebitNoteM.EInvoiceValidationLink = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                mySupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionRequestDate = Nothing
                mySupDebitNoteM.EInvoiceSubmissionRequestBy = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionRequestBody = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionResponseDate = Nothing
                mySupDebitNoteM.EInvoiceSubmissionResponseBy = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionResponseBody = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionResponseIsError = "N"
                mySupDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                mySupDebitNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                mySupDebitNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                mySupDebitNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                mySupDebitNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                mySupDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                mySupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived = Nothing
                mySupDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued = Nothing
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived = Nothing
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated = Nothing
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime = Nothing
                mySupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime = Nothing
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                mySupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                mySupDebitNoteM.EInvoiceCancelRequestDate = Nothing
                mySupDebitNoteM.EInvoiceCancelRequestBy = String.Empty
                mySupDebitNoteM.EInvoiceCancelRequestBody = String.Empty
                mySupDebitNoteM.EInvoiceCancelResponseDate = Nothing
                mySupDebitNoteM.EInvoiceCancelResponseBy = String.Empty
                mySupDebitNoteM.EInvoiceCancelResponseBody = String.Empty
                mySupDebitNoteM.EInvoiceCancelResponseIsError = "N"
                mySupDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                mySupDebitNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                mySupDebitNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                mySupDebitNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                mySupDebitNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
                mySupDebitNoteM.EInvoiceProcessStamp = 0
                mySupDebitNoteM.EInvoiceProcessName = String.Empty
                mySupDebitNoteM.EInvoiceProcessBy = String.Empty
                mySupDebitNoteM.EInvoiceProcessStartDate = Nothing
                mySupDebitNoteM.EInvoiceProcessEndDate = Nothing
                mySupDebitNoteM.EInvoiceProcessLog = String.Empty
                mySupDebitNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                mySupDebitNoteM.EInvoiceMatchType = String.Empty
                mySupDebitNoteM.EInvoiceMatchDocumentNo = String.Empty
                mySupDebitNoteM.EInvoiceMatchReferenceNumber = String.Empty
                mySupDebitNoteM.DocumentItemAdvanceCostAmount = 0
                mySupDebitNoteM.DocumentItemLocalAdvanceCostAmount = 0
                mySupDebitNoteM.AdvanceCostCalculationMethod = String.Empty

                ' ItemNo counts lines from 1 in the order of the line table and is also used as
                ' the display sequence.
                Dim ItemNo As Integer = 0
                For Each dtItem As DataRow In paramSupDebitNoteD.Rows
                    ItemNo += 1

                    Dim AcStockID = String.Empty
                    Dim AcStockUomID = String.Empty
                    Dim ItemRemark1 = dtItem("ItemRemark1").ToString
                    Dim ItemQuantity As Decimal = 0
                    Dim ItemUnitPrice As Decimal = 0
                    Dim TaxRemark As String = String.Empty
                    Dim ItemDiscount As Decimal = 0
                    Dim ItemIsCapitalGoods As String = "N"
                    Dim classification = dtItem("AcEInvoiceItemClassificationID").ToString
                    ' Padded to two characters with leading zeros, so a cell read as 6 becomes 06
                    ' and 1 becomes 01. Longer values are left unchanged.
                    Dim appliedtaxcode = dtItem("AcEInvoiceItemTaxTypeID").ToString.PadLeft(2, "0"c)
                    Dim ItemGSTPercent As Decimal = 0
                    ' The raw TaxType cell. After a successful lookup it is replaced by the
                    ' trimmed value, which the line stores as AcTaxID.
                    Dim taxType As String = dtItem("TaxType").ToString
                    Dim ItemCapitalGoodsIndex As Integer = 0
                    Dim ItemGSTAmount As Decimal = 0
                    ' Always true, because TaxType is an expected column; the real branch is
                    ' whether the cell is empty.
                    If dtItem.Table.Columns.IndexOf("TaxType") >= 0 Then
                        If dtItem("TaxType").ToString <> String.Empty Then
                            Dim dtTaxType As New DataTable
                            ' Looks up the tax code in AcTax and maps its type SLT to 01, SVT to
                            ' 02 and anything else to UNKNOWN, so the result can be compared with
                            ' the two-character applied code.
                            Dim dtTaxTypeCommand As New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            ' The lookup uses the cell text untrimmed, while the AcTaxID stored on
                            ' the line is trimmed afterwards.
                            dtTaxTypeCommand.SetParameter("AcTaxID", dtItem("TaxType").ToString, True)
                            Dim dtTaxTypeScript As String = dtTaxTypeCommand.GenerateScript
                            Using sad As New System.Data.SqlClient.SqlDataAdapter(dtTaxTypeScript, myConnection)
                                sad.Fill(dtTaxType)
                                Application.DoEvents()
                            End Using

                            ' An unknown tax code rejects the document. None of its lines has been
                            ' saved at this point, because saving happens only after DoCalculate
                            ' returns.
                            If dtTaxType.Rows.Count = 0 Then
                                isHasError = True
                                ErrorMsg = "Tax Type not found in DB, Import failed."
                                Exit Function
                            End If
                            taxType = dtItem("TaxType").ToString.Trim
                            ' The rate from AcTax is used for the tax check and for the WithGST
                            ' amounts. The Excel tax amount is checked against it but not replaced
                            ' by it.
                            ItemGSTPercent = dtTaxType.Rows(0)("TaxPercent")

                            ' An SLT code needs applied code 01 and an SVT code needs 02; a code
                            ' of any other type accepts any applied code. Example: a TaxType that
                            ' maps to 02 together with an AcEInvoiceItemTaxTypeID of 1, padded to
                            ' 01, is rejected.
                            If (dtTaxType.Rows(0)("TaxType") = "01" Or dtTaxType.Rows(0)("TaxType") = "02") AndAlso dtTaxType.Rows(0)("TaxType") <> appliedtaxcode Then
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If
                        Else
                            ' With no TaxType the line must carry applied code 06. The rate stays
                            ' 0, so the tax check below then requires a tax amount within 0.01 of
                            ' zero.
                            If appliedtaxcode <> "06" Then
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If
                        End If
                    End If


                    ' An empty cell counts as 0. A value that Convert.ToDecimal cannot read throws
                    ' a format or cast exception, which the Catch turns into a rejected document.
                    If Not String.IsNullOrEmpty(dtItem("ItemQuantity").ToString) Then
                        ItemQuantity = Convert.ToDecimal(dtItem("ItemQuantity"))
                    End If

                    If Not String.IsNullOrEmpty(dtItem("ItemUnitPrice").ToString) Then
                        ItemUnitPrice = Convert.ToDecimal(dtItem("ItemUnitPrice"))
                    End If

                    If Not String.IsNullOrEmpty(dtItem("ItemDiscountAmount").ToString) Then
                        ItemDiscount = Convert.ToDecimal(dtItem("ItemDiscountAmount"))
                    End If

                    ' ItemCapitalGoodsIndex stays 0 in this method, so the result is always N. It
                    ' is stored later as ItemIsGSTInclusive.
                    If ItemCapitalGoodsIndex = 0 Then
                        ItemIsCapitalGoods = "N"
                    Else
                        ItemIsCapitalGoods = "Y"
                    End If

                    If Not String.IsNullOrEmpty(dtItem("ItemTaxAmount").ToString) Then
                        ItemGSTAmount = Convert.ToDecimal(dtItem("ItemTaxAmount"))
                    End If

                    Dim ItemGrossTotal As Decimal = 0
                    ' An empty ItemGrossTotal counts as 0, so the check below then passes only if
                    ' price times quantity rounds to within 0.01 of zero.
                    If Not String.IsNullOrEmpty(dtItem("ItemGrossTotal").ToString) Then
                        ItemGrossTotal = Convert.ToDecimal(dtItem("ItemGrossTotal"))
                    End If

                    ' Gross check: unit price times quantity, rounded to two places away from
                    ' zero, must be within 0.01 of ItemGrossTotal. Example: 3.335 × 3 = 10.005,
                    ' which rounds to 10.01. An Excel value of 10.00 differs by exactly 0.01 and
                    ' passes, while 9.99 differs by 0.02 and is rejected.
                    If Math.Abs(Math.Round((ItemUnitPrice * ItemQuantity), 2, MidpointRounding.AwayFromZero) - ItemGrossTotal) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                        Exit Function
                    End If


                    Dim ItemTotalPrice As Decimal = 0
                    If Not String.IsNullOrEmpty(dtItem("ItemTotalPrice").ToString) Then
                        ItemTotalPrice = Convert.ToDecimal(dtItem("ItemTotalPrice"))
                    End If

                    ' Total check: gross less discount plus the Excel tax, rounded, must match
                    ' ItemTotalPrice within 0.01. Example: price 10, quantity 2, discount 1 and
                    ' tax 1.14 give 20 − 1 + 1.14 = 20.14, so an ItemTotalPrice of 20.14 or 20.15
                    ' passes.
                    If Math.Abs(Math.Round(((ItemUnitPrice * ItemQuantity) - ItemDiscount) + ItemGSTAmount, 2, MidpointRounding.AwayFromZero) - ItemTotalPrice) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    ' Tax check against the AcTax rate: (gross − discount) × rate ÷ 100, rounded.
                    ' For the same line at 6 percent, 19 × 6 ÷ 100 = 1.14, so an Excel tax of 1.14
                    ' or 1.15 passes and 1.16 is rejected.
                    If Math.Abs(Math.Round((((ItemUnitPrice * ItemQuantity) - ItemDiscount) * ItemGSTPercent) / 100, 2, MidpointRounding.AwayFromZero) - ItemGSTAmount) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                        Exit Function
                    End If

                    Dim myAcSupDebitNoteD As New AcSupDebitNoteD

                    ' Each line key is a new GUID; lines are linked to their header through
                    ' AcSupDebitNoteMID.
                    myAcSupDebitNoteD.AcSupDebitNoteDID = Guid.NewGuid.ToString
                    myAcSupDebitNoteD.AcSupDebitNoteMID = mySupDebitNoteM.AcSupDebitNoteMID
                    myAcSupDebitNoteD.ItemNo = ItemNo
                    myAcSupDebitNoteD.ItemDisplaySeq = ItemNo
                    myAcSupDebitNoteD.AcCompanyID = AcCompanyID
                    myAcSupDebitNoteD.AcStockID = AcStockID
                    myAcSupDebitNoteD.AcStockUOMID = AcStockUomID
                    myAcSupDebitNoteD.ItemUnitPrice = ItemUnitPrice
                    myAcSupDebitNoteD.ItemQuantity = ItemQuantity
                    ' The stored gross is the unrounded product, not the Excel ItemGrossTotal:
                    ' 3.335 × 3 is stored as 10.005 even when Excel says 10.01.
                    myAcSupDebitNoteD.ItemGrossTotal = (ItemUnitPrice * ItemQuantity)
                    ' The discount amount is turned into text for ItemDiscountType, so a discount
                    ' of 1 stores the text 1.
                    myAcSupDebitNoteD.ItemDiscountType = CType(ItemDiscount, String).ToString
                    myAcSupDebitNoteD.ItemDiscountAmount = ItemDiscount
                    myAcSupDebitNoteD.ItemTaxInput = String.Empty
                    myAcSupDebitNoteD.ItemTaxAmount = ItemGSTAmount
                    ' ItemTotalPrice here excludes tax: gross less discount, for example 20 − 1 =
                    ' 19. The figure including tax goes into ItemTotalPriceWithGST further down.
                    myAcSupDebitNoteD.ItemTotalPrice = (myAcSupDebitNoteD.ItemGrossTotal - myAcSupDebitNoteD.ItemDiscountAmount)
                    myAcSupDebitNoteD.ItemCurrencyRate = currencyRate
                    ' Local amounts are multiplied by the document's currency rate. At rate 4.5 a
                    ' gross of 20 becomes 90 and a total of 19 becomes 85.5.
                    myAcSupDebitNoteD.ItemLocalGrossTotal = myAcSupDebitNoteD.ItemGrossTotal * myAcSupDebitNoteD.ItemCurrencyRate
                    myAcSupDebitNoteD.ItemLocalDiscountAmount = myAcSupDebitNoteD.ItemDiscountAmount * myAcSupDebitNoteD.ItemCurrencyRate
                    myAcSupDebitNoteD.ItemLocalTaxAmount = myAcSupDebitNoteD.ItemTaxAmount * myAcSupDebitNoteD.ItemCurrencyRate
                    myAcSupDebitNoteD.ItemLocalTotalPrice = myAcSupDebitNoteD.ItemTotalPrice * myAcSupDebitNoteD.ItemCurrencyRate
                    myAcSupDebitNoteD.ItemRemark1 = ItemRemark1
                    myAcSupDebitNoteD.ItemRemark2 = String.Empty
                    myAcSupDebitNoteD.MatchIsActive = "N"
                    myAcSupDebitNoteD.MatchType = String.Empty
                    myAcSupDebitNoteD.MatchDocumentNo = MatchDocumentNo
                    myAcSupDebitNoteD.MatchItemNo = 0
                    myAcSupDebitNoteD.SupplierSKU = String.Empty
                    myAcSupDebitNoteD.CreateBy = SystemUser
                    myAcSupDebitNoteD.CreateDate = myNow
                    myAcSupDebitNoteD.EditBy = SystemUser
                    myAcSupDebitNoteD.EditDate = myNow
                    myAcSupDebitNoteD.Stamp = 0
                    ' The line location comes from the company setting, the same as the header's.
                    myAcSupDebitNoteD.AcLocationID = myCompany.AcLocationID
                    myAcSupDebitNoteD.AcTaxID = taxType
                    ' Receives ItemIsCapitalGoods, which is always N here, while
                    ' ItemIsCapitalGoods itself is set to the literal N.
                    myAcSupDebitNoteD.ItemIsGSTInclusive = ItemIsCapitalGoods
                    myAcSupDebitNoteD.ItemIsCapitalGoods = "N"
                    ' Saved as the looked-up AcTax rate. EInvoiceItemTaxRate below copies it.
                    myAcSupDebitNoteD.ItemGSTPercent = ItemGSTPercent
                    myAcSupDebitNoteD.ItemUnitPriceInput = myAcSupDebitNoteD.ItemUnitPrice
                    ' Unit price including tax, from the looked-up rate: 10 at 6 percent gives
                    ' 10.6. Gross and discount follow the same formula below, so 20 gives 21.2 and
                    ' 1 gives 1.06.
                    myAcSupDebitNoteD.ItemUnitPriceWithGST = (myAcSupDebitNoteD.ItemUnitPrice + ((myAcSupDebitNoteD.ItemUnitPrice * ItemGSTPercent) / 100))
                    myAcSupDebitNoteD.ItemUnitPriceWithoutGST = myAcSupDebitNoteD.ItemUnitPrice
                    myAcSupDebitNoteD.ItemGrossTotalWithGST = (myAcSupDebitNoteD.ItemGrossTotal + (((myAcSupDebitNoteD.ItemGrossTotal * ItemGSTPercent) / 100)))
                    myAcSupDebitNoteD.ItemGrossTotalWithoutGST = myAcSupDebitNoteD.ItemGrossTotal

                    myAcSupDebitNoteD.ItemDiscountAmountWithGST = (myAcSupDebitNoteD.ItemDiscountAmount + ((myAcSupDebitNoteD.ItemDiscountAmount * ItemGSTPercent) / 100))
                    myAcSupDebitNoteD.ItemDiscountAmountWithoutGST = myAcSupDebitNoteD.ItemDiscountAmount

                    ' Like the 0.01 check above, the net plus tax, rounded to two places, must be
                    ' within 0.01 of the Excel total.
                    If Math.Abs(Math.Round(myAcSupDebitNoteD.ItemTotalPrice + ItemGSTAmount, 2, MidpointRounding.AwayFromZero) - ItemTotalPrice) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    Else
                        ' The total including tax uses the Excel tax amount, not one computed from
                        ' the rate: 19 + 1.14 = 20.14.
                        myAcSupDebitNoteD.ItemTotalPriceWithGST = myAcSupDebitNoteD.ItemTotalPrice + ItemGSTAmount
                    End If
                    myAcSupDebitNoteD.ItemTotalPriceWithoutGST = myAcSupDebitNoteD.ItemTotalPrice

                    myAcSupDebitNoteD.ItemGSTAmount = ItemGSTAmount

                    ' Local tax is the Excel tax times the rate: 1.14 at 4.5 gives 5.13.
                    myAcSupDebitNoteD.ItemLocalGSTAmount = ItemGSTAmount * myAcSupDebitNoteD.ItemCurrencyRate

                    myAcSupDebitNoteD.ItemLocalGrossTotalWithGST = myAcSupDebitNoteD.ItemGrossTotalWithGST * myAcSupDebitNoteD.ItemCurrencyRate
                    myAcSupDebitNoteD.ItemLocalGrossTotalWithoutGST = myAcSupDebitNoteD.ItemGrossTotalWithoutGST * myAcSupDebitNoteD.ItemCurrencyRate
                    myAcSupDebitNoteD.ItemLocalDiscountAmountWithGST = myAcSupDebitNoteD.ItemDiscountAmountWithGST * myAcSupDebitNoteD.ItemCurrencyRate
                    myAcSupDebitNoteD.ItemLocalDiscountAmountWithoutGST = myAcSupDebitNoteD.ItemDiscountAmountWithoutGST * myAcSupDebitNoteD.ItemCurrencyRate
                    myAcSupDebitNoteD.ItemLocalTotalPriceWithGST = myAcSupDebitNoteD.ItemTotalPriceWithGST * myAcSupDebitNoteD.ItemCurrencyRate
                    myAcSupDebitNoteD.ItemLocalTotalPriceWithoutGST = myAcSupDebitNoteD.ItemTotalPriceWithoutGST * myAcSupDebitNoteD.ItemCurrencyRate

                    ' Line accounts come from the company setting and are the same for every line.
                    myAcSupDebitNoteD.AccountNoItem = myCompany.AccountNoSales
                    myAcSupDebitNoteD.AccountNoGST = myCompany.AccountNoGSTOutputControl
                    myAcSupDebitNoteD.AcAccountDepartmentID = myCompany.AcAccountDepartmentID
                    myAcSupDebitNoteD.AcAccountJobID = myCompany.AcAccountJobID
                    myAcSupDebitNoteD.AccountNoDeferredGST = myCompany.AccountNoDeferredGSTInput

                    ' Adjustment and system GST amounts are zero on every line, so the header sums
                    ' of these fields below are zero too.
                    myAcSupDebitNoteD.ItemGSTAdjustmentAmount = 0.0
                    myAcSupDebitNoteD.ItemGSTSystemAmount = 0.0
                    myAcSupDebitNoteD.ItemLocalGSTAdjustmentAmount = 0.0
                    myAcSupDebitNoteD.ItemLocalGSTSystemAmount = 0.0
                    myAcSupDebitNoteD.AcTariffID = String.Empty
                    myAcSupDebitNoteD.StockBarcode = String.Empty
                    myAcSupDebitNoteD.ItemRemark3 = String.Empty
                    myAcSupDebitNoteD.AcEInvoiceItemClassificationID = classification

                    ' The e-invoice description is the remark cut to its first 300 characters.
                    If myAcSupDebitNoteD.ItemRemark1.Length <= 300 Then myAcSupDebitNoteD.EInvoiceItemDescription = myAcSupDebitNoteD.ItemRemark1 Else myAcSupDebitNoteD.EInvoiceItemDescription = myAcSupDebitNoteD.ItemRemark1.Substring(0, 300)
                    myAcSupDebitNoteD.EInvoiceItemUnitPrice = myAcSupDebitNoteD.ItemUnitPriceWithoutGST
                    ' The padded applied code checked above is what the line stores as its
                    ' e-invoice tax type.
                    myAcSupDebitNoteD.AcEInvoiceItemTaxTypeID = appliedtaxcode
                    myAcSupDebitNoteD.EInvoiceItemTaxRate = myAcSupDebitNoteD.ItemGSTPercent
                    myAcSupDebitNoteD.EInvoiceItemTaxAmount = myAcSupDebitNoteD.ItemGSTAmount
                    myAcSupDebitNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    myAcSupDebitNoteD.EInvoiceItemAmountExemptedFromTax = 0
                    ' SubTotal is the unrounded gross and TotalExcludingTax is the net before tax:
                    ' 20 and 19 for the example line.
                    myAcSupDebitNoteD.EInvoiceItemSubTotal = myAcSupDebitNoteD.ItemGrossTotalWithoutGST
                    myAcSupDebitNoteD.EInvoiceItemTotalExcludingTax = myAcSupDebitNoteD.ItemTotalPriceWithoutGST
                    myAcSupDebitNoteD.EInvoiceItemQuantity = myAcSupDebitNoteD.ItemQuantity
                    ' Measurement is limited to five characters. With no UOM on this import it is
                    ' empty.
                    If myAcSupDebitNoteD.AcStockUOMID.Length <= 5 Then myAcSupDebitNoteD.EInvoiceItemMeasurement = myAcSupDebitNoteD.AcStockUOMID Else myAcSupDebitNoteD.EInvoiceItemMeasurement = myAcSupDebitNoteD.AcStockUOMID.Substring(0, 5)
                    myAcSupDebitNoteD.EInvoiceItemDiscountRate = 0
                    myAcSupDebitNoteD.EInvoiceItemDiscountAmount = myAcSupDebitNoteD.ItemDiscountAmount
                    myAcSupDebitNoteD.EInvoiceItemFeeChargeRate = 0
                    myAcSupDebitNoteD.EInvoiceItemFeeChargeAmount = 0
                    myAcSupDebitNoteD.EInvoiceItemProductTariffCode = String.Empty
                    myAcSupDebitNoteD.AcEInvoiceItemOriginCountryID = String.Empty
                    myAcSupDebitNoteD.ItemAdvanceCostAmount = 0
                    myAcSupDebitNoteD.ItemLocalAdvanceCostAmount = 0

                    ' Lines are collected in table order; the header totals below are summed from
                    ' this list.
                    mySupDebitNoteD.Add(myAcSupDebitNoteD)
                Next

                ' Header totals are plain sums of the line fields computed above. For the example
                ' line the gross total is 20, the discount 1, the tax 1.14 and the item total 19.
                mySupDebitNoteM.DocumentItemGrossTotal = mySupDebitNoteD.Sum(Function(x) x.ItemGrossTotal)
                mySupDebitNoteM.DocumentItemDiscountTotal = mySupDebitNoteD.Sum(Function(x) x.ItemDiscountAmount)
                mySupDebitNoteM.DocumentItemTaxTotal = mySupDebitNoteD.Sum(Function(x) x.ItemTaxAmount)
                mySupDebitNoteM.DocumentItemTotalPrice = mySupDebitNoteD.Sum(Function(x) x.ItemTotalPrice)
                mySupDebitNoteM.DocumentDiscountType = String.Empty
                mySupDebitNoteM.DocumentDiscountAmount = 0.0
                ' Net and final amounts are the sum of line totals including tax, 20.14 for the
                ' example. No document discount or cent balance is applied, so final equals net.
                mySupDebitNoteM.DocumentNetAmount = mySupDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                mySupDebitNoteM.DocumentCentBalance = 0.0
                mySupDebitNoteM.DocumentFinalAmount = mySupDebitNoteM.DocumentNetAmount
                mySupDebitNoteM.DocumentLocalItemTaxTotal = mySupDebitNoteD.Sum(Function(x) x.ItemLocalTaxAmount)
                mySupDebitNoteM.DocumentLocalItemTotalPrice = mySupDebitNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
                mySupDebitNoteM.DocumentLocalDiscountAmount = 0.0
                ' Summed from the local line totals including tax, like the Local sums around it;
                ' the final amount below equals it.
                mySupDebitNoteM.DocumentLocalNetAmount = mySupDebitNoteD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                mySupDebitNoteM.DocumentLocalCentBalance = 0.0
                mySupDebitNoteM.DocumentLocalFinalAmount = mySupDebitNoteM.DocumentLocalNetAmount
                mySupDebitNoteM.DocumentItemGrossTotalWithGST = mySupDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                mySupDebitNoteM.DocumentItemGrossTotalWithoutGST = mySupDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                mySupDebitNoteM.DocumentItemDiscountAmountWithGST = mySupDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                mySupDebitNoteM.DocumentItemDiscountAmountWithoutGST = mySupDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                mySupDebitNoteM.DocumentItemTotalPriceWithGST = mySupDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                mySupDebitNoteM.DocumentItemTotalPriceWithoutGST = mySupDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                mySupDebitNoteM.DocumentItemGSTAmount = mySupDebitNoteD.Sum(Function(x) x.ItemGSTAmount)
                mySupDebitNoteM.DocumentItemLocalGSTAmount = mySupDebitNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
                mySupDebitNoteM.DocumentLocalItemGrossTotal = mySupDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                mySupDebitNoteM.DocumentLocalItemGrossTotalWithGST = mySupDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                mySupDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = mySupDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                mySupDebitNoteM.DocumentLocalItemDiscountTotalWithGST = mySupDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                mySupDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = mySupDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                mySupDebitNoteM.DocumentItemGSTAdjustmentAmount = mySupDebitNoteD.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                mySupDebitNoteM.DocumentItemLocalGSTAdjustmentAmount = mySupDebitNoteD.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                mySupDebitNoteM.DocumentItemGSTSystemAmount = mySupDebitNoteD.Sum(Function(x) x.ItemGSTSystemAmount)
                mySupDebitNoteM.DocumentItemLocalGSTSystemAmount = mySupDebitNoteD.Sum(Function(x) x.ItemLocalGSTSystemAmount)
                mySupDebitNoteM.SSTExemptionCertNumber = String.Empty
                mySupDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                mySupDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                mySupDebitNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                mySupDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' E-invoice totals come from the sums. Excluding tax is the pre-tax total less the
                ' document discount, which is 0, so 19; including tax adds the tax to give 20.14;
                ' payable equals the final amount.
                mySupDebitNoteM.EInvoiceTotalDiscountValue = mySupDebitNoteM.DocumentItemDiscountAmountWithoutGST
                mySupDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
                mySupDebitNoteM.EInvoiceRoundingAmount = 0
                mySupDebitNoteM.EInvoiceTotalTaxAmount = mySupDebitNoteM.DocumentItemGSTAmount
                mySupDebitNoteM.EInvoiceTotalNetAmount = mySupDebitNoteM.DocumentItemTotalPriceWithoutGST
                mySupDebitNoteM.EInvoiceTotalExcludingTax = mySupDebitNoteM.DocumentItemTotalPriceWithoutGST - mySupDebitNoteM.DocumentDiscountAmount
                mySupDebitNoteM.EInvoiceTotalIncludingTax = mySupDebitNoteM.EInvoiceTotalExcludingTax + mySupDebitNoteM.DocumentItemGSTAmount
                mySupDebitNoteM.EInvoiceTotalPayableAmount = mySupDebitNoteM.DocumentFinalAmount
                mySupDebitNoteM.DocumentItemAdvanceCostAmount = mySupDebitNoteD.Sum(Function(x) x.ItemAdvanceCostAmount)
                mySupDebitNoteM.DocumentItemLocalAdvanceCostAmount = mySupDebitNoteD.Sum(Function(x) x.ItemLocalAdvanceCostAmount)
                ' The outputs are handed back only here, after every line has passed. An earlier
                ' Exit Function leaves the caller's objects as they were.
                paramAcSupDebitNoteM = mySupDebitNoteM
                paramAcSupDebitNoteD = mySupDebitNoteD

            Next
            myResult = True

        Catch ex As Exception
            ' A date or amount that does not convert fails the document like a failed check, so
            ' the caller sends the file to Error. Any other exception aborts the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError is set for every exception, but the caller throws it only when isHasError
            ' is False. Conversion errors therefore reach the log through ErrorMsg instead.
            paramError = ex.Message
            myResult = False
        End Try

        DoCalculate = myResult

    End Function


    ''' <summary>
    ''' Inserts one header row and its line rows through DataAdapter updates. The header takes most
    ''' fields from the built object, but its supplier e-invoice fields from the first row of the
    ''' Excel header table. Returns False with the exception message on any failure, such as a
    ''' column name the database table lacks or a value its column type refuses.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupDebitNoteM As AcSupDebitNoteM, ByRef paramMyAcSupDebitNoteD As List(Of AcSupDebitNoteD), ByRef paramError As String, ByRef paramAcSupDebitNoteMFromExcel As DataTable) As Boolean
        DoSaveToDatabase = False

        Try
            ' WHERE 1 = 2 returns no rows, so Fill gives empty tables that still carry the
            ' database columns. NewRow then offers every column, and the command builder derives
            ' its INSERT from the same query.
            Dim insSupDebitNoteMQuery As String = "SELECT * FROM AcSupDebitNoteM WHERE 1 = 2"
            Dim insSupDebitNoteDQuery As String = "SELECT * FROM AcSupDebitNoteD WHERE 1 = 2"

            ' This connection is separate from myConnection. The adapters open and close it around
            ' Fill; it is opened before the two updates so that both run in one transaction.
            Using dbCon As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
                'Define SqlDataAdapter and SqlCommandBuilder for each table
                Dim cmdSupDebitNoteM As New SqlClient.SqlDataAdapter(insSupDebitNoteMQuery, dbCon)
                ' The builders generate the insert commands that Update uses from each adapter's
                ' select; no insert command is written out here.
                Dim insertSupDebitNoteMCmd As New SqlClient.SqlCommandBuilder(cmdSupDebitNoteM)
                Dim cmdSupDebitNoteD As New SqlClient.SqlDataAdapter(insSupDebitNoteDQuery, dbCon)
                Dim insertSupDebitNoteDCmd As New SqlClient.SqlCommandBuilder(cmdSupDebitNoteD)

                'Define and apply DataTable Object
                Dim insertSupDebitNoteMDs As New DataTable("AcSupDebitNoteM")
                ' Fill opens the still-closed connection and closes it again on its own.
                cmdSupDebitNoteM.Fill(insertSupDebitNoteMDs)

                Dim insertSupDebitNoteDDs As New DataTable("AcSupDebitNoteD")
                cmdSupDebitNoteD.Fill(insertSupDebitNoteDDs)

                'Header table
                '------------
                Dim insertSupDebitNoteM As DataRow = insertSupDebitNoteMDs.NewRow
                insertSupDebitNoteM("AcSupDebitNoteMID") = paramMyAcSupDebitNoteM.AcSupDebitNoteMID
                insertSupDebitNoteM("AcSupplierID") = paramMyAcSupDebitNoteM.AcSupplierID
                insertSupDebitNoteM("AcLocationID") = paramMyAcSupDebitNoteM.AcLocationID
                insertSupDebitNoteM("DocumentDate") = paramMyAcSupDebitNoteM.DocumentDate
                ' An empty term falls back to CASH.
                insertSupDebitNoteM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupDebitNoteM.AcTermID), "CASH", paramMyAcSupDebitNoteM.AcTermID)
                insertSupDebitNoteM("SupplierDONumber") = paramMyAcSupDebitNoteM.SupplierDONumber
                insertSupDebitNoteM("SupplierInvoiceNumber") = paramMyAcSupDebitNoteM.SupplierInvoiceNumber
                insertSupDebitNoteM("DocumentItemGrossTotal") = paramMyAcSupDebitNoteM.DocumentItemGrossTotal
                insertSupDebitNoteM("DocumentItemDiscountTotal") = paramMyAcSupDebitNoteM.DocumentItemDiscountTotal
                insertSupDebitNoteM("DocumentItemTaxTotal") = paramMyAcSupDebitNoteM.DocumentItemTaxTotal
                insertSupDebitNoteM("DocumentItemTotalPrice") = paramMyAcSupDebitNoteM.DocumentItemTotalPrice
                insertSupDebitNoteM("DocumentDiscountType") = paramMyAcSupDebitNoteM.DocumentDiscountType
                insertSupDebitNoteM("DocumentDiscountAmount") = paramMyAcSupDebitNoteM.DocumentDiscountAmount
                insertSupDebitNoteM("DocumentNetAmount") = paramMyAcSupDebitNoteM.DocumentNetAmount
                insertSupDebitNoteM("DocumentCentBalance") = paramMyAcSupDebitNoteM.DocumentCentBalance
                insertSupDebitNoteM("DocumentFinalAmount") = paramMyAcSupDebitNoteM.DocumentFinalAmount
                insertSupDebitNoteM("AcCurrencyID") = paramMyAcSupDebitNoteM.AcCurrencyID
                insertSupDebitNoteM("CurrencyRate") = paramMyAcSupDebitNoteM.CurrencyRate
                insertSupDebitNoteM("DocumentLocalItemTaxTotal") = paramMyAcSupDebitNoteM.DocumentLocalItemTaxTotal
                insertSupDebitNoteM("DocumentLocalItemTotalPrice") = paramMyAcSupDebitNoteM.DocumentLocalItemTotalPrice
                insertSupDebitNoteM("DocumentLocalDiscountAmount") = paramMyAcSupDebitNoteM.DocumentLocalDiscountAmount
                insertSupDebitNoteM("DocumentLocalNetAmount") = paramMyAcSupDebitNoteM.DocumentLocalNetAmount
                insertSupDebitNoteM("DocumentLocalCentBalance") = paramMyAcSupDebitNoteM.DocumentLocalCentBalance
                insertSupDebitNoteM("DocumentLocalFinalAmount") = paramMyAcSupDebitNoteM.DocumentLocalFinalAmount
                insertSupDebitNoteM("AcSupInvoiceMID") = paramMyAcSupDebitNoteM.AcSupInvoiceMID
                insertSupDebitNoteM("DocumentReason") = paramMyAcSupDebitNoteM.DocumentReason
                insertSupDebitNoteM("RefDocumentNo") = paramMyAcSupDebitNoteM.RefDocumentNo
                insertSupDebitNoteM("DocumentRemark") = paramMyAcSupDebitNoteM.DocumentRemark
                insertSupDebitNoteM("ExtraRemark1") = paramMyAcSupDebitNoteM.ExtraRemark1
                insertSupDebitNoteM("ExtraRemark2") = paramMyAcSupDebitNoteM.ExtraRemark2
                insertSupDebitNoteM("ExtraRemark3") = paramMyAcSupDebitNoteM.ExtraRemark3
                insertSupDebitNoteM("ExtraRemark4") = paramMyAcSupDebitNoteM.ExtraRemark4
                insertSupDebitNoteM("DocumentNote") = paramMyAcSupDebitNoteM.DocumentNote
                insertSupDebitNoteM("IsCancel") = paramMyAcSupDebitNoteM.IsCancel
                insertSupDebitNoteM("CreateBy") = paramMyAcSupDebitNoteM.CreateBy
                insertSupDebitNoteM("CreateDate") = paramMyAcSupDebitNoteM.CreateDate
                insertSupDebitNoteM("EditBy") = paramMyAcSupDebitNoteM.EditBy
                insertSupDebitNoteM("EditDate") = paramMyAcSupDebitNoteM.EditDate
                insertSupDebitNoteM("Stamp") = paramMyAcSupDebitNoteM.Stamp
                insertSupDebitNoteM("ImportDeclarationNumber") = paramMyAcSupDebitNoteM.ImportDeclarationNumber
                insertSupDebitNoteM("AcCompanyID") = paramMyAcSupDebitNoteM.AcCompanyID
                insertSupDebitNoteM("IsEnableGST") = paramMyAcSupDebitNoteM.IsEnableGST
                insertSupDebitNoteM("DocumentItemGrossTotalWithGST") = paramMyAcSupDebitNoteM.DocumentItemGrossTotalWithGST
                insertSupDebitNoteM("DocumentItemGrossTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemGrossTotalWithoutGST
                insertSupDebitNoteM("DocumentItemDiscountAmountWithGST") = paramMyAcSupDebitNoteM.DocumentItemDiscountAmountWithGST
                insertSupDebitNoteM("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST
                insertSupDebitNoteM("DocumentItemTotalPriceWithGST") = paramMyAcSupDebitNoteM.DocumentItemTotalPriceWithGST
                insertSupDebitNoteM("DocumentItemTotalPriceWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST
                insertSupDebitNoteM("DocumentItemGSTAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTAmount
                insertSupDebitNoteM("DocumentItemLocalGSTAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTAmount
                insertSupDebitNoteM("DocumentLocalItemGrossTotal") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotal
                insertSupDebitNoteM("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotalWithGST
                insertSupDebitNoteM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                insertSupDebitNoteM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                insertSupDebitNoteM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
                insertSupDebitNoteM("AccountNoTrade") = paramMyAcSupDebitNoteM.AccountNoTrade
                insertSupDebitNoteM("AcAccountDepartmentID") = paramMyAcSupDebitNoteM.AcAccountDepartmentID
                insertSupDebitNoteM("AcAccountJobID") = paramMyAcSupDebitNoteM.AcAccountJobID
                insertSupDebitNoteM("AccountNoDiscount") = paramMyAcSupDebitNoteM.AccountNoDiscount
                insertSupDebitNoteM("AccountNoTax") = paramMyAcSupDebitNoteM.AccountNoTax
                insertSupDebitNoteM("IsDeferredGST") = paramMyAcSupDebitNoteM.IsDeferredGST
                insertSupDebitNoteM("GSTDocumentDate") = paramMyAcSupDebitNoteM.GSTDocumentDate
                insertSupDebitNoteM("DocumentItemGSTAdjustmentAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTAdjustmentAmount
                insertSupDebitNoteM("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTAdjustmentAmount
                insertSupDebitNoteM("DocumentItemGSTSystemAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTSystemAmount
                insertSupDebitNoteM("DocumentItemLocalGSTSystemAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTSystemAmount
                insertSupDebitNoteM("AcPurchaseGroupMID") = paramMyAcSupDebitNoteM.AcPurchaseGroupMID
                insertSupDebitNoteM("SSTExemptionCertNumber") = paramMyAcSupDebitNoteM.SSTExemptionCertNumber
                insertSupDebitNoteM("IsEnableSVT") = paramMyAcSupDebitNoteM.IsEnableSVT
                insertSupDebitNoteM("IsEnableSLT") = paramMyAcSupDebitNoteM.IsEnableSLT
                insertSupDebitNoteM("IsEnableEInvoiceMYS") = paramMyAcSupDebitNoteM.IsEnableEInvoiceMYS
                insertSupDebitNoteM("AcEInvoiceDocumentFlowID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentFlowID
                insertSupDebitNoteM("AcEInvoiceDocumentStatusID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentStatusID
                insertSupDebitNoteM("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentOverallStatusID
                ' Nothing on the object becomes DBNull in the row. DoCalculate leaves all these
                ' optional dates as Nothing, so every one of them is stored as a database null.
                If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    insertSupDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    insertSupDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    insertSupDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    insertSupDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    insertSupDebitNoteM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    insertSupDebitNoteM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    insertSupDebitNoteM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceEligibleSubmitDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    insertSupDebitNoteM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    insertSupDebitNoteM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    insertSupDebitNoteM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    insertSupDebitNoteM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceEligibleCancelDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    insertSupDebitNoteM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceEligibleCancelDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateTo
                End If
                insertSupDebitNoteM("IsConsolidatedEInvoice") = paramMyAcSupDebitNoteM.IsConsolidatedEInvoice
                insertSupDebitNoteM("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupDebitNoteM.EInvoiceDocumentNumber_Consolidated
                ' The supplier name comes from the first Excel row of the document, not from the
                ' company value set in DoCalculate. The cell is copied as it is, so an empty cell
                ' stores empty text or a null.
                insertSupDebitNoteM("EInvoiceRegName_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceRegName_Supplier")
                insertSupDebitNoteM("EInvoiceRegName_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegName_Buyer
                insertSupDebitNoteM("EInvoiceRegTIN_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceRegTIN_Supplier")
                insertSupDebitNoteM("EInvoiceRegNumber_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceRegNumber_Supplier")
                insertSupDebitNoteM("EInvoiceSupplierIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceSupplierIsMalaysian
                insertSupDebitNoteM("EInvoiceSupplierRegType") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceSupplierRegType")
                insertSupDebitNoteM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                insertSupDebitNoteM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                insertSupDebitNoteM("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_BRN
                insertSupDebitNoteM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                insertSupDebitNoteM("EInvoiceRegSSTNumber_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceRegSSTNumber_Supplier")
                insertSupDebitNoteM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                insertSupDebitNoteM("EInvoiceRegEmail_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceRegEmail_Supplier")
                insertSupDebitNoteM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                insertSupDebitNoteM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                insertSupDebitNoteM("EInvoiceRegTIN_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegTIN_Buyer
                insertSupDebitNoteM("EInvoiceRegNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegNumber_Buyer
                insertSupDebitNoteM("EInvoiceBuyerIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceBuyerIsMalaysian
                insertSupDebitNoteM("EInvoiceBuyerRegType") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegType
                insertSupDebitNoteM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                insertSupDebitNoteM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                insertSupDebitNoteM("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_BRN
                insertSupDebitNoteM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                insertSupDebitNoteM("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegSSTNumber_Buyer
                insertSupDebitNoteM("EInvoiceRegEmail_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegEmail_Buyer
                ' The supplier address, state, country and contact number also come from that
                ' Excel row, while the buyer block keeps the company values.
                insertSupDebitNoteM("EInvoiceAddressLine0_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceAddressLine0_Supplier")
                insertSupDebitNoteM("EInvoiceAddressLine1_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceAddressLine1_Supplier")
                insertSupDebitNoteM("EInvoiceAddressLine2_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceAddressLine2_Supplier")
                insertSupDebitNoteM("EInvoiceAddressPostalZone_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceAddressPostalZone_Supplier")
                insertSupDebitNoteM("EInvoiceAddressCityName_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceAddressCityName_Supplier")
                insertSupDebitNoteM("AcEInvoiceAddressStateID_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Supplier")
                insertSupDebitNoteM("AcEInvoiceAddressCountryID_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Supplier")
                insertSupDebitNoteM("EInvoiceAddressLine0_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine0_Buyer
                insertSupDebitNoteM("EInvoiceAddressLine1_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine1_Buyer
                insertSupDebitNoteM("EInvoiceAddressLine2_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine2_Buyer
                insertSupDebitNoteM("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressPostalZone_Buyer
                insertSupDebitNoteM("EInvoiceAddressCityName_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressCityName_Buyer
                insertSupDebitNoteM("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_Buyer
                insertSupDebitNoteM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_Buyer
                insertSupDebitNoteM("EInvoiceRegContactNumber_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceRegContactNumber_Supplier")
                insertSupDebitNoteM("EInvoiceRegContactNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegContactNumber_Buyer
                ' The version was copied from the e-invoice client when the header was built.
                insertSupDebitNoteM("EInvoiceVersion") = paramMyAcSupDebitNoteM.EInvoiceVersion
                insertSupDebitNoteM("AcEInvoiceDocumentTypeID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentTypeID
                insertSupDebitNoteM("EInvoiceDocumentNumber") = paramMyAcSupDebitNoteM.EInvoiceDocumentNumber
                insertSupDebitNoteM("EInvoiceValidationUUID_Original") = paramMyAcSupDebitNoteM.EInvoiceValidationUUID_Original
                insertSupDebitNoteM("EInvoiceCancelReason") = paramMyAcSupDebitNoteM.EInvoiceCancelReason
                insertSupDebitNoteM("EInvoiceDate") = paramMyAcSupDebitNoteM.EInvoiceDate
                ' The column name differs in case from the property, which holds the document date
                ' plus the clock time.
                insertSupDebitNoteM("EInvoiceDateTime") = paramMyAcSupDebitNoteM.EInvoicedatetime
                insertSupDebitNoteM("EInvoiceIssuerDigitalSignature") = paramMyAcSupDebitNoteM.EInvoiceIssuerDigitalSignature
                insertSupDebitNoteM("AcEInvoiceCurrencyID") = paramMyAcSupDebitNoteM.AcEInvoiceCurrencyID
                insertSupDebitNoteM("EInvoiceCurrencyRate") = paramMyAcSupDebitNoteM.EInvoiceCurrencyRate
                insertSupDebitNoteM("AcEInvoiceBillingFrequencyID") = paramMyAcSupDebitNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcSupDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    insertSupDebitNoteM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceBillingPeriodStartDate") = paramMyAcSupDebitNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcSupDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    insertSupDebitNoteM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceBillingPeriodEndDate") = paramMyAcSupDebitNoteM.EInvoiceBillingPeriodEndDate
                End If
                insertSupDebitNoteM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                insertSupDebitNoteM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                insertSupDebitNoteM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                insertSupDebitNoteM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                insertSupDebitNoteM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                insertSupDebitNoteM("EInvoiceTotalExcludingTax") = paramMyAcSupDebitNoteM.EInvoiceTotalExcludingTax
                insertSupDebitNoteM("EInvoiceTotalIncludingTax") = paramMyAcSupDebitNoteM.EInvoiceTotalIncludingTax
                insertSupDebitNoteM("EInvoiceTotalNetAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalNetAmount
                insertSupDebitNoteM("EInvoiceTotalDiscountValue") = paramMyAcSupDebitNoteM.EInvoiceTotalDiscountValue
                insertSupDebitNoteM("EInvoiceTotalFeeChargeAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalFeeChargeAmount
                insertSupDebitNoteM("EInvoiceTotalTaxAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalTaxAmount
                insertSupDebitNoteM("EInvoiceTotalPayableAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalPayableAmount
                insertSupDebitNoteM("EInvoiceRoundingAmount") = paramMyAcSupDebitNoteM.EInvoiceRoundingAmount
                insertSupDebitNoteM("AcEInvoicePaymentModeID") = paramMyAcSupDebitNoteM.AcEInvoicePaymentModeID
                insertSupDebitNoteM("EInvoiceSupplierBankAccountNumber") = paramMyAcSupDebitNoteM.EInvoiceSupplierBankAccountNumber
                insertSupDebitNoteM("EInvoicePaymentTerms") = paramMyAcSupDebitNoteM.EInvoicePaymentTerms
                insertSupDebitNoteM("EInvoicePrePaymentAmount") = paramMyAcSupDebitNoteM.EInvoicePrePaymentAmount
                If paramMyAcSupDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
                    insertSupDebitNoteM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoicePrePaymentDate") = paramMyAcSupDebitNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcSupDebitNoteM.EInvoicePrePaymentdatetime Is Nothing Then
                    insertSupDebitNoteM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoicePrePaymentDateTime") = paramMyAcSupDebitNoteM.EInvoicePrePaymentdatetime
                End If
                insertSupDebitNoteM("EInvoicePrePaymentReferenceNumber") = paramMyAcSupDebitNoteM.EInvoicePrePaymentReferenceNumber
                insertSupDebitNoteM("EInvoiceBillReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceBillReferenceNumber
                insertSupDebitNoteM("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupDebitNoteM.EInvoiceIsShippingRecipientApplicable
                insertSupDebitNoteM("EInvoiceIsBillingSameAsShipping") = paramMyAcSupDebitNoteM.EInvoiceIsBillingSameAsShipping
                insertSupDebitNoteM("EInvoiceShippingRecipientName") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientName
                insertSupDebitNoteM("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine0
                insertSupDebitNoteM("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine1
                insertSupDebitNoteM("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine2
                insertSupDebitNoteM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                insertSupDebitNoteM("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressCityName
                insertSupDebitNoteM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                insertSupDebitNoteM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                insertSupDebitNoteM("EInvoiceShippingRecipientTIN") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientTIN
                insertSupDebitNoteM("EInvoiceShippingRecipientRegNumber") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber
                insertSupDebitNoteM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                insertSupDebitNoteM("EInvoiceShippingRecipientRegType") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegType
                insertSupDebitNoteM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                insertSupDebitNoteM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                insertSupDebitNoteM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                insertSupDebitNoteM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                insertSupDebitNoteM("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceCustomsFormReferenceNumber
                insertSupDebitNoteM("EInvoiceIncoterms") = paramMyAcSupDebitNoteM.EInvoiceIncoterms
                insertSupDebitNoteM("EInvoiceFreeTradeAgreement") = paramMyAcSupDebitNoteM.EInvoiceFreeTradeAgreement
                insertSupDebitNoteM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                insertSupDebitNoteM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                insertSupDebitNoteM("EInvoiceAdditionalDiscountAmount") = paramMyAcSupDebitNoteM.EInvoiceAdditionalDiscountAmount
                insertSupDebitNoteM("EInvoiceAdditionalFeeAmount") = paramMyAcSupDebitNoteM.EInvoiceAdditionalFeeAmount
                insertSupDebitNoteM("EInvoiceOtherChargesIsEnabled") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesIsEnabled
                insertSupDebitNoteM("EInvoiceOtherChargesAmount") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesAmount
                insertSupDebitNoteM("EInvoiceOtherChargesReason") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesReason
                insertSupDebitNoteM("EInvoiceSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceSubmissionUUID
                insertSupDebitNoteM("EInvoiceValidationUUID") = paramMyAcSupDebitNoteM.EInvoiceValidationUUID
                If paramMyAcSupDebitNoteM.EInvoiceValidationdatetime Is Nothing Then
                    insertSupDebitNoteM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceValidationDateTime") = paramMyAcSupDebitNoteM.EInvoiceValidationdatetime
                End If
                If paramMyAcSupDebitNoteM.EInvoiceValidationDate Is Nothing Then
                    insertSupDebitNoteM("EInvoiceValidationDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceValidationDate") = paramMyAcSupDebitNoteM.EInvoiceValidationDate
                End If
                insertSupDebitNoteM("EInvoiceValidationLink") = paramMyAcSupDebitNoteM.EInvoiceValidationLink
                insertSupDebitNoteM("EInvoiceSubmissionDocumentUUID") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentUUID
                insertSupDebitNoteM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                insertSupDebitNoteM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                insertSupDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                insertSupDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                insertSupDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                insertSupDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    insertSupDebitNoteM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceSubmissionRequestDate") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestDate
                End If
                insertSupDebitNoteM("EInvoiceSubmissionRequestBy") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestBy
                insertSupDebitNoteM("EInvoiceSubmissionRequestBody") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    insertSupDebitNoteM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceSubmissionResponseDate") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseDate
                End If
                insertSupDebitNoteM("EInvoiceSubmissionResponseBy") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseBy
                insertSupDebitNoteM("EInvoiceSubmissionResponseBody") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseBody
                insertSupDebitNoteM("EInvoiceSubmissionResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseIsError
                insertSupDebitNoteM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                insertSupDebitNoteM("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorCode
                insertSupDebitNoteM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                insertSupDebitNoteM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                insertSupDebitNoteM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    insertSupDebitNoteM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceGetSubmissionRequestDate") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If
                insertSupDebitNoteM("EInvoiceGetSubmissionRequestBy") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestBy
                insertSupDebitNoteM("EInvoiceGetSubmissionRequestBody") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    insertSupDebitNoteM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceGetSubmissionResponseDate") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If
                insertSupDebitNoteM("EInvoiceGetSubmissionResponseBy") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseBy
                insertSupDebitNoteM("EInvoiceGetSubmissionResponseBody") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseBody
                insertSupDebitNoteM("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseIsError
                insertSupDebitNoteM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                insertSupDebitNoteM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                insertSupDebitNoteM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                insertSupDebitNoteM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                insertSupDebitNoteM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived Is Nothing Then
                    insertSupDebitNoteM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived
                End If
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued Is Nothing Then
                    insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued
                End If
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived Is Nothing Then
                    insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived
                End If
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated Is Nothing Then
                    insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated
                End If
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime Is Nothing Then
                    insertSupDebitNoteM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime
                End If
                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime Is Nothing Then
                    insertSupDebitNoteM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime
                End If
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                insertSupDebitNoteM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcSupDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    insertSupDebitNoteM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceCancelRequestDate") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestDate
                End If
                insertSupDebitNoteM("EInvoiceCancelRequestBy") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestBy
                insertSupDebitNoteM("EInvoiceCancelRequestBody") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestBody
                If paramMyAcSupDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    insertSupDebitNoteM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceCancelResponseDate") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseDate
                End If
                insertSupDebitNoteM("EInvoiceCancelResponseBy") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseBy
                insertSupDebitNoteM("EInvoiceCancelResponseBody") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseBody
                insertSupDebitNoteM("EInvoiceCancelResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseIsError
                insertSupDebitNoteM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                insertSupDebitNoteM("EInvoiceCancelResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorCode
                insertSupDebitNoteM("EInvoiceCancelResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorMessage
                insertSupDebitNoteM("EInvoiceCancelResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorTarget
                insertSupDebitNoteM("EInvoiceCancelResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorDetails
                insertSupDebitNoteM("EInvoiceProcessStamp") = paramMyAcSupDebitNoteM.EInvoiceProcessStamp
                insertSupDebitNoteM("EInvoiceProcessName") = paramMyAcSupDebitNoteM.EInvoiceProcessName
                insertSupDebitNoteM("EInvoiceProcessBy") = paramMyAcSupDebitNoteM.EInvoiceProcessBy
                If paramMyAcSupDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
                    insertSupDebitNoteM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceProcessStartDate") = paramMyAcSupDebitNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcSupDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
                    insertSupDebitNoteM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    insertSupDebitNoteM("EInvoiceProcessEndDate") = paramMyAcSupDebitNoteM.EInvoiceProcessEndDate
                End If
                insertSupDebitNoteM("EInvoiceProcessLog") = paramMyAcSupDebitNoteM.EInvoiceProcessLog
                insertSupDebitNoteM("EInvoiceSEPSelfServiceUrl") = paramMyAcSupDebitNoteM.EInvoiceSEPSelfServiceUrl
                insertSupDebitNoteM("EInvoiceMatchType") = paramMyAcSupDebitNoteM.EInvoiceMatchType
                insertSupDebitNoteM("EInvoiceMatchDocumentNo") = paramMyAcSupDebitNoteM.EInvoiceMatchDocumentNo
                insertSupDebitNoteM("EInvoiceMatchReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceMatchReferenceNumber
                insertSupDebitNoteM("DocumentItemAdvanceCostAmount") = paramMyAcSupDebitNoteM.DocumentItemAdvanceCostAmount
                insertSupDebitNoteM("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalAdvanceCostAmount
                insertSupDebitNoteM("AdvanceCostCalculationMethod") = paramMyAcSupDebitNoteM.AdvanceCostCalculationMethod

                ' The header row is added to its table before the lines; nothing reaches the
                ' database until Update runs.
                insertSupDebitNoteMDs.Rows.Add(insertSupDebitNoteM)

                'Item table
                '----------
                For Each rowDataInfo As AcSupDebitNoteD In paramMyAcSupDebitNoteD
                    Dim insertSupDebitNoteD As DataRow = insertSupDebitNoteDDs.NewRow
                    insertSupDebitNoteD("AcSupDebitNoteDID") = rowDataInfo.AcSupDebitNoteDID
                    insertSupDebitNoteD("AcSupDebitNoteMID") = rowDataInfo.AcSupDebitNoteMID
                    insertSupDebitNoteD("ItemNo") = rowDataInfo.ItemNo
                    insertSupDebitNoteD("ItemDisplaySeq") = rowDataInfo.ItemDisplaySeq
                    insertSupDebitNoteD("AcCompanyID") = rowDataInfo.AcCompanyID
                    insertSupDebitNoteD("AcStockID") = rowDataInfo.AcStockID
                    insertSupDebitNoteD("AcStockUOMID") = rowDataInfo.AcStockUOMID
                    insertSupDebitNoteD("ItemUnitPrice") = rowDataInfo.ItemUnitPrice
                    insertSupDebitNoteD("ItemQuantity") = rowDataInfo.ItemQuantity
                    insertSupDebitNoteD("ItemGrossTotal") = rowDataInfo.ItemGrossTotal
                    ' Nothing becomes DBNull for these columns. DoCalculate fills each of them,
                    ' with empty text where it has no value, so empty text is what gets stored.
                    insertSupDebitNoteD("ItemDiscountType") = If(rowDataInfo.ItemDiscountType Is Nothing, DBNull.Value, rowDataInfo.ItemDiscountType)
                    insertSupDebitNoteD("ItemDiscountAmount") = rowDataInfo.ItemDiscountAmount
                    insertSupDebitNoteD("ItemTaxInput") = rowDataInfo.ItemTaxInput
                    insertSupDebitNoteD("ItemTaxAmount") = rowDataInfo.ItemTaxAmount
                    insertSupDebitNoteD("ItemTotalPrice") = rowDataInfo.ItemTotalPrice
                    ' The currency rate is stored on each line as well as on the header, with the
                    ' same value.
                    insertSupDebitNoteD("ItemCurrencyRate") = rowDataInfo.ItemCurrencyRate
                    insertSupDebitNoteD("ItemLocalGrossTotal") = rowDataInfo.ItemLocalGrossTotal
                    insertSupDebitNoteD("ItemLocalDiscountAmount") = rowDataInfo.ItemLocalDiscountAmount
                    insertSupDebitNoteD("ItemLocalTaxAmount") = rowDataInfo.ItemLocalTaxAmount
                    insertSupDebitNoteD("ItemLocalTotalPrice") = rowDataInfo.ItemLocalTotalPrice
                    insertSupDebitNoteD("ItemRemark1") = If(rowDataInfo.ItemRemark1 Is Nothing, DBNull.Value, rowDataInfo.ItemRemark1)
                    insertSupDebitNoteD("ItemRemark2") = If(rowDataInfo.ItemRemark2 Is Nothing, DBNull.Value, rowDataInfo.ItemRemark2)
                    insertSupDebitNoteD("MatchIsActive") = rowDataInfo.MatchIsActive
                    insertSupDebitNoteD("MatchType") = If(rowDataInfo.MatchType Is Nothing, DBNull.Value, rowDataInfo.MatchType)
                    insertSupDebitNoteD("MatchDocumentNo") = If(rowDataInfo.MatchDocumentNo Is Nothing, DBNull.Value, rowDataInfo.MatchDocumentNo)
                    insertSupDebitNoteD("MatchItemNo") = rowDataInfo.MatchItemNo
                    insertSupDebitNoteD("SupplierSKU") = rowDataInfo.SupplierSKU
                    insertSupDebitNoteD("CreateBy") = If(rowDataInfo.CreateBy Is Nothing, DBNull.Value, rowDataInfo.CreateBy)
                    insertSupDebitNoteD("CreateDate") = If(rowDataInfo.CreateDate Is Nothing, DBNull.Value, rowDataInfo.CreateDate)
                    insertSupDebitNoteD("EditBy") = If(rowDataInfo.EditBy Is Nothing, DBNull.Value, rowDataInfo.EditBy)
                    insertSupDebitNoteD("EditDate") = If(rowDataInfo.EditDate Is Nothing, DBNull.Value, rowDataInfo.EditDate)
                    insertSupDebitNoteD("Stamp") = rowDataInfo.Stamp
                    insertSupDebitNoteD("AcLocationID") = rowDataInfo.AcLocationID
                    insertSupDebitNoteD("AcTaxID") = If(rowDataInfo.AcTaxID Is Nothing, DBNull.Value, rowDataInfo.AcTaxID)
                    insertSupDebitNoteD("ItemIsGSTInclusive") = rowDataInfo.ItemIsGSTInclusive
                    insertSupDebitNoteD("ItemIsCapitalGoods") = rowDataInfo.ItemIsCapitalGoods
                    insertSupDebitNoteD("ItemGSTPercent") = rowDataInfo.ItemGSTPercent
                    insertSupDebitNoteD("ItemUnitPriceInput") = rowDataInfo.ItemUnitPriceInput
                    insertSupDebitNoteD("ItemUnitPriceWithGST") = rowDataInfo.ItemUnitPriceWithGST
                    insertSupDebitNoteD("ItemUnitPriceWithoutGST") = rowDataInfo.ItemUnitPriceWithoutGST
                    insertSupDebitNoteD("ItemGrossTotalWithGST") = rowDataInfo.ItemGrossTotalWithGST
                    insertSupDebitNoteD("ItemGrossTotalWithoutGST") = rowDataInfo.ItemGrossTotalWithoutGST
                    insertSupDebitNoteD("ItemDiscountAmountWithGST") = rowDataInfo.ItemDiscountAmountWithGST
                    insertSupDebitNoteD("ItemDiscountAmountWithoutGST") = rowDataInfo.ItemDiscountAmountWithoutGST
                    insertSupDebitNoteD("ItemTotalPriceWithGST") = rowDataInfo.ItemTotalPriceWithGST
                    insertSupDebitNoteD("ItemTotalPriceWithoutGST") = rowDataInfo.ItemTotalPriceWithoutGST
                    insertSupDebitNoteD("ItemGSTAmount") = rowDataInfo.ItemGSTAmount
                    insertSupDebitNoteD("ItemLocalGSTAmount") = rowDataInfo.ItemLocalGSTAmount
                    insertSupDebitNoteD("ItemLocalGrossTotalWithGST") = rowDataInfo.ItemLocalGrossTotalWithGST
                    insertSupDebitNoteD("ItemLocalGrossTotalWithoutGST") = rowDataInfo.ItemLocalGrossTotalWithoutGST
                    insertSupDebitNoteD("ItemLocalDiscountAmountWithGST") = rowDataInfo.ItemLocalDiscountAmountWithGST
                    insertSupDebitNoteD("ItemLocalDiscountAmountWithoutGST") = rowDataInfo.ItemLocalDiscountAmountWithoutGST
                    insertSupDebitNoteD("ItemLocalTotalPriceWithGST") = rowDataInfo.ItemLocalTotalPriceWithGST
                    insertSupDebitNoteD("ItemLocalTotalPriceWithoutGST") = rowDataInfo.ItemLocalTotalPriceWithoutGST
                    insertSupDebitNoteD("AccountNoItem") = rowDataInfo.AccountNoItem
                    insertSupDebitNoteD("AccountNoGST") = rowDataInfo.AccountNoGST
                    insertSupDebitNoteD("AcAccountDepartmentID") = rowDataInfo.AcAccountDepartmentID
                    insertSupDebitNoteD("AcAccountJobID") = rowDataInfo.AcAccountJobID
                    insertSupDebitNoteD("AccountNoDeferredGST") = rowDataInfo.AccountNoDeferredGST
                    insertSupDebitNoteD("ItemGSTAdjustmentAmount") = rowDataInfo.ItemGSTAdjustmentAmount
                    insertSupDebitNoteD("ItemGSTSystemAmount") = rowDataInfo.ItemGSTSystemAmount
                    insertSupDebitNoteD("ItemLocalGSTAdjustmentAmount") = rowDataInfo.ItemLocalGSTAdjustmentAmount
                    insertSupDebitNoteD("ItemLocalGSTSystemAmount") = rowDataInfo.ItemLocalGSTSystemAmount
                    insertSupDebitNoteD("AcTariffID") = If(rowDataInfo.AcTariffID Is Nothing, DBNull.Value, rowDataInfo.AcTariffID)
                    insertSupDebitNoteD("StockBarcode") = If(rowDataInfo.StockBarcode Is Nothing, DBNull.Value, rowDataInfo.StockBarcode)
                    insertSupDebitNoteD("ItemRemark3") = If(rowDataInfo.ItemRemark3 Is Nothing, DBNull.Value, rowDataInfo.ItemRemark3)
                    insertSupDebitNoteD("AcEInvoiceItemClassificationID") = If(rowDataInfo.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, rowDataInfo.AcEInvoiceItemClassificationID)
                    insertSupDebitNoteD("EInvoiceItemDescription") = rowDataInfo.EInvoiceItemDescription
                    insertSupDebitNoteD("EInvoiceItemUnitPrice") = rowDataInfo.EInvoiceItemUnitPrice
                    insertSupDebitNoteD("AcEInvoiceItemTaxTypeID") = rowDataInfo.AcEInvoiceItemTaxTypeID
                    insertSupDebitNoteD("EInvoiceItemTaxRate") = rowDataInfo.EInvoiceItemTaxRate
                    insertSupDebitNoteD("EInvoiceItemTaxAmount") = rowDataInfo.EInvoiceItemTaxAmount
                    insertSupDebitNoteD("EInvoiceItemTaxExemptionDetails") = If(rowDataInfo.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, rowDataInfo.EInvoiceItemTaxExemptionDetails)
                    insertSupDebitNoteD("EInvoiceItemAmountExemptedFromTax") = rowDataInfo.EInvoiceItemAmountExemptedFromTax
                    insertSupDebitNoteD("EInvoiceItemSubTotal") = rowDataInfo.EInvoiceItemSubTotal
                    insertSupDebitNoteD("EInvoiceItemTotalExcludingTax") = rowDataInfo.EInvoiceItemTotalExcludingTax
                    insertSupDebitNoteD("EInvoiceItemQuantity") = rowDataInfo.EInvoiceItemQuantity
                    insertSupDebitNoteD("EInvoiceItemMeasurement") = If(rowDataInfo.EInvoiceItemMeasurement Is Nothing, DBNull.Value, rowDataInfo.EInvoiceItemMeasurement)
                    insertSupDebitNoteD("EInvoiceItemDiscountRate") = rowDataInfo.EInvoiceItemDiscountRate
                    insertSupDebitNoteD("EInvoiceItemDiscountAmount") = rowDataInfo.EInvoiceItemDiscountAmount
                    insertSupDebitNoteD("EInvoiceItemFeeChargeRate") = rowDataInfo.EInvoiceItemFeeChargeRate
                    insertSupDebitNoteD("EInvoiceItemFeeChargeAmount") = rowDataInfo.EInvoiceItemFeeChargeAmount
                    insertSupDebitNoteD("EInvoiceItemProductTariffCode") = If(rowDataInfo.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, rowDataInfo.EInvoiceItemProductTariffCode)
                    insertSupDebitNoteD("AcEInvoiceItemOriginCountryID") = If(rowDataInfo.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, rowDataInfo.AcEInvoiceItemOriginCountryID)
                    insertSupDebitNoteD("ItemAdvanceCostAmount") = rowDataInfo.ItemAdvanceCostAmount
                    insertSupDebitNoteD("ItemLocalAdvanceCostAmount") = rowDataInfo.ItemLocalAdvanceCostAmount

                    ' Line rows are only staged here; the Update calls below send them after the
                    ' header.
                    insertSupDebitNoteDDs.Rows.Add(insertSupDebitNoteD)
                Next

                'Execute DataAdapter update command
                '----------------------------------
                ' Header rows are inserted before line rows, in one transaction. If the line
                ' insert fails, the header insert is rolled back and DoSyncData ends the run.
                dbCon.Open()
                ' Disposing an uncommitted transaction at the end of the Using block rolls it
                ' back. That is how a failure in either Update or in Commit undoes the header
                ' insert.
                Using myTransaction As SqlClient.SqlTransaction = dbCon.BeginTransaction()
                    cmdSupDebitNoteM.SelectCommand.Transaction = myTransaction
                    cmdSupDebitNoteD.SelectCommand.Transaction = myTransaction
                    cmdSupDebitNoteM.Update(insertSupDebitNoteMDs)
                    cmdSupDebitNoteD.Update(insertSupDebitNoteDDs)
                    myTransaction.Commit()
                End Using

            End Using  'dbCon


            ' Reached only after Commit. Any exception from building rows, Update or Commit goes
            ' to the Catch, with the transaction already disposed.
            DoSaveToDatabase = True

        Catch ex As Exception
            ' The caller throws this message, which ends the run and leaves the current file in
            ' the import folder.
            paramError = ex.Message
            DoSaveToDatabase = False
        End Try
    End Function

    ''' <summary>
    ''' Runs the posting procedure for one saved document on its own connection, outside the save
    ''' transaction. Returns True once the procedure completes without an exception; no result set
    ''' or return value is read.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcSupDebitNoteM As AcSupDebitNoteM,
                                     ByRef paramError As String) As Boolean

        DoPostingTransaction = False 'default value

        Try
            Using dbConPosting As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
                dbConPosting.Open()
                ' A text command that EXECs the procedure with one named parameter. The timeout
                ' allows up to 600 seconds before the call fails and the run ends.
                Dim sqlCmdPosting As New SqlClient.SqlCommand("EXEC pfPostSupDebitNoteEInvoice @AcSupDebitNoteMID",
                                                              dbConPosting) With {
                                                                  .CommandType = CommandType.Text,
                                                                  .CommandTimeout = 600
                                                              }

                ' AddWithValue infers the SQL type from the .NET string, so the document number is
                ' sent as Unicode text.
                sqlCmdPosting.Parameters.AddWithValue("AcSupDebitNoteMID", paramMyAcSupDebitNoteM.AcSupDebitNoteMID)

                sqlCmdPosting.ExecuteNonQuery()
                dbConPosting.Close()
            End Using
            DoPostingTransaction = True
        Catch ex As Exception
            ' A procedure error arrives here as an exception. The caller throws its message, and
            ' the saved document stays unposted.
            paramError = ex.Message
            DoPostingTransaction = False
        End Try
    End Function


    ''' <summary>
    ''' Lists the Excel columns a file must have. IsValidExcelColumns requires all of them, so
    ''' adding a name here makes it mandatory for every file.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With Me.FExpectedColumnList
            ' Cleared first because the list is a field that lasts across runs; without it each
            ' run would add the same names again.
            .Clear()
            'Header Table
            .Add("AcSupDebitNoteMID")
            .Add("DocumentDate")
            .Add("CurrencyCode")
            .Add("CurrencyRate")

            'Item Table
            .Add("ItemRemark1")
            .Add("ItemUnitPrice")
            .Add("ItemQuantity")
            .Add("ItemGrossTotal")
            .Add("ItemDiscountAmount")
            ' TaxType and AcEInvoiceItemTaxTypeID must both be present as columns, but empty cells
            ' are allowed; DoCalculate's tax rules decide what an empty cell means.
            .Add("TaxType")
            .Add("ItemTaxAmount")
            .Add("ItemTotalPrice")
            .Add("MatchDocumentNo")
            .Add("AcEInvoiceItemClassificationID")
            .Add("AcEInvoiceItemTaxTypeID")


            ' These supplier columns are required even though DoCalculate does not read them.
            ' DoSaveToDatabase copies them from the first Excel row into the header's supplier
            ' e-invoice fields.
            .Add("EInvoiceRegName_Supplier")
            .Add("EInvoiceRegTIN_Supplier")
            .Add("EInvoiceRegNumber_Supplier")
            .Add("EInvoiceSupplierRegType")
            .Add("EInvoiceRegSSTNumber_Supplier")
            .Add("EInvoiceRegEmail_Supplier")
            .Add("EInvoiceAddressLine0_Supplier")
            .Add("EInvoiceAddressLine1_Supplier")
            .Add("EInvoiceAddressLine2_Supplier")
            .Add("EInvoiceAddressPostalZone_Supplier")
            .Add("EInvoiceAddressCityName_Supplier")
            .Add("AcEInvoiceAddressStateID_Supplier")
            .Add("AcEInvoiceAddressCountryID_Supplier")
            .Add("EInvoiceRegContactNumber_Supplier")


        End With
    End Sub

    ''' <summary>
    ''' Checks that the first table has every name in FExpectedColumnList and adds each missing one
    ''' to paramColumnsNotFound, in list order. Returns True only when none is missing; extra
    ''' columns in the file are ignored.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        IsValidExcelColumns = False

        Try
            Dim errCount As Integer = 0
            For Each col In Me.FExpectedColumnList
                ' A dataset that is Nothing or has no table makes this throw. The Catch then
                ' returns False with the names collected so far, none in that case, so the caller
                ' logs the invalid-format heading with no columns listed under it.
                If dsExcelImported.Tables(0).Columns.IndexOf(col) < 0 Then
                    errCount += 1
                    paramColumnsNotFound.Add(col)
                End If
            Next
            If errCount = 0 Then
                IsValidExcelColumns = True
            Else
                IsValidExcelColumns = False
            End If
        Catch ex As Exception
            ' Any exception counts as an invalid file, so the caller moves the file to Error
            ' rather than ending the run.
            IsValidExcelColumns = False
        End Try
    End Function
End Class
