Imports System.Text
Imports DevExpress.XtraEditors

''' <summary>
''' Integration task that imports customer sales invoices from CSV files in ImportPath. Each file is
''' checked for the expected headers, then for known branches and customers. Each invoice number not
''' yet in the database is then built, inserted into AcCusInvoiceM and AcCusInvoiceD, and posted
''' through pfPostCusInvoiceEInvoice. A file ends in the Error subfolder on bad headers and in
''' Processed after its invoices are handled. It stays in place when a branch or customer is unknown
''' or the run stops on an exception.
''' </summary>
Public Class SmartIntegrationTaskRun_WELVIZO_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced by a new connection on every DoSyncData call. SmartCompanySystemSetting and
    ''' AcCustomer are built with this object. The SmartIntegrationLib lookups use myDBConnection,
    ''' and the save and post steps open their own connections.
    ''' </summary>
    Dim myConnection As New SqlClient.SqlConnection

    'CSV Excel Columns
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Set by DoCalculate when its failure is a date or amount that does not convert.
    ''' </summary>
    Private FIsInputError As Boolean = False
    ''' <summary>
    ''' This header name is not fixed. IsValidExcelColumns sets it to "Branch Code" when a file has
    ''' no "Branch ID" column but does have "Branch Code". Every later read of this field uses
    ''' whatever value it holds at that moment, including the distinct branch check and the header
    ''' key in DoSyncData. DoInit_ExpectedColumnList and IsValidExcelColumns set it back to "Branch ID".
    ''' </summary>
    Private colNameBranch_ID As String = "Branch ID"
    ''' <summary>
    ''' Header names for the invoice-level columns. Each string is the key used to read a cell from
    ''' the DataTable loaded from the CSV, so it has to match the file's header text. These nine
    ''' also form the distinct key that DoSyncData uses to reduce an invoice's rows to one header
    ''' row, so any difference in them between two rows of one invoice yields two header rows.
    ''' </summary>
    Private colNameInvoice_Date As String = "Invoice Date"
    Private colNameInvoice_Number As String = "Invoice Number"
    Private colNameInvoice_Customer_ID As String = "Invoice Customer ID"
    Private colNameInvoice_Amount As String = "Invoice Amount"
    Private colNameInvoice_Discount As String = "Invoice Discount"
    Private colNameInvoice_Amount_after_Discount As String = "Invoice Amount after Discount"
    Private colNameInvoice_Round_Cent As String = "Invoice Round Cent"
    Private colNameInvoice_Amount_After_Round_Cent As String = "Invoice Amount After Round Cent"

    ''' <summary>
    ''' Header names for the line-level columns. DoSyncData copies these seven, in this order, into
    ''' each invoice's line table, and DoCalculate reads them back by the same names. Item MCode is
    ''' only written to the task log in DoSyncData and is not stored on any invoice line.
    ''' </summary>
    Private colNameItem_ARMS_Code As String = "Item ARMS Code"
    Private colNameItem_MCode As String = "Item MCode"
    Private colNameItem_Description As String = "Item Description"
    Private colNameItem_Quantity As String = "Item Quantity"
    Private colNameSales_Item_Price As String = "Sales Item Price"
    Private colNameSales_Item_Discount As String = "Sales Item Discount"
    Private colNameSales_Item_Total As String = "Sales Item Total"

    ''' <summary>
    ''' Forwards the trigger method unchanged to the base implementation. This class adds no work of
    ''' its own at this point; the import itself is done in DoSyncData.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Identifies this task to the base class as the WELVIZO_IMPORT_CUS_INVOICE integration.
        Me.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.WELVIZO_IMPORT_CUS_INVOICE
    End Sub

    ''' <summary>
    ''' Handles every matching file in one pass on the calling thread. For each file it checks
    ''' headers, then branches, then customers, then runs one build, save and post cycle per new
    ''' invoice number.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base implementation runs first, before the expected header list is rebuilt and
        ' before any file is listed or read.
        MyBase.DoSyncData()

        Dim processDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim i As Integer = 0

        ' Rebuilt on every run, so the header list and colNameBranch_ID start from their defaults
        ' even if the previous run left the branch header switched to "Branch Code".
        Call DoInit_ExpectedColumnList()

        ' This line and the two constructors below run before the Try. An exception from them
        ' leaves DoSyncData directly and is not added to SyncErrorLog.
        myConnection = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)

        ' Built once, before the file loop, and passed to every DoCalculate call in this run, so
        ' all invoices of one run take their accounts and supplier e-invoice details from this
        ' same object.
        Dim SmartCompanySystemSetting As SmartCompanySystemSetting = New SmartCompanySystemSetting(Me.AcCompanyID, Me.myConnection)
        ' Built once per run from the AcDBConnection object rather than from a SqlConnection.
        ' DoCalculate reads only its EInvoiceVersion, which is copied onto every header it builds.
        Dim EInvoiceApiClient As SmartEInvoiceRestApiClientManager = New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)


        Try
            Dim SmartIntegrationManager As SmartIntegrationManager = New SmartIntegrationManager(Me.myDBConnection.DBConnectionString)

            Dim importedRowCount As Integer = 0
            Dim importFileTotal As Integer = 0

            ' Both target folders sit inside the import folder. They are created on demand, the
            ' first time a file is moved into them, not here.
            Dim ImportFolder As String = Me.ImportPath
            Dim csvFileExtensionFilter As String = Me.FileFormatFileName
            Dim errorFolder As String = System.IO.Path.Combine(ImportFolder, "Error")
            Dim processedFolder As String = System.IO.Path.Combine(ImportFolder, "Processed")
            ' TopDirectoryOnly keeps the Error and Processed subfolders, which sit inside the
            ' import folder, out of the scan, so moved files are not read again.
            ' FileFormatFileName is passed as the search pattern, so it has to be a wildcard
            ' pattern such as "*.csv" rather than a bare extension.
            Dim fileList() As String = System.IO.Directory.GetFiles(ImportFolder, csvFileExtensionFilter, IO.SearchOption.TopDirectoryOnly)
            ' Files run in sorted path order. When the same invoice number appears in two files,
            ' the earlier file in this order creates it and the later one is skipped at the
            ' existence check.
            Array.Sort(fileList)

            ' With no matching file the total is 0, the loop body never runs, and the run ends
            ' with the "Process completed." text and no file moved.
            importFileTotal = fileList.Length

            ' One step per file, advanced when the file starts. The bar therefore reaches its
            ' maximum as the last file begins, not when it ends.
            pbarMaster.Properties.Maximum = importFileTotal
            pbarMaster.Position = 0

            ' Carries failure across files, because SyncStatus is reset to Success at the start of
            ' each file. It is set when a file goes to Error for bad headers, or by the check at
            ' the top of the next iteration, which still sees the Failed status the previous file
            ' left. The last file needs no carry: its Failed status is still in place when the
            ' loop ends.
            Dim hasFailedFile As Boolean = False
            For Each sourceCSVFile As String In fileList
                ' Reads the status the previous file left, before the reset below clears it. On
                ' the first pass it sees whatever status was in place before the loop began.
                If Me.SyncStatus = SyncStatusEnum.Failed Then hasFailedFile = True

                ' Reset at the start of each file, because the branch and customer checks below
                ' report failure only through this property. Without the reset, one failed file
                ' would leave it Failed, and every later file would stop at the first check.
                Me.SyncStatus = SyncStatusEnum.Success

                ' Counts files, not rows; it is the position shown in the [n/total] progress text.
                importedRowCount += 1
                i = i + 1
                ' The label shows the full path of the file. The same text is then written to the
                ' task log, so the log records each file as it starts.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", sourceCSVFile, importedRowCount.ToString("n0"), importFileTotal.ToString("n0"))
                DoAddLog(lblProgress.Text)
                ' The bar moves before the file is read, so a file that later stops the run is
                ' already counted on the bar.
                pbarMaster.Position += 1
                ' DoEvents lets the label and progress bar repaint while this loop holds the UI
                ' thread. Queued UI input, such as clicks, can also run at each of these calls.
                Application.DoEvents()

                Dim LogSB As StringBuilder = New StringBuilder

                Dim myCSV As SmartCSVLib = New SmartCSVLib
                ' The whole path is passed to the CSV loader. When it returns Nothing, every check
                ' and import below is skipped, and the file still reaches the move after the If.
                ' The status was reset to Success above, so such a file goes to Processed. An
                ' exception from the load goes to the outer Catch and ends the run.
                Dim dt As DataTable = myCSV.LoadCsvToDataTable(sourceCSVFile)

                If Not dt Is Nothing Then

                    Dim myRawDataSet As DataSet = New DataSet()
                    ' Wrapped in a DataSet only because IsValidExcelColumns reads Tables(0) of a
                    ' DataSet.
                    myRawDataSet.Tables.Add(dt)

                    Dim paramColList As New List(Of String)
                    ' paramColList collects every expected header that is absent, so one log entry
                    ' lists all of them.
                    If Me.IsValidExcelColumns(myRawDataSet, paramColList) = False Then

                        ' Both logs get the same text: a blank line, the file path, then each
                        ' absent header on its own line, in the order of FExpectedColumnList.
                        LogSB.AppendLine()
                        ' Written both to the task log and to SyncErrorLog, so the absent headers
                        ' also appear in the run's error report.
                        LogSB.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sourceCSVFile, vbCrLf))
                        Me.SyncErrorLog.AppendLine()
                        Me.SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sourceCSVFile, vbCrLf))

                        For Each myColName As String In paramColList
                            LogSB.AppendLine(String.Format("{0}", myColName))
                            Me.SyncErrorLog.AppendLine(String.Format("{0}", myColName))
                        Next

                        ' LogSB holds the whole message, so it reaches the task log as one entry,
                        ' while SyncErrorLog was filled one line at a time above.
                        Me.DoAddLog(LogSB.ToString)

                        ' Created only when a bad file actually needs it, so a run with no bad
                        ' file leaves no Error folder behind.
                        If Not System.IO.Directory.Exists(errorFolder) Then
                            System.IO.Directory.CreateDirectory(errorFolder)
                        End If

                        'Move to Error Folder
                        Try
                            ' Copy with overwrite and then delete, rather than a move, so that a
                            ' file of the same name already in the Error folder is replaced
                            ' instead of making the move throw. If the copy fails, the delete does
                            ' not run and the file stays in the import folder for the next run.
                            System.IO.File.Copy(sourceCSVFile, System.IO.Path.Combine(errorFolder, System.IO.Path.GetFileName(sourceCSVFile)), True)
                            System.IO.File.Delete(sourceCSVFile)
                        Catch ex As Exception
                            ' A failed move is recorded only in SyncErrorLog. The file stays in
                            ' the import folder, where the next run reads it again and fails the
                            ' same header check.
                            Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", errorFolder, ex.Message))
                        End Try

                        ' Skips the remaining checks and the Processed move below; the file has
                        ' already gone to Error.
                        hasFailedFile = True
                        Continue For
                    End If

                    ' A view over the raw table. ToTable below copies only the branch column into
                    ' a new table, so the raw table itself is not changed.
                    Dim dv As DataView = New DataView(myRawDataSet.Tables(0))
                    Dim colList() As String
                    Dim ExcelDistinctIDDataTable As DataTable
                    ' colNameBranch_ID is read after IsValidExcelColumns has run for this file, so
                    ' it names whichever of "Branch ID" or "Branch Code" this file carries. The
                    ' same value is then used for the distinct key and for the cell reads.
                    colList = New String() {colNameBranch_ID}
                    ' Distinct True returns each branch value once, so a file with many lines per
                    ' branch makes one lookup per branch.
                    ExcelDistinctIDDataTable = dv.ToTable(True, colList)

                    Dim LogSB2 As StringBuilder = New StringBuilder
                    For Each distinctRow As DataRow In ExcelDistinctIDDataTable.Rows
                        ' The cell is read as text. Each distinct value makes one IsLocationExists
                        ' call on the task's shared myDBConnection.
                        Dim Branch_ID As String = distinctRow(colNameBranch_ID).ToString
                        If SmartIntegrationLib.IsLocationExists(Branch_ID, Me.myDBConnection) = False Then
                            Me.DoAddLog(String.Format("(Branch ID) Location ID: {0} not found.", Branch_ID))
                            LogSB2.AppendLine(String.Format("(Branch ID) Location ID: {0} not found.", Branch_ID))
                            ' Each unknown branch adds one entry to the task log and one line to
                            ' SyncErrorLog, so the error report lists every unknown branch of the
                            ' file.
                            Me.SyncErrorLog.AppendLine(String.Format("(Branch ID) Location ID: {0} not found.", Branch_ID))
                            ' Only this status records that the file had an unknown branch. The
                            ' check after the loop reads it, and the next file's pass carries it
                            ' into hasFailedFile.
                            Me.SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next
                    ' A file with an unknown branch is moved neither to Error nor to Processed. It
                    ' stays in the import folder and is read again on the next run. Every unknown
                    ' branch is logged before this point, because the loop above does not stop at
                    ' the first one.
                    If Me.SyncStatus = SyncStatusEnum.Failed Then Continue For

                    ' A new view over the raw table. The branch table built above holds only the
                    ' branch column, so it cannot serve the customer projection.
                    dv = New DataView(myRawDataSet.Tables(0))
                    ' This literal and the one in the loop below must stay equal to
                    ' colNameInvoice_Customer_ID. A change to that header text has to be made in
                    ' all three places.
                    colList = New String() {"Invoice Customer ID"}
                    ' One row per distinct customer ID, in the order each value first appears in
                    ' the file.
                    ExcelDistinctIDDataTable = dv.ToTable(True, colList)
                    Dim LogSB3 As StringBuilder = New StringBuilder
                    For Each distinctRow As DataRow In ExcelDistinctIDDataTable.Rows
                        Dim Customer_ID As String = distinctRow("Invoice Customer ID").ToString
                        ' The raw cell text is passed as the customer ID, one database call for
                        ' each distinct value, on the same shared myDBConnection as the branch
                        ' check.
                        If SmartIntegrationLib.IsExists_AcCustomerID(Customer_ID, Me.myDBConnection) = False Then
                            Me.DoAddLog(String.Format("Invoice Customer ID: {0} not found.", Customer_ID))
                            LogSB3.AppendLine(String.Format("Invoice Customer ID: {0} not found.", Customer_ID))
                            Me.SyncErrorLog.AppendLine(String.Format("Invoice Customer ID: {0} not found.", Customer_ID))
                            Me.SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next
                    ' Same rule as the branch check: every unknown customer is logged, the file is
                    ' left in place, and no invoice from it is created. Customers are checked only
                    ' when all branches exist, because a branch failure skips this block.
                    If Me.SyncStatus = SyncStatusEnum.Failed Then Continue For

                    Dim DocumentDistinctIDList As List(Of String)
                    ' Distinct keeps the order in which invoice numbers first appear, so documents
                    ' are created in file order. Field(Of String) needs a String-typed column, and
                    ' a DBNull cell gives Nothing. The "Invoice Number" literal has to stay equal
                    ' to colNameInvoice_Number.
                    DocumentDistinctIDList = (From row As DataRow In myRawDataSet.Tables(0).Rows
                                              Select row.Field(Of String)("Invoice Number")).Distinct.ToList

                    ' rowCount and rowTotal count distinct invoice numbers in this file, not CSV
                    ' rows. A file of 12 rows holding 3 invoices shows 1/3, 2/3 and 3/3.
                    Dim rowCount As Integer = 0
                    Dim rowTotal As Integer = DocumentDistinctIDList.Count

                    Dim LogSB4 As StringBuilder = New StringBuilder
                    ' Each pass handles one invoice number from start to finish: existence check,
                    ' build, save and post, before the next number is taken.
                    For Each excelDocumentNo As String In DocumentDistinctIDList
                        rowCount += 1
                        lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", excelDocumentNo, rowCount.ToString("n0"), rowTotal.ToString("n0"))
                        Me.DoAddLog(lblProgress.Text)

                        Application.DoEvents()

                        ' An invoice number already in the database is skipped, not updated.
                        ' Reading the same file twice therefore creates no duplicates, but changed
                        ' lines in a resent file are ignored for invoices that already exist.
                        If SmartIntegrationLib.IsExists_AcCusInvoiceMID(excelDocumentNo, Me.myDBConnection) = False Then

                            ' From here to the save, everything works on in-memory views of the
                            ' file. Nothing is written to the database until DoSaveToDatabase.
                            Me.DoAddLog(String.Format("Creating New Document: {0}", excelDocumentNo))
                            Application.DoEvents()

                            ' Starts from the full raw table. The row filter set just below then
                            ' leaves only this invoice's rows in the view.
                            Dim dvDocument As DataView = New DataView(myRawDataSet.Tables(0))

                            ' The filter text is built once and reused for the header view and the
                            ' line view below, so both see exactly the same lines of this invoice.
                            Dim sqlCmd As SymeTra = New SymeTra("[Invoice Number] = @DocumentNo#s")
                            sqlCmd.SetParameter("DocumentNo", excelDocumentNo, True)
                            ' RowFilter takes the generated text as a DataView filter on the
                            ' [Invoice Number] column, so dvDocument exposes only the rows of this
                            ' invoice. The same text is applied again to the line view below.
                            dvDocument.RowFilter = sqlCmd.GenerateScript(False)

                            Dim dtHReader As DataTable

                            Dim colListH() As String
                            ' The nine header columns, in this order. colNameBranch_ID is the
                            ' branch header this file uses, so a "Branch Code" file is projected
                            ' on that column.
                            colListH = New String() {colNameBranch_ID, colNameInvoice_Number, colNameInvoice_Date, colNameInvoice_Customer_ID, colNameInvoice_Amount, colNameInvoice_Discount, colNameInvoice_Amount_after_Discount, colNameInvoice_Round_Cent, colNameInvoice_Amount_After_Round_Cent}
                            ' Taking distinct rows over all header columns gives one row per
                            ' invoice only when every line of the invoice repeats identical header
                            ' values. If two lines of one invoice differ in any header column,
                            ' such as the date or an amount, two rows come back; only the first
                            ' is kept, so the build, save and post steps run once per
                            ' AcCusInvoiceMID.
                            dtHReader = dvDocument.ToTable(True, colListH)
                            While dtHReader.Rows.Count > 1
                                dtHReader.Rows.RemoveAt(dtHReader.Rows.Count - 1)
                            End While

                            ' After the trimming above, this loop runs at most once, so each
                            ' invoice number gets at most one build, save and post cycle.
                            For Each rowH As DataRow In dtHReader.Rows

                                ' These three values are only logged. DoCalculate reads the same
                                ' cells again from the single row left in dtHReader.
                                Dim strPrepDate As String = rowH(colNameInvoice_Date).ToString
                                Dim strCustID As String = rowH(colNameInvoice_Customer_ID).ToString
                                Dim excelDocNo As String = rowH(colNameInvoice_Number).ToString

                                DoAddLog(String.Format("Document Date: {0}", strPrepDate))
                                DoAddLog(String.Format("Customer ID : {0}", strCustID))
                                DoAddLog(String.Format("Invoice Number : {0}", excelDocNo))
                                Application.DoEvents()

                                ' A second view with the same filter. dvDocument was projected on
                                ' header columns only, so the line columns are taken from a fresh
                                ' view.
                                Dim dvC As DataView = New DataView(myRawDataSet.Tables(0))
                                dvC.RowFilter = sqlCmd.GenerateScript(False)

                                Dim dtD As DataTable
                                Dim colListD() As String

                                colListD = New String() {colNameItem_ARMS_Code, colNameItem_MCode, colNameItem_Description, colNameItem_Quantity, colNameSales_Item_Price, colNameSales_Item_Discount, colNameSales_Item_Total}
                                ' Distinct False keeps repeated lines, so two identical item rows
                                ' of one invoice stay two lines with their own item numbers.
                                dtD = dvC.ToTable(False, colListD)

                                ' itemNo numbers lines for the log only. DoCalculate numbers the
                                ' lines again from 1 over the same table in the same order, so the
                                ' logged numbers match the stored ItemNo.
                                Dim itemNo = 0
                                ' This pass only writes each line to the log; DoCalculate parses
                                ' the same cells again. Convert.ToDecimal uses the current
                                ' culture. A non-numeric quantity, price, discount or total throws
                                ' here, before anything is saved for this invoice; the message is
                                ' logged and DoCalculate fails the invoice on the same value.
                                For Each rowD As DataRow In dtD.Rows
                                    itemNo = itemNo + 1
                                    ' The stock code is logged as it stands in the CSV, before
                                    ' DoCalculate shortens codes longer than 8 characters.
                                    Dim AcStockID As String = rowD(colNameItem_ARMS_Code).ToString
                                    Dim Item_MCode As String = rowD(colNameItem_MCode).ToString
                                    ' Reset to 0 for each line. When one conversion throws, the
                                    ' later ones are skipped: if the price fails, Quantity keeps
                                    ' its parsed value, while the price, discount and total are
                                    ' logged as 0.00.
                                    Dim Quantity As Decimal = 0
                                    Dim UnitPrice As Decimal = 0
                                    Dim ItemDiscountAmount As Decimal = 0
                                    Dim ItemTotalAmount As Decimal = 0

                                    Dim stockID As String = String.Empty
                                    Dim stockUOMID As String = String.Empty

                                    If AcStockID.Length > 8 Then
                                        Dim right4 = Strings.Right(AcStockID, 4)
                                        Dim stockCode = Strings.Left(AcStockID, AcStockID.Length - 4)
                                    End If

                                    ' A blank cell counts as zero; only a non-blank value is
                                    ' converted.
                                    Try
                                    If Not String.IsNullOrEmpty(rowD(colNameItem_Quantity).ToString) Then
                                        Quantity = Convert.ToDecimal(rowD(colNameItem_Quantity))
                                    End If

                                    If Not String.IsNullOrEmpty(rowD(colNameSales_Item_Price).ToString) Then
                                        UnitPrice = Convert.ToDecimal(rowD(colNameSales_Item_Price))
                                    End If

                                    If Not String.IsNullOrEmpty(rowD(colNameSales_Item_Discount).ToString) Then
                                        ItemDiscountAmount = Convert.ToDecimal(rowD(colNameSales_Item_Discount))
                                    End If

                                    If Not String.IsNullOrEmpty(rowD(colNameSales_Item_Total).ToString) Then
                                        ItemTotalAmount = Convert.ToDecimal(rowD(colNameSales_Item_Total))
                                    End If
                                    Catch exLog As Exception
                                        ' Only the exception message is logged, before the item
                                        ' number. The item's own lines, item number included,
                                        ' follow straight after.
                                        DoAddLog(exLog.Message)
                                    End Try

                                    DoAddLog(String.Format("   Item No: {0}", itemNo.ToString))
                                    DoAddLog(String.Format("   Stock ID: {0}", AcStockID))
                                    DoAddLog(String.Format("   Item Remark 1 : {0}", Item_MCode))
                                    ' N0 rounds only the logged text, so a quantity of 2.6 is
                                    ' logged as "3" while the full value is kept.
                                    DoAddLog(String.Format("   Quantity : {0}", Quantity.ToString("N0")))
                                    ' N2 shows two decimals with the current culture's group
                                    ' separators, so 1234.567 is logged as "1,234.57" under a
                                    ' culture that groups with commas.
                                    DoAddLog(String.Format("   Unit Price : {0}", UnitPrice.ToString("N2")))
                                    DoAddLog(String.Format("   Discount : {0}", ItemDiscountAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Amount : {0}", ItemTotalAmount.ToString("N2")))
                                    Application.DoEvents()

                                Next

                                ' These are filled through the ByRef arguments of DoCalculate,
                                ' which replaces both objects when it has at least one header row.
                                Dim myMasterInfo As ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM = New ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM
                                Dim myDetailInfoList As List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD) = New List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD)

                                Dim calcError As String = String.Empty
                                ' A calculation, save or posting failure is thrown and lands in
                                ' the outer Catch at the end of DoSyncData, which ends the whole
                                ' run. Later invoices and later files are not touched, and the
                                ' current file stays in the import folder. Invoices this file has
                                ' already saved remain, and the existence check above skips them
                                ' when the file is read again. A date or amount that does not
                                ' convert only fails this invoice: the file goes to Error and the
                                ' run ends as Failed.
                                If DoCalculate(dtHReader, dtD, myMasterInfo, myDetailInfoList, SmartCompanySystemSetting, EInvoiceApiClient, calcError) = False Then
                                    ' FIsInputError is read only here, straight after DoCalculate
                                    ' returned False. DoCalculate returns False only from its
                                    ' Catch, which always assigns the flag, so the value always
                                    ' belongs to this call.
                                    If FIsInputError Then
                                        Me.DoAddLog(String.Format("{0}: {1}", excelDocumentNo, calcError))
                                        Me.SyncErrorLog.AppendLine(String.Format("{0}: {1}", excelDocumentNo, calcError))
                                        Me.SyncStatus = SyncStatusEnum.Failed
                                        ' Exit For leaves only the header-row loop. The outer loop
                                        ' then moves on to the next invoice number of this file,
                                        ' so later invoices in the same file are still built,
                                        ' saved and posted, while this one is not.
                                        Exit For
                                    End If
                                    ' Any other DoCalculate failure is rethrown carrying only its
                                    ' message. The outer Catch appends that message to
                                    ' SyncErrorLog and ends the run.
                                    Throw New Exception(calcError)
                                End If

                                lblProgress.Text = String.Format("Saving document: {0}...", excelDocumentNo)
                                Me.DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim saveError As String = String.Empty
                                ' Runs only after DoCalculate succeeded, so it receives the
                                ' objects DoCalculate assigned through its ByRef arguments.
                                If DoSaveToDatabase(myMasterInfo, myDetailInfoList, saveError) = False Then
                                    Throw New Exception(saveError)
                                End If

                                lblProgress.Text = String.Format("Posting document: {0}...", excelDocumentNo)
                                Me.DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                ' Saving and posting each open their own connection and share no
                                ' transaction. If posting fails, the saved rows stay in
                                ' AcCusInvoiceM and AcCusInvoiceD. A later run then skips this
                                ' invoice number at the existence check and does not post it
                                ' again.
                                Dim postError As String = String.Empty
                                If DoPostingTransaction(myMasterInfo, postError) = False Then
                                    Throw New Exception(postError)
                                End If

                            Next


                        Else

                            ' A skipped number is only logged. It does not mark the file Failed,
                            ' so a file whose invoices all exist already still moves to Processed.
                            Me.DoAddLog(String.Format("Record skipped due to Document already exists: {0}", excelDocumentNo))
                            Application.DoEvents()

                        End If


                    Next

                    If LogSB4.Length > 0 Then
                        Me.DoAddLog(LogSB4.ToString)
                    End If

                End If

                ' A file with an invoice that failed on a date or amount goes to Error.
                Dim targetFolder As String = If(Me.SyncStatus = SyncStatusEnum.Failed, errorFolder, processedFolder)
                ' At this point Failed can come only from an invoice with a bad date or amount. A
                ' branch or customer failure has already left this iteration through Continue For,
                ' and a file that did not load never sets Failed.
                If Not System.IO.Directory.Exists(targetFolder) Then
                    System.IO.Directory.CreateDirectory(targetFolder)
                End If

                'Move to Processed Folder
                Try
                    ' Same copy-then-delete as the Error move, with the same overwrite rule. A
                    ' failure here is only logged. The file's invoices are already saved, and a
                    ' file left behind is read again next run, where its invoices are skipped as
                    ' existing.
                    System.IO.File.Copy(sourceCSVFile, System.IO.Path.Combine(targetFolder, System.IO.Path.GetFileName(sourceCSVFile)), True)
                    System.IO.File.Delete(sourceCSVFile)
                Catch ex As Exception
                    ' Unlike the failed Error move above, this failure goes to the task log, not
                    ' to SyncErrorLog, and it does not mark the run Failed.
                    Me.DoAddLog(ex.Message)
                    Application.DoEvents()
                End Try

            Next

            ' Reached only when no exception escaped the file loop. An exception jumps to the
            ' Catch instead, which sets its own label text.
            lblProgress.Text = "Process completed."
            Application.DoEvents()

            ' A file skipped for missing columns, an unknown branch or customer, or sent to Error
            ' for a date or amount that does not convert, marks the run Failed.
            If hasFailedFile Then Me.SyncStatus = SyncStatusEnum.Failed

        Catch ex As Exception
            ' Every exception in the Try ends here. For example, a missing ImportPath makes
            ' GetFiles throw, so the run ends with that message and no file read. Files after the
            ' current one stay in the import folder untouched.
            lblProgress.Text = "Process completed with errors."

            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Builds one invoice header and its lines from that invoice's header rows and line rows. On
    ''' any exception it returns False with the message in paramError. With no header rows, nothing
    ''' is assigned and True is returned. With several header rows, each pass reuses the same line
    ''' table and overwrites the outputs, so the last row wins.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusInvoiceM As DataTable, ByVal paramCusInvoiceD As DataTable, ByRef paramAcCusInvoiceM As ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM, ByRef paramAcCusInvoiceD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD), _
                                 ByVal paramCompanySetting As SmartCompanySystemSetting, ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Stays False unless the whole header loop finishes, so any exception gives the caller
        ' False together with a message.
        Dim ret As Boolean = False

        Try

            ' Every header and line built in one call gets the same creator name and the same time
            ' stamp, taken once before the loop.
            Dim processBy As String = "SMART"
            Dim processDateTime As DateTime = Now

            For Each rowH As DataRow In paramCusInvoiceM.Rows

                Dim AcCompanyID As String = Me.AcCompanyID

                ' The header amount columns, such as Invoice Amount and Invoice Round Cent, are
                ' not read in this method. They only take part in the distinct header key, and the
                ' totals further down are summed from the lines.
                Dim strDocumentNo As String = rowH(colNameInvoice_Number).ToString
                Dim dtDocumentDate As DateTime

                ' The date must be exactly a four-digit year, two-digit month and two-digit day
                ' joined by hyphens. A trailing time or any other separator throws
                ' FormatException, and this function then returns False with FIsInputError set.
                dtDocumentDate = DateTime.ParseExact(rowH(colNameInvoice_Date).ToString, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)

                ' The branch value becomes the location ID unchanged. DoSyncData checked it
                ' against locations before this method was called.
                Dim strLocationCode As String = rowH(colNameBranch_ID).ToString
                Dim strAcCustomerCode As String = rowH(colNameInvoice_Customer_ID).ToString
                ' Every imported invoice gets salesman "NA" and term "CASH", because the CSV
                ' carries neither.
                Dim strAcSalesmanID As String = "NA"
                Dim strAcPaymentCode As String = "CASH"
                Dim strRefDocumentNo As String = String.Empty
                Dim strDocumentRemark As String = String.Empty


                ' Fresh objects for each header row, so no value carries over from an earlier pass
                ' of the loop.
                Dim newAcCusInvoiceM As ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM = New ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM
                Dim newAcCusInvoiceDList As List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD) = New List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD)

                Dim SmartCompanySystemSetting = paramCompanySetting

                Dim EInvoiceApiClient = paramEInvoiceApiClient

                ' The customer's ship-to and e-invoice buyer details are copied from this record
                ' as they stand at import time.
                Dim AcCustomer As ValbeRo.EldeNix.DynaMod.Models.AcCustomer = New ValbeRo.EldeNix.DynaMod.Models.AcCustomer(strAcCustomerCode, Me.myConnection)

                ' The CSV invoice number, as text, is the document key. Every line built below
                ' copies this value as its link to the header.
                newAcCusInvoiceM.AcCusInvoiceMID = strDocumentNo
                newAcCusInvoiceM.AcCustomerID = strAcCustomerCode
                newAcCusInvoiceM.AcLocationID = strLocationCode
                newAcCusInvoiceM.DocumentDate = dtDocumentDate

                newAcCusInvoiceM.AcTermID = strAcPaymentCode
                newAcCusInvoiceM.AcSalesmanID = strAcSalesmanID

                ' Placeholders only. These totals are replaced by the line sums after the line
                ' loop.
                newAcCusInvoiceM.DocumentItemGrossTotal = 0
                newAcCusInvoiceM.DocumentItemDiscountTotal = 0
                newAcCusInvoiceM.DocumentItemTotalPrice = 0
                newAcCusInvoiceM.DocumentDiscountType = String.Empty
                newAcCusInvoiceM.DocumentDiscountAmount = 0
                newAcCusInvoiceM.DocumentNetAmount = 0
                newAcCusInvoiceM.DocumentCentBalance = 0
                newAcCusInvoiceM.DocumentFinalAmount = 0
                ' Currency is fixed to MYR at rate 1 here. This does not depend on the company
                ' setting, which is used further down only for AcEInvoiceCurrencyID.
                newAcCusInvoiceM.AcCurrencyID = "MYR"
                newAcCusInvoiceM.CurrencyRate = 1
                newAcCusInvoiceM.DocumentLocalItemTotalPrice = 0
                newAcCusInvoiceM.DocumentLocalDiscountAmount = 0
                newAcCusInvoiceM.DocumentLocalNetAmount = 0
                newAcCusInvoiceM.DocumentLocalCentBalance = 0
                newAcCusInvoiceM.DocumentLocalFinalAmount = 0
                newAcCusInvoiceM.RefDocumentNo = strRefDocumentNo
                newAcCusInvoiceM.DocumentRemark = strDocumentRemark
                newAcCusInvoiceM.ExtraRemark1 = String.Empty
                newAcCusInvoiceM.ExtraRemark2 = String.Empty
                newAcCusInvoiceM.ExtraRemark3 = String.Empty
                newAcCusInvoiceM.ExtraRemark4 = String.Empty
                newAcCusInvoiceM.DocumentNote = String.Empty
                ' Flags in this model are the strings "Y" and "N", not Booleans, and the whole
                ' method follows that form.
                newAcCusInvoiceM.IsCancel = "N"
                newAcCusInvoiceM.DocumentYourReference = String.Empty
                newAcCusInvoiceM.ShipToRemark = String.Empty
                newAcCusInvoiceM.ShipToShipVia = String.Empty

                newAcCusInvoiceM.ShipToAddress1 = AcCustomer.ShipToAddress1
                newAcCusInvoiceM.ShipToAddress2 = AcCustomer.ShipToAddress2
                newAcCusInvoiceM.ShipToAddress3 = AcCustomer.ShipToAddress3
                newAcCusInvoiceM.ShipToAddress4 = AcCustomer.ShipToAddress4

                newAcCusInvoiceM.ShipToPhone1 = AcCustomer.ShipToPhone1
                newAcCusInvoiceM.ShipToPhone2 = AcCustomer.ShipToPhone2
                newAcCusInvoiceM.ShipToFax = AcCustomer.ShipToFax
                newAcCusInvoiceM.ShipToContact1 = AcCustomer.ShipToContact1
                newAcCusInvoiceM.ShipToContact2 = AcCustomer.ShipToContact2
                newAcCusInvoiceM.ShipToAttention = AcCustomer.ShipToAttention

                newAcCusInvoiceM.CreateBy = processBy
                newAcCusInvoiceM.CreateDate = processDateTime
                newAcCusInvoiceM.EditBy = processBy
                newAcCusInvoiceM.EditDate = processDateTime
                ' A new header starts with Stamp 0. The lines are given the same starting value.
                newAcCusInvoiceM.Stamp = 0

                newAcCusInvoiceM.AcCountryID = String.Empty

                newAcCusInvoiceM.AcCompanyID = AcCompanyID
                ' GST is off on every imported header, matching the zero gstPercent used for every
                ' line.
                newAcCusInvoiceM.IsEnableGST = "N"
                newAcCusInvoiceM.DocumentItemGrossTotalWithGST = 0
                newAcCusInvoiceM.DocumentItemGrossTotalWithoutGST = 0
                newAcCusInvoiceM.DocumentItemDiscountAmountWithGST = 0
                newAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST = 0
                newAcCusInvoiceM.DocumentItemTotalPriceWithGST = 0
                newAcCusInvoiceM.DocumentItemTotalPriceWithoutGST = 0
                newAcCusInvoiceM.DocumentItemGSTAmount = 0
                newAcCusInvoiceM.DocumentItemLocalGSTAmount = 0
                newAcCusInvoiceM.DocumentLocalItemGrossTotal = 0
                newAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST = 0
                newAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0
                newAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0
                newAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' Account numbers, department and job come from the company settings and are the
                ' same for every imported invoice.
                newAcCusInvoiceM.AccountNoTrade = SmartCompanySystemSetting.AccountNoTradeDebtorControl
                newAcCusInvoiceM.AcAccountDepartmentID = SmartCompanySystemSetting.AcAccountDepartmentID
                newAcCusInvoiceM.AcAccountJobID = SmartCompanySystemSetting.AcAccountJobID
                newAcCusInvoiceM.AccountNoDiscount = SmartCompanySystemSetting.AccountNoSalesDiscount
                newAcCusInvoiceM.AccountNoTax = SmartCompanySystemSetting.AccountNoSalesTax
                newAcCusInvoiceM.IsDepositTransaction = "N"
                newAcCusInvoiceM.AcCusSalesOrderMID = String.Empty
                ' Cent rounding is off. DocumentCentBalance therefore stays 0, and the final
                ' amount set after the line loop equals the net amount.
                newAcCusInvoiceM.IsRoundCent = "N"
                newAcCusInvoiceM.ExportDeclarationNumber = String.Empty
                newAcCusInvoiceM.SubCompanyIsImport = "N"
                newAcCusInvoiceM.SubCompanyActionBy = String.Empty
                ' Left as Nothing. DoSaveToDatabase writes this as DBNull.Value.
                newAcCusInvoiceM.SubCompanyActionDate = Nothing
                newAcCusInvoiceM.IsEnableSVT = "N"
                newAcCusInvoiceM.IsEnableSLT = "N"
                newAcCusInvoiceM.SSTExemptionCertNumber = String.Empty
                newAcCusInvoiceM.AcShippingMethodID = String.Empty

                ' Whether the e-invoice applies is decided from the document date, not from the
                ' run date.
                If SmartCompanySystemSetting.IsEInvoiceMYSEffective(dtDocumentDate) = True Then
                    newAcCusInvoiceM.IsEnableEInvoiceMYS = "Y"
                Else
                    newAcCusInvoiceM.IsEnableEInvoiceMYS = "N"
                End If

                ' A new document starts in the "Open" flow with no status and no overall status.
                ' The submission, validation, cancel and process fields below are all blank, 0 or
                ' Nothing, so nothing is recorded as sent.
                newAcCusInvoiceM.AcEInvoiceDocumentFlowID = "Open"
                newAcCusInvoiceM.AcEInvoiceDocumentStatusID = String.Empty
                newAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty
                newAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                newAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                newAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                newAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom = Nothing
                newAcCusInvoiceM.EInvoiceEligibleSubmitDateTo = Nothing
                newAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate = Nothing
                newAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                newAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo = Nothing
                newAcCusInvoiceM.EInvoiceEligibleCancelDateFrom = Nothing
                newAcCusInvoiceM.EInvoiceEligibleCancelDateTo = Nothing
                newAcCusInvoiceM.IsConsolidatedEInvoice = "N"
                newAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing
                ' Supplier fields come from the company settings and buyer fields from the
                ' AcCustomer record. The registration, address and contact groups below follow the
                ' same split.
                newAcCusInvoiceM.EInvoiceRegName_Supplier = SmartCompanySystemSetting.EInvoiceRegName
                newAcCusInvoiceM.EInvoiceRegName_Buyer = AcCustomer.EInvoiceRegName
                newAcCusInvoiceM.EInvoiceRegTIN_Supplier = SmartCompanySystemSetting.EInvoiceRegTIN
                newAcCusInvoiceM.EInvoiceRegNumber_Supplier = SmartCompanySystemSetting.EInvoiceRegNumber
                newAcCusInvoiceM.EInvoiceSupplierIsMalaysian = SmartCompanySystemSetting.EInvoiceIsMalaysian
                newAcCusInvoiceM.EInvoiceSupplierRegType = SmartCompanySystemSetting.EInvoiceRegType
                newAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC = SmartCompanySystemSetting.EInvoiceRegNumber_NRIC
                newAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = SmartCompanySystemSetting.EInvoiceRegNumber_PASSPORT
                newAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN = SmartCompanySystemSetting.EInvoiceRegNumber_BRN
                newAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY = SmartCompanySystemSetting.EInvoiceRegNumber_ARMY
                ' An empty SST registration number is stored as "NA". The tourism tax number and
                ' the buyer's SST number below follow the same rule.
                If Not String.IsNullOrEmpty(SmartCompanySystemSetting.EInvoiceRegSSTNumber) Then
                    newAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier = SmartCompanySystemSetting.EInvoiceRegSSTNumber
                Else
                    newAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                If Not String.IsNullOrEmpty(SmartCompanySystemSetting.EInvoiceRegTourismTaxRegNumber) Then
                    newAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = SmartCompanySystemSetting.EInvoiceRegTourismTaxRegNumber
                Else
                    newAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                newAcCusInvoiceM.EInvoiceRegEmail_Supplier = SmartCompanySystemSetting.EInvoiceRegEmail
                newAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier = SmartCompanySystemSetting.AcEInvoiceSupplierMSICID
                newAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = SmartCompanySystemSetting.EInvoiceRegBusinessActivityDescription
                newAcCusInvoiceM.EInvoiceRegTIN_Buyer = AcCustomer.EInvoiceRegTIN
                newAcCusInvoiceM.EInvoiceRegNumber_Buyer = AcCustomer.EInvoiceRegNumber
                newAcCusInvoiceM.EInvoiceBuyerIsMalaysian = AcCustomer.EInvoiceIsMalaysian
                newAcCusInvoiceM.EInvoiceBuyerRegType = AcCustomer.EInvoiceRegType
                newAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC = AcCustomer.EInvoiceRegNumber_NRIC
                newAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = AcCustomer.EInvoiceRegNumber_PASSPORT
                newAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN = AcCustomer.EInvoiceRegNumber_BRN
                newAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY = AcCustomer.EInvoiceRegNumber_ARMY
                If Not String.IsNullOrEmpty(AcCustomer.EInvoiceRegSSTNumber) Then
                    newAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer = AcCustomer.EInvoiceRegSSTNumber
                Else
                    newAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                newAcCusInvoiceM.EInvoiceRegEmail_Buyer = AcCustomer.EInvoiceRegEmail

                newAcCusInvoiceM.EInvoiceAddressLine0_Supplier = SmartCompanySystemSetting.EInvoiceAddressLine0
                newAcCusInvoiceM.EInvoiceAddressLine1_Supplier = SmartCompanySystemSetting.EInvoiceAddressLine1
                newAcCusInvoiceM.EInvoiceAddressLine2_Supplier = SmartCompanySystemSetting.EInvoiceAddressLine2
                newAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier = SmartCompanySystemSetting.EInvoiceAddressPostalZone
                newAcCusInvoiceM.EInvoiceAddressCityName_Supplier = SmartCompanySystemSetting.EInvoiceAddressCityName
                newAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier = SmartCompanySystemSetting.AcEInvoiceAddressStateID
                newAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier = SmartCompanySystemSetting.AcEInvoiceAddressCountryID
                newAcCusInvoiceM.EInvoiceAddressLine0_Buyer = AcCustomer.EInvoiceAddressLine0
                newAcCusInvoiceM.EInvoiceAddressLine1_Buyer = AcCustomer.EInvoiceAddressLine1
                newAcCusInvoiceM.EInvoiceAddressLine2_Buyer = AcCustomer.EInvoiceAddressLine2
                newAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer = AcCustomer.EInvoiceAddressPostalZone
                newAcCusInvoiceM.EInvoiceAddressCityName_Buyer = AcCustomer.EInvoiceAddressCityName
                newAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer = AcCustomer.AcEInvoiceAddressStateID
                newAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer = AcCustomer.AcEInvoiceAddressCountryID
                newAcCusInvoiceM.EInvoiceRegContactNumber_Supplier = SmartCompanySystemSetting.EInvoiceRegContactNumber
                newAcCusInvoiceM.EInvoiceRegContactNumber_Buyer = AcCustomer.EInvoiceRegContactNumber
                ' The version comes from the e-invoice client built once per run, so all invoices
                ' of one run carry the same version.
                newAcCusInvoiceM.EInvoiceVersion = EInvoiceApiClient.EInvoiceVersion
                newAcCusInvoiceM.AcEInvoiceDocumentTypeID = "01"
                ' The e-invoice document number is the CSV invoice number itself.
                newAcCusInvoiceM.EInvoiceDocumentNumber = newAcCusInvoiceM.AcCusInvoiceMID
                newAcCusInvoiceM.EInvoiceValidationUUID_Original = String.Empty
                newAcCusInvoiceM.EInvoiceCancelReason = String.Empty

                ' EInvoiceDate is the CSV date with no time of day. EInvoiceDateTime, set next,
                ' adds the current time of day.
                newAcCusInvoiceM.EInvoiceDate = dtDocumentDate
                ' The date part comes from the CSV and the time of day from the clock when this
                ' runs, because the CSV gives no time.
                newAcCusInvoiceM.EInvoiceDateTime = New DateTime(dtDocumentDate.Year, dtDocumentDate.Month, dtDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                newAcCusInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty
                ' Unlike AcCurrencyID on the header, which is fixed to MYR, the e-invoice currency
                ' follows the company setting.
                newAcCusInvoiceM.AcEInvoiceCurrencyID = SmartCompanySystemSetting.AcCurrencyID
                newAcCusInvoiceM.EInvoiceCurrencyRate = 1
                newAcCusInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty
                newAcCusInvoiceM.EInvoiceBillingPeriodStartDate = Nothing
                newAcCusInvoiceM.EInvoiceBillingPeriodEndDate = Nothing
                newAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document = "06"
                newAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                newAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                newAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing
                newAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                newAcCusInvoiceM.EInvoiceTotalExcludingTax = 0
                newAcCusInvoiceM.EInvoiceTotalIncludingTax = 0
                newAcCusInvoiceM.EInvoiceTotalNetAmount = 0
                newAcCusInvoiceM.EInvoiceTotalDiscountValue = 0
                newAcCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                newAcCusInvoiceM.EInvoiceTotalTaxAmount = 0
                newAcCusInvoiceM.EInvoiceTotalPayableAmount = 0
                newAcCusInvoiceM.EInvoiceRoundingAmount = 0
                newAcCusInvoiceM.AcEInvoicePaymentModeID = String.Empty
                newAcCusInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty
                newAcCusInvoiceM.EInvoicePaymentTerms = String.Empty
                newAcCusInvoiceM.EInvoicePrePaymentAmount = 0
                newAcCusInvoiceM.EInvoicePrePaymentDate = Nothing
                newAcCusInvoiceM.EInvoicePrePaymentDateTime = Nothing
                newAcCusInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing
                newAcCusInvoiceM.EInvoiceBillReferenceNumber = Nothing
                ' The shipping recipient is marked not applicable and billing the same as
                ' shipping, so all recipient fields below stay blank. Only IsMalaysian "Y" and
                ' RegType "BRN" are given fixed values.
                newAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable = "N"
                newAcCusInvoiceM.EInvoiceIsBillingSameAsShipping = "Y"
                newAcCusInvoiceM.EInvoiceShippingRecipientName = String.Empty
                newAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                newAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                newAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                newAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                newAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName = String.Empty
                newAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                newAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                newAcCusInvoiceM.EInvoiceShippingRecipientTIN = String.Empty
                newAcCusInvoiceM.EInvoiceShippingRecipientRegNumber = String.Empty
                newAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y"
                newAcCusInvoiceM.EInvoiceShippingRecipientRegType = "BRN"
                newAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                newAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                newAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                newAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                newAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber = String.Empty
                newAcCusInvoiceM.EInvoiceIncoterms = String.Empty
                newAcCusInvoiceM.EInvoiceFreeTradeAgreement = String.Empty
                newAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                newAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                newAcCusInvoiceM.EInvoiceAdditionalDiscountAmount = 0
                newAcCusInvoiceM.EInvoiceAdditionalFeeAmount = 0
                newAcCusInvoiceM.EInvoiceOtherChargesIsEnabled = "N"
                newAcCusInvoiceM.EInvoiceOtherChargesAmount = 0
                newAcCusInvoiceM.EInvoiceOtherChargesReason = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionUUID = String.Empty
                newAcCusInvoiceM.EInvoiceValidationUUID = String.Empty
                newAcCusInvoiceM.EInvoiceValidationDateTime = Nothing
                newAcCusInvoiceM.EInvoiceValidationDate = Nothing
                newAcCusInvoiceM.EInvoiceValidationLink = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionDocumentUUID = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected = "N"
                newAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionRequestDate = Nothing
                newAcCusInvoiceM.EInvoiceSubmissionRequestBy = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionRequestBody = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionResponseDate = Nothing
                newAcCusInvoiceM.EInvoiceSubmissionResponseBy = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionResponseBody = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionResponseIsError = "N"
                newAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                newAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionRequestDate = Nothing
                newAcCusInvoiceM.EInvoiceGetSubmissionRequestBy = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionRequestBody = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionResponseDate = Nothing
                newAcCusInvoiceM.EInvoiceGetSubmissionResponseBy = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionResponseBody = Nothing
                newAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError = "N"
                newAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount = 0
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                newAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                newAcCusInvoiceM.EInvoiceCancelRequestDate = Nothing
                newAcCusInvoiceM.EInvoiceCancelRequestBy = String.Empty
                newAcCusInvoiceM.EInvoiceCancelRequestBody = String.Empty
                newAcCusInvoiceM.EInvoiceCancelResponseDate = Nothing
                newAcCusInvoiceM.EInvoiceCancelResponseBy = String.Empty
                newAcCusInvoiceM.EInvoiceCancelResponseBody = String.Empty
                newAcCusInvoiceM.EInvoiceCancelResponseIsError = "N"
                newAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                newAcCusInvoiceM.EInvoiceCancelResponseErrorCode = String.Empty
                newAcCusInvoiceM.EInvoiceCancelResponseErrorMessage = String.Empty
                newAcCusInvoiceM.EInvoiceCancelResponseErrorTarget = String.Empty
                newAcCusInvoiceM.EInvoiceCancelResponseErrorDetails = String.Empty
                ' A new document starts with process stamp 0 and no process name, user, dates or
                ' log.
                newAcCusInvoiceM.EInvoiceProcessStamp = 0
                newAcCusInvoiceM.EInvoiceProcessName = String.Empty
                newAcCusInvoiceM.EInvoiceProcessBy = String.Empty
                newAcCusInvoiceM.EInvoiceProcessStartDate = Nothing
                newAcCusInvoiceM.EInvoiceProcessEndDate = Nothing
                newAcCusInvoiceM.EInvoiceProcessLog = String.Empty
                newAcCusInvoiceM.EInvoiceSEPSelfServiceUrl = String.Empty
                newAcCusInvoiceM.EInvoiceMatchType = String.Empty
                newAcCusInvoiceM.EInvoiceMatchDocumentNo = String.Empty
                newAcCusInvoiceM.EInvoiceMatchReferenceNumber = String.Empty

                ' Line numbers start at 1 and follow the row order of the line table, which is the
                ' order of this invoice's rows in the CSV.
                Dim itemNo = 0
                ' The same line table is used for every header row, so with several header rows
                ' the lines would be built once per row. DoSyncData keeps only one header row, so
                ' in practice this loop runs once per call.
                For Each rowD As DataRow In paramCusInvoiceD.Rows
                    itemNo = itemNo + 1
                    ' Read as text before shortening. The shortened value is used both for the
                    ' stock lookup and as the stored AcStockID.
                    Dim AcStockID As String = rowD(colNameItem_ARMS_Code).ToString
                    Dim stockUOMID As String = String.Empty
                    ' Item Description, not Item MCode, becomes ItemRemark1 and, capped at 300
                    ' characters, the e-invoice item description.
                    Dim Remark1 As String = rowD(colNameItem_Description).ToString
                    Dim Quantity As Decimal = 0
                    Dim UnitPrice As Decimal = 0
                    Dim ItemTotalAmount As Decimal = 0
                    Dim discountString As String = rowD(colNameSales_Item_Discount).ToString
                    Dim ItemDiscountAmount As Decimal = 0

                    ' Starts as "N". The gstPercent test below sets it again for each line.
                    Dim isTaxInclusive = "N"
                    Dim supplierMTNInfo As String = String.Empty
                    ' gstPercent stays 0 throughout this method. The branch below therefore always
                    ' sets "N", gstAmount stays 0, and every WithGST field below equals its
                    ' WithoutGST twin.
                    Dim gstPercent As Integer = 0
                    Dim gstAmount As Decimal = 0

                    ' Codes longer than 8 characters lose their last 4 characters before the stock
                    ' lookup, so "ABCD12345678" becomes "ABCD1234". Codes of 8 characters or fewer
                    ' are used whole. A 9-character code therefore keeps only its first 5.
                    If AcStockID.Length > 8 Then
                        Dim right4 = Strings.Right(AcStockID, 4)
                        Dim stockCode = Strings.Left(AcStockID, AcStockID.Length - 4)
                        AcStockID = stockCode
                    End If


                    ' Same parsing as the logging pass in DoSyncData, but with no local Try. A
                    ' non-numeric value throws FormatException, and a number too large for Decimal
                    ' throws OverflowException; both reach this method's Catch and set
                    ' FIsInputError. A blank or DBNull cell is skipped and stays 0.
                    If Not String.IsNullOrEmpty(rowD(colNameItem_Quantity).ToString) Then
                        Quantity = Convert.ToDecimal(rowD(colNameItem_Quantity))
                    End If

                    If Not String.IsNullOrEmpty(rowD(colNameSales_Item_Price).ToString) Then
                        UnitPrice = Convert.ToDecimal(rowD(colNameSales_Item_Price))
                    End If

                    If Not String.IsNullOrEmpty(rowD(colNameSales_Item_Discount).ToString) Then
                        ItemDiscountAmount = Convert.ToDecimal(rowD(colNameSales_Item_Discount))
                    End If

                    If Not String.IsNullOrEmpty(rowD(colNameSales_Item_Total).ToString) Then
                        ItemTotalAmount = Convert.ToDecimal(rowD(colNameSales_Item_Total))
                    End If

                    If gstPercent = 0 Then
                        isTaxInclusive = "N"
                    Else
                        isTaxInclusive = "Y"
                    End If

                    'Get Stock Default UOM ID
                    Dim dtS As DataTable = SmartIntegrationLib.GetStockInfo(AcCompanyID, AcStockID, Me.myDBConnection, Nothing)
                    ' rowS stays Nothing when the lookup returns no table or no rows. The line is
                    ' still built, with an empty UOM and the fallback account and e-invoice codes
                    ' from the Else branch further down.
                    Dim rowS As DataRow = Nothing
                    If Not dtS Is Nothing AndAlso dtS.Rows.Count > 0 Then
                        rowS = dtS.Rows(0)
                        ' Only the first returned row is used, and its AcStockUOMID becomes the
                        ' line's unit of measure.
                        stockUOMID = rowS("AcStockUOMID").ToString
                    End If

                    Dim newDInfo As ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD = New ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD
                    With newDInfo
                        ' A new GUID string is made for each line built, so every line row gets
                        ' its own key.
                        .AcCusInvoiceDID = Guid.NewGuid.ToString
                        .AcCusInvoiceMID = newAcCusInvoiceM.AcCusInvoiceMID
                        ' ItemNo and ItemDisplaySeq are the same counter, so lines display in CSV
                        ' order.
                        .ItemNo = itemNo
                        .ItemDisplaySeq = itemNo
                        .AcCompanyID = AcCompanyID
                        .AcStockID = AcStockID
                        .AcStockUOMID = stockUOMID
                        .ItemUnitPrice = UnitPrice
                        .ItemQuantity = Quantity

                        ' The line gross comes straight from "Sales Item Total", not from quantity
                        ' times price, and the discount is taken off it. A total of 100.00 with a
                        ' discount of 5.00 gives an ItemTotalPrice of 95.00. Quantity and unit
                        ' price are stored but never multiplied.
                        .ItemGrossTotal = ItemTotalAmount

                        ' The discount type column holds the discount amount as text, so 5.00 is
                        ' stored as "5.00".
                        .ItemDiscountType = ItemDiscountAmount.ToString
                        ' The same decimal is kept both as the amount and, as text, in
                        ' ItemDiscountType, so the two never differ.
                        .ItemDiscountAmount = ItemDiscountAmount

                        .ItemTotalPrice = .ItemGrossTotal - .ItemDiscountAmount

                        ' A rate of 1 makes every Local amount equal to its document-currency
                        ' amount.
                        .ItemCurrencyRate = 1
                        .ItemLocalGrossTotal = .ItemGrossTotal * .ItemCurrencyRate
                        .ItemLocalDiscountAmount = .ItemDiscountAmount * .ItemCurrencyRate
                        .ItemLocalTotalPrice = .ItemTotalPrice * .ItemCurrencyRate
                        ' ItemRemark1 keeps the full description. Only EInvoiceItemDescription
                        ' below is capped at 300 characters.
                        .ItemRemark1 = Remark1
                        .ItemRemark2 = String.Empty
                        ' The line is not matched to any other document, so the match type,
                        ' document and item number stay empty or 0.
                        .MatchIsActive = "N"
                        .MatchType = String.Empty
                        .MatchDocumentNo = String.Empty
                        .MatchItemNo = 0
                        .CreateBy = processBy
                        .CreateDate = processDateTime
                        .EditBy = processBy
                        .EditDate = processDateTime
                        .Stamp = 0

                        ' No tax code is set on the line, which agrees with the zero GST percent
                        ' and zero tax amount.
                        .AcTaxID = String.Empty

                        .ItemIsGSTInclusive = isTaxInclusive
                        .ItemIsCapitalGoods = "N"
                        ' Stored as a literal 0 rather than from gstPercent. The value is the
                        ' same, since gstPercent is 0.
                        .ItemGSTPercent = 0

                        ' All three unit price fields equal the CSV price, because no tax is added
                        ' to or taken off it.
                        .ItemUnitPriceInput = .ItemUnitPrice
                        .ItemUnitPriceWithGST = .ItemUnitPrice
                        .ItemUnitPriceWithoutGST = .ItemUnitPrice

                        .ItemGrossTotalWithGST = .ItemGrossTotal
                        .ItemGrossTotalWithoutGST = .ItemGrossTotal

                        .ItemDiscountAmountWithGST = .ItemDiscountAmount
                        .ItemDiscountAmountWithoutGST = .ItemDiscountAmount

                        .ItemTotalPriceWithGST = .ItemTotalPrice
                        .ItemTotalPriceWithoutGST = .ItemTotalPrice

                        ' gstAmount is 0, so both the document-currency and local tax amounts are
                        ' 0 on every line.
                        .ItemGSTAmount = gstAmount
                        .ItemLocalGSTAmount = gstAmount * .ItemCurrencyRate

                        .ItemLocalGrossTotalWithGST = .ItemGrossTotalWithGST * .ItemCurrencyRate
                        .ItemLocalGrossTotalWithoutGST = .ItemGrossTotalWithoutGST * .ItemCurrencyRate

                        .ItemLocalDiscountAmountWithGST = .ItemDiscountAmountWithGST * .ItemCurrencyRate
                        .ItemLocalDiscountAmountWithoutGST = .ItemDiscountAmountWithoutGST * .ItemCurrencyRate

                        .ItemLocalTotalPriceWithGST = .ItemTotalPriceWithGST * .ItemCurrencyRate
                        .ItemLocalTotalPriceWithoutGST = .ItemTotalPriceWithoutGST * .ItemCurrencyRate

                        ' Department and job match the header, which takes them from the same
                        ' company settings. The GST account is filled even though the tax amount
                        ' is 0.
                        .AccountNoGST = SmartCompanySystemSetting.AccountNoGSTOutputControl
                        .AcAccountDepartmentID = SmartCompanySystemSetting.AcAccountDepartmentID
                        .AcAccountJobID = SmartCompanySystemSetting.AcAccountJobID

                        ' Left as Nothing. DoSaveToDatabase writes each of these as DBNull.Value
                        ' through its If pattern.
                        .AcDocumentChannelID = Nothing
                        .AcDocumentChannelStoreID = Nothing
                        .AcDocumentChannelOrderID = Nothing
                        .AcDocumentChannelOrderItemID = Nothing

                        ' Left empty, so DoSaveToDatabase writes the header's salesman into this
                        ' line row. With the header set to "NA" in this method, every line is
                        ' saved with "NA".
                        .AcSalesmanID = String.Empty
                        .AcSalesmanID02 = String.Empty
                        .SalesmanCommissionAmount = 0
                        .SalesmanCommissionAmount02 = 0

                        .AcTariffID = String.Empty
                        .AcDocumentMarketplaceOrderID = String.Empty
                        .AcDocumentMarketplaceChannelName = String.Empty

                        .ItemRemark3 = String.Empty

                        If Not rowS Is Nothing Then
                            ' The stock's own sales account is preferred; a blank value falls back
                            ' to the company's default sales account.
                            If rowS("AccountNoSales").ToString = String.Empty Then
                                .AccountNoItem = SmartCompanySystemSetting.AccountNoSales
                            Else
                                .AccountNoItem = rowS("AccountNoSales").ToString
                            End If

                            ' Barcode, e-invoice classification and tax type come from the stock
                            ' row as text. A NULL column therefore becomes an empty string.
                            .StockBarcode = rowS("StockBarcode").ToString
                            .AcEInvoiceItemClassificationID = rowS("AcEInvoiceItemClassificationID").ToString
                            .AcEInvoiceItemTaxTypeID = rowS("AcEInvoiceItemTaxTypeID").ToString
                        Else

                            ' With no stock row found, the line uses the company's default sales
                            ' account and fixed e-invoice codes.
                            .AccountNoItem = SmartCompanySystemSetting.AccountNoSales
                            .StockBarcode = String.Empty
                            .AcEInvoiceItemClassificationID = "022"
                            .AcEInvoiceItemTaxTypeID = "06"
                        End If

                        ' Capped at 300 characters, so a 350-character description keeps its first
                        ' 300.
                        If .ItemRemark1.Length <= 300 Then
                            .EInvoiceItemDescription = .ItemRemark1 'E-Invoice Item Description
                        Else
                            .EInvoiceItemDescription = .ItemRemark1.Substring(0, 300)  'E-Invoice Item Description
                        End If

                        ' The e-invoice unit price, subtotal and excluding-tax total reuse the
                        ' WithoutGST figures, which equal the plain figures here.
                        .EInvoiceItemUnitPrice = .ItemUnitPriceWithoutGST
                        .EInvoiceItemTaxRate = .ItemGSTPercent

                        .EInvoiceItemTaxAmount = .ItemGSTAmount

                        .EInvoiceItemTaxExemptionDetails = String.Empty
                        .EInvoiceItemAmountExemptedFromTax = 0

                        ' The subtotal is the gross before discount and the excluding-tax total is
                        ' the amount after it: a gross of 100.00 with a discount of 5.00 gives
                        ' 100.00 and 95.00.
                        .EInvoiceItemSubTotal = .ItemGrossTotalWithoutGST

                        .EInvoiceItemTotalExcludingTax = .ItemTotalPriceWithoutGST

                        ' The e-invoice quantity is the CSV quantity with its full decimals, not
                        ' the rounded figure shown in the log.
                        .EInvoiceItemQuantity = .ItemQuantity

                        ' Capped at 5 characters, so a UOM of "PIECES" is sent as "PIECE". An
                        ' empty UOM from an unmatched stock code stays empty.
                        If .AcStockUOMID.Length <= 5 Then
                            .EInvoiceItemMeasurement = .AcStockUOMID
                        Else
                            .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                        End If

                        .EInvoiceItemDiscountRate = 0
                        ' The discount goes to the e-invoice as an amount, with the discount rate
                        ' left at 0.
                        .EInvoiceItemDiscountAmount = .ItemDiscountAmount

                        .EInvoiceItemFeeChargeRate = 0
                        .EInvoiceItemFeeChargeAmount = 0

                        .EInvoiceItemProductTariffCode = String.Empty
                        .AcEInvoiceItemOriginCountryID = String.Empty

                        .AcINCardPointExemptID = String.Empty

                    End With

                    ' Added in CSV order. The header totals below are summed over this list.
                    newAcCusInvoiceDList.Add(newDInfo)

                Next

                With newAcCusInvoiceM
                    ' Header totals are sums over the lines just built. With no lines, each
                    ' Decimal Sum gives 0.
                    .DocumentItemGrossTotal = newAcCusInvoiceDList.Sum(Function(x) x.ItemGrossTotal)
                    ' With the ItemTotalPrice sum on the next line, gross minus discount equals
                    ' the total price: lines of 100.00 less 5.00 and 40.00 less 0 give 140.00,
                    ' 5.00 and 135.00.
                    .DocumentItemDiscountTotal = newAcCusInvoiceDList.Sum(Function(x) x.ItemDiscountAmount)
                    .DocumentItemTotalPrice = newAcCusInvoiceDList.Sum(Function(x) x.ItemTotalPrice)
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    ' Net is the sum of ItemTotalPriceWithGST, which equals ItemTotalPrice here
                    ' because no tax is computed. There is no document discount and no cent
                    ' rounding, so final, local and payable amounts all equal this sum. Lines of
                    ' 95.00 and 40.00 give 135.00 in each. The CSV round-cent columns are not
                    ' applied.
                    .DocumentNetAmount = newAcCusInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = .DocumentNetAmount
                    ' The local totals equal the document-currency totals because every line's
                    ' rate is 1.
                    .DocumentLocalItemTotalPrice = newAcCusInvoiceDList.Sum(Function(x) x.ItemLocalTotalPrice)
                    .DocumentLocalDiscountAmount = 0
                    .DocumentLocalNetAmount = .DocumentNetAmount
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = .DocumentNetAmount

                    ' With no tax, each WithGST sum equals its WithoutGST twin, and both equal the
                    ' plain total of the same kind.
                    .DocumentItemGrossTotalWithGST = newAcCusInvoiceDList.Sum(Function(x) x.ItemGrossTotalWithGST)
                    .DocumentItemGrossTotalWithoutGST = newAcCusInvoiceDList.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                    .DocumentItemDiscountAmountWithGST = newAcCusInvoiceDList.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    .DocumentItemDiscountAmountWithoutGST = newAcCusInvoiceDList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                    .DocumentItemTotalPriceWithGST = newAcCusInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentItemTotalPriceWithoutGST = newAcCusInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                    .DocumentItemGSTAmount = newAcCusInvoiceDList.Sum(Function(x) x.ItemGSTAmount)
                    .DocumentItemLocalGSTAmount = newAcCusInvoiceDList.Sum(Function(x) x.ItemLocalGSTAmount)
                    .DocumentLocalItemGrossTotal = newAcCusInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotal)
                    .DocumentLocalItemGrossTotalWithGST = newAcCusInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    .DocumentLocalItemGrossTotalWithoutGST = newAcCusInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                    .DocumentLocalItemDiscountTotalWithGST = newAcCusInvoiceDList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    .DocumentLocalItemDiscountTotalWithoutGST = newAcCusInvoiceDList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                    ' E-Invoice
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    ' No tax is reported per tax type, so the tax amount and the taxable amount
                    ' per type both stay 0.
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    ' Replaces the Nothing assigned earlier with an empty string for this header.
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0

                    ' Taken from the local figure, which equals the document-currency discount
                    ' total because the rate is 1.
                    .EInvoiceTotalDiscountValue = .DocumentLocalItemDiscountTotalWithoutGST
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceRoundingAmount = 0

                    ' The tax total is the sum of line GST amounts, 0 for every imported invoice
                    ' because each line's gstAmount is 0.
                    .EInvoiceTotalTaxAmount = .DocumentItemGSTAmount
                    ' The e-invoice net amount is the line total after line discounts, with no
                    ' document-level discount taken off.
                    .EInvoiceTotalNetAmount = .DocumentItemTotalPriceWithoutGST
                    ' With DocumentDiscountAmount 0 and no tax, the excluding-tax and
                    ' including-tax totals both equal the line total, 135.00 in the example above.
                    .EInvoiceTotalExcludingTax = .DocumentItemTotalPriceWithoutGST - .DocumentDiscountAmount
                    .EInvoiceTotalIncludingTax = .EInvoiceTotalExcludingTax + .DocumentItemGSTAmount
                    ' Payable equals the final amount, which equals the net amount because there
                    ' is no cent rounding and no document discount.
                    .EInvoiceTotalPayableAmount = .DocumentFinalAmount

                End With

                ' Assigned inside the loop, so with several header rows only the last one reaches
                ' the caller.
                paramAcCusInvoiceM = newAcCusInvoiceM
                paramAcCusInvoiceD = newAcCusInvoiceDList

            Next

            ' Also reached when the header table has no rows. The ByRef outputs then keep the
            ' objects the caller passed in.
            ret = True

        Catch ex As Exception
            ' A date or amount that does not convert fails only the invoice; the caller
            ' stops the run for any other exception.
            FIsInputError = TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            ' Only the message text goes back to the caller. The exception type survives only
            ' through the FIsInputError flag set just above.
            paramError = ex.Message
            ret = False
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Inserts the header and all its lines through data adapters whose INSERT commands come from
    ''' SqlCommandBuilder. On failure it returns False with the message in paramError. The ByRef
    ''' parameters are only read.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusInvoiceM As ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM, ByRef paramMyAcCusInvoiceD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceD), ByRef paramError As String) As Boolean
        ' Stays False unless both inserts have been committed.
        Dim ret As Boolean = False
        Try

            ' WHERE 1 = 2 returns no rows but the full column schema. NewRow below therefore gets
            ' every column of the table with its type, and the command builder can derive an
            ' INSERT covering them.
            Dim sqlCmdM As String = "SELECT * FROM AcCusInvoiceM WHERE 1 = 2"
            ' The line table's schema is read the same way, so NewRow for lines also carries every
            ' AcCusInvoiceD column with its type.
            Dim sqlCmdD As String = "SELECT * FROM AcCusInvoiceD WHERE 1 = 2"

            ' Fill opens a closed connection itself and closes it again when it finishes. It is
            ' opened explicitly for the Updates, which share one transaction.
            Using cn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
                ' Both adapters share one connection. Each command builder derives its commands
                ' from its adapter's single-table SELECT, and the Update calls below use only the
                ' INSERT command.
                Dim dmM As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sqlCmdM, cn)
                Dim cmdM As SqlClient.SqlCommandBuilder = New SqlClient.SqlCommandBuilder(dmM)

                Dim dmD As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(sqlCmdD, cn)
                Dim cmdD As SqlClient.SqlCommandBuilder = New SqlClient.SqlCommandBuilder(dmD)

                Dim dt_AcCusInvoiceM As DataTable = New DataTable("AcCusInvoiceM")
                ' Creates the AcCusInvoiceM columns in the empty DataTable and adds no rows,
                ' because the WHERE clause matches nothing.
                dmM.Fill(dt_AcCusInvoiceM)

                Dim dt_AcCusInvoiceD As DataTable = New DataTable("AcCusInvoiceD")
                dmD.Fill(dt_AcCusInvoiceD)

                '---------------------------------------------------------------------------------------

                Dim newRowM As DataRow
                ' Every column named below must exist in AcCusInvoiceM. An unknown name throws
                ' ArgumentException, and the save returns False before anything is written.
                newRowM = dt_AcCusInvoiceM.NewRow

                'INSERT INTO "AcCusInvoiceM"

                newRowM("AcCusInvoiceMID") = paramMyAcCusInvoiceM.AcCusInvoiceMID
                ' Values are copied from the model one column at a time. Any column of the table
                ' not named here keeps the value NewRow gave it.
                newRowM("AcCustomerID") = paramMyAcCusInvoiceM.AcCustomerID
                newRowM("AcLocationID") = paramMyAcCusInvoiceM.AcLocationID
                ' A plain DateTime goes into the row directly. Only the Nullable dates further
                ' down need the HasValue check.
                newRowM("DocumentDate") = paramMyAcCusInvoiceM.DocumentDate
                ' Defaults to "CASH" and "NA" when the term or salesman is empty, the same values
                ' DoCalculate assigns.
                newRowM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcTermID), "CASH", paramMyAcCusInvoiceM.AcTermID)
                newRowM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID)
                ' Totals are written as DoCalculate left them. Nothing is summed or recomputed in
                ' this method.
                newRowM("DocumentItemGrossTotal") = paramMyAcCusInvoiceM.DocumentItemGrossTotal
                newRowM("DocumentItemDiscountTotal") = paramMyAcCusInvoiceM.DocumentItemDiscountTotal
                newRowM("DocumentItemTotalPrice") = paramMyAcCusInvoiceM.DocumentItemTotalPrice
                newRowM("DocumentDiscountType") = paramMyAcCusInvoiceM.DocumentDiscountType
                newRowM("DocumentDiscountAmount") = paramMyAcCusInvoiceM.DocumentDiscountAmount
                newRowM("DocumentNetAmount") = paramMyAcCusInvoiceM.DocumentNetAmount
                newRowM("DocumentCentBalance") = paramMyAcCusInvoiceM.DocumentCentBalance
                newRowM("DocumentFinalAmount") = paramMyAcCusInvoiceM.DocumentFinalAmount
                ' MYR and rate 1, as DoCalculate set them.
                newRowM("AcCurrencyID") = paramMyAcCusInvoiceM.AcCurrencyID
                newRowM("CurrencyRate") = paramMyAcCusInvoiceM.CurrencyRate
                newRowM("DocumentLocalItemTotalPrice") = paramMyAcCusInvoiceM.DocumentLocalItemTotalPrice
                newRowM("DocumentLocalDiscountAmount") = paramMyAcCusInvoiceM.DocumentLocalDiscountAmount
                newRowM("DocumentLocalNetAmount") = paramMyAcCusInvoiceM.DocumentLocalNetAmount
                newRowM("DocumentLocalCentBalance") = paramMyAcCusInvoiceM.DocumentLocalCentBalance
                newRowM("DocumentLocalFinalAmount") = paramMyAcCusInvoiceM.DocumentLocalFinalAmount
                newRowM("RefDocumentNo") = paramMyAcCusInvoiceM.RefDocumentNo
                newRowM("DocumentRemark") = paramMyAcCusInvoiceM.DocumentRemark
                newRowM("ExtraRemark1") = paramMyAcCusInvoiceM.ExtraRemark1
                newRowM("ExtraRemark2") = paramMyAcCusInvoiceM.ExtraRemark2
                newRowM("ExtraRemark3") = paramMyAcCusInvoiceM.ExtraRemark3
                newRowM("ExtraRemark4") = paramMyAcCusInvoiceM.ExtraRemark4
                newRowM("DocumentNote") = paramMyAcCusInvoiceM.DocumentNote
                ' Written as "N", so an imported invoice is saved as not cancelled.
                newRowM("IsCancel") = paramMyAcCusInvoiceM.IsCancel
                newRowM("DocumentYourReference") = paramMyAcCusInvoiceM.DocumentYourReference
                newRowM("ShipToRemark") = paramMyAcCusInvoiceM.ShipToRemark
                newRowM("ShipToShipVia") = paramMyAcCusInvoiceM.ShipToShipVia
                newRowM("ShipToAddress1") = paramMyAcCusInvoiceM.ShipToAddress1
                newRowM("ShipToAddress2") = paramMyAcCusInvoiceM.ShipToAddress2
                newRowM("ShipToAddress3") = paramMyAcCusInvoiceM.ShipToAddress3
                newRowM("ShipToAddress4") = paramMyAcCusInvoiceM.ShipToAddress4
                newRowM("ShipToPhone1") = paramMyAcCusInvoiceM.ShipToPhone1
                newRowM("ShipToPhone2") = paramMyAcCusInvoiceM.ShipToPhone2
                newRowM("ShipToFax") = paramMyAcCusInvoiceM.ShipToFax
                newRowM("ShipToContact1") = paramMyAcCusInvoiceM.ShipToContact1
                newRowM("ShipToContact2") = paramMyAcCusInvoiceM.ShipToContact2
                newRowM("ShipToAttention") = paramMyAcCusInvoiceM.ShipToAttention
                ' Creator and editor are the same name and time on a new row, as DoCalculate set
                ' them.
                newRowM("CreateBy") = paramMyAcCusInvoiceM.CreateBy
                newRowM("CreateDate") = paramMyAcCusInvoiceM.CreateDate
                newRowM("EditBy") = paramMyAcCusInvoiceM.EditBy
                newRowM("EditDate") = paramMyAcCusInvoiceM.EditDate
                ' Stamp is saved as 0 for the new header.
                newRowM("Stamp") = paramMyAcCusInvoiceM.Stamp
                newRowM("AcCountryID") = paramMyAcCusInvoiceM.AcCountryID
                newRowM("AcCompanyID") = paramMyAcCusInvoiceM.AcCompanyID
                newRowM("IsEnableGST") = paramMyAcCusInvoiceM.IsEnableGST
                newRowM("DocumentItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithGST
                newRowM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithoutGST
                newRowM("DocumentItemDiscountAmountWithGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithGST
                newRowM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                newRowM("DocumentItemTotalPriceWithGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithGST
                newRowM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                newRowM("DocumentItemGSTAmount") = paramMyAcCusInvoiceM.DocumentItemGSTAmount
                newRowM("DocumentItemLocalGSTAmount") = paramMyAcCusInvoiceM.DocumentItemLocalGSTAmount
                newRowM("DocumentLocalItemGrossTotal") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotal
                newRowM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST
                newRowM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                newRowM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST
                newRowM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                ' Trade, discount and tax accounts are the company defaults DoCalculate copied
                ' from the settings.
                newRowM("AccountNoTrade") = paramMyAcCusInvoiceM.AccountNoTrade
                newRowM("AcAccountDepartmentID") = paramMyAcCusInvoiceM.AcAccountDepartmentID
                newRowM("AcAccountJobID") = paramMyAcCusInvoiceM.AcAccountJobID

                newRowM("AccountNoDiscount") = paramMyAcCusInvoiceM.AccountNoDiscount
                newRowM("AccountNoTax") = paramMyAcCusInvoiceM.AccountNoTax
                newRowM("IsDepositTransaction") = paramMyAcCusInvoiceM.IsDepositTransaction
                newRowM("AcCusSalesOrderMID") = paramMyAcCusInvoiceM.AcCusSalesOrderMID
                newRowM("IsRoundCent") = paramMyAcCusInvoiceM.IsRoundCent

                newRowM("ExportDeclarationNumber") = paramMyAcCusInvoiceM.ExportDeclarationNumber
                newRowM("SubCompanyIsImport") = paramMyAcCusInvoiceM.SubCompanyIsImport
                newRowM("SubCompanyActionBy") = paramMyAcCusInvoiceM.SubCompanyActionBy
                ' An unset date is stored as SQL NULL through DBNull.Value. Every optional date
                ' below follows the same pattern.
                If paramMyAcCusInvoiceM.SubCompanyActionDate Is Nothing Then
                    ' DoCalculate sets this date to Nothing, so an imported header always takes
                    ' this branch and saves NULL.
                    newRowM("SubCompanyActionDate") = DBNull.Value
                Else
                    newRowM("SubCompanyActionDate") = paramMyAcCusInvoiceM.SubCompanyActionDate
                End If

                newRowM("IsEnableSVT") = paramMyAcCusInvoiceM.IsEnableSVT
                newRowM("IsEnableSLT") = paramMyAcCusInvoiceM.IsEnableSLT
                newRowM("SSTExemptionCertNumber") = paramMyAcCusInvoiceM.SSTExemptionCertNumber
                newRowM("AcShippingMethodID") = paramMyAcCusInvoiceM.AcShippingMethodID

                ' "Y" or "N", as decided in DoCalculate from the document date.
                newRowM("IsEnableEInvoiceMYS") = paramMyAcCusInvoiceM.IsEnableEInvoiceMYS
                newRowM("AcEInvoiceDocumentFlowID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentFlowID
                newRowM("AcEInvoiceDocumentStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentStatusID
                newRowM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID

                ' DoCalculate sets every e-invoice eligibility, submission, cancel and process
                ' date to Nothing, so on import each of these HasValue checks takes the DBNull
                ' branch and the column is saved as NULL.
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom.HasValue Then
                    newRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    newRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo.HasValue Then
                    newRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    newRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate.HasValue Then
                    newRowM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    newRowM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If

                If Not paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom.HasValue Then
                    newRowM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If

                If Not paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo.HasValue Then
                    newRowM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo
                End If

                If Not paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate.HasValue Then
                    newRowM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If

                If Not paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom.HasValue Then
                    newRowM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo.HasValue Then
                    newRowM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If

                If Not paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom.HasValue Then
                    newRowM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom
                End If

                If Not paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo.HasValue Then
                    newRowM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleCancelDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo
                End If

                newRowM("IsConsolidatedEInvoice") = paramMyAcCusInvoiceM.IsConsolidatedEInvoice
                newRowM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated
                ' The supplier and buyer e-invoice columns below are copied one for one from the
                ' model, with the "NA" defaults for SST and tourism tax already applied in
                ' DoCalculate.
                newRowM("EInvoiceRegName_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegName_Supplier
                newRowM("EInvoiceRegName_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegName_Buyer
                newRowM("EInvoiceRegTIN_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Supplier
                newRowM("EInvoiceRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Supplier
                newRowM("EInvoiceSupplierIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceSupplierIsMalaysian
                newRowM("EInvoiceSupplierRegType") = paramMyAcCusInvoiceM.EInvoiceSupplierRegType
                newRowM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC
                newRowM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                newRowM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN
                newRowM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY
                newRowM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier
                newRowM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                newRowM("EInvoiceRegEmail_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Supplier
                newRowM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                newRowM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
                newRowM("EInvoiceRegTIN_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Buyer
                newRowM("EInvoiceRegNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Buyer
                newRowM("EInvoiceBuyerIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceBuyerIsMalaysian
                newRowM("EInvoiceBuyerRegType") = paramMyAcCusInvoiceM.EInvoiceBuyerRegType
                newRowM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC
                newRowM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                newRowM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN
                newRowM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY
                newRowM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer
                newRowM("EInvoiceRegEmail_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Buyer
                newRowM("EInvoiceAddressLine0_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Supplier
                newRowM("EInvoiceAddressLine1_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Supplier
                newRowM("EInvoiceAddressLine2_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Supplier
                newRowM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier
                newRowM("EInvoiceAddressCityName_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Supplier
                newRowM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier
                newRowM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier
                newRowM("EInvoiceAddressLine0_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Buyer
                newRowM("EInvoiceAddressLine1_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Buyer
                newRowM("EInvoiceAddressLine2_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Buyer
                newRowM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer
                newRowM("EInvoiceAddressCityName_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Buyer
                newRowM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer
                newRowM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer
                newRowM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Supplier
                newRowM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Buyer
                ' Written as read from the e-invoice client when DoCalculate built the header.
                newRowM("EInvoiceVersion") = paramMyAcCusInvoiceM.EInvoiceVersion
                newRowM("AcEInvoiceDocumentTypeID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentTypeID
                ' The e-invoice document number is saved equal to AcCusInvoiceMID, the CSV invoice
                ' number.
                newRowM("EInvoiceDocumentNumber") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber
                newRowM("EInvoiceValidationUUID_Original") = paramMyAcCusInvoiceM.EInvoiceValidationUUID_Original
                newRowM("EInvoiceCancelReason") = paramMyAcCusInvoiceM.EInvoiceCancelReason
                ' Both dates are written directly with no DBNull check. EInvoiceDateTime carries
                ' the time of day the header was built.
                newRowM("EInvoiceDate") = paramMyAcCusInvoiceM.EInvoiceDate
                newRowM("EInvoiceDateTime") = paramMyAcCusInvoiceM.EInvoiceDateTime
                newRowM("EInvoiceIssuerDigitalSignature") = paramMyAcCusInvoiceM.EInvoiceIssuerDigitalSignature
                newRowM("AcEInvoiceCurrencyID") = paramMyAcCusInvoiceM.AcEInvoiceCurrencyID
                newRowM("EInvoiceCurrencyRate") = paramMyAcCusInvoiceM.EInvoiceCurrencyRate
                newRowM("AcEInvoiceBillingFrequencyID") = paramMyAcCusInvoiceM.AcEInvoiceBillingFrequencyID
                ' A billing period is never set on import, so both period dates are saved as NULL.
                If Not paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate.HasValue Then
                    newRowM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    newRowM("EInvoiceBillingPeriodStartDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate.HasValue Then
                    newRowM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    newRowM("EInvoiceBillingPeriodEndDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate
                End If
                newRowM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document
                newRowM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                newRowM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                newRowM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails
                newRowM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                ' The e-invoice totals below are the ones DoCalculate derived from the line sums.
                ' With no tax, excluding-tax and including-tax totals are equal.
                newRowM("EInvoiceTotalExcludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalExcludingTax
                newRowM("EInvoiceTotalIncludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalIncludingTax
                newRowM("EInvoiceTotalNetAmount") = paramMyAcCusInvoiceM.EInvoiceTotalNetAmount
                newRowM("EInvoiceTotalDiscountValue") = paramMyAcCusInvoiceM.EInvoiceTotalDiscountValue
                newRowM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusInvoiceM.EInvoiceTotalFeeChargeAmount
                newRowM("EInvoiceTotalTaxAmount") = paramMyAcCusInvoiceM.EInvoiceTotalTaxAmount
                newRowM("EInvoiceTotalPayableAmount") = paramMyAcCusInvoiceM.EInvoiceTotalPayableAmount
                newRowM("EInvoiceRoundingAmount") = paramMyAcCusInvoiceM.EInvoiceRoundingAmount
                newRowM("AcEInvoicePaymentModeID") = paramMyAcCusInvoiceM.AcEInvoicePaymentModeID
                newRowM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusInvoiceM.EInvoiceSupplierBankAccountNumber
                newRowM("EInvoicePaymentTerms") = paramMyAcCusInvoiceM.EInvoicePaymentTerms
                newRowM("EInvoicePrePaymentAmount") = paramMyAcCusInvoiceM.EInvoicePrePaymentAmount
                ' No prepayment is recorded on import, so these dates are NULL and the amount is
                ' 0.
                If Not paramMyAcCusInvoiceM.EInvoicePrePaymentDate.HasValue Then
                    newRowM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    newRowM("EInvoicePrePaymentDate") = paramMyAcCusInvoiceM.EInvoicePrePaymentDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime.HasValue Then
                    newRowM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    newRowM("EInvoicePrePaymentDateTime") = paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime
                End If
                newRowM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusInvoiceM.EInvoicePrePaymentReferenceNumber
                newRowM("EInvoiceBillReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceBillReferenceNumber
                ' Saved as "N" and "Y", so the blank shipping recipient columns that follow carry
                ' no separate recipient.
                newRowM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable
                newRowM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusInvoiceM.EInvoiceIsBillingSameAsShipping
                newRowM("EInvoiceShippingRecipientName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientName
                newRowM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0
                newRowM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1
                newRowM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2
                newRowM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                newRowM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName
                newRowM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                newRowM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                newRowM("EInvoiceShippingRecipientTIN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientTIN
                newRowM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber
                newRowM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian
                newRowM("EInvoiceShippingRecipientRegType") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegType
                newRowM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                newRowM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                newRowM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                newRowM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
                newRowM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber
                newRowM("EInvoiceIncoterms") = paramMyAcCusInvoiceM.EInvoiceIncoterms
                newRowM("EInvoiceFreeTradeAgreement") = paramMyAcCusInvoiceM.EInvoiceFreeTradeAgreement
                newRowM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                newRowM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                ' Additional discount, additional fee and other charges are all 0 or off for
                ' imported invoices.
                newRowM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalDiscountAmount
                newRowM("EInvoiceAdditionalFeeAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalFeeAmount
                newRowM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusInvoiceM.EInvoiceOtherChargesIsEnabled
                newRowM("EInvoiceOtherChargesAmount") = paramMyAcCusInvoiceM.EInvoiceOtherChargesAmount
                newRowM("EInvoiceOtherChargesReason") = paramMyAcCusInvoiceM.EInvoiceOtherChargesReason
                newRowM("EInvoiceSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionUUID
                newRowM("EInvoiceValidationUUID") = paramMyAcCusInvoiceM.EInvoiceValidationUUID
                ' Validation has not happened for a new invoice, so both validation dates are
                ' saved as NULL.
                If Not paramMyAcCusInvoiceM.EInvoiceValidationDateTime.HasValue Then
                    newRowM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    newRowM("EInvoiceValidationDateTime") = paramMyAcCusInvoiceM.EInvoiceValidationDateTime
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceValidationDate.HasValue Then
                    newRowM("EInvoiceValidationDate") = DBNull.Value
                Else
                    newRowM("EInvoiceValidationDate") = paramMyAcCusInvoiceM.EInvoiceValidationDate
                End If
                newRowM("EInvoiceValidationLink") = paramMyAcCusInvoiceM.EInvoiceValidationLink
                newRowM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentUUID
                newRowM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                ' Saved as "N" with empty rejection details, so a new invoice is not marked as
                ' rejected.
                newRowM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected
                newRowM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                newRowM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                newRowM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                newRowM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                ' Submission request and response dates are NULL because nothing has been sent
                ' yet.
                If Not paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate.HasValue Then
                    newRowM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    newRowM("EInvoiceSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate
                End If
                newRowM("EInvoiceSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBy
                newRowM("EInvoiceSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate.HasValue Then
                    newRowM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    newRowM("EInvoiceSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate
                End If
                newRowM("EInvoiceSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBy
                newRowM("EInvoiceSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBody
                newRowM("EInvoiceSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseIsError
                newRowM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                newRowM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode
                newRowM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage
                newRowM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget
                newRowM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails
                ' The get-submission request and response dates are NULL for the same reason.
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate.HasValue Then
                    newRowM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                newRowM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBy
                newRowM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate.HasValue Then
                    newRowM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                newRowM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBy
                newRowM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBody
                newRowM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError
                newRowM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                newRowM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                newRowM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                newRowM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                newRowM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
                newRowM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                ' A document count of 0 and empty output fields, since no submission result exists
                ' yet.
                newRowM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived.HasValue Then
                    newRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                newRowM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                newRowM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                newRowM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                newRowM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                newRowM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                newRowM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                newRowM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                newRowM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                newRowM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                newRowM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                newRowM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                ' The issued, received and validated output dates are all NULL on import.
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued.HasValue Then
                    newRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived.HasValue Then
                    newRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated.HasValue Then
                    newRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                newRowM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                newRowM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                newRowM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                newRowM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                newRowM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime.HasValue Then
                    newRowM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime.HasValue Then
                    newRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                newRowM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                newRowM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                ' Cancel request and response dates are NULL, and the cancel error flag below is
                ' "N".
                If Not paramMyAcCusInvoiceM.EInvoiceCancelRequestDate.HasValue Then
                    newRowM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    newRowM("EInvoiceCancelRequestDate") = paramMyAcCusInvoiceM.EInvoiceCancelRequestDate
                End If
                newRowM("EInvoiceCancelRequestBy") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBy
                newRowM("EInvoiceCancelRequestBody") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBody
                If Not paramMyAcCusInvoiceM.EInvoiceCancelResponseDate.HasValue Then
                    newRowM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    newRowM("EInvoiceCancelResponseDate") = paramMyAcCusInvoiceM.EInvoiceCancelResponseDate
                End If
                newRowM("EInvoiceCancelResponseBy") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBy
                newRowM("EInvoiceCancelResponseBody") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBody
                newRowM("EInvoiceCancelResponseIsError") = paramMyAcCusInvoiceM.EInvoiceCancelResponseIsError
                newRowM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                newRowM("EInvoiceCancelResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorCode
                newRowM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorMessage
                newRowM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorTarget
                newRowM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorDetails
                ' The process stamp is saved as 0 with an empty process name and user.
                newRowM("EInvoiceProcessStamp") = paramMyAcCusInvoiceM.EInvoiceProcessStamp
                newRowM("EInvoiceProcessName") = paramMyAcCusInvoiceM.EInvoiceProcessName
                newRowM("EInvoiceProcessBy") = paramMyAcCusInvoiceM.EInvoiceProcessBy
                If Not paramMyAcCusInvoiceM.EInvoiceProcessStartDate.HasValue Then
                    newRowM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    newRowM("EInvoiceProcessStartDate") = paramMyAcCusInvoiceM.EInvoiceProcessStartDate
                End If
                If Not paramMyAcCusInvoiceM.EInvoiceProcessEndDate.HasValue Then
                    newRowM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    newRowM("EInvoiceProcessEndDate") = paramMyAcCusInvoiceM.EInvoiceProcessEndDate
                End If
                ' These last header columns are written as empty strings from DoCalculate.
                newRowM("EInvoiceProcessLog") = paramMyAcCusInvoiceM.EInvoiceProcessLog
                newRowM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusInvoiceM.EInvoiceSEPSelfServiceUrl
                newRowM("EInvoiceMatchType") = paramMyAcCusInvoiceM.EInvoiceMatchType
                newRowM("EInvoiceMatchDocumentNo") = paramMyAcCusInvoiceM.EInvoiceMatchDocumentNo
                newRowM("EInvoiceMatchReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceMatchReferenceNumber

                ' Rows.Add gives the row the Added state. That state is what makes Update send it
                ' through the INSERT command below.
                dt_AcCusInvoiceM.Rows.Add(newRowM)

                '---------------------------------------------------------------------------------------
                'INSERT INTO "AcCusInvoiceD"
                For Each NewAcCusInvoiceD In paramMyAcCusInvoiceD
                    ' One AcCusInvoiceD row is built for each line in the list, in list order.
                    Dim myDRow As DataRow
                    ' Same rule for AcCusInvoiceD: an unknown column name throws before either
                    ' Update runs.
                    myDRow = dt_AcCusInvoiceD.NewRow

                    ' Each line row carries its own GUID key and the header's AcCusInvoiceMID,
                    ' linking it to the header inserted in the same transaction.
                    myDRow("AcCusInvoiceDID") = NewAcCusInvoiceD.AcCusInvoiceDID
                    myDRow("AcCusInvoiceMID") = NewAcCusInvoiceD.AcCusInvoiceMID
                    myDRow("ItemNo") = NewAcCusInvoiceD.ItemNo
                    myDRow("ItemDisplaySeq") = NewAcCusInvoiceD.ItemDisplaySeq
                    myDRow("AcCompanyID") = NewAcCusInvoiceD.AcCompanyID
                    myDRow("AcStockID") = NewAcCusInvoiceD.AcStockID
                    myDRow("AcStockUOMID") = NewAcCusInvoiceD.AcStockUOMID
                    myDRow("ItemUnitPrice") = NewAcCusInvoiceD.ItemUnitPrice
                    myDRow("ItemQuantity") = NewAcCusInvoiceD.ItemQuantity
                    myDRow("ItemGrossTotal") = NewAcCusInvoiceD.ItemGrossTotal
                    ' Fields that may be Nothing are written as DBNull.Value. The same If pattern
                    ' repeats below for the optional text and date fields of the line.
                    myDRow("ItemDiscountType") = If(NewAcCusInvoiceD.ItemDiscountType Is Nothing, DBNull.Value, NewAcCusInvoiceD.ItemDiscountType)
                    myDRow("ItemDiscountAmount") = NewAcCusInvoiceD.ItemDiscountAmount
                    myDRow("ItemTotalPrice") = NewAcCusInvoiceD.ItemTotalPrice
                    myDRow("ItemCurrencyRate") = NewAcCusInvoiceD.ItemCurrencyRate
                    myDRow("ItemLocalGrossTotal") = NewAcCusInvoiceD.ItemLocalGrossTotal
                    myDRow("ItemLocalDiscountAmount") = NewAcCusInvoiceD.ItemLocalDiscountAmount
                    myDRow("ItemLocalTotalPrice") = NewAcCusInvoiceD.ItemLocalTotalPrice
                    myDRow("ItemRemark1") = If(NewAcCusInvoiceD.ItemRemark1 Is Nothing, DBNull.Value, NewAcCusInvoiceD.ItemRemark1)
                    myDRow("ItemRemark2") = If(NewAcCusInvoiceD.ItemRemark2 Is Nothing, DBNull.Value, NewAcCusInvoiceD.ItemRemark2)
                    ' Saved as "N", as DoCalculate set it, so the line is not matched to another
                    ' document.
                    myDRow("MatchIsActive") = NewAcCusInvoiceD.MatchIsActive
                    myDRow("MatchType") = If(NewAcCusInvoiceD.MatchType Is Nothing, DBNull.Value, NewAcCusInvoiceD.MatchType)
                    myDRow("MatchDocumentNo") = If(NewAcCusInvoiceD.MatchDocumentNo Is Nothing, DBNull.Value, NewAcCusInvoiceD.MatchDocumentNo)
                    myDRow("MatchItemNo") = NewAcCusInvoiceD.MatchItemNo
                    myDRow("CreateBy") = If(NewAcCusInvoiceD.CreateBy Is Nothing, DBNull.Value, NewAcCusInvoiceD.CreateBy)
                    ' CreateDate and EditDate use the same Nothing check. DoCalculate always sets
                    ' them, so the actual time is saved.
                    myDRow("CreateDate") = If(NewAcCusInvoiceD.CreateDate Is Nothing, DBNull.Value, NewAcCusInvoiceD.CreateDate)
                    myDRow("EditBy") = If(NewAcCusInvoiceD.EditBy Is Nothing, DBNull.Value, NewAcCusInvoiceD.EditBy)
                    myDRow("EditDate") = If(NewAcCusInvoiceD.EditDate Is Nothing, DBNull.Value, NewAcCusInvoiceD.EditDate)
                    myDRow("Stamp") = NewAcCusInvoiceD.Stamp
                    myDRow("AcTaxID") = If(NewAcCusInvoiceD.AcTaxID Is Nothing, DBNull.Value, NewAcCusInvoiceD.AcTaxID)
                    ' Saved as "N" and "N": not tax inclusive and not capital goods.
                    myDRow("ItemIsGSTInclusive") = NewAcCusInvoiceD.ItemIsGSTInclusive
                    myDRow("ItemIsCapitalGoods") = NewAcCusInvoiceD.ItemIsCapitalGoods
                    myDRow("ItemGSTPercent") = NewAcCusInvoiceD.ItemGSTPercent
                    myDRow("ItemUnitPriceInput") = NewAcCusInvoiceD.ItemUnitPriceInput
                    myDRow("ItemUnitPriceWithGST") = NewAcCusInvoiceD.ItemUnitPriceWithGST
                    myDRow("ItemUnitPriceWithoutGST") = NewAcCusInvoiceD.ItemUnitPriceWithoutGST
                    myDRow("ItemGrossTotalWithGST") = NewAcCusInvoiceD.ItemGrossTotalWithGST
                    myDRow("ItemGrossTotalWithoutGST") = NewAcCusInvoiceD.ItemGrossTotalWithoutGST
                    myDRow("ItemDiscountAmountWithGST") = NewAcCusInvoiceD.ItemDiscountAmountWithGST
                    myDRow("ItemDiscountAmountWithoutGST") = NewAcCusInvoiceD.ItemDiscountAmountWithoutGST
                    myDRow("ItemTotalPriceWithGST") = NewAcCusInvoiceD.ItemTotalPriceWithGST
                    myDRow("ItemTotalPriceWithoutGST") = NewAcCusInvoiceD.ItemTotalPriceWithoutGST
                    myDRow("ItemGSTAmount") = NewAcCusInvoiceD.ItemGSTAmount
                    myDRow("ItemLocalGSTAmount") = NewAcCusInvoiceD.ItemLocalGSTAmount
                    myDRow("ItemLocalGrossTotalWithGST") = NewAcCusInvoiceD.ItemLocalGrossTotalWithGST
                    myDRow("ItemLocalGrossTotalWithoutGST") = NewAcCusInvoiceD.ItemLocalGrossTotalWithoutGST
                    myDRow("ItemLocalDiscountAmountWithGST") = NewAcCusInvoiceD.ItemLocalDiscountAmountWithGST
                    myDRow("ItemLocalDiscountAmountWithoutGST") = NewAcCusInvoiceD.ItemLocalDiscountAmountWithoutGST
                    myDRow("ItemLocalTotalPriceWithGST") = NewAcCusInvoiceD.ItemLocalTotalPriceWithGST
                    myDRow("ItemLocalTotalPriceWithoutGST") = NewAcCusInvoiceD.ItemLocalTotalPriceWithoutGST
                    ' Either the stock's own sales account or the company default, as chosen in
                    ' DoCalculate.
                    myDRow("AccountNoItem") = NewAcCusInvoiceD.AccountNoItem
                    myDRow("AccountNoGST") = NewAcCusInvoiceD.AccountNoGST
                    myDRow("AcAccountDepartmentID") = NewAcCusInvoiceD.AcAccountDepartmentID
                    myDRow("AcAccountJobID") = NewAcCusInvoiceD.AcAccountJobID
                    myDRow("AcDocumentChannelID") = If(NewAcCusInvoiceD.AcDocumentChannelID Is Nothing, DBNull.Value, NewAcCusInvoiceD.AcDocumentChannelID)
                    myDRow("AcDocumentChannelStoreID") = If(NewAcCusInvoiceD.AcDocumentChannelStoreID Is Nothing, DBNull.Value, NewAcCusInvoiceD.AcDocumentChannelStoreID)
                    myDRow("AcDocumentChannelOrderID") = If(NewAcCusInvoiceD.AcDocumentChannelOrderID Is Nothing, DBNull.Value, NewAcCusInvoiceD.AcDocumentChannelOrderID)
                    myDRow("AcDocumentChannelOrderItemID") = If(NewAcCusInvoiceD.AcDocumentChannelOrderItemID Is Nothing, DBNull.Value, NewAcCusInvoiceD.AcDocumentChannelOrderItemID)
                    ' A line without its own salesman takes the header's, and gets "NA" when the
                    ' header has none either.
                    myDRow("AcSalesmanID") = If(String.IsNullOrEmpty(NewAcCusInvoiceD.AcSalesmanID), If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID), NewAcCusInvoiceD.AcSalesmanID)
                    ' AcSalesmanID02 is empty from DoCalculate, not Nothing, so an empty string is
                    ' saved rather than NULL.
                    myDRow("AcSalesmanID02") = If(NewAcCusInvoiceD.AcSalesmanID02 Is Nothing, DBNull.Value, NewAcCusInvoiceD.AcSalesmanID02)
                    myDRow("SalesmanCommissionAmount") = NewAcCusInvoiceD.SalesmanCommissionAmount
                    myDRow("SalesmanCommissionAmount02") = NewAcCusInvoiceD.SalesmanCommissionAmount02
                    myDRow("AcTariffID") = If(NewAcCusInvoiceD.AcTariffID Is Nothing, DBNull.Value, NewAcCusInvoiceD.AcTariffID)
                    myDRow("AcDocumentMarketplaceOrderID") = If(NewAcCusInvoiceD.AcDocumentMarketplaceOrderID Is Nothing, DBNull.Value, NewAcCusInvoiceD.AcDocumentMarketplaceOrderID)
                    myDRow("AcDocumentMarketplaceChannelName") = If(NewAcCusInvoiceD.AcDocumentMarketplaceChannelName Is Nothing, DBNull.Value, NewAcCusInvoiceD.AcDocumentMarketplaceChannelName)
                    myDRow("StockBarcode") = If(NewAcCusInvoiceD.StockBarcode Is Nothing, DBNull.Value, NewAcCusInvoiceD.StockBarcode)
                    myDRow("ItemRemark3") = If(NewAcCusInvoiceD.ItemRemark3 Is Nothing, DBNull.Value, NewAcCusInvoiceD.ItemRemark3)
                    myDRow("AcEInvoiceItemClassificationID") = If(NewAcCusInvoiceD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, NewAcCusInvoiceD.AcEInvoiceItemClassificationID)
                    ' Written directly; DoCalculate always sets it to the description, capped at
                    ' 300 characters.
                    myDRow("EInvoiceItemDescription") = NewAcCusInvoiceD.EInvoiceItemDescription
                    myDRow("EInvoiceItemUnitPrice") = NewAcCusInvoiceD.EInvoiceItemUnitPrice
                    myDRow("AcEInvoiceItemTaxTypeID") = NewAcCusInvoiceD.AcEInvoiceItemTaxTypeID
                    myDRow("EInvoiceItemTaxRate") = NewAcCusInvoiceD.EInvoiceItemTaxRate
                    myDRow("EInvoiceItemTaxAmount") = NewAcCusInvoiceD.EInvoiceItemTaxAmount
                    myDRow("EInvoiceItemTaxExemptionDetails") = If(NewAcCusInvoiceD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, NewAcCusInvoiceD.EInvoiceItemTaxExemptionDetails)
                    myDRow("EInvoiceItemAmountExemptedFromTax") = NewAcCusInvoiceD.EInvoiceItemAmountExemptedFromTax
                    myDRow("EInvoiceItemSubTotal") = NewAcCusInvoiceD.EInvoiceItemSubTotal
                    myDRow("EInvoiceItemTotalExcludingTax") = NewAcCusInvoiceD.EInvoiceItemTotalExcludingTax
                    myDRow("EInvoiceItemQuantity") = NewAcCusInvoiceD.EInvoiceItemQuantity
                    ' The unit of measure, capped at 5 characters in DoCalculate, or empty when no
                    ' stock row was found.
                    myDRow("EInvoiceItemMeasurement") = If(NewAcCusInvoiceD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, NewAcCusInvoiceD.EInvoiceItemMeasurement)
                    myDRow("EInvoiceItemDiscountRate") = NewAcCusInvoiceD.EInvoiceItemDiscountRate
                    myDRow("EInvoiceItemDiscountAmount") = NewAcCusInvoiceD.EInvoiceItemDiscountAmount
                    myDRow("EInvoiceItemFeeChargeRate") = NewAcCusInvoiceD.EInvoiceItemFeeChargeRate
                    myDRow("EInvoiceItemFeeChargeAmount") = NewAcCusInvoiceD.EInvoiceItemFeeChargeAmount
                    myDRow("EInvoiceItemProductTariffCode") = If(NewAcCusInvoiceD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, NewAcCusInvoiceD.EInvoiceItemProductTariffCode)
                    myDRow("AcEInvoiceItemOriginCountryID") = If(NewAcCusInvoiceD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, NewAcCusInvoiceD.AcEInvoiceItemOriginCountryID)
                    myDRow("AcINCardPointExemptID") = If(NewAcCusInvoiceD.AcINCardPointExemptID Is Nothing, DBNull.Value, NewAcCusInvoiceD.AcINCardPointExemptID)

                    ' Added in list order, so Update inserts the lines in ItemNo order.
                    dt_AcCusInvoiceD.Rows.Add(myDRow)

                Next

                ' The header row is written before its lines. The two Update calls share one
                ' transaction, so a failure while inserting lines leaves no header row in place.
                dmM.InsertCommand = cmdM.GetInsertCommand()
                ' Both INSERT commands are fetched from the builders and then given the
                ' transaction explicitly. SqlClient refuses to run a command without that
                ' transaction while its connection has a local transaction pending.
                dmD.InsertCommand = cmdD.GetInsertCommand()
                ' Opened explicitly so the transaction can begin. Update then uses the open
                ' connection and leaves it open.
                cn.Open()
                Using myTrans As SqlClient.SqlTransaction = cn.BeginTransaction()
                    dmM.InsertCommand.Transaction = myTrans
                    dmD.InsertCommand.Transaction = myTrans
                    ' Update sends one INSERT for each Added row: one for the header, then, on the
                    ' next line, one for each invoice line.
                    dmM.Update(dt_AcCusInvoiceM)
                    dmD.Update(dt_AcCusInvoiceD)
                    ' Commit runs only after both Updates. An exception skips it, and disposing
                    ' the uncommitted transaction at End Using rolls back every insert.
                    myTrans.Commit()
                End Using

            End Using


            ' Reached only after the commit, so True means the header and all its lines are
            ' stored.
            ret = True
        Catch ex As Exception
            ' Only the message is returned. The caller wraps it in a new exception that ends the
            ' run.
            paramError = ex.Message
            ret = False
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Posts one saved invoice by running pfPostCusInvoiceEInvoice with its AcCusInvoiceMID.
    ''' Returns False with the message in paramError when the procedure raises an error or the
    ''' command times out.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusInvoiceM As ValbeRo.EldeNix.DynaMod.Models.AcCusInvoiceM, ByRef paramError As String) As Boolean
        ' Stays False unless the procedure call finishes without an exception.
        Dim ret As Boolean = False

        Try

            Using cn As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
                ' Opened on a new connection. The save has already committed, so the procedure
                ' runs on its own, outside that transaction.
                cn.Open()

                ' The stored procedure is called through a text EXEC statement with one named
                ' parameter, which is why CommandType stays Text.
                Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("EXEC pfPostCusInvoiceEInvoice @AcCusInvoiceMID", cn)
                cmd.CommandType = CommandType.Text
                ' 600 seconds is ten minutes, against the 30-second default of SqlCommand.
                cmd.CommandTimeout = 600 '(IN SECONDS)

                ' SqlClient adds the "@" prefix to a parameter name that lacks one, so this binds
                ' to @AcCusInvoiceMID in the command text. AddWithValue infers the type from the
                ' String value, giving nvarchar.
                cmd.Parameters.AddWithValue("AcCusInvoiceMID", paramMyAcCusInvoiceM.AcCusInvoiceMID)


                ' The count returned by ExecuteNonQuery is not checked. Success means only that
                ' the procedure ran without raising an error.
                cmd.ExecuteNonQuery()

                ' End Using would close the connection as well. It also releases the connection
                ' when ExecuteNonQuery throws and this line is skipped.
                cn.Close()

            End Using


            ' Reached only when the procedure finished, so True means the posting call completed.
            ret = True
        Catch ex As Exception
            paramError = ex.Message
            ret = False
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Clears FExpectedColumnList and adds the sixteen required headers, after setting
    ''' colNameBranch_ID back to "Branch ID".
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        'CSV Excel Columns
        colNameBranch_ID = "Branch ID"
        ' Cleared before adding, so calling this on every run does not pile up duplicate headers.
        FExpectedColumnList.Clear()
        With FExpectedColumnList
            ' Added after the reset above, so the list always holds "Branch ID", the one name
            ' IsValidExcelColumns treats specially.
            .Add(colNameBranch_ID)
            .Add(colNameInvoice_Date)
            .Add(colNameInvoice_Number)
            .Add(colNameInvoice_Customer_ID)
            .Add(colNameInvoice_Amount)
            .Add(colNameInvoice_Discount)
            .Add(colNameInvoice_Amount_after_Discount)
            .Add(colNameInvoice_Round_Cent)
            .Add(colNameInvoice_Amount_After_Round_Cent)

            ' The seven line headers follow the nine header ones. All sixteen are required,
            ' including header amounts that DoCalculate never reads.
            .Add(colNameItem_ARMS_Code)
            .Add(colNameItem_MCode)
            .Add(colNameItem_Description)
            .Add(colNameItem_Quantity)
            .Add(colNameSales_Item_Price)
            .Add(colNameSales_Item_Discount)
            .Add(colNameSales_Item_Total)
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every expected header is present in the first table. Missing names
    ''' are appended to paramColumnsNotFound, which must be a list supplied by the caller. Any
    ''' exception, including one from a Nothing list, returns False.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        ' Stays False if an exception occurs at any point in the checks.
        Dim ret As Boolean = False
        Try
            ' Counts absent headers. The result depends only on whether this count is zero.
            Dim ColNotFound As Integer = 0
            ' Each file starts from the default branch column name.
            colNameBranch_ID = "Branch ID"
            ' Checks headers in list order. For example, a file with "Branch Code" instead of
            ' "Branch ID" and no "Invoice Discount" column returns False with only "Invoice
            ' Discount" added, and colNameBranch_ID stays "Branch Code".
            For Each strColname As String In FExpectedColumnList
                ' IndexOf returns -1 for an absent column, so this test is True only when the
                ' header is missing.
                If dsExcelImported.Tables(0).Columns.IndexOf(strColname) < 0 Then
                    ' A file without "Branch ID" is still accepted when it has "Branch Code". The
                    ' field is switched before the second lookup, so that lookup and all later
                    ' reads for this file use the new header. "Branch ID" is reported as not found only when
                    ' neither header is present.
                    If strColname = "Branch ID" Then
                        colNameBranch_ID = "Branch Code"
                        ' Checked against the switched name. The field keeps "Branch Code" even
                        ' when that header is missing too, until the next reset.
                        If dsExcelImported.Tables(0).Columns.IndexOf(colNameBranch_ID) = -1 Then
                            ColNotFound = ColNotFound + 1
                            paramColumnsNotFound.Add(strColname)
                            Continue For
                        End If
                    Else
                        ColNotFound = ColNotFound + 1
                        paramColumnsNotFound.Add(strColname)
                        Continue For
                    End If
                End If
            Next

            ' Any absent header, including a branch header missing under both names, makes the
            ' result False.
            If ColNotFound = 0 Then
                ret = True
            Else
                ret = False
            End If

        Catch ex As Exception
            ' A DataSet with no tables makes Tables(0) throw, which lands here and returns False
            ' with an empty or partly filled list.
            ret = False
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Returns the PaymentType of the matching AcPayment row, taking the last one if several match.
    ''' Returns an empty string when none match or the query fails, including when the value is
    ''' NULL.
    ''' </summary>
    Private Function GetPaymentType(ByVal paramAcPaymentCode As String, ByVal paramAcDbConnection As AcDBConnection) As String
        ' Empty until a matching row is read, so no row gives an empty string.
        Dim ret As String = String.Empty
        ' Opens its own connection from the AcDBConnection passed in, not from the task's fields.
        Using cn As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                ' Opened inside the Try, so a connection failure also gives an empty string.
                cn.Open()

                Dim sqlCmd As SymeTra = New SymeTra("SELECT PaymentType FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                sqlCmd.SetParameter("AcPaymentCode", paramAcPaymentCode, True)
                ' The code is passed as a parameter placeholder, not pasted into the query text.
                Dim dt As DataTable = sqlCmd.ExecuteDataTable(cn)

                For Each r As DataRow In dt.Rows
                    ret = r("PaymentType")
                Next

                ' End Using closes the connection as well when an exception skips this line.
                cn.Close()

            Catch ex As Exception
                ret = String.Empty
            End Try
        End Using

        Return ret
    End Function

    ''' <summary>
    ''' Returns an empty AcPayment, not Nothing, when no row matches, and Nothing when the query
    ''' fails, so callers have to tell these apart. Every field is read with ToString, so a NULL
    ''' column becomes an empty string.
    ''' </summary>
    Private Function GetAcPayment(ByVal paramAcPaymentCode As String, ByVal paramAcDbConnection As AcDBConnection) As ValbeRo.EldeNix.DynaMod.Models.AcPayment
        ' Created before the query and filled in place. With several matching rows, the last row's
        ' values remain in this object.
        Dim ret As ValbeRo.EldeNix.DynaMod.Models.AcPayment = New ValbeRo.EldeNix.DynaMod.Models.AcPayment
        Using cn As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                ' Opened inside the Try, so a connection failure returns Nothing, the same as a
                ' failing query.
                cn.Open()

                ' Reads four columns for the given code, each of which is copied into the returned
                ' object.
                Dim sqlCmd As SymeTra = New SymeTra("SELECT AcPaymentCode, AcPaymentDesc, PaymentType, IsExcludeEInvoiceAmount FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                sqlCmd.SetParameter("AcPaymentCode", paramAcPaymentCode, True)
                Dim dt As DataTable = sqlCmd.ExecuteDataTable(cn)

                For Each r As DataRow In dt.Rows
                    ret.AcPaymentCode = r("AcPaymentCode").ToString
                    ret.AcPaymentDesc = r("AcPaymentDesc").ToString
                    ret.PaymentType = r("PaymentType").ToString
                    ' The exclusion flag is read as text, like the other three fields.
                    ret.IsExcludeEInvoiceAmount = r("IsExcludeEInvoiceAmount").ToString
                Next

                cn.Close()

            Catch ex As Exception
                ' Discards the object even if some fields were already filled, so a failure part
                ' way through still returns Nothing.
                ret = Nothing
            End Try
        End Using

        Return ret
    End Function
End Class
