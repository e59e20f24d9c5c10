Imports System.IO
Imports System.Data.SqlClient
Imports DevExpress.Utils
Imports FlexCel.Core
Imports ValbeRo.EldeNix.DynaMod.Models
Imports SmartAccLibrary

''' <summary>
''' Integration task that imports customer refund notes from spreadsheet files in ImportPath. For
''' each file it checks columns, then locations, customers, payment methods and stock/UOM pairs. It
''' then saves and posts each new document and moves the file to Processed, or to Error when columns
''' are missing.
''' </summary>
Public Class SmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced at the start of each DoSyncData run. Company settings and customer records in
    ''' DoCalculate are loaded through it.
    ''' </summary>
    Dim myConnection As New SqlConnection()

    ''' <summary>
    ''' Filled by DoInit_ExpectedColumnList and read by IsValidExcelColumns.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    
    ''' <summary>
    ''' Adds nothing of its own. The trigger method goes unchanged to the base implementation, so
    ''' whatever a scheduled run and a manual run do differently is decided there and not in this
    ''' class.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' The constructor only records which integration task this is. The connection, the expected
    ''' column list, the company settings and the e-invoice client are all built at the start of
    ''' each DoSyncData run, so every run begins with fresh state, even on the same instance.
    ''' </summary>
    Public Sub New()
        'set log title
        AcIntegrationTaskMID = IntegrationTaskEnum.CA_IMPORT_CUS_REFUND_NOTE
    End Sub

    ''' <summary>
    ''' Runs the whole import. Per file: read the first table, check the columns, run the lookups in
    ''' sequence, then calculate, save and post each document not yet in the database, and move the
    ''' file.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        'don't change this code and log title
        MyBase.DoSyncData()

        Dim myStartDate As DateTime = DateAndTime.Now
        Dim myStartDateText As String = myStartDate.ToString("yyyy-MM-dd HH:mm:ss.fff")

        ' Counts files, not spreadsheet rows or documents. It goes up by one for each file the
        ' loop starts, including files that later fail the column check or a lookup, so three
        ' files give 3 whatever their contents.
        Dim myProcessRecordCount As Integer = 0
        ' Starts empty for each run and is kept as a local of this method.
        Dim myRemark As String = String.Empty

        ' Must run before IsValidExcelColumns, which reads the list.
        DoInit_ExpectedColumnList()

        'replace your sync method code below
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' Read once per run and shared by every document for account numbers, supplier e-invoice
        ' data and the e-invoice effective-date check.
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Created once per run. Only its EInvoiceVersion is read, when the header is built.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' One handler covers the whole run. An exception from any file ends the run at once,
        ' including a failed calculation, save or post that the document loop rethrows. Files
        ' after the current one wait for the next run, and notes already saved and posted stay in
        ' the database.
        Try

            Dim mySmartComLib As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            'your sync method code here.
            Dim myTotalRecord As Integer = 0
            ' Decides the final status of the run. It is set when a file goes to Error or when a
            ' lookup marks a file Failed. It is read once, after the loop, because SyncStatus
            ' itself is reset to Success at the start of every file and cannot carry a failure
            ' forward.
            Dim myHasFailedFile As Boolean = False
            ' Counts files started and feeds only the progress text, so the second of five files
            ' shows as [2/5 files].
            Dim myTotalProcessed As Integer = 0
            ' Set once from the number of matching files and used both as the progress bar maximum
            ' and in the progress text.
            Dim myTotalFile As Integer = 0

            ' Both values come from the task settings held by the base class. The mask is passed
            ' to Directory.GetFiles as a search pattern, so the usual * and ? wildcards apply to
            ' file names in the import folder.
            Dim myImportPath As String = ImportPath
            Dim myFileMask As String = FileFormatFileName

            ' Both target folders sit inside the import folder and are built from it with
            ' Path.Combine. Neither is created here: each is created only when the first file
            ' needs it.
            Dim myErrorPath As String = IO.Path.Combine(myImportPath, "Error")
            Dim myProcessedPath As String = IO.Path.Combine(myImportPath, "Processed")

            ' TopDirectoryOnly keeps the Error and Processed subfolders, which sit inside the
            ' import path, out of the scan. Only names matching the file mask are taken.
            Dim fileEntries As String() = Directory.GetFiles(myImportPath, myFileMask, System.IO.SearchOption.TopDirectoryOnly)
            ' sort by files name
            Array.Sort(fileEntries)

            ' count files
            myTotalFile = fileEntries.Length

            ' The bar counts files, not rows or documents. With three files the maximum is 3, and
            ' the bar steps once as each file starts, before its checks. With no matching files
            ' the loop never runs, and the run ends as Success.
            pbarMaster.Properties.Maximum = myTotalFile
            pbarMaster.Position = 0

            ' Files are handled one after another in name order. Each goes through reading, the
            ' column check, up to four lookups, then document building. A file is moved only when
            ' it fails the column check, which sends it to Error, or when every document has been
            ' saved, posted or skipped, which sends it to Processed.
            For Each fileName In fileEntries

                ' Reset at the start of every file, so a lookup failure in one file does not stop
                ' the checks of the next.
                SyncStatus = SyncStatusEnum.Success

                myTotalProcessed += 1
                ' Rises with myTotalProcessed, once per file started.
                myProcessRecordCount += 1

                ' The n0 format adds group separators and no decimals, so a count of 1200 shows as
                ' 1,200 under a culture that groups with commas.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", fileName, myTotalProcessed.ToString("n0"), myTotalFile.ToString("n0"))

                ' Every progress message is also written to the log, so the log shows which file
                ' was open when a later error was raised.
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1

                ' Lets the form repaint the label and the bar while this loop keeps the thread
                ' busy.
                Application.DoEvents()

                ' Collects the column error text for this file only. It goes to the log, while the
                ' same lines are also added to SyncErrorLog.
                Dim myErrorMessage As New Text.StringBuilder

                'import excel file
                Dim smartExcel As New SmartExcelLib
                ' The library reads the whole file into a DataSet. Only Tables(0) is used anywhere
                ' below, so any further table the DataSet holds is ignored by the checks and by
                ' the import.
                smartExcel.DoImportFile(fileName, True)
                ' Every later step reads this one DataSet, so the file is read only once per run
                ' even though the lookups and the document loop each make their own views of the
                ' first table.
                Dim dsImportedData As DataSet = smartExcel.DatasetForProcessing

                'your sync method code here.
                lblProgress.Text = String.Format("Rows detected: {0}", dsImportedData.Tables(0).Rows.Count.ToString("n0"))

                DoAddLog(lblProgress.Text)

                Application.DoEvents()

                ' A new list for each file, so missing names from one file never appear in the
                ' report of the next.
                Dim myColumnsFound As New List(Of String)

                ' Columns beyond the expected list are allowed. Only missing names fail the file,
                ' and the check runs before anything reads a column by name.
                If IsValidExcelColumns(dsImportedData, myColumnsFound) = False Then

                    ' A blank line first, so each rejected file starts its own block in the
                    ' message.
                    myErrorMessage.AppendLine()
                    ' myColumnsFound holds the columns that were not found, so every name listed
                    ' below is one the file lacks.
                    myErrorMessage.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", fileName, vbCrLf))
                    ' The same block is appended to SyncErrorLog after whatever that log already
                    ' holds, so a run with two rejected files reports both blocks one after the
                    ' other.
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", fileName, vbCrLf))

                    ' One line per missing column, in the order of the expected list. A file
                    ' lacking both TERMS and Seq lists TERMS first, because TERMS is added to the
                    ' list before Seq.
                    For Each myColumnFound In myColumnsFound

                        myErrorMessage.AppendLine(String.Format("{0}", myColumnFound))
                        SyncErrorLog.AppendLine(String.Format("{0}", myColumnFound))

                    Next

                    ' The log gets the whole block in one call, after all the names have been
                    ' collected, so the heading and its names stay together in the log.
                    DoAddLog(myErrorMessage.ToString)

                    ' Created on first need. CreateDirectory also succeeds when the folder already
                    ' exists, so the Exists test only saves a call.
                    If IO.Directory.Exists(myErrorPath) = False Then
                        IO.Directory.CreateDirectory(myErrorPath)
                    End If

                    Try
                        ' Same copy-then-delete move as for processed files, so an earlier error
                        ' file with the same name is replaced. If Delete fails after the copy, the
                        ' original stays and is validated again on the next run.
                        System.IO.File.Copy(fileName, Path.Combine(myErrorPath, Path.GetFileName(fileName)), True)
                        System.IO.File.Delete(fileName)

                    Catch ex As Exception

                        ' A failed move is recorded, but processing goes on with the next file.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myErrorPath, ex.Message))

                    End Try

                    ' Skips all lookups for a file whose columns are incomplete, since they read
                    ' those columns by name.
                    myHasFailedFile = True
                    ' Jumps straight to the next file, so the status test at the bottom of the
                    ' loop is not reached for this file. That is why myHasFailedFile is set just
                    ' before this line.
                    Continue For

                End If

                'check location
                Dim myDVForCheckLocation As DataView = New DataView(dsImportedData.Tables(0))

                ' The name must match the one in the expected list exactly. The column check has
                ' already confirmed it exists, and ToTable throws for a column the table does not
                ' have.
                Dim myColumnsForCheckLocation() As String = {"Location ID"}

                ' Distinct values only, so each location is queried once: fifty rows over two
                ' locations make two lookups.
                Dim myDTForCheckLocation As DataTable = myDVForCheckLocation.ToTable(True, myColumnsForCheckLocation)

                'check
                Dim myResultForLocation As New Text.StringBuilder

                ' A blank cell gives an empty ID, which is looked up like any other value. Whether
                ' an empty ID counts as found depends only on IsLocationExists.
                For Each myRow As DataRow In myDTForCheckLocation.Rows

                    ' A blank cell holds DBNull, whose ToString gives an empty string, so the ID
                    ' here is never Nothing.
                    Dim myLocationID As String = myRow.Item("Location ID").ToString

                    ' Every distinct value is checked even after a miss, so the log lists all
                    ' unknown IDs in one run.
                    If SmartIntegrationLib.IsLocationExists(myLocationID, myDBConnection) = False Then

                        ' The same message goes to the live log and to SyncErrorLog, so it is seen
                        ' while the run is going and again in the error text of the run.
                        DoAddLog(String.Format("Location ID: {0} not found.", myLocationID))
                        myResultForLocation.AppendLine(String.Format("Location ID: {0} not found.", myLocationID))
                        SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", myLocationID))

                        ' Setting Failed here blocks every later check and the whole import for
                        ' this file. Such a file is moved neither to Error nor to Processed, so it
                        ' stays in the import folder and is checked again on the next run.
                        Me.SyncStatus = SyncStatusEnum.Failed

                    End If

                Next

                '#################################################################################################################
                If SyncStatus <> SyncStatusEnum.Failed Then

                    'check customer id
                    Dim myDVForCheckCustomer As DataView = New DataView(dsImportedData.Tables(0))

                    ' Reached only when every location was found. A file with both bad locations
                    ' and bad customers reports only the locations until those are corrected.
                    Dim myColumnsForCheckCustomer() As String = {"Customer ID"}

                    ' As with locations, each distinct customer ID is looked up once against the
                    ' database however many lines carry it.
                    Dim myDTForCheckCustomer As DataTable = myDVForCheckCustomer.ToTable(True, myColumnsForCheckCustomer)

                    'check
                    Dim myResultForCustomer As New Text.StringBuilder

                    ' Every distinct ID is checked even after a miss, so all unknown customers of
                    ' the file are reported together.
                    For Each myRow As DataRow In myDTForCheckCustomer.Rows

                        Dim myCustomerID As String = myRow.Item("Customer ID").ToString

                        ' A customer found here is loaded in full later, in DoCalculate, through
                        ' AcCustomer, which supplies its ship-to and e-invoice fields for the
                        ' note.
                        If SmartIntegrationLib.IsExists_AcCustomerID(myCustomerID, myDBConnection) = False Then

                            DoAddLog(String.Format("Customer ID: {0} not found.", myCustomerID))
                            myResultForCustomer.AppendLine(String.Format("Customer ID: {0} not found.", myCustomerID))
                            SyncErrorLog.AppendLine(String.Format("Customer ID: {0} not found.", myCustomerID))

                            ' Failed here skips the payment method and stock checks for this file.
                            ' The file stays in the import folder, as it does after a bad
                            ' location.
                            Me.SyncStatus = SyncStatusEnum.Failed

                        End If

                    Next

                    ' Payment methods are checked only when every location and customer of the
                    ' file was found.
                    If SyncStatus <> SyncStatusEnum.Failed Then

                        'check billpaymentmethodid
                        Dim myDVForCheckBillPayment As DataView = New DataView(dsImportedData.Tables(0))

                        ' Each payment method found here is read again in DoCalculate through
                        ' GetBillPaymentMethodInfo, for the payment account and the bank charge
                        ' account of the payment line.
                        Dim myColumnsForCheckBillPayment() As String = {"Bill Payment Method ID"}

                        Dim myDTForCheckBillPayment As DataTable = myDVForCheckBillPayment.ToTable(True, myColumnsForCheckBillPayment)

                        'check
                        Dim myResultForBillPayment As New Text.StringBuilder

                        For Each myRow As DataRow In myDTForCheckBillPayment.Rows

                            Dim myBillPaymentMethodID As String = myRow.Item("Bill Payment Method ID").ToString

                            ' The lookup uses only the payment method ID, without the company ID
                            ' that the stock check passes.
                            If SmartIntegrationLib.IsExists_AcBillPaymentMethodID(myBillPaymentMethodID, myDBConnection) = False Then

                                DoAddLog(String.Format("Bill Payment Method ID: {0} not found.", myBillPaymentMethodID))
                                myResultForBillPayment.AppendLine(String.Format("Bill Payment Method ID: {0} not found.", myBillPaymentMethodID))
                                SyncErrorLog.AppendLine(String.Format("Bill Payment Method ID: {0} not found.", myBillPaymentMethodID))

                                ' As with the earlier checks, one miss is enough to block the rest
                                ' of this file while the loop still lists every other unknown
                                ' method.
                                Me.SyncStatus = SyncStatusEnum.Failed

                            End If

                        Next

                        ' The stock check is the last gate. Passing it is what lets documents be
                        ' built and saved for this file.
                        If SyncStatus <> SyncStatusEnum.Failed Then

                            'check
                            Dim myDVForCheckStock As DataView = New DataView(dsImportedData.Tables(0))

                            ' Each distinct Stock ID and UOM ID combination is checked once,
                            ' together with the company ID.
                            Dim myColumnsForCheckStock() As String = {"Stock ID", "UOM ID"}

                            ' Example: rows with A and PCS, A and PCS again, and A and BOX give
                            ' two lookups, one for A with PCS and one for A with BOX.
                            Dim myDTForCheckStock As DataTable = myDVForCheckStock.ToTable(True, myColumnsForCheckStock)

                            Dim myResult As New Text.StringBuilder

                            For Each myRow As DataRow In myDTForCheckStock.Rows

                                Dim myStockID As String = myRow.Item("Stock ID").ToString
                                Dim myUOMID As String = myRow.Item("UOM ID").ToString

                                ' The lookup is by the pair within the company of this task, not
                                ' by stock alone. A stock that exists under another unit of
                                ' measure still counts as not found for this pair.
                                If SmartIntegrationLib.IsExists_StockID_UomID(AcCompanyID, myStockID, myUOMID, myDBConnection) = False Then

                                    DoAddLog(String.Format("Stock ID: {0}; UOM ID: {1} not found.", myStockID, myUOMID))
                                    myResult.AppendLine(String.Format("Stock ID: {0}; UOM ID: {1} not found.", myStockID, myUOMID))
                                    SyncErrorLog.AppendLine(String.Format("Stock ID: {0}; UOM ID: {1} not found.", myStockID, myUOMID))

                                    ' One missing pair is enough to hold back every document of
                                    ' the file, including documents whose own lines are all valid.
                                    Me.SyncStatus = SyncStatusEnum.Failed

                                End If

                            Next

                            If SyncStatus <> SyncStatusEnum.Failed Then

                                ' Runs once per file before any document is built. Field(Of
                                ' String) needs the column to hold text; a column read as numbers
                                ' makes the cast throw and ends the run. Blank cells come through
                                ' as Nothing.
                                SmartIntegrationLib.DoAddSalesmans((From row In dsImportedData.Tables(0).Rows Select CType(row, DataRow).Field(Of String)("Salesman ID")).Distinct.ToList, myDBConnection)
                                ' Terms are handled the same way from the TERMS column. Distinct
                                ' removes repeats, so a term used on ten lines is passed once.
                                ' Both lists are taken from every row of the file, not from one
                                ' document.
                                SmartIntegrationLib.DoAddTerms((From row In dsImportedData.Tables(0).Rows Select CType(row, DataRow).Field(Of String)("TERMS")).Distinct.ToList, myDBConnection)

                                ' One entry per document number. All lines with that number form
                                ' one note.
                                Dim myDocumentNoteMList As List(Of String) = (From row In dsImportedData.Tables(0).Rows Select CType(row, DataRow).Field(Of String)("Document Number")).Distinct.ToList()

                                ' Counts documents started in this file, for the progress text
                                ' only.
                                Dim myDocumentCount As Integer = 0
                                ' The number of distinct document numbers, shown as the total in
                                ' the progress text, such as [3/8 documents].
                                Dim myDocument As Integer = myDocumentNoteMList.Count

                                ' Each document is checked, built, saved and posted before the
                                ' next one starts. A failure part way through leaves the earlier
                                ' documents of the file saved and posted, while the file itself
                                ' stays in the import folder.
                                For Each myDocumentNote In myDocumentNoteMList

                                    myDocumentCount += 1

                                    ' Shows the document number as read from the sheet, which is
                                    ' also the ID the note is saved under.
                                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", myDocumentNote, myDocumentCount.ToString("n0"), myDocument.ToString("n0"))

                                    DoAddLog(lblProgress.Text)

                                    Application.DoEvents()

                                    ' A note ID already in the database is skipped rather than
                                    ' replaced. Re-running a file therefore imports only the
                                    ' documents not yet saved.
                                    If SmartIntegrationLib.IsExists_AcCusRefundNoteMID(myDocumentNote, myDBConnection) = False Then

                                        ' Printed only for a note ID not yet in the database.
                                        ' Existing notes get the skip message instead.
                                        DoAddLog(String.Format("Creating New Document: {0}", myDocumentNote))

                                        Application.DoEvents()

                                        'extract detail data

                                        Dim myDVForM As DataView = New DataView(dsImportedData.Tables(0))

                                        ' The filter is written with a @DocumentNumber
                                        ' placeholder. SetParameter gives it the document number,
                                        ' and GenerateScript(False) produces the text assigned to
                                        ' RowFilter below.
                                        Dim mySCForFilterM As SymeTra = New SymeTra("[Document Number] = @DocumentNumber#s")

                                        mySCForFilterM.SetParameter("DocumentNumber", myDocumentNote, True)

                                        ' The same filter selects the header columns here and the
                                        ' line columns at myDVForD, so both come from the same
                                        ' rows of the sheet.
                                        myDVForM.RowFilter = mySCForFilterM.GenerateScript(False)

                                        ' DoCalculate reads these columns by name from the table
                                        ' built here. A name dropped from this list makes its Item
                                        ' lookup throw there, which ends the run.
                                        Dim myColumnsForM() As String = {"Document Date", "Document Number", "Document Number Original", "Bill Payment Method ID", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark", "Location ID"}
                                        ' With distinct set to False, one row per spreadsheet line
                                        ' of the document is kept, and each row repeats the header
                                        ' columns of that line.
                                        Dim myDtForM As DataTable = myDVForM.ToTable(False, myColumnsForM)

                                        ' The header values logged below come from the first line
                                        ' of the document. The whole table, with the header
                                        ' columns of every line, is still handed to DoCalculate.
                                        For Each drData As DataRow In myDtForM.Rows

                                            ' These values are read as text for the log only. None
                                            ' of them is passed on, because DoCalculate reads the
                                            ' row again for itself.
                                            Dim myDocumentDate As String = drData.Item("Document Date").ToString
                                            Dim myDocumentNoOriginal As String = drData.Item("Document Number Original").ToString
                                            Dim myBillPaymentMethodID As String = drData.Item("Bill Payment Method ID").ToString
                                            Dim myCustomerID As String = drData.Item("Customer ID").ToString
                                            Dim mySalesmanID As String = drData.Item("Salesman ID").ToString
                                            Dim myTermID As String = drData.Item("TERMS").ToString
                                            Dim myDocumentReference As String = drData.Item("Document Reference").ToString
                                            Dim myDocumentRemark As String = drData.Item("Document Remark").ToString

                                            ' Logs the raw cell text. The value is parsed later in
                                            ' DoCalculate.
                                            DoAddLog(String.Format("Document Date: {0}", myDocumentDate))
                                            ' A blank original number is logged as empty text, and
                                            ' the note then links to an empty invoice ID.
                                            DoAddLog(String.Format("Document Number Original: {0}", myDocumentNoOriginal))
                                            DoAddLog(String.Format("Bill Payment Method ID: {0}", myBillPaymentMethodID))
                                            DoAddLog(String.Format("Customer ID : {0}", myCustomerID))
                                            DoAddLog(String.Format("Salesman ID : {0}", mySalesmanID))
                                            DoAddLog(String.Format("AcTerm ID : {0}", myTermID))
                                            DoAddLog(String.Format("Document Reference : {0}", myDocumentReference))
                                            DoAddLog(String.Format("Document Remark : {0}", myDocumentRemark))

                                            Application.DoEvents()

                                            ' A fresh view over the full table, so setting its
                                            ' filter does not affect myDVForM.
                                            Dim myDVForD As DataView = New DataView(dsImportedData.Tables(0))

                                            myDVForD.RowFilter = mySCForFilterM.GenerateScript(False)

                                            ' Line columns for both the logging pass below and the
                                            ' line loop in DoCalculate. Seq is in the expected
                                            ' list but is not taken here, and no sort is set on
                                            ' the view.
                                            Dim myColumnsForD() As String = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification"}
                                            Dim myDTForD As DataTable = myDVForD.ToTable(False, myColumnsForD)

                                            ' Numbers the lines from 1 for the log only.
                                            ' DoCalculate keeps its own count for ItemNo, and
                                            ' counting the same rows in the same way it reaches
                                            ' the same numbers.
                                            Dim myCount As Integer = 0

                                            ' This pass only parses and logs the lines.
                                            ' DoCalculate reads the same rows again to build them.
                                            For Each drDataD As DataRow In myDTForD.Rows

                                                myCount += 1

                                                Dim myStockId As String = drDataD.Item("Stock ID").ToString
                                                Dim myStockUOMId As String = drDataD.Item("UOM ID").ToString
                                                Dim myItemRemark1 As String = drDataD.Item("Item Remark 1").ToString
                                                Dim myQuantity As Decimal = 0
                                                Dim myUnitPrice As Decimal = 0
                                                Dim myDiscount As Decimal = 0
                                                Dim myTaxString As String = drDataD.Item("Tax").ToString
                                                Dim myTaxAmt As Decimal = 0
                                                Dim myAmount As Decimal = 0
                                                Dim myClassification As String = drDataD.Item("Classification").ToString
                                                Dim myItemTaxInclusive As Integer = 0

                                                ' A blank cell reads as an empty string, because
                                                ' DBNull.ToString returns one, so blank numeric
                                                ' cells stay 0. Text that is not a number throws
                                                ' here, before DoCalculate, and ends the run.
                                                If String.IsNullOrEmpty(drDataD.Item("TaxInclusive").ToString) = False Then
                                                    ' When the cell holds a number, Convert.ToInt32
                                                    ' rounds it to the nearest whole number, with halves
                                                    ' going to the even one: 0.4 and 0.5 give 0, while
                                                    ' 1.6 gives 2. Text must hold a whole number, or the
                                                    ' conversion throws.
                                                    myItemTaxInclusive = Convert.ToInt32(drDataD.Item("TaxInclusive"))
                                                End If

                                                If String.IsNullOrEmpty(drDataD.Item("TaxAmt").ToString) = False Then
                                                    ' Text cells are parsed with the current culture of
                                                    ' the machine. A value such as 3,60 is read one way
                                                    ' where the comma is the decimal separator and
                                                    ' another way where it groups thousands.
                                                    myTaxAmt = Convert.ToDecimal(drDataD.Item("TaxAmt"))
                                                End If

                                                If String.IsNullOrEmpty(drDataD.Item("Quantity").ToString) = False Then
                                                    ' Quantity may be fractional or negative. Nothing
                                                    ' here checks its sign or its range.
                                                    myQuantity = Convert.ToDecimal(drDataD.Item("Quantity"))
                                                End If

                                                If String.IsNullOrEmpty(drDataD.Item("Unit Price").ToString) = False Then
                                                    ' A cell holding only spaces is not empty, so it
                                                    ' reaches Convert and throws. Only a truly blank
                                                    ' cell is skipped and stays 0.
                                                    myUnitPrice = Convert.ToDecimal(drDataD.Item("Unit Price"))
                                                End If

                                                If String.IsNullOrEmpty(drDataD.Item("Discount").ToString) = False Then
                                                    myDiscount = Convert.ToDecimal(drDataD.Item("Discount"))
                                                End If

                                                If String.IsNullOrEmpty(drDataD.Item("Amount").ToString) = False Then
                                                    ' Amount is parsed and logged here, but DoCalculate
                                                    ' computes the line total itself from price,
                                                    ' quantity and discount and does not read this
                                                    ' column.
                                                    myAmount = Convert.ToDecimal(drDataD.Item("Amount"))
                                                End If

                                                DoAddLog(String.Format("   Item No: {0}", myCount.ToString))
                                                DoAddLog(String.Format("   Stock ID: {0}", myStockId))
                                                DoAddLog(String.Format("   UOM ID: {0}", myStockUOMId))
                                                DoAddLog(String.Format("   Item Remark 1 : {0}", myItemRemark1))
                                                ' N0 rounds only the logged text; a quantity of 2.5
                                                ' is kept as 2.5.
                                                DoAddLog(String.Format("   Quantity : {0}", myQuantity.ToString("N0")))
                                                ' N2 shows two decimals in the log. A price of
                                                ' 12.345 is logged as 12.35, or as 12.34 if the
                                                ' culture rounds halves down, while the value itself
                                                ' keeps all its digits.
                                                DoAddLog(String.Format("   Unit Price : {0}", myUnitPrice.ToString("N2")))
                                                DoAddLog(String.Format("   Discount : {0}", myDiscount.ToString("N2")))
                                                ' The Tax column is logged as text and is not
                                                ' parsed. The line tax comes only from TaxAmt, and
                                                ' the inclusive flag only from TaxInclusive.
                                                DoAddLog(String.Format("   Tax : {0}", myTaxString))
                                                DoAddLog(String.Format("   TaxAmt : {0}", myTaxAmt.ToString("N2")))
                                                DoAddLog(String.Format("   Amount : {0}", myAmount.ToString("N2")))
                                                ' Classification from the sheet is logged only.
                                                ' DoCalculate does not read it again.
                                                DoAddLog(String.Format("   Classification : {0}", myClassification))

                                                Application.DoEvents()

                                            Next

                                            'module
                                            Dim myAcCusRefundNoteM As New AcCusRefundNoteM
                                            ' Fresh objects for each document. DoCalculate
                                            ' replaces all three through its ByRef parameters when
                                            ' it builds a note, and leaves them unchanged when the
                                            ' header table it receives has no rows.
                                            Dim myAcCusRefundNoteDList As New List(Of AcCusRefundNoteD)
                                            Dim myAcCusRefundNotePay As New AcCusRefundNotePay

                                            ' Filled only on failure, with the message DoCalculate
                                            ' caught. That message becomes the exception text and
                                            ' then the text in SyncErrorLog.
                                            Dim myResultData As String = String.Empty

                                            ' A failed calculation is turned into an exception, so
                                            ' the outer Catch ends the run with this message in
                                            ' SyncErrorLog. Saving and posting below follow the
                                            ' same rule.
                                            If DoCalculate(myDtForM, myDTForD, myAcCusRefundNoteM, myAcCusRefundNoteDList, myAcCusRefundNotePay, myCompanySetting, myEInvoiceApiClient, myResultData) = False Then
                                                Throw New Exception(myResultData)
                                            End If

                                            lblProgress.Text = String.Format("Saving document: {0}...", myDocumentNote)

                                            DoAddLog(lblProgress.Text)

                                            Application.DoEvents()

                                            Dim myResultDataSaving As String = String.Empty

                                            'save to db
                                            If DoSaveToDatabase(myAcCusRefundNoteM, myAcCusRefundNoteDList, myAcCusRefundNotePay, myResultDataSaving) = False Then
                                                ' A save failure ends the run before posting, so no
                                                ' post runs for a note that was not stored. The
                                                ' transaction inside DoSaveToDatabase leaves none of
                                                ' that note's rows behind.
                                                Throw New Exception(myResultDataSaving)
                                            End If

                                            lblProgress.Text = String.Format("Posting document: {0}...", myDocumentNote)

                                            DoAddLog(lblProgress.Text)

                                            Application.DoEvents()

                                            Dim myResultDataPosting As String = String.Empty

                                            ' Posting runs only after the save has committed, and
                                            ' on a separate connection. If the post throws, the
                                            ' saved note stays, and on the next run the note ID
                                            ' check skips it as existing, so this task does not
                                            ' post it again.
                                            If DoPostingTransaction(myAcCusRefundNoteM, myResultDataPosting) = False Then
                                                Throw New Exception(myResultDataPosting)
                                            End If

                                            ' One pass per document; the other rows repeat the same header.
                                            Exit For

                                        Next

                                    Else

                                        ' The check compares the note ID only. The content of the
                                        ' existing note is not compared with the sheet, so changed
                                        ' lines for an existing number are not imported.
                                        DoAddLog(String.Format("Record skipped due to Document already exists: {0}", myDocumentNote))

                                        Application.DoEvents()

                                    End If

                                Next

                                ' Reached only when every document of the file was saved and
                                ' posted, or skipped as existing. Any exception above leaves the
                                ' file in the import folder instead.
                                If IO.Directory.Exists(myProcessedPath) = False Then
                                    ' Created on first need, in the same way as the Error folder.
                                    IO.Directory.CreateDirectory(myProcessedPath)
                                End If

                                Try
                                    ' Copy with overwrite, then Delete, rather than File.Move,
                                    ' which on .NET Framework fails when the target name already
                                    ' exists. A file sent again under the same name replaces the
                                    ' earlier copy in Processed.
                                    System.IO.File.Copy(fileName, Path.Combine(myProcessedPath, Path.GetFileName(fileName)), True)
                                    ' Delete runs only after the copy has succeeded, so a failed
                                    ' copy leaves the file in place and nothing is lost.
                                    System.IO.File.Delete(fileName)

                                Catch ex As Exception

                                    ' A failed move is written only to the log, not to
                                    ' SyncErrorLog. A file left behind is read again on the next
                                    ' run, where its documents are skipped as existing.
                                    DoAddLog(ex.Message)

                                    ' The progress display is refreshed even when the move fails,
                                    ' before the loop goes on to the next file.
                                    Application.DoEvents()

                                End Try

                            End If

                        End If

                    End If

                End If
                '#################################################################################################################

                ' A file held back by a failed lookup marks the run Failed.
                If SyncStatus = SyncStatusEnum.Failed Then myHasFailedFile = True

            Next

            ' Reached after the last file even when some files failed lookups or went to Error.
            ' Those results show only in the final status and in the logs.
            lblProgress.Text = "Process completed."

            Application.DoEvents()

            ' Example: three files, where one went to Error and two imported, give Failed; three
            ' clean files give Success. The status values set for each file along the way are
            ' replaced here.
            SyncStatus = If(myHasFailedFile, SyncStatusEnum.Failed, SyncStatusEnum.Success)

        Catch ex As Exception

            ' Reached when any exception leaves the loop. Files after the one in progress are not
            ' touched until the next run.
            lblProgress.Text = "Process completed with errors."

            SyncStatus = SyncStatusEnum.Failed

            ' Only the message is kept, not the stack trace. A failure inside DoCalculate,
            ' DoSaveToDatabase or DoPostingTransaction therefore shows the text those methods
            ' passed up.
            SyncErrorLog.AppendLine(ex.Message)

            Application.DoEvents()

        End Try

    End Sub

    ''' <summary>
    ''' Builds the header, the lines and the single payment line of one note from the header rows
    ''' and line rows of one document. Nothing is written to the database here. Returns False with
    ''' the exception message in paramError on any failure.
    ''' </summary>
    Private Function DoCalculate(paramCusRefundNoteM As DataTable, ByVal paramCusRefundNoteD As DataTable, ByRef paramAcCusRefundNoteM As AcCusRefundNoteM, ByRef paramAcCusRefundNoteD As List(Of AcCusRefundNoteD), ByRef paramAcCusRefundNotePay As AcCusRefundNotePay, ByVal paramCompanySetting As SmartCompanySystemSetting, ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean

        ' Default result, so any path that skips the final assignment reports failure.
        DoCalculate = False

        ' Any exception during the build is caught below and turned into a False result, for
        ' example a date that fails ParseExact or a number cell that fails conversion.
        Try

            ' Audit user stamped on the header, the lines and the payment.
            Dim myDefaultUser As String = "SMART"
            ' One timestamp serves every row of the note, so header, lines and payment carry the
            ' same create and edit dates.
            Dim myDefaultDateTime As DateTime = DateAndTime.Now

            ' Runs once for each row of paramCusRefundNoteM. Each pass builds a complete note,
            ' with every line of paramCusRefundNoteD and one payment, and writes it to the ByRef
            ' outputs. After the loop they hold the note built from the last row. With no rows,
            ' the outputs are left as the caller passed them and the result is still True.
            For Each drM As DataRow In paramCusRefundNoteM.Rows

                'create object
                'header
                'paticular
                'payment

                'm
                Dim myAcCompanyID As String = AcCompanyID
                ' Document Number becomes the note ID, so the key of the saved note is exactly the
                ' text of the sheet cell, including any leading or trailing spaces.
                Dim myDocumentNo As String = drM.Item("Document Number").ToString
                Dim myDocumentNoOriginal As String = drM.Item("Document Number Original").ToString
                ' This ID is used twice, on the payment line and again for the payment account
                ' lookup below.
                Dim myBillPaymentMethodID As String = drM.Item("Bill Payment Method ID").ToString
                ' The cell text must match the yyyy-MM-dd pattern exactly, with a four-digit year
                ' and a two-digit month and day, under the invariant culture. If the cell arrives
                ' as a DateTime value, its ToString adds a time part and ParseExact throws.
                ' DoCalculate then returns False and the import loop throws, which ends the run.
                Dim myDocumentDate As Date = DateTime.ParseExact(drM.Item("Document Date").ToString, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                ' Copied to both the header and the payment line, so both carry the location of
                ' the sheet row.
                Dim myLocationID As String = drM.Item("Location ID").ToString
                Dim myCustomerID As String = drM.Item("Customer ID").ToString
                Dim mySalesmanID As String = drM.Item("Salesman ID").ToString
                Dim myTermID As String = drM.Item("TERMS").ToString
                Dim myDocumentReference As String = drM.Item("Document Reference").ToString
                Dim myDocumentRemark As String = drM.Item("Document Remark").ToString

                ' New objects on every pass, so nothing built from one header row carries over
                ' into the next.
                Dim myAcCusRefundNoteM As New AcCusRefundNoteM
                Dim myAcCusRefundNoteDList As New List(Of AcCusRefundNoteD)
                Dim myAcCusRefundNotePay As New AcCusRefundNotePay

                Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                'fixed data by customer setting
                Dim myCustomer As New AcCustomer(myCustomerID, myConnection)

                'm
                myAcCusRefundNoteM.AcCusRefundNoteMID = myDocumentNo
                myAcCusRefundNoteM.AcCustomerID = myCustomerID
                myAcCusRefundNoteM.AcLocationID = myLocationID
                myAcCusRefundNoteM.DocumentDate = myDocumentDate
                myAcCusRefundNoteM.AcTermID = myTermID
                myAcCusRefundNoteM.AcSalesmanID = mySalesmanID

                ' Every total starts at 0 and is replaced after the line loop by sums over the
                ' lines.
                myAcCusRefundNoteM.DocumentItemGrossTotal = 0
                myAcCusRefundNoteM.DocumentItemDiscountTotal = 0
                myAcCusRefundNoteM.DocumentItemTotalPrice = 0
                myAcCusRefundNoteM.DocumentDiscountType = String.Empty
                myAcCusRefundNoteM.DocumentDiscountAmount = 0
                myAcCusRefundNoteM.DocumentNetAmount = 0
                myAcCusRefundNoteM.DocumentCentBalance = 0
                myAcCusRefundNoteM.DocumentFinalAmount = 0

                ' Fixed to MYR at rate 1, so every Local amount below equals its document-currency
                ' amount.
                myAcCusRefundNoteM.AcCurrencyID = "MYR"
                myAcCusRefundNoteM.CurrencyRate = 1
                myAcCusRefundNoteM.DocumentLocalItemTotalPrice = 0
                myAcCusRefundNoteM.DocumentLocalDiscountAmount = 0
                myAcCusRefundNoteM.DocumentLocalNetAmount = 0
                myAcCusRefundNoteM.DocumentLocalCentBalance = 0
                myAcCusRefundNoteM.DocumentLocalFinalAmount = 0

                ' Document Number Original links the note to the invoice being refunded. Its
                ' e-invoice validation UUID is looked up from it further down.
                myAcCusRefundNoteM.AcCusInvoiceMID = myDocumentNoOriginal
                ' Document Reference fills both the reason and the reference number.
                myAcCusRefundNoteM.DocumentReason = myDocumentReference

                ' The same Document Reference text goes to both fields, so changing one in the
                ' sheet changes both on the note.
                myAcCusRefundNoteM.RefDocumentNo = myDocumentReference
                myAcCusRefundNoteM.DocumentRemark = myDocumentRemark

                myAcCusRefundNoteM.ExtraRemark1 = String.Empty
                myAcCusRefundNoteM.ExtraRemark2 = String.Empty
                myAcCusRefundNoteM.ExtraRemark3 = String.Empty
                myAcCusRefundNoteM.ExtraRemark4 = String.Empty
                myAcCusRefundNoteM.DocumentNote = String.Empty

                ' N for a note that is not cancelled, which is how every imported note starts.
                myAcCusRefundNoteM.IsCancel = "N"

                'fixed data by customer setting
                myAcCusRefundNoteM.DocumentYourReference = String.Empty
                myAcCusRefundNoteM.ShipToRemark = String.Empty
                myAcCusRefundNoteM.ShipToShipVia = String.Empty
                ' The ship-to details come from the customer record, not from the sheet, so a
                ' changed address has to be set on the customer before the import.
                myAcCusRefundNoteM.ShipToAddress1 = myCustomer.ShipToAddress1
                myAcCusRefundNoteM.ShipToAddress2 = myCustomer.ShipToAddress2
                myAcCusRefundNoteM.ShipToAddress3 = myCustomer.ShipToAddress3
                myAcCusRefundNoteM.ShipToAddress4 = myCustomer.ShipToAddress4
                myAcCusRefundNoteM.ShipToPhone1 = myCustomer.ShipToPhone1
                myAcCusRefundNoteM.ShipToPhone2 = myCustomer.ShipToPhone2
                myAcCusRefundNoteM.ShipToFax = myCustomer.ShipToFax
                myAcCusRefundNoteM.ShipToContact1 = myCustomer.ShipToContact1
                myAcCusRefundNoteM.ShipToContact2 = myCustomer.ShipToContact2
                myAcCusRefundNoteM.ShipToAttention = myCustomer.ShipToAttention

                ' Every audit field gets the fixed user and the one timestamp of this call, so the
                ' create and edit values are the same on a new note.
                myAcCusRefundNoteM.CreateBy = myDefaultUser
                myAcCusRefundNoteM.CreateDate = myDefaultDateTime
                myAcCusRefundNoteM.EditBy = myDefaultUser
                myAcCusRefundNoteM.EditDate = myDefaultDateTime
                ' Stamp starts at 0 on every new header, line and payment row.
                myAcCusRefundNoteM.Stamp = 0
                myAcCusRefundNoteM.AcCountryID = String.Empty
                ' The company ID of the task, not a sheet column, so one run imports into one
                ' company.
                myAcCusRefundNoteM.AcCompanyID = myAcCompanyID

                'none gst
                myAcCusRefundNoteM.IsEnableGST = "N"
                myAcCusRefundNoteM.DocumentItemGrossTotalWithGST = 0
                myAcCusRefundNoteM.DocumentItemGrossTotalWithoutGST = 0

                myAcCusRefundNoteM.DocumentItemDiscountAmountWithGST = 0
                myAcCusRefundNoteM.DocumentItemDiscountAmountWithoutGST = 0
                myAcCusRefundNoteM.DocumentItemTotalPriceWithGST = 0
                myAcCusRefundNoteM.DocumentItemTotalPriceWithoutGST = 0
                myAcCusRefundNoteM.DocumentItemGSTAmount = 0
                myAcCusRefundNoteM.DocumentItemLocalGSTAmount = 0

                myAcCusRefundNoteM.DocumentLocalItemGrossTotal = 0
                myAcCusRefundNoteM.DocumentLocalItemGrossTotalWithGST = 0
                myAcCusRefundNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
                myAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithGST = 0
                myAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0

                ' The trade, discount and tax accounts and the department and job all come from
                ' the company settings, which are loaded once per run. Every note of the run
                ' therefore posts to the same accounts.
                myAcCusRefundNoteM.AccountNoTrade = myCompanySetting.AccountNoTradeDebtorControl
                myAcCusRefundNoteM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                myAcCusRefundNoteM.AcAccountJobID = myCompanySetting.AcAccountJobID

                myAcCusRefundNoteM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                myAcCusRefundNoteM.AccountNoTax = myCompanySetting.AccountNoSalesTax
                ' No cent rounding, which is why DocumentCentBalance stays 0 and the final amount
                ' equals the net amount.
                myAcCusRefundNoteM.IsRoundCent = "N"
                myAcCusRefundNoteM.ExportDeclarationNumber = String.Empty
                myAcCusRefundNoteM.IsEnableSVT = "N"
                myAcCusRefundNoteM.IsEnableSLT = "N"
                myAcCusRefundNoteM.SSTExemptionCertNumber = String.Empty
                myAcCusRefundNoteM.AcShippingMethodID = String.Empty

                'einvoice related
                If myCompanySetting.IsEInvoiceMYSEffective(myDocumentDate) Then
                    myAcCusRefundNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcCusRefundNoteM.IsEnableEInvoiceMYS = "N"
                End If

                ' A new note starts in the Ready to Submit flow. Every submission, validation and
                ' cancel field below is empty, zero, Nothing or N until later processing fills it.
                myAcCusRefundNoteM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                ' Empty status IDs on a new note. A later process sets them as the note goes
                ' through the e-invoice flow.
                myAcCusRefundNoteM.AcEInvoiceDocumentStatusID = String.Empty
                myAcCusRefundNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty
                myAcCusRefundNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myAcCusRefundNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myAcCusRefundNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myAcCusRefundNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                myAcCusRefundNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                myAcCusRefundNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                myAcCusRefundNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myAcCusRefundNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                myAcCusRefundNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                myAcCusRefundNoteM.EInvoiceEligibleCancelDateTo = Nothing
                myAcCusRefundNoteM.IsConsolidatedEInvoice = "N"
                myAcCusRefundNoteM.EInvoiceDocumentNumber_Consolidated = Nothing

                'supplier
                myAcCusRefundNoteM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                ' The buyer name sits among the supplier fields but comes from the customer
                ' record, like the other buyer values further down.
                myAcCusRefundNoteM.EInvoiceRegName_Buyer = myCustomer.EInvoiceRegName

                ' Supplier identity fields are copied from the company settings for every note of
                ' the run.
                myAcCusRefundNoteM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                myAcCusRefundNoteM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber

                myAcCusRefundNoteM.EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myAcCusRefundNoteM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                myAcCusRefundNoteM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                myAcCusRefundNoteM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                myAcCusRefundNoteM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                myAcCusRefundNoteM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY

                ' A blank SST number is stored as NA, so this field is never empty.
                If String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) = False Then
                    myAcCusRefundNoteM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    ' An empty or Nothing setting both give NA, because IsNullOrEmpty covers both
                    ' cases.
                    myAcCusRefundNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                ' A blank tourism tax number is likewise stored as NA.
                If String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) = False Then
                    myAcCusRefundNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myAcCusRefundNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                myAcCusRefundNoteM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                myAcCusRefundNoteM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                myAcCusRefundNoteM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                'buyer

                'fixed data by customer setting
                myAcCusRefundNoteM.EInvoiceRegTIN_Buyer = myCustomer.EInvoiceRegTIN
                myAcCusRefundNoteM.EInvoiceRegNumber_Buyer = myCustomer.EInvoiceRegNumber
                myAcCusRefundNoteM.EInvoiceBuyerIsMalaysian = myCustomer.EInvoiceIsMalaysian
                myAcCusRefundNoteM.EInvoiceBuyerRegType = myCustomer.EInvoiceRegType
                myAcCusRefundNoteM.EInvoiceBuyerRegNumber_NRIC = myCustomer.EInvoiceRegNumber_NRIC
                myAcCusRefundNoteM.EInvoiceBuyerRegNumber_PASSPORT = myCustomer.EInvoiceRegNumber_PASSPORT
                myAcCusRefundNoteM.EInvoiceBuyerRegNumber_BRN = myCustomer.EInvoiceRegNumber_BRN
                myAcCusRefundNoteM.EInvoiceBuyerRegNumber_ARMY = myCustomer.EInvoiceRegNumber_ARMY

                ' The buyer SST number follows the same rule and becomes NA when the customer has
                ' none.
                If String.IsNullOrEmpty(myCustomer.EInvoiceRegSSTNumber) = False Then
                    myAcCusRefundNoteM.EInvoiceRegSSTNumber_Buyer = myCustomer.EInvoiceRegSSTNumber
                Else
                    myAcCusRefundNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                ' Unlike the SST number, a blank buyer email is stored as it comes, with no NA
                ' substitute.
                myAcCusRefundNoteM.EInvoiceRegEmail_Buyer = myCustomer.EInvoiceRegEmail

                ' The supplier address comes from the company settings, and the buyer address from
                ' the customer record below.
                myAcCusRefundNoteM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                myAcCusRefundNoteM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                myAcCusRefundNoteM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                myAcCusRefundNoteM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                myAcCusRefundNoteM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                myAcCusRefundNoteM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                myAcCusRefundNoteM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID

                'fixed data by customer setting

                myAcCusRefundNoteM.EInvoiceAddressLine0_Buyer = myCustomer.EInvoiceAddressLine0
                myAcCusRefundNoteM.EInvoiceAddressLine1_Buyer = myCustomer.EInvoiceAddressLine1
                myAcCusRefundNoteM.EInvoiceAddressLine2_Buyer = myCustomer.EInvoiceAddressLine2
                myAcCusRefundNoteM.EInvoiceAddressPostalZone_Buyer = myCustomer.EInvoiceAddressPostalZone
                myAcCusRefundNoteM.EInvoiceAddressCityName_Buyer = myCustomer.EInvoiceAddressCityName
                myAcCusRefundNoteM.AcEInvoiceAddressStateID_Buyer = myCustomer.AcEInvoiceAddressStateID
                myAcCusRefundNoteM.AcEInvoiceAddressCountryID_Buyer = myCustomer.AcEInvoiceAddressCountryID

                ' Contact numbers for both parties, again from the company settings and the
                ' customer record.
                myAcCusRefundNoteM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                myAcCusRefundNoteM.EInvoiceRegContactNumber_Buyer = myCustomer.EInvoiceRegContactNumber
                myAcCusRefundNoteM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                ' The document type code is the same for every note this task creates.
                myAcCusRefundNoteM.AcEInvoiceDocumentTypeID = "04"
                ' The e-invoice document number is the note ID itself.
                myAcCusRefundNoteM.EInvoiceDocumentNumber = myAcCusRefundNoteM.AcCusRefundNoteMID
                ' Takes the validation UUID of the invoice named in Document Number Original.
                myAcCusRefundNoteM.EInvoiceValidationUUID_Original = SmartIntegrationLib.GetAcCusInvoiceM_EInvoiceValidationUUID(myAcCusRefundNoteM.AcCusInvoiceMID, myDBConnection)
                ' Empty for a new note, since it has not been cancelled.
                myAcCusRefundNoteM.EInvoiceCancelReason = String.Empty
                ' The e-invoice date is the document date from the sheet, with no time part.
                myAcCusRefundNoteM.EInvoiceDate = myDocumentDate
                ' The date part comes from the document date and the time part from the clock when
                ' the note is built.
                myAcCusRefundNoteM.EInvoiceDateTime = New Date(myDocumentDate.Year, myDocumentDate.Month, myDocumentDate.Day, DateAndTime.Now.Hour, DateAndTime.Now.Minute, DateAndTime.Now.Second)
                myAcCusRefundNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency comes from the company settings, while the note currency
                ' above is fixed. Both use a rate of 1.
                myAcCusRefundNoteM.AcEInvoiceCurrencyID = myCompanySetting.AcCurrencyID
                myAcCusRefundNoteM.EInvoiceCurrencyRate = 1
                myAcCusRefundNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                myAcCusRefundNoteM.EInvoiceBillingPeriodStartDate = Nothing
                myAcCusRefundNoteM.EInvoiceBillingPeriodEndDate = Nothing
                ' A fixed document-level tax type code. Each line takes its own code from the
                ' stock record instead.
                myAcCusRefundNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
                myAcCusRefundNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCusRefundNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ' Set to Nothing here. The totals section later sets it to an empty string, and
                ' that is the value that is saved.
                myAcCusRefundNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myAcCusRefundNoteM.EInvoiceDocumentAmountExemptedFromTax = 0

                ' Zero placeholders; the totals section after the line loop overwrites the amount
                ' fields.
                myAcCusRefundNoteM.EInvoiceTotalExcludingTax = 0
                myAcCusRefundNoteM.EInvoiceTotalIncludingTax = 0
                myAcCusRefundNoteM.EInvoiceTotalNetAmount = 0
                myAcCusRefundNoteM.EInvoiceTotalDiscountValue = 0
                myAcCusRefundNoteM.EInvoiceTotalFeeChargeAmount = 0
                myAcCusRefundNoteM.EInvoiceTotalTaxAmount = 0
                myAcCusRefundNoteM.EInvoiceTotalPayableAmount = 0
                myAcCusRefundNoteM.EInvoiceRoundingAmount = 0

                'fixed data by company setting
                myAcCusRefundNoteM.AcEInvoicePaymentModeID = String.Empty
                myAcCusRefundNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                myAcCusRefundNoteM.EInvoicePaymentTerms = String.Empty

                myAcCusRefundNoteM.EInvoicePrePaymentAmount = 0
                myAcCusRefundNoteM.EInvoicePrePaymentDate = Nothing
                myAcCusRefundNoteM.EInvoicePrePaymentDateTime = Nothing
                myAcCusRefundNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                myAcCusRefundNoteM.EInvoiceBillReferenceNumber = Nothing
                ' Shipping recipient is marked not applicable, and billing is marked the same as
                ' shipping. The recipient fields that follow still get empty texts and fixed
                ' defaults.
                myAcCusRefundNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                myAcCusRefundNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                myAcCusRefundNoteM.EInvoiceShippingRecipientName = String.Empty
                myAcCusRefundNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myAcCusRefundNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myAcCusRefundNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myAcCusRefundNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myAcCusRefundNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myAcCusRefundNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myAcCusRefundNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myAcCusRefundNoteM.EInvoiceShippingRecipientTIN = String.Empty
                myAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                ' Fixed defaults kept on every note even though the shipping recipient is marked
                ' not applicable above.
                myAcCusRefundNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myAcCusRefundNoteM.EInvoiceShippingRecipientRegType = "BRN"
                myAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                myAcCusRefundNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcCusRefundNoteM.EInvoiceIncoterms = String.Empty
                myAcCusRefundNoteM.EInvoiceFreeTradeAgreement = String.Empty
                myAcCusRefundNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcCusRefundNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                ' No extra discount, fee or other charges at document level. All discounts come
                ' from the lines.
                myAcCusRefundNoteM.EInvoiceAdditionalDiscountAmount = 0
                myAcCusRefundNoteM.EInvoiceAdditionalFeeAmount = 0
                myAcCusRefundNoteM.EInvoiceOtherChargesIsEnabled = "N"
                myAcCusRefundNoteM.EInvoiceOtherChargesAmount = 0
                myAcCusRefundNoteM.EInvoiceOtherChargesReason = String.Empty
                ' Every submission, validation and response field starts empty. A blank field
                ' means no e-invoice request has been made for the note yet.
                myAcCusRefundNoteM.EInvoiceSubmissionUUID = String.Empty
                myAcCusRefundNoteM.EInvoiceValidationUUID = String.Empty
                myAcCusRefundNoteM.EInvoiceValidationDateTime = Nothing
                myAcCusRefundNoteM.EInvoiceValidationDate = Nothing
                myAcCusRefundNoteM.EInvoiceValidationLink = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                myAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionRequestDate = Nothing
                myAcCusRefundNoteM.EInvoiceSubmissionRequestBy = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionRequestBody = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionResponseDate = Nothing
                myAcCusRefundNoteM.EInvoiceSubmissionResponseBy = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionResponseBody = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionResponseIsError = "N"
                myAcCusRefundNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myAcCusRefundNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty

                myAcCusRefundNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                myAcCusRefundNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                myAcCusRefundNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                myAcCusRefundNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                myAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                myAcCusRefundNoteM.EInvoiceCancelRequestDate = Nothing
                myAcCusRefundNoteM.EInvoiceCancelRequestBy = String.Empty
                myAcCusRefundNoteM.EInvoiceCancelRequestBody = String.Empty
                myAcCusRefundNoteM.EInvoiceCancelResponseDate = Nothing
                myAcCusRefundNoteM.EInvoiceCancelResponseBy = String.Empty
                myAcCusRefundNoteM.EInvoiceCancelResponseBody = String.Empty
                myAcCusRefundNoteM.EInvoiceCancelResponseIsError = "N"
                myAcCusRefundNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myAcCusRefundNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                myAcCusRefundNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                myAcCusRefundNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                myAcCusRefundNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
                ' The process stamp and log fields start blank and at 0.
                myAcCusRefundNoteM.EInvoiceProcessStamp = 0
                myAcCusRefundNoteM.EInvoiceProcessName = String.Empty
                myAcCusRefundNoteM.EInvoiceProcessBy = String.Empty
                myAcCusRefundNoteM.EInvoiceProcessStartDate = Nothing
                myAcCusRefundNoteM.EInvoiceProcessEndDate = Nothing
                myAcCusRefundNoteM.EInvoiceProcessLog = String.Empty
                myAcCusRefundNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                myAcCusRefundNoteM.EInvoiceMatchType = String.Empty
                myAcCusRefundNoteM.EInvoiceMatchDocumentNo = String.Empty
                myAcCusRefundNoteM.EInvoiceMatchReferenceNumber = String.Empty

                ' Both payment amounts are set again from the final amount after the totals have
                ' been computed.
                myAcCusRefundNoteM.DocumentPaymentAmount = 0
                myAcCusRefundNoteM.DocumentPaymentCurrencyAmount = 0

                ' Item numbers run 1, 2, 3 in sheet row order and also serve as the display order.
                Dim myItemNo As Integer = 0

                ' Each line row becomes one AcCusRefundNoteD. A document with three line rows gets
                ' items 1, 2 and 3.
                For Each drD As DataRow In paramCusRefundNoteD.Rows

                    myItemNo += 1

                    'd
                    Dim myStockID As String = drD.Item("Stock ID").ToString
                    Dim myStockUOMId As String = drD.Item("UOM ID").ToString
                    Dim myItemRemark1 As String = drD.Item("Item Remark 1").ToString
                    Dim myQuantity As Decimal = 0
                    Dim myUnitPrice As Decimal = 0
                    Dim myDiscount As Decimal = 0

                    Dim myTaxString As String = drD.Item("Tax").ToString
                    Dim myTaxAmt As Decimal = 0
                    Dim myItemTaxInclusive As Integer = 0
                    ' Starts as N and is reset from TaxInclusive on every line, so one line's flag
                    ' never leaks into the next.
                    Dim myTaxable As String = "N"

                    ' The same parsing rules as the logging pass apply: blank stays 0, and text
                    ' that is not a number throws.
                    If String.IsNullOrEmpty(drD.Item("Quantity").ToString) = False Then
                        myQuantity = Convert.ToDecimal(drD.Item("Quantity"))
                    End If

                    If String.IsNullOrEmpty(drD.Item("Unit Price").ToString) = False Then
                        myUnitPrice = Convert.ToDecimal(drD.Item("Unit Price"))
                    End If

                    If String.IsNullOrEmpty(drD.Item("Discount").ToString) = False Then
                        myDiscount = Convert.ToDecimal(drD.Item("Discount"))
                    End If

                    If String.IsNullOrEmpty(drD.Item("TaxInclusive").ToString) = False Then
                        myItemTaxInclusive = Convert.ToInt32(drD.Item("TaxInclusive"))
                    End If

                    ' A TaxInclusive of 0 or a blank cell gives N, and any other whole number
                    ' gives Y. Only the flag is stored; prices are not split into a tax part and a
                    ' net part.
                    If myItemTaxInclusive = 0 Then
                        myTaxable = "N"  'Tax Exclusive
                    Else
                        myTaxable = "Y"   'Tax Inclusive
                    End If

                    If String.IsNullOrEmpty(drD.Item("TaxAmt").ToString) = False Then
                        ' Taken as given, even when TaxInclusive is 0. An exclusive line with
                        ' TaxAmt 3.60 carries 3.60 as its tax.
                        myTaxAmt = Convert.ToDecimal(drD.Item("TaxAmt"))
                    End If

                    ' Only the first row returned is used for the accounts, barcode and e-invoice
                    ' codes of the line.
                    Dim myDVStock As DataTable = SmartIntegrationLib.GetStockInfo(myAcCompanyID, myStockID, myStockUOMId, myDBConnection)

                    Dim mydrStock As DataRow = Nothing

                    If myDVStock IsNot Nothing Then
                        mydrStock = myDVStock.Rows(0)
                    End If

                    Dim myAcCusRefundNoteD1 As New AcCusRefundNoteD

                    'fixed data
                    myAcCusRefundNoteD1.AcCusRefundNoteDID = Guid.NewGuid.ToString
                    ' Links the line to its header through the note ID, which is the Document
                    ' Number text.
                    myAcCusRefundNoteD1.AcCusRefundNoteMID = myAcCusRefundNoteM.AcCusRefundNoteMID
                    myAcCusRefundNoteD1.ItemNo = myItemNo
                    myAcCusRefundNoteD1.ItemDisplaySeq = myItemNo
                    myAcCusRefundNoteD1.AcCompanyID = myAcCompanyID
                    myAcCusRefundNoteD1.AcStockID = myStockID
                    myAcCusRefundNoteD1.AcStockUOMID = myStockUOMId
                    myAcCusRefundNoteD1.ItemUnitPrice = myUnitPrice
                    ' Quantity is taken as parsed, fractions included. A quantity of 2.5 at 10.00
                    ' gives a gross of 25.00.
                    myAcCusRefundNoteD1.ItemQuantity = myQuantity
                    ' The line total is computed from price, quantity and discount. Example: unit
                    ' price 12.50 and quantity 4 give a gross of 50.00.
                    myAcCusRefundNoteD1.ItemGrossTotal = myUnitPrice * myQuantity
                    ' Holds the discount amount as text, so a discount of 5 is stored as "5".
                    myAcCusRefundNoteD1.ItemDiscountType = myDiscount.ToString
                    ' Discount is an amount for the whole line, not a rate. With the figures
                    ' above, a discount of 5 leaves a line total of 45.00.
                    myAcCusRefundNoteD1.ItemDiscountAmount = myDiscount
                    myAcCusRefundNoteD1.ItemTotalPrice = myAcCusRefundNoteD1.ItemGrossTotal - myAcCusRefundNoteD1.ItemDiscountAmount

                    ' Rate 1, matching the header, so each Local value equals its plain value: a
                    ' total of 45.00 gives a local total of 45.00.
                    myAcCusRefundNoteD1.ItemCurrencyRate = 1
                    myAcCusRefundNoteD1.ItemLocalGrossTotal = myAcCusRefundNoteD1.ItemGrossTotal * myAcCusRefundNoteD1.ItemCurrencyRate
                    myAcCusRefundNoteD1.ItemLocalDiscountAmount = myAcCusRefundNoteD1.ItemDiscountAmount * myAcCusRefundNoteD1.ItemCurrencyRate
                    myAcCusRefundNoteD1.ItemLocalTotalPrice = myAcCusRefundNoteD1.ItemTotalPrice * myAcCusRefundNoteD1.ItemCurrencyRate

                    ' Only Item Remark 1 comes from the sheet. Remarks 2 and 3 are stored empty.
                    myAcCusRefundNoteD1.ItemRemark1 = myItemRemark1
                    myAcCusRefundNoteD1.ItemRemark2 = String.Empty

                    ' A new line is not matched to any other document.
                    myAcCusRefundNoteD1.MatchIsActive = "N"
                    myAcCusRefundNoteD1.MatchType = String.Empty
                    myAcCusRefundNoteD1.MatchDocumentNo = String.Empty
                    myAcCusRefundNoteD1.MatchItemNo = 0

                    'fixed data
                    myAcCusRefundNoteD1.CreateBy = myDefaultUser
                    myAcCusRefundNoteD1.CreateDate = myDefaultDateTime
                    myAcCusRefundNoteD1.EditBy = myDefaultUser
                    myAcCusRefundNoteD1.EditDate = myDefaultDateTime
                    myAcCusRefundNoteD1.Stamp = 0

                    myAcCusRefundNoteD1.AcTaxID = String.Empty

                    'non gst
                    myAcCusRefundNoteD1.ItemIsGSTInclusive = myTaxable
                    myAcCusRefundNoteD1.ItemIsCapitalGoods = "N"
                    ' With no rate, no tax is computed from the price. Only the TaxAmt from the
                    ' sheet carries tax.
                    myAcCusRefundNoteD1.ItemGSTPercent = 0

                    ' With no GST rate, the input price, the with-GST price and the without-GST
                    ' price all equal the sheet's unit price: 12.50 is stored three times as
                    ' 12.50.
                    myAcCusRefundNoteD1.ItemUnitPriceInput = myAcCusRefundNoteD1.ItemUnitPrice
                    myAcCusRefundNoteD1.ItemUnitPriceWithGST = myAcCusRefundNoteD1.ItemUnitPrice
                    myAcCusRefundNoteD1.ItemUnitPriceWithoutGST = myAcCusRefundNoteD1.ItemUnitPrice

                    ' The with-GST and without-GST totals are equal copies whatever the
                    ' TaxInclusive flag says. The tax sits only in ItemGSTAmount.
                    myAcCusRefundNoteD1.ItemGrossTotalWithGST = myAcCusRefundNoteD1.ItemGrossTotal
                    myAcCusRefundNoteD1.ItemGrossTotalWithoutGST = myAcCusRefundNoteD1.ItemGrossTotal
                    myAcCusRefundNoteD1.ItemDiscountAmountWithGST = myAcCusRefundNoteD1.ItemDiscountAmount
                    myAcCusRefundNoteD1.ItemDiscountAmountWithoutGST = myAcCusRefundNoteD1.ItemDiscountAmount
                    myAcCusRefundNoteD1.ItemTotalPriceWithGST = myAcCusRefundNoteD1.ItemTotalPrice
                    myAcCusRefundNoteD1.ItemTotalPriceWithoutGST = myAcCusRefundNoteD1.ItemTotalPrice

                    ' TaxAmt from the sheet is taken as given. It is not derived from the price or
                    ' from a rate, since ItemGSTPercent stays 0.
                    myAcCusRefundNoteD1.ItemGSTAmount = myTaxAmt
                    myAcCusRefundNoteD1.ItemLocalGSTAmount = myTaxAmt * myAcCusRefundNoteD1.ItemCurrencyRate

                    ' Each local with-GST and without-GST figure is its plain figure times rate 1,
                    ' so every pair is equal.
                    myAcCusRefundNoteD1.ItemLocalGrossTotalWithGST = myAcCusRefundNoteD1.ItemGrossTotalWithGST * myAcCusRefundNoteD1.ItemCurrencyRate
                    myAcCusRefundNoteD1.ItemLocalGrossTotalWithoutGST = myAcCusRefundNoteD1.ItemGrossTotalWithoutGST * myAcCusRefundNoteD1.ItemCurrencyRate
                    myAcCusRefundNoteD1.ItemLocalDiscountAmountWithGST = myAcCusRefundNoteD1.ItemDiscountAmountWithGST * myAcCusRefundNoteD1.ItemCurrencyRate
                    myAcCusRefundNoteD1.ItemLocalDiscountAmountWithoutGST = myAcCusRefundNoteD1.ItemDiscountAmountWithoutGST * myAcCusRefundNoteD1.ItemCurrencyRate
                    myAcCusRefundNoteD1.ItemLocalTotalPriceWithGST = myAcCusRefundNoteD1.ItemTotalPriceWithGST * myAcCusRefundNoteD1.ItemCurrencyRate
                    myAcCusRefundNoteD1.ItemLocalTotalPriceWithoutGST = myAcCusRefundNoteD1.ItemTotalPriceWithoutGST * myAcCusRefundNoteD1.ItemCurrencyRate

                    ' A stock with no sales account of its own posts to the default sales account
                    ' of the company.
                    If mydrStock("AccountNoSales").ToString = String.Empty Then
                        ' An empty AccountNoSales value on the stock record is what selects the
                        ' company account. Any other text is used as it stands.
                        myAcCusRefundNoteD1.AccountNoItem = myCompanySetting.AccountNoSales
                    Else
                        myAcCusRefundNoteD1.AccountNoItem = mydrStock("AccountNoSales").ToString
                    End If

                    ' The GST account is always the company's output control account. The stock
                    ' record does not change it.
                    myAcCusRefundNoteD1.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                    myAcCusRefundNoteD1.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    myAcCusRefundNoteD1.AcAccountJobID = myCompanySetting.AcAccountJobID
                    myAcCusRefundNoteD1.AcTariffID = String.Empty
                    ' The barcode comes from the stock record found by stock and UOM, so the same
                    ' stock under two units can carry two barcodes.
                    myAcCusRefundNoteD1.StockBarcode = mydrStock("StockBarcode").ToString
                    myAcCusRefundNoteD1.ItemRemark3 = String.Empty

                    ' The e-invoice classification and tax type come from the stock record, not
                    ' from the sheet.
                    myAcCusRefundNoteD1.AcEInvoiceItemClassificationID = mydrStock("AcEInvoiceItemClassificationID").ToString

                    ' E-invoice descriptions are capped at 300 characters. A remark of 320
                    ' characters keeps its first 300.
                    If myAcCusRefundNoteD1.ItemRemark1.Length <= 300 Then
                        myAcCusRefundNoteD1.EInvoiceItemDescription = myAcCusRefundNoteD1.ItemRemark1
                    Else
                        myAcCusRefundNoteD1.EInvoiceItemDescription = myAcCusRefundNoteD1.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price is the price without GST, which here is the sheet
                    ' price itself.
                    myAcCusRefundNoteD1.EInvoiceItemUnitPrice = myAcCusRefundNoteD1.ItemUnitPriceWithoutGST
                    myAcCusRefundNoteD1.AcEInvoiceItemTaxTypeID = mydrStock("AcEInvoiceItemTaxTypeID").ToString
                    ' Rate 0 with the sheet's tax amount: a line with TaxAmt 3.60 goes to the
                    ' e-invoice as rate 0 and amount 3.60.
                    myAcCusRefundNoteD1.EInvoiceItemTaxRate = myAcCusRefundNoteD1.ItemGSTPercent
                    myAcCusRefundNoteD1.EInvoiceItemTaxAmount = myAcCusRefundNoteD1.ItemGSTAmount
                    myAcCusRefundNoteD1.EInvoiceItemTaxExemptionDetails = String.Empty
                    myAcCusRefundNoteD1.EInvoiceItemAmountExemptedFromTax = 0
                    ' Example: a gross of 50.00 with a discount of 5 gives an e-invoice subtotal
                    ' of 50.00 and a total excluding tax of 45.00.
                    myAcCusRefundNoteD1.EInvoiceItemSubTotal = myAcCusRefundNoteD1.ItemGrossTotalWithoutGST
                    myAcCusRefundNoteD1.EInvoiceItemTotalExcludingTax = myAcCusRefundNoteD1.ItemTotalPriceWithoutGST
                    myAcCusRefundNoteD1.EInvoiceItemQuantity = myAcCusRefundNoteD1.ItemQuantity

                    ' The e-invoice measurement keeps at most 5 characters of the UOM ID, so
                    ' PIECES becomes PIECE.
                    If myAcCusRefundNoteD1.AcStockUOMID.Length <= 5 Then
                        myAcCusRefundNoteD1.EInvoiceItemMeasurement = myAcCusRefundNoteD1.AcStockUOMID
                    Else
                        myAcCusRefundNoteD1.EInvoiceItemMeasurement = myAcCusRefundNoteD1.AcStockUOMID.Substring(0, 5)
                    End If

                    ' Discount goes to the e-invoice as an amount with a zero rate, in line with
                    ' the amount-only discount of the sheet.
                    myAcCusRefundNoteD1.EInvoiceItemDiscountRate = 0.00
                    myAcCusRefundNoteD1.EInvoiceItemDiscountAmount = myAcCusRefundNoteD1.ItemDiscountAmount
                    myAcCusRefundNoteD1.EInvoiceItemFeeChargeRate = 0.00
                    myAcCusRefundNoteD1.EInvoiceItemFeeChargeAmount = 0.00
                    myAcCusRefundNoteD1.EInvoiceItemProductTariffCode = String.Empty
                    myAcCusRefundNoteD1.AcEInvoiceItemOriginCountryID = String.Empty

                    ' Added in loop order, which is the order the lines are later inserted in
                    ' DoSaveToDatabase.
                    myAcCusRefundNoteDList.Add(myAcCusRefundNoteD1)

                Next

                'total  
                myAcCusRefundNoteM.DocumentItemGrossTotal = myAcCusRefundNoteDList.Sum(Function(x) x.ItemGrossTotal)
                myAcCusRefundNoteM.DocumentItemDiscountTotal = myAcCusRefundNoteDList.Sum(Function(x) x.ItemDiscountAmount)
                ' Example: lines of 50.00 less 5 and 30.00 less 0 give a gross total of 80.00, a
                ' discount total of 5.00 and a total price of 75.00.
                myAcCusRefundNoteM.DocumentItemTotalPrice = myAcCusRefundNoteDList.Sum(Function(x) x.ItemTotalPrice)
                myAcCusRefundNoteM.DocumentDiscountType = String.Empty
                myAcCusRefundNoteM.DocumentDiscountAmount = 0
                ' Net amount sums ItemTotalPriceWithGST, which equals ItemTotalPrice on every
                ' line, and the TaxAmt of tax-exclusive lines. Example: exclusive lines of 45.00
                ' and 30.00 with TaxAmt 3.60 and 0 give 78.60.
                myAcCusRefundNoteM.DocumentNetAmount = myAcCusRefundNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST + If(x.ItemIsGSTInclusive = "Y", 0D, x.ItemGSTAmount))
                myAcCusRefundNoteM.DocumentCentBalance = 0
                ' With no cent rounding, the final amount is the net amount: 78.60 in the example.
                myAcCusRefundNoteM.DocumentFinalAmount = myAcCusRefundNoteM.DocumentNetAmount

                ' Local sums equal the plain sums under rate 1, so 75.00 stays 75.00.
                myAcCusRefundNoteM.DocumentLocalItemTotalPrice = myAcCusRefundNoteDList.Sum(Function(x) x.ItemLocalTotalPrice)
                myAcCusRefundNoteM.DocumentLocalDiscountAmount = 0
                ' The local net and final amounts are copied from the document net amount, which
                ' rate 1 makes equal.
                myAcCusRefundNoteM.DocumentLocalNetAmount = myAcCusRefundNoteM.DocumentNetAmount
                myAcCusRefundNoteM.DocumentLocalCentBalance = 0
                myAcCusRefundNoteM.DocumentLocalFinalAmount = myAcCusRefundNoteM.DocumentNetAmount

                'non gst
                myAcCusRefundNoteM.DocumentItemGrossTotalWithGST = myAcCusRefundNoteDList.Sum(Function(x) x.ItemGrossTotalWithGST)
                myAcCusRefundNoteM.DocumentItemGrossTotalWithoutGST = myAcCusRefundNoteDList.Sum(Function(x) x.ItemGrossTotalWithoutGST)

                myAcCusRefundNoteM.DocumentItemDiscountAmountWithGST = myAcCusRefundNoteDList.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myAcCusRefundNoteM.DocumentItemDiscountAmountWithoutGST = myAcCusRefundNoteDList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myAcCusRefundNoteM.DocumentItemTotalPriceWithGST = myAcCusRefundNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcCusRefundNoteM.DocumentItemTotalPriceWithoutGST = myAcCusRefundNoteDList.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' Sums the TaxAmt of every line, inclusive or not. Unlike DocumentNetAmount, this
                ' total also counts tax on lines flagged as inclusive.
                myAcCusRefundNoteM.DocumentItemGSTAmount = myAcCusRefundNoteDList.Sum(Function(x) x.ItemGSTAmount)
                myAcCusRefundNoteM.DocumentItemLocalGSTAmount = myAcCusRefundNoteDList.Sum(Function(x) x.ItemLocalGSTAmount)

                myAcCusRefundNoteM.DocumentLocalItemGrossTotal = myAcCusRefundNoteDList.Sum(Function(x) x.ItemLocalGrossTotal)
                myAcCusRefundNoteM.DocumentLocalItemGrossTotalWithGST = myAcCusRefundNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myAcCusRefundNoteM.DocumentLocalItemGrossTotalWithoutGST = myAcCusRefundNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithGST = myAcCusRefundNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithoutGST = myAcCusRefundNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                'total tax and discount (only applicable to tax slip)
                myAcCusRefundNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCusRefundNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcCusRefundNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcCusRefundNoteM.EInvoiceDocumentAmountExemptedFromTax = 0

                ' Summed line discounts. With rate 1 this equals DocumentItemDiscountTotal.
                myAcCusRefundNoteM.EInvoiceTotalDiscountValue = myAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithoutGST
                myAcCusRefundNoteM.EInvoiceTotalFeeChargeAmount = 0
                myAcCusRefundNoteM.EInvoiceRoundingAmount = 0
                ' Total tax is the summed TaxAmt of all lines, inclusive ones included, so it
                ' matches DocumentItemGSTAmount.
                myAcCusRefundNoteM.EInvoiceTotalTaxAmount = myAcCusRefundNoteM.DocumentItemGSTAmount  'tax amount
                ' The net amount is the summed line totals after discount: 75.00 in the example.
                myAcCusRefundNoteM.EInvoiceTotalNetAmount = myAcCusRefundNoteM.DocumentItemTotalPriceWithoutGST   'amount i.e. total - disc - exemption +/-fee +/-rounding - none tax amount
                ' DocumentDiscountAmount is always 0 here, so this equals the summed line totals
                ' without GST.
                myAcCusRefundNoteM.EInvoiceTotalExcludingTax = myAcCusRefundNoteM.DocumentItemTotalPriceWithoutGST - myAcCusRefundNoteM.DocumentDiscountAmount   'amount i.e. total - disc - exemption +/-fee +/-rounding
                ' Adds the summed TaxAmt to the pre-tax total. Example: lines of 45.00 and 30.00
                ' with TaxAmt 3.60 and 0 give 75.00 excluding tax and 78.60 including tax.
                myAcCusRefundNoteM.EInvoiceTotalIncludingTax = myAcCusRefundNoteM.EInvoiceTotalExcludingTax + myAcCusRefundNoteM.DocumentItemGSTAmount    'amount i.e. total - disc - exemption +/-fee +/-rounding + tax
                ' Payable follows DocumentFinalAmount: 78.60 with the figures above.
                myAcCusRefundNoteM.EInvoiceTotalPayableAmount = myAcCusRefundNoteM.DocumentFinalAmount

                'payment
                myAcCusRefundNoteM.DocumentPaymentAmount = myAcCusRefundNoteM.DocumentFinalAmount
                myAcCusRefundNoteM.DocumentPaymentCurrencyAmount = myAcCusRefundNoteM.DocumentFinalAmount

                'get mapping
                Dim myDVBillPayment As DataTable = SmartIntegrationLib.GetBillPaymentMethodInfo(myBillPaymentMethodID, myDBConnection)

                Dim mydrBillPayment As DataRow = Nothing

                If myDVBillPayment IsNot Nothing Then
                    mydrBillPayment = myDVBillPayment.Rows(0)
                End If

                ' A new GUID for the payment key, as for the lines.
                myAcCusRefundNotePay.AcCusRefundNotePayID = Guid.NewGuid.ToString
                myAcCusRefundNotePay.AcCusRefundNoteMID = myAcCusRefundNoteM.AcCusRefundNoteMID
                ' There is one payment line per note, always item 1, for the full final amount.
                myAcCusRefundNotePay.ItemNo = 1
                myAcCusRefundNotePay.ItemDisplaySeq = 1
                myAcCusRefundNotePay.AcBillPaymentMethodID = myBillPaymentMethodID
                myAcCusRefundNotePay.ItemReferenceNumber = String.Empty
                myAcCusRefundNotePay.ItemRemark1 = String.Empty
                myAcCusRefundNotePay.ItemRemark2 = String.Empty
                ' The header rate, which is always 1 here, so the payment amounts below need no
                ' conversion.
                myAcCusRefundNotePay.ItemCurrencyRate = myAcCusRefundNoteM.CurrencyRate
                ' No bank charge is imported. The bank charge account is still filled below.
                myAcCusRefundNotePay.ItemBankCharge = 0
                myAcCusRefundNotePay.ItemPaymentAmount = myAcCusRefundNoteM.DocumentFinalAmount

                'fixed data
                myAcCusRefundNotePay.CreateBy = myDefaultUser
                myAcCusRefundNotePay.CreateDate = myDefaultDateTime
                myAcCusRefundNotePay.EditBy = myDefaultUser
                myAcCusRefundNotePay.EditDate = myDefaultDateTime
                myAcCusRefundNotePay.Stamp = 0

                myAcCusRefundNotePay.AcCompanyID = myAcCusRefundNoteM.AcCompanyID
                myAcCusRefundNotePay.AcLocationID = myAcCusRefundNoteM.AcLocationID
                ' Starts empty and is replaced on the next line by the payment method's own
                ' payment account.
                myAcCusRefundNotePay.AccountNoPayment = String.Empty

                myAcCusRefundNotePay.AccountNoPayment = mydrBillPayment("AccountNoPayment").ToString

                ' Without a payment method row, the bank charge account falls back to the company
                ' setting.
                If mydrBillPayment Is Nothing Then
                    myAcCusRefundNotePay.AccountNoBankCharge = myCompanySetting.AccountNoBankCharge
                Else
                    myAcCusRefundNotePay.AccountNoBankCharge = mydrBillPayment("AccountNoBankCharge").ToString
                End If

                ' Department and job come from the header, which took them from the company
                ' settings.
                myAcCusRefundNotePay.AcAccountDepartmentID = myAcCusRefundNoteM.AcAccountDepartmentID
                myAcCusRefundNotePay.AcAccountJobID = myAcCusRefundNoteM.AcAccountJobID
                myAcCusRefundNotePay.IsPaymentVoid = "N"
                ' The payment is dated on the document date, so it shares the e-invoice date of
                ' the note.
                myAcCusRefundNotePay.PaymentDate = myAcCusRefundNoteM.DocumentDate
                myAcCusRefundNotePay.PaymentVoidDate = Nothing

                myAcCusRefundNotePay.MatchIsActive = "N"
                myAcCusRefundNotePay.MatchType = String.Empty
                myAcCusRefundNotePay.MatchDocumentNo = String.Empty
                myAcCusRefundNotePay.MatchItemNo = 0
                ' Local and currency payment amounts both equal the final amount, under rate 1.
                myAcCusRefundNotePay.ItemLocalPaymentAmount = myAcCusRefundNoteM.DocumentPaymentAmount
                myAcCusRefundNotePay.ItemCurrencyPaymentAmount = myAcCusRefundNoteM.DocumentPaymentCurrencyAmount

                'complete data object
                paramAcCusRefundNoteM = myAcCusRefundNoteM
                paramAcCusRefundNoteD = myAcCusRefundNoteDList
                paramAcCusRefundNotePay = myAcCusRefundNotePay

            Next

            'completed
            DoCalculate = True

        Catch ex As Exception

            ' Only the message is kept. It becomes the exception text in the import loop.
            paramError = ex.Message

            ' Set again in the handler so the False result does not depend on the default made at
            ' the start.
            DoCalculate = False

        End Try

    End Function

    ''' <summary>
    ''' Inserts the header, its lines and its payment row through command-builder adapters on a
    ''' connection of its own. Returns False with the message in paramError on failure.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusRefundNoteM As AcCusRefundNoteM, ByRef paramMyAcCusRefundNoteD As List(Of AcCusRefundNoteD), ByRef paramMyAcCusRefundNotePay As AcCusRefundNotePay, ByRef paramError As String) As Boolean

        ' Default result. Only the end of the Using block sets True, so any exception reports
        ' failure.
        DoSaveToDatabase = False

        Try

            ' The condition is never true, so Fill returns no rows but still loads the column
            ' schema of the table. The empty tables give NewRow the real column names and types,
            ' and SqlCommandBuilder builds from them the INSERT commands that Update uses.
            Dim mySQL_AcCusRefundNoteM As String = "SELECT * FROM AcCusRefundNoteM WHERE 1 = 2"
            Dim mySQL_AcCusRefundNoteD As String = "SELECT * FROM AcCusRefundNoteD WHERE 1 = 2"
            Dim mySQL_AcCusRefundNotePay As String = "SELECT * FROM AcCusRefundNotePay WHERE 1 = 2"

            ' Fill opens a closed connection itself and closes it again afterwards. The inserts
            ' run on the connection opened below, inside one transaction.
            Using myCon As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                ' Each table gets its own adapter and command builder. The builder is used only
                ' for its INSERT command, which it builds from the adapter's SELECT.
                Dim da_AcCusRefundNoteM As New SqlClient.SqlDataAdapter(mySQL_AcCusRefundNoteM, myCon)
                Dim cb_AcCusRefundNoteM = New SqlClient.SqlCommandBuilder(da_AcCusRefundNoteM)

                Dim da_AcCusRefundNoteD As New SqlClient.SqlDataAdapter(mySQL_AcCusRefundNoteD, myCon)
                Dim cb_AcCusRefundNoteD = New SqlClient.SqlCommandBuilder(da_AcCusRefundNoteD)

                Dim da_AcCusRefundNotePay As New SqlClient.SqlDataAdapter(mySQL_AcCusRefundNotePay, myCon)
                Dim cb_AcCusRefundNotePay = New SqlClient.SqlCommandBuilder(da_AcCusRefundNotePay)

                Dim dtM As New DataTable("AcCusRefundNoteM")
                ' Fill loads no rows, only the columns, so NewRow gives a row shaped like the real
                ' table.
                da_AcCusRefundNoteM.Fill(dtM)

                'Create new detail data
                Dim dtD As New DataTable("AcCusRefundNoteD")
                da_AcCusRefundNoteD.Fill(dtD)

                'Create new pay data
                Dim dtP As New DataTable("AcCusRefundNotePay")
                da_AcCusRefundNotePay.Fill(dtP)

                ' Every column is set by name. A field with no matching table column makes the
                ' indexer throw before any Update runs, so nothing of this document is written,
                ' and the message comes back through paramError.
                Dim dtRowM As DataRow = dtM.NewRow
                ' The header row takes every value from the note built by DoCalculate, column for
                ' column. Nothing is recalculated here.
                dtRowM("AcCusRefundNoteMID") = paramMyAcCusRefundNoteM.AcCusRefundNoteMID
                dtRowM("AcCustomerID") = paramMyAcCusRefundNoteM.AcCustomerID
                dtRowM("AcLocationID") = paramMyAcCusRefundNoteM.AcLocationID
                dtRowM("DocumentDate") = paramMyAcCusRefundNoteM.DocumentDate
                dtRowM("AcTermID") = paramMyAcCusRefundNoteM.AcTermID
                dtRowM("AcSalesmanID") = paramMyAcCusRefundNoteM.AcSalesmanID
                dtRowM("DocumentItemGrossTotal") = paramMyAcCusRefundNoteM.DocumentItemGrossTotal
                dtRowM("DocumentItemDiscountTotal") = paramMyAcCusRefundNoteM.DocumentItemDiscountTotal
                dtRowM("DocumentItemTotalPrice") = paramMyAcCusRefundNoteM.DocumentItemTotalPrice
                dtRowM("DocumentDiscountType") = paramMyAcCusRefundNoteM.DocumentDiscountType
                dtRowM("DocumentDiscountAmount") = paramMyAcCusRefundNoteM.DocumentDiscountAmount
                dtRowM("DocumentNetAmount") = paramMyAcCusRefundNoteM.DocumentNetAmount
                dtRowM("DocumentCentBalance") = paramMyAcCusRefundNoteM.DocumentCentBalance
                dtRowM("DocumentFinalAmount") = paramMyAcCusRefundNoteM.DocumentFinalAmount
                dtRowM("AcCurrencyID") = paramMyAcCusRefundNoteM.AcCurrencyID
                dtRowM("CurrencyRate") = paramMyAcCusRefundNoteM.CurrencyRate
                dtRowM("DocumentLocalItemTotalPrice") = paramMyAcCusRefundNoteM.DocumentLocalItemTotalPrice
                dtRowM("DocumentLocalDiscountAmount") = paramMyAcCusRefundNoteM.DocumentLocalDiscountAmount
                dtRowM("DocumentLocalNetAmount") = paramMyAcCusRefundNoteM.DocumentLocalNetAmount
                dtRowM("DocumentLocalCentBalance") = paramMyAcCusRefundNoteM.DocumentLocalCentBalance
                dtRowM("DocumentLocalFinalAmount") = paramMyAcCusRefundNoteM.DocumentLocalFinalAmount
                dtRowM("AcCusInvoiceMID") = paramMyAcCusRefundNoteM.AcCusInvoiceMID
                dtRowM("DocumentReason") = paramMyAcCusRefundNoteM.DocumentReason
                dtRowM("RefDocumentNo") = paramMyAcCusRefundNoteM.RefDocumentNo
                dtRowM("DocumentRemark") = paramMyAcCusRefundNoteM.DocumentRemark
                dtRowM("ExtraRemark1") = paramMyAcCusRefundNoteM.ExtraRemark1
                dtRowM("ExtraRemark2") = paramMyAcCusRefundNoteM.ExtraRemark2
                dtRowM("ExtraRemark3") = paramMyAcCusRefundNoteM.ExtraRemark3
                dtRowM("ExtraRemark4") = paramMyAcCusRefundNoteM.ExtraRemark4
                dtRowM("DocumentNote") = paramMyAcCusRefundNoteM.DocumentNote
                dtRowM("IsCancel") = paramMyAcCusRefundNoteM.IsCancel

                'fixed data
                dtRowM("DocumentYourReference") = paramMyAcCusRefundNoteM.DocumentYourReference
                dtRowM("ShipToRemark") = paramMyAcCusRefundNoteM.ShipToRemark
                dtRowM("ShipToShipVia") = paramMyAcCusRefundNoteM.ShipToShipVia
                dtRowM("ShipToAddress1") = paramMyAcCusRefundNoteM.ShipToAddress1
                dtRowM("ShipToAddress2") = paramMyAcCusRefundNoteM.ShipToAddress2
                dtRowM("ShipToAddress3") = paramMyAcCusRefundNoteM.ShipToAddress3
                dtRowM("ShipToAddress4") = paramMyAcCusRefundNoteM.ShipToAddress4
                dtRowM("ShipToPhone1") = paramMyAcCusRefundNoteM.ShipToPhone1
                dtRowM("ShipToPhone2") = paramMyAcCusRefundNoteM.ShipToPhone2
                dtRowM("ShipToFax") = paramMyAcCusRefundNoteM.ShipToFax
                dtRowM("ShipToContact1") = paramMyAcCusRefundNoteM.ShipToContact1
                dtRowM("ShipToContact2") = paramMyAcCusRefundNoteM.ShipToContact2
                dtRowM("ShipToAttention") = paramMyAcCusRefundNoteM.ShipToAttention
                ' Audit values go in as set by DoCalculate: the fixed user and the one timestamp
                ' of that call.
                dtRowM("CreateBy") = paramMyAcCusRefundNoteM.CreateBy
                dtRowM("CreateDate") = paramMyAcCusRefundNoteM.CreateDate
                dtRowM("EditBy") = paramMyAcCusRefundNoteM.EditBy
                dtRowM("EditDate") = paramMyAcCusRefundNoteM.EditDate
                dtRowM("Stamp") = paramMyAcCusRefundNoteM.Stamp
                dtRowM("AcCountryID") = paramMyAcCusRefundNoteM.AcCountryID
                dtRowM("AcCompanyID") = paramMyAcCusRefundNoteM.AcCompanyID

                'none gst
                dtRowM("IsEnableGST") = paramMyAcCusRefundNoteM.IsEnableGST
                dtRowM("DocumentItemGrossTotalWithGST") = paramMyAcCusRefundNoteM.DocumentItemGrossTotalWithGST
                dtRowM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusRefundNoteM.DocumentItemGrossTotalWithoutGST
                dtRowM("DocumentItemDiscountAmountWithGST") = paramMyAcCusRefundNoteM.DocumentItemDiscountAmountWithGST
                dtRowM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusRefundNoteM.DocumentItemDiscountAmountWithoutGST
                dtRowM("DocumentItemTotalPriceWithGST") = paramMyAcCusRefundNoteM.DocumentItemTotalPriceWithGST
                dtRowM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusRefundNoteM.DocumentItemTotalPriceWithoutGST
                dtRowM("DocumentItemGSTAmount") = paramMyAcCusRefundNoteM.DocumentItemGSTAmount
                dtRowM("DocumentItemLocalGSTAmount") = paramMyAcCusRefundNoteM.DocumentItemLocalGSTAmount
                dtRowM("DocumentLocalItemGrossTotal") = paramMyAcCusRefundNoteM.DocumentLocalItemGrossTotal
                dtRowM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusRefundNoteM.DocumentLocalItemGrossTotalWithGST
                dtRowM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusRefundNoteM.DocumentLocalItemGrossTotalWithoutGST
                dtRowM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithGST
                dtRowM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusRefundNoteM.DocumentLocalItemDiscountTotalWithoutGST

                'fixed data
                dtRowM("AccountNoTrade") = paramMyAcCusRefundNoteM.AccountNoTrade
                dtRowM("AcAccountDepartmentID") = paramMyAcCusRefundNoteM.AcAccountDepartmentID
                dtRowM("AcAccountJobID") = paramMyAcCusRefundNoteM.AcAccountJobID
                dtRowM("AccountNoDiscount") = paramMyAcCusRefundNoteM.AccountNoDiscount
                dtRowM("AccountNoTax") = paramMyAcCusRefundNoteM.AccountNoTax
                dtRowM("IsRoundCent") = paramMyAcCusRefundNoteM.IsRoundCent
                dtRowM("ExportDeclarationNumber") = paramMyAcCusRefundNoteM.ExportDeclarationNumber
                dtRowM("IsEnableSVT") = paramMyAcCusRefundNoteM.IsEnableSVT
                dtRowM("IsEnableSLT") = paramMyAcCusRefundNoteM.IsEnableSLT
                dtRowM("SSTExemptionCertNumber") = paramMyAcCusRefundNoteM.SSTExemptionCertNumber
                dtRowM("AcShippingMethodID") = paramMyAcCusRefundNoteM.AcShippingMethodID

                'einvoice related
                dtRowM("IsEnableEInvoiceMYS") = paramMyAcCusRefundNoteM.IsEnableEInvoiceMYS
                dtRowM("AcEInvoiceDocumentFlowID") = paramMyAcCusRefundNoteM.AcEInvoiceDocumentFlowID
                dtRowM("AcEInvoiceDocumentStatusID") = paramMyAcCusRefundNoteM.AcEInvoiceDocumentStatusID
                dtRowM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusRefundNoteM.AcEInvoiceDocumentOverallStatusID

                ' Empty dates are written as DBNull, so the column stores NULL.
                If paramMyAcCusRefundNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    dtRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    dtRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusRefundNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcCusRefundNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    dtRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    dtRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusRefundNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCusRefundNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    dtRowM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    dtRowM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusRefundNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If

                If paramMyAcCusRefundNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    dtRowM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    dtRowM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusRefundNoteM.EInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcCusRefundNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    dtRowM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    dtRowM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusRefundNoteM.EInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCusRefundNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    dtRowM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    dtRowM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusRefundNoteM.EInvoiceEligibleScheduledSubmitDate
                End If

                If paramMyAcCusRefundNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    dtRowM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    dtRowM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusRefundNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If

                If paramMyAcCusRefundNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    dtRowM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    dtRowM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusRefundNoteM.EInvoiceEligibleRequestRejectDateTo
                End If

                If paramMyAcCusRefundNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    dtRowM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    dtRowM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusRefundNoteM.EInvoiceEligibleCancelDateFrom
                End If

                If paramMyAcCusRefundNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    dtRowM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    dtRowM("EInvoiceEligibleCancelDateTo") = paramMyAcCusRefundNoteM.EInvoiceEligibleCancelDateTo
                End If

                dtRowM("IsConsolidatedEInvoice") = paramMyAcCusRefundNoteM.IsConsolidatedEInvoice
                dtRowM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusRefundNoteM.EInvoiceDocumentNumber_Consolidated
                dtRowM("EInvoiceRegName_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegName_Supplier
                dtRowM("EInvoiceRegName_Buyer") = paramMyAcCusRefundNoteM.EInvoiceRegName_Buyer
                dtRowM("EInvoiceRegTIN_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegTIN_Supplier
                dtRowM("EInvoiceRegNumber_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegNumber_Supplier
                dtRowM("EInvoiceSupplierIsMalaysian") = paramMyAcCusRefundNoteM.EInvoiceSupplierIsMalaysian
                dtRowM("EInvoiceSupplierRegType") = paramMyAcCusRefundNoteM.EInvoiceSupplierRegType
                dtRowM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusRefundNoteM.EInvoiceSupplierRegNumber_NRIC
                dtRowM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusRefundNoteM.EInvoiceSupplierRegNumber_PASSPORT
                dtRowM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusRefundNoteM.EInvoiceSupplierRegNumber_BRN
                dtRowM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusRefundNoteM.EInvoiceSupplierRegNumber_ARMY
                dtRowM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegSSTNumber_Supplier
                dtRowM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                dtRowM("EInvoiceRegEmail_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegEmail_Supplier
                dtRowM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusRefundNoteM.AcEInvoiceSupplierMSICID_Supplier
                dtRowM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                dtRowM("EInvoiceRegTIN_Buyer") = paramMyAcCusRefundNoteM.EInvoiceRegTIN_Buyer
                dtRowM("EInvoiceRegNumber_Buyer") = paramMyAcCusRefundNoteM.EInvoiceRegNumber_Buyer
                dtRowM("EInvoiceBuyerIsMalaysian") = paramMyAcCusRefundNoteM.EInvoiceBuyerIsMalaysian
                dtRowM("EInvoiceBuyerRegType") = paramMyAcCusRefundNoteM.EInvoiceBuyerRegType
                dtRowM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusRefundNoteM.EInvoiceBuyerRegNumber_NRIC
                dtRowM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusRefundNoteM.EInvoiceBuyerRegNumber_PASSPORT
                dtRowM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusRefundNoteM.EInvoiceBuyerRegNumber_BRN
                dtRowM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusRefundNoteM.EInvoiceBuyerRegNumber_ARMY
                dtRowM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusRefundNoteM.EInvoiceRegSSTNumber_Buyer
                dtRowM("EInvoiceRegEmail_Buyer") = paramMyAcCusRefundNoteM.EInvoiceRegEmail_Buyer
                dtRowM("EInvoiceAddressLine0_Supplier") = paramMyAcCusRefundNoteM.EInvoiceAddressLine0_Supplier
                dtRowM("EInvoiceAddressLine1_Supplier") = paramMyAcCusRefundNoteM.EInvoiceAddressLine1_Supplier
                dtRowM("EInvoiceAddressLine2_Supplier") = paramMyAcCusRefundNoteM.EInvoiceAddressLine2_Supplier
                dtRowM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusRefundNoteM.EInvoiceAddressPostalZone_Supplier
                dtRowM("EInvoiceAddressCityName_Supplier") = paramMyAcCusRefundNoteM.EInvoiceAddressCityName_Supplier
                dtRowM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusRefundNoteM.AcEInvoiceAddressStateID_Supplier
                dtRowM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusRefundNoteM.AcEInvoiceAddressCountryID_Supplier
                dtRowM("EInvoiceAddressLine0_Buyer") = paramMyAcCusRefundNoteM.EInvoiceAddressLine0_Buyer
                dtRowM("EInvoiceAddressLine1_Buyer") = paramMyAcCusRefundNoteM.EInvoiceAddressLine1_Buyer
                dtRowM("EInvoiceAddressLine2_Buyer") = paramMyAcCusRefundNoteM.EInvoiceAddressLine2_Buyer
                dtRowM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusRefundNoteM.EInvoiceAddressPostalZone_Buyer
                dtRowM("EInvoiceAddressCityName_Buyer") = paramMyAcCusRefundNoteM.EInvoiceAddressCityName_Buyer
                dtRowM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusRefundNoteM.AcEInvoiceAddressStateID_Buyer
                dtRowM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusRefundNoteM.AcEInvoiceAddressCountryID_Buyer
                dtRowM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusRefundNoteM.EInvoiceRegContactNumber_Supplier
                dtRowM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusRefundNoteM.EInvoiceRegContactNumber_Buyer
                dtRowM("EInvoiceVersion") = paramMyAcCusRefundNoteM.EInvoiceVersion
                dtRowM("AcEInvoiceDocumentTypeID") = paramMyAcCusRefundNoteM.AcEInvoiceDocumentTypeID
                dtRowM("EInvoiceDocumentNumber") = paramMyAcCusRefundNoteM.EInvoiceDocumentNumber
                ' The UUID of the original invoice, as returned by the lookup in DoCalculate, is
                ' stored unchanged.
                dtRowM("EInvoiceValidationUUID_Original") = paramMyAcCusRefundNoteM.EInvoiceValidationUUID_Original
                dtRowM("EInvoiceCancelReason") = paramMyAcCusRefundNoteM.EInvoiceCancelReason
                dtRowM("EInvoiceDate") = paramMyAcCusRefundNoteM.EInvoiceDate
                dtRowM("EInvoiceDateTime") = paramMyAcCusRefundNoteM.EInvoiceDateTime
                dtRowM("EInvoiceIssuerDigitalSignature") = paramMyAcCusRefundNoteM.EInvoiceIssuerDigitalSignature
                dtRowM("AcEInvoiceCurrencyID") = paramMyAcCusRefundNoteM.AcEInvoiceCurrencyID
                dtRowM("EInvoiceCurrencyRate") = paramMyAcCusRefundNoteM.EInvoiceCurrencyRate
                dtRowM("AcEInvoiceBillingFrequencyID") = paramMyAcCusRefundNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcCusRefundNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    dtRowM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    dtRowM("EInvoiceBillingPeriodStartDate") = paramMyAcCusRefundNoteM.EInvoiceBillingPeriodStartDate
                End If

                If paramMyAcCusRefundNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    dtRowM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    dtRowM("EInvoiceBillingPeriodEndDate") = paramMyAcCusRefundNoteM.EInvoiceBillingPeriodEndDate
                End If
                dtRowM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusRefundNoteM.AcEInvoiceItemTaxTypeID_Document
                dtRowM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusRefundNoteM.EInvoiceDocumentTaxAmountPerTaxType
                dtRowM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusRefundNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                ' Empty text by this point, because the totals section replaced the earlier
                ' Nothing.
                dtRowM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusRefundNoteM.EInvoiceDocumentTaxExemptionDetails
                dtRowM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusRefundNoteM.EInvoiceDocumentAmountExemptedFromTax
                dtRowM("EInvoiceTotalExcludingTax") = paramMyAcCusRefundNoteM.EInvoiceTotalExcludingTax
                dtRowM("EInvoiceTotalIncludingTax") = paramMyAcCusRefundNoteM.EInvoiceTotalIncludingTax
                dtRowM("EInvoiceTotalNetAmount") = paramMyAcCusRefundNoteM.EInvoiceTotalNetAmount
                dtRowM("EInvoiceTotalDiscountValue") = paramMyAcCusRefundNoteM.EInvoiceTotalDiscountValue
                dtRowM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusRefundNoteM.EInvoiceTotalFeeChargeAmount
                dtRowM("EInvoiceTotalTaxAmount") = paramMyAcCusRefundNoteM.EInvoiceTotalTaxAmount
                dtRowM("EInvoiceTotalPayableAmount") = paramMyAcCusRefundNoteM.EInvoiceTotalPayableAmount
                dtRowM("EInvoiceRoundingAmount") = paramMyAcCusRefundNoteM.EInvoiceRoundingAmount
                dtRowM("AcEInvoicePaymentModeID") = paramMyAcCusRefundNoteM.AcEInvoicePaymentModeID
                dtRowM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusRefundNoteM.EInvoiceSupplierBankAccountNumber
                dtRowM("EInvoicePaymentTerms") = paramMyAcCusRefundNoteM.EInvoicePaymentTerms
                dtRowM("EInvoicePrePaymentAmount") = paramMyAcCusRefundNoteM.EInvoicePrePaymentAmount

                If paramMyAcCusRefundNoteM.EInvoicePrePaymentDate Is Nothing Then
                    dtRowM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    dtRowM("EInvoicePrePaymentDate") = paramMyAcCusRefundNoteM.EInvoicePrePaymentDate
                End If

                If paramMyAcCusRefundNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    dtRowM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    dtRowM("EInvoicePrePaymentDateTime") = paramMyAcCusRefundNoteM.EInvoicePrePaymentDateTime
                End If
                dtRowM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusRefundNoteM.EInvoicePrePaymentReferenceNumber
                dtRowM("EInvoiceBillReferenceNumber") = paramMyAcCusRefundNoteM.EInvoiceBillReferenceNumber
                dtRowM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusRefundNoteM.EInvoiceIsShippingRecipientApplicable
                dtRowM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusRefundNoteM.EInvoiceIsBillingSameAsShipping
                dtRowM("EInvoiceShippingRecipientName") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientName
                dtRowM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientAddressLine0
                dtRowM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientAddressLine1
                dtRowM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientAddressLine2
                dtRowM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientAddressPostalZone
                dtRowM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientAddressCityName
                dtRowM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusRefundNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                dtRowM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusRefundNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                dtRowM("EInvoiceShippingRecipientTIN") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientTIN
                dtRowM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber
                dtRowM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientIsMalaysian
                dtRowM("EInvoiceShippingRecipientRegType") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientRegType
                dtRowM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                dtRowM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                dtRowM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_BRN
                dtRowM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusRefundNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                dtRowM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusRefundNoteM.EInvoiceCustomsFormReferenceNumber
                dtRowM("EInvoiceIncoterms") = paramMyAcCusRefundNoteM.EInvoiceIncoterms
                dtRowM("EInvoiceFreeTradeAgreement") = paramMyAcCusRefundNoteM.EInvoiceFreeTradeAgreement
                dtRowM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusRefundNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                dtRowM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusRefundNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                dtRowM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusRefundNoteM.EInvoiceAdditionalDiscountAmount
                dtRowM("EInvoiceAdditionalFeeAmount") = paramMyAcCusRefundNoteM.EInvoiceAdditionalFeeAmount
                dtRowM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusRefundNoteM.EInvoiceOtherChargesIsEnabled
                dtRowM("EInvoiceOtherChargesAmount") = paramMyAcCusRefundNoteM.EInvoiceOtherChargesAmount
                dtRowM("EInvoiceOtherChargesReason") = paramMyAcCusRefundNoteM.EInvoiceOtherChargesReason
                dtRowM("EInvoiceSubmissionUUID") = paramMyAcCusRefundNoteM.EInvoiceSubmissionUUID
                dtRowM("EInvoiceValidationUUID") = paramMyAcCusRefundNoteM.EInvoiceValidationUUID

                If paramMyAcCusRefundNoteM.EInvoiceValidationDateTime Is Nothing Then
                    dtRowM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    dtRowM("EInvoiceValidationDateTime") = paramMyAcCusRefundNoteM.EInvoiceValidationDateTime
                End If

                If paramMyAcCusRefundNoteM.EInvoiceValidationDate Is Nothing Then
                    dtRowM("EInvoiceValidationDate") = DBNull.Value
                Else
                    dtRowM("EInvoiceValidationDate") = paramMyAcCusRefundNoteM.EInvoiceValidationDate
                End If
                dtRowM("EInvoiceValidationLink") = paramMyAcCusRefundNoteM.EInvoiceValidationLink
                dtRowM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentUUID
                dtRowM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                dtRowM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentIsRejected
                dtRowM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                dtRowM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                dtRowM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                dtRowM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusRefundNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails

                If paramMyAcCusRefundNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    dtRowM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    dtRowM("EInvoiceSubmissionRequestDate") = paramMyAcCusRefundNoteM.EInvoiceSubmissionRequestDate
                End If
                dtRowM("EInvoiceSubmissionRequestBy") = paramMyAcCusRefundNoteM.EInvoiceSubmissionRequestBy
                dtRowM("EInvoiceSubmissionRequestBody") = paramMyAcCusRefundNoteM.EInvoiceSubmissionRequestBody

                If paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    dtRowM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    dtRowM("EInvoiceSubmissionResponseDate") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseDate
                End If
                dtRowM("EInvoiceSubmissionResponseBy") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseBy
                dtRowM("EInvoiceSubmissionResponseBody") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseBody
                dtRowM("EInvoiceSubmissionResponseIsError") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseIsError
                dtRowM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                dtRowM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseErrorCode
                dtRowM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseErrorMessage
                dtRowM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseErrorTarget
                dtRowM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusRefundNoteM.EInvoiceSubmissionResponseErrorDetails

                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    dtRowM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    dtRowM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionRequestDate
                End If
                dtRowM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionRequestBy
                dtRowM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionRequestBody

                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    dtRowM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    dtRowM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseDate
                End If
                dtRowM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseBy
                dtRowM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseBody
                dtRowM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseIsError
                dtRowM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                dtRowM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorCode
                dtRowM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorMessage
                dtRowM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorTarget
                dtRowM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionResponseErrorDetails
                dtRowM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                dtRowM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentCount

                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    dtRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    dtRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                dtRowM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputOverallStatus
                dtRowM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                dtRowM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                dtRowM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                dtRowM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                dtRowM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                dtRowM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                dtRowM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                dtRowM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                dtRowM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                dtRowM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    dtRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    dtRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If

                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    dtRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    dtRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If

                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    dtRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    dtRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                dtRowM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                dtRowM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                dtRowM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                dtRowM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                dtRowM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentStatus

                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    dtRowM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    dtRowM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If

                If paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    dtRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    dtRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                dtRowM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                dtRowM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusRefundNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                If paramMyAcCusRefundNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    dtRowM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    dtRowM("EInvoiceCancelRequestDate") = paramMyAcCusRefundNoteM.EInvoiceCancelRequestDate
                End If
                dtRowM("EInvoiceCancelRequestBy") = paramMyAcCusRefundNoteM.EInvoiceCancelRequestBy
                dtRowM("EInvoiceCancelRequestBody") = paramMyAcCusRefundNoteM.EInvoiceCancelRequestBody

                If paramMyAcCusRefundNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    dtRowM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    dtRowM("EInvoiceCancelResponseDate") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseDate
                End If
                dtRowM("EInvoiceCancelResponseBy") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseBy
                dtRowM("EInvoiceCancelResponseBody") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseBody
                dtRowM("EInvoiceCancelResponseIsError") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseIsError
                dtRowM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                dtRowM("EInvoiceCancelResponseErrorCode") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseErrorCode
                dtRowM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseErrorMessage
                dtRowM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseErrorTarget
                dtRowM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusRefundNoteM.EInvoiceCancelResponseErrorDetails
                dtRowM("EInvoiceProcessStamp") = paramMyAcCusRefundNoteM.EInvoiceProcessStamp
                dtRowM("EInvoiceProcessName") = paramMyAcCusRefundNoteM.EInvoiceProcessName
                dtRowM("EInvoiceProcessBy") = paramMyAcCusRefundNoteM.EInvoiceProcessBy

                If paramMyAcCusRefundNoteM.EInvoiceProcessStartDate Is Nothing Then
                    dtRowM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    dtRowM("EInvoiceProcessStartDate") = paramMyAcCusRefundNoteM.EInvoiceProcessStartDate
                End If

                If paramMyAcCusRefundNoteM.EInvoiceProcessEndDate Is Nothing Then
                    dtRowM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    dtRowM("EInvoiceProcessEndDate") = paramMyAcCusRefundNoteM.EInvoiceProcessEndDate
                End If

                dtRowM("EInvoiceProcessLog") = paramMyAcCusRefundNoteM.EInvoiceProcessLog

                dtRowM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusRefundNoteM.EInvoiceSEPSelfServiceUrl
                dtRowM("EInvoiceMatchType") = paramMyAcCusRefundNoteM.EInvoiceMatchType
                dtRowM("EInvoiceMatchDocumentNo") = paramMyAcCusRefundNoteM.EInvoiceMatchDocumentNo
                dtRowM("EInvoiceMatchReferenceNumber") = paramMyAcCusRefundNoteM.EInvoiceMatchReferenceNumber

                'payment
                dtRowM("DocumentPaymentAmount") = paramMyAcCusRefundNoteM.DocumentPaymentAmount
                dtRowM("DocumentPaymentCurrencyAmount") = paramMyAcCusRefundNoteM.DocumentPaymentCurrencyAmount

                ' Added as a new row, so Update below sends it as an INSERT.
                dtM.Rows.Add(dtRowM)

                ' One detail row per line, in list order. An empty list leaves dtD empty, and its
                ' Update inserts nothing.
                For Each myAcCusRefundNoteD1 As AcCusRefundNoteD In paramMyAcCusRefundNoteD

                    Dim dr As DataRow = dtD.NewRow
                    dr("AcCusRefundNoteDID") = myAcCusRefundNoteD1.AcCusRefundNoteDID
                    dr("AcCusRefundNoteMID") = myAcCusRefundNoteD1.AcCusRefundNoteMID
                    dr("ItemNo") = myAcCusRefundNoteD1.ItemNo
                    dr("ItemDisplaySeq") = myAcCusRefundNoteD1.ItemDisplaySeq
                    dr("AcCompanyID") = myAcCusRefundNoteD1.AcCompanyID
                    dr("AcStockID") = myAcCusRefundNoteD1.AcStockID
                    dr("AcStockUOMID") = myAcCusRefundNoteD1.AcStockUOMID
                    dr("ItemUnitPrice") = myAcCusRefundNoteD1.ItemUnitPrice
                    dr("ItemQuantity") = myAcCusRefundNoteD1.ItemQuantity
                    dr("ItemGrossTotal") = myAcCusRefundNoteD1.ItemGrossTotal
                    ' Nothing becomes DBNull for the text columns of the line that may be empty.
                    dr("ItemDiscountType") = If(myAcCusRefundNoteD1.ItemDiscountType Is Nothing, DBNull.Value, myAcCusRefundNoteD1.ItemDiscountType)
                    dr("ItemDiscountAmount") = myAcCusRefundNoteD1.ItemDiscountAmount
                    dr("ItemTotalPrice") = myAcCusRefundNoteD1.ItemTotalPrice

                    dr("ItemCurrencyRate") = myAcCusRefundNoteD1.ItemCurrencyRate
                    dr("ItemLocalGrossTotal") = myAcCusRefundNoteD1.ItemLocalGrossTotal
                    dr("ItemLocalDiscountAmount") = myAcCusRefundNoteD1.ItemLocalDiscountAmount
                    dr("ItemLocalTotalPrice") = myAcCusRefundNoteD1.ItemLocalTotalPrice

                    dr("ItemRemark1") = If(myAcCusRefundNoteD1.ItemRemark1 Is Nothing, DBNull.Value, myAcCusRefundNoteD1.ItemRemark1)
                    dr("ItemRemark2") = If(myAcCusRefundNoteD1.ItemRemark2 Is Nothing, DBNull.Value, myAcCusRefundNoteD1.ItemRemark2)

                    dr("MatchIsActive") = myAcCusRefundNoteD1.MatchIsActive
                    dr("MatchType") = If(myAcCusRefundNoteD1.MatchType Is Nothing, DBNull.Value, myAcCusRefundNoteD1.MatchType)
                    dr("MatchDocumentNo") = If(myAcCusRefundNoteD1.MatchDocumentNo Is Nothing, DBNull.Value, myAcCusRefundNoteD1.MatchDocumentNo)
                    dr("MatchItemNo") = myAcCusRefundNoteD1.MatchItemNo

                    dr("CreateBy") = If(myAcCusRefundNoteD1.CreateBy Is Nothing, DBNull.Value, myAcCusRefundNoteD1.CreateBy)
                    dr("CreateDate") = If(myAcCusRefundNoteD1.CreateDate Is Nothing, DBNull.Value, myAcCusRefundNoteD1.CreateDate)
                    dr("EditBy") = If(myAcCusRefundNoteD1.EditBy Is Nothing, DBNull.Value, myAcCusRefundNoteD1.EditBy)
                    dr("EditDate") = If(myAcCusRefundNoteD1.EditDate Is Nothing, DBNull.Value, myAcCusRefundNoteD1.EditDate)
                    dr("Stamp") = myAcCusRefundNoteD1.Stamp

                    dr("AcTaxID") = If(myAcCusRefundNoteD1.AcTaxID Is Nothing, DBNull.Value, myAcCusRefundNoteD1.AcTaxID)
                    dr("ItemIsGSTInclusive") = myAcCusRefundNoteD1.ItemIsGSTInclusive 'tax exclusive = N, tax inclusive = Y

                    dr("ItemIsCapitalGoods") = myAcCusRefundNoteD1.ItemIsCapitalGoods
                    dr("ItemGSTPercent") = myAcCusRefundNoteD1.ItemGSTPercent

                    dr("ItemUnitPriceInput") = myAcCusRefundNoteD1.ItemUnitPriceInput
                    dr("ItemUnitPriceWithGST") = myAcCusRefundNoteD1.ItemUnitPriceWithGST
                    dr("ItemUnitPriceWithoutGST") = myAcCusRefundNoteD1.ItemUnitPriceWithoutGST
                    dr("ItemGrossTotalWithGST") = myAcCusRefundNoteD1.ItemGrossTotalWithGST
                    dr("ItemGrossTotalWithoutGST") = myAcCusRefundNoteD1.ItemGrossTotalWithoutGST
                    dr("ItemDiscountAmountWithGST") = myAcCusRefundNoteD1.ItemDiscountAmountWithGST
                    dr("ItemDiscountAmountWithoutGST") = myAcCusRefundNoteD1.ItemDiscountAmountWithoutGST
                    dr("ItemTotalPriceWithGST") = myAcCusRefundNoteD1.ItemTotalPriceWithGST
                    dr("ItemTotalPriceWithoutGST") = myAcCusRefundNoteD1.ItemTotalPriceWithoutGST

                    dr("ItemGSTAmount") = myAcCusRefundNoteD1.ItemGSTAmount
                    dr("ItemLocalGSTAmount") = myAcCusRefundNoteD1.ItemLocalGSTAmount
                    dr("ItemLocalGrossTotalWithGST") = myAcCusRefundNoteD1.ItemLocalGrossTotalWithGST
                    dr("ItemLocalGrossTotalWithoutGST") = myAcCusRefundNoteD1.ItemLocalGrossTotalWithoutGST
                    dr("ItemLocalDiscountAmountWithGST") = myAcCusRefundNoteD1.ItemLocalDiscountAmountWithGST
                    dr("ItemLocalDiscountAmountWithoutGST") = myAcCusRefundNoteD1.ItemLocalDiscountAmountWithoutGST
                    dr("ItemLocalTotalPriceWithGST") = myAcCusRefundNoteD1.ItemLocalTotalPriceWithGST
                    dr("ItemLocalTotalPriceWithoutGST") = myAcCusRefundNoteD1.ItemLocalTotalPriceWithoutGST

                    dr("AccountNoItem") = myAcCusRefundNoteD1.AccountNoItem
                    dr("AccountNoGST") = myAcCusRefundNoteD1.AccountNoGST

                    dr("AcAccountDepartmentID") = myAcCusRefundNoteD1.AcAccountDepartmentID
                    dr("AcAccountJobID") = myAcCusRefundNoteD1.AcAccountJobID

                    dr("AcTariffID") = If(myAcCusRefundNoteD1.AcTariffID Is Nothing, DBNull.Value, myAcCusRefundNoteD1.AcTariffID)
                    dr("StockBarcode") = If(myAcCusRefundNoteD1.StockBarcode Is Nothing, DBNull.Value, myAcCusRefundNoteD1.StockBarcode)
                    dr("ItemRemark3") = If(myAcCusRefundNoteD1.ItemRemark3 Is Nothing, DBNull.Value, myAcCusRefundNoteD1.ItemRemark3)

                    dr("AcEInvoiceItemClassificationID") = If(myAcCusRefundNoteD1.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myAcCusRefundNoteD1.AcEInvoiceItemClassificationID)
                    dr("EInvoiceItemDescription") = myAcCusRefundNoteD1.EInvoiceItemDescription
                    dr("EInvoiceItemUnitPrice") = myAcCusRefundNoteD1.EInvoiceItemUnitPrice
                    dr("AcEInvoiceItemTaxTypeID") = myAcCusRefundNoteD1.AcEInvoiceItemTaxTypeID
                    dr("EInvoiceItemTaxRate") = myAcCusRefundNoteD1.EInvoiceItemTaxRate
                    dr("EInvoiceItemTaxAmount") = myAcCusRefundNoteD1.EInvoiceItemTaxAmount
                    dr("EInvoiceItemTaxExemptionDetails") = If(myAcCusRefundNoteD1.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myAcCusRefundNoteD1.EInvoiceItemTaxExemptionDetails)
                    dr("EInvoiceItemAmountExemptedFromTax") = myAcCusRefundNoteD1.EInvoiceItemAmountExemptedFromTax
                    dr("EInvoiceItemSubTotal") = myAcCusRefundNoteD1.EInvoiceItemSubTotal
                    dr("EInvoiceItemTotalExcludingTax") = myAcCusRefundNoteD1.EInvoiceItemTotalExcludingTax
                    dr("EInvoiceItemQuantity") = myAcCusRefundNoteD1.EInvoiceItemQuantity
                    dr("EInvoiceItemMeasurement") = If(myAcCusRefundNoteD1.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myAcCusRefundNoteD1.EInvoiceItemMeasurement)
                    dr("EInvoiceItemDiscountRate") = myAcCusRefundNoteD1.EInvoiceItemDiscountRate
                    dr("EInvoiceItemDiscountAmount") = myAcCusRefundNoteD1.EInvoiceItemDiscountAmount
                    dr("EInvoiceItemFeeChargeRate") = myAcCusRefundNoteD1.EInvoiceItemFeeChargeRate
                    dr("EInvoiceItemFeeChargeAmount") = myAcCusRefundNoteD1.EInvoiceItemFeeChargeAmount
                    dr("EInvoiceItemProductTariffCode") = If(myAcCusRefundNoteD1.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myAcCusRefundNoteD1.EInvoiceItemProductTariffCode)
                    dr("AcEInvoiceItemOriginCountryID") = If(myAcCusRefundNoteD1.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myAcCusRefundNoteD1.AcEInvoiceItemOriginCountryID)

                    ' Each line row is added in the Added state and inserted by the detail
                    ' adapter's Update.
                    dtD.Rows.Add(dr)

                Next

                ' One payment row, built from the single payment object of the note.
                Dim dr_AcCusRefundNotePay As DataRow = dtP.NewRow
                dr_AcCusRefundNotePay("AcCusRefundNotePayID") = paramMyAcCusRefundNotePay.AcCusRefundNotePayID
                dr_AcCusRefundNotePay("AcCusRefundNoteMID") = paramMyAcCusRefundNotePay.AcCusRefundNoteMID
                dr_AcCusRefundNotePay("ItemNo") = paramMyAcCusRefundNotePay.ItemNo
                dr_AcCusRefundNotePay("ItemDisplaySeq") = paramMyAcCusRefundNotePay.ItemDisplaySeq
                dr_AcCusRefundNotePay("AcBillPaymentMethodID") = paramMyAcCusRefundNotePay.AcBillPaymentMethodID
                dr_AcCusRefundNotePay("ItemReferenceNumber") = paramMyAcCusRefundNotePay.ItemReferenceNumber
                dr_AcCusRefundNotePay("ItemRemark1") = paramMyAcCusRefundNotePay.ItemRemark1
                dr_AcCusRefundNotePay("ItemRemark2") = paramMyAcCusRefundNotePay.ItemRemark2
                dr_AcCusRefundNotePay("ItemBankCharge") = paramMyAcCusRefundNotePay.ItemBankCharge
                dr_AcCusRefundNotePay("ItemPaymentAmount") = paramMyAcCusRefundNotePay.ItemPaymentAmount
                dr_AcCusRefundNotePay("CreateBy") = paramMyAcCusRefundNotePay.CreateBy
                dr_AcCusRefundNotePay("CreateDate") = paramMyAcCusRefundNotePay.CreateDate
                dr_AcCusRefundNotePay("EditBy") = paramMyAcCusRefundNotePay.EditBy
                dr_AcCusRefundNotePay("EditDate") = paramMyAcCusRefundNotePay.EditDate
                dr_AcCusRefundNotePay("Stamp") = paramMyAcCusRefundNotePay.Stamp
                dr_AcCusRefundNotePay("AcCompanyID") = paramMyAcCusRefundNotePay.AcCompanyID
                dr_AcCusRefundNotePay("AcLocationID") = paramMyAcCusRefundNotePay.AcLocationID
                ' Both accounts come from DoCalculate: the payment method's own accounts, or the
                ' company bank charge account when no method row was found.
                dr_AcCusRefundNotePay("AccountNoPayment") = paramMyAcCusRefundNotePay.AccountNoPayment
                dr_AcCusRefundNotePay("AccountNoBankCharge") = paramMyAcCusRefundNotePay.AccountNoBankCharge
                dr_AcCusRefundNotePay("AcAccountDepartmentID") = paramMyAcCusRefundNotePay.AcAccountDepartmentID
                dr_AcCusRefundNotePay("AcAccountJobID") = paramMyAcCusRefundNotePay.AcAccountJobID
                dr_AcCusRefundNotePay("IsPaymentVoid") = paramMyAcCusRefundNotePay.IsPaymentVoid
                ' Nullable dates become DBNull when empty, as in the header.
                If paramMyAcCusRefundNotePay.PaymentDate Is Nothing Then
                    dr_AcCusRefundNotePay("PaymentDate") = DBNull.Value
                Else
                    dr_AcCusRefundNotePay("PaymentDate") = paramMyAcCusRefundNotePay.PaymentDate
                End If
                If paramMyAcCusRefundNotePay.PaymentVoidDate Is Nothing Then
                    dr_AcCusRefundNotePay("PaymentVoidDate") = DBNull.Value
                Else
                    dr_AcCusRefundNotePay("PaymentVoidDate") = paramMyAcCusRefundNotePay.PaymentVoidDate
                End If
                dr_AcCusRefundNotePay("MatchIsActive") = paramMyAcCusRefundNotePay.MatchIsActive
                dr_AcCusRefundNotePay("MatchType") = paramMyAcCusRefundNotePay.MatchType
                dr_AcCusRefundNotePay("MatchDocumentNo") = paramMyAcCusRefundNotePay.MatchDocumentNo
                dr_AcCusRefundNotePay("MatchItemNo") = paramMyAcCusRefundNotePay.MatchItemNo
                dr_AcCusRefundNotePay("ItemLocalPaymentAmount") = paramMyAcCusRefundNotePay.ItemLocalPaymentAmount
                dr_AcCusRefundNotePay("ItemCurrencyPaymentAmount") = paramMyAcCusRefundNotePay.ItemCurrencyPaymentAmount

                ' Added like the header row, so the payment adapter's Update inserts it.
                dtP.Rows.Add(dr_AcCusRefundNotePay)

                ' Header, lines and payment are written in that order, so the line and payment
                ' rows, which carry the header ID, find their header already stored. All three
                ' Updates share one transaction. If the lines or the payment fail, nothing is
                ' committed, and the next run imports the document again.
                myCon.Open()
                ' Disposing the transaction without a Commit rolls it back, so an exception in any
                ' Update leaves none of the three tables changed.
                Using myTrans As SqlTransaction = myCon.BeginTransaction()
                    ' GetInsertCommand below gets the schema by running each SELECT on this
                    ' now-open connection. SqlClient rejects a command on a connection with a
                    ' pending local transaction unless the command carries that transaction, so
                    ' the SELECT commands are given myTrans first.
                    da_AcCusRefundNoteM.SelectCommand.Transaction = myTrans
                    da_AcCusRefundNoteD.SelectCommand.Transaction = myTrans
                    da_AcCusRefundNotePay.SelectCommand.Transaction = myTrans
                    ' The INSERT command is taken from the builder and given the transaction
                    ' before any Update runs, for the same reason as the SELECT commands.
                    da_AcCusRefundNoteM.InsertCommand = cb_AcCusRefundNoteM.GetInsertCommand()
                    da_AcCusRefundNoteM.InsertCommand.Transaction = myTrans
                    da_AcCusRefundNoteD.InsertCommand = cb_AcCusRefundNoteD.GetInsertCommand()
                    da_AcCusRefundNoteD.InsertCommand.Transaction = myTrans
                    da_AcCusRefundNotePay.InsertCommand = cb_AcCusRefundNotePay.GetInsertCommand()
                    da_AcCusRefundNotePay.InsertCommand.Transaction = myTrans

                    ' Update sends an INSERT for each row in the Added state: one header, then
                    ' every line, then the payment.
                    da_AcCusRefundNoteM.Update(dtM)
                    da_AcCusRefundNoteD.Update(dtD)
                    da_AcCusRefundNotePay.Update(dtP)
                    ' Reached only when all three Updates succeed. From here the note is saved,
                    ' and the caller goes on to post it.
                    myTrans.Commit()
                End Using

            End Using

            'completed
            DoSaveToDatabase = True

        Catch ex As Exception

            ' Only the message is returned. The caller turns it into an exception that ends the
            ' run.
            paramError = ex.Message

            DoSaveToDatabase = False

        End Try

    End Function

    ''' <summary>
    ''' Runs pfPostCusRefundNoteEInvoice for one saved note on its own connection. Returns False
    ''' with the message on failure. The saved note stays in the database in that case.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusRefundNoteM As AcCusRefundNoteM, ByRef paramError As String) As Boolean

        ' Default result, replaced by True only after the command has run without error.
        DoPostingTransaction = False

        Try

            ' A separate connection, opened after the save has committed, so the procedure sees
            ' the saved header, lines and payment.
            Using myCon As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                myCon.Open()

                ' The note ID goes in as a parameter, not as text inside the command.
                Dim myText As String = "EXEC pfPostCusRefundNoteEInvoice @AcCusRefundNoteMID"

                ' Plain command text that calls the procedure, with the note ID bound as a
                ' parameter.
                Dim myCmd As New SqlClient.SqlCommand(myText, myCon)
                myCmd.CommandType = CommandType.Text
                ' Allows 600 seconds, ten minutes, instead of the 30-second default. A post that
                ' runs longer raises a timeout and the run ends.
                myCmd.CommandTimeout = 600
                ' AddWithValue types the value from the .NET String, so it is sent as nvarchar.
                myCmd.Parameters.AddWithValue("AcCusRefundNoteMID", paramMyAcCusRefundNoteM.AcCusRefundNoteMID)
                ' Success means only that the procedure raised no error. The row count it returns
                ' is not read.
                myCmd.ExecuteNonQuery()

                myCon.Close()

            End Using

            'completed
            DoPostingTransaction = True

        Catch ex As Exception
            ' The message goes back to the caller, which throws it and ends the run. The note
            ' saved before the post stays in the database.
            paramError = ex.Message
            DoPostingTransaction = False
        End Try

    End Function

    ''' <summary>
    ''' Names every column the sheet must have. The lookups and DoCalculate read the columns by
    ''' these exact names.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()

        ' A reference to the field, not a copy, so the calls below change FExpectedColumnList
        ' itself.
        Dim myExpectedColumnList As List(Of String) = FExpectedColumnList

        With myExpectedColumnList
            ' Cleared first, so a second run on the same instance does not hold each name twice
            ' and report a missing column twice.
            .Clear()
            ' Header columns come first, then line columns. The order decides only the order of
            ' names in the missing-column report.
            .Add("Document Date")
            .Add("Document Number")
            .Add("Document Number Original")
            .Add("Bill Payment Method ID")
            .Add("Customer ID")
            .Add("CompanyName")
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Remark")
            .Add("Seq")
            .Add("Stock ID")
            .Add("Item Remark 1")
            .Add("Quantity")
            .Add("UOM ID")
            .Add("Unit Price")
            .Add("Discount")
            .Add("Tax")
            .Add("TaxInclusive")
            .Add("TaxAmt")
            .Add("Amount")
            ' Location ID is checked here with the others, although it belongs to the header
            ' columns.
            .Add("Location ID")
            .Add("Classification")
        End With

    End Sub

    ''' <summary>
    ''' Returns True only when every expected column exists; columns beyond the list are allowed.
    ''' Every missing name is added to paramColumnsNotFound, which the caller must pass in non-null.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean

        'Note: Add in columns will disable this imported validation

        IsValidExcelColumns = False

        Try

            ' Counts misses so the result can be decided after every name has been checked.
            Dim myColumnsNotFoundCount As Integer = 0

            ' Checks the whole list even after a miss, so a file missing three columns reports all
            ' three at once.
            For Each myExpectedColumn As String In FExpectedColumnList

                ' IndexOf returns -1 rather than throwing for a missing column.
                Dim myIndexFound As Integer = dsExcelImported.Tables(0).Columns.IndexOf(myExpectedColumn)

                ' A found column at any position passes. The sheet's column order does not matter.
                If myIndexFound < 0 Then
                    myColumnsNotFoundCount += 1
                    ' Appended to the caller's list. If that list already held names, the new ones
                    ' follow them.
                    paramColumnsNotFound.Add(myExpectedColumn)
                End If
            Next

            ' Example: with 23 expected names and 21 found, the count is 2 and the result is
            ' False.
            If myColumnsNotFoundCount = 0 Then
                IsValidExcelColumns = True
            Else
                IsValidExcelColumns = False
            End If

        Catch ex As Exception

            ' An exception, for example a dataset with no table, gives False with no names listed.
            ' The file then goes to Error with an empty column list.
            IsValidExcelColumns = False

        End Try

    End Function

End Class
