' Imports spreadsheet files of customer invoices from the task's import folder into the
' AcCusInvoiceM and AcCusInvoiceD tables, then posts each new invoice through a stored procedure.
' DoSyncData walks the files in sorted order, checks their columns with IsValidExcelColumns
' against the list DoInit_ExpectedColumnList builds, and splits each sheet into documents by
' AcCusInvoiceMID. For each document not yet in the database, DoCalculate builds and checks the
' header and lines, then DoSaveToDatabase inserts them and DoPostingTransaction posts them, always
' in that order. DoCalculate reports bad data through the shared isHasError and ErrorMsg fields,
' and these decide whether a file ends in the Error or the Processed folder.
Imports System.Data.SqlClient
Imports System.Text
Imports DevExpress.XtraEditors
Imports SmartAccLibrary
Imports ValbeRo.EldeNix.DynaMod.Models

Public Class SmartIntegrationTaskRun_BRAVATEC_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase
    ''' <summary>
    ''' Replaced by a new, unopened connection at the start of each DoSyncData run. The same object
    ''' is passed to SmartCompanySystemSetting and AcCustomer, and DoCalculate uses it for its AcTax
    ''' lookups, where SqlDataAdapter.Fill opens a closed connection and closes it again. Saving and
    ''' posting do not use it: DoSaveToDatabase and DoPostingTransaction each open their own
    ''' connection from the same connection string, so the insert transaction never shares this
    ''' connection.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Names of the columns every sheet must carry. DoInit_ExpectedColumnList refills it at the
    ''' start of each run, and IsValidExcelColumns reads it for every file, so the list must be
    ''' filled before the first file is checked.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Set by DoCalculate when a document's data fails a check or a date or number does not
    ''' convert. DoSyncData reads it right after each DoCalculate call, then clears it and ErrorMsg
    ''' before going on, so a flag from one document cannot fail the next one. It is also cleared at
    ''' the start of every run.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Text that goes with isHasError. DoSyncData writes it to the screen log and adds it to
    ''' SyncErrorLog, prefixed with the document number and a colon.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Raised when any document of the current file fails DoCalculate's data checks. It stays set
    ''' while the rest of that file's documents are handled and is cleared only after the file has
    ''' been moved, so one bad document sends the whole file to the Error folder, even when other
    ''' documents from it were saved.
    ''' </summary>
    Private isMoveToError As Boolean = False

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Tells the base class which integration task this object runs, through
        ' AcIntegrationTaskMID.
        AcIntegrationTaskMID = IntegrationTaskEnum.BRAVATEC_IMPORT_CUS_INVOICE
    End Sub

    Protected Overrides Sub DoSyncData()

        MyBase.DoSyncData()
        ' The shared flags are reset at the start of every run, since the same task object can run
        ' again and a flag left set by an earlier run would otherwise make the first document or
        ' file of this run look failed.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False
        Dim SyncNow As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myShowMsg As Boolean = True
        Dim mySyncCount As Integer = 0
        Dim mysql As String = String.Empty

        ' Must run before the first file is checked. It clears the list before adding, so repeated
        ' runs on the same object do not pile up duplicate names.
        DoInit_ExpectedColumnList()

        ' A fresh connection object for this run, not opened here. Code that uses it with
        ' SqlDataAdapter relies on Fill opening and closing it, so no explicit Open or Close
        ' appears in this method.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' Get Company System Setting 
        Dim myCompanySystemSetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Get EInvoice Login Info 
        Dim mySmartEInvoiceRestApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' Any exception that escapes the loops below, including the ones thrown on purpose after a
        ' failed calculation, save or post, lands in the final Catch and ends the whole run. The
        ' file being read then stays where it is, and later files are not touched, so all of them
        ' are read again on the next run.
        Try
            ' True means at least one file or document ran into a problem during this run. It is
            ' never set back to False inside the loops, and after them it alone decides between
            ' the Success and Failed status.
            Dim blSyncStatus As Boolean = False
            Dim myIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            Dim FileCount As Integer = 0
            Dim TotalFile As Integer = 0

            Dim path As String = Me.ImportPath
            Dim fileFormat As String = Me.FileFormatFileName
            Dim errFolder As String = IO.Path.Combine(path, "Error")
            Dim processedFolder As String = IO.Path.Combine(path, "Processed")
            ' FileFormatFileName serves as the GetFiles search pattern, so it may hold wildcards.
            ' TopDirectoryOnly keeps the Error and Processed subfolders out of the search, so
            ' files already moved there are never imported again; files left in the import folder
            ' are read again on every run.
            Dim dataFiles As String() = IO.Directory.GetFiles(path, fileFormat, IO.SearchOption.TopDirectoryOnly)
            ' Sorts the full paths as strings, so files of one folder are handled in name order,
            ' for example a file whose name starts with an earlier sequence number before one with
            ' a later number.
            Array.Sort(dataFiles)

            TotalFile = dataFiles.Length
            ' The bar counts files, not documents. It is set to the file count and moves one step
            ' as each file starts, so a file with many documents holds the bar still while it
            ' runs.
            pbarMaster.Properties.Maximum = TotalFile
            pbarMaster.Position = 0

            For Each SupportFile As String In dataFiles

                ' SyncStatus is set back to Success as each file starts, but after the loop it is
                ' set again from blSyncStatus, so a Failed value written during an earlier file
                ' only survives because blSyncStatus is set along with it.
                SyncStatus = SyncStatusEnum.Success

                ' Per-file flag, set when a document of this file is skipped because its lines
                ' disagree on the date. It does not stop the file's other documents; it only keeps
                ' the file in the import folder after it has been copied to Processed.
                Dim isSkipFile As Boolean = False
                FileCount += 1
                mySyncCount += 1

                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]",
                                                     SupportFile, FileCount.ToString("n0"), TotalFile.ToString("n0"))

                Me.DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets the window handle pending messages, so the label and the progress bar
                ' repaint while this long loop runs. The same call follows most log lines below
                ' for the same reason.
                Application.DoEvents()


                ' Collects the message for a file with missing columns; only that path writes to
                ' it, and its text is also added line by line to SyncErrorLog.
                Dim myExcelFileXX As New StringBuilder
                Dim myExcelLib As New SmartExcelLib

                ' The whole file is read into DatasetForProcessing; only the first table of that
                ' data set is used below, by the column check and by every later lookup.
                myExcelLib.DoImportFile(SupportFile, True)
                Dim myDataSet As DataSet = myExcelLib.DatasetForProcessing

                ' Check column must have at least the expected list
                Dim myColumnNotFound As New List(Of String)
                ' Only the presence of the required names is checked; extra columns are allowed
                ' and ignored. On failure the missing names are listed on screen and in
                ' SyncErrorLog, and the file goes to Error without any database work. If the check
                ' itself throws, the list may be empty and only the heading line is logged.
                If Not IsValidExcelColumns(myDataSet, myColumnNotFound) Then
                    myExcelFileXX.AppendLine()
                    myExcelFileXX.AppendLine($"Invalid File Format: {SupportFile}{vbCrLf}Columns must exists for:")
                    Me.SyncErrorLog.AppendLine()
                    Me.SyncErrorLog.AppendLine($"Invalid File Format: {SupportFile}{vbCrLf}Columns must exists for:")
                    For Each myColumn As String In myColumnNotFound
                        myExcelFileXX.AppendLine($"{myColumn}")
                        Me.SyncErrorLog.AppendLine($"{myColumn}")
                    Next

                    Me.DoAddLog(myExcelFileXX.ToString)

                    If Not IO.Directory.Exists(errFolder) Then IO.Directory.CreateDirectory(errFolder)
                    Try
                        ' Copy with overwrite, then delete, stands in for a move, so an older file
                        ' of the same name in Error is replaced rather than raising an error. If
                        ' the delete fails after the copy succeeded, the file stays in the import
                        ' folder as well and is read again on the next run.
                        IO.File.Copy(SupportFile, IO.Path.Combine(errFolder, IO.Path.GetFileName(SupportFile)), True)
                        IO.File.Delete(SupportFile)
                    Catch ex As Exception
                        Me.SyncErrorLog.AppendLine($"Failed to move file to {errFolder}. {ex.Message}")
                    End Try

                    ' Marks the run as failed, while Continue For goes straight on to the next
                    ' file, leaving this file's documents unread.
                    blSyncStatus = True
                    Continue For

                End If

                ' Get distinct AcCusInvoiceMID from Excel
                Dim myCusInvoiceMIDList As List(Of String) =
                        (From row As DataRow In myDataSet.Tables(0).Rows
                         Select row.Field(Of String)("AcCusInvoiceMID")).Distinct().ToList()


                ' myCusInvoiceMIDList holds each AcCusInvoiceMID once, so a document's lines need
                ' not sit next to each other in the sheet. Field(Of String) casts each cell to
                ' text; if the reader typed the column as a number the cast throws, and the outer
                ' Catch ends the run. A DBNull cell gives Nothing, which is kept as a value of its
                ' own.
                Dim DocCount As Integer = 0
                Dim DocTotal As Integer = myCusInvoiceMIDList.Count
                For Each DocumentNumber As String In myCusInvoiceMIDList
                    DocCount += 1
                    lblProgress.Text = $"Processing document: {DocumentNumber} [{DocCount.ToString("n0")}/{DocTotal.ToString("n0")} documents]"
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    ' When SmartIntegrationLib.IsExists_AcCusInvoiceMID returns True, the document
                    ' is logged and skipped without marking the run failed, and without affecting
                    ' where the file goes. A file with some known and some new IDs therefore
                    ' imports only the new ones and still ends in Processed if those succeed.
                    If Not SmartIntegrationLib.IsExists_AcCusInvoiceMID(DocumentNumber, myDBConnection) Then
                        ' Document not yet imported before, proceed to import now

                        DoAddLog($"Creating New Document: {DocumentNumber}")
                        Application.DoEvents()

                        Dim dv As DataView = New DataView(myDataSet.Tables(0))
                        Dim myCmd As New SymeTra("[AcCusInvoiceMID] = @DocumentNumber#s")
                        myCmd.SetParameter("DocumentNumber", DocumentNumber, True)
                        ' SetParameter fills the @DocumentNumber placeholder of the template, and
                        ' GenerateScript's output becomes the DataView RowFilter. The same myCmd
                        ' output is used again for the detail view further down, so the header
                        ' rows and the line rows are selected by exactly the same condition.
                        dv.RowFilter = myCmd.GenerateScript(False)
                        ' Header-level columns taken from every line of the document.
                        ' ToTable(False, ...) keeps duplicates, so a document with three lines
                        ' gives three rows here until the grouping below collapses them.
                        ' DoCalculate reads only the ID and the date from this table, and
                        ' DoSaveToDatabase reads the buyer columns from its first row.
                        Dim arrColumnsNamesForM As String() = New String() {"AcCusInvoiceMID", "DocumentDate", "TaxType",
                                                                            "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID",
                                                                            "EInvoiceRegName_Buyer", "EInvoiceRegTIN_Buyer", "EInvoiceRegNumber_Buyer", "EInvoiceBuyerRegType",
                                                                            "EInvoiceRegSSTNumber_Buyer", "EInvoiceRegEmail_Buyer", "EInvoiceAddressLine0_Buyer",
                                                                            "EInvoiceAddressLine1_Buyer", "EInvoiceAddressLine2_Buyer", "EInvoiceAddressPostalZone_Buyer",
                                                                            "EInvoiceAddressCityName_Buyer", "AcEInvoiceAddressStateID_Buyer",
                                                                            "AcEInvoiceAddressCountryID_Buyer", "EInvoiceRegContactNumber_Buyer"
                                                                           }
                        Dim dtCusInvoiceMFromExcel As DataTable = dv.ToTable(False, arrColumnsNamesForM)

                        ' Group by primary key and pick first row in each group
                        Dim SamePK As IEnumerable(Of DataRow) =
                                (From row In dtCusInvoiceMFromExcel Select row).GroupBy(
                                    Function(row) New With {Key .AcCusInvoiceMID = row("AcCusInvoiceMID"),
                                                            Key .DocumentDate = row("DocumentDate")}).Select(Function(grp) grp.First())
                        ' Keeps one row for each distinct pair of ID and date; three lines all
                        ' with the same date shrink from three rows to one. Other header columns
                        ' are not compared, so buyer details that differ on later lines are
                        ' dropped in favour of the first line's values, which are what the save
                        ' step writes.
                        dtCusInvoiceMFromExcel = SamePK.CopyToDataTable()

                        ' The grouping key includes DocumentDate. More than one group therefore
                        ' means that lines of the same document disagree on date, not only that
                        ' the ID repeats. Such a document is skipped as a whole, and the run is
                        ' then reported as failed.
                        If dtCusInvoiceMFromExcel.Rows.Count > 1 Then
                            ' Should not exists duplicate pk in Excel
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            DoAddLog($"Record skipped due to Duplicate AcCusInvoiceMID within the Excel: {DocumentNumber}")
                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbNewLine)
                            Application.DoEvents()

                            ' The date conflict fails the run but, unlike a data error from
                            ' DoCalculate, does not send the file to Error. isSkipFile keeps the
                            ' file in the import folder instead, and the loop goes on with the
                            ' file's next document.
                            blSyncStatus = True
                            isSkipFile = True

                        Else
                            ' Runs exactly once, since this branch is reached only when the
                            ' grouping left a single row.
                            For Each rowMaster As DataRow In dtCusInvoiceMFromExcel.Rows
                                Dim DocumentDate As String = rowMaster("DocumentDate").ToString
                                ' These header values are the same for every imported document and
                                ' are only logged here. DoCalculate sets the same constants again
                                ' when it builds the header, so a change to one place must be made
                                ' in both.
                                Dim DocumentRef1 As String = "CASH"
                                Dim DocumentRef2 As String = "NA"
                                Dim AcTermID As String = "CASH"
                                Dim DocumentRef3 As String = String.Empty
                                Dim DocumentRemark As String = String.Empty

                                DoAddLog($"Document Date: {DocumentDate}")
                                DoAddLog($"Customer ID : {DocumentRef1}")
                                DoAddLog($"Salesman ID : {DocumentRef2}")
                                DoAddLog($"AcTerm ID : {AcTermID}")
                                DoAddLog($"Document Reference : {DocumentRef3}")
                                DoAddLog($"Document Remark : {DocumentRemark}")
                                Application.DoEvents()

                                ' Detail
                                dv = New DataView(myDataSet.Tables(0))
                                ' Same filter as the header view, applied to a fresh view over the
                                ' whole sheet and without any grouping, so each row of the detail
                                ' table is one line of this document, in sheet order.
                                dv.RowFilter = myCmd.GenerateScript(False)

                                ' Line-level columns; all of them are required columns, so this
                                ' projection cannot fail for a missing column once the file passed
                                ' the column check.
                                Dim arrColumnsNamesForD As String() = New String() {"ItemRemark1", "ItemQuantity", "ItemUnitPrice",
                                                                                    "ItemDiscountAmount", "TaxType", "ItemTaxAmount",
                                                                                    "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID",
                                                                                    "ItemGrossTotal", "ItemTotalPrice"
                                                                                   }
                                Dim dtCusInvoiceDFromExcel As DataTable = dv.ToTable(False, arrColumnsNamesForD)
                                ' Numbers the lines for the log only; DoCalculate numbers them
                                ' again, in the same order, for ItemNo and ItemDisplaySeq.
                                Dim i As Integer = 0
                                Dim rowFindError As Integer = 0

                                For Each rowDetail As DataRow In dtCusInvoiceDFromExcel.Rows
                                    i += 1
                                    ' Stock and unit IDs stay empty; no sheet column feeds them,
                                    ' and DoCalculate stores them empty as well.
                                    Dim AcStockID As String = String.Empty
                                    Dim AcStockUOMID As String = String.Empty
                                    Dim ItemRemark1 As String = rowDetail("ItemRemark1").ToString
                                    Dim ItemQuantity As Decimal = 0
                                    Dim ItemUnitPrice As Decimal = 0
                                    Dim ItemDiscountAmount As Decimal = 0
                                    Dim TaxType As String = rowDetail("TaxType").ToString
                                    Dim ItemTaxAmount As Decimal = 0
                                    Dim AcEInvoiceItemClassificationID As String = rowDetail("AcEInvoiceItemClassificationID").ToString

                                    Try
                                    ' The four conversions run in this order inside one Try, so
                                    ' when one throws the rest are skipped and the log shows 0 for
                                    ' them, even if their own cells were valid numbers.
                                    If Not String.IsNullOrEmpty(rowDetail("ItemTaxAmount").ToString) Then ItemTaxAmount = Convert.ToDecimal(rowDetail("ItemTaxAmount"))
                                    ' Convert.ToDecimal uses the current culture for text cells
                                    ' and throws on text that is not a number. Its message is
                                    ' logged here, and DoCalculate fails the document on it.
                                    If Not String.IsNullOrEmpty(rowDetail("ItemQuantity").ToString) Then ItemQuantity = Convert.ToDecimal(rowDetail("ItemQuantity"))
                                    If Not String.IsNullOrEmpty(rowDetail("ItemUnitPrice").ToString) Then ItemUnitPrice = Convert.ToDecimal(rowDetail("ItemUnitPrice"))
                                    If Not String.IsNullOrEmpty(rowDetail("ItemDiscountAmount").ToString) Then ItemDiscountAmount = Convert.ToDecimal(rowDetail("ItemDiscountAmount"))
                                    Catch exLog As Exception
                                        DoAddLog(exLog.Message)
                                    End Try

                                    DoAddLog($"   Item No: {i.ToString}")
                                    DoAddLog($"   Stock ID: {AcStockID}")
                                    DoAddLog($"   UOM ID: {AcStockUOMID}")
                                    DoAddLog($"   Item Remark 1 : {ItemRemark1}")
                                    ' N0 shows no decimals, so a fractional quantity appears
                                    ' rounded in the log, while DoCalculate works with the exact
                                    ' value.
                                    DoAddLog($"   Quantity : {ItemQuantity.ToString("N0")}")
                                    DoAddLog($"   Unit Price : {ItemUnitPrice.ToString("N2")}")
                                    DoAddLog($"   Discount : {ItemDiscountAmount.ToString("N2")}")
                                    DoAddLog($"   Tax : {TaxType}")
                                    ' The value logged as Amount is the line's tax amount from the
                                    ' ItemTaxAmount column, not its total price.
                                    DoAddLog($"   Amount : {ItemTaxAmount.ToString("N2")}")
                                    DoAddLog($"   Classification : {AcEInvoiceItemClassificationID}")
                                    Application.DoEvents()
                                Next

                                ' Create Object to save
                                Dim myNewCusInvoiceM As New AcCusInvoiceM()
                                ' Empty objects handed to DoCalculate, which replaces both through
                                ' its ByRef parameters only after every line has passed its
                                ' checks; on any failure they stay empty and are not saved.
                                Dim myNewCusInvoiceMItems As New List(Of AcCusInvoiceD)

                                ' Do Calculation and add Material Detail 
                                Dim isCalculateOK As Boolean = False
                                Dim calculateError As String = String.Empty
                                ' The result has three outcomes, handled in this order: isHasError
                                ' set for a data problem, which sends the file to Error; False
                                ' without the flag for any other failure, which stops the run; and
                                ' True, which leads on to saving and posting.
                                isCalculateOK = DoCalculate(dtCusInvoiceMFromExcel, dtCusInvoiceDFromExcel, myNewCusInvoiceM, myNewCusInvoiceMItems, myCompanySystemSetting, mySmartEInvoiceRestApiClient, calculateError)
                                ' isHasError is tested before the return value because the
                                ' data-check exits in DoCalculate return False without filling
                                ' calculateError; testing the return value first would throw an
                                ' exception with an empty message and end the run.
                                If isHasError Then
                                    ' Something wrong, should not keep processing further
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(ErrorMsg)
                                    SyncErrorLog.AppendLine($"{DocumentNumber}: {ErrorMsg}")
                                    blSyncStatus = True
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbNewLine)

                                    isHasError = False
                                    ErrorMsg = ""

                                    isMoveToError = True
                                    ' Exit For leaves only the loop over this document's single
                                    ' header row. The loop over the file's other documents goes
                                    ' on, so later documents of the same file can still be saved
                                    ' and posted; isMoveToError then sends the whole file to Error
                                    ' once they have all been handled.
                                    Exit For

                                Else
                                    ' Any other failure inside DoCalculate comes back as False
                                    ' with a message, for example a failed tax lookup (a date that
                                    ' does not parse or a number that does not convert took the
                                    ' isHasError path above). Throwing here jumps to the
                                    ' outer Catch, which ends the whole run. Later documents and
                                    ' later files are not processed, and this file is neither
                                    ' moved nor deleted.
                                    If Not isCalculateOK Then Throw New Exception(calculateError)
                                End If

                                lblProgress.Text = $"Saving document: {DocumentNumber}..."
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim saveError As String = String.Empty
                                ' A save failure becomes an exception for the outer Catch, which
                                ' stops the run. DoSaveToDatabase inserts header and lines in one
                                ' transaction that is not committed on failure, so no part of this
                                ' document stays in the tables.
                                If Not DoSaveToDatabase(myNewCusInvoiceM, myNewCusInvoiceMItems, saveError, dtCusInvoiceMFromExcel) Then Throw New Exception(saveError)

                                lblProgress.Text = $"Posting document: {DocumentNumber}..."
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim postError As String = String.Empty
                                ' Posting runs only after the insert has committed, on yet another
                                ' connection. If it fails, the invoice stays saved but unposted,
                                ' the run stops and the file stays in the import folder.
                                If Not DoPostingTransaction(myNewCusInvoiceM, postError) Then Throw New Exception(postError)

                            Next
                        End If

                    Else
                        DoAddLog($"Record skipped due to Document already exists: {DocumentNumber}")
                        Application.DoEvents()
                    End If

                Next

                ' Decided once per file, after all its documents. The move is copy with overwrite
                ' then delete, as for files with missing columns; a failed move here is only
                ' logged, since a document error has already marked the run failed.
                If isMoveToError Then
                    If Not IO.Directory.Exists(errFolder) Then IO.Directory.CreateDirectory(errFolder)
                    Try
                        IO.File.Copy(SupportFile, IO.Path.Combine(errFolder, IO.Path.GetFileName(SupportFile)), True)
                        IO.File.Delete(SupportFile)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {errFolder}. {ex.Message}")
                    End Try

                    ' Cleared so the next file starts clean; without this reset every later file
                    ' of the run would also be sent to Error.
                    isMoveToError = False

                Else
                    ' Files where every document was imported or skipped as already existing end
                    ' here, as do files with a date-conflict skip, which are also kept in the
                    ' import folder.
                    If Not IO.Directory.Exists(processedFolder) Then IO.Directory.CreateDirectory(processedFolder)
                    Try
                        IO.File.Copy(SupportFile, IO.Path.Combine(processedFolder, IO.Path.GetFileName(SupportFile)), True)
                        ' A file with a document skipped for the duplicate key is copied to
                        ' Processed but left in the import folder, to be read again next run.
                        If Not isSkipFile Then IO.File.Delete(SupportFile)
                    Catch ex As Exception
                        ' A failure here is written to the screen log and to SyncErrorLog, and
                        ' fails the run.
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine($"Failed to move file to {processedFolder}. {ex.Message}")
                        SyncStatus = SyncStatusEnum.Failed
                        blSyncStatus = True
                        Application.DoEvents()
                    End Try

                End If

            Next

            ' The run ends as Failed when a file lacked required columns, a duplicate-key document
            ' was skipped, a document failed validation (its file is in the Error folder) or a file
            ' could not be moved to Processed.
            If Not blSyncStatus Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success

            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()

            End If

        Catch ex As Exception
            ' One exception ends the entire run: the current file is neither moved nor deleted and
            ' later files are not read, so all of them are picked up again next time. Its message
            ' is added to SyncErrorLog but not written to the screen log.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()

        End Try

    End Sub

    ''' <summary>
    ''' Builds one AcCusInvoiceM header and its AcCusInvoiceD lines from a document's sheet rows,
    ''' checking each line's gross, total and tax against the sheet and its tax code against the
    ''' AcTax table. Returns True with the objects handed back through the ByRef parameters, or
    ''' False with either isHasError and ErrorMsg set for bad data or paramError set for any other
    ''' exception. Header fields come from fixed values, the company settings and the CASH customer,
    ''' while money totals are summed from the lines.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusInvoiceM As DataTable,
                                 ByVal paramCusInvoiceD As DataTable,
                                 ByRef paramAcCusInvoiceM As AcCusInvoiceM,
                                 ByRef paramAcCusInvoiceD As List(Of AcCusInvoiceD),
                                 paramCompanySetting As SmartCompanySystemSetting,
                                 paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                 ByRef paramError As String
                                ) As Boolean

        ' The result starts as False, so every Exit Function below returns False without assigning
        ' it again.
        DoCalculate = False

        Dim blResult As Boolean = False

        ' Inside this block a bare leading dot refers to the company settings, the source of the
        ' location, the supplier's e-invoice details and the ledger account numbers used on the
        ' header and lines.
        With paramCompanySetting
            Try
                ' CusInvoiceM
                Dim MyUserName As String = "SMART"
                ' This local named Now hides the Now function for the rest of the method, so all
                ' create and edit stamps of one document share one moment. EInvoiceDateTime below
                ' reads the clock through DateAndTime.Now itself and does not use this value.
                Dim Now As DateTime = DateAndTime.Now

                ' The caller passes a table with exactly one row, so this loop runs once. With
                ' more rows each pass would build a new header and replace the ByRef outputs,
                ' leaving only the last one.
                For Each rowMaster As DataRow In paramCusInvoiceM.Rows
                    ' Holds the same value as the class's AcCompanyID; inside the loop the name
                    ' resolves to this local for the header and every line.
                    Dim AcCompanyID As String = Me.AcCompanyID
                    Dim AcCusInvoiceMID As String = rowMaster("AcCusInvoiceMID").ToString
                    ' The cell text must be exactly two-digit day, two-digit month and four-digit
                    ' year, separated by slashes. A cell loaded as a date value turns into text
                    ' with the current culture and a time part, and then does not parse. The
                    ' exception is caught below and fails the document.
                    Dim DocumentDate As DateTime = DateTime.ParseExact(rowMaster("DocumentDate").ToString, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                    ' The location comes from the company settings, so every imported invoice is
                    ' booked to the same location; the sheet has no location column.
                    Dim LocationID As String = .AcLocationID
                    ' Every imported invoice goes to customer CASH, salesman NA and term CASH,
                    ' with no reference or remark, matching the values logged by DoSyncData.
                    Dim DocumentRef1 As String = "CASH"
                    Dim DocumentRef2 As String = "NA"
                    Dim AcTermID As String = "CASH"
                    Dim DocumentRef3 As String = String.Empty
                    Dim DocumentRemark As String = String.Empty

                    Dim myNewCusInvoiceM As New AcCusInvoiceM()
                    Dim myNewCusInvoiceMItems As New List(Of AcCusInvoiceD)
                    Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                    ' Loads the CASH customer through the shared connection. Its ship-to fields
                    ' fill the header, and so do its e-invoice buyer fields, though
                    ' DoSaveToDatabase replaces most of those buyer fields with the sheet's
                    ' values.
                    Dim myCustomer As New AcCustomer(DocumentRef1, myConnection)

                    myNewCusInvoiceM.AcCusInvoiceMID = AcCusInvoiceMID
                    myNewCusInvoiceM.AcCustomerID = DocumentRef1
                    myNewCusInvoiceM.AcLocationID = LocationID
                    myNewCusInvoiceM.DocumentDate = DocumentDate
                    myNewCusInvoiceM.AcTermID = AcTermID
                    myNewCusInvoiceM.AcSalesmanID = DocumentRef2
                    ' Money totals start at zero here and are overwritten after the line loop with
                    ' sums over the accepted lines.
                    myNewCusInvoiceM.DocumentItemGrossTotal = 0
                    myNewCusInvoiceM.DocumentItemDiscountTotal = 0
                    myNewCusInvoiceM.DocumentItemTotalPrice = 0
                    myNewCusInvoiceM.DocumentDiscountType = String.Empty
                    myNewCusInvoiceM.DocumentDiscountAmount = 0
                    myNewCusInvoiceM.DocumentNetAmount = 0
                    myNewCusInvoiceM.DocumentCentBalance = 0
                    myNewCusInvoiceM.DocumentFinalAmount = 0
                    ' Currency is fixed to USD at rate 1, here and on the e-invoice fields further
                    ' down, so every local amount computed later equals its document amount.
                    myNewCusInvoiceM.AcCurrencyID = "USD"
                    myNewCusInvoiceM.CurrencyRate = 1
                    myNewCusInvoiceM.DocumentLocalItemTotalPrice = 0
                    myNewCusInvoiceM.DocumentLocalDiscountAmount = 0
                    myNewCusInvoiceM.DocumentLocalNetAmount = 0
                    myNewCusInvoiceM.DocumentLocalCentBalance = 0
                    myNewCusInvoiceM.DocumentLocalFinalAmount = 0
                    myNewCusInvoiceM.RefDocumentNo = DocumentRef3
                    myNewCusInvoiceM.DocumentRemark = DocumentRemark
                    myNewCusInvoiceM.ExtraRemark1 = String.Empty
                    myNewCusInvoiceM.ExtraRemark2 = String.Empty
                    myNewCusInvoiceM.ExtraRemark3 = String.Empty
                    myNewCusInvoiceM.ExtraRemark4 = String.Empty
                    myNewCusInvoiceM.DocumentNote = String.Empty
                    myNewCusInvoiceM.IsCancel = "N"
                    myNewCusInvoiceM.DocumentYourReference = String.Empty
                    myNewCusInvoiceM.ShipToRemark = String.Empty
                    myNewCusInvoiceM.ShipToShipVia = String.Empty
                    myNewCusInvoiceM.ShipToAddress1 = myCustomer.ShipToAddress1
                    myNewCusInvoiceM.ShipToAddress2 = myCustomer.ShipToAddress2
                    myNewCusInvoiceM.ShipToAddress3 = myCustomer.ShipToAddress3
                    myNewCusInvoiceM.ShipToAddress4 = myCustomer.ShipToAddress4
                    myNewCusInvoiceM.ShipToPhone1 = myCustomer.ShipToPhone1
                    myNewCusInvoiceM.ShipToPhone2 = myCustomer.ShipToPhone2
                    myNewCusInvoiceM.ShipToFax = myCustomer.ShipToFax
                    myNewCusInvoiceM.ShipToContact1 = myCustomer.ShipToContact1
                    myNewCusInvoiceM.ShipToContact2 = myCustomer.ShipToContact2
                    myNewCusInvoiceM.ShipToAttention = myCustomer.ShipToAttention
                    myNewCusInvoiceM.CreateBy = MyUserName
                    myNewCusInvoiceM.CreateDate = Now
                    myNewCusInvoiceM.EditBy = MyUserName
                    myNewCusInvoiceM.EditDate = Now
                    myNewCusInvoiceM.Stamp = 0
                    myNewCusInvoiceM.AcCountryID = String.Empty
                    myNewCusInvoiceM.AcCompanyID = AcCompanyID
                    myNewCusInvoiceM.IsEnableGST = "N"
                    myNewCusInvoiceM.DocumentItemGrossTotalWithGST = 0
                    myNewCusInvoiceM.DocumentItemGrossTotalWithoutGST = 0
                    myNewCusInvoiceM.DocumentItemDiscountAmountWithGST = 0
                    myNewCusInvoiceM.DocumentItemDiscountAmountWithoutGST = 0
                    myNewCusInvoiceM.DocumentItemTotalPriceWithGST = 0
                    myNewCusInvoiceM.DocumentItemTotalPriceWithoutGST = 0
                    myNewCusInvoiceM.DocumentItemGSTAmount = 0
                    myNewCusInvoiceM.DocumentItemLocalGSTAmount = 0
                    myNewCusInvoiceM.DocumentLocalItemGrossTotal = 0
                    myNewCusInvoiceM.DocumentLocalItemGrossTotalWithGST = 0
                    myNewCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0
                    myNewCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0
                    myNewCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0
                    ' Ledger accounts for trade, discount and tax come from the company settings,
                    ' together with department and job, so all imported invoices post to the same
                    ' accounts.
                    myNewCusInvoiceM.AccountNoTrade = .AccountNoTradeDebtorControl
                    myNewCusInvoiceM.AcAccountDepartmentID = .AcAccountDepartmentID
                    myNewCusInvoiceM.AcAccountJobID = .AcAccountJobID
                    myNewCusInvoiceM.AccountNoDiscount = .AccountNoSalesDiscount
                    myNewCusInvoiceM.AccountNoTax = .AccountNoSalesTax
                    myNewCusInvoiceM.IsDepositTransaction = "N"
                    myNewCusInvoiceM.AcCusSalesOrderMID = String.Empty
                    myNewCusInvoiceM.IsRoundCent = "N"
                    myNewCusInvoiceM.ExportDeclarationNumber = String.Empty
                    myNewCusInvoiceM.SubCompanyIsImport = "N"
                    myNewCusInvoiceM.SubCompanyActionBy = String.Empty
                    myNewCusInvoiceM.SubCompanyActionDate = Nothing
                    myNewCusInvoiceM.IsEnableSVT = "N"
                    myNewCusInvoiceM.IsEnableSLT = "N"
                    myNewCusInvoiceM.SSTExemptionCertNumber = String.Empty
                    myNewCusInvoiceM.AcShippingMethodID = String.Empty
                    ' IsEInvoiceMYSEffective is asked about the document's own date from the
                    ' sheet, not the date of the run, so the flag follows the document date.
                    If .IsEInvoiceMYSEffective(DocumentDate) Then
                        myNewCusInvoiceM.IsEnableEInvoiceMYS = "Y"
                    Else
                        myNewCusInvoiceM.IsEnableEInvoiceMYS = "N"
                    End If
                    myNewCusInvoiceM.AcEInvoiceDocumentFlowID = "Open"
                    myNewCusInvoiceM.AcEInvoiceDocumentStatusID = String.Empty
                    myNewCusInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty
                    myNewCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                    myNewCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                    myNewCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                    myNewCusInvoiceM.EInvoiceEligibleSubmitDateFrom = Nothing
                    myNewCusInvoiceM.EInvoiceEligibleSubmitDateTo = Nothing
                    myNewCusInvoiceM.EInvoiceEligibleScheduledSubmitDate = Nothing
                    myNewCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                    myNewCusInvoiceM.EInvoiceEligibleRequestRejectDateTo = Nothing
                    myNewCusInvoiceM.EInvoiceEligibleCancelDateFrom = Nothing
                    myNewCusInvoiceM.EInvoiceEligibleCancelDateTo = Nothing
                    myNewCusInvoiceM.IsConsolidatedEInvoice = "N"
                    myNewCusInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing
                    myNewCusInvoiceM.EInvoiceRegName_Supplier = .EInvoiceRegName
                    myNewCusInvoiceM.EInvoiceRegName_Buyer = myCustomer.EInvoiceRegName
                    myNewCusInvoiceM.EInvoiceRegTIN_Supplier = .EInvoiceRegTIN
                    myNewCusInvoiceM.EInvoiceRegNumber_Supplier = .EInvoiceRegNumber
                    myNewCusInvoiceM.EInvoiceSupplierIsMalaysian = .EInvoiceIsMalaysian
                    myNewCusInvoiceM.EInvoiceSupplierRegType = .EInvoiceRegType
                    myNewCusInvoiceM.EInvoiceSupplierRegNumber_NRIC = .EInvoiceRegNumber_NRIC
                    myNewCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = .EInvoiceRegNumber_PASSPORT
                    myNewCusInvoiceM.EInvoiceSupplierRegNumber_BRN = .EInvoiceRegNumber_BRN
                    myNewCusInvoiceM.EInvoiceSupplierRegNumber_ARMY = .EInvoiceRegNumber_ARMY
                    ' An empty SST or tourism tax registration number is stored as NA rather than
                    ' left blank. The buyer's SST number gets the same rule below, though
                    ' DoSaveToDatabase later writes the sheet's value for that field as it is.
                    If Not String.IsNullOrEmpty(.EInvoiceRegSSTNumber) Then
                        myNewCusInvoiceM.EInvoiceRegSSTNumber_Supplier = .EInvoiceRegSSTNumber
                    Else
                        myNewCusInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                    End If
                    If Not String.IsNullOrEmpty(.EInvoiceRegTourismTaxRegNumber) Then
                        myNewCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = .EInvoiceRegTourismTaxRegNumber
                    Else
                        myNewCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If
                    myNewCusInvoiceM.EInvoiceRegEmail_Supplier = .EInvoiceRegEmail
                    myNewCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier = .AcEInvoiceSupplierMSICID
                    myNewCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = .EInvoiceRegBusinessActivityDescription
                    myNewCusInvoiceM.EInvoiceRegTIN_Buyer = myCustomer.EInvoiceRegTIN
                    myNewCusInvoiceM.EInvoiceRegNumber_Buyer = myCustomer.EInvoiceRegNumber
                    myNewCusInvoiceM.EInvoiceBuyerIsMalaysian = myCustomer.EInvoiceIsMalaysian
                    myNewCusInvoiceM.EInvoiceBuyerRegType = myCustomer.EInvoiceRegType
                    myNewCusInvoiceM.EInvoiceBuyerRegNumber_NRIC = myCustomer.EInvoiceRegNumber_NRIC
                    myNewCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = myCustomer.EInvoiceRegNumber_PASSPORT
                    myNewCusInvoiceM.EInvoiceBuyerRegNumber_BRN = myCustomer.EInvoiceRegNumber_BRN
                    myNewCusInvoiceM.EInvoiceBuyerRegNumber_ARMY = myCustomer.EInvoiceRegNumber_ARMY
                    If Not String.IsNullOrEmpty(myCustomer.EInvoiceRegSSTNumber) Then
                        myNewCusInvoiceM.EInvoiceRegSSTNumber_Buyer = myCustomer.EInvoiceRegSSTNumber
                    Else
                        myNewCusInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                    End If
                    myNewCusInvoiceM.EInvoiceRegEmail_Buyer = myCustomer.EInvoiceRegEmail
                    myNewCusInvoiceM.EInvoiceAddressLine0_Supplier = .EInvoiceAddressLine0
                    myNewCusInvoiceM.EInvoiceAddressLine1_Supplier = .EInvoiceAddressLine1
                    myNewCusInvoiceM.EInvoiceAddressLine2_Supplier = .EInvoiceAddressLine2
                    myNewCusInvoiceM.EInvoiceAddressPostalZone_Supplier = .EInvoiceAddressPostalZone
                    myNewCusInvoiceM.EInvoiceAddressCityName_Supplier = .EInvoiceAddressCityName
                    myNewCusInvoiceM.AcEInvoiceAddressStateID_Supplier = .AcEInvoiceAddressStateID
                    myNewCusInvoiceM.AcEInvoiceAddressCountryID_Supplier = .AcEInvoiceAddressCountryID
                    myNewCusInvoiceM.EInvoiceAddressLine0_Buyer = myCustomer.EInvoiceAddressLine0
                    myNewCusInvoiceM.EInvoiceAddressLine1_Buyer = myCustomer.EInvoiceAddressLine1
                    myNewCusInvoiceM.EInvoiceAddressLine2_Buyer = myCustomer.EInvoiceAddressLine2
                    myNewCusInvoiceM.EInvoiceAddressPostalZone_Buyer = myCustomer.EInvoiceAddressPostalZone
                    myNewCusInvoiceM.EInvoiceAddressCityName_Buyer = myCustomer.EInvoiceAddressCityName
                    myNewCusInvoiceM.AcEInvoiceAddressStateID_Buyer = myCustomer.AcEInvoiceAddressStateID
                    myNewCusInvoiceM.AcEInvoiceAddressCountryID_Buyer = myCustomer.AcEInvoiceAddressCountryID
                    myNewCusInvoiceM.EInvoiceRegContactNumber_Supplier = .EInvoiceRegContactNumber
                    myNewCusInvoiceM.EInvoiceRegContactNumber_Buyer = myCustomer.EInvoiceRegContactNumber
                    ' The e-invoice version is taken from the API client built once per run, so
                    ' every document of a run carries the same version.
                    myNewCusInvoiceM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                    myNewCusInvoiceM.AcEInvoiceDocumentTypeID = "01"
                    ' The e-invoice document number is the invoice ID itself, so the sheet's
                    ' AcCusInvoiceMID identifies the invoice in both places.
                    myNewCusInvoiceM.EInvoiceDocumentNumber = myNewCusInvoiceM.AcCusInvoiceMID
                    myNewCusInvoiceM.EInvoiceValidationUUID_Original = String.Empty
                    myNewCusInvoiceM.EInvoiceCancelReason = String.Empty
                    myNewCusInvoiceM.EInvoiceDate = DocumentDate
                    ' Combines the sheet's date with the time of day at which the document is
                    ' built; a run at 14:05:09 gives the document's date at 14:05:09. Hour, minute
                    ' and second are each read from the clock separately.
                    myNewCusInvoiceM.EInvoiceDateTime = New DateTime(DocumentDate.Year, DocumentDate.Month, DocumentDate.Day, DateAndTime.Now.Hour, DateAndTime.Now.Minute, DateAndTime.Now.Second)
                    myNewCusInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty
                    myNewCusInvoiceM.AcEInvoiceCurrencyID = "USD"
                    myNewCusInvoiceM.EInvoiceCurrencyRate = 1
                    myNewCusInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty
                    myNewCusInvoiceM.EInvoiceBillingPeriodStartDate = Nothing
                    myNewCusInvoiceM.EInvoiceBillingPeriodEndDate = Nothing
                    myNewCusInvoiceM.AcEInvoiceItemTaxTypeID_Document = "06"            ' Value by default: "06" = Not Applicable (No Tax).
                    myNewCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                    myNewCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    myNewCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing
                    myNewCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                    myNewCusInvoiceM.EInvoiceTotalExcludingTax = 0
                    myNewCusInvoiceM.EInvoiceTotalIncludingTax = 0
                    myNewCusInvoiceM.EInvoiceTotalNetAmount = 0
                    myNewCusInvoiceM.EInvoiceTotalDiscountValue = 0
                    myNewCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                    myNewCusInvoiceM.EInvoiceTotalTaxAmount = 0
                    myNewCusInvoiceM.EInvoiceTotalPayableAmount = 0
                    myNewCusInvoiceM.EInvoiceRoundingAmount = 0
                    myNewCusInvoiceM.AcEInvoicePaymentModeID = String.Empty
                    myNewCusInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty
                    myNewCusInvoiceM.EInvoicePaymentTerms = String.Empty
                    myNewCusInvoiceM.EInvoicePrePaymentAmount = 0
                    myNewCusInvoiceM.EInvoicePrePaymentDate = Nothing
                    myNewCusInvoiceM.EInvoicePrePaymentDateTime = Nothing
                    myNewCusInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing
                    myNewCusInvoiceM.EInvoiceBillReferenceNumber = Nothing
                    myNewCusInvoiceM.EInvoiceIsShippingRecipientApplicable = "N"
                    myNewCusInvoiceM.EInvoiceIsBillingSameAsShipping = "Y"
                    myNewCusInvoiceM.EInvoiceShippingRecipientName = String.Empty
                    myNewCusInvoiceM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                    myNewCusInvoiceM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                    myNewCusInvoiceM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                    myNewCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                    myNewCusInvoiceM.EInvoiceShippingRecipientAddressCityName = String.Empty
                    myNewCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                    myNewCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                    myNewCusInvoiceM.EInvoiceShippingRecipientTIN = String.Empty
                    myNewCusInvoiceM.EInvoiceShippingRecipientRegNumber = String.Empty
                    myNewCusInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y"
                    myNewCusInvoiceM.EInvoiceShippingRecipientRegType = "BRN"
                    myNewCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                    myNewCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                    myNewCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                    myNewCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                    myNewCusInvoiceM.EInvoiceCustomsFormReferenceNumber = String.Empty
                    myNewCusInvoiceM.EInvoiceIncoterms = String.Empty
                    myNewCusInvoiceM.EInvoiceFreeTradeAgreement = String.Empty
                    myNewCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                    myNewCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                    myNewCusInvoiceM.EInvoiceAdditionalDiscountAmount = 0
                    myNewCusInvoiceM.EInvoiceAdditionalFeeAmount = 0
                    myNewCusInvoiceM.EInvoiceOtherChargesIsEnabled = "N"
                    myNewCusInvoiceM.EInvoiceOtherChargesAmount = 0
                    myNewCusInvoiceM.EInvoiceOtherChargesReason = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionUUID = String.Empty
                    myNewCusInvoiceM.EInvoiceValidationUUID = String.Empty
                    myNewCusInvoiceM.EInvoiceValidationDateTime = Nothing
                    myNewCusInvoiceM.EInvoiceValidationDate = Nothing
                    myNewCusInvoiceM.EInvoiceValidationLink = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionDocumentUUID = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionDocumentIsRejected = "N"
                    myNewCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionRequestDate = Nothing
                    myNewCusInvoiceM.EInvoiceSubmissionRequestBy = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionRequestBody = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionResponseDate = Nothing
                    myNewCusInvoiceM.EInvoiceSubmissionResponseBy = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionResponseBody = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionResponseIsError = "N"
                    myNewCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionResponseErrorCode = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                    myNewCusInvoiceM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionRequestDate = Nothing
                    myNewCusInvoiceM.EInvoiceGetSubmissionRequestBy = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionRequestBody = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionResponseDate = Nothing
                    myNewCusInvoiceM.EInvoiceGetSubmissionResponseBy = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionResponseBody = Nothing
                    myNewCusInvoiceM.EInvoiceGetSubmissionResponseIsError = "N"
                    myNewCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount = 0
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                    myNewCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                    myNewCusInvoiceM.EInvoiceCancelRequestDate = Nothing
                    myNewCusInvoiceM.EInvoiceCancelRequestBy = String.Empty
                    myNewCusInvoiceM.EInvoiceCancelRequestBody = String.Empty
                    myNewCusInvoiceM.EInvoiceCancelResponseDate = Nothing
                    myNewCusInvoiceM.EInvoiceCancelResponseBy = String.Empty
                    myNewCusInvoiceM.EInvoiceCancelResponseBody = String.Empty
                    myNewCusInvoiceM.EInvoiceCancelResponseIsError = "N"
                    myNewCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                    myNewCusInvoiceM.EInvoiceCancelResponseErrorCode = String.Empty
                    myNewCusInvoiceM.EInvoiceCancelResponseErrorMessage = String.Empty
                    myNewCusInvoiceM.EInvoiceCancelResponseErrorTarget = String.Empty
                    myNewCusInvoiceM.EInvoiceCancelResponseErrorDetails = String.Empty
                    myNewCusInvoiceM.EInvoiceProcessStamp = 0
                    myNewCusInvoiceM.EInvoiceProcessName = String.Empty
                    myNewCusInvoiceM.EInvoiceProcessBy = String.Empty
                    myNewCusInvoiceM.EInvoiceProcessStartDate = Nothing
                    myNewCusInvoiceM.EInvoiceProcessEndDate = Nothing
                    myNewCusInvoiceM.EInvoiceProcessLog = String.Empty
                    myNewCusInvoiceM.EInvoiceSEPSelfServiceUrl = String.Empty
                    myNewCusInvoiceM.EInvoiceMatchType = String.Empty
                    myNewCusInvoiceM.EInvoiceMatchDocumentNo = String.Empty
                    myNewCusInvoiceM.EInvoiceMatchReferenceNumber = String.Empty

                    ' Numbers the lines from 1 in the order the detail table holds them, which is
                    ' sheet order; the number goes into both ItemNo and ItemDisplaySeq.
                    Dim masterSeq As Integer = 0
                    For Each rowDetail As DataRow In paramCusInvoiceD.Rows
                        masterSeq += 1

                        Dim AcStockID As String = String.Empty
                        Dim AcStockUOMID As String = String.Empty
                        Dim ItemRemark1 As String = rowDetail("ItemRemark1").ToString
                        Dim ItemQuantity As Decimal = 0
                        Dim ItemUnitPrice As Decimal = 0
                        Dim ItemDiscountType As String = String.Empty
                        Dim ItemDiscountAmount As Decimal = 0
                        Dim ItemTaxExempted As String = "N"
                        Dim AcEInvoiceItemClassificationID As String = rowDetail("AcEInvoiceItemClassificationID").ToString
                        ' Padding to two characters lets a sheet that lost the leading zero still
                        ' match: 6 becomes 06 and 1 becomes 01. A blank cell becomes 00, which
                        ' fails the checks below unless the tax code's type maps to UNKNOWN.
                        Dim AcEInvoiceItemTaxTypeID As String = rowDetail("AcEInvoiceItemTaxTypeID").ToString.PadLeft(2, "0"c)

                        '===================================
                        ' Start check GST Percentage
                        Dim ItemGSTPercent As Decimal = 0
                        ' Starts as the raw cell text; a tax code found in AcTax replaces it with
                        ' the trimmed text, and this value is what is stored as the line's
                        ' AcTaxID.
                        Dim ItemTaxType As String = rowDetail("TaxType").ToString
                        Dim ItemGSTInclusiveFlag As Integer = 0
                        ' TaxType is a required column and part of the detail projection, so this
                        ' test passes for every line that gets this far.
                        If rowDetail.Table.Columns.IndexOf("TaxType") >= 0 Then
                            If rowDetail("TaxType").ToString <> String.Empty Then
                                Dim dtTax As New DataTable
                                ' Returns the tax percent of the code and maps the tax row's own
                                ' TaxType to an e-invoice code: SLT gives 01, SVT gives 02 and
                                ' anything else gives UNKNOWN.
                                Dim myCmd_TaxType = New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                                ' The lookup key is the cell text as it is, without trimming,
                                ' while the value stored as AcTaxID is trimmed.
                                myCmd_TaxType.SetParameter("AcTaxID", rowDetail("TaxType").ToString, True)
                                Dim sql As String = myCmd_TaxType.GenerateScript(False)
                                ' Fill opens the shared connection if it is closed and closes it
                                ' again afterwards, so each line runs one short query without
                                ' leaving the connection open.
                                Using adapter = New SqlDataAdapter(sql, myConnection)
                                    adapter.Fill(dtTax)
                                    Application.DoEvents()
                                End Using
                                ' A tax code that AcTax does not know fails the whole document:
                                ' Exit Function leaves the message in ErrorMsg for the caller and
                                ' skips the remaining lines.
                                If dtTax.Rows.Count = 0 Then
                                    isHasError = True
                                    ErrorMsg = "Tax Type not found in DB, Import failed."
                                    Exit Function
                                Else
                                    ItemTaxType = rowDetail("TaxType").ToString.Trim
                                    ' TaxPercent is converted implicitly; a NULL percent raises
                                    ' InvalidCastException, which the Catch below treats as a data
                                    ' error of this document.
                                    ItemGSTPercent = dtTax.Rows(0)("TaxPercent")
                                    ' Only SLT and SVT codes are cross-checked: a row mapped to 01
                                    ' needs sheet code 01 and one mapped to 02 needs 02, while a
                                    ' row mapped to UNKNOWN accepts any sheet code. An SVT code
                                    ' with sheet code 2 passes once padded to 02; sheet code 1
                                    ' fails.
                                    If dtTax.Rows(0)("TaxType") = "01" Or dtTax.Rows(0)("TaxType") = "02" Then
                                        If dtTax.Rows(0)("TaxType") <> AcEInvoiceItemTaxTypeID Then
                                            isHasError = True
                                            ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                            Exit Function
                                        End If
                                    End If
                                End If
                            Else
                                ' A line without a tax code must carry sheet code 06, and a plain
                                ' 6 passes after padding. Its percent stays 0, so the tax check
                                ' further down requires its tax amount to be within 0.01 of zero.
                                If AcEInvoiceItemTaxTypeID <> "06" Then
                                    isHasError = True
                                    ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                    Exit Function
                                End If
                            End If
                        End If

                        ' These conversions repeat the ones DoSyncData made for the log, but here
                        ' a failure raises FormatException or a similar exception into the Catch
                        ' below, which fails the document. A blank cell counts as 0.
                        If Not String.IsNullOrEmpty(rowDetail("ItemQuantity").ToString) Then ItemQuantity = Convert.ToDecimal(rowDetail("ItemQuantity"))
                        If Not String.IsNullOrEmpty(rowDetail("ItemUnitPrice").ToString) Then ItemUnitPrice = Convert.ToDecimal(rowDetail("ItemUnitPrice"))
                        If Not String.IsNullOrEmpty(rowDetail("ItemDiscountAmount").ToString) Then ItemDiscountAmount = Convert.ToDecimal(rowDetail("ItemDiscountAmount"))
                        ' Sets ItemTaxExempted, which is stored as the line's ItemIsGSTInclusive;
                        ' with the flag at its declared value of 0 the result is N.
                        If ItemGSTInclusiveFlag = 0 Then ItemTaxExempted = "N" Else ItemTaxExempted = "Y"
                        Dim myItemTaxAmount As Decimal = 0
                        If Not String.IsNullOrEmpty(rowDetail("ItemTaxAmount").ToString) Then myItemTaxAmount = Convert.ToDecimal(rowDetail("ItemTaxAmount"))

                        Dim ItemGrossTotal As Decimal = 0
                        If Not String.IsNullOrEmpty(rowDetail("ItemGrossTotal").ToString) Then ItemGrossTotal = Convert.ToDecimal(rowDetail("ItemGrossTotal"))

                        ' Price times quantity, rounded to two places with halves away from zero,
                        ' must be within 0.01 of the sheet's gross. Quantity 3 at 3.335 gives
                        ' 10.005, rounded to 10.01: a sheet gross of 10.00 differs by exactly 0.01
                        ' and passes, while 9.99 differs by 0.02 and fails.
                        If Math.Abs(Math.Round(ItemUnitPrice * ItemQuantity, 2, MidpointRounding.AwayFromZero) - ItemGrossTotal) > 0.01D Then
                            isHasError = True
                            ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                            Exit Function
                        End If

                        Dim ItemTotalPrice As Decimal = 0
                        If Not String.IsNullOrEmpty(rowDetail("ItemTotalPrice").ToString) Then ItemTotalPrice = Convert.ToDecimal(rowDetail("ItemTotalPrice"))

                        ' Price times quantity, less the discount, plus the sheet's tax, rounded
                        ' to two places, must be within 0.01 of the sheet's total. Quantity 2 at
                        ' 50 with discount 10 and tax 5.40 gives 95.40, so a sheet total of 95.41
                        ' passes and 95.42 fails.
                        If Math.Abs(Math.Round((ItemUnitPrice * ItemQuantity - ItemDiscountAmount) + myItemTaxAmount, 2, MidpointRounding.AwayFromZero) - ItemTotalPrice) > 0.01D Then
                            isHasError = True
                            ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                            Exit Function
                        End If

                        ' The sheet's tax must match the looked-up percent applied to the amount
                        ' after discount. At 6 percent the same line gives (100 - 10) × 6 / 100 =
                        ' 5.40, so the sheet's tax must lie between 5.39 and 5.41; with percent 0
                        ' it must be within 0.01 of zero.
                        If Math.Abs(Math.Round(((ItemUnitPrice * ItemQuantity - ItemDiscountAmount) * ItemGSTPercent / 100), 2, MidpointRounding.AwayFromZero) - myItemTaxAmount) > 0.01D Then
                            isHasError = True
                            ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                            Exit Function
                        End If

                        Dim myNewCusInvoiceD As New AcCusInvoiceD()
                        ' A new GUID per line, so line keys never collide, even between documents
                        ' with identical content.
                        myNewCusInvoiceD.AcCusInvoiceDID = Guid.NewGuid.ToString
                        myNewCusInvoiceD.AcCusInvoiceMID = myNewCusInvoiceM.AcCusInvoiceMID
                        myNewCusInvoiceD.ItemNo = masterSeq
                        myNewCusInvoiceD.ItemDisplaySeq = masterSeq
                        myNewCusInvoiceD.AcCompanyID = AcCompanyID
                        myNewCusInvoiceD.AcStockID = AcStockID
                        myNewCusInvoiceD.AcStockUOMID = AcStockUOMID
                        myNewCusInvoiceD.ItemUnitPrice = ItemUnitPrice
                        myNewCusInvoiceD.ItemQuantity = ItemQuantity
                        ' Gross is computed from price and quantity without rounding rather than
                        ' copied from the sheet; the sheet's gross and total serve only for the
                        ' checks. Quantity 3 at 3.335 stores 10.005 even when the sheet says
                        ' 10.01.
                        myNewCusInvoiceD.ItemGrossTotal = ItemUnitPrice * ItemQuantity
                        myNewCusInvoiceD.ItemDiscountType = CStr(ItemDiscountAmount).ToString
                        myNewCusInvoiceD.ItemDiscountAmount = ItemDiscountAmount
                        ' The line total is gross less discount and excludes tax; with gross 100
                        ' and discount 10 it is 90. The amounts with tax are set separately below.
                        myNewCusInvoiceD.ItemTotalPrice = myNewCusInvoiceD.ItemGrossTotal - myNewCusInvoiceD.ItemDiscountAmount
                        myNewCusInvoiceD.ItemCurrencyRate = 1
                        myNewCusInvoiceD.ItemLocalGrossTotal = myNewCusInvoiceD.ItemGrossTotal * myNewCusInvoiceD.ItemCurrencyRate
                        myNewCusInvoiceD.ItemLocalDiscountAmount = myNewCusInvoiceD.ItemDiscountAmount * myNewCusInvoiceD.ItemCurrencyRate
                        myNewCusInvoiceD.ItemLocalTotalPrice = myNewCusInvoiceD.ItemTotalPrice * myNewCusInvoiceD.ItemCurrencyRate
                        myNewCusInvoiceD.ItemRemark1 = ItemRemark1
                        myNewCusInvoiceD.ItemRemark2 = String.Empty
                        myNewCusInvoiceD.MatchIsActive = "N"
                        myNewCusInvoiceD.MatchType = String.Empty
                        myNewCusInvoiceD.MatchDocumentNo = String.Empty
                        myNewCusInvoiceD.MatchItemNo = 0
                        myNewCusInvoiceD.CreateBy = MyUserName
                        myNewCusInvoiceD.CreateDate = Now
                        myNewCusInvoiceD.EditBy = MyUserName
                        myNewCusInvoiceD.EditDate = Now
                        myNewCusInvoiceD.Stamp = 0
                        myNewCusInvoiceD.AcTaxID = ItemTaxType
                        myNewCusInvoiceD.ItemIsGSTInclusive = ItemTaxExempted
                        myNewCusInvoiceD.ItemIsCapitalGoods = "N"
                        ' This stores the looked-up percent. EInvoiceItemTaxRate copies this field.
                        myNewCusInvoiceD.ItemGSTPercent = ItemGSTPercent
                        myNewCusInvoiceD.ItemUnitPriceInput = myNewCusInvoiceD.ItemUnitPrice
                        ' Unit price, gross and discount with tax add the looked-up percent: at 6
                        ' percent a unit price of 50 becomes 53, a gross of 100 becomes 106 and a
                        ' discount of 10 becomes 10.60. These use the percent, whereas the total
                        ' with tax below adds the sheet's tax amount.
                        myNewCusInvoiceD.ItemUnitPriceWithGST = myNewCusInvoiceD.ItemUnitPrice + (myNewCusInvoiceD.ItemUnitPrice * ItemGSTPercent / 100)
                        myNewCusInvoiceD.ItemUnitPriceWithoutGST = myNewCusInvoiceD.ItemUnitPrice

                        myNewCusInvoiceD.ItemGrossTotalWithGST = myNewCusInvoiceD.ItemGrossTotal + (myNewCusInvoiceD.ItemGrossTotal * ItemGSTPercent / 100)
                        myNewCusInvoiceD.ItemGrossTotalWithoutGST = myNewCusInvoiceD.ItemGrossTotal
                        myNewCusInvoiceD.ItemDiscountAmountWithGST = myNewCusInvoiceD.ItemDiscountAmount + (myNewCusInvoiceD.ItemDiscountAmount * ItemGSTPercent / 100)
                        myNewCusInvoiceD.ItemDiscountAmountWithoutGST = myNewCusInvoiceD.ItemDiscountAmount
                        ' The price × quantity, less the discount, plus the sheet's tax amount,
                        ' rounded to two places, must be within 0.01 of the sheet's ItemTotalPrice,
                        ' as in the check above.
                        If Math.Abs(Math.Round(myNewCusInvoiceD.ItemTotalPrice + myItemTaxAmount, 2, MidpointRounding.AwayFromZero) - ItemTotalPrice) > 0.01D Then
                            isHasError = True
                            ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                            Exit Function
                        End If
                        ' The total with tax adds the sheet's tax amount. It is not rounded and
                        ' may differ slightly from the sheet's ItemTotalPrice.
                        myNewCusInvoiceD.ItemTotalPriceWithGST = myNewCusInvoiceD.ItemTotalPrice + myItemTaxAmount
                        myNewCusInvoiceD.ItemTotalPriceWithoutGST = myNewCusInvoiceD.ItemTotalPrice
                        ' The line's tax is the sheet's amount as given, accepted only after the
                        ' check that it is within 0.01 of the percent-based figure.
                        myNewCusInvoiceD.ItemGSTAmount = myItemTaxAmount
                        myNewCusInvoiceD.ItemLocalGSTAmount = myItemTaxAmount * myNewCusInvoiceD.ItemCurrencyRate

                        myNewCusInvoiceD.ItemLocalGrossTotalWithGST = myNewCusInvoiceD.ItemGrossTotalWithGST * myNewCusInvoiceD.ItemCurrencyRate
                        myNewCusInvoiceD.ItemLocalGrossTotalWithoutGST = myNewCusInvoiceD.ItemGrossTotalWithoutGST * myNewCusInvoiceD.ItemCurrencyRate
                        myNewCusInvoiceD.ItemLocalDiscountAmountWithGST = myNewCusInvoiceD.ItemDiscountAmountWithGST * myNewCusInvoiceD.ItemCurrencyRate
                        myNewCusInvoiceD.ItemLocalDiscountAmountWithoutGST = myNewCusInvoiceD.ItemDiscountAmountWithoutGST * myNewCusInvoiceD.ItemCurrencyRate
                        myNewCusInvoiceD.ItemLocalTotalPriceWithGST = myNewCusInvoiceD.ItemTotalPriceWithGST * myNewCusInvoiceD.ItemCurrencyRate
                        myNewCusInvoiceD.ItemLocalTotalPriceWithoutGST = myNewCusInvoiceD.ItemTotalPriceWithoutGST * myNewCusInvoiceD.ItemCurrencyRate

                        ' Sales and tax accounts, department and job come from the company
                        ' settings, the same for every line.
                        myNewCusInvoiceD.AccountNoItem = .AccountNoSales
                        myNewCusInvoiceD.AccountNoGST = .AccountNoGSTOutputControl
                        myNewCusInvoiceD.AcAccountDepartmentID = .AcAccountDepartmentID
                        myNewCusInvoiceD.AcAccountJobID = .AcAccountJobID
                        myNewCusInvoiceD.AcDocumentChannelID = Nothing
                        myNewCusInvoiceD.AcDocumentChannelStoreID = Nothing
                        myNewCusInvoiceD.AcDocumentChannelOrderID = Nothing
                        myNewCusInvoiceD.AcDocumentChannelOrderItemID = Nothing
                        myNewCusInvoiceD.AcSalesmanID = String.Empty
                        myNewCusInvoiceD.AcSalesmanID02 = String.Empty
                        myNewCusInvoiceD.SalesmanCommissionAmount = 0
                        myNewCusInvoiceD.SalesmanCommissionAmount02 = 0
                        myNewCusInvoiceD.AcTariffID = String.Empty
                        myNewCusInvoiceD.AcDocumentMarketplaceOrderID = String.Empty
                        myNewCusInvoiceD.AcDocumentMarketplaceChannelName = String.Empty
                        myNewCusInvoiceD.StockBarcode = String.Empty
                        myNewCusInvoiceD.ItemRemark3 = String.Empty
                        myNewCusInvoiceD.AcEInvoiceItemClassificationID = AcEInvoiceItemClassificationID
                        ' The e-invoice description is the remark cut to its first 300 characters;
                        ' shorter remarks are kept whole.
                        If myNewCusInvoiceD.ItemRemark1.Length <= 300 Then
                            myNewCusInvoiceD.EInvoiceItemDescription = myNewCusInvoiceD.ItemRemark1
                        Else
                            myNewCusInvoiceD.EInvoiceItemDescription = myNewCusInvoiceD.ItemRemark1.Substring(0, 300)
                        End If
                        myNewCusInvoiceD.EInvoiceItemUnitPrice = myNewCusInvoiceD.ItemUnitPriceWithoutGST
                        myNewCusInvoiceD.AcEInvoiceItemTaxTypeID = AcEInvoiceItemTaxTypeID
                        myNewCusInvoiceD.EInvoiceItemTaxRate = myNewCusInvoiceD.ItemGSTPercent
                        myNewCusInvoiceD.EInvoiceItemTaxAmount = myNewCusInvoiceD.ItemGSTAmount
                        myNewCusInvoiceD.EInvoiceItemTaxExemptionDetails = String.Empty
                        myNewCusInvoiceD.EInvoiceItemAmountExemptedFromTax = 0
                        myNewCusInvoiceD.EInvoiceItemSubTotal = myNewCusInvoiceD.ItemGrossTotalWithoutGST
                        myNewCusInvoiceD.EInvoiceItemTotalExcludingTax = myNewCusInvoiceD.ItemTotalPriceWithoutGST
                        myNewCusInvoiceD.EInvoiceItemQuantity = myNewCusInvoiceD.ItemQuantity
                        ' AcStockUOMID is empty for every imported line, so this stores an empty
                        ' string; the cap would keep at most the first five characters.
                        If myNewCusInvoiceD.AcStockUOMID.Length <= 5 Then
                            myNewCusInvoiceD.EInvoiceItemMeasurement = myNewCusInvoiceD.AcStockUOMID
                        Else
                            myNewCusInvoiceD.EInvoiceItemMeasurement = myNewCusInvoiceD.AcStockUOMID.Substring(0, 5)
                        End If
                        myNewCusInvoiceD.EInvoiceItemDiscountRate = 0
                        myNewCusInvoiceD.EInvoiceItemDiscountAmount = myNewCusInvoiceD.ItemDiscountAmount
                        myNewCusInvoiceD.EInvoiceItemFeeChargeRate = 0
                        myNewCusInvoiceD.EInvoiceItemFeeChargeAmount = 0
                        myNewCusInvoiceD.EInvoiceItemProductTariffCode = String.Empty
                        myNewCusInvoiceD.AcEInvoiceItemOriginCountryID = String.Empty
                        myNewCusInvoiceD.AcINCardPointExemptID = String.Empty

                        ' A line is added only after all its checks passed; a failure on a later
                        ' line leaves the list unused, since it is handed back only at the end.
                        myNewCusInvoiceMItems.Add(myNewCusInvoiceD)

                    Next

                    ' Header totals are sums over the accepted lines. With one line of gross 100,
                    ' discount 10 and tax 5.40, the item total is 90, and net amount, final
                    ' amount, e-invoice total including tax and payable amount are all 95.40, with
                    ' 90 excluding tax.
                    myNewCusInvoiceM.DocumentItemGrossTotal = myNewCusInvoiceMItems.Sum(Function(x) x.ItemGrossTotal)
                    myNewCusInvoiceM.DocumentItemDiscountTotal = myNewCusInvoiceMItems.Sum(Function(x) x.ItemDiscountAmount)
                    myNewCusInvoiceM.DocumentItemTotalPrice = myNewCusInvoiceMItems.Sum(Function(x) x.ItemTotalPrice)
                    myNewCusInvoiceM.DocumentDiscountType = String.Empty
                    myNewCusInvoiceM.DocumentDiscountAmount = 0                     ' Currently not used
                    ' The net amount sums the line totals with tax, so it includes tax; with no
                    ' header discount and no cent rounding the final amount equals it.
                    myNewCusInvoiceM.DocumentNetAmount = myNewCusInvoiceMItems.Sum(Function(x) x.ItemTotalPriceWithGST)
                    myNewCusInvoiceM.DocumentCentBalance = 0
                    myNewCusInvoiceM.DocumentFinalAmount = myNewCusInvoiceM.DocumentNetAmount

                    myNewCusInvoiceM.DocumentLocalItemTotalPrice = myNewCusInvoiceMItems.Sum(Function(x) x.ItemLocalTotalPrice)
                    myNewCusInvoiceM.DocumentLocalDiscountAmount = 0
                    ' Local amounts equal document amounts because the currency rate is fixed at
                    ' 1.
                    myNewCusInvoiceM.DocumentLocalNetAmount = myNewCusInvoiceM.DocumentNetAmount
                    myNewCusInvoiceM.DocumentLocalCentBalance = 0
                    myNewCusInvoiceM.DocumentLocalFinalAmount = myNewCusInvoiceM.DocumentNetAmount

                    myNewCusInvoiceM.DocumentItemGrossTotalWithGST = myNewCusInvoiceMItems.Sum(Function(x) x.ItemGrossTotalWithGST)
                    myNewCusInvoiceM.DocumentItemGrossTotalWithoutGST = myNewCusInvoiceMItems.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                    myNewCusInvoiceM.DocumentItemDiscountAmountWithGST = myNewCusInvoiceMItems.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    myNewCusInvoiceM.DocumentItemDiscountAmountWithoutGST = myNewCusInvoiceMItems.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                    myNewCusInvoiceM.DocumentItemTotalPriceWithGST = myNewCusInvoiceMItems.Sum(Function(x) x.ItemTotalPriceWithGST)
                    myNewCusInvoiceM.DocumentItemTotalPriceWithoutGST = myNewCusInvoiceMItems.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                    myNewCusInvoiceM.DocumentItemGSTAmount = myNewCusInvoiceMItems.Sum(Function(x) x.ItemGSTAmount)
                    myNewCusInvoiceM.DocumentItemLocalGSTAmount = myNewCusInvoiceMItems.Sum(Function(x) x.ItemLocalGSTAmount)

                    myNewCusInvoiceM.DocumentLocalItemGrossTotal = myNewCusInvoiceMItems.Sum(Function(x) x.ItemLocalGrossTotal)
                    myNewCusInvoiceM.DocumentLocalItemGrossTotalWithGST = myNewCusInvoiceMItems.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    myNewCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = myNewCusInvoiceMItems.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                    myNewCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = myNewCusInvoiceMItems.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    myNewCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = myNewCusInvoiceMItems.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                    myNewCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                    myNewCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    myNewCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                    myNewCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                    ' The discount value is the local discount total without tax, which equals the
                    ' document discount total because the rate is 1.
                    myNewCusInvoiceM.EInvoiceTotalDiscountValue = myNewCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                    myNewCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                    myNewCusInvoiceM.EInvoiceRoundingAmount = 0
                    myNewCusInvoiceM.EInvoiceTotalTaxAmount = myNewCusInvoiceM.DocumentItemGSTAmount
                    myNewCusInvoiceM.EInvoiceTotalNetAmount = myNewCusInvoiceM.DocumentItemTotalPriceWithoutGST
                    ' DocumentDiscountAmount is 0 for imported documents, so the total excluding
                    ' tax equals the item total without tax, and adding the summed tax gives the
                    ' total including tax.
                    myNewCusInvoiceM.EInvoiceTotalExcludingTax = myNewCusInvoiceM.DocumentItemTotalPriceWithoutGST - myNewCusInvoiceM.DocumentDiscountAmount
                    myNewCusInvoiceM.EInvoiceTotalIncludingTax = myNewCusInvoiceM.EInvoiceTotalExcludingTax + myNewCusInvoiceM.DocumentItemGSTAmount
                    myNewCusInvoiceM.EInvoiceTotalPayableAmount = myNewCusInvoiceM.DocumentFinalAmount

                    ' The built objects reach the caller only here, after every line passed its
                    ' checks; an exit or exception earlier leaves the caller's objects as they
                    ' were.
                    paramAcCusInvoiceM = myNewCusInvoiceM
                    paramAcCusInvoiceD = myNewCusInvoiceMItems
                Next

                blResult = True
            Catch ex As Exception
                ' Exceptions from date or number conversion and from the customer or tax lookups
                ' land here. A date or number that does not convert fails the document like a
                ' validation failure, so the caller sends the file to Error; any other exception
                ' stops the run.
                If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                    isHasError = True
                    ErrorMsg = ex.Message
                End If
                ' paramError is set for every caught exception, but the caller tests isHasError
                ' first, so for a date or number that does not convert only ErrorMsg is reported.
                paramError = ex.Message
                blResult = False
            End Try
        End With

        DoCalculate = blResult

    End Function

    ''' <summary>
    ''' Inserts the header and its lines into AcCusInvoiceM and AcCusInvoiceD through data adapters
    ''' whose INSERT commands come from SqlCommandBuilder, all inside one transaction. Returns True
    ''' after the commit, or False with the message in paramError for any exception. Most fields
    ''' come from the built objects, but the buyer's e-invoice details are taken from the first row
    ''' of the sheet's header table, replacing what DoCalculate copied from the customer record.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusInvoiceM As AcCusInvoiceM,
                                      ByRef paramMyAcCusInvoiceD As List(Of AcCusInvoiceD),
                                      ByRef paramError As String,
                                      ByRef paramAcCusInvoiceMFromExcel As DataTable) As Boolean

        DoSaveToDatabase = False

        Dim blResult As Boolean = False

        Try

            ' WHERE 1 = 2 matches no rows, so Fill loads only the column layout of each table, and
            ' the command builders derive their INSERT commands from these SELECT statements.
            Dim sqlM As String = "SELECT * FROM AcCusInvoiceM WHERE 1 = 2"
            Dim sqlD As String = "SELECT * FROM AcCusInvoiceD WHERE 1 = 2"

            ' This method uses its own connection, separate from myConnection. The adapters open
            ' and close it for Fill; it is opened explicitly for the Update calls.
            Using myDBConnection As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)

                Dim daM As SqlDataAdapter = New SqlDataAdapter(sqlM, myDBConnection)
                Dim sbM As SqlCommandBuilder = New SqlCommandBuilder(daM)

                Dim daD As SqlDataAdapter = New SqlDataAdapter(sqlD, myDBConnection)
                Dim sbD As SqlCommandBuilder = New SqlCommandBuilder(daD)

                Dim myDataTableM As DataTable = New DataTable("AcCusInvoiceM")
                ' Fill opens the still-closed connection for the query and closes it again; it is
                ' opened for good only before the transaction starts.
                daM.Fill(myDataTableM)

                Dim myDataTableD As DataTable = New DataTable("AcCusInvoiceD")
                daD.Fill(myDataTableD)

                ' ADD MASTER
                Dim rowM As DataRow = myDataTableM.NewRow()
                ' Every column named on the new row must exist in the loaded table layout; a name
                ' that does not exist makes the indexer throw ArgumentException, which the Catch
                ' below turns into a False result.
                rowM("AcCusInvoiceMID") = paramMyAcCusInvoiceM.AcCusInvoiceMID
                rowM("AcCustomerID") = paramMyAcCusInvoiceM.AcCustomerID
                rowM("AcLocationID") = paramMyAcCusInvoiceM.AcLocationID
                rowM("DocumentDate") = paramMyAcCusInvoiceM.DocumentDate
                ' An empty term or salesman falls back to CASH or NA; DoCalculate always sets
                ' these two values, so the fallbacks apply only if that changes.
                rowM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcTermID), "CASH", paramMyAcCusInvoiceM.AcTermID)
                rowM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID)
                rowM("DocumentItemGrossTotal") = paramMyAcCusInvoiceM.DocumentItemGrossTotal
                rowM("DocumentItemDiscountTotal") = paramMyAcCusInvoiceM.DocumentItemDiscountTotal
                rowM("DocumentItemTotalPrice") = paramMyAcCusInvoiceM.DocumentItemTotalPrice
                rowM("DocumentDiscountType") = paramMyAcCusInvoiceM.DocumentDiscountType
                rowM("DocumentDiscountAmount") = paramMyAcCusInvoiceM.DocumentDiscountAmount
                rowM("DocumentNetAmount") = paramMyAcCusInvoiceM.DocumentNetAmount
                rowM("DocumentCentBalance") = paramMyAcCusInvoiceM.DocumentCentBalance
                rowM("DocumentFinalAmount") = paramMyAcCusInvoiceM.DocumentFinalAmount
                rowM("AcCurrencyID") = paramMyAcCusInvoiceM.AcCurrencyID
                rowM("CurrencyRate") = paramMyAcCusInvoiceM.CurrencyRate
                rowM("DocumentLocalItemTotalPrice") = paramMyAcCusInvoiceM.DocumentLocalItemTotalPrice
                rowM("DocumentLocalDiscountAmount") = paramMyAcCusInvoiceM.DocumentLocalDiscountAmount
                rowM("DocumentLocalNetAmount") = paramMyAcCusInvoiceM.DocumentLocalNetAmount
                rowM("DocumentLocalCentBalance") = paramMyAcCusInvoiceM.DocumentLocalCentBalance
                rowM("DocumentLocalFinalAmount") = paramMyAcCusInvoiceM.DocumentLocalFinalAmount
                rowM("RefDocumentNo") = paramMyAcCusInvoiceM.RefDocumentNo
                rowM("DocumentRemark") = paramMyAcCusInvoiceM.DocumentRemark
                rowM("ExtraRemark1") = paramMyAcCusInvoiceM.ExtraRemark1
                rowM("ExtraRemark2") = paramMyAcCusInvoiceM.ExtraRemark2
                rowM("ExtraRemark3") = paramMyAcCusInvoiceM.ExtraRemark3
                rowM("ExtraRemark4") = paramMyAcCusInvoiceM.ExtraRemark4
                rowM("DocumentNote") = paramMyAcCusInvoiceM.DocumentNote
                rowM("IsCancel") = paramMyAcCusInvoiceM.IsCancel
                rowM("DocumentYourReference") = paramMyAcCusInvoiceM.DocumentYourReference
                rowM("ShipToRemark") = paramMyAcCusInvoiceM.ShipToRemark
                rowM("ShipToShipVia") = paramMyAcCusInvoiceM.ShipToShipVia
                rowM("ShipToAddress1") = paramMyAcCusInvoiceM.ShipToAddress1
                rowM("ShipToAddress2") = paramMyAcCusInvoiceM.ShipToAddress2
                rowM("ShipToAddress3") = paramMyAcCusInvoiceM.ShipToAddress3
                rowM("ShipToAddress4") = paramMyAcCusInvoiceM.ShipToAddress4
                rowM("ShipToPhone1") = paramMyAcCusInvoiceM.ShipToPhone1
                rowM("ShipToPhone2") = paramMyAcCusInvoiceM.ShipToPhone2
                rowM("ShipToFax") = paramMyAcCusInvoiceM.ShipToFax
                rowM("ShipToContact1") = paramMyAcCusInvoiceM.ShipToContact1
                rowM("ShipToContact2") = paramMyAcCusInvoiceM.ShipToContact2
                rowM("ShipToAttention") = paramMyAcCusInvoiceM.ShipToAttention
                rowM("CreateBy") = paramMyAcCusInvoiceM.CreateBy
                rowM("CreateDate") = paramMyAcCusInvoiceM.CreateDate
                rowM("EditBy") = paramMyAcCusInvoiceM.EditBy
                rowM("EditDate") = paramMyAcCusInvoiceM.EditDate
                rowM("Stamp") = paramMyAcCusInvoiceM.Stamp
                rowM("AcCountryID") = paramMyAcCusInvoiceM.AcCountryID
                rowM("AcCompanyID") = paramMyAcCusInvoiceM.AcCompanyID
                rowM("IsEnableGST") = paramMyAcCusInvoiceM.IsEnableGST
                rowM("DocumentItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithGST
                rowM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithoutGST
                rowM("DocumentItemDiscountAmountWithGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithGST
                rowM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                rowM("DocumentItemTotalPriceWithGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithGST
                rowM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                rowM("DocumentItemGSTAmount") = paramMyAcCusInvoiceM.DocumentItemGSTAmount
                rowM("DocumentItemLocalGSTAmount") = paramMyAcCusInvoiceM.DocumentItemLocalGSTAmount
                rowM("DocumentLocalItemGrossTotal") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotal
                rowM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST
                rowM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                rowM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST
                rowM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                rowM("AccountNoTrade") = paramMyAcCusInvoiceM.AccountNoTrade
                rowM("AcAccountDepartmentID") = paramMyAcCusInvoiceM.AcAccountDepartmentID
                rowM("AcAccountJobID") = paramMyAcCusInvoiceM.AcAccountJobID
                rowM("AccountNoDiscount") = paramMyAcCusInvoiceM.AccountNoDiscount
                rowM("AccountNoTax") = paramMyAcCusInvoiceM.AccountNoTax
                rowM("IsDepositTransaction") = paramMyAcCusInvoiceM.IsDepositTransaction
                rowM("AcCusSalesOrderMID") = paramMyAcCusInvoiceM.AcCusSalesOrderMID
                rowM("IsRoundCent") = paramMyAcCusInvoiceM.IsRoundCent
                rowM("ExportDeclarationNumber") = paramMyAcCusInvoiceM.ExportDeclarationNumber
                rowM("SubCompanyIsImport") = paramMyAcCusInvoiceM.SubCompanyIsImport
                rowM("SubCompanyActionBy") = paramMyAcCusInvoiceM.SubCompanyActionBy
                ' Dates left as Nothing on the object are written as DBNull, so the column stores
                ' NULL; the same pattern repeats for every optional date below.
                If paramMyAcCusInvoiceM.SubCompanyActionDate Is Nothing Then
                    rowM("SubCompanyActionDate") = DBNull.Value
                Else
                    rowM("SubCompanyActionDate") = paramMyAcCusInvoiceM.SubCompanyActionDate
                End If
                rowM("IsEnableSVT") = paramMyAcCusInvoiceM.IsEnableSVT
                rowM("IsEnableSLT") = paramMyAcCusInvoiceM.IsEnableSLT
                rowM("SSTExemptionCertNumber") = paramMyAcCusInvoiceM.SSTExemptionCertNumber
                rowM("AcShippingMethodID") = paramMyAcCusInvoiceM.AcShippingMethodID
                rowM("IsEnableEInvoiceMYS") = paramMyAcCusInvoiceM.IsEnableEInvoiceMYS
                rowM("AcEInvoiceDocumentFlowID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentFlowID
                rowM("AcEInvoiceDocumentStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentStatusID
                rowM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    rowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    rowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    rowM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    rowM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    rowM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    rowM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    rowM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    rowM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    rowM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    rowM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    rowM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    rowM("EInvoiceEligibleCancelDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo
                End If
                rowM("IsConsolidatedEInvoice") = paramMyAcCusInvoiceM.IsConsolidatedEInvoice
                rowM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated
                rowM("EInvoiceRegName_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegName_Supplier
                ' Buyer name, TIN, registration number and type, SST number, email, address lines,
                ' postal zone, city, state, country and contact number are copied from the sheet's
                ' first header row as they are, without the NA substitute. The buyer's IsMalaysian
                ' flag and NRIC, passport, BRN and army numbers still come from the customer
                ' record.
                rowM("EInvoiceRegName_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegName_Buyer")
                rowM("EInvoiceRegTIN_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Supplier
                rowM("EInvoiceRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Supplier
                rowM("EInvoiceSupplierIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceSupplierIsMalaysian
                rowM("EInvoiceSupplierRegType") = paramMyAcCusInvoiceM.EInvoiceSupplierRegType
                rowM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC
                rowM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                rowM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN
                rowM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY
                rowM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier
                rowM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                rowM("EInvoiceRegEmail_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Supplier
                rowM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                rowM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
                rowM("EInvoiceRegTIN_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegTIN_Buyer")
                rowM("EInvoiceRegNumber_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegNumber_Buyer")
                rowM("EInvoiceBuyerIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceBuyerIsMalaysian
                rowM("EInvoiceBuyerRegType") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceBuyerRegType")
                rowM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC
                rowM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                rowM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN
                rowM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY
                rowM("EInvoiceRegSSTNumber_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegSSTNumber_Buyer")
                rowM("EInvoiceRegEmail_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegEmail_Buyer")
                rowM("EInvoiceAddressLine0_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Supplier
                rowM("EInvoiceAddressLine1_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Supplier
                rowM("EInvoiceAddressLine2_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Supplier
                rowM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier
                rowM("EInvoiceAddressCityName_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Supplier
                rowM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier
                rowM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier
                rowM("EInvoiceAddressLine0_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine0_Buyer")
                rowM("EInvoiceAddressLine1_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine1_Buyer")
                rowM("EInvoiceAddressLine2_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine2_Buyer")
                rowM("EInvoiceAddressPostalZone_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressPostalZone_Buyer")
                rowM("EInvoiceAddressCityName_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressCityName_Buyer")
                rowM("AcEInvoiceAddressStateID_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Buyer")
                rowM("AcEInvoiceAddressCountryID_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Buyer")
                rowM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Supplier
                rowM("EInvoiceRegContactNumber_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegContactNumber_Buyer")
                rowM("EInvoiceVersion") = paramMyAcCusInvoiceM.EInvoiceVersion
                rowM("AcEInvoiceDocumentTypeID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentTypeID
                rowM("EInvoiceDocumentNumber") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber
                rowM("EInvoiceValidationUUID_Original") = paramMyAcCusInvoiceM.EInvoiceValidationUUID_Original
                rowM("EInvoiceCancelReason") = paramMyAcCusInvoiceM.EInvoiceCancelReason
                rowM("EInvoiceDate") = paramMyAcCusInvoiceM.EInvoiceDate
                rowM("EInvoiceDateTime") = paramMyAcCusInvoiceM.EInvoiceDateTime
                rowM("EInvoiceIssuerDigitalSignature") = paramMyAcCusInvoiceM.EInvoiceIssuerDigitalSignature
                rowM("AcEInvoiceCurrencyID") = paramMyAcCusInvoiceM.AcEInvoiceCurrencyID
                rowM("EInvoiceCurrencyRate") = paramMyAcCusInvoiceM.EInvoiceCurrencyRate
                rowM("AcEInvoiceBillingFrequencyID") = paramMyAcCusInvoiceM.AcEInvoiceBillingFrequencyID
                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    rowM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    rowM("EInvoiceBillingPeriodStartDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    rowM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    rowM("EInvoiceBillingPeriodEndDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate
                End If
                rowM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document
                rowM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                rowM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                rowM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails
                rowM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                rowM("EInvoiceTotalExcludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalExcludingTax
                rowM("EInvoiceTotalIncludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalIncludingTax
                rowM("EInvoiceTotalNetAmount") = paramMyAcCusInvoiceM.EInvoiceTotalNetAmount
                rowM("EInvoiceTotalDiscountValue") = paramMyAcCusInvoiceM.EInvoiceTotalDiscountValue
                rowM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusInvoiceM.EInvoiceTotalFeeChargeAmount
                rowM("EInvoiceTotalTaxAmount") = paramMyAcCusInvoiceM.EInvoiceTotalTaxAmount
                rowM("EInvoiceTotalPayableAmount") = paramMyAcCusInvoiceM.EInvoiceTotalPayableAmount
                rowM("EInvoiceRoundingAmount") = paramMyAcCusInvoiceM.EInvoiceRoundingAmount
                rowM("AcEInvoicePaymentModeID") = paramMyAcCusInvoiceM.AcEInvoicePaymentModeID
                rowM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusInvoiceM.EInvoiceSupplierBankAccountNumber
                rowM("EInvoicePaymentTerms") = paramMyAcCusInvoiceM.EInvoicePaymentTerms
                rowM("EInvoicePrePaymentAmount") = paramMyAcCusInvoiceM.EInvoicePrePaymentAmount
                If paramMyAcCusInvoiceM.EInvoicePrePaymentDate Is Nothing Then
                    rowM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    rowM("EInvoicePrePaymentDate") = paramMyAcCusInvoiceM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime Is Nothing Then
                    rowM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    rowM("EInvoicePrePaymentDateTime") = paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime
                End If
                rowM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusInvoiceM.EInvoicePrePaymentReferenceNumber
                rowM("EInvoiceBillReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceBillReferenceNumber
                rowM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable
                rowM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusInvoiceM.EInvoiceIsBillingSameAsShipping
                rowM("EInvoiceShippingRecipientName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientName
                rowM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0
                rowM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1
                rowM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2
                rowM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                rowM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName
                rowM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                rowM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                rowM("EInvoiceShippingRecipientTIN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientTIN
                rowM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber
                rowM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian
                rowM("EInvoiceShippingRecipientRegType") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegType
                rowM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                rowM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                rowM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                rowM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
                rowM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber
                rowM("EInvoiceIncoterms") = paramMyAcCusInvoiceM.EInvoiceIncoterms
                rowM("EInvoiceFreeTradeAgreement") = paramMyAcCusInvoiceM.EInvoiceFreeTradeAgreement
                rowM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                rowM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                rowM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalDiscountAmount
                rowM("EInvoiceAdditionalFeeAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalFeeAmount
                rowM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusInvoiceM.EInvoiceOtherChargesIsEnabled
                rowM("EInvoiceOtherChargesAmount") = paramMyAcCusInvoiceM.EInvoiceOtherChargesAmount
                rowM("EInvoiceOtherChargesReason") = paramMyAcCusInvoiceM.EInvoiceOtherChargesReason
                rowM("EInvoiceSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionUUID
                rowM("EInvoiceValidationUUID") = paramMyAcCusInvoiceM.EInvoiceValidationUUID
                If paramMyAcCusInvoiceM.EInvoiceValidationDateTime Is Nothing Then
                    rowM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    rowM("EInvoiceValidationDateTime") = paramMyAcCusInvoiceM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusInvoiceM.EInvoiceValidationDate Is Nothing Then
                    rowM("EInvoiceValidationDate") = DBNull.Value
                Else
                    rowM("EInvoiceValidationDate") = paramMyAcCusInvoiceM.EInvoiceValidationDate
                End If
                rowM("EInvoiceValidationLink") = paramMyAcCusInvoiceM.EInvoiceValidationLink
                rowM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentUUID
                rowM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                rowM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected
                rowM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                rowM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                rowM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                rowM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate Is Nothing Then
                    rowM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    rowM("EInvoiceSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate
                End If
                rowM("EInvoiceSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBy
                rowM("EInvoiceSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBody
                If paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate Is Nothing Then
                    rowM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    rowM("EInvoiceSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate
                End If
                rowM("EInvoiceSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBy
                rowM("EInvoiceSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBody
                rowM("EInvoiceSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseIsError
                rowM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                rowM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode
                rowM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage
                rowM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget
                rowM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    rowM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                rowM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBy
                rowM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    rowM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                rowM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBy
                rowM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBody
                rowM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError
                rowM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                rowM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                rowM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                rowM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                rowM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
                rowM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                rowM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    rowM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                rowM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                rowM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                rowM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                rowM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                rowM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                rowM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                rowM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                rowM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                rowM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                rowM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                rowM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    rowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    rowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    rowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                rowM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                rowM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                rowM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                rowM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                rowM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    rowM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    rowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    rowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                rowM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                rowM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCusInvoiceM.EInvoiceCancelRequestDate Is Nothing Then
                    rowM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    rowM("EInvoiceCancelRequestDate") = paramMyAcCusInvoiceM.EInvoiceCancelRequestDate
                End If
                rowM("EInvoiceCancelRequestBy") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBy
                rowM("EInvoiceCancelRequestBody") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBody
                If paramMyAcCusInvoiceM.EInvoiceCancelResponseDate Is Nothing Then
                    rowM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    rowM("EInvoiceCancelResponseDate") = paramMyAcCusInvoiceM.EInvoiceCancelResponseDate
                End If
                rowM("EInvoiceCancelResponseBy") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBy
                rowM("EInvoiceCancelResponseBody") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBody
                rowM("EInvoiceCancelResponseIsError") = paramMyAcCusInvoiceM.EInvoiceCancelResponseIsError
                rowM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                rowM("EInvoiceCancelResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorCode
                rowM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorMessage
                rowM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorTarget
                rowM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorDetails
                rowM("EInvoiceProcessStamp") = paramMyAcCusInvoiceM.EInvoiceProcessStamp
                rowM("EInvoiceProcessName") = paramMyAcCusInvoiceM.EInvoiceProcessName
                rowM("EInvoiceProcessBy") = paramMyAcCusInvoiceM.EInvoiceProcessBy
                If paramMyAcCusInvoiceM.EInvoiceProcessStartDate Is Nothing Then
                    rowM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    rowM("EInvoiceProcessStartDate") = paramMyAcCusInvoiceM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceProcessEndDate Is Nothing Then
                    rowM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    rowM("EInvoiceProcessEndDate") = paramMyAcCusInvoiceM.EInvoiceProcessEndDate
                End If
                rowM("EInvoiceProcessLog") = paramMyAcCusInvoiceM.EInvoiceProcessLog
                rowM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusInvoiceM.EInvoiceSEPSelfServiceUrl
                rowM("EInvoiceMatchType") = paramMyAcCusInvoiceM.EInvoiceMatchType
                rowM("EInvoiceMatchDocumentNo") = paramMyAcCusInvoiceM.EInvoiceMatchDocumentNo
                rowM("EInvoiceMatchReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceMatchReferenceNumber
                ' The header row is only added to the in-memory table here; nothing reaches the
                ' database until Update runs inside the transaction.
                myDataTableM.Rows.Add(rowM)
                ' End Add Master

                ' ADD DETAIL
                For Each item As AcCusInvoiceD In paramMyAcCusInvoiceD
                    Dim rowD As DataRow = myDataTableD.NewRow()

                    rowD("AcCusInvoiceDID") = item.AcCusInvoiceDID
                    rowD("AcCusInvoiceMID") = item.AcCusInvoiceMID
                    rowD("ItemNo") = item.ItemNo
                    rowD("ItemDisplaySeq") = item.ItemDisplaySeq
                    rowD("AcCompanyID") = item.AcCompanyID
                    rowD("AcStockID") = item.AcStockID
                    rowD("AcStockUOMID") = item.AcStockUOMID
                    rowD("ItemUnitPrice") = item.ItemUnitPrice
                    rowD("ItemQuantity") = item.ItemQuantity
                    rowD("ItemGrossTotal") = item.ItemGrossTotal
                    ' Text fields left as Nothing are written as DBNull, so the INSERT sends NULL
                    ' for them; numeric fields and Y or N flags are copied directly.
                    rowD("ItemDiscountType") = If(item.ItemDiscountType Is Nothing, DBNull.Value, CObj(item.ItemDiscountType))
                    rowD("ItemDiscountAmount") = item.ItemDiscountAmount
                    rowD("ItemTotalPrice") = item.ItemTotalPrice
                    rowD("ItemCurrencyRate") = item.ItemCurrencyRate
                    rowD("ItemLocalGrossTotal") = item.ItemLocalGrossTotal
                    rowD("ItemLocalDiscountAmount") = item.ItemLocalDiscountAmount
                    rowD("ItemLocalTotalPrice") = item.ItemLocalTotalPrice
                    rowD("ItemRemark1") = If(item.ItemRemark1 Is Nothing, DBNull.Value, CObj(item.ItemRemark1))
                    rowD("ItemRemark2") = If(item.ItemRemark2 Is Nothing, DBNull.Value, CObj(item.ItemRemark2))
                    rowD("MatchIsActive") = item.MatchIsActive
                    rowD("MatchType") = If(item.MatchType Is Nothing, DBNull.Value, CObj(item.MatchType))
                    rowD("MatchDocumentNo") = If(item.MatchDocumentNo Is Nothing, DBNull.Value, CObj(item.MatchDocumentNo))
                    rowD("MatchItemNo") = item.MatchItemNo
                    rowD("CreateBy") = If(item.CreateBy Is Nothing, DBNull.Value, CObj(item.CreateBy))
                    rowD("CreateDate") = If(item.CreateDate Is Nothing, DBNull.Value, CObj(item.CreateDate.Value))
                    rowD("EditBy") = If(item.EditBy Is Nothing, DBNull.Value, CObj(item.EditBy))
                    rowD("EditDate") = If(item.EditDate Is Nothing, DBNull.Value, CObj(item.EditDate.Value))
                    rowD("Stamp") = item.Stamp
                    rowD("AcTaxID") = If(item.AcTaxID Is Nothing, DBNull.Value, CObj(item.AcTaxID))
                    rowD("ItemIsGSTInclusive") = item.ItemIsGSTInclusive
                    rowD("ItemIsCapitalGoods") = item.ItemIsCapitalGoods
                    rowD("ItemGSTPercent") = item.ItemGSTPercent
                    rowD("ItemUnitPriceInput") = item.ItemUnitPriceInput
                    rowD("ItemUnitPriceWithGST") = item.ItemUnitPriceWithGST
                    rowD("ItemUnitPriceWithoutGST") = item.ItemUnitPriceWithoutGST
                    rowD("ItemGrossTotalWithGST") = item.ItemGrossTotalWithGST
                    rowD("ItemGrossTotalWithoutGST") = item.ItemGrossTotalWithoutGST
                    rowD("ItemDiscountAmountWithGST") = item.ItemDiscountAmountWithGST
                    rowD("ItemDiscountAmountWithoutGST") = item.ItemDiscountAmountWithoutGST
                    rowD("ItemTotalPriceWithGST") = item.ItemTotalPriceWithGST
                    rowD("ItemTotalPriceWithoutGST") = item.ItemTotalPriceWithoutGST
                    rowD("ItemGSTAmount") = item.ItemGSTAmount
                    rowD("ItemLocalGSTAmount") = item.ItemLocalGSTAmount
                    rowD("ItemLocalGrossTotalWithGST") = item.ItemLocalGrossTotalWithGST
                    rowD("ItemLocalGrossTotalWithoutGST") = item.ItemLocalGrossTotalWithoutGST
                    rowD("ItemLocalDiscountAmountWithGST") = item.ItemLocalDiscountAmountWithGST
                    rowD("ItemLocalDiscountAmountWithoutGST") = item.ItemLocalDiscountAmountWithoutGST
                    rowD("ItemLocalTotalPriceWithGST") = item.ItemLocalTotalPriceWithGST
                    rowD("ItemLocalTotalPriceWithoutGST") = item.ItemLocalTotalPriceWithoutGST
                    rowD("AccountNoItem") = item.AccountNoItem
                    rowD("AccountNoGST") = item.AccountNoGST
                    rowD("AcAccountDepartmentID") = item.AcAccountDepartmentID
                    rowD("AcAccountJobID") = item.AcAccountJobID
                    rowD("AcDocumentChannelID") = If(item.AcDocumentChannelID Is Nothing, DBNull.Value, CObj(item.AcDocumentChannelID))
                    rowD("AcDocumentChannelStoreID") = If(item.AcDocumentChannelStoreID Is Nothing, DBNull.Value, CObj(item.AcDocumentChannelStoreID))
                    rowD("AcDocumentChannelOrderID") = If(item.AcDocumentChannelOrderID Is Nothing, DBNull.Value, CObj(item.AcDocumentChannelOrderID))
                    rowD("AcDocumentChannelOrderItemID") = If(item.AcDocumentChannelOrderItemID Is Nothing, DBNull.Value, CObj(item.AcDocumentChannelOrderItemID))
                    ' The line's salesman falls back to the header's, then to NA. DoCalculate
                    ' leaves it empty on every line, so lines receive the header's NA.
                    rowD("AcSalesmanID") = If(Not String.IsNullOrEmpty(item.AcSalesmanID), item.AcSalesmanID, If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID))
                    rowD("AcSalesmanID02") = If(item.AcSalesmanID02 Is Nothing, DBNull.Value, CObj(item.AcSalesmanID02))
                    rowD("SalesmanCommissionAmount") = item.SalesmanCommissionAmount
                    rowD("SalesmanCommissionAmount02") = item.SalesmanCommissionAmount02
                    rowD("AcTariffID") = If(item.AcTariffID Is Nothing, DBNull.Value, CObj(item.AcTariffID))
                    rowD("AcDocumentMarketplaceOrderID") = If(item.AcDocumentMarketplaceOrderID Is Nothing, DBNull.Value, CObj(item.AcDocumentMarketplaceOrderID))
                    rowD("AcDocumentMarketplaceChannelName") = If(item.AcDocumentMarketplaceChannelName Is Nothing, DBNull.Value, CObj(item.AcDocumentMarketplaceChannelName))
                    rowD("StockBarcode") = If(item.StockBarcode Is Nothing, DBNull.Value, CObj(item.StockBarcode))
                    rowD("ItemRemark3") = If(item.ItemRemark3 Is Nothing, DBNull.Value, CObj(item.ItemRemark3))
                    rowD("AcEInvoiceItemClassificationID") = If(item.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, CObj(item.AcEInvoiceItemClassificationID))
                    rowD("EInvoiceItemDescription") = item.EInvoiceItemDescription
                    rowD("EInvoiceItemUnitPrice") = item.EInvoiceItemUnitPrice
                    rowD("AcEInvoiceItemTaxTypeID") = item.AcEInvoiceItemTaxTypeID
                    rowD("EInvoiceItemTaxRate") = item.EInvoiceItemTaxRate
                    rowD("EInvoiceItemTaxAmount") = item.EInvoiceItemTaxAmount
                    rowD("EInvoiceItemTaxExemptionDetails") = If(item.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, CObj(item.EInvoiceItemTaxExemptionDetails))
                    rowD("EInvoiceItemAmountExemptedFromTax") = item.EInvoiceItemAmountExemptedFromTax
                    rowD("EInvoiceItemSubTotal") = item.EInvoiceItemSubTotal
                    rowD("EInvoiceItemTotalExcludingTax") = item.EInvoiceItemTotalExcludingTax
                    rowD("EInvoiceItemQuantity") = item.EInvoiceItemQuantity
                    rowD("EInvoiceItemMeasurement") = If(item.EInvoiceItemMeasurement Is Nothing, DBNull.Value, CObj(item.EInvoiceItemMeasurement))
                    rowD("EInvoiceItemDiscountRate") = item.EInvoiceItemDiscountRate
                    rowD("EInvoiceItemDiscountAmount") = item.EInvoiceItemDiscountAmount
                    rowD("EInvoiceItemFeeChargeRate") = item.EInvoiceItemFeeChargeRate
                    rowD("EInvoiceItemFeeChargeAmount") = item.EInvoiceItemFeeChargeAmount
                    rowD("EInvoiceItemProductTariffCode") = If(item.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, CObj(item.EInvoiceItemProductTariffCode))
                    rowD("AcEInvoiceItemOriginCountryID") = If(item.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, CObj(item.AcEInvoiceItemOriginCountryID))
                    rowD("AcINCardPointExemptID") = If(item.AcINCardPointExemptID Is Nothing, DBNull.Value, CObj(item.AcINCardPointExemptID))

                    myDataTableD.Rows.Add(rowD)

                Next
                ' End ADD DETAIL

                ' The master row is written before its lines, in one transaction. If the line
                ' insert fails, disposing the connection rolls the master insert back and False is
                ' returned.
                myDBConnection.Open()
                ' Every command run on a connection with an open local transaction must be
                ' enlisted in it, otherwise SqlClient throws, so the select commands and the
                ' generated insert commands all get the transaction before Update runs.
                Dim myTransaction As SqlTransaction = myDBConnection.BeginTransaction()
                daM.SelectCommand.Transaction = myTransaction
                daD.SelectCommand.Transaction = myTransaction
                ' GetInsertCommand makes each builder produce its INSERT command now, and the
                ' transaction is set on those same command objects, which Update then uses for the
                ' new rows.
                sbM.GetInsertCommand().Transaction = myTransaction
                sbD.GetInsertCommand().Transaction = myTransaction
                ' The header row is inserted first, then the lines; if any INSERT fails, Update
                ' throws and Commit is never reached.
                daM.Update(myDataTableM)
                daD.Update(myDataTableD)
                myTransaction.Commit()

            End Using

            blResult = True

        Catch ex As Exception
            ' Only the message is kept; the caller turns it into an exception that stops the run.
            paramError = ex.Message
            blResult = False
        End Try

        DoSaveToDatabase = blResult

    End Function

    ''' <summary>
    ''' Calls the stored procedure pfPostCusInvoiceEInvoice for the saved invoice's ID on a
    ''' connection of its own, returning True if it completes without an exception and False with
    ''' the message in paramError otherwise. It runs outside the save transaction, so a failure here
    ''' leaves the saved invoice in place.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusInvoiceM As AcCusInvoiceM, ByRef paramError As String) As Boolean

        DoPostingTransaction = False

        Dim blResult As Boolean = False

        Try

            Using myDBConnection As SqlConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)

                myDBConnection.Open()

                ' The ID is passed as a parameter of the EXEC text rather than spliced into the
                ' SQL string.
                Dim cmd As SqlCommand = New SqlCommand("EXEC pfPostCusInvoiceEInvoice @AcCusInvoiceMID", myDBConnection)
                cmd.CommandType = CommandType.Text
                ' Allows the posting procedure up to 600 seconds, well above SqlCommand's default
                ' of 30 seconds.
                cmd.CommandTimeout = 600
                cmd.Parameters.AddWithValue("AcCusInvoiceMID", paramMyAcCusInvoiceM.AcCusInvoiceMID)

                cmd.ExecuteNonQuery()

                myDBConnection.Close()

            End Using

            blResult = True

        Catch ex As Exception
            paramError = ex.Message
            blResult = False
        End Try

        DoPostingTransaction = blResult

    End Function

    ''' <summary>
    ''' Clears FExpectedColumnList and fills it with the required column names.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()

        ' Every column used by the header and line projections in DoSyncData is on this list of 26
        ' names, so a file that passes IsValidExcelColumns cannot make those projections fail for
        ' a missing column.
        With FExpectedColumnList
            .Clear()
            .Add("AcCusInvoiceMID")
            .Add("DocumentDate")
            .Add("ItemRemark1")
            .Add("ItemUnitPrice")
            .Add("ItemQuantity")
            .Add("ItemGrossTotal")
            .Add("ItemDiscountAmount")
            .Add("TaxType")
            .Add("ItemTaxAmount")
            .Add("ItemTotalPrice")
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
        End With

    End Sub

    ''' <summary>
    ''' Compares FExpectedColumnList with the column names of the data set's first table and adds
    ''' each missing name to paramColumnsNotFound, a list the caller owns and passes in empty.
    ''' Returns True only when no name is missing; extra columns do not matter.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean

        IsValidExcelColumns = False

        Dim blResult As Boolean = False

        Try

            Dim countColsNotFound As Integer = 0
            For Each expectedCol As String In FExpectedColumnList
                ' DataColumnCollection.IndexOf matches names without regard to case, so a header
                ' written as accusinvoicemid is accepted, and the later lookups by name find the
                ' column the same way.
                If dsExcelImported.Tables(0).Columns.IndexOf(expectedCol) < 0 Then
                    countColsNotFound += 1
                    paramColumnsNotFound.Add(expectedCol)
                End If
            Next

            ' With three missing names the count is 3 and the result is False; the caller then
            ' lists those three names.
            If countColsNotFound = 0 Then
                blResult = True
            Else
                blResult = False
            End If

        Catch ex As Exception
            ' An exception, such as a data set without tables or no data set at all, also gives
            ' False, possibly with no names listed; the caller then logs only the heading and
            ' moves the file to Error.
            blResult = False
        End Try

        IsValidExcelColumns = blResult

    End Function

End Class
