Imports System.Data.SqlClient
Imports System.IO
Imports Atp.Ftp
Imports System.Text
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraRichEdit.Layout
Imports ValbeRo.EldeNix

''' <summary>
''' Integration task that reads debit-note spreadsheets from ImportPath and builds one
''' AcCusDebitNoteM header with AcCusDebitNoteD lines per document number. It saves and posts each
''' document, then moves the file to the Processed or Error folder beneath the import folder.
''' </summary>
Public Class SmartIntegrationTaskRun_FENNEVEX_IMPORT_CUS_DEBIT_NOTE

    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced in each DoSyncData run. The settings, customer and tax lookups use it without
    ''' opening it here.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Holds the header names a sheet must have. DoSyncData refills it through
    ''' DoInit_ExpectedColumnList at the start of every run, and IsValidExcelColumns reads it for
    ''' each file. If it were empty, the column check would find nothing missing and pass every
    ''' file, and the later ToTable calls would then fail on the first absent column instead.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' isHasError and ErrorMsg carry a failed check out of DoCalculate. DoSyncData logs them and
    ''' clears both before the next document.
    ''' </summary>
    Private isHasError As Boolean = False
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Set when any document in the current file fails a check. It decides the file's destination
    ''' and is cleared after the move.
    ''' </summary>
    Private isMoveToError As Boolean = False
    ''' <summary>
    ''' Adds nothing of its own. The trigger method goes straight to the base implementation, and
    ''' all the import work sits in the DoSyncData override below.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' The task identifier is the only setup done at construction. Every flag and the
        ' connection are reset at the start of DoSyncData instead, so one instance can run many
        ' times.
        AcIntegrationTaskMID = IntegrationTaskEnum.FENNEVEX_IMPORT_CUS_DEBIT_NOTE
    End Sub

    ''' <summary>
    ''' Walks the import folder one file at a time. For each file it checks the headers, splits the
    ''' rows by AcCusDebitNoteMID, and for every number not reported as existing it runs
    ''' DoCalculate, DoSaveToDatabase and DoPostingTransaction in that order, then moves the file. A
    ''' failed save, a failed posting or an unexpected calculation error throws to the outer
    ''' handler, which ends the run at once. The current file and every file after it then stay in
    ''' the import folder, while documents already saved and posted stay in the database.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        Dim myNewSyncDateTime As String
        Dim i As Integer = 0
        Dim SourceFilePath As String = String.Empty

        MyBase.DoSyncData()
        myNewSyncDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        i = 0
        SourceFilePath = String.Empty
        ' These fields persist on the instance between runs, so they are reset at the start of
        ' each run.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        ' Must run before the file loop, because IsValidExcelColumns reads the list this fills.
        ' The list is cleared first, so repeated runs on the same instance do not stack duplicate
        ' names.
        DoInit_ExpectedColumnList()

        ' A fresh connection for each run, built from the same connection string the save and
        ' posting helpers use. It is not opened here. The company setting, the customer model and
        ' the tax lookup in DoCalculate all receive this object, and the tax lookup's Fill opens
        ' and closes it around each query.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        '---
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' Built once per run and passed into DoCalculate. The only member read from it there is
        ' EInvoiceVersion, which is copied onto every header.
        Dim pclass As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' A new SmartExcelLib instance is created for each file inside the loop; this variable
        ' only holds the current one.
        Dim SmartExcellib As SmartExcelLib

        ' DocumentsTable and DtlTable are reassigned for every document number, so at any moment
        ' they hold only the header row and the line rows of the current document.
        Dim DocumentsTable As DataTable
        Dim DtlTable As DataTable

        '---
        Dim processor As SmartIntegrationManager

        ' The whole run sits in this one Try. Any exception that escapes, including the deliberate
        ' throws after a failed calculation, save or posting, skips the file move and all
        ' remaining files. Those files stay in the import folder and are read again on the next
        ' run.
        Try
            ' Run-wide flag that is never cleared per file. Once any file raises it, the final
            ' status is Failed, even when later files go through without trouble.
            Dim isWithError As Boolean = False

            processor = New SmartIntegrationManager(myDBConnection.DBConnectionString)

            With processor
                Dim FileCount As Integer = 0
                Dim FileTotal As Integer = 0
                ' ImportPath and FileFormatFileName are inherited settings. FileName becomes the
                ' search pattern for Directory.GetFiles, so wildcards such as * and ? select
                ' several files, while a plain name selects at most one.
                Dim ImportDocumentPath As String = ImportPath
                Dim FileName As String = FileFormatFileName
                ' Both destination folders sit inside the import folder. Each is created only when
                ' the first file is about to be moved into it.
                Dim ErrorDirectory As String = Path.Combine(ImportDocumentPath, "Error")
                Dim ProcessedDirectory As String = Path.Combine(ImportDocumentPath, "Processed")
                Dim myFiles() As String
                Dim myMessage As String = ""

                ' Only files directly in the import folder that match the configured pattern are
                ' read, so the Error and Processed subfolders are not scanned again.
                myFiles = Directory.GetFiles(ImportDocumentPath, FileName, SearchOption.TopDirectoryOnly)
                ' Sorted so files are processed in path order.
                Array.Sort(myFiles)

                ' When no file matches, the loop body never runs, and the run ends as Process
                ' completed with a Success status.
                FileTotal = myFiles.Length

                ' The bar's maximum is the file count. The bar advances once as each file starts,
                ' so it shows files begun rather than files finished.
                pbarMaster.Properties.Maximum = FileTotal
                pbarMaster.Position = 0


                ' EXCEL VALIDATION
                ' *****************************************************************
                For Each SourceFilePath In myFiles
                    ' Set again for each file, but the status reported at the end is set once more
                    ' after the loop from isWithError. This assignment therefore cannot undo a
                    ' failure recorded for an earlier file.
                    SyncStatus = SyncStatusEnum.Success
                    ' Per-file flag, raised only in the duplicate-header case. It keeps the file
                    ' in the import folder after its copy to Processed. Because it is declared
                    ' inside the loop, each file starts with it False.
                    Dim isFileWithError As Boolean = False

                    ' Counted before the message is built, so the first file shows as 1 of the
                    ' total.
                    FileCount += 1
                    i += 1

                    ' Both counts use the n0 format, which adds the current culture's group
                    ' separator. Under an English culture, file 1234 of 2000 reads as 1,234/2,000.
                    lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", SourceFilePath, FileCount.ToString("n0"), FileTotal.ToString("n0"))
                    ' The same text goes to the task log, so the log shows which file each later
                    ' message belongs to.
                    DoAddLog(lblProgress.Text)
                    ' Advanced before the import, so a file that fails still counts as started on
                    ' the bar.
                    pbarMaster.Position += 1
                    ' Lets the form repaint and handle input while this loop works; the same call
                    ' follows each logged step.
                    Application.DoEvents()

                    ' Collects the column error lines so they reach the on-screen log as one
                    ' entry. A new builder for each file keeps earlier files' messages out of it.
                    Dim sbd As New StringBuilder()
                    ' A new importer is made for each file before DoImportFile reads it, and
                    ' DatasetForProcessing is taken from that instance.
                    SmartExcellib = New SmartExcelLib
                    SmartExcellib.DoImportFile(SourceFilePath, True)

                    ' Only the first table of the imported set is read.
                    Dim dsExcelImported As DataSet = SmartExcellib.DatasetForProcessing

                    ' IsValidExcelColumns fills this with every expected name the sheet lacks. It
                    ' stays empty when the check fails for another reason, such as an import with
                    ' no table, and the log then shows the heading with no column names under it.
                    Dim ImportedColumnNotFoundList As New List(Of String)
                    ' A file missing any expected column is moved to Error without any of its rows
                    ' being read.
                    If IsValidExcelColumns(dsExcelImported, ImportedColumnNotFoundList) = False Then
                        ' The heading and the missing names are written twice: through sbd to the
                        ' task log as one block, and line by line into SyncErrorLog, which
                        ' collects the run's errors.
                        sbd.AppendLine()
                        sbd.AppendLine($"Invalid File Format: {SourceFilePath}{vbCrLf}Columns must exists for:")
                        Me.SyncErrorLog.AppendLine()
                        Me.SyncErrorLog.AppendLine($"Invalid File Format: {SourceFilePath}{vbCrLf}Columns must exists for:")
                        For Each ColumnNotFound As String In ImportedColumnNotFoundList
                            sbd.AppendLine($"{ColumnNotFound}")
                            Me.SyncErrorLog.AppendLine($"{ColumnNotFound}")
                        Next
                        DoAddLog(sbd.ToString)
                        If Directory.Exists(ErrorDirectory) = False Then
                            Directory.CreateDirectory(ErrorDirectory)
                        End If
                        ' The move is done here rather than in the isMoveToError branch at the end
                        ' of the loop, because Continue For below skips that branch for this file.
                        Try
                            ' If the delete fails after the copy succeeds, the file remains in
                            ' both places and only the log records it.
                            File.Copy(SourceFilePath, Path.Combine(ErrorDirectory, Path.GetFileName(SourceFilePath)), True)
                            File.Delete(SourceFilePath)
                        Catch ex As Exception
                            ' A failed move is recorded only in SyncErrorLog. The on-screen log
                            ' already lists the missing columns.
                            Me.SyncErrorLog.AppendLine($"Failed to move file to {ErrorDirectory}. {ex.Message}")
                        End Try
                        ' A column failure marks the whole run as failed but leaves isMoveToError
                        ' alone, since the file has already been moved.
                        isWithError = True
                        ' Skips grouping and saving entirely, so no row of a file with missing
                        ' columns reaches the database.
                        Continue For
                    End If


                    ' Group By
                    ' ****************************************************************************
                    Dim grouped = dsExcelImported.Tables(0).Rows.
                        Cast(Of Object).
                        Select(Function(row) CType(row, DataRow)).
                        Select(Function(row) row.Field(Of String)("AcCusDebitNoteMID")).
                        Distinct().ToList()

                    ' The grouped list above holds each distinct AcCusDebitNoteMID in the sheet.
                    ' Field(Of String) returns Nothing for an empty cell, so rows without a number
                    ' form one extra group. If the import types this column as anything other than
                    ' String, the cast throws and the outer handler ends the run.
                    Dim grouped_counter As Integer = 0
                    Dim grouped_total As Integer = grouped.Count


                    ' Documents are handled one at a time, and each is saved and posted before the
                    ' next starts. A failure in a later document therefore never undoes an earlier
                    ' one from the same file.
                    For Each g_DocNo As String In grouped
                        grouped_counter += 1
                        ' Per-document progress text. The file-level bar does not move inside this
                        ' loop.
                        lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", g_DocNo, grouped_counter.ToString("n0"), grouped_total.ToString("n0"))
                        DoAddLog(lblProgress.Text)

                        Application.DoEvents()

                        ' Documents whose number IsExists_AcCusDebitNoteMID reports are logged and
                        ' skipped, so reading the same file again creates only the numbers it does
                        ' not report.
                        If SmartIntegrationLib.IsExists_AcCusDebitNoteMID(g_DocNo, myDBConnection) = False Then

                            ' Reached only for numbers that IsExists_AcCusDebitNoteMID does not
                            ' report. The existence check runs once per document, before any of
                            ' its rows are read.
                            DoAddLog($"Creating New Document: {g_DocNo}")
                            Application.DoEvents()

                            ' view1 filters the full imported table, so the ToTable call below
                            ' draws from the sheet's own rows.
                            Dim view1 As New DataView(dsExcelImported.Tables(0))
                            ' The same filter is reused for the detail view below, so header and
                            ' lines come from exactly the same sheet rows.
                            Dim cmd As New SymeTra("[AcCusDebitNoteMID] = @DocumentNumber#s")
                            ' The parameter name matches the @DocumentNumber placeholder in the
                            ' template. GenerateScript then turns the filled template into the
                            ' RowFilter text.
                            cmd.SetParameter("DocumentNumber", g_DocNo, True)
                            ' The filter keeps only the rows whose AcCusDebitNoteMID equals this
                            ' document number. cmd is kept and used again for the line filter
                            ' further down.
                            view1.RowFilter = cmd.GenerateScript(False)
                            ' ToTable throws if a listed column is missing from the sheet. Every
                            ' name here is in the expected column list, which the column check
                            ' above enforces before any row is read.
                            DocumentsTable = view1.ToTable(False, "AcCusDebitNoteMID", "DocumentDate", "TaxType", "MatchDocumentNo", "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID", "EInvoiceRegName_Buyer", "EInvoiceRegTIN_Buyer", "EInvoiceRegNumber_Buyer", "EInvoiceBuyerRegType", "EInvoiceRegSSTNumber_Buyer", "EInvoiceRegEmail_Buyer", "EInvoiceAddressLine0_Buyer", "EInvoiceAddressLine1_Buyer", "EInvoiceAddressLine2_Buyer", "EInvoiceAddressPostalZone_Buyer", "EInvoiceAddressCityName_Buyer", "AcEInvoiceAddressStateID_Buyer", "AcEInvoiceAddressCountryID_Buyer", "EInvoiceRegContactNumber_Buyer", "Currency", "ExchangeRate", "Terms", "DO.NO", "CustomerRef", "SalesOrder", "ItemTotalPrice(MYR)")

                            ' Collapses this document's rows to one row per distinct combination
                            ' of the five keys: number, date, currency, terms and match document.
                            ' Lines that differ in any of these leave more than one row, and the
                            ' document is then skipped below as a duplicate. Rows that differ only
                            ' in tax type, buyer or other columns fold into the first row, and
                            ' that first row's values are the ones saved later.
                            DocumentsTable = DocumentsTable.AsEnumerable().
                                GroupBy(Function(row) New With {Key .AcCusDebitNoteMID = row("AcCusDebitNoteMID"), Key .DocumentDate = row("DocumentDate"), Key .AcCurrencyID = row("Currency"), Key .AcTermID = row("Terms"), Key .MatchDocumentNo = row("MatchDocumentNo")}).
                                Select(Function(grp) grp.First()).CopyToDataTable()


                            ' More than one surviving row means the sheet uses one document number
                            ' with conflicting header values. The document is logged and skipped,
                            ' nothing is saved for it, and isWithError stays raised for the rest
                            ' of the run; isFileWithError keeps only this file in the import folder.
                            If DocumentsTable.Rows.Count > 1 Then
                                ' Dividers frame the skip message so it stands out in the task
                                ' log. Unlike a failed check, this case writes nothing to
                                ' SyncErrorLog.
                                DoAddLog($"----------------------------------------------------------------------------------------------------")
                                DoAddLog($"Record skipped due to Duplicate AcCusDebitNoteMID within the Excel: {g_DocNo}")
                                DoAddLog($"----------------------------------------------------------------------------------------------------" & vbCrLf)

                                Application.DoEvents()

                                ' Marks the run as failed. Only this document is skipped; the
                                ' remaining documents in the file are still processed.
                                isWithError = True
                                ' isMoveToError is not raised here, so a file whose only problem
                                ' is a duplicate goes down the Processed branch at the end of the
                                ' loop.
                                isFileWithError = True
                            Else
                                '/HEADER
                                For Each xrow As DataRow In DocumentsTable.Rows
                                    ' These header values are only logged; DoCalculate reads them
                                    ' again from the same row.
                                    Dim xDocumentDate As String = xrow("DocumentDate").ToString
                                    ' CASH and NA are written here only for the log. DoCalculate
                                    ' sets the same two literals on the saved header, so changing
                                    ' the customer or salesman means changing both places.
                                    Dim xAcCustomerID As String = "CASH"
                                    Dim xAcSalesmanID As String = "NA"
                                    Dim xAcTermID As String = xrow("Terms").ToString
                                    Dim xReferenceNumber As String = xrow("CustomerRef").ToString
                                    Dim xRemarks As String = xrow("DO.NO").ToString
                                    Dim xAcCurrencyID = xrow("Currency").ToString
                                    Dim xCurrencyRate As String = xrow("ExchangeRate").ToString
                                    Dim xYourReference As String = xrow("SalesOrder").ToString
                                    ' Logged as the raw cell text. DoCalculate stores the same
                                    ' cell after converting it to Decimal and back, so the saved
                                    ' ExtraRemark1 may be written differently, and a non-numeric
                                    ' cell shows here but fails the document there.
                                    Dim xExtraRemarks1 As String = xrow("ItemTotalPrice(MYR)").ToString
                                    ' Logged as it stands, so an empty value shows blank here,
                                    ' although DoCalculate stores NA for it.
                                    Dim xMatchDocumentNo As String = xrow("MatchDocumentNo").ToString


                                    DoAddLog($"Document Date: {xDocumentDate}")
                                    DoAddLog($"Customer ID : {xAcCustomerID}")
                                    DoAddLog($"Salesman ID : {xAcSalesmanID}")
                                    DoAddLog($"AcTerm ID : {xAcTermID}")
                                    DoAddLog($"Document Reference : {xReferenceNumber}")
                                    DoAddLog($"Document Remark : {xRemarks}")
                                    DoAddLog($"Match Document No : {xMatchDocumentNo}")
                                    DoAddLog($"Currency ID : {xAcCurrencyID}")
                                    DoAddLog($"Currency Rate : {xCurrencyRate}")
                                    DoAddLog($"Your Reference : {xYourReference}")
                                    DoAddLog($"Extra Remark 1 : {xExtraRemarks1}")

                                    Application.DoEvents()

                                    ' Detail Editing .
                                    Dim view2 As New DataView(dsExcelImported.Tables(0))

                                    ' Reuses the header filter. DtlTable holds one row per line of
                                    ' this document, in sheet order.
                                    view2.RowFilter = cmd.GenerateScript(False)
                                    ' Every column listed here is in the expected column list as
                                    ' well, so the column check above also guards this call.
                                    DtlTable = view2.ToTable(False, "ItemRemark1", "ItemQuantity", "ItemUnitPrice", "ItemDiscountAmount", "TaxType", "ItemTaxAmount", "AcEInvoiceItemClassificationID", "MatchDocumentNo", "AcEInvoiceItemTaxTypeID", "ItemGrossTotal", "ItemTotalPrice")
                                    ' Restarted for each header row. With the single header row
                                    ' this block always sees, it numbers the lines of one document
                                    ' from 1.
                                    Dim iLineItemNo As Integer = 0



                                    ' This pass over the lines only writes the log; iLineItemNo
                                    ' matches the ItemNo that DoCalculate assigns in the same
                                    ' order.
                                    For Each Lrow As DataRow In DtlTable.Rows
                                        ' Incremented before logging, so the first line is shown
                                        ' as Item No 1.
                                        iLineItemNo += 1
                                        ' Stock ID and UOM ID are logged empty because lines carry
                                        ' only a remark, quantity and prices. DoCalculate leaves
                                        ' AcStockID and AcStockUOMID empty as well.
                                        Dim xItemCode As String = String.Empty
                                        Dim xItemModel As String = String.Empty
                                        Dim xItemRemark1 As String = Lrow("ItemRemark1").ToString
                                        Dim xItemQuantity As Decimal = 0
                                        Dim xItemUnitPrice As Decimal = 0
                                        Dim xItemItemDiscountAmount As Decimal = 0
                                        Dim xItemTaxType As String = Lrow("TaxType").ToString
                                        Dim xItemTaxAmount As Decimal = 0
                                        Dim xClassification As String = Lrow("AcEInvoiceItemClassificationID").ToString


                                        ' These reads only feed the log and are repeated in
                                        ' DoCalculate. An empty cell counts as 0, but text that is
                                        ' not a number throws here; its message is logged, and
                                        ' DoCalculate fails the document on the same value.
                                        Try
                                        ' The conversions run in the order tax, quantity, unit
                                        ' price, discount, and the first one that throws skips the
                                        ' rest. A bad tax amount therefore shows quantity, unit
                                        ' price and discount as 0 in the log, even when those
                                        ' cells are valid.
                                        If Not String.IsNullOrEmpty(Lrow("ItemTaxAmount").ToString) Then
                                            xItemTaxAmount = Convert.ToDecimal(Lrow("ItemTaxAmount"))
                                        End If

                                        If Not String.IsNullOrEmpty(Lrow("ItemQuantity").ToString) Then
                                            xItemQuantity = Convert.ToDecimal(Lrow("ItemQuantity"))
                                        End If

                                        If Not String.IsNullOrEmpty(Lrow("ItemUnitPrice").ToString) Then
                                            xItemUnitPrice = Convert.ToDecimal(Lrow("ItemUnitPrice"))
                                        End If

                                        If Not String.IsNullOrEmpty(Lrow("ItemDiscountAmount").ToString) Then
                                            xItemItemDiscountAmount = Convert.ToDecimal(Lrow("ItemDiscountAmount"))
                                        End If
                                        Catch exLog As Exception
                                            ' Only the message is logged, and nothing is flagged
                                            ' here. DoCalculate meets the same value and raises
                                            ' the error that counts.
                                            DoAddLog(exLog.Message)
                                        End Try

                                        ' These log lines use the locals above, not the values
                                        ' DoCalculate will save, so they show the cell values as
                                        ' read, before any check.
                                        DoAddLog($"   Item No: {iLineItemNo.ToString}")
                                        DoAddLog($"   Stock ID: {xItemCode}")
                                        DoAddLog($"   UOM ID: {xItemModel}")
                                        DoAddLog($"   Item Remark 1 : {xItemRemark1}")
                                        ' N0 shows a whole number, so a quantity with decimals is
                                        ' rounded only in the log. The saved quantity keeps its
                                        ' decimals.
                                        DoAddLog($"   Quantity : {xItemQuantity.ToString("N0")}")
                                        ' N2 rounds to two places for display only. The checks and
                                        ' the saved amounts use the full values.
                                        DoAddLog($"   Unit Price : {xItemUnitPrice.ToString("N2")}")
                                        DoAddLog($"   Discount : {xItemItemDiscountAmount.ToString("N2")}")

                                        DoAddLog($"   Tax : {xItemTaxType}")
                                        DoAddLog($"   TaxAmt : {xItemTaxAmount.ToString("N2")}")
                                        DoAddLog($"   Classification : {xClassification}")

                                        Application.DoEvents()

                                    Next

                                    ' Insert Into Database .
                                    ' *****************************************************************************
                                    Dim mySales As New DynaMod.Models.AcCusDebitNoteM
                                    ' DoCalculate replaces mySales and myItems through its ByRef
                                    ' parameters only after every line passes. On a failed check
                                    ' they stay as these empty objects, and the save is skipped.
                                    Dim myItems As New List(Of DynaMod.Models.AcCusDebitNoteD)

                                    ' DoCalculate returns False for a failed check and for an
                                    ' exception alike, so only the isHasError flag tells the two
                                    ' apart.
                                    Dim SuccessCalculation As Boolean = False
                                    ' Receives the exception text from DoCalculate. It is used
                                    ' only when the run is stopped below.
                                    Dim ErrorMessage As String = String.Empty

                                    ' DocumentsTable has exactly one row here, so DoCalculate
                                    ' returns a single header with its lines.
                                    SuccessCalculation = DoCalculate(DocumentsTable, DtlTable, mySales, myItems, myCompanySetting, pclass, ErrorMessage)
                                    ' DoCalculate reports a failed check through the isHasError
                                    ' and ErrorMsg fields, not through its return value. Leaving
                                    ' it that way also leaves its return at False. This test must
                                    ' therefore come before the SuccessCalculation test. Checked
                                    ' the other way round, a failed tax or total check would be
                                    ' thrown as an exception with no message, which ends the whole
                                    ' run instead of marking only this file for the Error folder.
                                    If isHasError = True Then
                                        DoAddLog($"----------------------------------------------------------------------------------------------------")
                                        DoAddLog($"{ErrorMsg}")
                                        ' SyncErrorLog gets the document number with the message,
                                        ' while the task log shows the message alone between
                                        ' dividers.
                                        Me.SyncErrorLog.AppendLine($"{g_DocNo}: {ErrorMsg}")
                                        isWithError = True
                                        DoAddLog($"----------------------------------------------------------------------------------------------------" & vbCrLf)
                                        ' Both fields must be cleared here. DoCalculate never
                                        ' resets them itself, so a leftover True would send every
                                        ' later document in the run down this branch, even one
                                        ' that passed all its checks.
                                        isHasError = False
                                        ErrorMsg = ""
                                        ' Raised per file and cleared only after the move, so one
                                        ' failed document decides where the whole file goes.
                                        isMoveToError = True
                                        ' Exit For leaves only the header loop, which holds a
                                        ' single row here, so processing moves on to the next
                                        ' document number in the same file. Documents after the
                                        ' failing one are still saved and posted. The flag set
                                        ' just above then sends the whole file to the Error folder
                                        ' once every document in it has been tried.
                                        Exit For
                                    End If
                                    If SuccessCalculation = False Then
                                        ' This is reached only when DoCalculate caught an
                                        ' exception other than a DocumentDate not in dd/MM/yyyy
                                        ' form or a non-numeric amount (those took the isHasError
                                        ' path above), for example a failed query. Throwing passes
                                        ' the message to the outer handler and stops the run.
                                        Throw New Exception(ErrorMessage)
                                    End If

                                    ' Reached only when DoCalculate returned True with no flag
                                    ' raised, so mySales and myItems now hold this document's
                                    ' header and lines.
                                    lblProgress.Text = String.Format("Saving document: {0}...", g_DocNo)
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim MyError As String = String.Empty
                                    ' DocumentsTable is passed so the save can take buyer fields
                                    ' from the sheet row.
                                    If DoSaveToDatabase(mySales, myItems, MyError, DocumentsTable) = False Then
                                        ' A failed save stops the run. The inserts share one
                                        ' transaction, so nothing of this document is stored, but
                                        ' documents saved earlier from the same file remain in the
                                        ' database.
                                        Throw New Exception(MyError)
                                    End If

                                    ' Posting runs only after the save reported success, so a
                                    ' document is never posted without first being stored.
                                    lblProgress.Text = String.Format("Posting document: {0}...", g_DocNo)
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    MyError = String.Empty
                                    ' Posting runs on its own connection after the save has
                                    ' finished, so the procedure works on the stored rows. A
                                    ' posting failure leaves the saved document in place and stops
                                    ' the run.
                                    If DoPostingTransaction(mySales, MyError) = False Then
                                        ' A posting failure stops the run in the same way as a
                                        ' save failure. The current file stays in the import
                                        ' folder, because the move code is never reached.
                                        Throw New Exception(MyError)
                                    End If


                                Next
                            End If
                        Else
                            ' Skipping an existing document raises no flag. A file whose documents
                            ' all exist already therefore goes to Processed, and the run can still
                            ' end as Success.
                            DoAddLog($"Record skipped due to Document already exists: {g_DocNo}")
                            Application.DoEvents()
                        End If

                    Next


                    ' One failed document sends the whole file to the Error folder, including
                    ' documents from it that were already saved and posted; those stay in the
                    ' database. Copy with overwrite followed by delete is used because File.Move
                    ' would throw if Error already held a file of the same name.
                    If isMoveToError = True Then
                        'MOVE TO ERROR FOLDER
                        If Directory.Exists(ErrorDirectory) = False Then
                            Directory.CreateDirectory(ErrorDirectory)
                        End If
                        Try
                            ' The Error copy overwrites any older file of the same name. If the
                            ' copy itself fails, the delete never runs and the file stays in the
                            ' import folder to be read again.
                            File.Copy(SourceFilePath, Path.Combine(ErrorDirectory, Path.GetFileName(SourceFilePath)), True)
                            File.Delete(SourceFilePath)
                        Catch ex As Exception
                            ' A failed move is recorded only in SyncErrorLog. isWithError is
                            ' already True from the failed document.
                            Me.SyncErrorLog.AppendLine($"Failed to move file to {ErrorDirectory}. {ex.Message}")
                        End Try
                        ' Cleared so the next file starts on the Processed path unless one of its
                        ' own documents fails.
                        isMoveToError = False
                    Else
                        'MOVE TO SUCCESS FOLDER
                        If Directory.Exists(ProcessedDirectory) = False Then
                            Directory.CreateDirectory(ProcessedDirectory)
                        End If
                        Try
                            ' Any older file of the same name in Processed is replaced by this
                            ' copy.
                            File.Copy(SourceFilePath, Path.Combine(ProcessedDirectory, Path.GetFileName(SourceFilePath)), True)
                            ' A file with a duplicate document is copied to Processed but also
                            ' left in the import folder, where the next run reads it again.
                            If isFileWithError = False Then File.Delete(SourceFilePath)
                        Catch ex As Exception
                            ' Unlike the Error branch, a failed move to Processed is also shown in
                            ' the on-screen log, and it marks both the file status and the run as
                            ' failed.
                            DoAddLog(ex.Message)
                            Me.SyncErrorLog.AppendLine($"Failed to move file to {ProcessedDirectory}. {ex.Message}")
                            SyncStatus = SyncStatusEnum.Failed
                            isWithError = True
                            Application.DoEvents()
                        End Try
                    End If


                Next

                ' A file sent to Error for missing columns, the duplicate case, a failed check (its
                ' file goes to Error) and a failed move to Processed raise isWithError.
                If isWithError = False Then
                    ' Overwrites whatever status the last file left, so the result reflects the
                    ' whole run.
                    lblProgress.Text = "Process completed."
                    Application.DoEvents()
                    SyncStatus = SyncStatusEnum.Success
                Else
                    lblProgress.Text = "Process completed with errors."
                    SyncStatus = SyncStatusEnum.Failed
                    Application.DoEvents()
                End If
            End With

        Catch ex As Exception
            ' Used for any exception thrown inside the run, including the deliberate throws after
            ' a failed calculation, save or posting. Only the message text reaches SyncErrorLog,
            ' without the document number or the file name.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one debit note header and its lines from the sheet rows and checks tax codes and line
    ''' totals. Every e-invoice field is filled with a sheet value, a company or customer setting,
    ''' or a fixed default. A failed check sets isHasError and ErrorMsg and exits; any exception
    ''' goes to paramError with a False result.
    ''' </summary>
    Private Function DoCalculate(paramCusDebitNoteM As DataTable, paramCusDebitNoteD As DataTable, ByRef paramAcCusDebitNoteM As DynaMod.Models.AcCusDebitNoteM, ByRef paramAcCusDebitNoteD As List(Of DynaMod.Models.AcCusDebitNoteD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Assigning the function name sets the value that each Exit Function below returns, so
        ' every failed check returns False without going through Success.
        DoCalculate = False
        Dim Success As Boolean = False

        Dim mySetting As SmartCompanySystemSetting

        mySetting = paramCompanySetting

        Try
            ' Fixed user name, recorded as creator and editor on every header and line this import
            ' writes.
            Dim myUser As String = "SMART"
            ' One user and one timestamp serve as the create and edit values for the header and
            ' all of its lines.
            Dim myNow As DateTime = Now

            ' DoSyncData passes exactly one header row. Each pass through this loop would build a
            ' full header and all of its lines again from the same line table.
            For Each row As DataRow In paramCusDebitNoteM.Rows
                'Start Get Value Excel
                Dim xCompanyID As String = AcCompanyID
                ' The document number is taken exactly as written. It also becomes the e-invoice
                ' document number further down.
                Dim xCusDebitNoteMID As String = row.Item("AcCusDebitNoteMID").ToString
                ' DocumentDate text must match dd/MM/yyyy under the invariant culture, day first,
                ' so 05/01 is the fifth of January. Another separator or a time part makes
                ' ParseExact throw, and the whole document then fails and its file goes to Error.
                Dim xDocumentDate As Date = Date.ParseExact(row.Item("DocumentDate").ToString, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
                ' Every document is booked to the default location in the company setting; the
                ' sheet has no location column.
                Dim xAcLocationID As String = mySetting.AcLocationID
                ' Every document is booked to customer CASH and salesman NA. Buyer details for the
                ' e-invoice come from the sheet when the document is saved.
                Dim xAcCustomerID As String = "CASH"
                Dim xAcSalesmanID As String = "NA"
                ' Terms is copied as written. An empty value is turned into CASH only when the row
                ' is saved.
                Dim xAcTermID As String = row.Item("Terms").ToString
                ' CustomerRef becomes the reference number and DO.NO the document remark. Both are
                ' copied as text without any check.
                Dim xReferenceNumber As String = row.Item("CustomerRef").ToString
                Dim xRemarks As String = row.Item("DO.NO").ToString
                Dim xMatchDocumentNo As String = row.Item("MatchDocumentNo").ToString
                ' Currency goes unchanged to both AcCurrencyID and the e-invoice currency. It is
                ' not checked against any table here.
                Dim xAcCurrencyID = row.Item("Currency").ToString
                ' An empty or non-numeric ExchangeRate cell throws here. The rate is kept on the
                ' header and applied to the local amounts on each line below.
                Dim xCurrencyRate As Decimal = Convert.ToDecimal(row.Item("ExchangeRate"))
                ' SalesOrder is stored as the header's your-reference.
                Dim xYourReference As String = row.Item("SalesOrder").ToString
                ' The header total is converted to Decimal and then back to text for ExtraRemark1,
                ' so the cell must be numeric; an empty cell throws as ExchangeRate does. Only the
                ' value on the document's first row is used.
                Dim xExtraRemarks1 As String = Convert.ToDecimal(row.Item("ItemTotalPrice(MYR)"))
                ' A blank match document is stored as NA in AcCusInvoiceMID rather than left
                ' empty.
                If String.IsNullOrEmpty(xMatchDocumentNo) Then xMatchDocumentNo = "NA"

                'End Get Value Excel

                Dim myOutput As New DynaMod.Models.AcCusDebitNoteM
                ' Lines are collected here and handed to the caller together with the header, only
                ' after every line passes.
                Dim myDetails As New List(Of DynaMod.Models.AcCusDebitNoteD)

                'Get EInvoiceApiClient
                Dim EInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                'Suppulement Model
                Dim myAcCustomer As New DynaMod.Models.AcCustomer(xAcCustomerID, myConnection)

                'Default Smart Setting
                myOutput.AcCusDebitNoteMID = xCusDebitNoteMID
                myOutput.AcCustomerID = xAcCustomerID
                myOutput.AcLocationID = xAcLocationID
                myOutput.DocumentDate = xDocumentDate
                myOutput.AcTermID = xAcTermID
                myOutput.AcSalesmanID = xAcSalesmanID
                ' Totals start at zero and are filled from the lines after the detail loop.
                myOutput.DocumentItemGrossTotal = 0
                myOutput.DocumentItemDiscountTotal = 0
                myOutput.DocumentItemTotalPrice = 0
                myOutput.DocumentDiscountType = String.Empty
                ' Header-level discount is not used by this import. Discounts come only from the
                ' lines, so DocumentDiscountAmount stays 0 even after the totals are filled.
                myOutput.DocumentDiscountAmount = 0
                myOutput.DocumentNetAmount = 0
                myOutput.DocumentCentBalance = 0
                myOutput.DocumentFinalAmount = 0
                myOutput.AcCurrencyID = xAcCurrencyID
                ' The header keeps the same rate that every line later applies to its local
                ' amounts.
                myOutput.CurrencyRate = xCurrencyRate
                myOutput.DocumentLocalItemTotalPrice = 0
                myOutput.DocumentLocalDiscountAmount = 0
                myOutput.DocumentLocalNetAmount = 0
                myOutput.DocumentLocalCentBalance = 0
                myOutput.DocumentLocalFinalAmount = 0
                ' The match document, or NA, is kept only on the header's AcCusInvoiceMID. The
                ' lines get an empty MatchDocumentNo instead.
                myOutput.AcCusInvoiceMID = xMatchDocumentNo
                myOutput.DocumentReason = String.Empty
                myOutput.RefDocumentNo = xReferenceNumber
                myOutput.DocumentRemark = xRemarks
                ' Holds the ItemTotalPrice(MYR) value converted above. It is kept as text and is
                ' never compared with the totals computed from the lines.
                myOutput.ExtraRemark1 = xExtraRemarks1
                myOutput.ExtraRemark2 = String.Empty
                myOutput.ExtraRemark3 = String.Empty
                myOutput.ExtraRemark4 = String.Empty
                myOutput.DocumentNote = String.Empty
                ' New documents are stored as not cancelled.
                myOutput.IsCancel = "N"
                myOutput.DocumentYourReference = xYourReference
                myOutput.ShipToRemark = String.Empty
                myOutput.ShipToShipVia = String.Empty
                'Get to Customer Table
                myOutput.ShipToAddress1 = myAcCustomer.ShipToAddress1
                myOutput.ShipToAddress2 = myAcCustomer.ShipToAddress2
                myOutput.ShipToAddress3 = myAcCustomer.ShipToAddress3
                myOutput.ShipToAddress4 = myAcCustomer.ShipToAddress4
                myOutput.ShipToPhone1 = myAcCustomer.ShipToPhone1
                myOutput.ShipToPhone2 = myAcCustomer.ShipToPhone2
                myOutput.ShipToFax = myAcCustomer.ShipToFax
                myOutput.ShipToContact1 = myAcCustomer.ShipToContact1
                myOutput.ShipToContact2 = myAcCustomer.ShipToContact2
                myOutput.ShipToAttention = myAcCustomer.ShipToAttention
                myOutput.CreateBy = myUser
                myOutput.CreateDate = myNow
                myOutput.EditBy = myUser
                myOutput.EditDate = myNow
                ' Stamp starts at 0 for a new record, on the header here and on each line below.
                myOutput.Stamp = 0
                myOutput.AcCountryID = String.Empty
                myOutput.AcCompanyID = xCompanyID
                ' GST is switched off on the header. The WithGST and GST amount fields are still
                ' filled from the AcTax percent and the entered tax.
                myOutput.IsEnableGST = "N"
                myOutput.DocumentItemGrossTotalWithGST = 0
                myOutput.DocumentItemGrossTotalWithoutGST = 0
                myOutput.DocumentItemDiscountAmountWithGST = 0
                myOutput.DocumentItemDiscountAmountWithoutGST = 0
                myOutput.DocumentItemTotalPriceWithGST = 0
                myOutput.DocumentItemTotalPriceWithoutGST = 0
                myOutput.DocumentItemGSTAmount = 0
                myOutput.DocumentItemLocalGSTAmount = 0
                myOutput.DocumentLocalItemGrossTotal = 0
                myOutput.DocumentLocalItemGrossTotalWithGST = 0
                myOutput.DocumentLocalItemGrossTotalWithoutGST = 0
                myOutput.DocumentLocalItemDiscountTotalWithGST = 0
                myOutput.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' Ledger accounts, department and job come from the company setting, so every
                ' imported document is booked to the same accounts.
                myOutput.AccountNoTrade = mySetting.AccountNoTradeDebtorControl
                myOutput.AcAccountDepartmentID = mySetting.AcAccountDepartmentID
                myOutput.AcAccountJobID = mySetting.AcAccountJobID
                myOutput.AccountNoDiscount = mySetting.AccountNoSalesDiscount
                myOutput.AccountNoTax = mySetting.AccountNoSalesTax
                ' IsRoundCent is N and the cent balance stays 0, so totals are stored without
                ' rounding to the cent.
                myOutput.IsRoundCent = "N"
                myOutput.ExportDeclarationNumber = String.Empty
                myOutput.IsEnableSVT = "N"
                myOutput.IsEnableSLT = "N"
                myOutput.SSTExemptionCertNumber = String.Empty
                myOutput.AcShippingMethodID = String.Empty
                'Get to Company Setting
                If mySetting.IsEInvoiceMYSEffective(xDocumentDate) = True Then
                    myOutput.IsEnableEInvoiceMYS = "Y"
                Else
                    myOutput.IsEnableEInvoiceMYS = "N"
                End If
                myOutput.AcEInvoiceDocumentFlowID = "Open"
                myOutput.AcEInvoiceDocumentStatusID = String.Empty
                myOutput.AcEInvoiceDocumentOverallStatusID = String.Empty
                ' Date fields left as Nothing here are turned into NULL by DoSaveToDatabase.
                myOutput.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myOutput.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myOutput.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myOutput.EInvoiceEligibleSubmitDateFrom = Nothing
                myOutput.EInvoiceEligibleSubmitDateTo = Nothing
                myOutput.EInvoiceEligibleScheduledSubmitDate = Nothing
                myOutput.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myOutput.EInvoiceEligibleRequestRejectDateTo = Nothing
                myOutput.EInvoiceEligibleCancelDateFrom = Nothing
                myOutput.EInvoiceEligibleCancelDateTo = Nothing
                myOutput.IsConsolidatedEInvoice = "N"
                myOutput.EInvoiceDocumentNumber_Consolidated = Nothing
                ' Every supplier field comes from the company setting.
                myOutput.EInvoiceRegName_Supplier = mySetting.EInvoiceRegName
                ' Buyer fields are first filled from the CASH customer. DoSaveToDatabase
                ' overwrites most of them with the sheet's buyer columns, and only the ones it
                ' leaves alone reach the table from here.
                myOutput.EInvoiceRegName_Buyer = myAcCustomer.EInvoiceRegName
                myOutput.EInvoiceRegTIN_Supplier = mySetting.EInvoiceRegTIN
                myOutput.EInvoiceRegNumber_Supplier = mySetting.EInvoiceRegNumber
                myOutput.EInvoiceSupplierIsMalaysian = mySetting.EInvoiceIsMalaysian
                myOutput.EInvoiceSupplierRegType = mySetting.EInvoiceRegType
                myOutput.EInvoiceSupplierRegNumber_NRIC = mySetting.EInvoiceRegNumber_NRIC
                myOutput.EInvoiceSupplierRegNumber_PASSPORT = mySetting.EInvoiceRegNumber_PASSPORT
                myOutput.EInvoiceSupplierRegNumber_BRN = mySetting.EInvoiceRegNumber_BRN
                myOutput.EInvoiceSupplierRegNumber_ARMY = mySetting.EInvoiceRegNumber_ARMY
                ' An empty SST or tourism tax number is stored as NA rather than left blank.
                If Not String.IsNullOrEmpty(mySetting.EInvoiceRegSSTNumber) Then
                    myOutput.EInvoiceRegSSTNumber_Supplier = mySetting.EInvoiceRegSSTNumber
                Else
                    myOutput.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(mySetting.EInvoiceRegTourismTaxRegNumber) Then
                    myOutput.EInvoiceRegTourismTaxRegNumber_Supplier = mySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myOutput.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                myOutput.EInvoiceRegEmail_Supplier = mySetting.EInvoiceRegEmail
                myOutput.AcEInvoiceSupplierMSICID_Supplier = mySetting.AcEInvoiceSupplierMSICID
                myOutput.EInvoiceRegBusinessActivityDescription_Supplier = mySetting.EInvoiceRegBusinessActivityDescription
                myOutput.EInvoiceRegTIN_Buyer = myAcCustomer.EInvoiceRegTIN
                myOutput.EInvoiceRegNumber_Buyer = myAcCustomer.EInvoiceRegNumber
                myOutput.EInvoiceBuyerIsMalaysian = myAcCustomer.EInvoiceIsMalaysian
                myOutput.EInvoiceBuyerRegType = myAcCustomer.EInvoiceRegType
                myOutput.EInvoiceBuyerRegNumber_NRIC = myAcCustomer.EInvoiceRegNumber_NRIC
                myOutput.EInvoiceBuyerRegNumber_PASSPORT = myAcCustomer.EInvoiceRegNumber_PASSPORT
                myOutput.EInvoiceBuyerRegNumber_BRN = myAcCustomer.EInvoiceRegNumber_BRN
                myOutput.EInvoiceBuyerRegNumber_ARMY = myAcCustomer.EInvoiceRegNumber_ARMY
                ' At save, this value is replaced by the SST number from the sheet.
                If Not String.IsNullOrEmpty(myAcCustomer.EInvoiceRegSSTNumber) Then
                    myOutput.EInvoiceRegSSTNumber_Buyer = myAcCustomer.EInvoiceRegSSTNumber
                Else
                    myOutput.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                myOutput.EInvoiceRegEmail_Buyer = myAcCustomer.EInvoiceRegEmail
                myOutput.EInvoiceAddressLine0_Supplier = mySetting.EInvoiceAddressLine0
                myOutput.EInvoiceAddressLine1_Supplier = mySetting.EInvoiceAddressLine1
                myOutput.EInvoiceAddressLine2_Supplier = mySetting.EInvoiceAddressLine2
                myOutput.EInvoiceAddressPostalZone_Supplier = mySetting.EInvoiceAddressPostalZone
                myOutput.EInvoiceAddressCityName_Supplier = mySetting.EInvoiceAddressCityName
                myOutput.AcEInvoiceAddressStateID_Supplier = mySetting.AcEInvoiceAddressStateID
                myOutput.AcEInvoiceAddressCountryID_Supplier = mySetting.AcEInvoiceAddressCountryID
                myOutput.EInvoiceAddressLine0_Buyer = myAcCustomer.EInvoiceAddressLine0
                myOutput.EInvoiceAddressLine1_Buyer = myAcCustomer.EInvoiceAddressLine1
                myOutput.EInvoiceAddressLine2_Buyer = myAcCustomer.EInvoiceAddressLine2
                myOutput.EInvoiceAddressPostalZone_Buyer = myAcCustomer.EInvoiceAddressPostalZone
                myOutput.EInvoiceAddressCityName_Buyer = myAcCustomer.EInvoiceAddressCityName
                myOutput.AcEInvoiceAddressStateID_Buyer = myAcCustomer.AcEInvoiceAddressStateID
                myOutput.AcEInvoiceAddressCountryID_Buyer = myAcCustomer.AcEInvoiceAddressCountryID
                myOutput.EInvoiceRegContactNumber_Supplier = mySetting.EInvoiceRegContactNumber
                myOutput.EInvoiceRegContactNumber_Buyer = myAcCustomer.EInvoiceRegContactNumber
                ' This is the only value the method takes from the e-invoice client.
                myOutput.EInvoiceVersion = EInvoiceApiClient.EInvoiceVersion
                myOutput.AcEInvoiceDocumentTypeID = "03"
                ' The e-invoice document number is the debit note number itself.
                myOutput.EInvoiceDocumentNumber = myOutput.AcCusDebitNoteMID
                myOutput.EInvoiceValidationUUID_Original = String.Empty
                myOutput.EInvoiceCancelReason = String.Empty
                ' EInvoiceDate is the sheet date with no time part.
                myOutput.EInvoiceDate = xDocumentDate
                ' The date comes from the sheet and the time of day from the clock when the
                ' document is built.
                myOutput.EInvoiceDateTime = New DateTime(xDocumentDate.Year, xDocumentDate.Month, xDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                myOutput.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency and rate repeat the header's currency and rate.
                myOutput.AcEInvoiceCurrencyID = xAcCurrencyID
                myOutput.EInvoiceCurrencyRate = xCurrencyRate
                myOutput.AcEInvoiceBillingFrequencyID = String.Empty
                myOutput.EInvoiceBillingPeriodStartDate = Nothing
                myOutput.EInvoiceBillingPeriodEndDate = Nothing
                ' The document-level tax type is fixed at 06, the same code that lines without a
                ' TaxType must carry, whatever tax types the lines use.
                myOutput.AcEInvoiceItemTaxTypeID_Document = "06"
                ' These e-invoice totals start at zero. The block after the line loop replaces the
                ' excluding, including, net, discount, tax and payable totals, while the
                ' per-tax-type amounts stay 0.
                myOutput.EInvoiceDocumentTaxAmountPerTaxType = 0
                myOutput.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myOutput.EInvoiceDocumentTaxExemptionDetails = Nothing
                myOutput.EInvoiceDocumentAmountExemptedFromTax = 0
                myOutput.EInvoiceTotalExcludingTax = 0
                myOutput.EInvoiceTotalIncludingTax = 0
                myOutput.EInvoiceTotalNetAmount = 0
                myOutput.EInvoiceTotalDiscountValue = 0
                myOutput.EInvoiceTotalFeeChargeAmount = 0
                myOutput.EInvoiceTotalTaxAmount = 0
                myOutput.EInvoiceTotalPayableAmount = 0
                myOutput.EInvoiceRoundingAmount = 0
                myOutput.AcEInvoicePaymentModeID = String.Empty
                myOutput.EInvoiceSupplierBankAccountNumber = String.Empty
                myOutput.EInvoicePaymentTerms = String.Empty
                myOutput.EInvoicePrePaymentAmount = 0
                myOutput.EInvoicePrePaymentDate = Nothing
                myOutput.EInvoicePrePaymentDateTime = Nothing
                myOutput.EInvoicePrePaymentReferenceNumber = Nothing
                myOutput.EInvoiceBillReferenceNumber = Nothing
                ' The shipping recipient is marked as not applicable and billing as the same as
                ' shipping. All recipient fields below therefore stay empty, apart from the fixed
                ' Y and BRN values.
                myOutput.EInvoiceIsShippingRecipientApplicable = "N"
                myOutput.EInvoiceIsBillingSameAsShipping = "Y"
                myOutput.EInvoiceShippingRecipientName = String.Empty
                myOutput.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myOutput.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myOutput.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myOutput.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myOutput.EInvoiceShippingRecipientAddressCityName = String.Empty
                myOutput.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myOutput.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myOutput.EInvoiceShippingRecipientTIN = String.Empty
                myOutput.EInvoiceShippingRecipientRegNumber = String.Empty
                myOutput.EInvoiceShippingRecipientIsMalaysian = "Y"
                myOutput.EInvoiceShippingRecipientRegType = "BRN"
                myOutput.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myOutput.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myOutput.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myOutput.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                myOutput.EInvoiceCustomsFormReferenceNumber = String.Empty
                myOutput.EInvoiceIncoterms = String.Empty
                myOutput.EInvoiceFreeTradeAgreement = String.Empty
                myOutput.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myOutput.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                myOutput.EInvoiceAdditionalDiscountAmount = 0
                myOutput.EInvoiceAdditionalFeeAmount = 0
                myOutput.EInvoiceOtherChargesIsEnabled = "N"
                myOutput.EInvoiceOtherChargesAmount = 0
                myOutput.EInvoiceOtherChargesReason = String.Empty
                ' Submission, validation, cancel and process tracking fields all start empty, N or
                ' Nothing. This import only stores the note and never fills them.
                myOutput.EInvoiceSubmissionUUID = String.Empty
                myOutput.EInvoiceValidationUUID = String.Empty
                myOutput.EInvoiceValidationDateTime = Nothing
                myOutput.EInvoiceValidationDate = Nothing
                myOutput.EInvoiceValidationLink = String.Empty
                myOutput.EInvoiceSubmissionDocumentUUID = String.Empty
                myOutput.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myOutput.EInvoiceSubmissionDocumentIsRejected = "N"
                myOutput.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myOutput.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myOutput.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myOutput.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myOutput.EInvoiceSubmissionRequestDate = Nothing
                myOutput.EInvoiceSubmissionRequestBy = String.Empty
                myOutput.EInvoiceSubmissionRequestBody = String.Empty
                myOutput.EInvoiceSubmissionResponseDate = Nothing
                myOutput.EInvoiceSubmissionResponseBy = String.Empty
                myOutput.EInvoiceSubmissionResponseBody = String.Empty
                myOutput.EInvoiceSubmissionResponseIsError = "N"
                myOutput.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myOutput.EInvoiceSubmissionResponseErrorCode = String.Empty
                myOutput.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myOutput.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myOutput.EInvoiceSubmissionResponseErrorDetails = String.Empty
                myOutput.EInvoiceGetSubmissionRequestDate = Nothing
                myOutput.EInvoiceGetSubmissionRequestBy = String.Empty
                myOutput.EInvoiceGetSubmissionRequestBody = String.Empty
                myOutput.EInvoiceGetSubmissionResponseDate = Nothing
                myOutput.EInvoiceGetSubmissionResponseBy = String.Empty
                myOutput.EInvoiceGetSubmissionResponseBody = Nothing
                myOutput.EInvoiceGetSubmissionResponseIsError = "N"
                myOutput.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myOutput.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myOutput.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myOutput.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myOutput.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myOutput.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myOutput.EInvoiceGetSubmissionOutputDocumentCount = 0
                myOutput.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myOutput.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myOutput.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myOutput.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myOutput.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myOutput.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myOutput.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myOutput.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myOutput.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myOutput.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myOutput.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myOutput.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myOutput.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myOutput.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myOutput.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myOutput.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myOutput.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myOutput.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myOutput.EInvoiceGetSubmissionOutputDocumentTotal = 0
                myOutput.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myOutput.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myOutput.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myOutput.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myOutput.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                myOutput.EInvoiceCancelRequestDate = Nothing
                myOutput.EInvoiceCancelRequestBy = String.Empty
                myOutput.EInvoiceCancelRequestBody = String.Empty
                myOutput.EInvoiceCancelResponseDate = Nothing
                myOutput.EInvoiceCancelResponseBy = String.Empty
                myOutput.EInvoiceCancelResponseBody = String.Empty
                myOutput.EInvoiceCancelResponseIsError = "N"
                myOutput.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myOutput.EInvoiceCancelResponseErrorCode = String.Empty
                myOutput.EInvoiceCancelResponseErrorMessage = String.Empty
                myOutput.EInvoiceCancelResponseErrorTarget = String.Empty
                myOutput.EInvoiceCancelResponseErrorDetails = String.Empty
                myOutput.EInvoiceProcessStamp = 0
                myOutput.EInvoiceProcessName = String.Empty
                myOutput.EInvoiceProcessBy = String.Empty
                myOutput.EInvoiceProcessStartDate = Nothing
                myOutput.EInvoiceProcessEndDate = Nothing
                myOutput.EInvoiceProcessLog = String.Empty
                myOutput.EInvoiceSEPSelfServiceUrl = String.Empty
                myOutput.EInvoiceMatchType = String.Empty
                myOutput.EInvoiceMatchDocumentNo = String.Empty
                myOutput.EInvoiceMatchReferenceNumber = String.Empty


                'Add New Detail For Insert To Database
                Dim myd As Integer = 0
                ' Lines are read in the order DtlTable holds them, which is the sheet order of
                ' this document's rows.
                For Each rowd As DataRow In paramCusDebitNoteD.Rows
                    'Start Get Value Excel Detail
                    myd = myd + 1
                    ' No stock item or UOM is taken from the sheet, so each line is booked as a
                    ' description with quantity and price only.
                    Dim xAcStockID As String = String.Empty
                    Dim xAcStockUOMID As String = String.Empty
                    Dim xItemRemark1 As String = rowd("ItemRemark1").ToString
                    Dim xItemQuantity As Decimal = 0
                    Dim xItemUnitPrice As Decimal = 0
                    Dim xItemDiscountType As String = String.Empty
                    Dim xItemDiscountAmount As Decimal = 0
                    Dim xAcMatchIsActive As String = "N"
                    ' Stays 0 unless an AcTax row is found for the line's TaxType. The tax check
                    ' and the WithGST amounts then work with 0.
                    Dim xTaxPercent As Decimal = 0
                    ' Starts as the untrimmed cell text. It is trimmed only when the AcTax lookup
                    ' succeeds, and it stays empty when TaxType is empty.
                    Dim xAcTaxID As String = rowd("TaxType").ToString
                    Dim xTaxInclusive As Integer = 0
                    Dim xItemTaxAmount As Decimal = 0
                    ' Copied unchanged onto the line; it is not checked against any table here.
                    Dim xAcEInvoiceItemClassificationID As String = rowd("AcEInvoiceItemClassificationID").ToString
                    ' The sheet value is padded to two digits, so 1 becomes 01 and can compare
                    ' equal to the codes returned by the tax lookup below.
                    Dim xAcEInvoiceItemTaxTypeID As String = rowd("AcEInvoiceItemTaxTypeID").ToString.PadLeft(2, "0"c)

                    ' DtlTable is built with a TaxType column, so this test always passes in this
                    ' import and the branch below always runs.
                    If rowd.Table.Columns.IndexOf("TaxType") >= 0 Then
                        ' A non-empty TaxType must name an AcTax row, while an empty one must come
                        ' with e-invoice tax type 06.
                        If rowd("TaxType").ToString <> String.Empty Then
                            Dim myTax As New DataTable
                            ' The query maps the AcTax category to a two-digit code: SLT to 01,
                            ' SVT to 02, anything else to UNKNOWN. The lookup runs once per line.
                            Dim cmd As New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            cmd.SetParameter("AcTaxID", rowd("TaxType").ToString, True)
                            Dim SQL As String = cmd.GenerateScript(False)

                            ' Fill opens the closed class connection for this query and closes it
                            ' again afterwards.
                            Using DA As New SqlDataAdapter(SQL, myConnection)
                                DA.Fill(myTax)
                                Application.DoEvents()
                            End Using

                            ' A TaxType with no AcTax row fails the document. DoSyncData logs the
                            ' message and the file goes to Error.
                            If myTax.Rows.Count = 0 Then
                                ' Exit Function leaves before this line is added. The header and
                                ' lines built so far are dropped, and the caller's objects are not
                                ' replaced.
                                isHasError = True
                                ErrorMsg = "Tax Type not found in DB, Import failed."
                                Exit Function
                            End If

                            ' The lookup used the cell text as it stands, while the ID stored on
                            ' the line is trimmed.
                            xAcTaxID = rowd("TaxType").ToString.Trim
                            ' TaxPercent must be a number. A NULL percent arrives as DBNull, the
                            ' cast throws InvalidCastException, and the catch below turns that
                            ' into a failed document rather than a stopped run.
                            xTaxPercent = CType(myTax.Rows(0).Item("TaxPercent"), Decimal)

                            ' Only SLT and SVT categories are compared with the sheet's e-invoice
                            ' tax type. A tax whose category maps to UNKNOWN is accepted with any
                            ' sheet value.
                            If myTax.Rows(0).Item("TaxType") = "01" Or myTax.Rows(0).Item("TaxType") = "02" Then
                                ' Example: a sheet value of 1 is padded to 01 and matches an SLT
                                ' tax, but the same 1 against an SVT tax (02) fails. A sheet value
                                ' of 001 is longer than two characters, is not padded, and matches
                                ' neither.
                                If myTax.Rows(0).Item("TaxType") <> xAcEInvoiceItemTaxTypeID Then
                                    isHasError = True
                                    ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                    Exit Function
                                End If
                            End If
                        Else
                            ' A line with no TaxType must carry e-invoice tax type 06, and its tax
                            ' percent stays 0 for the tax check below.
                            If xAcEInvoiceItemTaxTypeID <> "06" Then
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If
                        End If
                    End If


                    ' Empty cells count as 0. A value that is not a number throws and ends up in
                    ' paramError.
                    If Not String.IsNullOrEmpty(rowd("ItemQuantity").ToString) Then
                        ' An empty string and a DBNull cell both give an empty string from
                        ' ToString, so both count as 0. Only text that is present but not numeric
                        ' throws FormatException, which the catch below treats as a failed
                        ' document.
                        xItemQuantity = Convert.ToDecimal(rowd("ItemQuantity"))
                    End If

                    If Not String.IsNullOrEmpty(rowd("ItemUnitPrice").ToString) Then
                        xItemUnitPrice = Convert.ToDecimal(rowd("ItemUnitPrice"))
                    End If

                    If Not String.IsNullOrEmpty(rowd("ItemDiscountAmount").ToString) Then
                        xItemDiscountAmount = Convert.ToDecimal(rowd("ItemDiscountAmount"))
                    End If

                    ' xTaxInclusive is set to 0 above and never changed, so this always takes the
                    ' N branch and every line is stored as tax-exclusive.
                    If xTaxInclusive = 0 Then
                        xAcMatchIsActive = "N"
                    Else
                        xAcMatchIsActive = "Y"
                    End If

                    ' The entered tax amount is the one stored on the line. The percent-based
                    ' figure is used only to check it.
                    If Not String.IsNullOrEmpty(rowd("ItemTaxAmount").ToString) Then
                        xItemTaxAmount = Convert.ToDecimal(rowd("ItemTaxAmount"))
                    End If

                    ' An empty gross total counts as 0, so a blank cell passes only when quantity
                    ' times unit price rounds to within 0.01 of zero.
                    Dim InputItemGrossTotal As Decimal = 0
                    If Not String.IsNullOrEmpty(rowd("ItemGrossTotal").ToString) Then
                        InputItemGrossTotal = Convert.ToDecimal(rowd("ItemGrossTotal"))
                    End If
                    ' The entered ItemGrossTotal must be within 0.01 of quantity times unit price
                    ' rounded to 2 places, and a difference of exactly 0.01 still passes. Example:
                    ' 2 x 10 = 20.00, so 19.99 or 20.01 is accepted and 19.98 is not.
                    If Math.Abs(Math.Round(xItemUnitPrice * xItemQuantity, 2) - InputItemGrossTotal) > 0.01D Then
                        ' Math.Round on a Decimal without a mode sends a midpoint to the even
                        ' neighbour. With quantity 1 and unit price 0.125 the check compares
                        ' against 0.12, so an entered 0.13 still passes at a difference of 0.01,
                        ' while 0.14 fails.
                        isHasError = True
                        ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                        Exit Function
                    End If

                    ' An empty total price also counts as 0 and is checked in the same way.
                    Dim InputItemTotalPrice As Decimal = 0
                    If Not String.IsNullOrEmpty(rowd("ItemTotalPrice").ToString) Then
                        InputItemTotalPrice = Convert.ToDecimal(rowd("ItemTotalPrice"))
                    End If
                    ' The entered ItemTotalPrice must be within 0.01 of gross minus discount plus
                    ' the entered tax, rounded to 2 places. With the same figures: 20 - 1 + 1.14 =
                    ' 20.14.
                    If Math.Abs(Math.Round(xItemUnitPrice * xItemQuantity - xItemDiscountAmount + xItemTaxAmount, 2) - InputItemTotalPrice) > 0.01D Then
                        ' This check and the one after the WithGST amounts compare the same total.
                        ' The later one rounds midpoints away from zero, so an entered total must
                        ' pass under both rounding modes.
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    ' The rounded value of (gross minus discount) times the AcTax percent over 100
                    ' must be within 0.01 of the entered tax. Example: quantity 2, unit price 10,
                    ' discount 1 and a 6 percent tax give (20 - 1) x 6 / 100 = 1.14. With an empty
                    ' TaxType the percent stays 0, so the entered tax must then be within 0.01 of
                    ' zero.
                    If Math.Abs(Math.Round(((xItemUnitPrice * xItemQuantity - xItemDiscountAmount) * xTaxPercent) / 100, 2) - xItemTaxAmount) > 0.01D Then
                        ' Example: a 10 percent tax on a net of 0.05 gives 0.005, which rounds to
                        ' 0.00. An entered tax of 0.00 or 0.01 passes, and 0.02 fails.
                        isHasError = True
                        ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                        Exit Function
                    End If

                    ' One model per sheet row. It is added to myDetails only after every check on
                    ' the row has passed.
                    Dim newAcCusDebitNoteD As New DynaMod.Models.AcCusDebitNoteD

                    ' Each line gets a new GUID as its key, so line IDs are never taken from the
                    ' sheet.
                    newAcCusDebitNoteD.AcCusDebitNoteDID = Guid.NewGuid.ToString
                    ' Links the line to its header through the document number.
                    newAcCusDebitNoteD.AcCusDebitNoteMID = myOutput.AcCusDebitNoteMID
                    ' Item numbers start at 1 and follow sheet order, matching the numbers shown
                    ' in the log.
                    newAcCusDebitNoteD.ItemNo = myd
                    ' Display order equals item number, so lines appear in sheet order.
                    newAcCusDebitNoteD.ItemDisplaySeq = myd
                    newAcCusDebitNoteD.AcCompanyID = xCompanyID
                    newAcCusDebitNoteD.AcStockID = xAcStockID
                    newAcCusDebitNoteD.AcStockUOMID = xAcStockUOMID
                    newAcCusDebitNoteD.ItemUnitPrice = xItemUnitPrice
                    newAcCusDebitNoteD.ItemQuantity = xItemQuantity
                    ' Stored unrounded: 3 x 33.333 keeps 99.999 here, while the checks above
                    ' compared the rounded 100.00.
                    newAcCusDebitNoteD.ItemGrossTotal = xItemUnitPrice * xItemQuantity
                    ' The discount type field receives the discount amount as text, so a discount
                    ' of 1.5 is stored as 1.5 in both ItemDiscountType and ItemDiscountAmount.
                    newAcCusDebitNoteD.ItemDiscountType = CStr(xItemDiscountAmount).ToString
                    newAcCusDebitNoteD.ItemDiscountAmount = xItemDiscountAmount
                    ' This is the line total before tax. The entered tax amount is added
                    ' separately in ItemTotalPriceWithGST.
                    newAcCusDebitNoteD.ItemTotalPrice = newAcCusDebitNoteD.ItemGrossTotal - newAcCusDebitNoteD.ItemDiscountAmount
                    ' Lines use the sheet's ExchangeRate, so every Local amount on a line is its
                    ' document-currency amount times that rate.
                    newAcCusDebitNoteD.ItemCurrencyRate = xCurrencyRate
                    ' Example: a gross of 20.00 at an exchange rate of 4.5 gives a local gross of
                    ' 90.00. The local discount and the local total below use the same rate.
                    newAcCusDebitNoteD.ItemLocalGrossTotal = newAcCusDebitNoteD.ItemGrossTotal * newAcCusDebitNoteD.ItemCurrencyRate
                    newAcCusDebitNoteD.ItemLocalDiscountAmount = newAcCusDebitNoteD.ItemDiscountAmount * newAcCusDebitNoteD.ItemCurrencyRate
                    newAcCusDebitNoteD.ItemLocalTotalPrice = newAcCusDebitNoteD.ItemTotalPrice * newAcCusDebitNoteD.ItemCurrencyRate
                    ' The full remark is stored here; only the e-invoice description below is cut
                    ' to 300 characters.
                    newAcCusDebitNoteD.ItemRemark1 = xItemRemark1
                    newAcCusDebitNoteD.ItemRemark2 = String.Empty
                    ' Line-level matching is switched off. The sheet's match document is held only
                    ' on the header's AcCusInvoiceMID.
                    newAcCusDebitNoteD.MatchIsActive = "N"
                    newAcCusDebitNoteD.MatchType = String.Empty
                    newAcCusDebitNoteD.MatchDocumentNo = String.Empty
                    newAcCusDebitNoteD.MatchItemNo = 0
                    newAcCusDebitNoteD.CreateBy = myUser
                    newAcCusDebitNoteD.CreateDate = myNow
                    newAcCusDebitNoteD.EditBy = myUser
                    newAcCusDebitNoteD.EditDate = myNow
                    newAcCusDebitNoteD.Stamp = 0
                    ' Empty when the line has no TaxType; otherwise the trimmed ID whose AcTax row
                    ' the lookup found.
                    newAcCusDebitNoteD.AcTaxID = xAcTaxID
                    newAcCusDebitNoteD.ItemIsGSTInclusive = xAcMatchIsActive
                    newAcCusDebitNoteD.ItemIsCapitalGoods = "N"
                    ' ItemGSTPercent holds the AcTax percent, and EInvoiceItemTaxRate below copies
                    ' it. The tax itself reaches the line through ItemGSTAmount.
                    newAcCusDebitNoteD.ItemGSTPercent = xTaxPercent
                    ' The unit price as entered. Since every line is tax-exclusive here, it equals
                    ' ItemUnitPriceWithoutGST.
                    newAcCusDebitNoteD.ItemUnitPriceInput = newAcCusDebitNoteD.ItemUnitPrice
                    ' Adds the AcTax percent on top: unit price 10 at 6 percent gives 10.60. The
                    ' gross and discount WithGST amounts below follow the same rule.
                    newAcCusDebitNoteD.ItemUnitPriceWithGST = newAcCusDebitNoteD.ItemUnitPrice + (newAcCusDebitNoteD.ItemUnitPrice * xTaxPercent / 100)
                    newAcCusDebitNoteD.ItemUnitPriceWithoutGST = newAcCusDebitNoteD.ItemUnitPrice
                    ' Example: a gross of 20 at 6 percent gives 21.20 with tax, and a discount of
                    ' 1 gives 1.06.
                    newAcCusDebitNoteD.ItemGrossTotalWithGST = newAcCusDebitNoteD.ItemGrossTotal + ((newAcCusDebitNoteD.ItemGrossTotal * xTaxPercent) / 100)
                    newAcCusDebitNoteD.ItemGrossTotalWithoutGST = newAcCusDebitNoteD.ItemGrossTotal
                    newAcCusDebitNoteD.ItemDiscountAmountWithGST = newAcCusDebitNoteD.ItemDiscountAmount + ((newAcCusDebitNoteD.ItemDiscountAmount * xTaxPercent) / 100)
                    newAcCusDebitNoteD.ItemDiscountAmountWithoutGST = newAcCusDebitNoteD.ItemDiscountAmount
                    ' Like the 0.01 checks above, the net plus tax, rounded to two places, must be
                    ' within 0.01 of the entered total.
                    If Math.Abs(Math.Round(newAcCusDebitNoteD.ItemTotalPrice + xItemTaxAmount, 2, MidpointRounding.AwayFromZero) - InputItemTotalPrice) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If
                    ' Uses the entered tax amount, not one recomputed from the percent.
                    newAcCusDebitNoteD.ItemTotalPriceWithGST = newAcCusDebitNoteD.ItemTotalPrice + xItemTaxAmount
                    ' Equals ItemTotalPrice, since every line here is tax-exclusive.
                    newAcCusDebitNoteD.ItemTotalPriceWithoutGST = newAcCusDebitNoteD.ItemTotalPrice
                    newAcCusDebitNoteD.ItemGSTAmount = xItemTaxAmount
                    ' Example: an entered tax of 1.14 at a rate of 4.5 gives a local tax of 5.13.
                    newAcCusDebitNoteD.ItemLocalGSTAmount = xItemTaxAmount * newAcCusDebitNoteD.ItemCurrencyRate
                    ' Every Local WithGST and WithoutGST amount is its document-currency
                    ' counterpart times the same line rate.
                    newAcCusDebitNoteD.ItemLocalGrossTotalWithGST = newAcCusDebitNoteD.ItemGrossTotalWithGST * newAcCusDebitNoteD.ItemCurrencyRate
                    newAcCusDebitNoteD.ItemLocalGrossTotalWithoutGST = newAcCusDebitNoteD.ItemGrossTotalWithoutGST * newAcCusDebitNoteD.ItemCurrencyRate
                    newAcCusDebitNoteD.ItemLocalDiscountAmountWithGST = newAcCusDebitNoteD.ItemDiscountAmountWithGST * newAcCusDebitNoteD.ItemCurrencyRate
                    newAcCusDebitNoteD.ItemLocalDiscountAmountWithoutGST = newAcCusDebitNoteD.ItemDiscountAmountWithoutGST * newAcCusDebitNoteD.ItemCurrencyRate
                    newAcCusDebitNoteD.ItemLocalTotalPriceWithGST = newAcCusDebitNoteD.ItemTotalPriceWithGST * newAcCusDebitNoteD.ItemCurrencyRate
                    newAcCusDebitNoteD.ItemLocalTotalPriceWithoutGST = newAcCusDebitNoteD.ItemTotalPriceWithoutGST * newAcCusDebitNoteD.ItemCurrencyRate
                    ' Sales and output tax accounts, department and job come from the company
                    ' setting for every line.
                    newAcCusDebitNoteD.AccountNoItem = mySetting.AccountNoSales
                    newAcCusDebitNoteD.AccountNoGST = mySetting.AccountNoGSTOutputControl
                    newAcCusDebitNoteD.AcAccountDepartmentID = mySetting.AcAccountDepartmentID
                    newAcCusDebitNoteD.AcAccountJobID = mySetting.AcAccountJobID
                    newAcCusDebitNoteD.AcTariffID = String.Empty
                    newAcCusDebitNoteD.StockBarcode = String.Empty
                    newAcCusDebitNoteD.ItemRemark3 = String.Empty
                    newAcCusDebitNoteD.AcEInvoiceItemClassificationID = xAcEInvoiceItemClassificationID
                    ' The e-invoice description keeps at most the first 300 characters of
                    ' ItemRemark1.
                    If newAcCusDebitNoteD.ItemRemark1.Length <= 300 Then
                        ' Example: a 350-character remark gives a 300-character description, while
                        ' a remark of 300 characters or fewer is copied whole.
                        newAcCusDebitNoteD.EInvoiceItemDescription = newAcCusDebitNoteD.ItemRemark1
                    Else
                        newAcCusDebitNoteD.EInvoiceItemDescription = newAcCusDebitNoteD.ItemRemark1.Substring(0, 300)
                    End If
                    ' The e-invoice unit price, subtotal and totals are all amounts before tax.
                    newAcCusDebitNoteD.EInvoiceItemUnitPrice = newAcCusDebitNoteD.ItemUnitPriceWithoutGST
                    newAcCusDebitNoteD.AcEInvoiceItemTaxTypeID = xAcEInvoiceItemTaxTypeID
                    ' EInvoiceItemTaxRate copies the AcTax percent, while EInvoiceItemTaxAmount
                    ' copies the entered tax. The tax check allowed that amount to differ from the
                    ' percent-based figure by up to 0.01 after rounding.
                    newAcCusDebitNoteD.EInvoiceItemTaxRate = newAcCusDebitNoteD.ItemGSTPercent
                    newAcCusDebitNoteD.EInvoiceItemTaxAmount = newAcCusDebitNoteD.ItemGSTAmount
                    newAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    newAcCusDebitNoteD.EInvoiceItemAmountExemptedFromTax = 0
                    ' The subtotal is the gross before discount, and the total excluding tax is
                    ' the amount after discount: 20.00 and 19.00 for quantity 2, unit price 10 and
                    ' discount 1.
                    newAcCusDebitNoteD.EInvoiceItemSubTotal = newAcCusDebitNoteD.ItemGrossTotalWithoutGST
                    newAcCusDebitNoteD.EInvoiceItemTotalExcludingTax = newAcCusDebitNoteD.ItemTotalPriceWithoutGST
                    newAcCusDebitNoteD.EInvoiceItemQuantity = newAcCusDebitNoteD.ItemQuantity
                    ' The measurement keeps at most 5 characters of the UOM ID, which this import
                    ' leaves empty.
                    If newAcCusDebitNoteD.AcStockUOMID.Length <= 5 Then
                        ' AcStockUOMID is always empty in this import, so this branch is taken and
                        ' the measurement stays empty.
                        newAcCusDebitNoteD.EInvoiceItemMeasurement = newAcCusDebitNoteD.AcStockUOMID
                    Else
                        newAcCusDebitNoteD.EInvoiceItemMeasurement = newAcCusDebitNoteD.AcStockUOMID.Substring(0, 5)
                    End If
                    ' No discount rate or fee is sent; the discount is given only as an amount.
                    newAcCusDebitNoteD.EInvoiceItemDiscountRate = 0
                    ' The e-invoice discount amount is the entered line discount.
                    newAcCusDebitNoteD.EInvoiceItemDiscountAmount = newAcCusDebitNoteD.ItemDiscountAmount
                    newAcCusDebitNoteD.EInvoiceItemFeeChargeRate = 0
                    newAcCusDebitNoteD.EInvoiceItemFeeChargeAmount = 0
                    newAcCusDebitNoteD.EInvoiceItemProductTariffCode = String.Empty
                    newAcCusDebitNoteD.AcEInvoiceItemOriginCountryID = String.Empty


                    ' Reached only when every check on this row has passed.
                    myDetails.Add(newAcCusDebitNoteD)
                Next


                ' Header totals are sums over the lines and replace the zeros set above. Example:
                ' lines of 20.14 and 10.60 including tax give a DocumentNetAmount of 30.74.
                myOutput.DocumentItemGrossTotal = (From x In myDetails Select x.ItemGrossTotal).Sum
                ' Each sum runs over the lines that passed. A document always has at least one
                ' line, because its number came from a sheet row.
                myOutput.DocumentItemDiscountTotal = (From x In myDetails Select x.ItemDiscountAmount).Sum
                myOutput.DocumentItemTotalPrice = (From x In myDetails Select x.ItemTotalPrice).Sum
                myOutput.DocumentDiscountType = String.Empty
                myOutput.DocumentDiscountAmount = 0
                ' The net amount includes tax and is not rounded here, so it can carry more than
                ' two decimals when a line gross does, as with 3 x 33.333.
                myOutput.DocumentNetAmount = (From x In myDetails Select x.ItemTotalPriceWithGST).Sum
                myOutput.DocumentCentBalance = 0
                ' With no header discount and a cent balance of 0, the final amount equals the net
                ' amount.
                myOutput.DocumentFinalAmount = myOutput.DocumentNetAmount
                ' The local item total is before tax, while the local net amount below includes
                ' tax.
                myOutput.DocumentLocalItemTotalPrice = (From x In myDetails Select x.ItemLocalTotalPrice).Sum
                myOutput.DocumentLocalDiscountAmount = 0
                ' Local net and final amounts are the sum of the lines' local totals including
                ' tax.
                myOutput.DocumentLocalNetAmount = (From x In myDetails Select x.ItemLocalTotalPriceWithGST).Sum
                myOutput.DocumentLocalCentBalance = 0
                myOutput.DocumentLocalFinalAmount = myOutput.DocumentLocalNetAmount
                myOutput.DocumentItemGrossTotalWithGST = (From x In myDetails Select x.ItemGrossTotalWithGST).Sum
                myOutput.DocumentItemGrossTotalWithoutGST = (From x In myDetails Select x.ItemGrossTotalWithoutGST).Sum
                ' The discount totals with tax add the AcTax percent to each discount, as the line
                ' values do.
                myOutput.DocumentItemDiscountAmountWithGST = (From x In myDetails Select x.ItemDiscountAmountWithGST).Sum
                myOutput.DocumentItemDiscountAmountWithoutGST = (From x In myDetails Select x.ItemDiscountAmountWithoutGST).Sum
                myOutput.DocumentItemTotalPriceWithGST = (From x In myDetails Select x.ItemTotalPriceWithGST).Sum
                myOutput.DocumentItemTotalPriceWithoutGST = (From x In myDetails Select x.ItemTotalPriceWithoutGST).Sum
                ' The GST totals are sums of the entered line taxes, not of percent-based amounts.
                myOutput.DocumentItemGSTAmount = (From x In myDetails Select x.ItemGSTAmount).Sum
                myOutput.DocumentItemLocalGSTAmount = (From x In myDetails Select x.ItemLocalGSTAmount).Sum
                myOutput.DocumentLocalItemGrossTotal = (From x In myDetails Select x.ItemLocalGrossTotal).Sum
                myOutput.DocumentLocalItemGrossTotalWithGST = (From x In myDetails Select x.ItemLocalGrossTotalWithGST).Sum
                myOutput.DocumentLocalItemGrossTotalWithoutGST = (From x In myDetails Select x.ItemLocalGrossTotalWithoutGST).Sum
                myOutput.DocumentLocalItemDiscountTotalWithGST = (From x In myDetails Select x.ItemLocalDiscountAmountWithGST).Sum
                myOutput.DocumentLocalItemDiscountTotalWithoutGST = (From x In myDetails Select x.ItemLocalDiscountAmountWithoutGST).Sum

                myOutput.EInvoiceDocumentTaxAmountPerTaxType = 0                                       ' 14. Total Tax Amount Per Receivable Document Tax Type (EInvoiceDocumentTaxAmountPerTaxType)
                myOutput.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0                              ' 15. Total Taxable Amount Per Receivable Document Tax Type (EInvoiceDocumentTotalTaxableAmountPerTaxType)
                myOutput.EInvoiceDocumentTaxExemptionDetails = String.Empty                            ' 16. Tax Exemp Details (EInvoiceDocumentTaxExemptionDetails)
                myOutput.EInvoiceDocumentAmountExemptedFromTax = 0                                     ' 17. Total Tax Exempt Amount (EInvoiceDocumentAmountExemptedFromTax)
                ' This is the plain sum of line discounts in the document currency.
                myOutput.EInvoiceTotalDiscountValue = myOutput.DocumentItemDiscountAmountWithoutGST              ' 23. Total Receivable Document Discount Value (EInvoiceTotalDiscountValue)
                myOutput.EInvoiceTotalFeeChargeAmount = 0                                              ' 24. Total Receivable Document Fee Charge Amount (EInvoiceTotalFeeChargeAmount)
                myOutput.EInvoiceRoundingAmount = 0                                                    ' 25. Total Receivable Document Rounding Amount (EInvoiceRoundingAmount)
                ' Example with two lines: totals before tax of 19.00 and 10.00 with taxes of 1.14
                ' and 0.60 give a tax total of 1.74 and a net amount of 29.00.
                myOutput.EInvoiceTotalTaxAmount = myOutput.DocumentItemGSTAmount                                          ' 26. Total Tax Amount (EInvoiceTotalTaxAmount)
                myOutput.EInvoiceTotalNetAmount = myOutput.DocumentItemTotalPriceWithoutGST                            ' 27. Total Receivable Document Net Amount After Adjustment (EInvoiceTotalNetAmount)
                ' DocumentDiscountAmount is 0 on this import, so this is the sum of line totals
                ' before tax.
                myOutput.EInvoiceTotalExcludingTax = myOutput.DocumentItemTotalPriceWithoutGST - myOutput.DocumentDiscountAmount        ' 28. Total Receivable Document Amount (EInvoiceTotalExcludingTax)
                ' Continuing the example, 29.00 excluding tax plus 1.74 tax gives 30.74, the same
                ' as the payable amount taken from DocumentFinalAmount.
                myOutput.EInvoiceTotalIncludingTax = myOutput.EInvoiceTotalExcludingTax + myOutput.DocumentItemGSTAmount               ' 29. Total Amount Payable (Include Tax + Adjustment) (EInvoiceTotalIncludingTax)
                myOutput.EInvoiceTotalPayableAmount = myOutput.DocumentFinalAmount                                        ' 30. Total Amout Payable (EInvoiceTotalPayableAmount)

                ' Only the last header row's result is handed back, and DoSyncData always passes a
                ' one-row table. On a failed check the function exits before this point, and the
                ' caller's objects stay as they were.
                paramAcCusDebitNoteM = myOutput
                paramAcCusDebitNoteD = myDetails
            Next

            ' Reached only when the header row and every line passed. A failed check exits
            ' earlier, with the function value still False.
            Success = True
        Catch ex As Exception
            ' A date or amount that does not convert fails the document like a failed check, so
            ' the caller sends the file to Error. Any other exception stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                ' Example: an ExchangeRate cell read as DBNull makes Convert.ToDecimal throw
                ' InvalidCastException, while a cell holding letters, or a DocumentDate in another
                ' form, throws FormatException. All of these land here and fail only the document.
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError is set for every exception, but the caller reads it only when isHasError
            ' stayed False. For the conversion cases, ErrorMsg carries the same text.
            paramError = ex.Message
            Success = False
        End Try

        Return Success
    End Function

    ''' <summary>
    ''' Inserts one debit note header and its lines. It copies each header property into a new row
    ''' of an empty AcCusDebitNoteM table, except the buyer columns, which come from the first sheet
    ''' row of the document. It then copies each line model into an AcCusDebitNoteD row and inserts
    ''' both tables inside one transaction. It returns True after the commit; any exception returns
    ''' False with its message in paramError.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusDebitNoteM As DynaMod.Models.AcCusDebitNoteM, ByRef paramMyAcCusDebitNoteD As List(Of DynaMod.Models.AcCusDebitNoteD), ByRef paramError As String, ByRef paramAcCusDebitNoteMFromExcel As DataTable) As Boolean
        ' The function value starts False, and the method always leaves through the Return at the
        ' end with the success flag.
        DoSaveToDatabase = False
        Dim success As Boolean = False
        Dim mySQLM As String
        Dim mySQLD As String

        Try
            ' WHERE 1 = 2 returns no rows but gives the tables the full column schema.
            ' SqlCommandBuilder needs that schema to generate the INSERT commands used by Update.
            mySQLM = "SELECT * FROM AcCusDebitNoteM WHERE 1 = 2"
            mySQLD = "SELECT * FROM AcCusDebitNoteD WHERE 1 = 2"

            ' This local connection shadows the class field myConnection. The adapters open and
            ' close it themselves during Fill; it is opened before the two updates so that both
            ' run in one transaction.
            Using myConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' SqlCommandBuilder takes the table and column names from the select and builds
                ' the INSERT that Update needs for rows in the Added state. Only inserts are
                ' needed here, since every row is new. Both adapters share one connection, which
                ' lets a single transaction cover them.
                Dim masterDataAdapter As New SqlClient.SqlDataAdapter(mySQLM, myConnection)
                Dim masterCB As New SqlClient.SqlCommandBuilder(masterDataAdapter)

                Dim detailDataAdapter As New SqlClient.SqlDataAdapter(mySQLD, myConnection)
                Dim detailCB As New SqlClient.SqlCommandBuilder(detailDataAdapter)

                Dim masterDataTable As New DataTable("AcCusDebitNoteM")
                ' Fill on a closed connection opens and closes it. It leaves an empty table that
                ' carries the database column names and types.
                masterDataAdapter.Fill(masterDataTable)

                Dim detailDataTable As New DataTable("AcCusDebitNoteD")
                detailDataAdapter.Fill(detailDataTable)

                Dim mainRow As DataRow

                mainRow = masterDataTable.NewRow
                ' The column names must exist in the table, or the assignment throws and the save
                ' returns False before anything is written.
                mainRow.Item("AcCusDebitNoteMID") = paramMyAcCusDebitNoteM.AcCusDebitNoteMID
                mainRow.Item("AcCustomerID") = paramMyAcCusDebitNoteM.AcCustomerID
                mainRow.Item("AcLocationID") = paramMyAcCusDebitNoteM.AcLocationID
                mainRow.Item("DocumentDate") = paramMyAcCusDebitNoteM.DocumentDate
                ' An empty term is stored as CASH; the salesman is NA on this import.
                mainRow.Item("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcTermID), "CASH", paramMyAcCusDebitNoteM.AcTermID)
                mainRow.Item("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcSalesmanID), "NA", paramMyAcCusDebitNoteM.AcSalesmanID)
                mainRow.Item("DocumentItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentItemGrossTotal
                mainRow.Item("DocumentItemDiscountTotal") = paramMyAcCusDebitNoteM.DocumentItemDiscountTotal
                mainRow.Item("DocumentItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentItemTotalPrice
                mainRow.Item("DocumentDiscountType") = paramMyAcCusDebitNoteM.DocumentDiscountType
                mainRow.Item("DocumentDiscountAmount") = paramMyAcCusDebitNoteM.DocumentDiscountAmount
                mainRow.Item("DocumentNetAmount") = paramMyAcCusDebitNoteM.DocumentNetAmount
                mainRow.Item("DocumentCentBalance") = paramMyAcCusDebitNoteM.DocumentCentBalance
                mainRow.Item("DocumentFinalAmount") = paramMyAcCusDebitNoteM.DocumentFinalAmount
                mainRow.Item("AcCurrencyID") = paramMyAcCusDebitNoteM.AcCurrencyID
                mainRow.Item("CurrencyRate") = paramMyAcCusDebitNoteM.CurrencyRate
                mainRow.Item("DocumentLocalItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentLocalItemTotalPrice
                mainRow.Item("DocumentLocalDiscountAmount") = paramMyAcCusDebitNoteM.DocumentLocalDiscountAmount
                mainRow.Item("DocumentLocalNetAmount") = paramMyAcCusDebitNoteM.DocumentLocalNetAmount
                mainRow.Item("DocumentLocalCentBalance") = paramMyAcCusDebitNoteM.DocumentLocalCentBalance
                mainRow.Item("DocumentLocalFinalAmount") = paramMyAcCusDebitNoteM.DocumentLocalFinalAmount
                mainRow.Item("AcCusInvoiceMID") = paramMyAcCusDebitNoteM.AcCusInvoiceMID
                mainRow.Item("DocumentReason") = paramMyAcCusDebitNoteM.DocumentReason
                mainRow.Item("RefDocumentNo") = paramMyAcCusDebitNoteM.RefDocumentNo
                mainRow.Item("DocumentRemark") = paramMyAcCusDebitNoteM.DocumentRemark
                mainRow.Item("ExtraRemark1") = paramMyAcCusDebitNoteM.ExtraRemark1
                mainRow.Item("ExtraRemark2") = paramMyAcCusDebitNoteM.ExtraRemark2
                mainRow.Item("ExtraRemark3") = paramMyAcCusDebitNoteM.ExtraRemark3
                mainRow.Item("ExtraRemark4") = paramMyAcCusDebitNoteM.ExtraRemark4
                mainRow.Item("DocumentNote") = paramMyAcCusDebitNoteM.DocumentNote
                mainRow.Item("IsCancel") = paramMyAcCusDebitNoteM.IsCancel
                mainRow.Item("DocumentYourReference") = paramMyAcCusDebitNoteM.DocumentYourReference
                mainRow.Item("ShipToRemark") = paramMyAcCusDebitNoteM.ShipToRemark
                mainRow.Item("ShipToShipVia") = paramMyAcCusDebitNoteM.ShipToShipVia
                mainRow.Item("ShipToAddress1") = paramMyAcCusDebitNoteM.ShipToAddress1
                mainRow.Item("ShipToAddress2") = paramMyAcCusDebitNoteM.ShipToAddress2
                mainRow.Item("ShipToAddress3") = paramMyAcCusDebitNoteM.ShipToAddress3
                mainRow.Item("ShipToAddress4") = paramMyAcCusDebitNoteM.ShipToAddress4
                mainRow.Item("ShipToPhone1") = paramMyAcCusDebitNoteM.ShipToPhone1
                mainRow.Item("ShipToPhone2") = paramMyAcCusDebitNoteM.ShipToPhone2
                mainRow.Item("ShipToFax") = paramMyAcCusDebitNoteM.ShipToFax
                mainRow.Item("ShipToContact1") = paramMyAcCusDebitNoteM.ShipToContact1
                mainRow.Item("ShipToContact2") = paramMyAcCusDebitNoteM.ShipToContact2
                mainRow.Item("ShipToAttention") = paramMyAcCusDebitNoteM.ShipToAttention
                mainRow.Item("CreateBy") = paramMyAcCusDebitNoteM.CreateBy
                mainRow.Item("CreateDate") = paramMyAcCusDebitNoteM.CreateDate
                mainRow.Item("EditBy") = paramMyAcCusDebitNoteM.EditBy
                mainRow.Item("EditDate") = paramMyAcCusDebitNoteM.EditDate
                mainRow.Item("Stamp") = paramMyAcCusDebitNoteM.Stamp
                mainRow.Item("AcCountryID") = paramMyAcCusDebitNoteM.AcCountryID
                mainRow.Item("AcCompanyID") = paramMyAcCusDebitNoteM.AcCompanyID
                mainRow.Item("IsEnableGST") = paramMyAcCusDebitNoteM.IsEnableGST
                mainRow.Item("DocumentItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithGST
                mainRow.Item("DocumentItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST
                mainRow.Item("DocumentItemDiscountAmountWithGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithGST
                mainRow.Item("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST
                mainRow.Item("DocumentItemTotalPriceWithGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithGST
                mainRow.Item("DocumentItemTotalPriceWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                mainRow.Item("DocumentItemGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemGSTAmount
                mainRow.Item("DocumentItemLocalGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemLocalGSTAmount
                mainRow.Item("DocumentLocalItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotal
                mainRow.Item("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST
                mainRow.Item("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                mainRow.Item("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                mainRow.Item("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
                mainRow.Item("AccountNoTrade") = paramMyAcCusDebitNoteM.AccountNoTrade
                mainRow.Item("AcAccountDepartmentID") = paramMyAcCusDebitNoteM.AcAccountDepartmentID
                mainRow.Item("AcAccountJobID") = paramMyAcCusDebitNoteM.AcAccountJobID
                mainRow.Item("AccountNoDiscount") = paramMyAcCusDebitNoteM.AccountNoDiscount
                mainRow.Item("AccountNoTax") = paramMyAcCusDebitNoteM.AccountNoTax
                mainRow.Item("IsRoundCent") = paramMyAcCusDebitNoteM.IsRoundCent
                mainRow.Item("ExportDeclarationNumber") = paramMyAcCusDebitNoteM.ExportDeclarationNumber
                mainRow.Item("IsEnableSVT") = paramMyAcCusDebitNoteM.IsEnableSVT
                mainRow.Item("IsEnableSLT") = paramMyAcCusDebitNoteM.IsEnableSLT
                mainRow.Item("SSTExemptionCertNumber") = paramMyAcCusDebitNoteM.SSTExemptionCertNumber
                mainRow.Item("AcShippingMethodID") = paramMyAcCusDebitNoteM.AcShippingMethodID
                mainRow.Item("IsEnableEInvoiceMYS") = paramMyAcCusDebitNoteM.IsEnableEInvoiceMYS
                mainRow.Item("AcEInvoiceDocumentFlowID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentFlowID
                mainRow.Item("AcEInvoiceDocumentStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentStatusID
                mainRow.Item("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID
                ' A DataRow column does not accept Nothing, so each optional date the model leaves
                ' as Nothing is written as DBNull.Value to store NULL.
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    mainRow.Item("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    mainRow.Item("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    mainRow.Item("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    mainRow.Item("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    mainRow.Item("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    mainRow.Item("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    mainRow.Item("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    mainRow.Item("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    mainRow.Item("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    mainRow.Item("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    mainRow.Item("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    mainRow.Item("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceEligibleCancelDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    mainRow.Item("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceEligibleCancelDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo
                End If
                mainRow.Item("IsConsolidatedEInvoice") = paramMyAcCusDebitNoteM.IsConsolidatedEInvoice
                mainRow.Item("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated
                mainRow.Item("EInvoiceRegName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegName_Supplier
                ' Buyer name, TIN, registration number and type, SST number, e-mail, address
                ' lines, postal zone, city, state, country and contact number are taken from the
                ' first sheet row of this document. They replace the CASH customer values that
                ' DoCalculate put on the model. The other buyer fields, such as BuyerIsMalaysian
                ' and the NRIC, passport, BRN and army numbers, still come from the customer
                ' record.
                mainRow.Item("EInvoiceRegName_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("EInvoiceRegName_Buyer")
                ' Supplier columns keep the values DoCalculate took from the company setting; only
                ' the buyer columns are switched to the sheet.
                mainRow.Item("EInvoiceRegTIN_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Supplier
                mainRow.Item("EInvoiceRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Supplier
                mainRow.Item("EInvoiceSupplierIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceSupplierIsMalaysian
                mainRow.Item("EInvoiceSupplierRegType") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegType
                mainRow.Item("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                mainRow.Item("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                mainRow.Item("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN
                mainRow.Item("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                mainRow.Item("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier
                mainRow.Item("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                mainRow.Item("EInvoiceRegEmail_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Supplier
                mainRow.Item("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                mainRow.Item("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                ' Rows(0) is the single header row DoSyncData built for this document, so buyer
                ' data comes from the first sheet row of the document, and values on its other
                ' rows are not used.
                mainRow.Item("EInvoiceRegTIN_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("EInvoiceRegTIN_Buyer")
                mainRow.Item("EInvoiceRegNumber_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("EInvoiceRegNumber_Buyer")
                mainRow.Item("EInvoiceBuyerIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceBuyerIsMalaysian
                mainRow.Item("EInvoiceBuyerRegType") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("EInvoiceBuyerRegType")
                mainRow.Item("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                mainRow.Item("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                mainRow.Item("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN
                mainRow.Item("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                ' The sheet cell is written as it stands, so the NA that DoCalculate used for an
                ' empty customer SST number does not apply here.
                mainRow.Item("EInvoiceRegSSTNumber_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("EInvoiceRegSSTNumber_Buyer")
                mainRow.Item("EInvoiceRegEmail_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("EInvoiceRegEmail_Buyer")
                mainRow.Item("EInvoiceAddressLine0_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Supplier
                mainRow.Item("EInvoiceAddressLine1_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Supplier
                mainRow.Item("EInvoiceAddressLine2_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Supplier
                mainRow.Item("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier
                mainRow.Item("EInvoiceAddressCityName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Supplier
                mainRow.Item("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier
                mainRow.Item("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier
                mainRow.Item("EInvoiceAddressLine0_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("EInvoiceAddressLine0_Buyer")
                mainRow.Item("EInvoiceAddressLine1_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("EInvoiceAddressLine1_Buyer")
                mainRow.Item("EInvoiceAddressLine2_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("EInvoiceAddressLine2_Buyer")
                mainRow.Item("EInvoiceAddressPostalZone_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("EInvoiceAddressPostalZone_Buyer")
                mainRow.Item("EInvoiceAddressCityName_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("EInvoiceAddressCityName_Buyer")
                mainRow.Item("AcEInvoiceAddressStateID_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("AcEInvoiceAddressStateID_Buyer")
                mainRow.Item("AcEInvoiceAddressCountryID_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("AcEInvoiceAddressCountryID_Buyer")
                mainRow.Item("EInvoiceRegContactNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Supplier
                mainRow.Item("EInvoiceRegContactNumber_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0).Item("EInvoiceRegContactNumber_Buyer")
                mainRow.Item("EInvoiceVersion") = paramMyAcCusDebitNoteM.EInvoiceVersion
                mainRow.Item("AcEInvoiceDocumentTypeID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentTypeID
                mainRow.Item("EInvoiceDocumentNumber") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber
                mainRow.Item("EInvoiceValidationUUID_Original") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID_Original
                mainRow.Item("EInvoiceCancelReason") = paramMyAcCusDebitNoteM.EInvoiceCancelReason
                mainRow.Item("EInvoiceDate") = paramMyAcCusDebitNoteM.EInvoiceDate
                mainRow.Item("EInvoiceDateTime") = paramMyAcCusDebitNoteM.EInvoiceDateTime
                mainRow.Item("EInvoiceIssuerDigitalSignature") = paramMyAcCusDebitNoteM.EInvoiceIssuerDigitalSignature
                mainRow.Item("AcEInvoiceCurrencyID") = paramMyAcCusDebitNoteM.AcEInvoiceCurrencyID
                mainRow.Item("EInvoiceCurrencyRate") = paramMyAcCusDebitNoteM.EInvoiceCurrencyRate
                mainRow.Item("AcEInvoiceBillingFrequencyID") = paramMyAcCusDebitNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    mainRow.Item("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceBillingPeriodStartDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    mainRow.Item("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceBillingPeriodEndDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate
                End If
                mainRow.Item("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                mainRow.Item("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                mainRow.Item("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                mainRow.Item("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                mainRow.Item("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' The e-invoice totals are written exactly as DoCalculate computed them; nothing
                ' here rounds them.
                mainRow.Item("EInvoiceTotalExcludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalExcludingTax
                mainRow.Item("EInvoiceTotalIncludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalIncludingTax
                mainRow.Item("EInvoiceTotalNetAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalNetAmount
                mainRow.Item("EInvoiceTotalDiscountValue") = paramMyAcCusDebitNoteM.EInvoiceTotalDiscountValue
                mainRow.Item("EInvoiceTotalFeeChargeAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount
                mainRow.Item("EInvoiceTotalTaxAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalTaxAmount
                mainRow.Item("EInvoiceTotalPayableAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalPayableAmount
                mainRow.Item("EInvoiceRoundingAmount") = paramMyAcCusDebitNoteM.EInvoiceRoundingAmount
                mainRow.Item("AcEInvoicePaymentModeID") = paramMyAcCusDebitNoteM.AcEInvoicePaymentModeID
                mainRow.Item("EInvoiceSupplierBankAccountNumber") = paramMyAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber
                mainRow.Item("EInvoicePaymentTerms") = paramMyAcCusDebitNoteM.EInvoicePaymentTerms
                mainRow.Item("EInvoicePrePaymentAmount") = paramMyAcCusDebitNoteM.EInvoicePrePaymentAmount
                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
                    mainRow.Item("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    mainRow.Item("EInvoicePrePaymentDate") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    mainRow.Item("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    mainRow.Item("EInvoicePrePaymentDateTime") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime
                End If
                mainRow.Item("EInvoicePrePaymentReferenceNumber") = paramMyAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber
                mainRow.Item("EInvoiceBillReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceBillReferenceNumber
                mainRow.Item("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusDebitNoteM.EInvoiceIsShippingRecipientApplicable
                mainRow.Item("EInvoiceIsBillingSameAsShipping") = paramMyAcCusDebitNoteM.EInvoiceIsBillingSameAsShipping
                mainRow.Item("EInvoiceShippingRecipientName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientName
                mainRow.Item("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine0
                mainRow.Item("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine1
                mainRow.Item("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine2
                mainRow.Item("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                mainRow.Item("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressCityName
                mainRow.Item("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                mainRow.Item("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                mainRow.Item("EInvoiceShippingRecipientTIN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientTIN
                mainRow.Item("EInvoiceShippingRecipientRegNumber") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber
                mainRow.Item("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                mainRow.Item("EInvoiceShippingRecipientRegType") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegType
                mainRow.Item("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                mainRow.Item("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                mainRow.Item("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                mainRow.Item("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                mainRow.Item("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormReferenceNumber
                mainRow.Item("EInvoiceIncoterms") = paramMyAcCusDebitNoteM.EInvoiceIncoterms
                mainRow.Item("EInvoiceFreeTradeAgreement") = paramMyAcCusDebitNoteM.EInvoiceFreeTradeAgreement
                mainRow.Item("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                mainRow.Item("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                mainRow.Item("EInvoiceAdditionalDiscountAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount
                mainRow.Item("EInvoiceAdditionalFeeAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalFeeAmount
                mainRow.Item("EInvoiceOtherChargesIsEnabled") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled
                mainRow.Item("EInvoiceOtherChargesAmount") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesAmount
                mainRow.Item("EInvoiceOtherChargesReason") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesReason
                ' Submission, validation and response columns receive the empty values DoCalculate
                ' set for a new note.
                mainRow.Item("EInvoiceSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionUUID
                mainRow.Item("EInvoiceValidationUUID") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID
                If paramMyAcCusDebitNoteM.EInvoiceValidationDateTime Is Nothing Then
                    mainRow.Item("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceValidationDateTime") = paramMyAcCusDebitNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusDebitNoteM.EInvoiceValidationDate Is Nothing Then
                    mainRow.Item("EInvoiceValidationDate") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceValidationDate") = paramMyAcCusDebitNoteM.EInvoiceValidationDate
                End If
                mainRow.Item("EInvoiceValidationLink") = paramMyAcCusDebitNoteM.EInvoiceValidationLink
                mainRow.Item("EInvoiceSubmissionDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentUUID
                mainRow.Item("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                mainRow.Item("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                mainRow.Item("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                mainRow.Item("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                mainRow.Item("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                mainRow.Item("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    mainRow.Item("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate
                End If
                mainRow.Item("EInvoiceSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBy
                mainRow.Item("EInvoiceSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    mainRow.Item("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate
                End If
                mainRow.Item("EInvoiceSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBy
                mainRow.Item("EInvoiceSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBody
                mainRow.Item("EInvoiceSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseIsError
                mainRow.Item("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                mainRow.Item("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorCode
                mainRow.Item("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                mainRow.Item("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                mainRow.Item("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    mainRow.Item("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceGetSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If
                mainRow.Item("EInvoiceGetSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBy
                mainRow.Item("EInvoiceGetSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    mainRow.Item("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceGetSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If
                mainRow.Item("EInvoiceGetSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBy
                mainRow.Item("EInvoiceGetSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBody
                mainRow.Item("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseIsError
                mainRow.Item("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                mainRow.Item("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                mainRow.Item("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                mainRow.Item("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                mainRow.Item("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
                mainRow.Item("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    mainRow.Item("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                mainRow.Item("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    mainRow.Item("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    mainRow.Item("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    mainRow.Item("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    mainRow.Item("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    mainRow.Item("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                mainRow.Item("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    mainRow.Item("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceCancelRequestDate") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate
                End If
                mainRow.Item("EInvoiceCancelRequestBy") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBy
                mainRow.Item("EInvoiceCancelRequestBody") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    mainRow.Item("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceCancelResponseDate") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate
                End If
                mainRow.Item("EInvoiceCancelResponseBy") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBy
                mainRow.Item("EInvoiceCancelResponseBody") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBody
                mainRow.Item("EInvoiceCancelResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseIsError
                mainRow.Item("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                mainRow.Item("EInvoiceCancelResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorCode
                mainRow.Item("EInvoiceCancelResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorMessage
                mainRow.Item("EInvoiceCancelResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorTarget
                mainRow.Item("EInvoiceCancelResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorDetails
                mainRow.Item("EInvoiceProcessStamp") = paramMyAcCusDebitNoteM.EInvoiceProcessStamp
                mainRow.Item("EInvoiceProcessName") = paramMyAcCusDebitNoteM.EInvoiceProcessName
                mainRow.Item("EInvoiceProcessBy") = paramMyAcCusDebitNoteM.EInvoiceProcessBy
                If paramMyAcCusDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
                    mainRow.Item("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceProcessStartDate") = paramMyAcCusDebitNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
                    mainRow.Item("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    mainRow.Item("EInvoiceProcessEndDate") = paramMyAcCusDebitNoteM.EInvoiceProcessEndDate
                End If
                mainRow.Item("EInvoiceProcessLog") = paramMyAcCusDebitNoteM.EInvoiceProcessLog
                mainRow.Item("EInvoiceSEPSelfServiceUrl") = paramMyAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl
                mainRow.Item("EInvoiceMatchType") = paramMyAcCusDebitNoteM.EInvoiceMatchType
                mainRow.Item("EInvoiceMatchDocumentNo") = paramMyAcCusDebitNoteM.EInvoiceMatchDocumentNo
                mainRow.Item("EInvoiceMatchReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceMatchReferenceNumber

                ' The new row is in the Added state, so Update issues an INSERT for it; the same
                ' holds for each line row below.
                masterDataTable.Rows.Add(mainRow)

                'Details
                For Each loopAcCusDebitNoteD As DynaMod.Models.AcCusDebitNoteD In paramMyAcCusDebitNoteD
                    ' Each line model becomes one new row in the detail table, in list order.
                    Dim detailRow As DataRow

                    detailRow = detailDataTable.NewRow
                    ' The GUID key created in DoCalculate is written as is, so line keys come from
                    ' code and never from the sheet.
                    detailRow.Item("AcCusDebitNoteDID") = loopAcCusDebitNoteD.AcCusDebitNoteDID
                    detailRow.Item("AcCusDebitNoteMID") = loopAcCusDebitNoteD.AcCusDebitNoteMID
                    detailRow.Item("ItemNo") = loopAcCusDebitNoteD.ItemNo
                    detailRow.Item("ItemDisplaySeq") = loopAcCusDebitNoteD.ItemDisplaySeq
                    detailRow.Item("AcCompanyID") = loopAcCusDebitNoteD.AcCompanyID
                    detailRow.Item("AcStockID") = loopAcCusDebitNoteD.AcStockID
                    detailRow.Item("AcStockUOMID") = loopAcCusDebitNoteD.AcStockUOMID
                    detailRow.Item("ItemUnitPrice") = loopAcCusDebitNoteD.ItemUnitPrice
                    detailRow.Item("ItemQuantity") = loopAcCusDebitNoteD.ItemQuantity
                    detailRow.Item("ItemGrossTotal") = loopAcCusDebitNoteD.ItemGrossTotal
                    ' The same rule applies to reference values on the line: Nothing becomes
                    ' DBNull.Value, while empty strings are stored as empty strings.
                    detailRow.Item("ItemDiscountType") = If(loopAcCusDebitNoteD.ItemDiscountType Is Nothing, DBNull.Value, loopAcCusDebitNoteD.ItemDiscountType)
                    detailRow.Item("ItemDiscountAmount") = loopAcCusDebitNoteD.ItemDiscountAmount
                    detailRow.Item("ItemTotalPrice") = loopAcCusDebitNoteD.ItemTotalPrice
                    detailRow.Item("ItemCurrencyRate") = loopAcCusDebitNoteD.ItemCurrencyRate
                    detailRow.Item("ItemLocalGrossTotal") = loopAcCusDebitNoteD.ItemLocalGrossTotal
                    detailRow.Item("ItemLocalDiscountAmount") = loopAcCusDebitNoteD.ItemLocalDiscountAmount
                    detailRow.Item("ItemLocalTotalPrice") = loopAcCusDebitNoteD.ItemLocalTotalPrice
                    detailRow.Item("ItemRemark1") = If(loopAcCusDebitNoteD.ItemRemark1 Is Nothing, DBNull.Value, loopAcCusDebitNoteD.ItemRemark1)
                    detailRow.Item("ItemRemark2") = If(loopAcCusDebitNoteD.ItemRemark2 Is Nothing, DBNull.Value, loopAcCusDebitNoteD.ItemRemark2)
                    detailRow.Item("MatchIsActive") = loopAcCusDebitNoteD.MatchIsActive
                    detailRow.Item("MatchType") = If(loopAcCusDebitNoteD.MatchType Is Nothing, DBNull.Value, loopAcCusDebitNoteD.MatchType)
                    detailRow.Item("MatchDocumentNo") = If(loopAcCusDebitNoteD.MatchDocumentNo Is Nothing, DBNull.Value, loopAcCusDebitNoteD.MatchDocumentNo)
                    detailRow.Item("MatchItemNo") = loopAcCusDebitNoteD.MatchItemNo
                    detailRow.Item("CreateBy") = If(loopAcCusDebitNoteD.CreateBy Is Nothing, DBNull.Value, loopAcCusDebitNoteD.CreateBy)
                    detailRow.Item("CreateDate") = If(loopAcCusDebitNoteD.CreateDate Is Nothing, DBNull.Value, loopAcCusDebitNoteD.CreateDate)
                    detailRow.Item("EditBy") = If(loopAcCusDebitNoteD.EditBy Is Nothing, DBNull.Value, loopAcCusDebitNoteD.EditBy)
                    detailRow.Item("EditDate") = If(loopAcCusDebitNoteD.EditDate Is Nothing, DBNull.Value, loopAcCusDebitNoteD.EditDate)
                    detailRow.Item("Stamp") = loopAcCusDebitNoteD.Stamp
                    detailRow.Item("AcTaxID") = If(loopAcCusDebitNoteD.AcTaxID Is Nothing, DBNull.Value, loopAcCusDebitNoteD.AcTaxID)
                    detailRow.Item("ItemIsGSTInclusive") = loopAcCusDebitNoteD.ItemIsGSTInclusive
                    detailRow.Item("ItemIsCapitalGoods") = loopAcCusDebitNoteD.ItemIsCapitalGoods
                    detailRow.Item("ItemGSTPercent") = loopAcCusDebitNoteD.ItemGSTPercent
                    detailRow.Item("ItemUnitPriceInput") = loopAcCusDebitNoteD.ItemUnitPriceInput
                    detailRow.Item("ItemUnitPriceWithGST") = loopAcCusDebitNoteD.ItemUnitPriceWithGST
                    detailRow.Item("ItemUnitPriceWithoutGST") = loopAcCusDebitNoteD.ItemUnitPriceWithoutGST
                    detailRow.Item("ItemGrossTotalWithGST") = loopAcCusDebitNoteD.ItemGrossTotalWithGST
                    detailRow.Item("ItemGrossTotalWithoutGST") = loopAcCusDebitNoteD.ItemGrossTotalWithoutGST
                    detailRow.Item("ItemDiscountAmountWithGST") = loopAcCusDebitNoteD.ItemDiscountAmountWithGST
                    detailRow.Item("ItemDiscountAmountWithoutGST") = loopAcCusDebitNoteD.ItemDiscountAmountWithoutGST
                    detailRow.Item("ItemTotalPriceWithGST") = loopAcCusDebitNoteD.ItemTotalPriceWithGST
                    detailRow.Item("ItemTotalPriceWithoutGST") = loopAcCusDebitNoteD.ItemTotalPriceWithoutGST
                    detailRow.Item("ItemGSTAmount") = loopAcCusDebitNoteD.ItemGSTAmount
                    detailRow.Item("ItemLocalGSTAmount") = loopAcCusDebitNoteD.ItemLocalGSTAmount
                    detailRow.Item("ItemLocalGrossTotalWithGST") = loopAcCusDebitNoteD.ItemLocalGrossTotalWithGST
                    detailRow.Item("ItemLocalGrossTotalWithoutGST") = loopAcCusDebitNoteD.ItemLocalGrossTotalWithoutGST
                    detailRow.Item("ItemLocalDiscountAmountWithGST") = loopAcCusDebitNoteD.ItemLocalDiscountAmountWithGST
                    detailRow.Item("ItemLocalDiscountAmountWithoutGST") = loopAcCusDebitNoteD.ItemLocalDiscountAmountWithoutGST
                    detailRow.Item("ItemLocalTotalPriceWithGST") = loopAcCusDebitNoteD.ItemLocalTotalPriceWithGST
                    detailRow.Item("ItemLocalTotalPriceWithoutGST") = loopAcCusDebitNoteD.ItemLocalTotalPriceWithoutGST
                    detailRow.Item("AccountNoItem") = loopAcCusDebitNoteD.AccountNoItem
                    detailRow.Item("AccountNoGST") = loopAcCusDebitNoteD.AccountNoGST
                    detailRow.Item("AcAccountDepartmentID") = loopAcCusDebitNoteD.AcAccountDepartmentID
                    detailRow.Item("AcAccountJobID") = loopAcCusDebitNoteD.AcAccountJobID
                    detailRow.Item("AcTariffID") = If(loopAcCusDebitNoteD.AcTariffID Is Nothing, DBNull.Value, loopAcCusDebitNoteD.AcTariffID)
                    detailRow.Item("StockBarcode") = If(loopAcCusDebitNoteD.StockBarcode Is Nothing, DBNull.Value, loopAcCusDebitNoteD.StockBarcode)
                    detailRow.Item("ItemRemark3") = If(loopAcCusDebitNoteD.ItemRemark3 Is Nothing, DBNull.Value, loopAcCusDebitNoteD.ItemRemark3)

                    detailRow.Item("AcEInvoiceItemClassificationID") = If(loopAcCusDebitNoteD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, loopAcCusDebitNoteD.AcEInvoiceItemClassificationID)
                    detailRow.Item("EInvoiceItemDescription") = loopAcCusDebitNoteD.EInvoiceItemDescription
                    detailRow.Item("EInvoiceItemUnitPrice") = loopAcCusDebitNoteD.EInvoiceItemUnitPrice
                    detailRow.Item("AcEInvoiceItemTaxTypeID") = loopAcCusDebitNoteD.AcEInvoiceItemTaxTypeID
                    detailRow.Item("EInvoiceItemTaxRate") = loopAcCusDebitNoteD.EInvoiceItemTaxRate
                    detailRow.Item("EInvoiceItemTaxAmount") = loopAcCusDebitNoteD.EInvoiceItemTaxAmount
                    detailRow.Item("EInvoiceItemTaxExemptionDetails") = If(loopAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, loopAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails)
                    detailRow.Item("EInvoiceItemAmountExemptedFromTax") = loopAcCusDebitNoteD.EInvoiceItemAmountExemptedFromTax
                    detailRow.Item("EInvoiceItemSubTotal") = loopAcCusDebitNoteD.EInvoiceItemSubTotal
                    detailRow.Item("EInvoiceItemTotalExcludingTax") = loopAcCusDebitNoteD.EInvoiceItemTotalExcludingTax
                    detailRow.Item("EInvoiceItemQuantity") = loopAcCusDebitNoteD.EInvoiceItemQuantity
                    detailRow.Item("EInvoiceItemMeasurement") = If(loopAcCusDebitNoteD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, loopAcCusDebitNoteD.EInvoiceItemMeasurement)
                    detailRow.Item("EInvoiceItemDiscountRate") = loopAcCusDebitNoteD.EInvoiceItemDiscountRate
                    detailRow.Item("EInvoiceItemDiscountAmount") = loopAcCusDebitNoteD.EInvoiceItemDiscountAmount
                    detailRow.Item("EInvoiceItemFeeChargeRate") = loopAcCusDebitNoteD.EInvoiceItemFeeChargeRate
                    detailRow.Item("EInvoiceItemFeeChargeAmount") = loopAcCusDebitNoteD.EInvoiceItemFeeChargeAmount
                    detailRow.Item("EInvoiceItemProductTariffCode") = If(loopAcCusDebitNoteD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, loopAcCusDebitNoteD.EInvoiceItemProductTariffCode)
                    detailRow.Item("AcEInvoiceItemOriginCountryID") = If(loopAcCusDebitNoteD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, loopAcCusDebitNoteD.AcEInvoiceItemOriginCountryID)

                    detailDataTable.Rows.Add(detailRow)

                Next
                ' The header is written before its lines, in one transaction, so if the line
                ' insert fails, the header insert is rolled back.
                myConnection.Open()
                ' If either Update throws, the Using disposes the transaction without a commit,
                ' which rolls back whatever the first insert wrote.
                Using myTransaction As SqlClient.SqlTransaction = myConnection.BeginTransaction()
                    ' Update gets its INSERT commands from the command builders, which build them
                    ' from each SelectCommand, so setting the transaction there lets the inserts
                    ' run inside it. SqlClient refuses to run a command that lacks the transaction
                    ' on a connection with a local transaction pending.
                    masterDataAdapter.SelectCommand.Transaction = myTransaction
                    detailDataAdapter.SelectCommand.Transaction = myTransaction
                    ' The header goes in first. If the database ties lines to an existing header,
                    ' reversing the two calls would make the line insert fail.
                    masterDataAdapter.Update(masterDataTable)
                    detailDataAdapter.Update(detailDataTable)
                    ' Commit is reached only when both inserts succeeded. The connection then
                    ' closes when the outer Using ends.
                    myTransaction.Commit()
                End Using
            End Using
            ' Set only after the commit and after both Using blocks have ended.
            success = True
        Catch ex As Exception
            ' Any failure, from the schema queries to the commit, lands here. DoSyncData throws
            ' this message, which stops the run.
            paramError = ex.Message
            success = False
        End Try

        Return success
    End Function


    ''' <summary>
    ''' Runs the posting procedure for one saved debit note on a connection of its own. DoSyncData
    ''' calls it only after DoSaveToDatabase has committed, and the procedure receives only the
    ''' document number. It returns True when the procedure completes without error, and otherwise
    ''' False with the message in paramError.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusDebitNoteM As DynaMod.Models.AcCusDebitNoteM, ByRef paramError As String) As Boolean
        DoPostingTransaction = False
        Dim success As Boolean = False

        Try
            Using myConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' Opened here because ExecuteNonQuery, unlike a data adapter's Fill, does not open
                ' the connection itself.
                myConnection.Open()

                ' Runs the posting procedure for one debit note, allowing up to 600 seconds
                ' instead of the 30-second SqlCommand default.
                Dim myCmd As New SqlClient.SqlCommand("EXEC pfPostCusDebitNoteEInvoice @AcCusDebitNoteMID", myConnection)
                myCmd.CommandType = CommandType.Text
                myCmd.CommandTimeout = 600 'seconds

                ' AddWithValue infers the type from the value, so the string document number is
                ' sent as nvarchar. SqlClient matches the name given without @ to
                ' @AcCusDebitNoteMID in the command text.
                myCmd.Parameters.AddWithValue("AcCusDebitNoteMID", paramMyAcCusDebitNoteM.AcCusDebitNoteMID)

                ' Any error raised while the procedure runs, including a timeout, surfaces as an
                ' exception and is caught below. The affected-row count it returns is not used.
                myCmd.ExecuteNonQuery()

                myConnection.Close()

                ' Set only when the procedure finished within the 600-second limit without raising
                ' an error.
                success = True
            End Using
        Catch ex As Exception
            paramError = ex.Message
            success = False
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Every column read by the two ToTable calls in DoSyncData must be listed here, since the file
    ''' check looks only for these names. Names must match the sheet headers as written, including
    ''' the dot in DO.NO and the brackets in ItemTotalPrice(MYR).
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Cleared first because the list is an instance field that is filled again on every
            ' run.
            .Clear()
            ' Names read only by the line table, names read by both tables and names read only by
            ' the header are mixed in this list. TaxType, MatchDocumentNo and the two e-invoice
            ' item codes are read by both. Their order does not matter to the check.
            .Add("AcCusDebitNoteMID")
            .Add("DocumentDate")
            .Add("ItemRemark1")
            .Add("ItemUnitPrice")
            .Add("ItemQuantity")
            .Add("ItemGrossTotal")
            .Add("ItemDiscountAmount")
            .Add("TaxType")
            .Add("ItemTaxAmount")
            .Add("ItemTotalPrice")
            .Add("MatchDocumentNo")
            .Add("AcEInvoiceItemClassificationID")
            .Add("AcEInvoiceItemTaxTypeID")
            .Add("EInvoiceRegName_Buyer")
            .Add("EInvoiceRegTIN_Buyer")
            .Add("EInvoiceRegNumber_Buyer")
            .Add("EInvoiceBuyerRegType")
            .Add("EInvoiceRegSSTNumber_Buyer")
            .Add("EInvoiceRegEmail_Buyer")
            .Add("EInvoiceAddressLine0_Buyer")
            .Add("EInvoiceAddressLine1_Buyer")
            .Add("EInvoiceAddressLine2_Buyer")
            .Add("EInvoiceAddressPostalZone_Buyer")
            .Add("EInvoiceAddressCityName_Buyer")
            .Add("AcEInvoiceAddressStateID_Buyer")
            .Add("AcEInvoiceAddressCountryID_Buyer")
            .Add("EInvoiceRegContactNumber_Buyer")
            ' Currency, ExchangeRate, Terms, DO.NO, CustomerRef and SalesOrder are header values,
            ' taken from the first row of each document.
            .Add("Currency")
            .Add("ExchangeRate")
            .Add("Terms")
            .Add("DO.NO")
            .Add("CustomerRef")
            .Add("SalesOrder")
            ' ItemTotalPrice(MYR) is a separate column from ItemTotalPrice, and both must be
            ' present.
            .Add("ItemTotalPrice(MYR)")

        End With

    End Sub

    ''' <summary>
    ''' Looks only at the first table of the imported DataSet and collects every missing name rather
    ''' than stopping at the first, so the log lists all of them. Any exception, such as an import
    ''' with no tables, also returns False, in that case with an empty missing list.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        ' Starts False, so an exception leaves the result False.
        Dim success As Boolean = False
        Try
            ' Counts the missing names. The list passed in could already hold entries, so the
            ' count, not the list length, decides the result.
            Dim counter As Integer = 0

            ' With an empty expected list the loop does nothing, and every sheet passes.
            For Each columnName As String In FExpectedColumnList
                ' DataColumnCollection.IndexOf compares names without regard to case, so a header
                ' written as currency satisfies Currency. Spaces and punctuation must still match
                ' exactly.
                If dsExcelImported.Tables(0).Columns.IndexOf(columnName) < 0 Then
                    counter += 1
                    paramColumnsNotFound.Add(columnName)
                End If
            Next

            If counter = 0 Then
                success = True
            Else
                success = False
            End If
        Catch ex As Exception
            success = False
        End Try

        Return success
    End Function

End Class
