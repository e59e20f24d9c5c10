Imports System.Data.SqlClient
Imports System.IO
Imports ValbeRo.EldeNix.DynaMod.Models


''' <summary>
''' Integration task that imports point-of-sale cash sale CSV files. Each file is checked, its
''' invoices are saved and posted as cash sale documents, and the file is moved to Processed or
''' Error.
''' </summary>
Public Class SmartIntegrationTaskRun_WELVIZO_IMPORT_CASH_SALES
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' DoSyncData replaces this with a connection on the task's connection string. The
    ''' settings, customer and tax lookups share it.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Holds the header names every file is checked against. DoInit_ExpectedColumnList fills it at
    ''' the start of DoSyncData. IsValidExcelColumns walks it in order, so missing headers are
    ''' reported in the order they are added there.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Set by DoCalculate when its failure is a date or amount that does not convert.
    ''' </summary>
    Private FIsInputError As Boolean = False
    ''' <summary>
    ''' These names must match the CSV headers. colNameBranch_ID can be changed to "Branch Code"
    ''' by IsValidExcelColumns.
    ''' </summary>
    Private colNameBranch_ID As String = "Branch ID"
    ''' <summary>
    ''' Each name below serves two purposes: IsValidExcelColumns uses it to check the header row,
    ''' and DoSyncData or DoCalculate uses it to read the cell. Renaming one changes both the header
    ''' a file must carry and the column that is read.
    ''' </summary>
    Private colNameInvoice_Date As String = "Invoice Date"
    Private colNameInvoice_Number As String = "Invoice Number"
    Private colNameInvoice_Customer_ID As String = "Invoice Customer ID"
    Private colNameInvoice_Amount As String = "Invoice Amount"
    ''' <summary>
    ''' DoCalculate reads Invoice Discount, Invoice Round Cent and Voucher Amount with
    ''' Decimal.TryParse, so a blank or malformed cell counts as zero there instead of failing the
    ''' document. DoSyncData also reads Voucher Amount and Invoice Amount After Round Cent, with
    ''' Convert.ToDecimal, and there a bad value does fail the document.
    ''' </summary>
    Private colNameInvoice_Discount As String = "Invoice Discount"
    Private colNameInvoice_Amount_after_Discount As String = "Invoice Amount after Discount"
    Private colNameInvoice_Round_Cent As String = "Invoice Round Cent"
    ''' <summary>
    ''' The paid total is taken from this column, not from Invoice Amount. DoSyncData builds the
    ''' single cash payment from it, so this column drives the totals check that decides whether a
    ''' document is saved.
    ''' </summary>
    Private colNameInvoice_Amount_After_Round_Cent As String = "Invoice Amount After Round Cent"
    ''' <summary>
    ''' The value becomes the line's AcStockID. Codes longer than eight characters first lose a
    ''' trailing "0000". The result is then the key passed to GetStockInfo for the UOM, barcode,
    ''' sales account and e-invoice codes.
    ''' </summary>
    Private colNameItem_ARMS_Code As String = "Item ARMS Code"
    Private colNameItem_MCode As String = "Item MCode"
    Private colNameItem_Description As String = "Item Description"
    Private colNameItem_Quantity As String = "Item Quantity"
    Private colNameSales_Item_Price As String = "Sales Item Price"
    Private colNameSales_Item_Discount As String = "Sales Item Discount"
    Private colNameSales_Item_Total As String = "Sales Item Total"
    Private colNameVoucher_Amount As String = "Voucher Amount"

    ''' <summary>
    ''' Only forwards to the base class.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Ties this class to the WELVIZO_IMPORT_CUS_CASH_SALES member of IntegrationTaskEnum.
        ' Nothing else is set when the task is created; the connection, column list and settings
        ' objects are prepared later, in DoSyncData.
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.WELVIZO_IMPORT_CUS_CASH_SALES
    End Sub

    ''' <summary>
    ''' Processes every matching file in the import folder in sorted order. For each file it
    ''' checks the columns, then the branches. Rows are grouped by Invoice Number, and each new
    ''' invoice is built, checked against its payment, saved and posted. Afterwards the file is
    ''' moved to Processed, or to Error when columns are missing.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base class's DoSyncData runs and returns before anything is prepared here. The
        ' expected column list, the shared connection, the settings objects and the folder scan
        ' below all come after it.
        MyBase.DoSyncData()

        Dim tDateTimeStart As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim tDateTimeEnd As String = String.Empty
        Dim tTraNo As Integer = 0

        ' This must run before the first IsValidExcelColumns call, because that check only walks
        ' FExpectedColumnList. With an empty list, nothing would be counted missing and every file
        ' would pass the header check.
        Call Me.DoInit_ExpectedColumnList()

        '--- create DB connection ---
        Me.myConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)


        '--- instantiate myCompanySystemSetting class -----
        Dim mySystemSetting As New SmartCompanySystemSetting(Me.AcCompanyID, Me.myConnection)
        ' From this client DoCalculate only reads EInvoiceVersion, which it stamps on each
        ' document.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)

        ' One Try wraps the whole scan. An exception skips every remaining file and lands in the
        ' Catch at the end, which marks the run Failed. This covers an exception from GetFiles,
        ' for example when the import folder does not exist, as well as those thrown on purpose
        ' inside the document loop.
        Try


            Dim myIntegrationManager As New SmartIntegrationManager(Me.myDBConnection.DBConnectionString)
            ' The file list is fixed by the single scan below. Files dropped into the import
            ' folder while the run is in progress are not seen until the next run.
            Dim tImportFileCount As Integer = 0
            Dim tProcessedFileCount As Integer = 0
            ' SyncStatus is reset for every file, so this flag is what carries a failed file
            ' forward to the final status check after the loop.
            Dim tHasFailedFile As Boolean = False
            Dim tImportPath As String = Me.ImportPath
            ' Used as the search pattern for Directory.GetFiles, so it may hold wildcards such as
            ' *.csv. Only names that match it are picked up; any other file in the folder is left
            ' alone.
            Dim tImportFilePattern = Me.FileFormatFileName
            ' Both the Error and Processed folders are built as subfolders of the import path.
            ' Files are moved into them by copying and deleting, never by renaming.
            Dim myErrorPath As String = Path.Combine(tImportPath, "Error")
            Dim myProcessedPath As String = Path.Combine(tImportPath, "Processed")
            Dim tImportFileList() As String
            ' TopDirectoryOnly keeps the Error and Processed subfolders, which sit under the
            ' import path, out of the scan. Otherwise files already handled would be read
            ' again.
            tImportFileList = Directory.GetFiles(tImportPath, tImportFilePattern, SearchOption.TopDirectoryOnly)
            ' Array.Sort on strings uses a culture-aware comparison, so files are handled in
            ' the order of their full paths.
            Array.Sort(tImportFileList)
            ' With no matching files the count is zero and the loop does nothing. The run still
            ' ends with "Process completed.", and this class leaves SyncStatus as it was.
            tImportFileCount = tImportFileList.Length
            ' The bar's maximum is the file count, and the position moves on as each file
            ' starts, not when it finishes.
            Me.pbarMaster.Properties.Maximum = tImportFileCount
            ' The bar starts at zero, so the first file moves it to 1. With 3 files it reads 1, 2
            ' and 3 as each file begins, and it reaches the maximum before the last file has been
            ' processed.
            Me.pbarMaster.Position = 0

            '--- main logic ---
            For Each myExcelFile As String In tImportFileList
                ' This reads the status left by the previous file before the reset below
                ' overwrites it. The last file's status is never read here. Nothing resets it
                ' after the loop either, so a last file that failed still leaves SyncStatus as
                ' Failed.
                If Me.SyncStatus = SyncStatusEnum.Failed Then tHasFailedFile = True

                ' Reset for each file, so an unknown branch in one file does not stop the
                ' files after it.
                Me.SyncStatus = SyncStatusEnum.Success

                '--- add the processed file count ---
                tProcessedFileCount += 1

                '--- add Trace No. ---
                tTraNo += 1

                ' The counts use the "n0" format: whole numbers with the current culture's group
                ' separator. Under an English culture, 1234 files show as 1,234.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", myExcelFile, tProcessedFileCount.ToString("n0"), tImportFileCount.ToString("n0"))
                ' The same text goes to the task log, giving one log line per file before any of
                ' its rows are read. A failure message can therefore be matched to its file by the
                ' line above it.
                Me.DoAddLog(Me.lblProgress.Text)
                Me.pbarMaster.Position += 1
                ' DoEvents lets the form repaint the progress label and bar between steps of
                ' this long loop.
                Application.DoEvents()

                ' Collects this file's missing-column message so the screen log gets it in one
                ' DoAddLog call. The run-wide SyncErrorLog receives the same lines separately.
                Dim SyncErrorForEachFile = New System.Text.StringBuilder
                Dim mySmartCSV As New SmartCSVLib()
                ' When the loader returns Nothing, nothing in the file is imported. The move
                ' below is outside this If, so the file still goes to Processed.
                Dim tDatatable As DataTable = mySmartCSV.LoadCsvToDataTable(myExcelFile)

                If Not tDatatable Is Nothing Then

                    '--- Handle Import Excel ----
                    Dim ds As New DataSet
                    ' The table is wrapped in a DataSet because IsValidExcelColumns takes a
                    ' DataSet and reads Tables(0).
                    ds.Tables.Add(tDatatable)

                    ' Passed ByRef to IsValidExcelColumns, which appends each missing header name.
                    ' A new list is made for each file, so the names from one file never appear in
                    ' another file's message.
                    Dim columnsNotFound As New List(Of String)  ' Variable to store not found columns
                    ' Columns are checked before any row is read. A file missing any expected
                    ' header goes to Error, and none of its rows are imported.
                    If Me.IsValidExcelColumns(ds, columnsNotFound) = False Then

                        '--- columns must exist ---
                        SyncErrorForEachFile.AppendLine()
                        ' vbCrLf puts the file path and the heading for the missing columns on
                        ' separate lines. Each missing name is then added on a line of its own by
                        ' the loop below.
                        SyncErrorForEachFile.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", myExcelFile, vbCrLf))
                        ' SyncErrorLog gets the same message. It outlives this file's
                        ' StringBuilder, so the error is still there when the run finishes.
                        Me.SyncErrorLog.AppendLine()
                        Me.SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", myExcelFile, vbCrLf))
                        For Each columnName As String In columnsNotFound
                            SyncErrorForEachFile.AppendLine(String.Format("{0}", columnName))
                            Me.SyncErrorLog.AppendLine(String.Format("{0}", columnName))
                        Next
                        Me.DoAddLog(SyncErrorForEachFile.ToString)

                        ' The Error folder is created only when a file first needs it. A run with
                        ' no bad files does not create it.
                        If Not Directory.Exists(myErrorPath) Then
                            Directory.CreateDirectory(myErrorPath)
                        End If
                        Try
                            ' Copying with overwrite replaces any same-named file already in
                            ' Error. If the delete fails, the file stays in both places, only
                            ' the error is logged, and the next run reads it again.
                            File.Copy(myExcelFile, Path.Combine(myErrorPath, Path.GetFileName(myExcelFile)), True)
                            ' The delete runs only after the copy succeeds. If the copy throws,
                            ' the source file is left untouched in the import folder and the catch
                            ' below records the failure.
                            File.Delete(myExcelFile)
                        Catch ex As Exception
                            ' This failure is written to SyncErrorLog only. The same failure in
                            ' the final move further down goes to the screen log only.
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myErrorPath, ex.Message))
                        End Try
                        ' Skips the move to Processed below.
                        tHasFailedFile = True
                        Continue For
                    End If

                    ' A view over the whole table, used here only to pull out the distinct branch
                    ' values. It does not affect the table itself or the views made later for each
                    ' invoice.
                    Dim myCsmDv As DataView = New DataView(ds.Tables(0))
                    ' colNameBranch_ID is read after IsValidExcelColumns has run. A file whose
                    ' header says "Branch Code" is therefore grouped and checked by that column.
                    Dim tColumns() As String = New String() {Me.colNameBranch_ID}
                    ' Distinct branch values, so each branch is looked up once per file,
                    ' however many rows use it.
                    Dim myLocationDt As DataTable = myCsmDv.ToTable(True, tColumns)
                    Dim tBranchIDList As New System.Text.StringBuilder

                    '--- validate data ---
                    For Each r As DataRow In myLocationDt.Rows
                        ' Despite its name, tDocumentNo holds a branch value here. ToString turns
                        ' a DBNull cell into an empty string, which is then looked up as a
                        ' location like any other value.
                        Dim tDocumentNo As String = r(Me.colNameBranch_ID).ToString

                        ' Every distinct branch is checked before stopping, so the log lists
                        ' all unknown branches of the file, not only the first one.
                        If SmartIntegrationLib.IsLocationExists(tDocumentNo, Me.myDBConnection) = False Then
                            ' Each unknown branch goes to the screen log and to the run-wide
                            ' SyncErrorLog, so it shows in both places after the run.
                            Me.DoAddLog(String.Format("(Branch ID) Location ID: {0} not found.", tDocumentNo))
                            tBranchIDList.AppendLine(String.Format("(Branch ID) Location ID: {0} not found.", tDocumentNo))
                            Me.SyncErrorLog.AppendLine(String.Format("(Branch ID) Location ID: {0} not found.", tDocumentNo))
                            ' Setting Failed does not end this loop. The status is read once,
                            ' after every distinct branch has been checked.
                            Me.SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next

                    '--- stop if error ---
                    If Me.SyncStatus = SyncStatusEnum.Failed Then
                        ' A file with any unknown branch is skipped whole, and no document
                        ' from it is saved. Continue For also skips the move below, so the
                        ' file stays in the import folder and is read again on the next run.
                        Continue For
                    End If

                    ' The query only yields the table's rows. Nothing is read until Select and
                    ' Distinct enumerate it in the next statement.
                    Dim myCSMQuery = From row As DataRow In ds.Tables(0).Rows
                                     Select row
                    ' One entry per invoice number. All rows sharing an invoice number become
                    ' a single document.
                    Dim mySortedListByCashSalesNo As List(Of String) = myCSMQuery.Select(Function(row) row.Field(Of String)("Invoice Number")) _
                                                                              .Distinct() _
                                                                              .ToList()

                    '--- perform record insert/update here ---
                    Dim tDocNo As Integer = 0
                    ' Counts distinct invoice numbers. Invoices skipped because they already exist
                    ' still count toward the total shown in the progress text.
                    Dim tTotalDocCount As Integer = mySortedListByCashSalesNo.Count
                    ' Collects every total-mismatch message of this file so they can be written
                    ' together after the document loop.
                    Dim mySkipRecord As New System.Text.StringBuilder
                    ' Each pass handles one invoice number. It is skipped if a cash sale with that
                    ' number already exists; otherwise it is built, checked, saved and posted
                    ' before the next number is taken up.
                    For Each tDocKey As String In mySortedListByCashSalesNo
                        ' Counts every invoice of the file, including skipped ones. With 5
                        ' invoices, the progress text reads 1/5 through 5/5.
                        tDocNo += 1
                        lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", tDocKey, tDocNo.ToString("n0"), tTotalDocCount.ToString("n0"))
                        Me.DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        '--- check record exist or not ---
                        If Not SmartIntegrationLib.IsExists_CusCashSalesDocumentNo(tDocKey, Me.myDBConnection) Then

                            '--- perform insert ---
                            Me.DoAddLog(String.Format("Creating New Document: {0}", tDocKey))
                            Application.DoEvents()

                            ' A new view over the same table is used so the distinct header
                            ' view above is not disturbed.
                            Dim row1 As DataView = New DataView(ds.Tables(0))

                            '--- spoon feeding ---
                            Dim tFocus As New SymeTra("[Invoice Number] = @DocumentNo#s")
                            ' The invoice number is given to the SymeTra template as a parameter
                            ' instead of being joined into the filter text. GenerateScript(False)
                            ' then produces the RowFilter expression used by both the header and
                            ' item views.
                            tFocus.SetParameter("DocumentNo", tDocKey, True)
                            ' The filter narrows the view to the rows of this one invoice
                            ' number. The same filter is used again for the item rows.
                            row1.RowFilter = tFocus.GenerateScript(False)

                            ' For this file colNameBranch_ID may be "Branch Code", as set by
                            ' IsValidExcelColumns. Every other name here is fixed. The columns
                            ' must exist, which the header check has already ensured.
                            Dim col() As String = New String() {Me.colNameBranch_ID,
                                                                Me.colNameInvoice_Number,
                                                                Me.colNameInvoice_Date,
                                                                Me.colNameInvoice_Customer_ID,
                                                                Me.colNameInvoice_Amount,
                                                                Me.colNameInvoice_Discount,
                                                                Me.colNameInvoice_Amount_after_Discount,
                                                                Me.colNameInvoice_Round_Cent,
                                                                Me.colNameInvoice_Amount_After_Round_Cent,
                                                                Me.colNameVoucher_Amount
                                       }
                            ' Only these header columns are kept, so item columns do not split
                            ' the distinct header rows.
                            Dim tDtHeader As DataTable = row1.ToTable(True, col)
                            ' Example: three rows of one invoice, two with Voucher Amount 0.00 and
                            ' one with 5.00, give two distinct header rows. This loop removes the
                            ' last one and keeps the values that appear first in the view.
                            While tDtHeader.Rows.Count > 1
                                tDtHeader.Rows.RemoveAt(tDtHeader.Rows.Count - 1)
                            End While


                            '--- start wet code  ----
                            Dim tPostDate As String = String.Empty
                            ' These hold the header values used for logging and for building the
                            ' cash payment. They are set from the single header row in the loop
                            ' below.
                            Dim tCustomerID As String = String.Empty
                            Dim myTotalAmount As Decimal = 0.0
                            Dim myVoucherAmount As Decimal = 0.0


                            ' ToTable(True, ...) returns one row per distinct combination of
                            ' header values. Rows of one invoice that agree on all these
                            ' columns collapse into a single header row. If they differ in any
                            ' column, only the first distinct row is kept above, so this loop
                            ' builds, checks and saves the document once.
                            For Each r1 As DataRow In tDtHeader.Rows
                                '--- collect header data ---
                                tPostDate = r1(Me.colNameInvoice_Date).ToString
                                tCustomerID = r1(Me.colNameInvoice_Customer_ID).ToString
                                ' Convert.ToDecimal throws on a blank or non-numeric amount or
                                ' voucher. That fails only this document, as a date or amount
                                ' that DoCalculate cannot convert does: the file goes to Error
                                ' and the run ends as Failed.
                                Try
                                    ' Convert.ToDecimal reads the text with the current culture,
                                    ' so the same cell can give different values on machines with
                                    ' different number settings. For example, under an English
                                    ' culture the text 1,50 reads as 150.
                                    myTotalAmount = Convert.ToDecimal(r1(colNameInvoice_Amount_After_Round_Cent).ToString)
                                    ' Voucher Amount must hold a number here, even though
                                    ' DoCalculate would read a blank one as zero. A blank cell
                                    ' throws FormatException and is caught by the filter below.
                                    myVoucherAmount = Convert.ToDecimal(r1(Me.colNameVoucher_Amount).ToString)
                                Catch exAmount As Exception When TypeOf exAmount Is FormatException OrElse TypeOf exAmount Is InvalidCastException OrElse TypeOf exAmount Is OverflowException
                                    Me.DoAddLog(String.Format("{0}: {1}", tDocKey, exAmount.Message))
                                    Me.SyncErrorLog.AppendLine(String.Format("{0}: {1}", tDocKey, exAmount.Message))
                                    ' Later invoices of this file are still built, saved and
                                    ' posted. This failure is reflected only in the file's final
                                    ' move to Error and in the run status.
                                    Me.SyncStatus = SyncStatusEnum.Failed
                                    ' Exit For leaves the one-row header loop, so nothing is built
                                    ' or saved for this invoice and the document loop goes on to
                                    ' the next invoice number.
                                    Exit For
                                End Try

                                Me.DoAddLog(String.Format("Creating New Document: {0}; Document Date: {1}; Customer ID: {2} ", tDocKey, tPostDate, tCustomerID))
                                Application.DoEvents()

                                '--- get items list ---
                                Dim rowItems1 As DataView = New DataView(ds.Tables(0))
                                ' The item view uses the same filter as the header view, so it
                                ' holds every CSV row of this invoice. Each row becomes one item
                                ' line.
                                rowItems1.RowFilter = tFocus.GenerateScript(False)

                                ' This counts the CSV rows of the invoice. Lines that DoCalculate
                                ' later drops for an unknown tax code are still included in the
                                ' number logged here.
                                Me.DoAddLog(String.Format("   Adding Items: {0} records...", rowItems1.Count.ToString))
                                Application.DoEvents()



                                ' Every name here must exist in the file, or ToTable throws.
                                ' IsValidExcelColumns has already required all of them.
                                Dim colItems() As String = New String() {Me.colNameItem_ARMS_Code, Me.colNameItem_MCode, Me.colNameItem_Description, Me.colNameItem_Quantity, Me.colNameSales_Item_Price, Me.colNameSales_Item_Discount, Me.colNameSales_Item_Total}
                                ' The optional tax columns go with the items, so DoCalculate can
                                ' apply the line tax.
                                If ds.Tables(0).Columns.Contains("TaxType") AndAlso ds.Tables(0).Columns.Contains("ItemTaxAmount") Then
                                    ' Both tax columns are added together, so whenever DoCalculate
                                    ' finds TaxType it can also read ItemTaxAmount. A file that
                                    ' has only one of the two gets no line tax at all.
                                    colItems = colItems.Concat(New String() {"TaxType", "ItemTaxAmount"}).ToArray()
                                End If
                                ' ToTable(False) keeps duplicate rows. Every CSV row of the
                                ' invoice becomes its own item line, even when two rows are
                                ' identical.
                                Dim tDtItems As DataTable = rowItems1.ToTable(False, colItems)

                                '--- build Payment list ---
                                Me.DoAddLog(String.Format("   Adding Payments: "))
                                Application.DoEvents()

                                '--- hard code for now.. ---
                                '--- build temp acc dt ---
                                Dim tDtAccPayment As DataTable = New DataTable()
                                ' Only these two columns are created, so the card number and
                                ' approval code of the saved payment line are always empty for
                                ' this importer.
                                tDtAccPayment.Columns.Add("AcPaymentCode", GetType(String))
                                tDtAccPayment.Columns.Add("Amount", GetType(Decimal))

                                Dim tRowAccPayment As DataRow = tDtAccPayment.NewRow()
                                ' "Cash" is a payment code. DoCalculate looks it up in AcPayment,
                                ' and the PaymentType found there decides whether the amount lands
                                ' in AmountCash, AmountCard or AmountOther. The code itself does
                                ' not decide this.
                                tRowAccPayment("AcPaymentCode") = "Cash"
                                ' The voucher comes off the cash payment because DoCalculate
                                ' subtracts it from AmountNet as part of AmountDiscount.
                                ' Paying it in cash as well would break the totals check.
                                ' Example: amount after round cent 100.00 and voucher 10.00
                                ' give one Cash line of 90.00.
                                tRowAccPayment("Amount") = myTotalAmount - myVoucherAmount
                                ' The table holds exactly one row, so each document gets one
                                ' payment line, numbered 1 by DoCalculate.
                                tDtAccPayment.Rows.Add(tRowAccPayment)


                                '--- posting data from tempdatatable to db ---
                                Dim tMyAcCSM As New AcCSM
                                ' These start empty and are passed ByRef to DoCalculate, which
                                ' assigns its own header, line and payment objects to them. The
                                ' totals check, save and posting below use whatever it hands back.
                                Dim tMyAcCSMDetailList As New List(Of AcCSD)
                                Dim tMyAcCSMPaymentList As New List(Of AcCSMPayment)

                                Dim isDocumentCalculateSuccess As Boolean = False
                                Dim tError As String = String.Empty

                                ' tDtHeader has one row by now, so DoCalculate builds exactly one
                                ' header. mySystemSetting and myEInvoiceApiClient are created once
                                ' at the start of DoSyncData and shared by every document in the
                                ' run.
                                isDocumentCalculateSuccess = Me.DoCalculate(paramCSM:=tDtHeader,
                                                                      paramCSD:=tDtItems,
                                                                      paramCSMPayment:=tDtAccPayment,
                                                                      paramAcCSM:=tMyAcCSM,
                                                                      paramAcCSD:=tMyAcCSMDetailList,
                                                                      paramAcCSMPayment:=tMyAcCSMPaymentList,
                                                                      paramCompanySetting:=mySystemSetting,
                                                                      paramEInvoiceApiClient:=myEInvoiceApiClient,
                                                                      paramError:=tError)

                                ' A date or amount that does not convert only fails this
                                ' document: the file goes to Error and the run ends as Failed.
                                If Not isDocumentCalculateSuccess AndAlso FIsInputError Then
                                    Me.DoAddLog(String.Format("{0}: {1}", tDocKey, tError))
                                    Me.SyncErrorLog.AppendLine(String.Format("{0}: {1}", tDocKey, tError))
                                    Me.SyncStatus = SyncStatusEnum.Failed
                                    Exit For
                                End If

                                '--- check ---
                                Dim myAmountNetRound As Decimal = 0.0
                                Dim myTotalPayment As Decimal = 0.0
                                myAmountNetRound = tMyAcCSM.AmountNet + tMyAcCSM.AmountCentBalance
                                ' Sums the Amount of every payment line DoCalculate built. With
                                ' the single cash line from above, this is the file's amount after
                                ' round cent less the voucher.
                                myTotalPayment = tMyAcCSMPaymentList.Sum(Function(x) x.Amount)
                                ' A document is saved only when AmountNet plus the cent
                                ' balance equals the sum of its payments, compared exactly to
                                ' the cent. With the single cash line built above, this holds
                                ' when the item totals with tax, minus the invoice discount,
                                ' plus the round cent, equal the file's amount after round
                                ' cent. The voucher drops out because it is subtracted on both
                                ' sides. Example: items 100.02, invoice discount 0, voucher
                                ' 10.00, round cent -0.02. AmountNet is 100.02 - 10.00 =
                                ' 90.02, plus -0.02 gives 90.00. Cash is 100.00 - 10.00 =
                                ' 90.00, so the document is saved.
                                If myAmountNetRound = myTotalPayment Then

                                    '--- something went wrong ---
                                    If Not isDocumentCalculateSuccess Then
                                        ' Any exception thrown in this loop leaves the outer
                                        ' Try and ends the whole run. Later documents and
                                        ' files are not processed. The current file goes to
                                        ' neither Processed nor Error, so the next run reads
                                        ' it again.
                                        Throw New Exception(tError)
                                    End If

                                    '--- save to database ---
                                    Me.lblProgress.Text = String.Format("Saving document: {0}...", tDocKey)
                                    Me.DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim tSaveError As String = String.Empty
                                    ' DoSaveToDatabase inserts the header, items and payments in
                                    ' one transaction. A failure therefore leaves none of this
                                    ' document's rows behind, and the invoice is not skipped as
                                    ' existing on the next run.
                                    If Not Me.DoSaveToDatabase(paramMyAcCSM:=tMyAcCSM,
                                                                         paramMyAcCSD:=tMyAcCSMDetailList,
                                                                         paramMyAcCSMPayment:=tMyAcCSMPaymentList,
                                                                         paramError:=tSaveError) Then

                                        '--- something went wrong ---
                                        Throw New Exception(tSaveError)

                                    Else
                                        '--- posting to db ---
                                        Me.lblProgress.Text = String.Format("Posting document: {0}...", tDocKey)
                                        ' The posting step is logged before it starts. If posting
                                        ' fails, this line is the last one logged for the
                                        ' document.
                                        Me.DoAddLog(lblProgress.Text)
                                        Application.DoEvents()

                                        Dim tPostError As String = String.Empty
                                        ' Posting runs only after a successful save. If
                                        ' posting fails, the exception ends the run and the
                                        ' saved document stays unposted. Later runs skip that
                                        ' document at the existence check, so this task does
                                        ' not post it again.
                                        If Not Me.DoPostingTransaction(tMyAcCSM, tPostError) Then

                                            '--- something went wrong ---
                                            Throw New Exception(tPostError)

                                        End If
                                    End If

                                Else

                                    ' Amounts are shown to two decimals. The comparison itself
                                    ' uses the full decimal values.
                                    Dim tMessageSummary As String = String.Format("{0} Record skipped due to total payment amount {1} does not match bill amount {2}", tDocKey, myTotalPayment.ToString("F2"), myAmountNetRound.ToString("F2"))
                                    ' A mismatch does not change SyncStatus. A file whose
                                    ' documents are all skipped this way still goes to Processed,
                                    ' and the skipped invoices are not retried from that file.
                                    Me.DoAddLog(tMessageSummary)

                                    '--- Add To Return SB ---
                                    mySkipRecord.AppendLine(tMessageSummary)
                                    Application.DoEvents()
                                End If

                            Next

                        Else
                            '--- record already exists ---
                            Me.DoAddLog(String.Format("Record skipped due to Document already exists: {0}", tDocKey))
                            ' An existing invoice number is skipped without comparing contents. If
                            ' a changed file is imported again under the same numbers, those
                            ' documents are not updated.
                            Application.DoEvents()

                        End If


                    Next

                    ' Repeats the mismatch messages together at the end of the file's log,
                    ' after the per-document lines.
                    If mySkipRecord.Length > 0 Then
                        Me.DoAddLog(mySkipRecord.ToString)
                    End If

                End If

                ' A file with a document that failed on a date or amount goes to Error.
                Dim myTargetPath As String = If(Me.SyncStatus = SyncStatusEnum.Failed, myErrorPath, myProcessedPath)
                ' The target folder is created only when first needed, as the Error folder is
                ' above.
                If Not Directory.Exists(myTargetPath) Then
                    Directory.CreateDirectory(myTargetPath)
                End If

                Try
                    ' Same copy-with-overwrite then delete as for Error. A failure is only
                    ' logged. A file left behind is read again next run, and its saved
                    ' documents are then skipped as existing.
                    File.Copy(myExcelFile, Path.Combine(myTargetPath, Path.GetFileName(myExcelFile)), True)
                    File.Delete(myExcelFile)
                Catch ex As Exception
                    ' Only the message reaches the screen log; SyncErrorLog and SyncStatus are
                    ' left as they are. A file that cannot be moved does not by itself mark the
                    ' run Failed.
                    Me.DoAddLog(ex.Message)
                    Application.DoEvents()

                End Try

            Next

            ' Set once every file has been handled. The Catch below sets different text when an
            ' exception ends the run early.
            Me.lblProgress.Text = "Process completed."
            Application.DoEvents()

            ' Reached only when no exception escaped. A file skipped for missing columns or an
            ' unknown branch, or sent to Error for a date or amount, marks the run Failed.
            If tHasFailedFile Then Me.SyncStatus = SyncStatusEnum.Failed
        Catch ex As Exception
            ' The exception message is recorded without a file name or invoice number. The
            ' progress lines logged just before it show which document was being handled.
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try


    End Sub

#Region "Calculate Document Totals"
    ''' <summary>
    ''' Builds one AcCSM header, its AcCSD item lines and its AcCSMPayment lines from the
    ''' header, item and payment tables. It returns False on any exception and puts the message
    ''' in paramError. It reads AcCustomer, stock info and AcPayment, but writes nothing to the
    ''' database.
    ''' </summary>
    Private Function DoCalculate(paramCSM As DataTable,
                                 paramCSD As DataTable,
                                 paramCSMPayment As DataTable,
                                 ByRef paramAcCSM As AcCSM,
                                 ByRef paramAcCSD As List(Of AcCSD),
                                 ByRef paramAcCSMPayment As List(Of AcCSMPayment),
                                 paramCompanySetting As SmartCompanySystemSetting,
                                 paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                 ByRef paramError As String) As Boolean
        ' Stays False unless every header row is built without an exception. The caller uses
        ' FIsInputError to tell an input failure from any other failure.
        Dim isSuccess As Boolean = False

        Try

            '//////////////////////////// SmartAcCSM Start /////////////////////////////////
            Dim tUserID As String = "SMART"
            ' One timestamp is taken for the whole call, so the header and all of its item lines
            ' get the same CreateDate and EditDate.
            Dim tDateNow As DateTime = Now


            ' Runs once per header row. DoSyncData always passes a one-row table, so each call
            ' builds one document.
            For Each r As DataRow In paramCSM.Rows

                Dim tAcCompanyID As String = Me.AcCompanyID
                ' The branch value is stored as AcLocationID unchanged. DoSyncData has already
                ' checked that every branch in the file exists as a location; otherwise the file
                ' would not reach this point.
                Dim tAcLocationID As String = r(Me.colNameBranch_ID).ToString
                ' Invoice Date must be exactly yyyy-MM-dd. Any other form throws, and the
                ' catch at the end fails the whole document.
                Dim tDocumentDate As Date = Date.ParseExact(r(Me.colNameInvoice_Date).ToString, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                Dim tDocumentNo As String = r(Me.colNameInvoice_Number).ToString.ToString
                ' The customer is always "CASH" here. The file's Invoice Customer ID only
                ' appears in the log. Ship-to and buyer e-invoice fields below come from the
                ' CASH customer record.
                Dim tAcCustomerID As String = "CASH"
                ' Terminal, salesman and personal IDs are fixed for every imported document.
                ' Because of that, the salesman check below always keeps "NA".
                Dim tAcTerminalID As String = "NA"
                Dim tAcSalesmanID As String = "NA"
                Dim tAcPersonalID As String = "123"
                Dim tAmountGross As Decimal = 0
                If Not Decimal.TryParse(r(colNameInvoice_Amount).ToString, tAmountGross) Then
                    tAmountGross = 0
                End If
                Dim tAmountDiscount As Decimal = 0
                ' TryParse leaves zero on a blank or non-numeric cell instead of throwing, unlike
                ' the item reads further down. Example: an empty Invoice Discount cell gives a
                ' discount of 0, and AmountDiscount is then the voucher alone.
                If Not Decimal.TryParse(r(colNameInvoice_Discount).ToString, tAmountDiscount) Then
                    tAmountDiscount = 0
                End If
                Dim tAmountCentBalance As Decimal = 0
                ' A blank or unreadable round cent gives a cent balance of 0. AmountFinal then
                ' equals AmountNet for that document.
                If Not Decimal.TryParse(r(colNameInvoice_Round_Cent).ToString, tAmountCentBalance) Then
                    tAmountCentBalance = 0
                End If
                Dim tAmountVoucher As Decimal = 0
                ' This read does not throw on a bad value. DoSyncData has already parsed the same
                ' header cell with Convert.ToDecimal before calling here, and a bad value would
                ' have stopped the document there.
                If Not Decimal.TryParse(r(colNameVoucher_Amount).ToString, tAmountVoucher) Then
                    tAmountVoucher = 0
                End If
                ' The service charge is always zero for imported documents, so it adds nothing to
                ' AmountNet in the totals block.
                Dim tAmountSC As Decimal = 0.0
                Dim tDocumentRemark As String = String.Empty
                ' The refund receipt number stays empty for every document. The document-type
                ' choice further down depends on it.
                Dim tRefundReceiptNo As String = String.Empty
                Dim tEInvoiceBuyerRegname As String = String.Empty
                Dim tEInvoiceBuyerRegType As String = String.Empty
                Dim tEInvoiceBuyerRegEmail As String = String.Empty
                Dim tEInvoiceBuyerRegContactNumber As String = String.Empty
                Dim tEInvoiceAcEInvoiceAddressStateID_Buyer As String = String.Empty
                Dim tEInvoiceAcEInvoiceCountryID_Buyer As String = String.Empty

                ' A fresh header and fresh line and payment lists are made for each header row, so
                ' nothing from an earlier row carries into the next.
                Dim tMyAcCSM As New AcCSM
                Dim tMyAcCSMDetailList As New List(Of AcCSD)
                Dim tMyAcCSMPaymentList As New List(Of AcCSMPayment)
                ' Both objects are shared by every document in a run. This method only reads their
                ' values and never changes them.
                Dim mySystemSetting As SmartCompanySystemSetting = paramCompanySetting
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                '--- check customer exists or not ---
                If Not SmartIntegrationLib.IsExists_AcCustomerID(tAcCustomerID, Me.myDBConnection) Then
                    tAcCustomerID = "CASH"
                End If
                ' Built on the shared myConnection. Its ship-to and e-invoice fields supply the
                ' header's delivery and buyer details below.
                Dim myAcCustomer As New AcCustomer(tAcCustomerID, Me.myConnection)

                With tMyAcCSM

                    '//////////////// AcCSM Data ////////////////
                    .DocumentNo = tDocumentNo
                    .AcCompanyID = tAcCompanyID
                    .AcLocationID = tAcLocationID
                    .AcTerminalID = tAcTerminalID
                    .AcCustomerID = tAcCustomerID
                    If Not String.IsNullOrEmpty(tAcSalesmanID) Then
                        .AcSalesmanID = tAcSalesmanID
                    Else
                        .AcSalesmanID = "NA"
                    End If
                    .DocumentDate = tDocumentDate
                    ' Invoice Date is parsed without a time part, so DocumentTime holds the
                    ' document date at midnight.
                    .DocumentTime = tDocumentDate
                    .DocumentStatus = "C"  'C = Closed document 
                    .AcPersonalID = tAcPersonalID
                    .DocumentRemark = tDocumentRemark
                    .RefundReceiptNo = tRefundReceiptNo
                    .TableNo = String.Empty
                    .PaxCount = 0

                    .ShipToRemark = String.Empty
                    .ShipToShipVia = String.Empty
                    ' Ship-to details are copied from the customer record field by field. The
                    ' ship-to remark and ship-via above stay empty.
                    .ShipToAddress1 = myAcCustomer.ShipToAddress1
                    .ShipToAddress2 = myAcCustomer.ShipToAddress2
                    .ShipToAddress3 = myAcCustomer.ShipToAddress3
                    .ShipToAddress4 = myAcCustomer.ShipToAddress4
                    .ShipToPhone1 = myAcCustomer.ShipToPhone1
                    .ShipToPhone2 = myAcCustomer.ShipToPhone2
                    .ShipToFax = myAcCustomer.ShipToFax
                    .ShipToContact1 = myAcCustomer.ShipToContact1
                    .ShipToContact2 = myAcCustomer.ShipToContact2
                    .ShipToAttention = myAcCustomer.ShipToAttention
                    ' Each record created here carries the user ID "SMART" as both creator and
                    ' last editor.
                    .CreateBy = tUserID
                    .CreateDate = tDateNow
                    .EditBy = tUserID
                    .EditDate = tDateNow
                    .Stamp = 0
                    .AcCountryID = String.Empty

                    '--- take price excluding tax ---
                    .IsEnableGST = "N"

                    ' Department, job and the control accounts come from the company settings, so
                    ' every document in a run posts to the same set of accounts.
                    .AcAccountDepartmentID = mySystemSetting.AcAccountDepartmentID
                    .AcAccountJobID = mySystemSetting.AcAccountJobID
                    .AccountNoBankCharge = mySystemSetting.AccountNoBankCharge
                    .AccountNoServiceCharge = mySystemSetting.AccountNoServiceCharge
                    .AccountNoRoundCent = mySystemSetting.AccountNoRoundCent
                    .AccountNoOtherBalance = mySystemSetting.AccountNoOtherBalance
                    .AccountNoSalesCashCollect = mySystemSetting.AccountNoSalesCashCollect
                    ' The header's discount and tax accounts take the company's sales discount and
                    ' sales tax accounts, whose setting names differ from the header fields.
                    .AccountNoDiscount = mySystemSetting.AccountNoSalesDiscount
                    .AccountNoTax = mySystemSetting.AccountNoSalesTax
                    .AccountNoServiceChargeGST = mySystemSetting.AccountNoServiceChargeGST
                    .IsDepositTransaction = "N"
                    .IsRoundCent = "Y"
                    .ExportDeclarationNumber = String.Empty
                    .IsEnableSVT = mySystemSetting.IsEnableSVT
                    .IsEnableSLT = mySystemSetting.IsEnableSLT
                    .SSTExemptionCertNumber = String.Empty

                    .AcShippingMethodID = String.Empty

                    '------------------------------------------------------------------------------
                    '//////////////////// E-INVOICE ////////////////////
                    '--- the field is determining whether the transaction is an E-Invoice transaction ---
                    If mySystemSetting.IsEInvoiceMYSEffective(tDocumentDate) Then
                        .IsEnableEInvoiceMYS = "Y"
                    Else
                        .IsEnableEInvoiceMYS = "N"
                    End If

                    '--- this field will be set to ConsolidatedEInvoice if the transaction is identified as CONSOLIDATED E-INVOICE DOCUMENT ---
                    .AcEInvoiceDocumentFlowID = "Open"  'Open OR Consolidated

                    '--- this status remain EMPTY ---
                    .AcEInvoiceDocumentStatusID = String.Empty

                    '--- this OVERALL STATUS will be updated according to the E-INVOICE PROCESS ---
                    .AcEInvoiceDocumentOverallStatusID = String.Empty  'Empty = New Status; Valid; Invalid; InProgress

                    ' All eligibility and schedule dates start as Nothing. DoSaveToDatabase writes
                    ' each of them as SQL NULL.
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
                    .EInvoiceRegName_Supplier = mySystemSetting.EInvoiceRegName
                    ' The tEInvoiceBuyer* locals are empty in this method. Each of these buyer
                    ' choices therefore takes the value from the customer record.
                    If Not String.IsNullOrEmpty(tEInvoiceBuyerRegname) Then
                        .EInvoiceRegName_Buyer = tEInvoiceBuyerRegname
                    Else
                        .EInvoiceRegName_Buyer = myAcCustomer.EInvoiceRegName
                    End If
                    ' Supplier registration fields are copied from the company settings without
                    ' fallbacks. The only exceptions are the SST and tourism tax numbers, handled
                    ' below.
                    .EInvoiceRegTIN_Supplier = mySystemSetting.EInvoiceRegTIN
                    .EInvoiceRegNumber_Supplier = mySystemSetting.EInvoiceRegNumber
                    .EInvoiceSupplierIsMalaysian = mySystemSetting.EInvoiceIsMalaysian
                    .EInvoiceSupplierRegType = mySystemSetting.EInvoiceRegType
                    .EInvoiceSupplierRegNumber_NRIC = mySystemSetting.EInvoiceRegNumber_NRIC
                    .EInvoiceSupplierRegNumber_PASSPORT = mySystemSetting.EInvoiceRegNumber_PASSPORT
                    .EInvoiceSupplierRegNumber_BRN = mySystemSetting.EInvoiceRegNumber_BRN
                    .EInvoiceSupplierRegNumber_ARMY = mySystemSetting.EInvoiceRegNumber_ARMY
                    ' Blank SST and tourism tax numbers are stored as "NA" rather than left
                    ' empty.
                    If Not String.IsNullOrEmpty(mySystemSetting.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Supplier = mySystemSetting.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Supplier = "NA"
                    End If
                    If Not String.IsNullOrEmpty(mySystemSetting.EInvoiceRegTourismTaxRegNumber) Then
                        .EInvoiceRegTourismTaxRegNumber_Supplier = mySystemSetting.EInvoiceRegTourismTaxRegNumber
                    Else
                        .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If
                    .EInvoiceRegEmail_Supplier = mySystemSetting.EInvoiceRegEmail
                    .AcEInvoiceSupplierMSICID_Supplier = mySystemSetting.AcEInvoiceSupplierMSICID
                    .EInvoiceRegBusinessActivityDescription_Supplier = mySystemSetting.EInvoiceRegBusinessActivityDescription
                    .EInvoiceAddressLine0_Supplier = mySystemSetting.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Supplier = mySystemSetting.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Supplier = mySystemSetting.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Supplier = mySystemSetting.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Supplier = mySystemSetting.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Supplier = mySystemSetting.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Supplier = mySystemSetting.AcEInvoiceAddressCountryID
                    .EInvoiceRegContactNumber_Supplier = mySystemSetting.EInvoiceRegContactNumber
                    ' The buyer TIN, registration number and registration numbers by type have no
                    ' override. They come straight from the customer record.
                    .EInvoiceRegTIN_Buyer = myAcCustomer.EInvoiceRegTIN
                    .EInvoiceRegNumber_Buyer = myAcCustomer.EInvoiceRegNumber
                    .EInvoiceBuyerIsMalaysian = myAcCustomer.EInvoiceIsMalaysian
                    If Not String.IsNullOrEmpty(tEInvoiceBuyerRegType) Then
                        .EInvoiceBuyerRegType = tEInvoiceBuyerRegType
                    Else
                        .EInvoiceBuyerRegType = myAcCustomer.EInvoiceRegType
                    End If
                    .EInvoiceBuyerRegNumber_NRIC = myAcCustomer.EInvoiceRegNumber_NRIC
                    .EInvoiceBuyerRegNumber_PASSPORT = myAcCustomer.EInvoiceRegNumber_PASSPORT
                    .EInvoiceBuyerRegNumber_BRN = myAcCustomer.EInvoiceRegNumber_BRN
                    .EInvoiceBuyerRegNumber_ARMY = myAcCustomer.EInvoiceRegNumber_ARMY
                    ' The buyer's SST number follows the same rule as the supplier's: a blank
                    ' value becomes "NA".
                    If Not String.IsNullOrEmpty(myAcCustomer.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Buyer = myAcCustomer.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Buyer = "NA"
                    End If
                    If Not String.IsNullOrEmpty(tEInvoiceBuyerRegEmail) Then
                        .EInvoiceRegEmail_Buyer = tEInvoiceBuyerRegEmail
                    Else
                        .EInvoiceRegEmail_Buyer = myAcCustomer.EInvoiceRegEmail
                    End If
                    .EInvoiceAddressLine0_Buyer = myAcCustomer.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Buyer = myAcCustomer.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Buyer = myAcCustomer.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Buyer = myAcCustomer.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Buyer = myAcCustomer.EInvoiceAddressCityName
                    If Not String.IsNullOrEmpty(tEInvoiceAcEInvoiceAddressStateID_Buyer) Then
                        .AcEInvoiceAddressStateID_Buyer = tEInvoiceAcEInvoiceAddressStateID_Buyer
                    Else
                        ' The buyer state falls back to "00" and the buyer country to "MYS"
                        ' when no buyer value is given. Both buyer locals are set empty in
                        ' this method, so these defaults apply to every document built here.
                        .AcEInvoiceAddressStateID_Buyer = "00"
                    End If
                    If Not String.IsNullOrEmpty(tEInvoiceAcEInvoiceCountryID_Buyer) Then
                        .AcEInvoiceAddressCountryID_Buyer = tEInvoiceAcEInvoiceCountryID_Buyer
                    Else
                        .AcEInvoiceAddressCountryID_Buyer = "MYS"
                    End If
                    If Not String.IsNullOrEmpty(tEInvoiceBuyerRegContactNumber) Then
                        .EInvoiceRegContactNumber_Buyer = tEInvoiceBuyerRegContactNumber
                    Else
                        .EInvoiceRegContactNumber_Buyer = myAcCustomer.EInvoiceRegContactNumber
                    End If

                    '/////////////// E-INVOICE DOCUMENT HEADER /////////////////
                    .EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                    ' A blank or "0" refund receipt number makes the document an invoice,
                    ' "01". Any other value makes it a credit note, "04". A credit note
                    ' negates e-invoice amounts below and looks up the original document's
                    ' validation UUID.
                    If (String.IsNullOrEmpty(tRefundReceiptNo) Or tRefundReceiptNo.Equals("0")) Then
                        ' tRefundReceiptNo is set empty near the top of the row loop, so every
                        ' document built here takes this branch and is typed "01".
                        .AcEInvoiceDocumentTypeID = "01"  'Invoice
                    Else
                        .AcEInvoiceDocumentTypeID = "04"  'Credit Note
                    End If
                    ' The e-invoice document number is the invoice number from the file,
                    ' unchanged.
                    .EInvoiceDocumentNumber = .DocumentNo
                    .EInvoiceValidationUUID_Original = String.Empty
                    .EInvoiceCancelReason = String.Empty
                    .EInvoiceDate = tDocumentDate

                    '--- note: this is the datetime where the record created / saved to database, we don't consider the actual purchase time ---
                    .EInvoiceDateTime = New Date(tDocumentDate.Year, tDocumentDate.Month, tDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)

                    .EInvoiceIssuerDigitalSignature = String.Empty 'NA
                    ' The currency comes from the company settings, with a fixed rate of 1 for
                    ' every imported document.
                    .AcEInvoiceCurrencyID = mySystemSetting.AcCurrencyID  'MYR
                    .EInvoiceCurrencyRate = 1
                    .AcEInvoiceBillingFrequencyID = String.Empty
                    .EInvoiceBillingPeriodStartDate = Nothing
                    .EInvoiceBillingPeriodEndDate = Nothing
                    .AcEInvoiceItemTaxTypeID_Document = "06" 'The default value is "06" Not applicable which is for Tax Type at Document Level
                    .EInvoiceDocumentTaxAmountPerTaxType = 0.0 '----> Only For Credit, Debit, Refund Type
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0 '----> Only For Credit, Debit, Refund Type
                    .EInvoiceDocumentTaxExemptionDetails = Nothing   '----> Only For Credit, Debit, Refund Type
                    .EInvoiceDocumentAmountExemptedFromTax = 0.0 '----> Only For Credit, Debit, Refund Type
                    ' These totals start at zero here. The totals block recomputes them after the
                    ' item and payment lines are built.
                    .EInvoiceTotalExcludingTax = 0.0
                    .EInvoiceTotalIncludingTax = 0.0
                    .EInvoiceTotalNetAmount = 0.0
                    .EInvoiceTotalDiscountValue = 0.0
                    .EInvoiceTotalFeeChargeAmount = 0.0
                    .EInvoiceTotalTaxAmount = 0.0
                    .EInvoiceTotalPayableAmount = 0.0
                    .EInvoiceRoundingAmount = 0.0
                    ' Payment mode, supplier bank account and payment terms stay empty for every
                    ' imported document.
                    .AcEInvoicePaymentModeID = String.Empty 'NA
                    .EInvoiceSupplierBankAccountNumber = String.Empty
                    .EInvoicePaymentTerms = String.Empty
                    .EInvoicePrePaymentAmount = 0.0
                    .EInvoicePrePaymentDate = Nothing
                    .EInvoicePrePaymentDateTime = Nothing
                    .EInvoicePrePaymentReferenceNumber = Nothing
                    .EInvoiceBillReferenceNumber = Nothing
                    ' Shipping recipient details are marked not applicable. All recipient fields
                    ' below stay empty except the fixed "Y" and "BRN" values.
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
                    .EInvoiceShippingRecipientRegType = "BRN"
                    .EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                    .EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                    .EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                    .EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                    .EInvoiceCustomsFormReferenceNumber = String.Empty
                    .EInvoiceIncoterms = String.Empty
                    .EInvoiceFreeTradeAgreement = String.Empty
                    .EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                    .EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                    .EInvoiceAdditionalDiscountAmount = 0.0
                    .EInvoiceAdditionalFeeAmount = 0.0
                    .EInvoiceOtherChargesIsEnabled = "N"
                    .EInvoiceOtherChargesAmount = 0.0
                    .EInvoiceOtherChargesReason = String.Empty

                    '/////////////// E-INVOICE PROCESS DATA //////////////////
                    .EInvoiceSubmissionUUID = String.Empty
                    ' Submission, validation, retrieval and cancel tracking fields all start
                    ' empty, "N", zero or Nothing for a new document. DoSaveToDatabase writes the
                    ' Nothing dates as SQL NULL.
                    .EInvoiceValidationUUID = String.Empty
                    .EInvoiceValidationDateTime = Nothing
                    .EInvoiceValidationDate = Nothing
                    .EInvoiceValidationLink = String.Empty
                    .EInvoiceSubmissionDocumentUUID = String.Empty
                    .EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                    '--- submission document rejected ---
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
                    '--- thirdparty get submission ---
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
                    .EInvoiceGetSubmissionOutputDocumentTotalSales = 0.0
                    .EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0.0
                    .EInvoiceGetSubmissionOutputDocumentNetAmount = 0.0
                    .EInvoiceGetSubmissionOutputDocumentTotal = 0.0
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


                    '/////////////// E-INVOICE SELF BILLED DATA //////////////////
                    .EInvoiceSEPSelfServiceUrl = String.Empty

                    '/////////////// E-INVOICE CREDIT/REFUND DOCUMENT DATA //////////////////
                    If .AcEInvoiceDocumentTypeID.Equals("04") Then
                        ' A credit note is matched to a cash sale whose number is the refund
                        ' receipt number. That number also serves as the match reference.
                        Dim tEInvoiceMatchType As String = "Cash Sales"
                        Dim tEInvoiceMatchDocumentNo As String = .RefundReceiptNo
                        .EInvoiceMatchType = tEInvoiceMatchType
                        .EInvoiceMatchDocumentNo = tEInvoiceMatchDocumentNo
                        .EInvoiceMatchReferenceNumber = tEInvoiceMatchDocumentNo

                        '--- get the original matched ARMS document data ---
                        .EInvoiceValidationUUID_Original = SmartIntegrationLib.GetAcCSM_EInvoiceValidationUUID(tEInvoiceMatchDocumentNo, Me.myDBConnection)
                    Else
                        ' An invoice carries no match type, match document or original UUID.
                        .EInvoiceMatchType = String.Empty
                        .EInvoiceMatchDocumentNo = String.Empty
                        .EInvoiceMatchReferenceNumber = String.Empty
                        .EInvoiceValidationUUID_Original = String.Empty
                    End If
                End With


                '*********************************************************************
                '///////////////////////// Adding Detail /////////////////////////////////
                '*********************************************************************
                Dim myLineNum_AcCSD As Integer = 0
                ' Each line's fee charge is set to zero below, so this total stays zero. It is
                ' used only in the credit-note fee total.
                Dim myTotalFeeAmount As Decimal = 0
                For Each rSub As DataRow In paramCSD.Rows

                    ' The line number goes up before the tax check. A line dropped for an unknown
                    ' tax code therefore leaves a gap. Example: if the second of three rows is
                    ' dropped, the saved lines are numbered 1 and 3.
                    myLineNum_AcCSD += 1

                    With rSub

                        '///////////////////////////////////////////////////////////////////
                        ' Product field
                        '///////////////////////////////////////////////////////////////////
                        Dim tAcStockID As String = rSub(Me.colNameItem_ARMS_Code).ToString

                        '--- find ProductSKU (Barcode) ---
                        Dim tAcStockUOMID As String = String.Empty

                        ' The item description from the file becomes the line's notes and, cut to
                        ' 300 characters, its e-invoice description.
                        Dim tDescription As String = rSub(Me.colNameItem_Description).ToString

                        Dim tQuantity As Decimal = 0.0
                        Dim tPrice As Decimal = 0.0
                        Dim tDiscount As String = rSub(Me.colNameSales_Item_Discount).ToString

                        Dim tDiscAmt As Decimal = 0
                        Dim tTotal As Decimal = 0.0
                        ' Prices are taken as tax-exclusive. The line tax from ItemTaxAmount is
                        ' added separately when the with-tax fields are filled.
                        Dim tItemIsGSTInclusive As String = "N"

                        '--- get the tax details and amount ---
                        Dim tItemTaxAmount As Decimal = 0.0

                        '--- detect the GST ARMS special code to remove trailing "0000" AT BACK ---
                        If (tAcStockID.Length > 8) Then
                            ' Example: ABCD12340000, twelve characters, becomes ABCD1234. A code
                            ' of eight characters or fewer is kept as it is, even if it ends in
                            ' 0000.
                            If (tAcStockID.EndsWith("0000")) Then
                                tAcStockID = tAcStockID.Substring(0, tAcStockID.Length - 4)
                            End If
                        End If

                        '///////////////////////////////////////////////////////////////////
                        ' Product Qty 
                        '///////////////////////////////////////////////////////////////////
                        If Not String.IsNullOrEmpty(rSub(Me.colNameItem_Quantity).ToString) Then
                            ' A blank cell leaves zero. A non-numeric value throws, and
                            ' DoCalculate's catch fails the whole document. The price,
                            ' discount and total reads below behave the same.
                            tQuantity = Convert.ToDecimal(rSub(Me.colNameItem_Quantity))
                        End If

                        '///////////////////////////////////////////////////////////////////
                        ' Unit Price
                        '///////////////////////////////////////////////////////////////////
                        If Not String.IsNullOrEmpty(rSub(Me.colNameSales_Item_Price).ToString) Then
                            tPrice = Convert.ToDecimal(rSub(Me.colNameSales_Item_Price))
                        End If

                        '///////////////////////////////////////////////////////////////////
                        ' Item Discount Amount
                        '///////////////////////////////////////////////////////////////////
                        If Not String.IsNullOrEmpty(rSub(Me.colNameSales_Item_Discount).ToString) Then
                            tDiscAmt = Convert.ToDecimal(rSub(Me.colNameSales_Item_Discount))
                        End If

                        '///////////////////////////////////////////////////////////////////
                        ' Item Total = after Item Discount *** 
                        '///////////////////////////////////////////////////////////////////
                        If Not String.IsNullOrEmpty(rSub(Me.colNameSales_Item_Total).ToString) Then
                            tTotal = Convert.ToDecimal(rSub(Me.colNameSales_Item_Total))
                        End If

                        '///////////////////////////////////////////////////////////////////
                        ' Tax Type + Tax Amount
                        '///////////////////////////////////////////////////////////////////
                        If rSub.Table.Columns.IndexOf("TaxType") >= 0 AndAlso (Not rSub("TaxType").ToString = String.Empty) Then
                            ' The query only checks that the tax code exists in AcTax; no rate is
                            ' read from it.
                            Dim tblAcTax As New DataTable
                            Dim mySQL As New SymeTra("SELECT 1 AS Result FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            ' The tax code is trimmed before the lookup, so spaces around it in
                            ' the file do not cause a miss.
                            mySQL.SetParameter("AcTaxID", rSub("TaxType").ToString.Trim, True)

                            Dim tSqlCmd As String = mySQL.GenerateScript(False)

                            ' DataAdapter.Fill opens the shared connection if it is closed and
                            ' restores its state afterwards, so myConnection need not be
                            ' opened here.
                            Using da As New SqlDataAdapter(tSqlCmd, Me.myConnection)
                                da.Fill(tblAcTax)
                                Application.DoEvents()
                            End Using

                            '--- skip if tax not exists ---
                            If tblAcTax.Rows.Count = 0 Then
                                ' Continue For drops this item line completely: it is never
                                ' added to the detail list. Its total is then missing from
                                ' AmountNet, and the document will normally fail the totals
                                ' check and be skipped.
                                Continue For
                            End If

                            Dim tAcTaxID As String = rSub("TaxType").ToString.Trim

                            ' The item table has TaxType only when it also has ItemTaxAmount,
                            ' because DoSyncData adds the two columns together. This read
                            ' therefore always finds its column.
                            If Not String.IsNullOrEmpty(rSub("ItemTaxAmount").ToString) Then
                                ' A tax amount that does not parse counts as zero.
                                If Not Decimal.TryParse(rSub("ItemTaxAmount").ToString, tItemTaxAmount) Then
                                    tItemTaxAmount = 0
                                End If
                            End If

                        End If

                        '///////////////////////////////////////////////////////////////////
                        ' Find ProductSKU (Barcode)
                        '///////////////////////////////////////////////////////////////////
                        Dim mytblStockInfo As DataTable = SmartIntegrationLib.GetStockInfo(tAcCompanyID, tAcStockID, Me.myDBConnection, Nothing)
                        ' These defaults apply when GetStockInfo returns no row: empty UOM and
                        ' barcode, the company sales account, classification "022" and tax type
                        ' "06".
                        Dim tStockBarcode As String = String.Empty
                        Dim tAccountNoSales As String = mySystemSetting.AccountNoSales
                        Dim tAcEInvoiceItemClassificationID As String = "022"
                        Dim tAcEInvoiceItemTaxTypeID As String = "06"
                        ' If several stock rows come back, the values of the last one are kept. An
                        ' empty stock table leaves the defaults above.
                        For Each rowStock As DataRow In mytblStockInfo.Rows
                            tAcStockUOMID = rowStock("AcStockUOMID").ToString
                            tStockBarcode = rowStock("StockBarcode").ToString
                            tAccountNoSales = rowStock("AccountNoSales").ToString
                            ' An empty classification or tax type from the stock row is replaced
                            ' by "022" or "06" when the line is filled in below.
                            tAcEInvoiceItemClassificationID = rowStock("AcEInvoiceItemClassificationID").ToString
                            tAcEInvoiceItemTaxTypeID = rowStock("AcEInvoiceItemTaxTypeID").ToString
                        Next

                        '********************** Master Acc ingredient **********************
                        Dim tMyAcCSDDetail As New AcCSD
                        With tMyAcCSDDetail

                            ' Each line takes the header's document number and uses the running
                            ' line number as both ItemNo and ItemDisplaySeq.
                            .DocumentNo = tMyAcCSM.DocumentNo
                            .ItemNo = myLineNum_AcCSD
                            .RecNo = String.Empty
                            .ItemDisplaySeq = myLineNum_AcCSD
                            .AcCompanyID = tAcCompanyID
                            .AcStockID = tAcStockID
                            .AcStockUOMID = tAcStockUOMID
                            .StockBarcode = tStockBarcode
                            .ItemNotes = tDescription
                            .ItemQuantity = tQuantity
                            .ItemPrice = tPrice
                            ' ItemAmount is price times quantity before any discount. Example:
                            ' 10.00 × 3 = 30.00.
                            .ItemAmount = tPrice * tQuantity
                            .ItemDiscountType = tDiscAmt.ToString
                            .ItemDiscountAmount = tDiscAmt
                            ' The whole item discount goes into the first discount slot. The other
                            ' two slots and all three percentages are zero.
                            .ItemDiscount1Amount = .ItemDiscountAmount
                            .ItemDiscount2Amount = 0.0
                            .ItemDiscount3Amount = 0.0
                            .ItemDiscount1Percent = 0.0
                            .ItemDiscount2Percent = 0.0
                            .ItemDiscount3Percent = 0.0

                            If .ItemQuantity < 0 Then
                                ' ItemTotal comes straight from Sales Item Total. Nothing here
                                ' checks it against the amount minus the discount.
                                .ItemTotal = tTotal
                            Else
                                .ItemTotal = tTotal
                            End If
                            .ItemPromotionPrice = 0

                            '---------------------------------------------
                            .AcSalesmanID = tMyAcCSM.AcSalesmanID
                            .AcDiscountCode = String.Empty
                            .DiscountReason = String.Empty
                            .VoidReason = String.Empty
                            .CreateBy = tUserID
                            .CreateDate = tDateNow
                            .EditBy = tUserID
                            .EditDate = tDateNow
                            .Stamp = 0
                            .AcTaxID = String.Empty

                            .MatchIsActive = "N"
                            .MatchType = String.Empty
                            .MatchDocumentNo = String.Empty
                            .MatchItemNo = 0
                            .ItemIsGSTInclusive = tItemIsGSTInclusive
                            .ItemIsCapitalGoods = "N"
                            .ItemGSTPercent = 0.0
                            ' Price input and price without tax both equal the file's price. The
                            ' price with tax adds the line's tax amount to it.
                            .ItemPriceInput = .ItemPrice
                            .ItemPriceWithGST = .ItemPrice + tItemTaxAmount
                            .ItemPriceWithoutGST = .ItemPrice
                            .ItemDiscountAmountWithGST = .ItemDiscountAmount
                            .ItemDiscountAmountWithoutGST = .ItemDiscountAmount
                            ' The line's tax amount is added on top of its total, and
                            ' AmountNet sums these with-tax totals. Example: total 28.00 and
                            ' tax 1.68 give 29.68.
                            .ItemTotalWithGST = .ItemTotal + tItemTaxAmount
                            ' The line total without tax is the file's line total as given.
                            .ItemTotalWithoutGST = .ItemTotal
                            .ItemGSTAmount = tItemTaxAmount
                            .ItemLocalGSTAmount = tItemTaxAmount
                            ' A stock item with no sales account posts to the company's
                            ' default sales account.
                            If tAccountNoSales = String.Empty Then
                                .AccountNoItem = mySystemSetting.AccountNoSales
                            Else
                                .AccountNoItem = tAccountNoSales
                            End If
                            ' Every line posts its tax to the company's GST output control
                            ' account, whatever tax code the file names.
                            .AccountNoGST = mySystemSetting.AccountNoGSTOutputControl
                            .AcAccountDepartmentID = mySystemSetting.AcAccountDepartmentID
                            .AcAccountJobID = mySystemSetting.AcAccountJobID
                            .AcDocumentChannelID = Nothing
                            .AcSalesmanID02 = String.Empty
                            .SalesmanCommissionAmount = 0.0
                            .SalesmanCommissionAmount02 = 0.0
                            .AcTariffID = String.Empty
                            .ItemRemark3 = String.Empty

                            '///////////////// E-INVOICE SERVICE //////////////////
                            .AcEInvoiceItemClassificationID = IIf(String.IsNullOrEmpty(tAcEInvoiceItemClassificationID), "022", tAcEInvoiceItemClassificationID)
                            ' The e-invoice description is cut to the first 300 characters.
                            ' Longer notes are truncated, not rejected, and ItemNotes keeps
                            ' the full text.
                            If (.ItemNotes.Length <= 300) Then
                                .EInvoiceItemDescription = .ItemNotes
                            Else
                                .EInvoiceItemDescription = .ItemNotes.Substring(0, 300)
                            End If
                            ' The unit price on the e-invoice is the price before tax.
                            .EInvoiceItemUnitPrice = .ItemPriceWithoutGST
                            '--- set AcEInvoiceItemTaxTypeID from TBL ---
                            .AcEInvoiceItemTaxTypeID = IIf(String.IsNullOrEmpty(tAcEInvoiceItemTaxTypeID), "06", tAcEInvoiceItemTaxTypeID)
                            .EInvoiceItemTaxRate = .ItemGSTPercent
                            .EInvoiceItemTaxAmount = .ItemGSTAmount
                            .EInvoiceItemTaxExemptionDetails = String.Empty
                            .EInvoiceItemAmountExemptedFromTax = 0.0
                            ' The subtotal is price times quantity before the line discount, the
                            ' same value as ItemAmount. Example: price 4.50 and quantity 2 give
                            ' 9.00, whatever the line discount.
                            .EInvoiceItemSubTotal = .ItemPriceWithoutGST * .ItemQuantity
                            ' The e-invoice total excluding tax is the line total after discount,
                            ' without the line tax.
                            .EInvoiceItemTotalExcludingTax = .ItemTotalWithoutGST
                            .EInvoiceItemQuantity = .ItemQuantity
                            ' The e-invoice measurement is the first five characters of the
                            ' UOM code.
                            If (.AcStockUOMID.Length <= 5) Then
                                .EInvoiceItemMeasurement = .AcStockUOMID
                            Else
                                .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                            End If
                            .EInvoiceItemDiscountRate = 0.0
                            ' The e-invoice discount is the item discount amount, with the
                            ' discount rate left at zero.
                            .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                            .EInvoiceItemFeeChargeRate = 0.0
                            .EInvoiceItemFeeChargeAmount = 0.0
                            .EInvoiceItemProductTariffCode = String.Empty
                            .AcEInvoiceItemOriginCountryID = String.Empty
                            .AcINCardPointExemptID = String.Empty

                            '///////////////// E-INVOICE CREDIT/REFUND SERVICE //////////////////
                            If tMyAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then
                                '--- for credit/debit ---
                                .EInvoiceItemTaxAmount = .ItemGSTAmount * -1
                                ' For a credit note the line tax, subtotal and total excluding
                                ' tax are stored negative. The discount stays positive.
                                .EInvoiceItemSubTotal = (.ItemPriceWithoutGST * .ItemQuantity) * -1
                                ' Example: a line total of 28.00 is stored as -28.00 on a credit
                                ' note.
                                .EInvoiceItemTotalExcludingTax = .ItemTotalWithoutGST * -1
                                .EInvoiceItemDiscountAmount = .ItemDiscountAmount ' keep it positive
                                .EInvoiceItemAmountExemptedFromTax = 0.0
                                ' The quantity is negated along with the amounts, so 2 units
                                ' become -2 on a credit note.
                                .EInvoiceItemQuantity = .ItemQuantity * -1
                            End If

                        End With

                        '---- insert the Stock (ingredient) detail here ----
                        myTotalFeeAmount += tMyAcCSDDetail.EInvoiceItemFeeChargeAmount

                        '--- add To List ---
                        tMyAcCSMDetailList.Add(tMyAcCSDDetail)
                    End With

                Next

                '*********************************************************************
                '///////////////////////// Acc Payment /////////////////////////////////
                '*********************************************************************
                Dim myLineNum_AcCSMPayment As Integer = 0

                ' One payment line is built per payment row. DoSyncData always passes exactly one
                ' row, the cash line.
                For Each rSubPayment As DataRow In paramCSMPayment.Rows

                    ' Payment lines are numbered from 1 in table order.
                    myLineNum_AcCSMPayment += 1

                    With rSubPayment
                        ' The payment table must have AcPaymentCode and Amount columns. CardNo
                        ' and ApprovalCode are optional and stay empty when absent.
                        Dim tAcPaymentCode As String = rSubPayment("AcPaymentCode").ToString
                        Dim tAmount As Decimal = 0.0
                        Dim tCardNo As String = String.Empty
                        Dim tApprovalCode As String = String.Empty

                        If rSubPayment.Table.Columns.IndexOf("CardNo") > -1 Then
                            tCardNo = rSubPayment("CardNo").ToString

                            ' Card numbers longer than 50 characters are cut to the first 50.
                            If tCardNo.Length > 50 Then
                                tCardNo = tCardNo.Substring(0, 50)
                            End If
                        End If
                        If rSubPayment.Table.Columns.IndexOf("ApprovalCode") > -1 Then
                            tApprovalCode = rSubPayment("ApprovalCode").ToString
                        End If

                        ' A blank amount leaves zero. A non-numeric one throws, and the catch at
                        ' the end fails the document.
                        If Not String.IsNullOrEmpty(rSubPayment("Amount").ToString) Then
                            tAmount = Convert.ToDecimal(rSubPayment("Amount"))
                        End If

                        Dim acSavePayment As New AcCSMPayment
                        Dim tAcPayment As New AcPayment
                        ' AcPayment is read again for every payment line. Its PaymentType
                        ' drives the cash, card and other split. Its IsExcludeEInvoiceAmount
                        ' flag decides whether the line counts as prepayment.
                        tAcPayment = Me.GetAcPayment(tAcPaymentCode, Me.myDBConnection)

                        '--- set the payment ---
                        With acSavePayment
                            ' The payment's type and e-invoice flag come from the AcPayment row.
                            ' The code and amount come from the payment table.
                            .DocumentNo = tMyAcCSM.DocumentNo
                            .ItemNo = myLineNum_AcCSMPayment
                            .AcPaymentCode = tAcPaymentCode
                            .PaymentType = tAcPayment.PaymentType
                            .Amount = tAmount
                            .CardNo = tCardNo
                            .ApprovalCode = tApprovalCode
                            ' No bank charge, bank name or card name is recorded for imported
                            ' payments.
                            .BankCharges = 0
                            .BankName = String.Empty
                            .CardName = String.Empty
                            .IsExcludeEInvoiceAmount = tAcPayment.IsExcludeEInvoiceAmount

                            '--- add payment list ---
                            tMyAcCSMPaymentList.Add(acSavePayment)
                        End With


                    End With

                Next


                '//////////////////// Total ///////////////////
                '.AmountGross is summing up as total of ItemTotal
                With tMyAcCSM

                    ' AmountGross is the sum of ItemTotal, which is after item discounts.
                    .AmountGross = tMyAcCSMDetailList.Sum(Function(x) x.ItemTotal)
                    ' The item discount total and item amount total feed the e-invoice discount
                    ' value and net amount further down.
                    .AmountItemDiscountTotal = tMyAcCSMDetailList.Sum(Function(x) x.ItemDiscountAmount) ' Aggregate
                    .AmountItemAmountTotal = tMyAcCSMDetailList.Sum(Function(x) x.ItemAmount)
                    .AmountServiceCharge = tAmountSC
                    .AmountDiscount = tAmountVoucher + tAmountDiscount
                    ' Example: item totals with tax 28.00, service charge 0, invoice discount
                    ' 1.00 and voucher 5.00. AmountDiscount is 6.00 and AmountNet is 28.00 -
                    ' 6.00 = 22.00.
                    .AmountNet = tMyAcCSMDetailList.Sum(Function(x) x.ItemTotalWithGST) + tAmountSC - .AmountDiscount
                    ' The round cent from the file is stored with its sign. A negative value
                    ' lowers AmountFinal and a positive one raises it.
                    .AmountCentBalance = tAmountCentBalance
                    ' AmountFinal is the amount after rounding. Example: AmountNet 90.02 and
                    ' cent balance -0.02 give 90.00.
                    .AmountFinal = .AmountNet + tAmountCentBalance
                    ' AmountGST is the sum of the line tax amounts. Example: lines with 1.68 and
                    ' 0.60 give 2.28.
                    .AmountGST = tMyAcCSMDetailList.Sum(Function(x) x.ItemGSTAmount)
                    .AmountLocalGST = .AmountGST
                    ' With no tax-inclusive prices, the exclusive GST figures equal the plain GST
                    ' total.
                    .AmountGSTExclusive = .AmountGST
                    .AmountLocalGSTExclusive = .AmountGST
                    .AmountServiceChargeWithGSTAmount = .AmountServiceCharge
                    .AmountServiceChargeWithoutGSTAmount = .AmountServiceCharge
                    ' AmountGSTTotal repeats AmountGST; the e-invoice tax total below is taken
                    ' from it.
                    .AmountGSTTotal = .AmountGST


                    '====== additional ======
                    If tMyAcCSMPaymentList.Count > 0 Then
                        '---- Get Amount ----
                        Dim tCash As Decimal = tMyAcCSMPaymentList.Where(Function(p) p.PaymentType = "CASH").Sum(Function(p) p.Amount)
                        ' Each payment lands in at most one of the three amounts, by its
                        ' PaymentType. Example: a 90.00 line of type CASH gives AmountCash 90.00,
                        ' AmountCard 0 and AmountOther 0.
                        Dim tCard As Decimal = tMyAcCSMPaymentList.Where(Function(p) p.PaymentType = "CARD").Sum(Function(p) p.Amount)
                        ' CHEQUE payments count in none of the three amounts.
                        Dim tOther As Decimal = tMyAcCSMPaymentList.Where(Function(p) p.PaymentType <> "CASH" AndAlso p.PaymentType <> "CARD" AndAlso p.PaymentType <> "CHEQUE").Sum(Function(p) p.Amount)


                        '--- to see if need to include the cheque payment  ---
                        If Not IsDBNull(tCash) Then
                            .AmountCash = tCash
                        End If

                        If Not IsDBNull(tCard) Then
                            .AmountCard = tCard
                        End If

                        If Not IsDBNull(tOther) Then
                            .AmountOther = tOther
                        End If

                    End If


                    ' ==================== E-Invoice ===================
                    .EInvoiceDocumentTaxAmountPerTaxType = 0.0
                    ' The document-level tax breakdown is reset to zero and empty; the tax total
                    ' goes into EInvoiceTotalTaxAmount below.
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0.0
                    ' Item discounts plus the invoice discount and voucher. Example: 2.00 +
                    ' 6.00 = 8.00.
                    .EInvoiceTotalDiscountValue = .AmountItemDiscountTotal + .AmountDiscount
                    .EInvoiceTotalFeeChargeAmount = 0.0
                    ' The e-invoice rounding amount is the cent balance, and for an invoice it
                    ' keeps its sign.
                    .EInvoiceRoundingAmount = .AmountCentBalance
                    .EInvoiceTotalTaxAmount = .AmountGSTTotal

                    '--- pioneer amount ---
                    .EInvoiceTotalNetAmount = .AmountItemAmountTotal

                    ' Uses the amount before item discounts, less the invoice discount and
                    ' voucher. Example: item amounts 30.00 and AmountDiscount 6.00 give 24.00.
                    ' For the same document AmountNet is 22.00, because it starts from item
                    ' totals after the 2.00 item discount.
                    .EInvoiceTotalExcludingTax = .AmountItemAmountTotal - .AmountDiscount
                    ' Total including tax is AmountNet, before the cent balance. Example:
                    ' AmountNet 90.02 gives 90.02 here, while AmountFinal is 90.00.
                    .EInvoiceTotalIncludingTax = .AmountNet

                    '------------------
                    Dim myTotalPrePaymentAmount As Decimal = 0.0
                    ' Prepayment is the total of payment lines whose AcPayment row has
                    ' IsExcludeEInvoiceAmount = "Y". The Cash line built by the importer
                    ' counts only if its AcPayment row carries that flag.
                    myTotalPrePaymentAmount = tMyAcCSMPaymentList.Where(Function(x) x.IsExcludeEInvoiceAmount = "Y").Sum(Function(x) x.Amount)
                    myTotalPrePaymentAmount = Convert.ToDecimal(myTotalPrePaymentAmount)
                    ' AmountOtherBalance is not assigned in this method, so the prepayment is the
                    ' flagged payment total less whatever that property holds.
                    .EInvoicePrePaymentAmount = myTotalPrePaymentAmount - .AmountOtherBalance

                    '--- Schedule Payment + Full Payment Amount ---
                    ' ==================== Invoice ===================
                    If Not .AcEInvoiceDocumentTypeID.Equals("04") Then

                        '--- schedule payment amount ---
                        If .AmountFinal >= myTotalPrePaymentAmount Then
                            ' Example: AmountFinal 90.00 with no flagged payments gives 90.00
                            ' payable. With a flagged payment of 100.00, the else branch gives 0.
                            .EInvoiceTotalPayableAmount = Convert.ToDecimal(.AmountFinal) - myTotalPrePaymentAmount
                        Else
                            .EInvoiceTotalPayableAmount = 0.0
                        End If

                    End If

                    ' =================== Credit/Refund Note ==================
                    If .AcEInvoiceDocumentTypeID.Equals("04") Then
                        ' For a credit note, both the net total and the total excluding tax are
                        ' AmountNet less tax, negated. Example: AmountNet 29.68 with tax 1.68
                        ' gives -28.00.
                        .EInvoiceTotalNetAmount = (.AmountNet - .AmountGSTTotal) * -1
                        .EInvoiceTotalExcludingTax = (.AmountNet - .AmountGSTTotal) * -1
                        ' Example: AmountFinal 29.70 gives -29.70.
                        .EInvoiceTotalIncludingTax = .AmountFinal * -1
                        ' Math.Abs keeps the credit-note discount positive while the other
                        ' totals are negated.
                        .EInvoiceTotalDiscountValue = Math.Abs(.AmountItemDiscountTotal + .AmountDiscount)
                        .EInvoicePrePaymentAmount = (myTotalPrePaymentAmount - .AmountOtherBalance) * -1

                        ' For a credit note the payable amount is non-zero only when
                        ' prepayment covers AmountFinal, and it is then zero or negative.
                        ' Example: final 50.00 and prepayment 60.00 give -10.00.
                        If .AmountFinal <= myTotalPrePaymentAmount Then
                            .EInvoiceTotalPayableAmount = .AmountFinal - myTotalPrePaymentAmount
                        Else
                            .EInvoiceTotalPayableAmount = 0.0
                        End If

                        '--- add back FeeCharge ---
                        .EInvoiceTotalFeeChargeAmount = (.EInvoiceAdditionalFeeAmount + myTotalFeeAmount) * -1

                        ' Tax and rounding are negated like the other credit-note totals.
                        .EInvoiceTotalTaxAmount = .AmountGSTTotal * -1
                        .EInvoiceRoundingAmount = .AmountCentBalance * -1
                    End If

                End With

                ' The outputs are assigned at the end of each header row, so with several
                ' header rows the last one is returned. If an exception happens first, the
                ' caller keeps the objects it passed in.
                paramAcCSM = tMyAcCSM

                paramAcCSD = tMyAcCSMDetailList

                paramAcCSMPayment = tMyAcCSMPaymentList
            Next

            '//////////////////////////// SmartAcCSM End /////////////////////////////////

            isSuccess = True

        Catch ex As Exception
            ' A date or amount that does not convert fails only the document; the caller
            ' stops the run for any other exception.
            FIsInputError = TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            ' Only the message text goes back to the caller. The exception type survives only as
            ' the FIsInputError flag.
            paramError = ex.Message
            isSuccess = False
        End Try

        Return isSuccess

    End Function
#End Region

#Region "Save to Database"
    ''' <summary>
    ''' Writes one header row, its item lines and its payment lines through INSERT commands
    ''' generated by SqlCommandBuilder. It uses a connection of its own, not myConnection.
    ''' Returns False with the message in paramError when anything throws.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCSM As AcCSM,
                                      ByRef paramMyAcCSD As List(Of AcCSD),
                                      ByRef paramMyAcCSMPayment As List(Of AcCSMPayment),
                                      ByRef paramError As String) As Boolean

        Dim isSuccess As Boolean = False

        Try

            '-------- init headers ---------
            Dim cmdAcCSM As String = "SELECT * FROM AcCSM WHERE 1 = 2"
            ' WHERE 1 = 2 matches no row, so each Fill below brings back only the table's column
            ' layout. That gives empty tables to which the new rows are added.
            Dim cmdAcCSD As String = "SELECT * FROM AcCSD WHERE 1 = 2"
            Dim cmdAcCSMPayment As String = "SELECT * FROM AcCSMPayment WHERE 1 = 2"

            ' The adapters share this connection. Fill opens and closes it as needed; it is opened
            ' for the Updates, which share one transaction.
            Using sqlConnection1 As New SqlConnection(Me.myDBConnection.DBConnectionString)
                Dim daAcCSM As SqlDataAdapter = New SqlDataAdapter(cmdAcCSM, sqlConnection1)
                ' SqlCommandBuilder derives the INSERT from the SELECT * schema. The insert
                ' therefore covers the table's updatable columns as read from the database, not
                ' only the ones set below.
                Dim cmdBuilderAcCSM As SqlCommandBuilder = New SqlCommandBuilder(daAcCSM)

                Dim daAcCSMDetail As SqlDataAdapter = New SqlDataAdapter(cmdAcCSD, sqlConnection1)
                Dim cmdBuilderAcCSMDetail As SqlCommandBuilder = New SqlCommandBuilder(daAcCSMDetail)

                Dim daAcCSMPayment As SqlDataAdapter = New SqlDataAdapter(cmdAcCSMPayment, sqlConnection1)
                Dim cmdBuilderAcCSMPayment As SqlCommandBuilder = New SqlCommandBuilder(daAcCSMPayment)
                'table
                Dim dtAcCSM As DataTable = New DataTable("AcCSM")
                ' Fill opens the closed connection, reads the schema, then closes it again; no
                ' data rows are loaded.
                daAcCSM.Fill(dtAcCSM)
                Dim dtAcCSMDetail As DataTable = New DataTable("AcCSD")
                daAcCSMDetail.Fill(dtAcCSMDetail)
                Dim dtAcCSMPayment As DataTable = New DataTable("AcCSMPayment")
                daAcCSMPayment.Fill(dtAcCSMPayment)
                '---------------------------------
                '       insert Document 
                '---------------------------------
                Dim rowAcCSM As DataRow = dtAcCSM.NewRow()
                ' Each property is written to the column of the same name. A name the table lacks
                ' throws, and the whole save fails with that message before anything is inserted.
                rowAcCSM("DocumentNo") = paramMyAcCSM.DocumentNo
                rowAcCSM("AcCompanyID") = paramMyAcCSM.AcCompanyID
                rowAcCSM("AcLocationID") = paramMyAcCSM.AcLocationID
                rowAcCSM("AcTerminalID") = paramMyAcCSM.AcTerminalID
                rowAcCSM("AcCustomerID") = paramMyAcCSM.AcCustomerID
                rowAcCSM("AcSalesmanID") = paramMyAcCSM.AcSalesmanID
                rowAcCSM("DocumentDate") = paramMyAcCSM.DocumentDate
                rowAcCSM("DocumentTime") = paramMyAcCSM.DocumentTime
                rowAcCSM("DocumentStatus") = paramMyAcCSM.DocumentStatus
                rowAcCSM("AcPersonalID") = paramMyAcCSM.AcPersonalID
                rowAcCSM("DocumentRemark") = paramMyAcCSM.DocumentRemark
                rowAcCSM("TableNo") = paramMyAcCSM.TableNo
                rowAcCSM("PaxCount") = paramMyAcCSM.PaxCount
                rowAcCSM("AmountCash") = paramMyAcCSM.AmountCash
                rowAcCSM("AmountCard") = paramMyAcCSM.AmountCard
                rowAcCSM("AmountOther") = paramMyAcCSM.AmountOther
                rowAcCSM("AmountChange") = paramMyAcCSM.AmountChange
                rowAcCSM("AmountGross") = paramMyAcCSM.AmountGross
                rowAcCSM("AmountDiscount") = paramMyAcCSM.AmountDiscount
                rowAcCSM("AmountGovernmentTax") = paramMyAcCSM.AmountGovernmentTax
                rowAcCSM("AmountServiceCharge") = paramMyAcCSM.AmountServiceCharge
                rowAcCSM("AmountBankCharge") = paramMyAcCSM.AmountBankCharge
                rowAcCSM("AmountCentBalance") = paramMyAcCSM.AmountCentBalance
                rowAcCSM("AmountNet") = paramMyAcCSM.AmountNet
                rowAcCSM("AcDiscountCode") = paramMyAcCSM.AcDiscountCode
                rowAcCSM("DiscountReason") = paramMyAcCSM.DiscountReason
                rowAcCSM("RefundReceiptNo") = paramMyAcCSM.RefundReceiptNo
                rowAcCSM("CreateBy") = paramMyAcCSM.CreateBy
                rowAcCSM("CreateDate") = paramMyAcCSM.CreateDate
                rowAcCSM("EditBy") = paramMyAcCSM.EditBy
                rowAcCSM("EditDate") = paramMyAcCSM.EditDate
                rowAcCSM("Stamp") = paramMyAcCSM.Stamp
                rowAcCSM("AmountFinal") = paramMyAcCSM.AmountFinal
                rowAcCSM("IsDepositTransaction") = paramMyAcCSM.IsDepositTransaction
                rowAcCSM("IsEnableGST") = paramMyAcCSM.IsEnableGST
                rowAcCSM("AmountGST") = paramMyAcCSM.AmountGST
                rowAcCSM("AmountLocalGST") = paramMyAcCSM.AmountLocalGST
                rowAcCSM("AmountGSTExclusive") = paramMyAcCSM.AmountGSTExclusive
                rowAcCSM("AmountLocalGSTExclusive") = paramMyAcCSM.AmountLocalGSTExclusive
                rowAcCSM("AcTaxIDServiceCharge") = paramMyAcCSM.AcTaxIDServiceCharge
                rowAcCSM("IsServiceChargeCompoundTax") = paramMyAcCSM.IsServiceChargeCompoundTax
                rowAcCSM("AmountServiceChargeGSTAmount") = paramMyAcCSM.AmountServiceChargeGSTAmount
                rowAcCSM("AmountServiceChargeWithGSTAmount") = paramMyAcCSM.AmountServiceChargeWithGSTAmount
                rowAcCSM("AmountServiceChargeWithoutGSTAmount") = paramMyAcCSM.AmountServiceChargeWithoutGSTAmount
                rowAcCSM("AcCountryID") = paramMyAcCSM.AcCountryID
                rowAcCSM("AmountItemAmountTotal") = paramMyAcCSM.AmountItemAmountTotal
                rowAcCSM("AmountItemDiscountTotal") = paramMyAcCSM.AmountItemDiscountTotal
                rowAcCSM("AmountGSTTotal") = paramMyAcCSM.AmountGSTTotal
                rowAcCSM("AmountOtherBalance") = paramMyAcCSM.AmountOtherBalance
                rowAcCSM("AcAccountDepartmentID") = paramMyAcCSM.AcAccountDepartmentID
                rowAcCSM("AcAccountJobID") = paramMyAcCSM.AcAccountJobID
                rowAcCSM("AccountNoBankCharge") = paramMyAcCSM.AccountNoBankCharge
                rowAcCSM("AccountNoServiceCharge") = paramMyAcCSM.AccountNoServiceCharge
                rowAcCSM("AccountNoDiscount") = paramMyAcCSM.AccountNoDiscount
                rowAcCSM("AccountNoTax") = paramMyAcCSM.AccountNoTax
                rowAcCSM("AccountNoRoundCent") = paramMyAcCSM.AccountNoRoundCent
                rowAcCSM("AccountNoOtherBalance") = paramMyAcCSM.AccountNoOtherBalance
                rowAcCSM("AccountNoSalesCashCollect") = paramMyAcCSM.AccountNoSalesCashCollect
                rowAcCSM("AccountNoServiceChargeGST") = paramMyAcCSM.AccountNoServiceChargeGST
                rowAcCSM("IsGSTFullTaxInv") = paramMyAcCSM.IsGSTFullTaxInv
                rowAcCSM("ShipToRemark") = paramMyAcCSM.ShipToRemark
                rowAcCSM("ShipToShipVia") = paramMyAcCSM.ShipToShipVia
                rowAcCSM("ShipToAddress1") = paramMyAcCSM.ShipToAddress1
                rowAcCSM("ShipToAddress2") = paramMyAcCSM.ShipToAddress2
                rowAcCSM("ShipToAddress3") = paramMyAcCSM.ShipToAddress3
                rowAcCSM("ShipToAddress4") = paramMyAcCSM.ShipToAddress4
                rowAcCSM("ShipToPhone1") = paramMyAcCSM.ShipToPhone1
                rowAcCSM("ShipToPhone2") = paramMyAcCSM.ShipToPhone2
                rowAcCSM("ShipToFax") = paramMyAcCSM.ShipToFax
                rowAcCSM("ShipToContact1") = paramMyAcCSM.ShipToContact1
                rowAcCSM("ShipToContact2") = paramMyAcCSM.ShipToContact2
                rowAcCSM("ShipToAttention") = paramMyAcCSM.ShipToAttention
                rowAcCSM("IsRoundCent") = paramMyAcCSM.IsRoundCent
                rowAcCSM("ExportDeclarationNumber") = paramMyAcCSM.ExportDeclarationNumber
                rowAcCSM("AcDocumentChannelID") = paramMyAcCSM.AcDocumentChannelID
                rowAcCSM("AcDocumentChannelOrderID") = paramMyAcCSM.AcDocumentChannelOrderID
                rowAcCSM("IsEnableSVT") = paramMyAcCSM.IsEnableSVT
                rowAcCSM("IsEnableSLT") = paramMyAcCSM.IsEnableSLT
                rowAcCSM("SSTExemptionCertNumber") = paramMyAcCSM.SSTExemptionCertNumber
                rowAcCSM("AcShippingMethodID") = paramMyAcCSM.AcShippingMethodID

                '////////////////// E-INVOICE /////////////////////
                rowAcCSM("IsEnableEInvoiceMYS") = paramMyAcCSM.IsEnableEInvoiceMYS
                rowAcCSM("AcEInvoiceDocumentFlowID") = paramMyAcCSM.AcEInvoiceDocumentFlowID
                rowAcCSM("AcEInvoiceDocumentStatusID") = paramMyAcCSM.AcEInvoiceDocumentStatusID
                rowAcCSM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCSM.AcEInvoiceDocumentOverallStatusID
                ' An unset date is written as DBNull.Value, so the column gets SQL NULL. The
                ' other nullable dates below follow the same pattern.
                If paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    rowAcCSM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowAcCSM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    rowAcCSM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowAcCSM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCSM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    rowAcCSM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    rowAcCSM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCSM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCSM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    rowAcCSM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCSM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCSM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    rowAcCSM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceEligibleSubmitDateTo") = paramMyAcCSM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCSM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    rowAcCSM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCSM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCSM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    rowAcCSM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCSM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCSM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    rowAcCSM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCSM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCSM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    rowAcCSM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceEligibleCancelDateFrom") = paramMyAcCSM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCSM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    rowAcCSM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceEligibleCancelDateTo") = paramMyAcCSM.EInvoiceEligibleCancelDateTo
                End If
                rowAcCSM("IsConsolidatedEInvoice") = paramMyAcCSM.IsConsolidatedEInvoice
                rowAcCSM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCSM.EInvoiceDocumentNumber_Consolidated
                rowAcCSM("EInvoiceRegName_Supplier") = paramMyAcCSM.EInvoiceRegName_Supplier
                rowAcCSM("EInvoiceRegName_Buyer") = paramMyAcCSM.EInvoiceRegName_Buyer
                rowAcCSM("EInvoiceRegTIN_Supplier") = paramMyAcCSM.EInvoiceRegTIN_Supplier
                rowAcCSM("EInvoiceRegNumber_Supplier") = paramMyAcCSM.EInvoiceRegNumber_Supplier
                rowAcCSM("EInvoiceSupplierIsMalaysian") = paramMyAcCSM.EInvoiceSupplierIsMalaysian
                rowAcCSM("EInvoiceSupplierRegType") = paramMyAcCSM.EInvoiceSupplierRegType
                rowAcCSM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCSM.EInvoiceSupplierRegNumber_NRIC
                rowAcCSM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceSupplierRegNumber_PASSPORT
                rowAcCSM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCSM.EInvoiceSupplierRegNumber_BRN
                rowAcCSM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCSM.EInvoiceSupplierRegNumber_ARMY
                rowAcCSM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCSM.EInvoiceRegSSTNumber_Supplier
                rowAcCSM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCSM.EInvoiceRegTourismTaxRegNumber_Supplier
                rowAcCSM("EInvoiceRegEmail_Supplier") = paramMyAcCSM.EInvoiceRegEmail_Supplier
                rowAcCSM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCSM.AcEInvoiceSupplierMSICID_Supplier
                rowAcCSM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCSM.EInvoiceRegBusinessActivityDescription_Supplier
                rowAcCSM("EInvoiceRegTIN_Buyer") = paramMyAcCSM.EInvoiceRegTIN_Buyer
                rowAcCSM("EInvoiceRegNumber_Buyer") = paramMyAcCSM.EInvoiceRegNumber_Buyer
                rowAcCSM("EInvoiceBuyerIsMalaysian") = paramMyAcCSM.EInvoiceBuyerIsMalaysian
                rowAcCSM("EInvoiceBuyerRegType") = paramMyAcCSM.EInvoiceBuyerRegType
                rowAcCSM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCSM.EInvoiceBuyerRegNumber_NRIC
                rowAcCSM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceBuyerRegNumber_PASSPORT
                rowAcCSM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCSM.EInvoiceBuyerRegNumber_BRN
                rowAcCSM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCSM.EInvoiceBuyerRegNumber_ARMY
                rowAcCSM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCSM.EInvoiceRegSSTNumber_Buyer
                rowAcCSM("EInvoiceRegEmail_Buyer") = paramMyAcCSM.EInvoiceRegEmail_Buyer
                rowAcCSM("EInvoiceAddressLine0_Supplier") = paramMyAcCSM.EInvoiceAddressLine0_Supplier
                rowAcCSM("EInvoiceAddressLine1_Supplier") = paramMyAcCSM.EInvoiceAddressLine1_Supplier
                rowAcCSM("EInvoiceAddressLine2_Supplier") = paramMyAcCSM.EInvoiceAddressLine2_Supplier
                rowAcCSM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCSM.EInvoiceAddressPostalZone_Supplier
                rowAcCSM("EInvoiceAddressCityName_Supplier") = paramMyAcCSM.EInvoiceAddressCityName_Supplier
                rowAcCSM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCSM.AcEInvoiceAddressStateID_Supplier
                rowAcCSM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCSM.AcEInvoiceAddressCountryID_Supplier
                rowAcCSM("EInvoiceAddressLine0_Buyer") = paramMyAcCSM.EInvoiceAddressLine0_Buyer
                rowAcCSM("EInvoiceAddressLine1_Buyer") = paramMyAcCSM.EInvoiceAddressLine1_Buyer
                rowAcCSM("EInvoiceAddressLine2_Buyer") = paramMyAcCSM.EInvoiceAddressLine2_Buyer
                rowAcCSM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCSM.EInvoiceAddressPostalZone_Buyer
                rowAcCSM("EInvoiceAddressCityName_Buyer") = paramMyAcCSM.EInvoiceAddressCityName_Buyer
                rowAcCSM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCSM.AcEInvoiceAddressStateID_Buyer
                rowAcCSM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCSM.AcEInvoiceAddressCountryID_Buyer
                rowAcCSM("EInvoiceRegContactNumber_Supplier") = paramMyAcCSM.EInvoiceRegContactNumber_Supplier
                rowAcCSM("EInvoiceRegContactNumber_Buyer") = paramMyAcCSM.EInvoiceRegContactNumber_Buyer
                rowAcCSM("EInvoiceVersion") = paramMyAcCSM.EInvoiceVersion
                rowAcCSM("AcEInvoiceDocumentTypeID") = paramMyAcCSM.AcEInvoiceDocumentTypeID
                rowAcCSM("EInvoiceDocumentNumber") = paramMyAcCSM.EInvoiceDocumentNumber
                rowAcCSM("EInvoiceValidationUUID_Original") = paramMyAcCSM.EInvoiceValidationUUID_Original
                rowAcCSM("EInvoiceCancelReason") = paramMyAcCSM.EInvoiceCancelReason
                rowAcCSM("EInvoiceDate") = paramMyAcCSM.EInvoiceDate
                rowAcCSM("EInvoiceDateTime") = paramMyAcCSM.EInvoiceDateTime
                rowAcCSM("EInvoiceIssuerDigitalSignature") = paramMyAcCSM.EInvoiceIssuerDigitalSignature
                rowAcCSM("AcEInvoiceCurrencyID") = paramMyAcCSM.AcEInvoiceCurrencyID
                rowAcCSM("EInvoiceCurrencyRate") = paramMyAcCSM.EInvoiceCurrencyRate
                rowAcCSM("AcEInvoiceBillingFrequencyID") = paramMyAcCSM.AcEInvoiceBillingFrequencyID
                If paramMyAcCSM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    rowAcCSM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceBillingPeriodStartDate") = paramMyAcCSM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCSM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    rowAcCSM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceBillingPeriodEndDate") = paramMyAcCSM.EInvoiceBillingPeriodEndDate
                End If
                rowAcCSM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCSM.AcEInvoiceItemTaxTypeID_Document
                rowAcCSM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCSM.EInvoiceDocumentTaxAmountPerTaxType
                rowAcCSM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCSM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                rowAcCSM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCSM.EInvoiceDocumentTaxExemptionDetails
                rowAcCSM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCSM.EInvoiceDocumentAmountExemptedFromTax
                rowAcCSM("EInvoiceTotalExcludingTax") = paramMyAcCSM.EInvoiceTotalExcludingTax
                rowAcCSM("EInvoiceTotalIncludingTax") = paramMyAcCSM.EInvoiceTotalIncludingTax
                rowAcCSM("EInvoiceTotalNetAmount") = paramMyAcCSM.EInvoiceTotalNetAmount
                rowAcCSM("EInvoiceTotalDiscountValue") = paramMyAcCSM.EInvoiceTotalDiscountValue
                rowAcCSM("EInvoiceTotalFeeChargeAmount") = paramMyAcCSM.EInvoiceTotalFeeChargeAmount
                rowAcCSM("EInvoiceTotalTaxAmount") = paramMyAcCSM.EInvoiceTotalTaxAmount
                rowAcCSM("EInvoiceTotalPayableAmount") = paramMyAcCSM.EInvoiceTotalPayableAmount
                rowAcCSM("EInvoiceRoundingAmount") = paramMyAcCSM.EInvoiceRoundingAmount
                rowAcCSM("AcEInvoicePaymentModeID") = paramMyAcCSM.AcEInvoicePaymentModeID
                rowAcCSM("EInvoiceSupplierBankAccountNumber") = paramMyAcCSM.EInvoiceSupplierBankAccountNumber
                rowAcCSM("EInvoicePaymentTerms") = paramMyAcCSM.EInvoicePaymentTerms
                rowAcCSM("EInvoicePrePaymentAmount") = paramMyAcCSM.EInvoicePrePaymentAmount
                If paramMyAcCSM.EInvoicePrePaymentDate Is Nothing Then
                    rowAcCSM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    rowAcCSM("EInvoicePrePaymentDate") = paramMyAcCSM.EInvoicePrePaymentDate
                End If
                If paramMyAcCSM.EInvoicePrePaymentDateTime Is Nothing Then
                    rowAcCSM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    rowAcCSM("EInvoicePrePaymentDateTime") = paramMyAcCSM.EInvoicePrePaymentDateTime
                End If
                rowAcCSM("EInvoicePrePaymentReferenceNumber") = paramMyAcCSM.EInvoicePrePaymentReferenceNumber
                rowAcCSM("EInvoiceBillReferenceNumber") = paramMyAcCSM.EInvoiceBillReferenceNumber
                rowAcCSM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCSM.EInvoiceIsShippingRecipientApplicable
                rowAcCSM("EInvoiceIsBillingSameAsShipping") = paramMyAcCSM.EInvoiceIsBillingSameAsShipping
                rowAcCSM("EInvoiceShippingRecipientName") = paramMyAcCSM.EInvoiceShippingRecipientName
                rowAcCSM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine0
                rowAcCSM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine1
                rowAcCSM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine2
                rowAcCSM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCSM.EInvoiceShippingRecipientAddressPostalZone
                rowAcCSM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCSM.EInvoiceShippingRecipientAddressCityName
                rowAcCSM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCSM.AcEInvoiceAddressStateID_ShippingRecipient
                rowAcCSM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCSM.AcEInvoiceAddressCountryID_ShippingRecipient
                rowAcCSM("EInvoiceShippingRecipientTIN") = paramMyAcCSM.EInvoiceShippingRecipientTIN
                rowAcCSM("EInvoiceShippingRecipientRegNumber") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber
                rowAcCSM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCSM.EInvoiceShippingRecipientIsMalaysian
                rowAcCSM("EInvoiceShippingRecipientRegType") = paramMyAcCSM.EInvoiceShippingRecipientRegType
                rowAcCSM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_NRIC
                rowAcCSM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_PASSPORT
                rowAcCSM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_BRN
                rowAcCSM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_ARMY
                rowAcCSM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCSM.EInvoiceCustomsFormReferenceNumber
                rowAcCSM("EInvoiceIncoterms") = paramMyAcCSM.EInvoiceIncoterms
                rowAcCSM("EInvoiceFreeTradeAgreement") = paramMyAcCSM.EInvoiceFreeTradeAgreement
                rowAcCSM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCSM.EInvoiceAuthorisationNumberForCertifiedExporter
                rowAcCSM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCSM.EInvoiceCustomsFormNo2ReferenceNumber
                rowAcCSM("EInvoiceAdditionalDiscountAmount") = paramMyAcCSM.EInvoiceAdditionalDiscountAmount
                rowAcCSM("EInvoiceAdditionalFeeAmount") = paramMyAcCSM.EInvoiceAdditionalFeeAmount
                rowAcCSM("EInvoiceOtherChargesIsEnabled") = paramMyAcCSM.EInvoiceOtherChargesIsEnabled
                rowAcCSM("EInvoiceOtherChargesAmount") = paramMyAcCSM.EInvoiceOtherChargesAmount
                rowAcCSM("EInvoiceOtherChargesReason") = paramMyAcCSM.EInvoiceOtherChargesReason

                '/////////////// E-INVOICE PROCESS DATA //////////////////
                rowAcCSM("EInvoiceSubmissionUUID") = paramMyAcCSM.EInvoiceSubmissionUUID
                rowAcCSM("EInvoiceValidationUUID") = paramMyAcCSM.EInvoiceValidationUUID
                If paramMyAcCSM.EInvoiceValidationDateTime Is Nothing Then
                    rowAcCSM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceValidationDateTime") = paramMyAcCSM.EInvoiceValidationDateTime
                End If
                If paramMyAcCSM.EInvoiceValidationDate Is Nothing Then
                    rowAcCSM("EInvoiceValidationDate") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceValidationDate") = paramMyAcCSM.EInvoiceValidationDate
                End If
                rowAcCSM("EInvoiceValidationLink") = paramMyAcCSM.EInvoiceValidationLink
                rowAcCSM("EInvoiceSubmissionDocumentUUID") = paramMyAcCSM.EInvoiceSubmissionDocumentUUID
                rowAcCSM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCSM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                '--- submission document rejected ---
                rowAcCSM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCSM.EInvoiceSubmissionDocumentIsRejected
                rowAcCSM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorCode
                rowAcCSM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorMessage
                rowAcCSM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorTarget
                rowAcCSM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCSM.EInvoiceSubmissionRequestDate Is Nothing Then
                    rowAcCSM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceSubmissionRequestDate") = paramMyAcCSM.EInvoiceSubmissionRequestDate
                End If
                rowAcCSM("EInvoiceSubmissionRequestBy") = paramMyAcCSM.EInvoiceSubmissionRequestBy
                rowAcCSM("EInvoiceSubmissionRequestBody") = paramMyAcCSM.EInvoiceSubmissionRequestBody
                If paramMyAcCSM.EInvoiceSubmissionResponseDate Is Nothing Then
                    rowAcCSM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceSubmissionResponseDate") = paramMyAcCSM.EInvoiceSubmissionResponseDate
                End If
                rowAcCSM("EInvoiceSubmissionResponseBy") = paramMyAcCSM.EInvoiceSubmissionResponseBy
                rowAcCSM("EInvoiceSubmissionResponseBody") = paramMyAcCSM.EInvoiceSubmissionResponseBody
                rowAcCSM("EInvoiceSubmissionResponseIsError") = paramMyAcCSM.EInvoiceSubmissionResponseIsError
                rowAcCSM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceSubmissionResponseErrorHttpStatusCode
                rowAcCSM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCSM.EInvoiceSubmissionResponseErrorCode
                rowAcCSM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCSM.EInvoiceSubmissionResponseErrorMessage
                rowAcCSM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCSM.EInvoiceSubmissionResponseErrorTarget
                rowAcCSM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCSM.EInvoiceSubmissionResponseErrorDetails
                '--- thirdparty get submission ---
                If paramMyAcCSM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    rowAcCSM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceGetSubmissionRequestDate") = paramMyAcCSM.EInvoiceGetSubmissionRequestDate
                End If
                rowAcCSM("EInvoiceGetSubmissionRequestBy") = paramMyAcCSM.EInvoiceGetSubmissionRequestBy
                rowAcCSM("EInvoiceGetSubmissionRequestBody") = paramMyAcCSM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCSM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    rowAcCSM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceGetSubmissionResponseDate") = paramMyAcCSM.EInvoiceGetSubmissionResponseDate
                End If
                rowAcCSM("EInvoiceGetSubmissionResponseBy") = paramMyAcCSM.EInvoiceGetSubmissionResponseBy
                rowAcCSM("EInvoiceGetSubmissionResponseBody") = paramMyAcCSM.EInvoiceGetSubmissionResponseBody
                rowAcCSM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCSM.EInvoiceGetSubmissionResponseIsError
                rowAcCSM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                rowAcCSM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorCode
                rowAcCSM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorMessage
                rowAcCSM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorTarget
                rowAcCSM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorDetails
                rowAcCSM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputSubmissionUUID
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    rowAcCSM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                rowAcCSM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCSM.EInvoiceGetSubmissionOutputOverallStatus
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentUUID
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentLongID
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentInternalID
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTypeName
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerName
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverID
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    rowAcCSM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    rowAcCSM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    rowAcCSM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalSales
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentNetAmount
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotal
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCSM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    rowAcCSM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCSM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    rowAcCSM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentStatusReason
                rowAcCSM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCSM.EInvoiceCancelRequestDate Is Nothing Then
                    rowAcCSM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceCancelRequestDate") = paramMyAcCSM.EInvoiceCancelRequestDate
                End If
                rowAcCSM("EInvoiceCancelRequestBy") = paramMyAcCSM.EInvoiceCancelRequestBy
                rowAcCSM("EInvoiceCancelRequestBody") = paramMyAcCSM.EInvoiceCancelRequestBody
                If paramMyAcCSM.EInvoiceCancelResponseDate Is Nothing Then
                    rowAcCSM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceCancelResponseDate") = paramMyAcCSM.EInvoiceCancelResponseDate
                End If
                rowAcCSM("EInvoiceCancelResponseBy") = paramMyAcCSM.EInvoiceCancelResponseBy
                rowAcCSM("EInvoiceCancelResponseBody") = paramMyAcCSM.EInvoiceCancelResponseBody
                rowAcCSM("EInvoiceCancelResponseIsError") = paramMyAcCSM.EInvoiceCancelResponseIsError
                rowAcCSM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceCancelResponseErrorHttpStatusCode
                rowAcCSM("EInvoiceCancelResponseErrorCode") = paramMyAcCSM.EInvoiceCancelResponseErrorCode
                rowAcCSM("EInvoiceCancelResponseErrorMessage") = paramMyAcCSM.EInvoiceCancelResponseErrorMessage
                rowAcCSM("EInvoiceCancelResponseErrorTarget") = paramMyAcCSM.EInvoiceCancelResponseErrorTarget
                rowAcCSM("EInvoiceCancelResponseErrorDetails") = paramMyAcCSM.EInvoiceCancelResponseErrorDetails
                rowAcCSM("EInvoiceProcessStamp") = paramMyAcCSM.EInvoiceProcessStamp
                rowAcCSM("EInvoiceProcessName") = paramMyAcCSM.EInvoiceProcessName
                rowAcCSM("EInvoiceProcessBy") = paramMyAcCSM.EInvoiceProcessBy
                If paramMyAcCSM.EInvoiceProcessStartDate Is Nothing Then
                    rowAcCSM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceProcessStartDate") = paramMyAcCSM.EInvoiceProcessStartDate
                End If
                If paramMyAcCSM.EInvoiceProcessEndDate Is Nothing Then
                    rowAcCSM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    rowAcCSM("EInvoiceProcessEndDate") = paramMyAcCSM.EInvoiceProcessEndDate
                End If
                rowAcCSM("EInvoiceProcessLog") = paramMyAcCSM.EInvoiceProcessLog

                '/////////////// E-INVOICE SELF BILLED DATA //////////////////
                rowAcCSM("EInvoiceSEPSelfServiceUrl") = paramMyAcCSM.EInvoiceSEPSelfServiceUrl

                '/////////////// E-INVOICE CREDIT/REFUND DOCUMENT DATA //////////////////
                rowAcCSM("EInvoiceMatchType") = paramMyAcCSM.EInvoiceMatchType
                rowAcCSM("EInvoiceMatchDocumentNo") = paramMyAcCSM.EInvoiceMatchDocumentNo
                rowAcCSM("EInvoiceMatchReferenceNumber") = paramMyAcCSM.EInvoiceMatchReferenceNumber

                ' The header row joins the table in the Added state, which is what makes Update
                ' issue an INSERT for it.
                dtAcCSM.Rows.Add(rowAcCSM)

                '---------------------------------
                '       insert Item 
                '---------------------------------
                For Each acAcCSMDetail As AcCSD In paramMyAcCSD
                    ' One row is added per detail line, in list order.
                    Dim rowAcCSMDetail As DataRow = dtAcCSMDetail.NewRow()
                    rowAcCSMDetail("DocumentNo") = acAcCSMDetail.DocumentNo
                    rowAcCSMDetail("ItemNo") = acAcCSMDetail.ItemNo
                    rowAcCSMDetail("RecNo") = acAcCSMDetail.RecNo
                    rowAcCSMDetail("AcCompanyID") = acAcCSMDetail.AcCompanyID
                    rowAcCSMDetail("AcStockID") = acAcCSMDetail.AcStockID
                    rowAcCSMDetail("AcStockUOMID") = acAcCSMDetail.AcStockUOMID
                    rowAcCSMDetail("StockBarcode") = acAcCSMDetail.StockBarcode
                    rowAcCSMDetail("ItemNotes") = acAcCSMDetail.ItemNotes
                    rowAcCSMDetail("ItemCost") = acAcCSMDetail.ItemCost
                    rowAcCSMDetail("ItemQuantity") = acAcCSMDetail.ItemQuantity
                    rowAcCSMDetail("ItemPrice") = acAcCSMDetail.ItemPrice
                    rowAcCSMDetail("ItemAmount") = acAcCSMDetail.ItemAmount
                    rowAcCSMDetail("ItemDiscount1Amount") = acAcCSMDetail.ItemDiscount1Amount
                    rowAcCSMDetail("ItemDiscount2Amount") = acAcCSMDetail.ItemDiscount2Amount
                    rowAcCSMDetail("ItemDiscount3Amount") = acAcCSMDetail.ItemDiscount3Amount
                    rowAcCSMDetail("ItemDiscount1Percent") = acAcCSMDetail.ItemDiscount1Percent
                    rowAcCSMDetail("ItemDiscount2Percent") = acAcCSMDetail.ItemDiscount2Percent
                    rowAcCSMDetail("ItemDiscount3Percent") = acAcCSMDetail.ItemDiscount3Percent
                    rowAcCSMDetail("ItemTotal") = acAcCSMDetail.ItemTotal
                    rowAcCSMDetail("ItemPromotionPrice") = acAcCSMDetail.ItemPromotionPrice
                    rowAcCSMDetail("AcSalesmanID") = acAcCSMDetail.AcSalesmanID
                    rowAcCSMDetail("AcDiscountCode") = acAcCSMDetail.AcDiscountCode
                    rowAcCSMDetail("DiscountReason") = acAcCSMDetail.DiscountReason
                    rowAcCSMDetail("VoidReason") = acAcCSMDetail.VoidReason
                    rowAcCSMDetail("CreateBy") = acAcCSMDetail.CreateBy
                    rowAcCSMDetail("CreateDate") = acAcCSMDetail.CreateDate
                    rowAcCSMDetail("EditBy") = acAcCSMDetail.EditBy
                    rowAcCSMDetail("EditDate") = acAcCSMDetail.EditDate
                    rowAcCSMDetail("Stamp") = acAcCSMDetail.Stamp
                    rowAcCSMDetail("IsTradeIn") = acAcCSMDetail.IsTradeIn
                    rowAcCSMDetail("AcTaxID") = acAcCSMDetail.AcTaxID
                    rowAcCSMDetail("ItemIsGSTExclusive") = acAcCSMDetail.ItemIsGSTExclusive
                    rowAcCSMDetail("ItemGSTPercent") = acAcCSMDetail.ItemGSTPercent
                    rowAcCSMDetail("ItemPriceInput") = acAcCSMDetail.ItemPriceInput
                    rowAcCSMDetail("ItemPriceWithGST") = acAcCSMDetail.ItemPriceWithGST
                    rowAcCSMDetail("ItemPriceWithoutGST") = acAcCSMDetail.ItemPriceWithoutGST
                    rowAcCSMDetail("ItemDiscountType") = acAcCSMDetail.ItemDiscountType
                    rowAcCSMDetail("ItemDiscountAmount") = acAcCSMDetail.ItemDiscountAmount
                    rowAcCSMDetail("ItemDiscountAmountWithGST") = acAcCSMDetail.ItemDiscountAmountWithGST
                    rowAcCSMDetail("ItemDiscountAmountWithoutGST") = acAcCSMDetail.ItemDiscountAmountWithoutGST
                    rowAcCSMDetail("ItemTotalWithGST") = acAcCSMDetail.ItemTotalWithGST
                    rowAcCSMDetail("ItemGSTAmount") = acAcCSMDetail.ItemGSTAmount
                    rowAcCSMDetail("ItemLocalGSTAmount") = acAcCSMDetail.ItemLocalGSTAmount
                    rowAcCSMDetail("MatchIsActive") = acAcCSMDetail.MatchIsActive
                    rowAcCSMDetail("MatchType") = acAcCSMDetail.MatchType
                    rowAcCSMDetail("MatchDocumentNo") = acAcCSMDetail.MatchDocumentNo
                    rowAcCSMDetail("MatchItemNo") = acAcCSMDetail.MatchItemNo
                    rowAcCSMDetail("ItemDisplaySeq") = acAcCSMDetail.ItemDisplaySeq
                    rowAcCSMDetail("ItemIsGSTInclusive") = acAcCSMDetail.ItemIsGSTInclusive
                    rowAcCSMDetail("ItemIsCapitalGoods") = acAcCSMDetail.ItemIsCapitalGoods
                    rowAcCSMDetail("ItemTotalWithoutGST") = acAcCSMDetail.ItemTotalWithoutGST
                    rowAcCSMDetail("AccountNoItem") = acAcCSMDetail.AccountNoItem
                    rowAcCSMDetail("AccountNoGST") = acAcCSMDetail.AccountNoGST
                    rowAcCSMDetail("AcAccountDepartmentID") = acAcCSMDetail.AcAccountDepartmentID
                    rowAcCSMDetail("AcAccountJobID") = acAcCSMDetail.AcAccountJobID
                    rowAcCSMDetail("AcDocumentChannelID") = acAcCSMDetail.AcDocumentChannelID
                    rowAcCSMDetail("AcSalesmanID02") = acAcCSMDetail.AcSalesmanID02
                    rowAcCSMDetail("SalesmanCommissionAmount") = acAcCSMDetail.SalesmanCommissionAmount
                    rowAcCSMDetail("SalesmanCommissionAmount02") = acAcCSMDetail.SalesmanCommissionAmount02
                    rowAcCSMDetail("AcTariffID") = acAcCSMDetail.AcTariffID
                    rowAcCSMDetail("ItemRemark3") = acAcCSMDetail.ItemRemark3
                    rowAcCSMDetail("AcCSDID") = acAcCSMDetail.AcCSDID
                    rowAcCSMDetail("PositionNo") = acAcCSMDetail.PositionNo
                    rowAcCSMDetail("AutoCouponFixDiscAmt") = acAcCSMDetail.AutoCouponFixDiscAmt
                    rowAcCSMDetail("AutoCoupon") = acAcCSMDetail.AutoCoupon

                    '---------- E-INVOICE ------------
                    rowAcCSMDetail("AcEInvoiceItemClassificationID") = acAcCSMDetail.AcEInvoiceItemClassificationID
                    rowAcCSMDetail("EInvoiceItemDescription") = acAcCSMDetail.EInvoiceItemDescription
                    rowAcCSMDetail("EInvoiceItemUnitPrice") = acAcCSMDetail.EInvoiceItemUnitPrice
                    rowAcCSMDetail("AcEInvoiceItemTaxTypeID") = acAcCSMDetail.AcEInvoiceItemTaxTypeID
                    rowAcCSMDetail("EInvoiceItemTaxRate") = acAcCSMDetail.EInvoiceItemTaxRate
                    rowAcCSMDetail("EInvoiceItemTaxAmount") = acAcCSMDetail.EInvoiceItemTaxAmount
                    rowAcCSMDetail("EInvoiceItemTaxExemptionDetails") = acAcCSMDetail.EInvoiceItemTaxExemptionDetails
                    rowAcCSMDetail("EInvoiceItemAmountExemptedFromTax") = acAcCSMDetail.EInvoiceItemAmountExemptedFromTax
                    rowAcCSMDetail("EInvoiceItemSubTotal") = acAcCSMDetail.EInvoiceItemSubTotal
                    rowAcCSMDetail("EInvoiceItemTotalExcludingTax") = acAcCSMDetail.EInvoiceItemTotalExcludingTax
                    rowAcCSMDetail("EInvoiceItemQuantity") = acAcCSMDetail.EInvoiceItemQuantity
                    rowAcCSMDetail("EInvoiceItemMeasurement") = acAcCSMDetail.EInvoiceItemMeasurement
                    rowAcCSMDetail("EInvoiceItemDiscountRate") = acAcCSMDetail.EInvoiceItemDiscountRate
                    rowAcCSMDetail("EInvoiceItemDiscountAmount") = acAcCSMDetail.EInvoiceItemDiscountAmount
                    rowAcCSMDetail("EInvoiceItemFeeChargeRate") = acAcCSMDetail.EInvoiceItemFeeChargeRate
                    rowAcCSMDetail("EInvoiceItemFeeChargeAmount") = acAcCSMDetail.EInvoiceItemFeeChargeAmount
                    rowAcCSMDetail("EInvoiceItemProductTariffCode") = acAcCSMDetail.EInvoiceItemProductTariffCode
                    rowAcCSMDetail("AcEInvoiceItemOriginCountryID") = acAcCSMDetail.AcEInvoiceItemOriginCountryID
                    rowAcCSMDetail("AcINCardPointExemptID") = acAcCSMDetail.AcINCardPointExemptID
                    dtAcCSMDetail.Rows.Add(rowAcCSMDetail)
                Next

                '---------------------------------
                '       insert Item Payment
                '---------------------------------
                For Each acAcCSMPayment As AcCSMPayment In paramMyAcCSMPayment
                    ' One row is added per payment line; for this importer that is the single cash
                    ' line.
                    Dim rowAcCSMPayment As DataRow = dtAcCSMPayment.NewRow()
                    rowAcCSMPayment("DocumentNo") = acAcCSMPayment.DocumentNo
                    rowAcCSMPayment("ItemNo") = acAcCSMPayment.ItemNo
                    rowAcCSMPayment("AcPaymentCode") = acAcCSMPayment.AcPaymentCode
                    rowAcCSMPayment("Amount") = acAcCSMPayment.Amount
                    rowAcCSMPayment("CardNo") = acAcCSMPayment.CardNo
                    rowAcCSMPayment("ApprovalCode") = acAcCSMPayment.ApprovalCode
                    rowAcCSMPayment("BankCharges") = acAcCSMPayment.BankCharges
                    rowAcCSMPayment("BankName") = acAcCSMPayment.BankName
                    rowAcCSMPayment("CardName") = acAcCSMPayment.CardName
                    rowAcCSMPayment("EwalletPaymentType") = acAcCSMPayment.EwalletPaymentType
                    rowAcCSMPayment("AcCSMPaymentID") = acAcCSMPayment.AcCSMPaymentID
                    dtAcCSMPayment.Rows.Add(rowAcCSMPayment)
                Next

                '--- save to database ---
                daAcCSM.InsertCommand = cmdBuilderAcCSM.GetInsertCommand()
                ' The builders' INSERT commands are assigned to the adapters so that their
                ' Transaction can be set before Update runs.
                daAcCSMDetail.InsertCommand = cmdBuilderAcCSMDetail.GetInsertCommand()
                daAcCSMPayment.InsertCommand = cmdBuilderAcCSMPayment.GetInsertCommand()
                ' A transaction can be begun only on an open connection, and the Fill calls above
                ' left this one closed.
                sqlConnection1.Open()
                ' If any Update throws, Commit is never reached. Disposing the transaction at End
                ' Using then rolls it back, so no partial document stays in the database.
                Using myTrans As SqlTransaction = sqlConnection1.BeginTransaction()
                    ' Each insert command must be enlisted in the transaction. SqlClient refuses
                    ' to run a command on a connection with a pending local transaction unless the
                    ' command carries that transaction.
                    daAcCSM.InsertCommand.Transaction = myTrans
                    daAcCSMDetail.InsertCommand.Transaction = myTrans
                    daAcCSMPayment.InsertCommand.Transaction = myTrans
                    ' The header is inserted first, then the items, then the payments, all within
                    ' the one transaction.
                    daAcCSM.Update(dtAcCSM)
                    daAcCSMDetail.Update(dtAcCSMDetail)
                    daAcCSMPayment.Update(dtAcCSMPayment)
                    myTrans.Commit()
                End Using

            End Using

            isSuccess = True

        Catch ex As Exception
            paramError = ex.Message
            isSuccess = False
        End Try

        Return isSuccess

    End Function
#End Region

#Region "Posting to DB"
    ''' <summary>
    ''' Runs pfPostCusCashSales for one saved document on a new connection. It must come after
    ''' DoSaveToDatabase so the rows are there to post. Returns False with the message in
    ''' paramError when the procedure fails.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCSM As AcCSM, ByRef paramError As String) As Boolean
        Dim isSuccess As Boolean = False

        Try
            ' A fresh connection is opened for the posting. DoSaveToDatabase has already committed
            ' its transaction by the time this runs, because it is called only after a successful
            ' save.
            Using tConn As New SqlConnection(Me.myDBConnection.DBConnectionString)
                tConn.Open()

                ' The procedure is called through a text EXEC with a bound parameter, so the
                ' document number is not joined into the SQL text.
                Dim tSQLCmd As New System.Data.SqlClient.SqlCommand("EXEC pfPostCusCashSales @DocumentNo", tConn)
                tSQLCmd.CommandType = CommandType.Text
                ' 600 seconds, ten minutes, instead of the default 30 seconds, so a slow
                ' posting is not cut off.
                tSQLCmd.CommandTimeout = 600
                ' Only the document number is passed to the procedure.
                tSQLCmd.Parameters.AddWithValue("DocumentNo", paramMyAcCSM.DocumentNo)

                ' An error raised by the procedure surfaces here as an exception. The catch below
                ' turns it into paramError.
                Call tSQLCmd.ExecuteNonQuery()

                tConn.Close()
            End Using

            isSuccess = True

        Catch ex As Exception
            paramError = ex.Message
            isSuccess = False
        End Try

        Return isSuccess
    End Function
#End Region

    ''' <summary>
    ''' Sets the headers every file must have. TaxType and ItemTaxAmount are read only when
    ''' present and are not in this list.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()

        ' The default branch header is restored before it is added, so the list holds "Branch ID"
        ' even if an earlier file switched the field to "Branch Code".
        Me.colNameBranch_ID = "Branch ID"
        With Me.FExpectedColumnList
            ' Names are added in this order, which is also the order in which missing names are
            ' reported.
            .Add(Me.colNameBranch_ID)
            .Add(Me.colNameInvoice_Date)
            .Add(Me.colNameInvoice_Number)
            .Add(Me.colNameInvoice_Customer_ID)
            .Add(Me.colNameInvoice_Amount)
            .Add(Me.colNameInvoice_Discount)
            .Add(Me.colNameInvoice_Amount_after_Discount)
            .Add(Me.colNameInvoice_Round_Cent)
            .Add(Me.colNameInvoice_Amount_After_Round_Cent)
            .Add(Me.colNameItem_ARMS_Code)
            .Add(Me.colNameItem_MCode)
            .Add(Me.colNameItem_Description)
            .Add(Me.colNameItem_Quantity)
            .Add(Me.colNameSales_Item_Price)
            .Add(Me.colNameSales_Item_Discount)
            .Add(Me.colNameSales_Item_Total)
            .Add(Me.colNameVoucher_Amount)
        End With

    End Sub

    ''' <summary>
    ''' Checks each expected header against the first table and adds every missing name to
    ''' paramColumnsNotFound. Returns True only when nothing is missing. An exception gives
    ''' False with whatever names were collected so far.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim isValid As Boolean = False

        Try

            ' Counts missing headers; the result is valid only when this stays zero.
            Dim intColumnsNotFoundCount As Integer = 0
            ' Each file starts from the default branch column name.
            Me.colNameBranch_ID = "Branch ID"

            For Each columnName As String In Me.FExpectedColumnList
                ' IndexOf returns -1 when no column has this name.
                If dsExcelImported.Tables(0).Columns.IndexOf(columnName) < 0 Then
                    '========================================================================
                    'For Code Modification, it will combine the branchDescp and branchID
                    '========================================================================
                    If columnName = "Branch ID" Then
                        ' Fallback for files whose header says "Branch Code" instead of
                        ' "Branch ID". The field keeps the new name until the next file is
                        ' checked, so every read of the branch column for this file uses
                        ' "Branch Code". That includes the branch check, the header columns and
                        ' DoCalculate. The name is changed even when "Branch Code" is also
                        ' missing.
                        Me.colNameBranch_ID = "Branch Code"
                        ' Example: a file headed "Branch Code" and lacking "Voucher Amount"
                        ' returns False with only "Voucher Amount" listed. The branch column for
                        ' that file is "Branch Code".
                        If dsExcelImported.Tables(0).Columns.IndexOf(Me.colNameBranch_ID) <> -1 Then
                            Continue For
                        End If
                    End If
                    ' Example: when both "Branch ID" and "Branch Code" are absent, "Branch ID" is
                    ' the name reported as missing.
                    intColumnsNotFoundCount += 1
                    paramColumnsNotFound.Add(columnName)
                End If
            Next

            ' Example: two missing headers give a count of 2 and False; none gives True.
            If intColumnsNotFoundCount = 0 Then
                isValid = True
            Else
                isValid = False
            End If

        Catch ex As Exception
            isValid = False
        End Try

        Return isValid
    End Function

    ''' <summary>
    ''' Returns the PaymentType of the last matching AcPayment row. It returns empty when the
    ''' code is not found or on any error, including a DBNull value.
    ''' </summary>
    Private Function GetPaymentType(paramAcPaymentCode As String, paramAcDbConnection As AcDBConnection) As String
        Dim paramPaymentType As String = String.Empty

        Using sqlDbConn As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                sqlDbConn.Open()

                Dim tDbCmd As New SymeTra("SELECT PaymentType FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                tDbCmd.SetParameter("AcPaymentCode", paramAcPaymentCode, True)

                Dim detailDt As DataTable = tDbCmd.ExecuteDataTable(sqlDbConn)

                For Each dR As DataRow In detailDt.Rows
                    paramPaymentType = dR("PaymentType")
                Next
                sqlDbConn.Close()

            Catch ex As Exception
                paramPaymentType = String.Empty
            End Try
        End Using

        Return paramPaymentType
    End Function


    ''' <summary>
    ''' Returns an AcPayment filled from the last matching row. When no row matches, the object
    ''' keeps its initial property values. On an error it passes on the exception, which fails
    ''' the document.
    ''' </summary>
    Private Function GetAcPayment(paramAcPaymentCode As String, paramAcDbConnection As AcDBConnection) As AcPayment
        ' Starts as a new AcPayment, so an unknown code returns its initial values. DoCalculate's
        ' cash, card and other split then sees that initial PaymentType.
        Dim myAnswer As New AcPayment

        ' Each call opens its own connection, so a document with several payment lines opens one
        ' connection per line.
        Using tSQLConnection As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                tSQLConnection.Open()

                Dim tDbCmd As New SymeTra("SELECT AcPaymentCode, AcPaymentDesc, PaymentType, IsExcludeEInvoiceAmount FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                tDbCmd.SetParameter("AcPaymentCode", paramAcPaymentCode, True)

                ' The query is built from the SymeTra template, with the code passed as a bound
                ' parameter.
                Dim detailDt As DataTable = tDbCmd.ExecuteDataTable(tSQLConnection)

                For Each dR As DataRow In detailDt.Rows
                    ' ToString turns a DBNull column into an empty string, so a null PaymentType
                    ' or flag reads as empty instead of failing.
                    myAnswer.AcPaymentCode = dR("AcPaymentCode").ToString
                    myAnswer.AcPaymentDesc = dR("AcPaymentDesc").ToString
                    myAnswer.PaymentType = dR("PaymentType").ToString
                    myAnswer.IsExcludeEInvoiceAmount = dR("IsExcludeEInvoiceAmount").ToString
                Next
                tSQLConnection.Close()

            Catch ex As Exception
                ' Throw without an argument passes on the original exception with its stack trace.
                ' The Using block still disposes the connection.
                Throw
            End Try
        End Using

        Return myAnswer
    End Function

End Class
