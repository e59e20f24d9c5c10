' Imports debit notes from spreadsheet files found in the task's import folder. Each matching file
' is read, its columns and customers are checked, and its rows are grouped by debit note number
' into one header and a set of lines per note. DoSyncData drives the run. For each note number not
' yet stored, it calls DoCalculate to build the AcCusDebitNoteM and AcCusDebitNoteD objects, then
' DoSaveToDatabase to insert them in one transaction, then DoPostingTransaction to run the posting
' procedure, always in that order. Files that pass are moved to a Processed subfolder, and files
' rejected by the checks go to an Error subfolder. The fields _AcLocationID, myConnection and
' FExpectedColumnList are set at the start of each run and read by the private helpers.
Imports DevExpress.Office.Utils
Imports System.Globalization
Imports System.Text
Imports System.Data.SqlClient
Imports ValbeRo.EldeNix.DynaMod.Models

''' <summary>
''' Import task for customer debit notes. The constructor gives it its task ID, and the DoSyncData
''' override does the file work. The private helpers below are called only from DoSyncData, and in a
''' fixed order for each note: calculate, save, then post.
''' </summary>
Public Class SmartIntegrationTaskRun_EVVALOR_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Connection built from the task's connection string at the start of each DoSyncData run. It
    ''' is passed, still closed, to the company settings, to the AcCustomer loads in DoCalculate and
    ''' to the location lookup query. DoSaveToDatabase and DoPostingTransaction each declare a local
    ''' connection with the same name, and that local hides this field inside them.
    ''' </summary>
    Dim myConnection As New SqlConnection

    ''' <summary>
    ''' Location stamped on every note header built in the run. It comes from the company setting at
    ''' the start of DoSyncData or, when that is empty, from the first AcLocation row of the
    ''' company. If the resulting ID is not a known location, the run stops before any file is read.
    ''' </summary>
    Dim _AcLocationID As String = ""

    ''' <summary>
    ''' Names of the columns every file must contain. DoInit_ExpectedColumnList fills it and
    ''' IsValidExcelColumns checks against it. The customer column is kept out of this list because
    ''' a file may leave it out.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Header texts of the spreadsheet columns. They are compared with the imported column names
    ''' after those names are trimmed of spaces. This customer column is optional. When a file has
    ''' no such column, every note from that file is booked to the CASH customer.
    ''' </summary>
    Private colNameDocCardID As String = "Customer ID"
    ''' <summary>
    ''' Read in DoCalculate with Date.ParseExact in day-first order. The day and month may have one
    ''' or two digits, and the year must have four.
    ''' </summary>
    Private colNameDocDate As String = "Debit Note Date"
    ''' <summary>
    ''' Key for grouping rows: all rows with the same value here form one debit note. The value
    ''' becomes both the note ID and its e-invoice document number, and it is checked against
    ''' existing notes before anything is built.
    ''' </summary>
    Private colNameDocNumber As String = "Number"
    ''' <summary>
    ''' Each spreadsheet row becomes one note line. This text becomes the line's first remark and,
    ''' cut to 300 characters, its e-invoice description.
    ''' </summary>
    Private colNameDocItemRemark As String = "Invoice Content"
    ''' <summary>
    ''' Each of the three amount columns is read as text, stripped of spaces and hyphens and parsed
    ''' with NumberStyles.Currency in the invariant culture. An empty cell counts as 0.
    ''' </summary>
    Private colNameDocItemDebitAmountExcludingTax As String = "DN Amount(Exclude Tax)"
    Private colNameDocItemDebitAmountTax As String = "Tax Amount"
    ''' <summary>
    ''' Stored as the line's with-tax price exactly as given. It is not checked against the
    ''' exclude-tax amount plus the tax amount.
    ''' </summary>
    Private colNameDocItemDebitAmountIncludingTax As String = "DN Amount (Include Tax)"
    ''' <summary>
    ''' Used as the buyer's registration name only when the buyer details are not taken from a
    ''' customer record, that is, when the file has no customer column or the customer is CASH.
    ''' </summary>
    Private colNameDocEinvoiceRegNameBuyer As String = "Company to Receive Debit Note"
    ''' <summary>
    ''' Looked up as a country description for each line's origin country. The raw text is kept when
    ''' the lookup finds no ID.
    ''' </summary>
    Private colNameDocEinvoiceCountryID As String = "Servicing Country/Region"
    ''' <summary>
    ''' The currency and its rate are copied to the header, and the rate multiplies every line
    ''' amount into its local amount.
    ''' </summary>
    Private colNameDocCurrency As String = "DN Currency"
    Private colNameDocCurrencyRate As String = "DN Currency Rate"

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        ' Hands the trigger method to the base class unchanged. This class adds nothing to the run
        ' itself.
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' The task ID set here is how the base class tells this import apart from other
        ' integration tasks.
        Me.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.EVVALOR_IMPORT_CUS_DEBIT_NOTE
    End Sub

    ''' <summary>
    ''' Runs one import pass. It checks the location and the CASH customer once, then takes each
    ''' file in sorted order. For each file it validates the columns and customers, splits the rows
    ''' by note number, and for each number not yet in the database builds, saves and posts one note
    ''' before moving the file to Processed. Rejected files go to Error and the loop carries on,
    ''' while any exception ends the whole pass in the Catch at the end with status Failed.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim mySyncDateTime As DateTime = Now
        Dim mySyncDateTimeStr As String = mySyncDateTime.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myTotalRecordCount As Integer = 0
        Dim mySyncRemark As String = String.Empty

        ' Must run before any file is checked, because IsValidExcelColumns reads the list it
        ' fills.
        DoInit_ExpectedColumnList()
        ' A new connection object for this run replaces the field's earlier value. It is created
        ' closed, and the objects it is handed to below open it as they need.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' The company settings supply the default location here and, later in DoCalculate, the
        ' ledger accounts, department, job and supplier e-invoice details for every note.
        Dim myCompnaySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' Only its EInvoiceVersion is read, in DoCalculate, where it is copied to each note
        ' header.
        Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)
        ' Overwritten at the start of every run, so a location from an earlier run on the same
        ' instance is not carried over.
        _AcLocationID = myCompnaySetting.AcLocationID

        ' The CASH customer must exist, because notes from files without a customer column are
        ' booked to it. It is checked once, below, before any file is read.
        Dim xCashAccountForSearching As String = "CASH"

        Try
            Dim myHasFailedFile As Boolean = False
            Dim myIntegrationMgr As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim myProcessCount As Integer = 0
            Dim myTotalCount As Integer = 0

            Dim myOutputPath As String
            Dim myTotalFile As Integer

            Dim myImportPath As String
            Dim myProcessName As String
            Dim myErrorPath As String
            Dim myProcessedPath As String
            Dim myArrayFilePath() As String
            Dim myExit As Boolean

            myImportPath = Me.ImportPath
            myProcessName = Me.FileFormatFileName
            ' Error and Processed are subfolders of the import folder. GetFiles below searches
            ' only the top folder, so files already moved into either subfolder are not picked up
            ' again.
            myErrorPath = IO.Path.Combine(myImportPath, "Error")
            myProcessedPath = IO.Path.Combine(myImportPath, "Processed")
            ' The task's file name setting serves as the search pattern, so a wildcard in it
            ' selects several files.
            myArrayFilePath = IO.Directory.GetFiles(myImportPath, myProcessName, IO.SearchOption.TopDirectoryOnly)
            ' Sorting fixes the processing order by full path, so a given set of files is always
            ' imported in the same order.
            Array.Sort(myArrayFilePath)
            myTotalFile = myArrayFilePath.Length

            'do checking and stop immediately is there are error
            pbarMaster.Properties.Maximum = myTotalFile
            ' The bar advances by one for each file taken from the folder, whether that file is
            ' imported or rejected.
            pbarMaster.Position = 0
            ' Starts as True and is set to False only by a failed start check. The file loop below
            ' runs only while it is still True.
            myExit = True

            ' The start checks run only when there is at least one file. An empty folder skips
            ' them, runs no file loop, and the pass ends as Success.
            If myTotalFile > 0 Then
                Dim myMessageList As New StringBuilder

                ' Falls back to the first location row of the company when the company setting has
                ' none. If that query returns no rows, the ID stays empty and the existence check
                ' below fails.
                If String.IsNullOrEmpty(_AcLocationID) Then
                    Dim mySqlCommand As New SymeTra("SELECT AcLocationID FROM AcLocation WHERE AcCompanyID = @AcCompanyID#s")
                    mySqlCommand.SetParameter("AcCompanyID", AcCompanyID, True)
                    Dim dt As DataTable = mySqlCommand.ExecuteDataTable(myConnection)
                    If dt.Rows.Count > 0 Then
                        _AcLocationID = dt.Rows(0)("AcLocationID").ToString
                    End If
                End If

                ' A missing location marks the run Failed, and the message is thrown just below.
                ' The outer Catch then records it, so no file is read.
                If Not SmartIntegrationLib.IsLocationExists(_AcLocationID, myDBConnection) Then
                    DoAddLog(String.Format("Location ID: {0} not found.", _AcLocationID))
                    ' The same text goes to the on-screen log and into the exception message, so
                    ' it also ends up in SyncErrorLog through the outer Catch.
                    myMessageList.AppendLine(String.Format("Location ID: {0} not found.", _AcLocationID))
                    SyncStatus = SyncStatusEnum.Failed
                    myExit = False
                End If
                ' Throwing here skips every file. The outer Catch writes the message to
                ' SyncErrorLog and sets the final status.
                If SyncStatus = SyncStatusEnum.Failed Then
                    Throw New Exception(myMessageList.ToString)
                End If

                Dim myMessageList1 As New StringBuilder

                ' Checked before any file is read, because whether a given file has a customer
                ' column is known only once that file is opened.
                If Not SmartIntegrationLib.IsExists_AcCustomerID(xCashAccountForSearching, myDBConnection) Then
                    DoAddLog(String.Format("Customer ID: {0} not found.", xCashAccountForSearching))
                    myMessageList1.AppendLine(String.Format("Customer ID: {0} not found.", xCashAccountForSearching))
                    SyncStatus = SyncStatusEnum.Failed
                    myExit = False
                End If
                If SyncStatus = SyncStatusEnum.Failed Then
                    ' As with the location check, this throw ends the pass before the file loop,
                    ' and the message reaches SyncErrorLog through the outer Catch.
                    Throw New Exception(myMessageList1.ToString)
                End If

            End If


            ' The loop takes every found file in the sorted order. Any exception inside it jumps
            ' to the outer Catch, so files after the current one wait for the next run.
            If myExit Then
                For Each xImportFile As String In myArrayFilePath
                    ' Each file starts as Success. The status of the whole pass is decided after
                    ' the loop from myHasFailedFile, not from this per-file value.
                    SyncStatus = SyncStatusEnum.Success
                    myProcessCount = myProcessCount + 1
                    ' Goes up once for each file taken from the folder.
                    myTotalRecordCount += 1

                    ' Shows, for example, Processing file: path [2/5 files]. The n0 format adds
                    ' group separators to large counts.
                    lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", xImportFile, myProcessCount.ToString("n0"), myTotalFile.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    pbarMaster.Position += 1
                    ' DoEvents lets the label and progress bar repaint while the import runs on
                    ' the UI thread. The same call recurs after each visible step.
                    Application.DoEvents()

                    Dim myErrorLogBuilder As New StringBuilder
                    Dim myExcelLib As New SmartExcelLib
                    ' The file is read into SmartExcelLib, and only the first table of the
                    ' resulting DataSet is used below.
                    myExcelLib.DoImportFile(xImportFile, True)

                    Dim dsExcelImported As DataSet = myExcelLib.DatasetForProcessing

                    ' Trimming lets header cells with stray leading or trailing spaces match the
                    ' expected names. Without it, such a file would be rejected for missing
                    ' columns.
                    For Each xColumn As DataColumn In dsExcelImported.Tables(0).Columns
                        xColumn.ColumnName = xColumn.ColumnName.Trim
                    Next


                    Dim ColumnsNotFound As New List(Of String)
                    ' When columns are missing, the file is logged with every missing name, moved
                    ' to Error and skipped, so nothing from it is imported.
                    If Not IsValidExcelColumns(dsExcelImported, ColumnsNotFound) Then
                        myErrorLogBuilder.AppendLine()
                        myErrorLogBuilder.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", xImportFile, vbCrLf))

                        ' SyncErrorLog receives the same text as the on-screen log, so the
                        ' rejected file and its missing columns show in both.
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", xImportFile, vbCrLf))

                        ' Each missing name goes on its own line under the message, in
                        ' FExpectedColumnList order. For example, a file lacking Tax Amount and DN
                        ' Currency lists those two.
                        For Each value In ColumnsNotFound
                            myErrorLogBuilder.AppendLine(String.Format("{0}", value))

                            SyncErrorLog.AppendLine(String.Format("{0}", value))
                        Next

                        DoAddLog(myErrorLogBuilder.ToString)

                        ' The folder is created on first use. Copying with overwrite and then
                        ' deleting acts as a move that replaces any older file of the same name in
                        ' Error.
                        If Not IO.Directory.Exists(myErrorPath) Then
                            IO.Directory.CreateDirectory(myErrorPath)
                        End If
                        Try
                            IO.File.Copy(xImportFile, IO.Path.Combine(myErrorPath, IO.Path.GetFileName(xImportFile)), True)
                            IO.File.Delete(xImportFile)
                        Catch ex As Exception
                            ' If the copy or the delete fails, the file stays in the import folder
                            ' and is tried again on the next run. The failure only goes to
                            ' SyncErrorLog.
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myErrorPath, ex.Message))
                        End Try
                        ' Continue For moves straight on to the next file. This error is recorded
                        ' in SyncErrorLog and the log, and marks the run Failed.
                        myHasFailedFile = True
                        Continue For
                    Else
                        ' Whether the file has a customer column decides two things: whether
                        ' customers are checked here, and whether DoCalculate takes the buyer from
                        ' the customer record or books the note to CASH.
                        Dim IsCustomerColumnExists As Boolean = IsExcelContainCustomerColumn(dsExcelImported)

                        If IsCustomerColumnExists Then
                            ' Collects the distinct customer IDs of the file, so each ID is looked
                            ' up once however many rows carry it. Field(Of String) needs the
                            ' column to hold text, and an empty cell gives Nothing.
                            Dim myCustomerIDs As List(Of String) = (From row As DataRow In dsExcelImported.Tables(0).Rows
                                                                    Let myCustomerID = row.Field(Of String)(colNameDocCardID)
                                                                    Select myCustomerID).Distinct().ToList()

                            Dim myTotalCustomerID As Integer = 0
                            Dim mySBMissingCustID As New StringBuilder

                            ' Builds a list of unknown IDs, separated by commas. For unknown IDs A
                            ' and C it reads "A, C". The separator is added only once a first ID
                            ' is already in the list.
                            For Each xID As String In myCustomerIDs
                                If Not SmartIntegrationLib.IsExists_AcCustomerID(xID, myDBConnection) Then
                                    mySBMissingCustID.Append(String.Format("{0}{1}", IIf(myTotalCustomerID > 0, ", ", ""), xID))
                                    myTotalCustomerID += 1
                                End If
                            Next
                            ' A single unknown customer rejects the whole file, so no note from it
                            ' is saved, not even notes whose customers exist.
                            If myTotalCustomerID > 0 Then
                                myErrorLogBuilder = New StringBuilder
                                ' The message names the file and all unknown IDs at once, so one
                                ' look at the log shows every customer that needs creating.
                                myErrorLogBuilder.AppendLine(String.Format("Import Debit Note from file [{0}] skipped due to{2}invalid customer id: {1}", xImportFile, mySBMissingCustID.ToString, vbCrLf))

                                SyncErrorLog.AppendLine()
                                SyncErrorLog.AppendLine(String.Format("Import Debit Note from file [{0}] skipped due to{2}invalid customer id: {1}", xImportFile, mySBMissingCustID.ToString, vbCrLf))

                                For Each value In ColumnsNotFound
                                    myErrorLogBuilder.AppendLine(String.Format("{0}", value))

                                    SyncErrorLog.AppendLine(String.Format("{0}", value))
                                Next

                                DoAddLog(myErrorLogBuilder.ToString)

                                ' Same move to Error as for a file with missing columns: the
                                ' folder is created when needed, and an older file of the same
                                ' name is replaced.
                                If Not IO.Directory.Exists(myErrorPath) Then
                                    IO.Directory.CreateDirectory(myErrorPath)
                                End If
                                Try
                                    IO.File.Copy(xImportFile, IO.Path.Combine(myErrorPath, IO.Path.GetFileName(xImportFile)), True)
                                    IO.File.Delete(xImportFile)
                                Catch ex As Exception
                                    SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myErrorPath, ex.Message))
                                End Try
                                ' Counts as a failed file, so the pass ends as Failed even if
                                ' every other file is imported.
                                myHasFailedFile = True
                                Continue For
                            End If
                        End If

                        ' Collects the distinct note numbers of the file, and each one becomes one
                        ' debit note. Rows of the same note need not be next to each other in the
                        ' sheet, because the filter below gathers them by number.
                        Dim myDocNumbers As List(Of String) = (From row As DataRow In dsExcelImported.Tables(0).Rows
                                                        Let myDocNumber = row.Field(Of String)(colNameDocNumber)
                                                        Select myDocNumber).Distinct().ToList()

                        Dim mySeq As Integer = 0
                        ' The document total in the progress text is the number of distinct note
                        ' numbers, not the number of rows.
                        Dim myTotal As Integer = myDocNumbers.Count

                        For Each xDocNo As String In myDocNumbers
                            mySeq += 1

                            lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", xDocNo, mySeq.ToString("n0"), myTotal.ToString("n0"))
                            DoAddLog(lblProgress.Text)

                            Application.DoEvents()

                            ' Notes already in the database are skipped. Re-running a file
                            ' therefore imports only its new note numbers and never overwrites a
                            ' stored note.
                            If Not SmartIntegrationLib.IsExists_AcCusDebitNoteMID(xDocNo, myDBConnection) Then
                                DoAddLog(String.Format("Creating New Document: {0}", xDocNo))
                                Application.DoEvents()


                                Dim myDocNoView As New DataView(dsExcelImported.Tables(0))
                                ' DataView.RowFilter takes a plain expression, not command
                                ' parameters, so GenerateScript(False) produces the filter text
                                ' from this parameterised command. The bracketed column name
                                ' allows the space in Number-like headers.
                                Dim mySQLCommand As New SymeTra(String.Format("[{0}] = @DocumentNumber#s", colNameDocNumber))
                                mySQLCommand.SetParameter("DocumentNumber", xDocNo, True)
                                ' The view now holds only this note's rows. The same command
                                ' supplies the filter for the detail view further down, so the
                                ' header and the lines come from the same rows.
                                myDocNoView.RowFilter = mySQLCommand.GenerateScript(False)

                                ' These are the header columns of a note. ToTable throws on a
                                ' column name the table lacks, which is why the optional customer
                                ' column is added only when the file has it.
                                Dim myColumnList As New List(Of String) From
                    {
                        colNameDocEinvoiceRegNameBuyer,
                        colNameDocEinvoiceCountryID,
                        colNameDocNumber,
                        colNameDocDate,
                        colNameDocCurrency,
                        colNameDocCurrencyRate
                    }

                                If IsCustomerColumnExists Then
                                    myColumnList.Add(colNameDocCardID)
                                End If

                                Dim myColumnArray As String() = myColumnList.ToArray()

                                ' ToTable(True, ...) returns one row for each distinct combination
                                ' of these header columns. When every row of a document carries
                                ' the same header values, the result is a single row. The loop
                                ' below stops after its first pass, and the detail table below
                                ' holds all rows of the document.
                                Dim myDTMaster As DataTable = myDocNoView.ToTable(True, myColumnArray)
                                For Each xDataRow As DataRow In myDTMaster.Rows
                                    ' The values read here are only written to the log.
                                    ' DoCalculate reads the header table again on its own.
                                    Dim myDocumentDateStr As String = xDataRow.Item(colNameDocDate).ToString
                                    Dim myCustomerID As String

                                    If IsCustomerColumnExists Then
                                        myCustomerID = xDataRow.Item(colNameDocCardID).ToString
                                    End If

                                    Dim myDebitNoteNumber As String = xDataRow.Item(colNameDocNumber).ToString()
                                    Dim myRegNameBuyer As String = xDataRow.Item(colNameDocEinvoiceRegNameBuyer).ToString()
                                    Dim myCurrencyID As String = xDataRow.Item(colNameDocCurrency).ToString()
                                    Dim myCurrencyRate As String = xDataRow.Item(colNameDocCurrencyRate).ToString()

                                    ' The header values are logged before the lines, so the log
                                    ' reads as one note followed by its lines.
                                    DoAddLog(String.Format("Document Date: {0}", myDocumentDateStr))
                                    DoAddLog(String.Format("Debit Note (DN) Number : {0}", myDebitNoteNumber))
                                    DoAddLog(String.Format("E-Invoice Buyer Reg. Name : {0}", myRegNameBuyer))
                                    DoAddLog(String.Format("Currency : {0}", myCurrencyID))
                                    DoAddLog(String.Format("Currency Rate : {0}", myCurrencyRate))
                                    Application.DoEvents()

                                    'Import product lines
                                    Dim myDVDetails = New DataView(dsExcelImported.Tables(0))
                                    ' Same note filter as the header view, so this view holds
                                    ' exactly the rows that make up the note.
                                    myDVDetails.RowFilter = mySQLCommand.GenerateScript(False)

                                    Dim myColumnArrayForDetails As String() = New String() _
                        {
                            colNameDocItemRemark,
                            colNameDocItemDebitAmountExcludingTax,
                            colNameDocItemDebitAmountTax,
                            colNameDocItemDebitAmountIncludingTax
                        }

                                    ' ToTable(False, ...) keeps every row, duplicates included, so
                                    ' two identical rows of a note give two lines.
                                    Dim myDTDetails As DataTable = myDVDetails.ToTable(False, myColumnArrayForDetails)
                                    Dim myITemNo As Integer = 0
                                    ' This pass only logs each line and checks its price and tax
                                    ' with the same rules DoCalculate uses. A bad value throws
                                    ' here, before anything of the note is built or saved, and the
                                    ' exception ends the whole run.
                                    For Each myGridRowDetail As DataRow In myDTDetails.Rows
                                        myITemNo += 1

                                        Dim myRemark1 As String = myGridRowDetail.Item(colNameDocItemRemark).ToString
                                        ' Every line counts as one unit, so a line's amount equals
                                        ' its exclude-tax price.
                                        Dim myQuantity As Decimal = 1

                                        DoAddLog(String.Format("   Item No: {0}", myITemNo.ToString))
                                        DoAddLog(String.Format("   Item Remark 1 : {0}", myRemark1))
                                        DoAddLog(String.Format("   Quantity : {0}", myQuantity.ToString("N0")))

                                        Dim myUnitPriceStr As String = myGridRowDetail.Item(colNameDocItemDebitAmountExcludingTax).ToString
                                        ' Removing hyphens makes every amount non-negative, so
                                        ' -150.00 is read as 150.00. Spaces go too, so 1 200.00
                                        ' reads as 1200.00.
                                        myUnitPriceStr = myUnitPriceStr.Replace(" ", "").Replace("-", "").Trim()
                                        Dim myUnitPrice As Decimal = 0
                                        ' An empty cell skips TryParse and leaves 0.
                                        ' NumberStyles.Currency in the invariant culture accepts
                                        ' group separators and a decimal point, so 1,234.50 gives
                                        ' 1234.50. A value in parentheses, such as (10), still
                                        ' parses, as -10.
                                        If Not String.IsNullOrEmpty(myUnitPriceStr) AndAlso Decimal.TryParse(myUnitPriceStr, NumberStyles.Currency, CultureInfo.InvariantCulture, myUnitPrice) = False Then
                                            Dim errmsg = "Unable to convert Price value to Decimal type"
                                            DoAddLog(errmsg)
                                            ' The exception leaves the file loop and reaches the
                                            ' outer Catch, which marks the run Failed. The file
                                            ' stays in the import folder because no move is
                                            ' attempted.
                                            Throw New Exception(errmsg)
                                        End If

                                        Dim myItemDiscountAmount As Decimal = 0
                                        ' The file carries no discount, so the discount is logged
                                        ' as 0 and the rate as empty text on the Tax line below.
                                        Dim myItemDiscountRate As String = String.Empty

                                        Dim myTaxAmountStr As String = myGridRowDetail.Item(colNameDocItemDebitAmountTax).ToString
                                        myTaxAmountStr = myTaxAmountStr.Replace(" ", "").Replace("-", "").Trim()
                                        Dim myTaxAmount As Decimal = 0
                                        ' Same rule as the price: an empty cell is 0 and
                                        ' unreadable text throws, which ends the run.
                                        If Not String.IsNullOrEmpty(myTaxAmountStr) AndAlso Decimal.TryParse(myTaxAmountStr, NumberStyles.Currency, CultureInfo.InvariantCulture, myTaxAmount) = False Then
                                            Dim errmsg = "Unable to convert tax amount value to Decimal type"
                                            DoAddLog(errmsg)
                                            Throw New Exception(errmsg)
                                        End If

                                        Dim myAmount As Decimal = 0
                                        ' With a quantity of 1, the logged amount is the price
                                        ' itself; a price of 250.00 logs an amount of 250.00.
                                        myAmount = myQuantity * myUnitPrice

                                        ' Written only to the log. DoCalculate stores the same
                                        ' classification constant on each line it builds.
                                        Dim myItemClassification As String = "022"

                                        DoAddLog(String.Format("   Unit Price : {0}", myUnitPrice.ToString("N2")))
                                        DoAddLog(String.Format("   Discount : {0}", myItemDiscountAmount.ToString("N2")))
                                        DoAddLog(String.Format("   Tax : {0}", myItemDiscountRate))
                                        DoAddLog(String.Format("   TaxAmt : {0}", myTaxAmount.ToString("N2")))
                                        DoAddLog(String.Format("   Amount : {0}", myAmount.ToString("N2")))
                                        DoAddLog(String.Format("   Classification : {0}", myItemClassification))
                                        Application.DoEvents()
                                    Next

                                    ' Fresh objects for each note. DoCalculate replaces them
                                    ' through its ByRef parameters.
                                    Dim myCDNMaster As New AcCusDebitNoteM
                                    Dim myCDNDetails As New List(Of AcCusDebitNoteD)

                                    Dim myError As String = String.Empty

                                    ' DoCalculate fills the two objects or returns False with a
                                    ' message. That message is thrown, so the note is not saved
                                    ' and the run ends in the outer Catch.
                                    If Not DoCalculate(IsCustomerColumnExists, myDTMaster, myDTDetails, myCDNMaster, myCDNDetails, myCompnaySetting, myEInvoiceApiClient, myError) Then
                                        'Raise Error
                                        Throw New Exception(myError)
                                    End If

                                    lblProgress.Text = String.Format("Saving document: {0}...", xDocNo)
                                    DoAddLog(lblProgress.Text)

                                    Application.DoEvents()

                                    ' Saving comes before posting. If the save fails,
                                    ' DoSaveToDatabase rolls it back and returns the message,
                                    ' which is thrown just below, so nothing of this note is
                                    ' stored.
                                    Dim myResult As String = String.Empty

                                    'SAVE to database
                                    If Not DoSaveToDatabase(myCDNMaster, myCDNDetails, myResult) Then
                                        'Raise Error
                                        Throw New Exception(myResult)
                                    End If


                                    lblProgress.Text = String.Format("Posting document: {0}...", xDocNo)
                                    DoAddLog(lblProgress.Text)

                                    Application.DoEvents()

                                    Dim myPostResult As String = String.Empty
                                    ' Posting runs after the save has committed and on its own
                                    ' connection. If posting fails, the note stays saved, and the
                                    ' next run skips it as an existing note, so this task does not
                                    ' post it again.
                                    If Not DoPostingTransaction(myCDNMaster, myPostResult) Then
                                        'Raise Error
                                        Throw New Exception(myPostResult)
                                    End If

                                    ' DoCalculate already reads every header row of the document,
                                    ' so the note is saved and posted once.
                                    Exit For
                                Next
                            Else
                                ' An existing note is left untouched. The file still moves to
                                ' Processed once all its other notes succeed.
                                DoAddLog(String.Format("Record skipped due to Document already exists: {0}", xDocNo))
                                Application.DoEvents()
                            End If
                        Next

                        ' Reached only when every note of the file was imported or skipped. A
                        ' thrown error jumps past this and leaves the file in the import folder.
                        If Not IO.Directory.Exists(myProcessedPath) Then
                            IO.Directory.CreateDirectory(myProcessedPath)
                        End If
                        Try
                            ' Copying with overwrite and then deleting acts as a move that
                            ' replaces any older file of the same name in Processed.
                            IO.File.Copy(xImportFile, IO.Path.Combine(myProcessedPath, IO.Path.GetFileName(xImportFile)), True)
                            IO.File.Delete(xImportFile)
                        Catch ex As Exception
                            ' A failed move here is written to the log and to SyncErrorLog, and
                            ' fails the run. The file stays in the import folder. On the next run
                            ' all of its notes are skipped as existing, and the file is moved
                            ' again.
                            DoAddLog(ex.Message)
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myProcessedPath, ex.Message))
                            ' Unlike the moves to Error above, a failure here also sets the status
                            ' at once, even though the file's notes are already saved and posted.
                            SyncStatus = SyncStatusEnum.Failed
                            myHasFailedFile = True
                            Application.DoEvents()
                        End Try
                    End If

                Next
            End If

            ' A file sent to Error for missing columns or an unknown customer, a failed move to
            ' Processed, or an exception reaching the Catch below, sets Failed.
            If myHasFailedFile = False Then
                ' Reached only when the loop ends without an exception. myHasFailedFile alone
                ' decides between the two outcomes.
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Any exception from the start checks, amount parsing, DoCalculate, saving or posting
            ' lands here. Files after the current one are not processed in this run.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            ' If the second of three notes in a file fails, the first note is already saved and
            ' posted. On the next run that note is skipped as existing, and the other two are
            ' tried again.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Builds one note header and its lines from that note's header table and detail table. Header
    ''' fields come from the file, the company settings, the customer record and fixed defaults.
    ''' Line amounts come from the three amount columns, and the header totals are then sums over
    ''' the lines. It returns True with the ByRef objects set, or False with the exception message
    ''' in paramError, and it writes nothing to the database.
    ''' </summary>
    Private Function DoCalculate(paramIsCustomerColumnExists As Boolean,
                             paramCusDebitNoteM As DataTable,
                             paramCusDebitNoteD As DataTable,
                             ByRef paramAcCusDebitNoteM As AcCusDebitNoteM,
                             ByRef paramAcCusDebitNoteD As List(Of AcCusDebitNoteD),
                             paramCompanySetting As SmartCompanySystemSetting,
                             paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                             ByRef paramError As String) As Boolean
        Dim myResult As Boolean = False

        Try
            ' A fixed user ID goes into the create and edit fields of the header and every line,
            ' and one timestamp is shared by all of them.
            Dim myUserID As String = "SMART"
            Dim myDtTmNow As DateTime = Now

            ' When a note has several distinct header rows, each pass rebuilds the note from
            ' scratch with all detail rows, and the ByRef results keep the last pass.
            For Each xDataRow As DataRow In paramCusDebitNoteM.Rows
                Dim x_COMPANYID As String = AcCompanyID
                Dim x_DocNumber As String = xDataRow.Item(colNameDocNumber).ToString
                Dim x_DocDate As String = xDataRow.Item(colNameDocDate).ToString()
                ' NA fills both the invoice reference and the your-reference field of the header.
                Dim x_CARDREFNO As String = "NA"
                Dim x_CurrencyID As String = xDataRow.Item(colNameDocCurrency).ToString()
                Dim x_CurrencyRate As String = xDataRow.Item(colNameDocCurrencyRate).ToString()
                ' Parses day first: 7/3 or 07/03 with a four-digit year both read as day 7, month
                ' 3. A value such as 3/17 with a year fails because 17 is read as the month, and
                ' so does text with a time part. The exception is caught below and fails the note.
                Dim dateFormats() As String = {"d/M/yyyy", "dd/MM/yyyy"}
                Dim x_DocDateDt As Date = Date.ParseExact(x_DocDate, dateFormats, CultureInfo.InvariantCulture, DateTimeStyles.None)
                ' The location found once per run in DoSyncData is stamped on every note.
                Dim x_LocationID As String = _AcLocationID
                ' Without a customer column, every note goes to CASH, whose existence DoSyncData
                ' checked before reading any file.
                Dim x_CustomerID As String = If(paramIsCustomerColumnExists, xDataRow.Item(colNameDocCardID).ToString(), "CASH")
                Dim x_RegNameBuyer As String = xDataRow.Item(colNameDocEinvoiceRegNameBuyer).ToString()
                Dim x_CountryID As String = xDataRow.Item(colNameDocEinvoiceCountryID).ToString()

                Dim myMasterCDN As New AcCusDebitNoteM
                Dim myDetailCDN As New List(Of AcCusDebitNoteD)

                Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' Loaded even for CASH. Its ship-to fields are copied to the header whichever way
                ' the buyer details go below.
                Dim myCustomer As New AcCustomer(x_CustomerID, myConnection)

                'Header
                myMasterCDN.AcCusDebitNoteMID = x_DocNumber
                myMasterCDN.AcCustomerID = x_CustomerID
                myMasterCDN.AcLocationID = x_LocationID
                myMasterCDN.DocumentDate = x_DocDateDt
                ' The term is fixed to CASH and the salesman to NA for every imported note,
                ' whatever the customer.
                myMasterCDN.AcTermID = "CASH"
                myMasterCDN.AcSalesmanID = "NA"
                ' The amount fields start at zero here and are overwritten with line sums after
                ' the detail loop.
                myMasterCDN.DocumentItemGrossTotal = 0
                myMasterCDN.DocumentItemDiscountTotal = 0
                myMasterCDN.DocumentItemTotalPrice = 0
                myMasterCDN.DocumentDiscountType = String.Empty
                myMasterCDN.DocumentDiscountAmount = 0
                myMasterCDN.DocumentNetAmount = 0
                myMasterCDN.DocumentCentBalance = 0
                myMasterCDN.DocumentFinalAmount = 0
                myMasterCDN.AcCurrencyID = x_CurrencyID
                ' The rate text from the file is assigned as it stands. The same text multiplies
                ' each line's amounts into local amounts below.
                myMasterCDN.CurrencyRate = x_CurrencyRate
                myMasterCDN.DocumentLocalItemTotalPrice = 0
                myMasterCDN.DocumentLocalDiscountAmount = 0
                myMasterCDN.DocumentLocalNetAmount = 0
                myMasterCDN.DocumentLocalCentBalance = 0
                myMasterCDN.DocumentLocalFinalAmount = 0
                myMasterCDN.AcCusInvoiceMID = x_CARDREFNO
                myMasterCDN.DocumentReason = String.Empty
                myMasterCDN.RefDocumentNo = String.Empty
                myMasterCDN.DocumentRemark = String.Empty
                myMasterCDN.ExtraRemark1 = String.Empty
                myMasterCDN.ExtraRemark2 = String.Empty
                myMasterCDN.ExtraRemark3 = String.Empty
                myMasterCDN.ExtraRemark4 = String.Empty
                myMasterCDN.DocumentNote = String.Empty
                ' Imported notes are not cancelled, and the GST, SVT, SLT and round-cent flags are
                ' all N.
                myMasterCDN.IsCancel = "N"
                myMasterCDN.DocumentYourReference = x_CARDREFNO
                myMasterCDN.ShipToRemark = String.Empty
                myMasterCDN.ShipToShipVia = String.Empty
                ' Ship-to address, phones, fax and contacts are copied from the customer record,
                ' and ship-via and remark stay empty.
                myMasterCDN.ShipToAddress1 = myCustomer.ShipToAddress1
                myMasterCDN.ShipToAddress2 = myCustomer.ShipToAddress2
                myMasterCDN.ShipToAddress3 = myCustomer.ShipToAddress3
                myMasterCDN.ShipToAddress4 = myCustomer.ShipToAddress4
                myMasterCDN.ShipToPhone1 = myCustomer.ShipToPhone1
                myMasterCDN.ShipToPhone2 = myCustomer.ShipToPhone2
                myMasterCDN.ShipToFax = myCustomer.ShipToFax
                myMasterCDN.ShipToContact1 = myCustomer.ShipToContact1
                myMasterCDN.ShipToContact2 = myCustomer.ShipToContact2
                myMasterCDN.ShipToAttention = myCustomer.ShipToAttention
                myMasterCDN.CreateBy = myUserID
                myMasterCDN.CreateDate = myDtTmNow
                myMasterCDN.EditBy = myUserID
                myMasterCDN.EditDate = myDtTmNow
                ' Stamp starts at 0 for a new record, on the header and on every line.
                myMasterCDN.Stamp = 0
                myMasterCDN.AcCountryID = String.Empty
                myMasterCDN.AcCompanyID = x_COMPANYID
                myMasterCDN.IsEnableGST = "N"
                myMasterCDN.DocumentItemGrossTotalWithGST = 0
                myMasterCDN.DocumentItemGrossTotalWithoutGST = 0
                myMasterCDN.DocumentItemDiscountAmountWithGST = 0
                myMasterCDN.DocumentItemDiscountAmountWithoutGST = 0
                myMasterCDN.DocumentItemTotalPriceWithGST = 0
                myMasterCDN.DocumentItemTotalPriceWithoutGST = 0
                myMasterCDN.DocumentItemGSTAmount = 0
                myMasterCDN.DocumentItemLocalGSTAmount = 0
                myMasterCDN.DocumentLocalItemGrossTotal = 0
                myMasterCDN.DocumentLocalItemGrossTotalWithGST = 0
                myMasterCDN.DocumentLocalItemGrossTotalWithoutGST = 0
                myMasterCDN.DocumentLocalItemDiscountTotalWithGST = 0
                myMasterCDN.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' Ledger accounts, department and job come from the company settings, not from the
                ' file.
                myMasterCDN.AccountNoTrade = myCompanySetting.AccountNoTradeDebtorControl
                myMasterCDN.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                myMasterCDN.AcAccountJobID = myCompanySetting.AcAccountJobID
                myMasterCDN.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                myMasterCDN.AccountNoTax = myCompanySetting.AccountNoSalesTax
                myMasterCDN.IsRoundCent = "N"
                myMasterCDN.ExportDeclarationNumber = String.Empty
                myMasterCDN.IsEnableSVT = "N"
                myMasterCDN.IsEnableSLT = "N"
                myMasterCDN.SSTExemptionCertNumber = String.Empty
                myMasterCDN.AcShippingMethodID = String.Empty

                ' The e-invoice flag is Y only when the company setting reports e-invoicing as
                ' effective on the note's own date, so the date in the file decides it.
                If myCompanySetting.IsEInvoiceMYSEffective(x_DocDateDt) Then
                    myMasterCDN.IsEnableEInvoiceMYS = "Y"
                Else
                    myMasterCDN.IsEnableEInvoiceMYS = "N"
                End If

                ' New notes start in the Open flow state with empty statuses. Every consolidation,
                ' submission, validation and cancel field below is blank, zero, N or Nothing.
                myMasterCDN.AcEInvoiceDocumentFlowID = "Open"
                myMasterCDN.AcEInvoiceDocumentStatusID = String.Empty
                myMasterCDN.AcEInvoiceDocumentOverallStatusID = String.Empty
                myMasterCDN.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myMasterCDN.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myMasterCDN.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myMasterCDN.EInvoiceEligibleSubmitDateFrom = Nothing
                myMasterCDN.EInvoiceEligibleSubmitDateTo = Nothing
                myMasterCDN.EInvoiceEligibleScheduledSubmitDate = Nothing
                myMasterCDN.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myMasterCDN.EInvoiceEligibleRequestRejectDateTo = Nothing
                myMasterCDN.EInvoiceEligibleCancelDateFrom = Nothing
                myMasterCDN.EInvoiceEligibleCancelDateTo = Nothing
                myMasterCDN.IsConsolidatedEInvoice = "N"
                myMasterCDN.EInvoiceDocumentNumber_Consolidated = Nothing
                ' Supplier registration details all come from the company settings.
                myMasterCDN.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                myMasterCDN.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                myMasterCDN.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                myMasterCDN.EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myMasterCDN.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                myMasterCDN.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                myMasterCDN.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                myMasterCDN.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                myMasterCDN.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY

                ' NA is written when the company has no SST number, and the same applies to the
                ' tourism tax number below.
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                    myMasterCDN.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    myMasterCDN.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    myMasterCDN.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myMasterCDN.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                myMasterCDN.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                myMasterCDN.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                myMasterCDN.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                ' Buyer details come from the customer record only when the file has a customer
                ' column and the customer is not CASH. The upper-case comparison makes cash or
                ' Cash count as CASH. Otherwise the Else branch uses fixed values and the buyer
                ' name from the file.
                If paramIsCustomerColumnExists AndAlso myCustomer.AcCustomerID.ToString.ToUpper <> "CASH" Then
                    ' A customer without a TIN gets the same fixed TIN, empty registration number
                    ' and NRIC type as the Else branch, but keeps its own name, address and other
                    ' details.
                    If String.IsNullOrEmpty(myCustomer.EInvoiceRegTIN) Then
                        myMasterCDN.EInvoiceRegTIN_Buyer = "EI00000000010"
                        myMasterCDN.EInvoiceRegNumber_Buyer = ""
                        myMasterCDN.EInvoiceBuyerRegType = "NRIC"
                    Else
                        myMasterCDN.EInvoiceRegTIN_Buyer = myCustomer.EInvoiceRegTIN
                        myMasterCDN.EInvoiceRegNumber_Buyer = myCustomer.EInvoiceRegNumber
                        myMasterCDN.EInvoiceBuyerRegType = myCustomer.EInvoiceRegType
                    End If

                    myMasterCDN.EInvoiceRegName_Buyer = myCustomer.EInvoiceRegName
                    myMasterCDN.EInvoiceBuyerIsMalaysian = myCustomer.EInvoiceIsMalaysian
                    myMasterCDN.EInvoiceBuyerRegNumber_NRIC = myCustomer.EInvoiceRegNumber_NRIC
                    myMasterCDN.EInvoiceBuyerRegNumber_PASSPORT = myCustomer.EInvoiceRegNumber_PASSPORT
                    myMasterCDN.EInvoiceBuyerRegNumber_BRN = myCustomer.EInvoiceRegNumber_BRN
                    myMasterCDN.EInvoiceBuyerRegNumber_ARMY = myCustomer.EInvoiceRegNumber_ARMY

                    ' NA is written when the customer has no SST number, matching the rule for the
                    ' supplier.
                    If Not String.IsNullOrEmpty(myCustomer.EInvoiceRegSSTNumber) Then
                        myMasterCDN.EInvoiceRegSSTNumber_Buyer = myCustomer.EInvoiceRegSSTNumber
                    Else
                        myMasterCDN.EInvoiceRegSSTNumber_Buyer = "NA"
                    End If

                    myMasterCDN.EInvoiceAddressLine0_Buyer = myCustomer.EInvoiceAddressLine0
                    myMasterCDN.EInvoiceAddressLine1_Buyer = myCustomer.EInvoiceAddressLine1
                    myMasterCDN.EInvoiceAddressLine2_Buyer = myCustomer.EInvoiceAddressLine2
                    myMasterCDN.EInvoiceAddressPostalZone_Buyer = myCustomer.EInvoiceAddressPostalZone
                    myMasterCDN.EInvoiceAddressCityName_Buyer = myCustomer.EInvoiceAddressCityName
                    myMasterCDN.AcEInvoiceAddressStateID_Buyer = myCustomer.AcEInvoiceAddressStateID
                    myMasterCDN.AcEInvoiceAddressCountryID_Buyer = myCustomer.AcEInvoiceAddressCountryID
                    myMasterCDN.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                    myMasterCDN.EInvoiceRegContactNumber_Buyer = myCustomer.EInvoiceRegContactNumber
                    myMasterCDN.EInvoiceRegEmail_Buyer = myCustomer.EInvoiceRegEmail
                Else
                    ' Generic buyer: fixed TIN, NRIC type, Malaysian flag Y and SST NA, with the
                    ' buyer name taken from the Company to Receive Debit Note column. Address,
                    ' email and contact stay empty.
                    myMasterCDN.EInvoiceRegTIN_Buyer = "EI00000000010"
                    myMasterCDN.EInvoiceRegNumber_Buyer = ""
                    myMasterCDN.EInvoiceBuyerRegType = "NRIC"
                    myMasterCDN.EInvoiceRegName_Buyer = x_RegNameBuyer
                    myMasterCDN.EInvoiceBuyerIsMalaysian = "Y"
                    myMasterCDN.EInvoiceBuyerRegNumber_NRIC = String.Empty
                    myMasterCDN.EInvoiceBuyerRegNumber_PASSPORT = String.Empty
                    myMasterCDN.EInvoiceBuyerRegNumber_BRN = String.Empty
                    myMasterCDN.EInvoiceBuyerRegNumber_ARMY = String.Empty
                    myMasterCDN.EInvoiceRegSSTNumber_Buyer = "NA"
                    myMasterCDN.EInvoiceRegEmail_Buyer = String.Empty
                    myMasterCDN.EInvoiceAddressLine0_Buyer = String.Empty
                    myMasterCDN.EInvoiceAddressLine1_Buyer = String.Empty
                    myMasterCDN.EInvoiceAddressLine2_Buyer = String.Empty
                    myMasterCDN.EInvoiceAddressPostalZone_Buyer = String.Empty
                    myMasterCDN.EInvoiceAddressCityName_Buyer = String.Empty
                    myMasterCDN.AcEInvoiceAddressStateID_Buyer = String.Empty
                    myMasterCDN.AcEInvoiceAddressCountryID_Buyer = String.Empty
                    myMasterCDN.EInvoiceRegContactNumber_Buyer = String.Empty
                End If

                ' Supplier address and contact come from the company settings in both buyer
                ' branches.
                myMasterCDN.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                myMasterCDN.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                myMasterCDN.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                myMasterCDN.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                myMasterCDN.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                myMasterCDN.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                myMasterCDN.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID
                myMasterCDN.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                ' The version is taken from the e-invoice client created once per run in
                ' DoSyncData.
                myMasterCDN.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                ' Every note from this task gets this fixed document type code.
                myMasterCDN.AcEInvoiceDocumentTypeID = "03"
                ' The e-invoice document number is the note number from the file.
                myMasterCDN.EInvoiceDocumentNumber = myMasterCDN.AcCusDebitNoteMID
                myMasterCDN.EInvoiceValidationUUID_Original = String.Empty
                myMasterCDN.EInvoiceCancelReason = String.Empty
                myMasterCDN.EInvoiceDate = x_DocDateDt
                ' Uses the note's date with the clock time at the moment this line runs. The hour,
                ' minute and second are read from Now separately.
                myMasterCDN.EInvoiceDateTime = New Date(x_DocDateDt.Year, x_DocDateDt.Month, x_DocDateDt.Day, Now.Hour, Now.Minute, Now.Second)
                myMasterCDN.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency and rate mirror the header's currency and rate.
                myMasterCDN.AcEInvoiceCurrencyID = myMasterCDN.AcCurrencyID
                myMasterCDN.EInvoiceCurrencyRate = myMasterCDN.CurrencyRate
                myMasterCDN.AcEInvoiceBillingFrequencyID = String.Empty
                myMasterCDN.EInvoiceBillingPeriodStartDate = Nothing
                myMasterCDN.EInvoiceBillingPeriodEndDate = Nothing
                ' The header-level tax type stays the default code even when lines carry tax. Only
                ' the lines switch code.
                myMasterCDN.AcEInvoiceItemTaxTypeID_Document = "06"
                myMasterCDN.EInvoiceDocumentTaxAmountPerTaxType = 0
                myMasterCDN.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myMasterCDN.EInvoiceDocumentTaxExemptionDetails = Nothing
                myMasterCDN.EInvoiceDocumentAmountExemptedFromTax = 0
                myMasterCDN.EInvoiceTotalExcludingTax = 0
                myMasterCDN.EInvoiceTotalIncludingTax = 0
                myMasterCDN.EInvoiceTotalNetAmount = 0
                myMasterCDN.EInvoiceTotalDiscountValue = 0
                myMasterCDN.EInvoiceTotalFeeChargeAmount = 0
                myMasterCDN.EInvoiceTotalTaxAmount = 0
                myMasterCDN.EInvoiceTotalPayableAmount = 0
                myMasterCDN.EInvoiceRoundingAmount = 0
                myMasterCDN.AcEInvoicePaymentModeID = String.Empty
                myMasterCDN.EInvoiceSupplierBankAccountNumber = String.Empty
                myMasterCDN.EInvoicePaymentTerms = String.Empty
                myMasterCDN.EInvoicePrePaymentAmount = 0
                myMasterCDN.EInvoicePrePaymentDate = Nothing
                myMasterCDN.EInvoicePrePaymentDateTime = Nothing
                myMasterCDN.EInvoicePrePaymentReferenceNumber = Nothing
                myMasterCDN.EInvoiceBillReferenceNumber = Nothing
                ' Shipping recipient is not used: applicable is N, billing is the same as
                ' shipping, and every recipient field is empty apart from the Y and NRIC defaults.
                myMasterCDN.EInvoiceIsShippingRecipientApplicable = "N"
                myMasterCDN.EInvoiceIsBillingSameAsShipping = "Y"
                myMasterCDN.EInvoiceShippingRecipientName = String.Empty
                myMasterCDN.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myMasterCDN.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myMasterCDN.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myMasterCDN.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myMasterCDN.EInvoiceShippingRecipientAddressCityName = String.Empty
                myMasterCDN.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myMasterCDN.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myMasterCDN.EInvoiceShippingRecipientTIN = String.Empty
                myMasterCDN.EInvoiceShippingRecipientRegNumber = String.Empty
                myMasterCDN.EInvoiceShippingRecipientIsMalaysian = "Y"
                myMasterCDN.EInvoiceShippingRecipientRegType = "NRIC"
                myMasterCDN.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myMasterCDN.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myMasterCDN.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myMasterCDN.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                myMasterCDN.EInvoiceCustomsFormReferenceNumber = String.Empty
                myMasterCDN.EInvoiceIncoterms = String.Empty
                myMasterCDN.EInvoiceFreeTradeAgreement = String.Empty
                myMasterCDN.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myMasterCDN.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                myMasterCDN.EInvoiceAdditionalDiscountAmount = 0
                myMasterCDN.EInvoiceAdditionalFeeAmount = 0
                ' Other charges are off, and additional discounts and fees are zero.
                myMasterCDN.EInvoiceOtherChargesIsEnabled = "N"
                myMasterCDN.EInvoiceOtherChargesAmount = 0
                myMasterCDN.EInvoiceOtherChargesReason = String.Empty
                myMasterCDN.EInvoiceSubmissionUUID = String.Empty
                myMasterCDN.EInvoiceValidationUUID = String.Empty
                myMasterCDN.EInvoiceValidationDateTime = Nothing
                myMasterCDN.EInvoiceValidationDate = Nothing
                myMasterCDN.EInvoiceValidationLink = String.Empty
                myMasterCDN.EInvoiceSubmissionDocumentUUID = String.Empty
                myMasterCDN.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                ' Rejection and response error flags are all N, and their details are empty.
                myMasterCDN.EInvoiceSubmissionDocumentIsRejected = "N"
                myMasterCDN.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myMasterCDN.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myMasterCDN.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myMasterCDN.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myMasterCDN.EInvoiceSubmissionRequestDate = Nothing
                myMasterCDN.EInvoiceSubmissionRequestBy = String.Empty
                myMasterCDN.EInvoiceSubmissionRequestBody = String.Empty
                myMasterCDN.EInvoiceSubmissionResponseDate = Nothing
                myMasterCDN.EInvoiceSubmissionResponseBy = String.Empty
                myMasterCDN.EInvoiceSubmissionResponseBody = String.Empty
                myMasterCDN.EInvoiceSubmissionResponseIsError = "N"
                myMasterCDN.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myMasterCDN.EInvoiceSubmissionResponseErrorCode = String.Empty
                myMasterCDN.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myMasterCDN.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myMasterCDN.EInvoiceSubmissionResponseErrorDetails = String.Empty
                myMasterCDN.EInvoiceGetSubmissionRequestDate = Nothing
                myMasterCDN.EInvoiceGetSubmissionRequestBy = String.Empty
                myMasterCDN.EInvoiceGetSubmissionRequestBody = String.Empty
                myMasterCDN.EInvoiceGetSubmissionResponseDate = Nothing
                myMasterCDN.EInvoiceGetSubmissionResponseBy = String.Empty
                myMasterCDN.EInvoiceGetSubmissionResponseBody = Nothing
                myMasterCDN.EInvoiceGetSubmissionResponseIsError = "N"
                myMasterCDN.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myMasterCDN.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myMasterCDN.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myMasterCDN.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myMasterCDN.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentCount = 0
                myMasterCDN.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myMasterCDN.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentTotal = 0
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myMasterCDN.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myMasterCDN.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                myMasterCDN.EInvoiceCancelRequestDate = Nothing
                myMasterCDN.EInvoiceCancelRequestBy = String.Empty
                myMasterCDN.EInvoiceCancelRequestBody = String.Empty
                myMasterCDN.EInvoiceCancelResponseDate = Nothing
                myMasterCDN.EInvoiceCancelResponseBy = String.Empty
                myMasterCDN.EInvoiceCancelResponseBody = String.Empty
                myMasterCDN.EInvoiceCancelResponseIsError = "N"
                myMasterCDN.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myMasterCDN.EInvoiceCancelResponseErrorCode = String.Empty
                myMasterCDN.EInvoiceCancelResponseErrorMessage = String.Empty
                myMasterCDN.EInvoiceCancelResponseErrorTarget = String.Empty
                myMasterCDN.EInvoiceCancelResponseErrorDetails = String.Empty
                ' The e-invoice processing stamp starts at 0, with no process name, user or dates.
                myMasterCDN.EInvoiceProcessStamp = 0
                myMasterCDN.EInvoiceProcessName = String.Empty
                myMasterCDN.EInvoiceProcessBy = String.Empty
                myMasterCDN.EInvoiceProcessStartDate = Nothing
                myMasterCDN.EInvoiceProcessEndDate = Nothing
                myMasterCDN.EInvoiceProcessLog = String.Empty
                myMasterCDN.EInvoiceSEPSelfServiceUrl = String.Empty
                myMasterCDN.EInvoiceMatchType = String.Empty
                myMasterCDN.EInvoiceMatchDocumentNo = String.Empty
                myMasterCDN.EInvoiceMatchReferenceNumber = String.Empty

                'Detail
                Dim myItemNo As Integer = 0
                ' Builds one line per detail row, numbered from 1 in row order. ItemNo and
                ' ItemDisplaySeq carry the same number.
                For Each myProdLineRow As DataRow In paramCusDebitNoteD.Rows
                    myItemNo += 1

                    Dim x_ItemRemark1 As String = myProdLineRow.Item(colNameDocItemRemark).ToString
                    ' The quantity is fixed at 1, so each line's unit price, gross total and total
                    ' price all equal the exclude-tax amount.
                    Dim x_ItemQuantity As Decimal = 1
                    Dim x_ItemUnitPrice As Decimal = 0

                    Dim x_ItemDiscountAmount As Decimal = 0
                    Dim x_ItemGSTInclusive As String = "N"
                    Dim x_ItemGSTInclusiveFlag As Integer = 0

                    Dim x_ItemTaxAmount As Decimal = 0

                    Dim x_ItemExcludingTax As String = myProdLineRow.Item(colNameDocItemDebitAmountExcludingTax).ToString
                    ' Same clean-up and parse as in DoSyncData: spaces and hyphens are removed,
                    ' and an empty cell means 0.
                    x_ItemExcludingTax = x_ItemExcludingTax.Replace(" ", "").Replace("-", "").Trim()

                    If Not String.IsNullOrEmpty(x_ItemExcludingTax) Then
                        If Not Decimal.TryParse(x_ItemExcludingTax, NumberStyles.Currency, CultureInfo.InvariantCulture, x_ItemUnitPrice) Then
                            Dim errmsg = "Unable to convert Price value to Decimal type"
                            DoAddLog(errmsg)
                            Throw New Exception(errmsg)
                        End If
                    End If

                    If x_ItemGSTInclusiveFlag = 0 Then
                        x_ItemGSTInclusive = "N"
                    Else
                        x_ItemGSTInclusive = "Y"
                    End If

                    Dim x_ItemTaxAmountStr As String = myProdLineRow.Item(colNameDocItemDebitAmountTax).ToString
                    x_ItemTaxAmountStr = x_ItemTaxAmountStr.Replace(" ", "").Replace("-", "").Trim()

                    If Not String.IsNullOrEmpty(x_ItemTaxAmountStr) Then
                        If Not Decimal.TryParse(x_ItemTaxAmountStr, NumberStyles.Currency, CultureInfo.InvariantCulture, x_ItemTaxAmount) Then
                            Dim errmsg = "Unable to convert tax amount to Decimal type"
                            DoAddLog(errmsg)
                            Throw New Exception(errmsg)
                        End If
                    End If

                    ' The include-tax column is parsed only here. DoSyncData does not read it, so
                    ' a bad value in it first fails the note in this method.
                    Dim x_ItemIncludingTax As String = myProdLineRow.Item(colNameDocItemDebitAmountIncludingTax).ToString
                    x_ItemIncludingTax = x_ItemIncludingTax.Replace(" ", "").Replace("-", "").Trim()

                    Dim myItemPriceWithGST As Decimal = 0
                    If Not String.IsNullOrEmpty(x_ItemIncludingTax) Then
                        If Not Decimal.TryParse(x_ItemIncludingTax, NumberStyles.Currency, CultureInfo.InvariantCulture, myItemPriceWithGST) Then
                            Dim errmsg = "Unable to convert price inclusive tax amount to Decimal type"
                            DoAddLog(errmsg)
                            Throw New Exception(errmsg)
                        End If
                    End If

                    Dim myItem As New AcCusDebitNoteD

                    ' A new GUID for each line gives each detail row its own key, and the note ID
                    ' links the row to its header.
                    myItem.AcCusDebitNoteDID = System.Guid.NewGuid.ToString
                    myItem.AcCusDebitNoteMID = myMasterCDN.AcCusDebitNoteMID

                    myItem.ItemNo = myItemNo
                    myItem.ItemDisplaySeq = myItemNo
                    myItem.AcCompanyID = x_COMPANYID

                    myItem.AcStockID = ""
                    myItem.AcStockUOMID = ""
                    myItem.ItemUnitPrice = x_ItemUnitPrice
                    myItem.ItemQuantity = x_ItemQuantity
                    myItem.ItemGrossTotal = x_ItemUnitPrice * x_ItemQuantity
                    myItem.ItemDiscountType = x_ItemDiscountAmount.ToString
                    myItem.ItemDiscountAmount = x_ItemDiscountAmount
                    ' With no discount, the total price equals the gross total.
                    myItem.ItemTotalPrice = myItem.ItemGrossTotal - myItem.ItemDiscountAmount
                    ' Local amounts are line amounts times the note rate; a 100.00 line at rate
                    ' 4.2 gives 420.00 local.
                    myItem.ItemCurrencyRate = x_CurrencyRate
                    myItem.ItemLocalGrossTotal = myItem.ItemGrossTotal * myItem.ItemCurrencyRate
                    myItem.ItemLocalDiscountAmount = myItem.ItemDiscountAmount * myItem.ItemCurrencyRate
                    myItem.ItemLocalTotalPrice = myItem.ItemTotalPrice * myItem.ItemCurrencyRate
                    myItem.ItemRemark1 = x_ItemRemark1
                    myItem.ItemRemark2 = String.Empty
                    myItem.MatchIsActive = "N"
                    myItem.MatchType = String.Empty
                    myItem.MatchDocumentNo = String.Empty
                    myItem.MatchItemNo = 0
                    myItem.CreateBy = myUserID
                    myItem.CreateDate = myDtTmNow
                    myItem.EditBy = myUserID
                    myItem.EditDate = myDtTmNow
                    myItem.Stamp = 0
                    myItem.AcTaxID = String.Empty

                    myItem.ItemIsGSTInclusive = x_ItemGSTInclusive
                    myItem.ItemIsCapitalGoods = "N"
                    myItem.ItemGSTPercent = 0

                    myItem.ItemUnitPriceInput = myItem.ItemUnitPrice
                    ' The with-tax price comes straight from the include-tax column, and the
                    ' without-tax price from the exclude-tax column.
                    myItem.ItemUnitPriceWithGST = myItemPriceWithGST
                    myItem.ItemUnitPriceWithoutGST = myItem.ItemUnitPrice

                    ' Because the quantity is 1, gross and total with tax equal the with-tax
                    ' price, and gross and total without tax equal the unit price.
                    myItem.ItemGrossTotalWithGST = myItem.ItemUnitPriceWithGST
                    myItem.ItemGrossTotalWithoutGST = myItem.ItemUnitPrice
                    myItem.ItemDiscountAmountWithGST = myItem.ItemDiscountAmount
                    myItem.ItemDiscountAmountWithoutGST = myItem.ItemDiscountAmount

                    myItem.ItemTotalPriceWithGST = myItem.ItemUnitPriceWithGST
                    myItem.ItemTotalPriceWithoutGST = myItem.ItemTotalPrice
                    ' The tax amount is taken from the tax column as given, while the tax
                    ' percentage stays 0.
                    myItem.ItemGSTAmount = x_ItemTaxAmount
                    ' Local tax is the tax times the note rate; 8.00 at rate 4.2 gives 33.60.
                    myItem.ItemLocalGSTAmount = x_ItemTaxAmount * myItem.ItemCurrencyRate
                    myItem.ItemLocalGrossTotalWithGST = myItem.ItemGrossTotalWithGST * myItem.ItemCurrencyRate
                    myItem.ItemLocalGrossTotalWithoutGST = myItem.ItemGrossTotalWithoutGST * myItem.ItemCurrencyRate
                    myItem.ItemLocalDiscountAmountWithGST = myItem.ItemDiscountAmountWithGST * myItem.ItemCurrencyRate
                    myItem.ItemLocalDiscountAmountWithoutGST = myItem.ItemDiscountAmountWithoutGST * myItem.ItemCurrencyRate
                    myItem.ItemLocalTotalPriceWithGST = myItem.ItemTotalPriceWithGST * myItem.ItemCurrencyRate
                    myItem.ItemLocalTotalPriceWithoutGST = myItem.ItemTotalPriceWithoutGST * myItem.ItemCurrencyRate
                    ' Item and tax accounts, department and job come from the company settings.
                    myItem.AccountNoItem = myCompanySetting.AccountNoSales
                    myItem.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                    myItem.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    myItem.AcAccountJobID = myCompanySetting.AcAccountJobID
                    myItem.AcTariffID = String.Empty
                    myItem.StockBarcode = String.Empty
                    myItem.ItemRemark3 = String.Empty
                    Dim x_AcEInvoiceItemClassificationID As String = "022"

                    myItem.AcEInvoiceItemClassificationID = x_AcEInvoiceItemClassificationID
                    ' The description is cut to its first 300 characters, while remark 1 keeps the
                    ' full text.
                    If myItem.ItemRemark1.Length <= 300 Then
                        myItem.EInvoiceItemDescription = myItem.ItemRemark1
                    Else
                        myItem.EInvoiceItemDescription = myItem.ItemRemark1.Substring(0, 300)
                    End If

                    myItem.EInvoiceItemUnitPrice = myItem.ItemUnitPriceWithoutGST

                    ' Tax type: the default code for a line with zero tax, the other code when the
                    ' tax amount is not zero. A cell of 0.00 counts as zero.
                    Dim x_AcEInvoiceItemTaxTypeID As String = "06"

                    If x_ItemTaxAmount <> 0 Then
                        x_AcEInvoiceItemTaxTypeID = "02"
                    End If

                    myItem.AcEInvoiceItemTaxTypeID = x_AcEInvoiceItemTaxTypeID
                    myItem.EInvoiceItemTaxRate = myItem.ItemGSTPercent
                    myItem.EInvoiceItemTaxAmount = myItem.ItemGSTAmount
                    myItem.EInvoiceItemTaxExemptionDetails = String.Empty
                    myItem.EInvoiceItemAmountExemptedFromTax = 0
                    myItem.EInvoiceItemSubTotal = myItem.ItemGrossTotalWithoutGST
                    myItem.EInvoiceItemTotalExcludingTax = myItem.ItemTotalPriceWithoutGST
                    myItem.EInvoiceItemQuantity = myItem.ItemQuantity

                    ' The unit of measure is empty for these lines, so the measurement is empty
                    ' too. Longer values would be cut to 5 characters.
                    If myItem.AcStockUOMID.Length <= 5 Then
                        myItem.EInvoiceItemMeasurement = myItem.AcStockUOMID
                    Else
                        myItem.EInvoiceItemMeasurement = myItem.AcStockUOMID.Substring(0, 5)
                    End If

                    myItem.EInvoiceItemDiscountRate = 0
                    myItem.EInvoiceItemDiscountAmount = myItem.ItemDiscountAmount
                    myItem.EInvoiceItemFeeChargeRate = 0
                    myItem.EInvoiceItemFeeChargeAmount = 0
                    myItem.EInvoiceItemProductTariffCode = String.Empty

                    ' Origin country: empty when the country cell is empty. Otherwise it is the ID
                    ' found for that description, or the cell text itself when no ID is found.
                    If String.IsNullOrEmpty(x_CountryID) Then
                        myItem.AcEInvoiceItemOriginCountryID = String.Empty
                    Else
                        Dim myOriginCountryID As String = SmartEInvoiceLib.GetEInvoiceItemOriginCountryIDByDescription(x_CountryID, myDBConnection)
                        myItem.AcEInvoiceItemOriginCountryID = IIf(Not String.IsNullOrEmpty(myOriginCountryID), myOriginCountryID, x_CountryID)
                    End If

                    myDetailCDN.Add(myItem)
                Next

                ' Header totals are sums over the lines built above. Example with lines of
                ' 100/8/108 and 50/0/50 (exclude, tax, include): gross total and item total 150,
                ' net and final 158, tax 8.
                myMasterCDN.DocumentItemGrossTotal = myDetailCDN.Sum(Function(x) x.ItemGrossTotal)
                myMasterCDN.DocumentItemDiscountTotal = myDetailCDN.Sum(Function(x) x.ItemDiscountAmount)
                myMasterCDN.DocumentItemTotalPrice = myDetailCDN.Sum(Function(x) x.ItemTotalPrice)
                myMasterCDN.DocumentDiscountType = String.Empty
                myMasterCDN.DocumentDiscountAmount = 0
                ' The net and final amounts equal the sum of the include-tax column, and the local
                ' net and local final amounts the sum of its local values. No cent rounding is
                ' applied.
                myMasterCDN.DocumentNetAmount = myDetailCDN.Sum(Function(x) x.ItemTotalPriceWithGST)
                ' A cent balance of 0 keeps the final amount equal to the net amount.
                myMasterCDN.DocumentCentBalance = 0
                myMasterCDN.DocumentFinalAmount = myMasterCDN.DocumentNetAmount
                ' The local item total uses the without-tax local prices, while the local net uses
                ' the with-tax ones. At rate 1, the two lines above give 150 and 158.
                myMasterCDN.DocumentLocalItemTotalPrice = myDetailCDN.Sum(Function(x) x.ItemLocalTotalPrice)
                myMasterCDN.DocumentLocalDiscountAmount = 0
                myMasterCDN.DocumentLocalNetAmount = myDetailCDN.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                myMasterCDN.DocumentLocalCentBalance = 0
                myMasterCDN.DocumentLocalFinalAmount = myMasterCDN.DocumentLocalNetAmount

                'Calculate for GST
                myMasterCDN.DocumentItemGrossTotalWithGST = myDetailCDN.Sum(Function(x) x.ItemGrossTotalWithGST)
                myMasterCDN.DocumentItemGrossTotalWithoutGST = myDetailCDN.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myMasterCDN.DocumentItemDiscountAmountWithGST = myDetailCDN.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myMasterCDN.DocumentItemDiscountAmountWithoutGST = myDetailCDN.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myMasterCDN.DocumentItemTotalPriceWithGST = myDetailCDN.Sum(Function(x) x.ItemTotalPriceWithGST)
                myMasterCDN.DocumentItemTotalPriceWithoutGST = myDetailCDN.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' The document tax is the sum of line tax amounts: 8 + 0 = 8 for the example
                ' lines.
                myMasterCDN.DocumentItemGSTAmount = myDetailCDN.Sum(Function(x) x.ItemGSTAmount)
                myMasterCDN.DocumentItemLocalGSTAmount = myDetailCDN.Sum(Function(x) x.ItemLocalGSTAmount)
                myMasterCDN.DocumentLocalItemGrossTotal = myDetailCDN.Sum(Function(x) x.ItemLocalGrossTotal)
                myMasterCDN.DocumentLocalItemGrossTotalWithGST = myDetailCDN.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myMasterCDN.DocumentLocalItemGrossTotalWithoutGST = myDetailCDN.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myMasterCDN.DocumentLocalItemDiscountTotalWithGST = myDetailCDN.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myMasterCDN.DocumentLocalItemDiscountTotalWithoutGST = myDetailCDN.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                'Calculate E-Invoice Field
                myMasterCDN.EInvoiceDocumentTaxAmountPerTaxType = 0
                myMasterCDN.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myMasterCDN.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myMasterCDN.EInvoiceDocumentAmountExemptedFromTax = 0
                myMasterCDN.EInvoiceTotalDiscountValue = myMasterCDN.DocumentItemDiscountAmountWithoutGST
                myMasterCDN.EInvoiceTotalFeeChargeAmount = 0
                myMasterCDN.EInvoiceRoundingAmount = 0
                ' E-invoice totals for the same two lines: net and excluding tax 150, tax 8,
                ' including tax 150 + 8 = 158, and payable 158 from the final amount. Including
                ' tax is rebuilt from the parts, while payable comes from the include-tax column,
                ' so the two differ when the file's columns do not add up.
                myMasterCDN.EInvoiceTotalTaxAmount = myMasterCDN.DocumentItemGSTAmount
                myMasterCDN.EInvoiceTotalNetAmount = myMasterCDN.DocumentItemTotalPriceWithoutGST
                ' DocumentDiscountAmount is 0 here, so the excluding-tax total equals the net
                ' amount.
                myMasterCDN.EInvoiceTotalExcludingTax = myMasterCDN.DocumentItemTotalPriceWithoutGST - myMasterCDN.DocumentDiscountAmount
                myMasterCDN.EInvoiceTotalIncludingTax = myMasterCDN.EInvoiceTotalExcludingTax + myMasterCDN.DocumentItemGSTAmount
                myMasterCDN.EInvoiceTotalPayableAmount = myMasterCDN.DocumentFinalAmount

                ' Assigned on each pass, so after several header rows the caller receives the
                ' objects from the last one.
                paramAcCusDebitNoteM = myMasterCDN
                paramAcCusDebitNoteD = myDetailCDN
            Next

            myResult = True
        Catch ex As Exception
            ' Any failure ends here as a message and a False result, including the parse
            ' exceptions thrown in the detail loop and an invalid date.
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Inserts one note header and its lines. Empty tables with the database schema are filled
    ''' first, the objects' fields are copied into new rows, and both adapters then insert them. It
    ''' returns False with the error message if anything fails.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusDebitNoteM As AcCusDebitNoteM,
                                      ByRef paramMyAcCusDebitNoteD As List(Of AcCusDebitNoteD),
                                      ByRef paramError As String) As Boolean
        ' WHERE 1 = 2 matches no row, so Fill returns only the column schema. The command builders
        ' can then derive insert commands for the rows added below.
        Dim mySQLStringM As String = "SELECT * FROM AcCusDebitNoteM WHERE 1 = 2"
        Dim mySQLStringD As String = "SELECT * FROM AcCusDebitNoteD WHERE 1 = 2"

        Dim myResult As Boolean = False

        Try
            ' Fill opens a closed connection itself and closes it again. It is opened before the
            ' two updates so that both run in one transaction.
            Using myConnection As New SqlConnection(myDBConnection.DBConnectionString)
                Dim daM As New SqlDataAdapter(mySQLStringM, myConnection)
                ' The builders derive their commands from the select commands, so the generated
                ' inserts follow the select commands' connection and transaction.
                Dim cb1 = New SqlCommandBuilder(daM)
                Dim daD As New SqlDataAdapter(mySQLStringD, myConnection)
                Dim cb2 = New SqlCommandBuilder(daD)

                Dim dtM As New DataTable("AcCusDebitNoteM")

                daM.Fill(dtM)

                Dim dtD As New DataTable("AcCusDebitNoteD")

                daD.Fill(dtD)

                Dim myRowM As DataRow

                ' NewRow gives a detached row with the table's columns, and the row joins the
                ' table only at Rows.Add.
                myRowM = dtM.NewRow
                ' Each name must match a column of the table. An unknown name makes the assignment
                ' throw, which fails the save before anything is sent.
                myRowM("AcCusDebitNoteMID") = paramMyAcCusDebitNoteM.AcCusDebitNoteMID
                myRowM("AcCustomerID") = paramMyAcCusDebitNoteM.AcCustomerID
                myRowM("AcLocationID") = paramMyAcCusDebitNoteM.AcLocationID
                myRowM("DocumentDate") = paramMyAcCusDebitNoteM.DocumentDate
                myRowM("AcTermID") = paramMyAcCusDebitNoteM.AcTermID
                myRowM("AcSalesmanID") = paramMyAcCusDebitNoteM.AcSalesmanID
                myRowM("DocumentItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentItemGrossTotal
                myRowM("DocumentItemDiscountTotal") = paramMyAcCusDebitNoteM.DocumentItemDiscountTotal
                myRowM("DocumentItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentItemTotalPrice
                myRowM("DocumentDiscountType") = paramMyAcCusDebitNoteM.DocumentDiscountType
                myRowM("DocumentDiscountAmount") = paramMyAcCusDebitNoteM.DocumentDiscountAmount
                myRowM("DocumentNetAmount") = paramMyAcCusDebitNoteM.DocumentNetAmount
                myRowM("DocumentCentBalance") = paramMyAcCusDebitNoteM.DocumentCentBalance
                myRowM("DocumentFinalAmount") = paramMyAcCusDebitNoteM.DocumentFinalAmount
                myRowM("AcCurrencyID") = paramMyAcCusDebitNoteM.AcCurrencyID
                myRowM("CurrencyRate") = paramMyAcCusDebitNoteM.CurrencyRate
                myRowM("DocumentLocalItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentLocalItemTotalPrice
                myRowM("DocumentLocalDiscountAmount") = paramMyAcCusDebitNoteM.DocumentLocalDiscountAmount
                myRowM("DocumentLocalNetAmount") = paramMyAcCusDebitNoteM.DocumentLocalNetAmount
                myRowM("DocumentLocalCentBalance") = paramMyAcCusDebitNoteM.DocumentLocalCentBalance
                myRowM("DocumentLocalFinalAmount") = paramMyAcCusDebitNoteM.DocumentLocalFinalAmount
                myRowM("AcCusInvoiceMID") = paramMyAcCusDebitNoteM.AcCusInvoiceMID
                myRowM("DocumentReason") = paramMyAcCusDebitNoteM.DocumentReason
                myRowM("RefDocumentNo") = paramMyAcCusDebitNoteM.RefDocumentNo
                myRowM("DocumentRemark") = paramMyAcCusDebitNoteM.DocumentRemark
                myRowM("ExtraRemark1") = paramMyAcCusDebitNoteM.ExtraRemark1
                myRowM("ExtraRemark2") = paramMyAcCusDebitNoteM.ExtraRemark2
                myRowM("ExtraRemark3") = paramMyAcCusDebitNoteM.ExtraRemark3
                myRowM("ExtraRemark4") = paramMyAcCusDebitNoteM.ExtraRemark4
                myRowM("DocumentNote") = paramMyAcCusDebitNoteM.DocumentNote
                myRowM("IsCancel") = paramMyAcCusDebitNoteM.IsCancel
                myRowM("DocumentYourReference") = paramMyAcCusDebitNoteM.DocumentYourReference
                myRowM("ShipToRemark") = paramMyAcCusDebitNoteM.ShipToRemark
                myRowM("ShipToShipVia") = paramMyAcCusDebitNoteM.ShipToShipVia
                myRowM("ShipToAddress1") = paramMyAcCusDebitNoteM.ShipToAddress1
                myRowM("ShipToAddress2") = paramMyAcCusDebitNoteM.ShipToAddress2
                myRowM("ShipToAddress3") = paramMyAcCusDebitNoteM.ShipToAddress3
                myRowM("ShipToAddress4") = paramMyAcCusDebitNoteM.ShipToAddress4
                myRowM("ShipToPhone1") = paramMyAcCusDebitNoteM.ShipToPhone1
                myRowM("ShipToPhone2") = paramMyAcCusDebitNoteM.ShipToPhone2
                myRowM("ShipToFax") = paramMyAcCusDebitNoteM.ShipToFax
                myRowM("ShipToContact1") = paramMyAcCusDebitNoteM.ShipToContact1
                myRowM("ShipToContact2") = paramMyAcCusDebitNoteM.ShipToContact2
                myRowM("ShipToAttention") = paramMyAcCusDebitNoteM.ShipToAttention
                myRowM("CreateBy") = paramMyAcCusDebitNoteM.CreateBy
                myRowM("CreateDate") = paramMyAcCusDebitNoteM.CreateDate
                myRowM("EditBy") = paramMyAcCusDebitNoteM.EditBy
                myRowM("EditDate") = paramMyAcCusDebitNoteM.EditDate
                myRowM("Stamp") = paramMyAcCusDebitNoteM.Stamp
                myRowM("AcCountryID") = paramMyAcCusDebitNoteM.AcCountryID
                myRowM("AcCompanyID") = paramMyAcCusDebitNoteM.AcCompanyID
                myRowM("IsEnableGST") = paramMyAcCusDebitNoteM.IsEnableGST
                myRowM("DocumentItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithGST
                myRowM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST
                myRowM("DocumentItemDiscountAmountWithGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithGST
                myRowM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST
                myRowM("DocumentItemTotalPriceWithGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithGST
                myRowM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                myRowM("DocumentItemGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemGSTAmount
                myRowM("DocumentItemLocalGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemLocalGSTAmount
                myRowM("DocumentLocalItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotal
                myRowM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST
                myRowM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                myRowM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                myRowM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
                myRowM("AccountNoTrade") = paramMyAcCusDebitNoteM.AccountNoTrade
                myRowM("AcAccountDepartmentID") = paramMyAcCusDebitNoteM.AcAccountDepartmentID
                myRowM("AcAccountJobID") = paramMyAcCusDebitNoteM.AcAccountJobID
                myRowM("AccountNoDiscount") = paramMyAcCusDebitNoteM.AccountNoDiscount
                myRowM("AccountNoTax") = paramMyAcCusDebitNoteM.AccountNoTax
                myRowM("IsRoundCent") = paramMyAcCusDebitNoteM.IsRoundCent
                myRowM("ExportDeclarationNumber") = paramMyAcCusDebitNoteM.ExportDeclarationNumber
                myRowM("IsEnableSVT") = paramMyAcCusDebitNoteM.IsEnableSVT
                myRowM("IsEnableSLT") = paramMyAcCusDebitNoteM.IsEnableSLT
                myRowM("SSTExemptionCertNumber") = paramMyAcCusDebitNoteM.SSTExemptionCertNumber
                myRowM("AcShippingMethodID") = paramMyAcCusDebitNoteM.AcShippingMethodID
                myRowM("IsEnableEInvoiceMYS") = paramMyAcCusDebitNoteM.IsEnableEInvoiceMYS
                myRowM("AcEInvoiceDocumentFlowID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentFlowID
                myRowM("AcEInvoiceDocumentStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentStatusID
                myRowM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID

                ' Nullable dates with no value are written as DBNull, so the column stays NULL.
                ' The same pattern repeats for every optional date below.
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    myRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    myRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    myRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    myRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    myRowM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    myRowM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    myRowM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    myRowM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    myRowM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    myRowM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    myRowM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    myRowM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    myRowM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    myRowM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    myRowM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    myRowM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    myRowM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    myRowM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    myRowM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    myRowM("EInvoiceEligibleCancelDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo
                End If

                myRowM("IsConsolidatedEInvoice") = paramMyAcCusDebitNoteM.IsConsolidatedEInvoice
                myRowM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated
                myRowM("EInvoiceRegName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegName_Supplier
                myRowM("EInvoiceRegName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegName_Buyer
                myRowM("EInvoiceRegTIN_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Supplier
                myRowM("EInvoiceRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Supplier
                myRowM("EInvoiceSupplierIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceSupplierIsMalaysian
                myRowM("EInvoiceSupplierRegType") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegType
                myRowM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                myRowM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                myRowM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN
                myRowM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                myRowM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier
                myRowM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                myRowM("EInvoiceRegEmail_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Supplier
                myRowM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                myRowM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                myRowM("EInvoiceRegTIN_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Buyer
                myRowM("EInvoiceRegNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Buyer
                myRowM("EInvoiceBuyerIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceBuyerIsMalaysian
                myRowM("EInvoiceBuyerRegType") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegType
                myRowM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                myRowM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                myRowM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN
                myRowM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                myRowM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer
                myRowM("EInvoiceRegEmail_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Buyer
                myRowM("EInvoiceAddressLine0_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Supplier
                myRowM("EInvoiceAddressLine1_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Supplier
                myRowM("EInvoiceAddressLine2_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Supplier
                myRowM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier
                myRowM("EInvoiceAddressCityName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Supplier
                myRowM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier
                myRowM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier
                myRowM("EInvoiceAddressLine0_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Buyer
                myRowM("EInvoiceAddressLine1_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Buyer
                myRowM("EInvoiceAddressLine2_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Buyer
                myRowM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Buyer
                myRowM("EInvoiceAddressCityName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Buyer
                myRowM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Buyer
                myRowM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Buyer
                myRowM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Supplier
                myRowM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Buyer
                myRowM("EInvoiceVersion") = paramMyAcCusDebitNoteM.EInvoiceVersion
                myRowM("AcEInvoiceDocumentTypeID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentTypeID
                myRowM("EInvoiceDocumentNumber") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber
                myRowM("EInvoiceValidationUUID_Original") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID_Original
                myRowM("EInvoiceCancelReason") = paramMyAcCusDebitNoteM.EInvoiceCancelReason
                myRowM("EInvoiceDate") = paramMyAcCusDebitNoteM.EInvoiceDate
                myRowM("EInvoiceDateTime") = paramMyAcCusDebitNoteM.EInvoiceDateTime
                myRowM("EInvoiceIssuerDigitalSignature") = paramMyAcCusDebitNoteM.EInvoiceIssuerDigitalSignature
                myRowM("AcEInvoiceCurrencyID") = paramMyAcCusDebitNoteM.AcEInvoiceCurrencyID
                myRowM("EInvoiceCurrencyRate") = paramMyAcCusDebitNoteM.EInvoiceCurrencyRate
                myRowM("AcEInvoiceBillingFrequencyID") = paramMyAcCusDebitNoteM.AcEInvoiceBillingFrequencyID

                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    myRowM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    myRowM("EInvoiceBillingPeriodStartDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate
                End If

                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    myRowM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    myRowM("EInvoiceBillingPeriodEndDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate
                End If

                myRowM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                myRowM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                myRowM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                myRowM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                myRowM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                myRowM("EInvoiceTotalExcludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalExcludingTax
                myRowM("EInvoiceTotalIncludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalIncludingTax
                myRowM("EInvoiceTotalNetAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalNetAmount
                myRowM("EInvoiceTotalDiscountValue") = paramMyAcCusDebitNoteM.EInvoiceTotalDiscountValue
                myRowM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount
                myRowM("EInvoiceTotalTaxAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalTaxAmount
                myRowM("EInvoiceTotalPayableAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalPayableAmount
                myRowM("EInvoiceRoundingAmount") = paramMyAcCusDebitNoteM.EInvoiceRoundingAmount
                myRowM("AcEInvoicePaymentModeID") = paramMyAcCusDebitNoteM.AcEInvoicePaymentModeID
                myRowM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber
                myRowM("EInvoicePaymentTerms") = paramMyAcCusDebitNoteM.EInvoicePaymentTerms
                myRowM("EInvoicePrePaymentAmount") = paramMyAcCusDebitNoteM.EInvoicePrePaymentAmount

                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
                    myRowM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    myRowM("EInvoicePrePaymentDate") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDate
                End If

                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    myRowM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    myRowM("EInvoicePrePaymentDateTime") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime
                End If

                myRowM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber
                myRowM("EInvoiceBillReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceBillReferenceNumber
                myRowM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusDebitNoteM.EInvoiceIsShippingRecipientApplicable
                myRowM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusDebitNoteM.EInvoiceIsBillingSameAsShipping
                myRowM("EInvoiceShippingRecipientName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientName
                myRowM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine0
                myRowM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine1
                myRowM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine2
                myRowM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                myRowM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressCityName
                myRowM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                myRowM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                myRowM("EInvoiceShippingRecipientTIN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientTIN
                myRowM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber
                myRowM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                myRowM("EInvoiceShippingRecipientRegType") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegType
                myRowM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                myRowM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                myRowM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                myRowM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                myRowM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormReferenceNumber
                myRowM("EInvoiceIncoterms") = paramMyAcCusDebitNoteM.EInvoiceIncoterms
                myRowM("EInvoiceFreeTradeAgreement") = paramMyAcCusDebitNoteM.EInvoiceFreeTradeAgreement
                myRowM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                myRowM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                myRowM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount
                myRowM("EInvoiceAdditionalFeeAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalFeeAmount
                myRowM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled
                myRowM("EInvoiceOtherChargesAmount") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesAmount
                myRowM("EInvoiceOtherChargesReason") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesReason
                myRowM("EInvoiceSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionUUID
                myRowM("EInvoiceValidationUUID") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID
                If paramMyAcCusDebitNoteM.EInvoiceValidationDateTime Is Nothing Then
                    myRowM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    myRowM("EInvoiceValidationDateTime") = paramMyAcCusDebitNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusDebitNoteM.EInvoiceValidationDate Is Nothing Then
                    myRowM("EInvoiceValidationDate") = DBNull.Value
                Else
                    myRowM("EInvoiceValidationDate") = paramMyAcCusDebitNoteM.EInvoiceValidationDate
                End If
                myRowM("EInvoiceValidationLink") = paramMyAcCusDebitNoteM.EInvoiceValidationLink
                myRowM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentUUID
                myRowM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                myRowM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                myRowM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                myRowM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                myRowM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                myRowM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails

                If paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    myRowM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    myRowM("EInvoiceSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate
                End If

                myRowM("EInvoiceSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBy
                myRowM("EInvoiceSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBody

                If paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    myRowM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    myRowM("EInvoiceSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate
                End If

                myRowM("EInvoiceSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBy
                myRowM("EInvoiceSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBody
                myRowM("EInvoiceSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseIsError
                myRowM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                myRowM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorCode
                myRowM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                myRowM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                myRowM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorDetails

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    myRowM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    myRowM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If

                myRowM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBy
                myRowM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBody

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    myRowM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    myRowM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If

                myRowM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBy
                myRowM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBody
                myRowM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseIsError
                myRowM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                myRowM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                myRowM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                myRowM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                myRowM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
                myRowM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                myRowM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    myRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    myRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If

                myRowM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                myRowM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                myRowM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                myRowM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                myRowM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                myRowM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                myRowM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                myRowM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                myRowM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                myRowM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                myRowM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    myRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    myRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    myRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    myRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    myRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    myRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If

                myRowM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                myRowM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                myRowM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                myRowM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                myRowM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    myRowM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    myRowM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    myRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    myRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If

                myRowM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                myRowM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                If paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    myRowM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    myRowM("EInvoiceCancelRequestDate") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate
                End If

                myRowM("EInvoiceCancelRequestBy") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBy
                myRowM("EInvoiceCancelRequestBody") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBody

                If paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    myRowM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    myRowM("EInvoiceCancelResponseDate") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate
                End If

                myRowM("EInvoiceCancelResponseBy") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBy
                myRowM("EInvoiceCancelResponseBody") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBody
                myRowM("EInvoiceCancelResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseIsError
                myRowM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                myRowM("EInvoiceCancelResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorCode
                myRowM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorMessage
                myRowM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorTarget
                myRowM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorDetails
                myRowM("EInvoiceProcessStamp") = paramMyAcCusDebitNoteM.EInvoiceProcessStamp
                myRowM("EInvoiceProcessName") = paramMyAcCusDebitNoteM.EInvoiceProcessName
                myRowM("EInvoiceProcessBy") = paramMyAcCusDebitNoteM.EInvoiceProcessBy

                If paramMyAcCusDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
                    myRowM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    myRowM("EInvoiceProcessStartDate") = paramMyAcCusDebitNoteM.EInvoiceProcessStartDate
                End If

                If paramMyAcCusDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
                    myRowM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    myRowM("EInvoiceProcessEndDate") = paramMyAcCusDebitNoteM.EInvoiceProcessEndDate
                End If

                myRowM("EInvoiceProcessLog") = paramMyAcCusDebitNoteM.EInvoiceProcessLog
                myRowM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl
                myRowM("EInvoiceMatchType") = paramMyAcCusDebitNoteM.EInvoiceMatchType
                myRowM("EInvoiceMatchDocumentNo") = paramMyAcCusDebitNoteM.EInvoiceMatchDocumentNo
                myRowM("EInvoiceMatchReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceMatchReferenceNumber

                ' The row is only added to the local table here, and nothing reaches the database
                ' until Update.
                dtM.Rows.Add(myRowM)

                '------------------------------------------------------------------

                Dim myRowD As DataRow

                ' One new row for each line object, in list order.
                For Each xAcCusDebitNoteD In paramMyAcCusDebitNoteD
                    myRowD = dtD.NewRow
                    myRowD("AcCusDebitNoteDID") = xAcCusDebitNoteD.AcCusDebitNoteDID
                    myRowD("AcCusDebitNoteMID") = xAcCusDebitNoteD.AcCusDebitNoteMID
                    myRowD("ItemNo") = xAcCusDebitNoteD.ItemNo
                    myRowD("ItemDisplaySeq") = xAcCusDebitNoteD.ItemDisplaySeq
                    myRowD("AcCompanyID") = xAcCusDebitNoteD.AcCompanyID
                    myRowD("AcStockID") = xAcCusDebitNoteD.AcStockID
                    myRowD("AcStockUOMID") = xAcCusDebitNoteD.AcStockUOMID
                    myRowD("ItemUnitPrice") = xAcCusDebitNoteD.ItemUnitPrice
                    myRowD("ItemQuantity") = xAcCusDebitNoteD.ItemQuantity
                    myRowD("ItemGrossTotal") = xAcCusDebitNoteD.ItemGrossTotal
                    ' Reference fields that are Nothing are written as DBNull. The same pattern
                    ' recurs for other optional text fields of the line.
                    myRowD("ItemDiscountType") = If(xAcCusDebitNoteD.ItemDiscountType Is Nothing, DBNull.Value, xAcCusDebitNoteD.ItemDiscountType)
                    myRowD("ItemDiscountAmount") = xAcCusDebitNoteD.ItemDiscountAmount
                    myRowD("ItemTotalPrice") = xAcCusDebitNoteD.ItemTotalPrice
                    myRowD("ItemCurrencyRate") = xAcCusDebitNoteD.ItemCurrencyRate
                    myRowD("ItemLocalGrossTotal") = xAcCusDebitNoteD.ItemLocalGrossTotal
                    myRowD("ItemLocalDiscountAmount") = xAcCusDebitNoteD.ItemLocalDiscountAmount
                    myRowD("ItemLocalTotalPrice") = xAcCusDebitNoteD.ItemLocalTotalPrice
                    myRowD("ItemRemark1") = If(xAcCusDebitNoteD.ItemRemark1 Is Nothing, DBNull.Value, xAcCusDebitNoteD.ItemRemark1)
                    myRowD("ItemRemark2") = If(xAcCusDebitNoteD.ItemRemark2 Is Nothing, DBNull.Value, xAcCusDebitNoteD.ItemRemark2)
                    myRowD("MatchIsActive") = xAcCusDebitNoteD.MatchIsActive
                    myRowD("MatchType") = If(xAcCusDebitNoteD.MatchType Is Nothing, DBNull.Value, xAcCusDebitNoteD.MatchType)
                    myRowD("MatchDocumentNo") = If(xAcCusDebitNoteD.MatchDocumentNo Is Nothing, DBNull.Value, xAcCusDebitNoteD.MatchDocumentNo)
                    myRowD("MatchItemNo") = xAcCusDebitNoteD.MatchItemNo
                    myRowD("CreateBy") = If(xAcCusDebitNoteD.CreateBy Is Nothing, DBNull.Value, xAcCusDebitNoteD.CreateBy)
                    myRowD("CreateDate") = If(xAcCusDebitNoteD.CreateDate Is Nothing, DBNull.Value, xAcCusDebitNoteD.CreateDate)
                    myRowD("EditBy") = If(xAcCusDebitNoteD.EditBy Is Nothing, DBNull.Value, xAcCusDebitNoteD.EditBy)
                    myRowD("EditDate") = If(xAcCusDebitNoteD.EditDate Is Nothing, DBNull.Value, xAcCusDebitNoteD.EditDate)
                    myRowD("Stamp") = xAcCusDebitNoteD.Stamp
                    myRowD("AcTaxID") = If(xAcCusDebitNoteD.AcTaxID Is Nothing, DBNull.Value, xAcCusDebitNoteD.AcTaxID)
                    myRowD("ItemIsGSTInclusive") = xAcCusDebitNoteD.ItemIsGSTInclusive
                    myRowD("ItemIsCapitalGoods") = xAcCusDebitNoteD.ItemIsCapitalGoods
                    myRowD("ItemGSTPercent") = xAcCusDebitNoteD.ItemGSTPercent
                    myRowD("ItemUnitPriceInput") = xAcCusDebitNoteD.ItemUnitPriceInput
                    myRowD("ItemUnitPriceWithGST") = xAcCusDebitNoteD.ItemUnitPriceWithGST
                    myRowD("ItemUnitPriceWithoutGST") = xAcCusDebitNoteD.ItemUnitPriceWithoutGST
                    myRowD("ItemGrossTotalWithGST") = xAcCusDebitNoteD.ItemGrossTotalWithGST
                    myRowD("ItemGrossTotalWithoutGST") = xAcCusDebitNoteD.ItemGrossTotalWithoutGST
                    myRowD("ItemDiscountAmountWithGST") = xAcCusDebitNoteD.ItemDiscountAmountWithGST
                    myRowD("ItemDiscountAmountWithoutGST") = xAcCusDebitNoteD.ItemDiscountAmountWithoutGST
                    myRowD("ItemTotalPriceWithGST") = xAcCusDebitNoteD.ItemTotalPriceWithGST
                    myRowD("ItemTotalPriceWithoutGST") = xAcCusDebitNoteD.ItemTotalPriceWithoutGST
                    myRowD("ItemGSTAmount") = xAcCusDebitNoteD.ItemGSTAmount
                    myRowD("ItemLocalGSTAmount") = xAcCusDebitNoteD.ItemLocalGSTAmount
                    myRowD("ItemLocalGrossTotalWithGST") = xAcCusDebitNoteD.ItemLocalGrossTotalWithGST
                    myRowD("ItemLocalGrossTotalWithoutGST") = xAcCusDebitNoteD.ItemLocalGrossTotalWithoutGST
                    myRowD("ItemLocalDiscountAmountWithGST") = xAcCusDebitNoteD.ItemLocalDiscountAmountWithGST
                    myRowD("ItemLocalDiscountAmountWithoutGST") = xAcCusDebitNoteD.ItemLocalDiscountAmountWithoutGST
                    myRowD("ItemLocalTotalPriceWithGST") = xAcCusDebitNoteD.ItemLocalTotalPriceWithGST
                    myRowD("ItemLocalTotalPriceWithoutGST") = xAcCusDebitNoteD.ItemLocalTotalPriceWithoutGST
                    myRowD("AccountNoItem") = xAcCusDebitNoteD.AccountNoItem
                    myRowD("AccountNoGST") = xAcCusDebitNoteD.AccountNoGST
                    myRowD("AcAccountDepartmentID") = xAcCusDebitNoteD.AcAccountDepartmentID
                    myRowD("AcAccountJobID") = xAcCusDebitNoteD.AcAccountJobID
                    myRowD("AcTariffID") = If(xAcCusDebitNoteD.AcTariffID Is Nothing, DBNull.Value, xAcCusDebitNoteD.AcTariffID)
                    myRowD("StockBarcode") = If(xAcCusDebitNoteD.StockBarcode Is Nothing, DBNull.Value, xAcCusDebitNoteD.StockBarcode)
                    myRowD("ItemRemark3") = If(xAcCusDebitNoteD.ItemRemark3 Is Nothing, DBNull.Value, xAcCusDebitNoteD.ItemRemark3)
                    myRowD("AcEInvoiceItemClassificationID") = If(xAcCusDebitNoteD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, xAcCusDebitNoteD.AcEInvoiceItemClassificationID)
                    myRowD("EInvoiceItemDescription") = xAcCusDebitNoteD.EInvoiceItemDescription
                    myRowD("EInvoiceItemUnitPrice") = xAcCusDebitNoteD.EInvoiceItemUnitPrice
                    myRowD("AcEInvoiceItemTaxTypeID") = xAcCusDebitNoteD.AcEInvoiceItemTaxTypeID
                    myRowD("EInvoiceItemTaxRate") = xAcCusDebitNoteD.EInvoiceItemTaxRate
                    myRowD("EInvoiceItemTaxAmount") = xAcCusDebitNoteD.EInvoiceItemTaxAmount
                    myRowD("EInvoiceItemTaxExemptionDetails") = If(xAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, xAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails)
                    myRowD("EInvoiceItemAmountExemptedFromTax") = xAcCusDebitNoteD.EInvoiceItemAmountExemptedFromTax
                    myRowD("EInvoiceItemSubTotal") = xAcCusDebitNoteD.EInvoiceItemSubTotal
                    myRowD("EInvoiceItemTotalExcludingTax") = xAcCusDebitNoteD.EInvoiceItemTotalExcludingTax
                    myRowD("EInvoiceItemQuantity") = xAcCusDebitNoteD.EInvoiceItemQuantity
                    myRowD("EInvoiceItemMeasurement") = If(xAcCusDebitNoteD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, xAcCusDebitNoteD.EInvoiceItemMeasurement)
                    myRowD("EInvoiceItemDiscountRate") = xAcCusDebitNoteD.EInvoiceItemDiscountRate
                    myRowD("EInvoiceItemDiscountAmount") = xAcCusDebitNoteD.EInvoiceItemDiscountAmount
                    myRowD("EInvoiceItemFeeChargeRate") = xAcCusDebitNoteD.EInvoiceItemFeeChargeRate
                    myRowD("EInvoiceItemFeeChargeAmount") = xAcCusDebitNoteD.EInvoiceItemFeeChargeAmount
                    myRowD("EInvoiceItemProductTariffCode") = If(xAcCusDebitNoteD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, xAcCusDebitNoteD.EInvoiceItemProductTariffCode)
                    myRowD("AcEInvoiceItemOriginCountryID") = If(xAcCusDebitNoteD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, xAcCusDebitNoteD.AcEInvoiceItemOriginCountryID)

                    dtD.Rows.Add(myRowD)
                Next

                ' The header is written before the lines, in one transaction, so a failed line
                ' insert rolls the header back.
                myConnection.Open()
                ' Commit runs only after both updates succeed. Leaving the block after an
                ' exception disposes the transaction uncommitted, and SqlTransaction then rolls it
                ' back.
                Using myTransaction As SqlTransaction = myConnection.BeginTransaction()
                    daM.SelectCommand.Transaction = myTransaction
                    daD.SelectCommand.Transaction = myTransaction
                    ' Update runs the generated insert for each added row of the table.
                    daM.Update(dtM)
                    daD.Update(dtD)
                    myTransaction.Commit()
                End Using
            End Using

            ' Reached only after Commit, so True always means both the header and its lines are
            ' stored.
            myResult = True
        Catch ex As Exception
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Runs the posting procedure for one saved note on its own connection, outside the save
    ''' transaction. It returns False with the error message on failure.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusDebitNoteM As AcCusDebitNoteM,
                                          ByRef paramError As String) As Boolean
        Dim myResult As Boolean = False

        Try
            Using myConnection As New SqlConnection(myDBConnection.DBConnectionString)
                myConnection.Open()

                ' CommandTimeout of 600 seconds gives the procedure up to ten minutes before the
                ' call fails.
                Dim myCommand = New SqlCommand("EXEC pfPostCusDebitNoteEInvoice @AcCusDebitNoteMID",
                                               myConnection) With {.CommandType = CommandType.Text,
                                                                   .CommandTimeout = 600}

                ' The note ID is the only input the procedure receives.
                myCommand.Parameters.AddWithValue("AcCusDebitNoteMID", paramMyAcCusDebitNoteM.AcCusDebitNoteMID)

                ' Any error the procedure raises becomes an exception here and is returned through
                ' paramError.
                myCommand.ExecuteNonQuery()
                myConnection.Close()
            End Using

            myResult = True
        Catch ex As Exception
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Adds the required column names to FExpectedColumnList. The order here sets the order of
    ''' names in the missing-column message, and the customer column is left out because it is
    ''' optional.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()

        With FExpectedColumnList
            'Document Master Fields 
            .Add(colNameDocDate)
            .Add(colNameDocNumber)

            'Document Detail Fields 
            .Add(colNameDocItemRemark)
            .Add(colNameDocItemDebitAmountExcludingTax)
            .Add(colNameDocItemDebitAmountTax)
            .Add(colNameDocItemDebitAmountIncludingTax)

            'E-Invoice Field
            .Add(colNameDocEinvoiceRegNameBuyer)
            .Add(colNameDocEinvoiceCountryID)
            .Add(colNameDocCurrency)
            .Add(colNameDocCurrencyRate)
        End With

    End Sub

    ''' <summary>
    ''' Returns True only when every name in FExpectedColumnList is a column of the first table.
    ''' Each missing name is added to paramColumnsNotFound in list order. A file without Tax Amount
    ''' and DN Currency yields those two names and False. An exception, such as a DataSet with no
    ''' table, also yields False.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim result As Boolean = False

        Try
            Dim myErrCount As Integer = 0

            For Each myGridCol As String In FExpectedColumnList
                ' IndexOf returns -1 for a name that is not a column, and each such name is
                ' counted and collected.
                If dsExcelImported.Tables(0).Columns.IndexOf(myGridCol) < 0 Then
                    myErrCount += 1
                    paramColumnsNotFound.Add(myGridCol)
                End If
            Next

            ' One missing column is enough for False.
            If myErrCount = 0 Then
                result = True
            Else
                result = False
            End If
        Catch ex As Exception
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' True when the first table has the Customer ID column. False when it does not, or when
    ''' reading the table throws.
    ''' </summary>
    Private Function IsExcelContainCustomerColumn(ByVal dsExcelImported As DataSet) As Boolean
        Dim result As Boolean = False

        Try
            If dsExcelImported.Tables(0).Columns.IndexOf(colNameDocCardID) >= 0 Then
                result = True
            End If
        Catch ex As Exception
            result = False
        End Try

        Return result
    End Function

End Class
