Imports Newtonsoft.Json
Imports ValbeRo.EldeNix
Imports System.Data.SqlClient
Imports LazopSdk
Imports LazopSdk.Util
Imports ValbeRo.EldeNix.DynaMod
Imports ValbeRo.EldeNix.DynaMod.Models
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Imports cash sales from spreadsheet files. Each file must load as a DataSet with three tables in
''' this order: document headers, item lines and payments. Rows in the three tables are tied
''' together by DocumentNo.
''' </summary>
Public Class SmartIntegrationTaskRun_MELMERIO_IMPORT_CASH_SALES
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' This connection is used by DoCalculate for the customer record and the tax lookups, and it
    ''' is replaced at the start of each DoSyncData. DoSaveToDatabase and DoPostingTransaction
    ''' declare their own local connection of the same name.
    ''' </summary>
    Private myConnection As New SqlConnection()
    ''' <summary>
    ''' Lists the columns the header table, Tables(0), must have. DoInit_ExpectedColumnList refills
    ''' it at the start of each DoSyncData, and IsValidExcelColumns checks it against the imported
    ''' file. The names in it are the same 24 names that DoSyncData later passes to ToTable for the
    ''' header view. Because of that, a file that passes the column check cannot fail that ToTable
    ''' call for lack of a header column.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Lists the columns the item table, Tables(1), must have. It holds DocumentNo and ItemTotal,
    ''' which DoSyncData and DoCalculate do not copy into the document. DocumentNo is needed here
    ''' because the item view is filtered by it.
    ''' </summary>
    Private FExpectedColumnList_AcCSD As New List(Of String)
    ''' <summary>
    ''' Lists the columns the payment table, Tables(2), must have. ItemNo is required here but is
    ''' not used for numbering, because DoCalculate numbers payment lines with its own counter.
    ''' </summary>
    Private FExpectedColumnList_Payment As New List(Of String)

    ''' <summary>
    ''' Passes the trigger method unchanged to the base class and adds nothing of its own.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' The constructor only chains to the base constructor and sets the task identifier. Any other
    ''' per-run state is set up in DoSyncData.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        ' The identifier is taken from the base class enum member MELMERIO_IMPORT_CUS_CASH_SALES,
        ' as written.
        AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.MELMERIO_IMPORT_CUS_CASH_SALES
    End Sub

    ''' <summary>
    ''' Handles every file in ImportPath that matches FileFormatFileName, in name order. A file with
    ''' absent columns is moved to the Error subfolder. A file that fails the location, customer or
    ''' payment-code check stays in the import folder and is read again on the next run. Otherwise
    ''' each new document is calculated, saved and posted, and the file is moved to Processed.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base DoSyncData runs first, before any expected columns are set or any file is read.
        MyBase.DoSyncData()
        Dim myCurrentDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' This counter goes up once per file, not once per document, so after the loop it equals
        ' myFoundFilesNo.
        Dim myTotalRecordProcess As Integer = 0

        ' The expected-column lists must be filled before the file loop, because
        ' IsValidExcelColumns reads them for every file. Each list is cleared before it is filled,
        ' so calling this once per run does not stack up duplicate names.
        DoInit_ExpectedColumnList()

        ' A fresh connection object is made for each run from the current connection string.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' The company settings and the e-invoice client are created once per run and shared by
        ' every document in every file.
        Dim myCompanySystemSetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' The client is built from myDBConnection rather than from myConnection. DoCalculate only
        ' reads its EInvoiceVersion and copies it onto each header.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            Dim myIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            Dim myFoundFilesNo As Integer = 0
            Dim myTotalFilesNo As Integer = 0
            ' This flag remembers that an earlier file ended with SyncStatus Failed. It is needed
            ' because SyncStatus is reset at the start of every file and would otherwise lose that
            ' result.
            Dim myHasFailedFile As Boolean = False


            Dim myImportFileFolder As String = ImportPath
            ' FileFormatFileName is passed to GetFiles as the search pattern, so it can be a
            ' wildcard pattern matching many files as well as a single exact name.
            Dim myFileName As String = FileFormatFileName
            ' Both target folders sit inside the import folder. They are created only when the
            ' first file needs to be moved into them.
            Dim myErrorFileFolder As String = IO.Path.Combine(myImportFileFolder, "Error")
            Dim myProcessedFileFolder As String = IO.Path.Combine(myImportFileFolder, "Processed")

            ' TopDirectoryOnly keeps the Error and Processed subfolders, which live inside this
            ' folder, out of the scan.
            Dim myImportFiles As String() = IO.Directory.GetFiles(myImportFileFolder, myFileName, IO.SearchOption.TopDirectoryOnly)
            ' Sorting fixes the processing order to file name order instead of whatever order the
            ' file system returns.
            Array.Sort(myImportFiles)
            ' With no matching files the bar maximum is 0, the loop body never runs, and the
            ' method goes straight to the completion label.
            myTotalFilesNo = myImportFiles.Length
            ' The bar counts files, not documents. It advances once per file, before that file is
            ' read.
            pbarMaster.Properties.Maximum = myTotalFilesNo
            ' The bar is rewound so that a second run in the same session starts again from zero.
            pbarMaster.Position = 0

            For Each eachFile As String In myImportFiles
                ' The status tested here is the one left by the previous file, since the reset
                ' comes after this test. The last file's outcome is not tested here. It stays in
                ' SyncStatus after the loop ends, so a failure on the last file still shows in the
                ' final status.
                If SyncStatus = SyncStatusEnum.Failed Then myHasFailedFile = True
                ' The status is reset for each file, so a failed check on one file does not block
                ' the next. The staged checks below read this status to decide whether to go on.
                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success

                ' myFoundFilesNo is 1-based, so the label reads 1/3, 2/3 and 3/3 for three files.
                myFoundFilesNo += 1
                myTotalRecordProcess += 1

                ' The file name shown is the full path returned by GetFiles. The counts are
                ' formatted with "n0", so group separators appear from 1,000 files on.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", eachFile, myFoundFilesNo.ToString("n0"), myTotalFilesNo.ToString("n0"))
                DoAddLog(lblProgress.Text)
                ' The bar moves before the file is read, so it already shows 1 of n while the
                ' first file is being processed.
                pbarMaster.Position += 1
                ' The import runs on the UI thread. The DoEvents calls throughout let the progress
                ' label and bar repaint between steps.
                Application.DoEvents()

                Dim myValidationMessage As New StringBuilder()
                ' A new reader is created for each file, so no DataSet content carries over from
                ' the previous file.
                Dim myExcelLib As New SmartExcelLib()
                myExcelLib.DoImportFile(eachFile, True, True)
                ' Every later step reads from this DataSet only. The file on disk is touched again
                ' only when it is copied and deleted into Error or Processed.
                Dim myImportDataSet As DataSet = myExcelLib.DatasetForProcessing

                Dim myColumnsNotFound As New List(Of String)
                ' paramColumnsNotFound starts empty for each file, so the list printed below holds
                ' only this file's absent names, in the order of the three expected lists.
                If IsValidExcelColumns(myImportDataSet, myColumnsNotFound) = False Then
                    ' The same text goes to the live log through myValidationMessage and to
                    ' SyncErrorLog, which collects problems for the whole run.
                    myValidationMessage.AppendLine()
                    myValidationMessage.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", eachFile, vbNewLine))
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", eachFile, vbNewLine))

                    For Each eachColumn As String In myColumnsNotFound
                        ' Each absent column name goes on its own line. A name such as DocumentNo
                        ' that is absent from two tables is listed twice, without saying which
                        ' table lacks it.
                        myValidationMessage.AppendLine(String.Format("{0}", eachColumn))
                        SyncErrorLog.AppendLine(String.Format("{0}", eachColumn))
                    Next

                    ' A column-format failure is logged and the file is moved aside, but
                    ' SyncStatus stays Success. So this kind of failure alone does not make the
                    ' run Failed.
                    DoAddLog(myValidationMessage.ToString())

                    ' CreateDirectory is called only when the folder is absent, the first time any
                    ' file needs it.
                    If IO.Directory.Exists(myErrorFileFolder) = False Then
                        IO.Directory.CreateDirectory(myErrorFileFolder)
                    End If

                    Try
                        ' The file is copied with overwrite and then deleted, rather than moved. A
                        ' file of the same name already in Error is replaced, where a plain
                        ' File.Move would throw. If Delete fails after the copy, the file sits in
                        ' both folders and is read again on the next run.
                        IO.File.Copy(eachFile, IO.Path.Combine(myErrorFileFolder, IO.Path.GetFileName(eachFile)), True)
                        IO.File.Delete(eachFile)
                    Catch ex As Exception
                        ' A failed move to Error is written to SyncErrorLog, and SyncStatus is
                        ' left unchanged here.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myErrorFileFolder, ex.Message))
                    End Try
                Else
                    ' The view spans every header row in the file, not just one document, so every
                    ' location used anywhere in the file is checked before any document is
                    ' created.
                    Dim myView1 As DataView = New DataView(myImportDataSet.Tables(0))
                    Dim myColumns1 As String() = {"AcLocationID"}
                    ' ToTable with distinct set to True yields each location once, so a location
                    ' used on many rows is looked up only once.
                    Dim myLocationIDList As DataTable = myView1.ToTable(True, myColumns1)
                    Dim myInvalidLocationIDs As New StringBuilder()
                    For Each dtRow As DataRow In myLocationIDList.Rows
                        ' A blank cell gives an empty string, which is passed to IsLocationExists
                        ' like any other value.
                        Dim checkAcLocationID = dtRow("AcLocationID").ToString()
                        ' The lookup uses myDBConnection, the task's connection settings, and not
                        ' the myConnection field.
                        If SmartIntegrationLib.IsLocationExists(checkAcLocationID, myDBConnection) = False Then
                            DoAddLog(String.Format("Location ID: {0} not found.", checkAcLocationID))
                            myInvalidLocationIDs.AppendLine(String.Format("Location ID: {0} not found.", checkAcLocationID))
                            SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", checkAcLocationID))
                            ' Setting Failed does not stop the loop, so the remaining locations
                            ' are still checked and logged.
                            SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next

                    ' The checks are staged. Customers are checked only when every location
                    ' exists, and payment codes only when every customer exists. Within a stage
                    ' every distinct value is checked, so the log lists all unknown ones at once.
                    ' A file failing any stage is not moved and is tried again on the next run,
                    ' unlike a column-format failure, which goes to Error.
                    If Me.SyncStatus <> SyncStatusEnum.Failed Then
                        ' Customers are read from the header table, like locations. One customer
                        ' used on many receipts is checked once.
                        Dim myView2 As DataView = New DataView(myImportDataSet.Tables(0))
                        Dim myColumns2 As String() = {"AcCustomerID"}
                        Dim myCusomerIDList As DataTable = myView2.ToTable(True, myColumns2)
                        Dim myInvalidCustomerIDs As New StringBuilder()
                        For Each dtRow As DataRow In myCusomerIDList.Rows
                            Dim checkAcCustomerID = dtRow("AcCustomerID").ToString()
                            ' A customer that passes this check is loaded again by DoCalculate
                            ' through Models.AcCustomer, using the myConnection field.
                            If SmartIntegrationLib.IsExists_AcCustomerID(checkAcCustomerID, myDBConnection) = False Then
                                DoAddLog(String.Format("Customer ID: {0} not found.", checkAcCustomerID))
                                myInvalidCustomerIDs.AppendLine(String.Format("Customer ID: {0} not found.", checkAcCustomerID))
                                SyncErrorLog.AppendLine(String.Format("Customer ID: {0} not found.", checkAcCustomerID))
                                SyncStatus = SyncStatusEnum.Failed
                            End If
                        Next

                        If Me.SyncStatus <> SyncStatusEnum.Failed Then
                            ' Payment codes are read from Tables(2), the payment table, and not
                            ' from the headers.
                            Dim myView3 As DataView = New DataView(myImportDataSet.Tables(2))
                            Dim myColumns3 As String() = {"AcPaymentCode"}
                            Dim myPaymentCodeList As DataTable = myView3.ToTable(True, myColumns3)
                            Dim myInvalidPaymentCodes As New StringBuilder()
                            For Each dtRow As DataRow In myPaymentCodeList.Rows
                                Dim checkAcPaymentCode = dtRow("AcPaymentCode").ToString()
                                ' A code that passes here is read again in DoCalculate by
                                ' GetAcPayment, which supplies its PaymentType and
                                ' IsExcludeEInvoiceAmount.
                                If SmartIntegrationLib.IsExists_AcPaymentCode(checkAcPaymentCode, myDBConnection) = False Then
                                    DoAddLog(String.Format("Payment Code: {0} not found.", checkAcPaymentCode))
                                    myInvalidPaymentCodes.AppendLine(String.Format("Payment Code: {0} not found.", checkAcPaymentCode))
                                    SyncErrorLog.AppendLine(String.Format("Payment Code: {0} not found.", checkAcPaymentCode))
                                    SyncStatus = SyncStatusEnum.Failed
                                End If
                            Next

                            If Me.SyncStatus <> SyncStatusEnum.Failed Then
                                ' Field(Of String) needs DocumentNo to be loaded as text. If the
                                ' reader types that column as a number, the cast throws and the
                                ' outer Catch ends the run. Distinct keeps first-seen order, so
                                ' documents are created in the order they appear in the file.
                                Dim myUniqueDocumentNo As List(Of String) = (From row As DataRow In myImportDataSet.Tables(0).Rows Select row.Field(Of String)("DocumentNo")).Distinct().ToList()

                                ' This counter feeds only the progress label. It counts every
                                ' distinct DocumentNo, including ones skipped because they already
                                ' exist.
                                Dim myDocumentToCreateCounter As Integer = 0
                                Dim myDocumentToCreateTotal As Integer = myUniqueDocumentNo.Count

                                ' Payment-mismatch messages for the whole file are collected here
                                ' and logged a second time as one block after the last document.
                                Dim mySkippedRecords As New StringBuilder()
                                For Each eachUniqueDocumentNo In myUniqueDocumentNo
                                    myDocumentToCreateCounter += 1
                                    ' With 250 distinct numbers, the label runs from [1/250
                                    ' documents] to [250/250 documents].
                                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", eachUniqueDocumentNo, myDocumentToCreateCounter.ToString("n0"), myDocumentToCreateTotal.ToString("n0"))
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()


                                    ' A document whose number already exists is left untouched.
                                    ' This is what lets a file be run again after a partial run
                                    ' without creating duplicate sales.
                                    If SmartIntegrationLib.IsExists_CusCashSalesDocumentNo(eachUniqueDocumentNo, myDBConnection) = False Then
                                        ' This message is logged for a document only after the
                                        ' existence check has passed.
                                        DoAddLog(String.Format("Creating New Document: {0}", eachUniqueDocumentNo))
                                        Application.DoEvents()

                                        ' A fresh header view is built for each document, so the
                                        ' RowFilter below never carries over from an earlier
                                        ' document.
                                        Dim myViewCreateDocument As New DataView(myImportDataSet.Tables(0))
                                        ' One filter serves the header, item and payment views,
                                        ' because all three tables link their rows by the same
                                        ' DocumentNo.
                                        Dim myDocumentListCommand As New SymeTra("[DocumentNo] = @DocumentNo#s")
                                        ' The parameter value is the DocumentNo text exactly as
                                        ' read from the header table.
                                        myDocumentListCommand.SetParameter("DocumentNo", eachUniqueDocumentNo, True)
                                        ' The generated text becomes the DataView RowFilter
                                        ' expression. The same command object is used again below
                                        ' for the item and payment views.
                                        myViewCreateDocument.RowFilter = myDocumentListCommand.GenerateScript(False)
                                        ' These are the same 24 names as FExpectedColumnList, so
                                        ' the column check has already ensured that every one
                                        ' exists in Tables(0).
                                        Dim myCSMColumns As String() = {"DocumentNo", "AcLocationID", "AcTerminalID", "AcCustomerID", "DocumentDate", "AcPersonalID", "AmountCentBalance",
                                                                    "AmountServiceCharge", "DocumentRemark", "RefundReceiptNo", "EInvoiceRegName_Buyer", "EInvoiceRegTIN_Buyer",
                                                                    "EInvoiceRegNumber_Buyer", "EInvoiceBuyerRegType", "EInvoiceRegSSTNumber_Buyer", "EInvoiceRegEmail_Buyer",
                                                                    "EInvoiceAddressLine0_Buyer",
                                                                    "EInvoiceAddressLine1_Buyer", "EInvoiceAddressLine2_Buyer", "EInvoiceAddressPostalZone_Buyer", "EInvoiceAddressCityName_Buyer",
                                                                    "AcEInvoiceAddressStateID_Buyer", "AcEInvoiceAddressCountryID_Buyer", "EInvoiceRegContactNumber_Buyer"}
                                        ' ToTable with distinct set to False keeps every header
                                        ' row that matches this DocumentNo, including exact
                                        ' duplicates.
                                        Dim myCSMData As DataTable = myViewCreateDocument.ToTable(False, myCSMColumns)

                                        ' Each pass through this loop builds and, when the totals
                                        ' agree, saves one document. Normally there is one header
                                        ' row per DocumentNo, so the loop runs once.
                                        For Each dtRow As DataRow In myCSMData.Rows
                                            ' These four values are read only to write the log
                                            ' line below. DoCalculate reads its own copies from
                                            ' myCSMData.
                                            Dim checkDocumentDate = dtRow("DocumentDate").ToString()
                                            Dim checkCustomerId = dtRow("AcCustomerID").ToString()
                                            Dim checkRemark = dtRow("DocumentRemark").ToString()
                                            Dim checkRefundReceiptNo = dtRow("RefundReceiptNo").ToString()
                                            DoAddLog(String.Format("Creating New Document: {0}; Document Date: {1}; Refund Receipt No: {2}; Document Remark: {3}", eachUniqueDocumentNo, checkDocumentDate, checkRefundReceiptNo, checkRemark))
                                            Application.DoEvents()

                                            ' RefundReceiptNo is limited to 20 characters. The
                                            ' warning logs the value after it has been shortened.
                                            If checkRefundReceiptNo.Length() > 20 Then
                                                ' Example: a 25-character value keeps its first 20
                                                ' characters. The other 5 are dropped before the
                                                ' document is built.
                                                checkRefundReceiptNo = checkRefundReceiptNo.Substring(0, 20)
                                                DoAddLog(String.Format("Warning: Refund Receipt No: {0} truncated to 20 characters.", checkRefundReceiptNo))
                                                ' The shortened value is written back into the row
                                                ' because DoCalculate reads RefundReceiptNo from
                                                ' myCSMData, not from checkRefundReceiptNo.
                                                dtRow("RefundReceiptNo") = checkRefundReceiptNo
                                            End If

                                            ' The "0" test comes after the cut to 20 characters. A
                                            ' value such as "00" is not treated as no refund and
                                            ' is kept as it is.
                                            If checkRefundReceiptNo.Equals("0") Then
                                                ' A "0" in the file means there is no refund.
                                                ' Clearing it here stores an empty RefundReceiptNo.
                                                ' DoCalculate also treats "0" as no refund when it
                                                ' picks the document type.
                                                dtRow("RefundReceiptNo") = String.Empty
                                            End If

                                            Application.DoEvents()

                                            ' The item view is filtered with the same DocumentNo
                                            ' expression, so only this document's lines reach
                                            ' DoCalculate.
                                            Dim myViewCreateDocumentItems As New DataView(myImportDataSet.Tables(1))
                                            myViewCreateDocumentItems.RowFilter = myDocumentListCommand.GenerateScript(False)
                                            ' The count is the number of filtered item rows. Lines
                                            ' that DoCalculate later drops for an unknown TaxType
                                            ' are still counted here.
                                            DoAddLog(String.Format("   Adding Items: {0} records...", myViewCreateDocumentItems.Count.ToString))
                                            Application.DoEvents()

                                            ' DocumentNo and the sheet's ItemTotal are not copied.
                                            ' DoCalculate takes each line's DocumentNo from the
                                            ' header and works out ItemTotal from price, quantity
                                            ' and discount.
                                            Dim myCSDColumns As String() = {"AcStockID", "AcStockUOMID", "ItemNotes", "ItemQuantity", "ItemPrice", "ItemDiscountAmount", "ItemTotal", "TaxType", "ItemTaxAmount",
                                                                        "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID"}
                                            ' TaxType is always in this table because it is a
                                            ' required column. So the TaxType column check in
                                            ' DoCalculate always finds it.
                                            Dim myCSDData As DataTable = myViewCreateDocumentItems.ToTable(False, myCSDColumns)

                                            Dim myViewCreateDocumentPayments As New DataView(myImportDataSet.Tables(2))
                                            ' Payments are filtered by the same DocumentNo
                                            ' expression as the items.
                                            myViewCreateDocumentPayments.RowFilter = myDocumentListCommand.GenerateScript(False)
                                            DoAddLog(String.Format("   Adding Payments: {0} records...", myViewCreateDocumentPayments.Count.ToString))
                                            Application.DoEvents()

                                            ' ToTable keeps only these four columns. The CardNo
                                            ' and ApprovalCode checks in DoCalculate therefore
                                            ' find no such columns, and those fields are left
                                            ' empty even when the sheet has them.
                                            Dim myCSMPaymentsColumns As String() = {"DocumentNo", "ItemNo", "AcPaymentCode", "Amount"}
                                            Dim myCSMPaymentsData As DataTable = myViewCreateDocumentPayments.ToTable(False, myCSMPaymentsColumns)

                                            ' These empty objects are passed ByRef. If DoCalculate
                                            ' fails on its first header row, they come back
                                            ' unchanged.
                                            Dim MyAcCSM As New Models.AcCSM()
                                            Dim myAcCSD As New List(Of Models.AcCSD)
                                            Dim myAcCSMPayment As New List(Of Models.AcCSMPayment)

                                            ' Calculate the Document
                                            Dim isValidTransaction As Boolean = False
                                            ' The error text is filled only when DoCalculate
                                            ' catches an exception. It is raised later only if the
                                            ' totals match.
                                            Dim myValidationError As String = String.Empty
                                            ' DoCalculate receives the whole myCSMData table, not
                                            ' dtRow. It builds a document for every header row and
                                            ' hands back only the last one. With one header row
                                            ' per DocumentNo the two are the same. A DocumentNo
                                            ' repeated on several header rows runs this block once
                                            ' per row, each time with the same items and payments.
                                            isValidTransaction = DoCalculate(myCSMData, myCSDData, myCSMPaymentsData, MyAcCSM, myAcCSD, myAcCSMPayment, myCompanySystemSetting, myEInvoiceApiClient, myValidationError)
                                            ' Both totals start at 0 for each header row and are
                                            ' worked out again after DoCalculate.
                                            Dim myBillTotal As Decimal = 0
                                            Dim myPaymentTotal As Decimal = 0
                                            ' Worked example: item totals with tax of 10.62 plus a
                                            ' service charge of 1.00 give AmountNet 11.62. With
                                            ' AmountCentBalance -0.02 the bill is 11.60, and the
                                            ' payments must sum to exactly 11.60.
                                            myBillTotal = MyAcCSM.AmountNet + MyAcCSM.AmountCentBalance
                                            ' A refund document has negative line totals, so its
                                            ' payments must be negative too. For example, a bill
                                            ' of -6.36 needs payments that sum to -6.36.
                                            myPaymentTotal = myAcCSMPayment.Sum(Function(x) x.Amount)

                                            ' The comparison is exact decimal equality with no
                                            ' tolerance. A bill of 11.60 against payments
                                            ' totalling 11.59 skips the document. The bill is
                                            ' AmountNet plus AmountCentBalance, the same sum
                                            ' DoCalculate stores as AmountFinal.
                                            If myBillTotal = myPaymentTotal Then
                                                ' The DoCalculate result is acted on only after the
                                                ' totals agree. When they differ, the document is
                                                ' logged as a payment mismatch and its calculation
                                                ' error is never raised.
                                                If isValidTransaction = False Then
                                                    ' An exception thrown here, after a failed save or
                                                    ' after a failed posting leaves both this loop and
                                                    ' the file loop and lands in the outer Catch. The
                                                    ' rest of this file and every later file then wait
                                                    ' for the next run. The current file stays in the
                                                    ' import folder. On the next run, documents already
                                                    ' saved from it are skipped by the existence check.
                                                    Throw New Exception(myValidationError)
                                                End If

                                                ' Saving starts only after the calculation has
                                                ' succeeded and the totals agree.
                                                lblProgress.Text = String.Format("Saving document: {0}...", eachUniqueDocumentNo)
                                                DoAddLog(lblProgress.Text)
                                                Application.DoEvents()

                                                Dim myDataSavingError As String = String.Empty
                                                ' DoSaveToDatabase opens its own connection and
                                                ' transaction. The document's header, lines and
                                                ' payments are either all written or none are.
                                                If DoSaveToDatabase(MyAcCSM, myAcCSD, myAcCSMPayment, myDataSavingError) = False Then
                                                    Throw New Exception(myDataSavingError)
                                                End If

                                                ' Posting runs only after the save has been
                                                ' committed, on a separate connection.
                                                lblProgress.Text = String.Format("Posting document: {0}...", eachUniqueDocumentNo)
                                                DoAddLog(lblProgress.Text)
                                                Application.DoEvents()

                                                Dim myPostingError As String = String.Empty
                                                ' A posting failure comes after a committed save, so
                                                ' the saved rows remain. On the next run this
                                                ' DocumentNo is skipped by the existence check.
                                                If DoPostingTransaction(MyAcCSM, myPostingError) = False Then
                                                    Throw New Exception(myPostingError)
                                                End If
                                            Else
                                                ' A skipped document is neither saved nor posted.
                                                ' The file still moves to Processed below, so this
                                                ' document is not read again from this file.
                                                Dim skipMsg As String = String.Format("{0} Record skipped due to total payment amount {1} does not match bill amount {2}", eachUniqueDocumentNo, myPaymentTotal.ToString("F2"), myBillTotal.ToString("F2"))
                                                ' The amounts are formatted "F2", so a bill of 11.6
                                                ' is shown as 11.60.
                                                DoAddLog(skipMsg)
                                                mySkippedRecords.AppendLine(skipMsg)
                                                Application.DoEvents()
                                            End If
                                        Next
                                    Else
                                        ' For a document that already exists, no items, payments
                                        ' or totals are read from the file at all.
                                        DoAddLog(String.Format("Record skipped due to Document already exists: {0}", eachUniqueDocumentNo))
                                        Application.DoEvents()
                                    End If
                                Next

                                ' The skip messages were already logged one by one, and are logged
                                ' again here as a block after the file's last document.
                                If mySkippedRecords.Length > 0 Then
                                    DoAddLog(mySkippedRecords.ToString())
                                End If

                                ' The Processed folder is created only once some file gets this
                                ' far.
                                If IO.Directory.Exists(myProcessedFileFolder) = False Then
                                    IO.Directory.CreateDirectory(myProcessedFileFolder)
                                End If

                                Try
                                    ' Same copy-then-delete as for the Error folder; a failure
                                    ' here is logged and fails the run. A file left in place is
                                    ' read again on the next run. Its saved documents are then
                                    ' skipped by the existence check, while documents skipped for
                                    ' a payment mismatch are tried again.
                                    IO.File.Copy(eachFile, IO.Path.Combine(myProcessedFileFolder, IO.Path.GetFileName(eachFile)), True)
                                    ' The delete runs only after the copy has succeeded, so a
                                    ' failed copy leaves the original file where it is.
                                    IO.File.Delete(eachFile)
                                Catch ex As Exception
                                    ' The error is logged live and also added to SyncErrorLog.
                                    ' SyncStatus is set Failed, and the test at the top of the
                                    ' next file records that.
                                    DoAddLog(ex.Message)
                                    SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myProcessedFileFolder, ex.Message))
                                    SyncStatus = SyncStatusEnum.Failed
                                    Application.DoEvents()
                                End Try
                            End If
                        End If
                    End If
                End If
            Next

            ' This label is set only when the loop finishes without an exception reaching the
            ' outer Catch.
            lblProgress.Text = "Process completed."
            Application.DoEvents()
            ' A file held back by its location, customer or payment-code check, a failed move to
            ' Processed or an exception reaching the Catch below marks the run Failed.
            If myHasFailedFile Then SyncStatus = SyncStatusEnum.Failed

        Catch ex As Exception
            ' Any exception from the file loop ends up here, including the ones thrown on
            ' calculation, save or posting failure. The rest of this file and any later files are
            ' not processed in this run.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            ' Only the exception message is kept. For the thrown failures it is the text returned
            ' by DoCalculate, DoSaveToDatabase or DoPostingTransaction.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the header, item lines and payments for one document from the filtered tables. It
    ''' runs once for each header row in paramCSM, and the ByRef outputs keep the last row's result.
    ''' It returns False with paramError set when any step throws. In that case the outputs keep
    ''' whatever was assigned before the failure, which is the caller's empty objects if the first
    ''' row fails.
    ''' </summary>
    Private Function DoCalculate(paramCSM As DataTable,
                                 paramCSD As DataTable,
                                 paramCSMPayment As DataTable,
                                 ByRef paramAcCSM As Models.AcCSM,
                                 ByRef paramAcCSD As List(Of Models.AcCSD),
                                 ByRef paramAcCSMPayment As List(Of Models.AcCSMPayment),
                                 paramCompanySetting As SmartCompanySystemSetting,
                                 paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                 ByRef paramError As String) As Boolean
        ' The result becomes True only after every header row has been built without an exception.
        Dim myValid As Boolean = False

        Try
            ' Every header and line built here is stamped with this user as both creator and
            ' editor.
            Dim myUserID As String = "SMART"
            ' One timestamp is taken for the whole call, so the header and all its lines share the
            ' same create and edit time.
            Dim myNow As Date = Now

            ' paramCSM holds only the header rows for one DocumentNo. Each row is built into a new
            ' set of objects.
            For Each csmRow As DataRow In paramCSM.Rows
                ' The company comes from the task, not from the file.
                Dim pAcCompanyID = AcCompanyID
                Dim pDocumentNo = csmRow("DocumentNo").ToString()
                Dim pAcLocationID = csmRow("AcLocationID").ToString()
                Dim pAcTerminalID = csmRow("AcTerminalID").ToString()
                Dim pAcCustomerID = csmRow("AcCustomerID").ToString()
                ' The salesman is not read from the file. Every header and line gets this fixed
                ' value.
                Dim pAcSalesmanID = "NA"
                ' DocumentDate must be text with a four-digit year, a two-digit month and a
                ' two-digit day, joined by hyphens. Any other form, including one with a time
                ' part, throws FormatException and fails the document. The parsed value has no
                ' time of day, so DocumentTime below is set to midnight of that date.
                Dim pDocumentDate As Date = Date.ParseExact(csmRow("DocumentDate").ToString(), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                ' The personal ID is copied as text without any lookup.
                Dim paramPersonalID = csmRow("AcPersonalID").ToString()

                ' Calculate Summary
                Dim myAmountCentBalanceStr = csmRow("AmountCentBalance").ToString()
                Dim myAmountCentBalance As Decimal = 0.0
                ' A blank or non-numeric cent balance is taken as zero, and the service charge
                ' below follows the same rule. TryParse reads the text with the current culture's
                ' number format.
                If Decimal.TryParse(myAmountCentBalanceStr, myAmountCentBalance) = False Then
                    myAmountCentBalance = 0.0
                End If

                ' Example: a blank AmountServiceCharge cell gives 0, so AmountNet is just the sum
                ' of the line totals with tax.
                Dim myServiceChargeStr = csmRow("AmountServiceCharge").ToString()
                Dim myServiceCharge As Decimal = 0.0
                If Decimal.TryParse(myServiceChargeStr, myServiceCharge) = False Then
                    myServiceCharge = 0.0
                End If

                ' The remark is stored as given, with no length limit applied here.
                Dim myDocumentRemark = csmRow("DocumentRemark").ToString()

                ' This is the value as cleaned by DoSyncData: cut to 20 characters, with "0"
                ' changed to empty.
                Dim myRefundReceiptNo = csmRow("RefundReceiptNo").ToString()

                ' Only these six buyer columns are read from the file. The required TIN,
                ' registration number, SST number and address columns are not read here.
                Dim myEInvoiceRegName_Buyer = csmRow("EInvoiceRegName_Buyer").ToString()
                Dim myEInvoiceBuyerRegType = csmRow("EInvoiceBuyerRegType").ToString()
                Dim myEInvoiceRegEmail_Buyer = csmRow("EInvoiceRegEmail_Buyer").ToString()
                Dim myEInvoiceRegContactNumber_Buyer = csmRow("EInvoiceRegContactNumber_Buyer").ToString()
                Dim myAcEInvoiceAddressStateID_Buyer = csmRow("AcEInvoiceAddressStateID_Buyer").ToString()
                Dim myAcEInvoiceAddressCountryID_Buyer = csmRow("AcEInvoiceAddressCountryID_Buyer").ToString()

                ' New objects are made for each header row. A second row for the same DocumentNo
                ' does not add to the first row's lines.
                Dim MyAcCSM As New Models.AcCSM()
                Dim myAcCSD As New List(Of Models.AcCSD)
                Dim myAcCSMPayment As New List(Of Models.AcCSMPayment)

                ' The shared settings and client objects are only read here, never changed.
                Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' The customer record fills the ship-to fields and any buyer e-invoice fields that
                ' the file leaves blank or does not carry.
                Dim myCustomer As New Models.AcCustomer(pAcCustomerID, myConnection)  'for customer info

                ' Document Header
                MyAcCSM.DocumentNo = pDocumentNo
                ' The header keys come straight from the file row, and the location and customer
                ' were checked against the database earlier.
                MyAcCSM.AcCompanyID = pAcCompanyID
                MyAcCSM.AcLocationID = pAcLocationID
                MyAcCSM.AcTerminalID = pAcTerminalID
                MyAcCSM.AcCustomerID = pAcCustomerID

                ' pAcSalesmanID is set to "NA" above, so the header always gets "NA" here.
                If Not String.IsNullOrEmpty(pAcSalesmanID) Then
                    MyAcCSM.AcSalesmanID = pAcSalesmanID
                Else
                    MyAcCSM.AcSalesmanID = "NA"
                End If

                ' DocumentDate and DocumentTime both hold the parsed date at midnight.
                MyAcCSM.DocumentDate = pDocumentDate
                MyAcCSM.DocumentTime = pDocumentDate
                ' Every imported document is stored with status "C".
                MyAcCSM.DocumentStatus = "C"
                MyAcCSM.AcPersonalID = paramPersonalID
                MyAcCSM.DocumentRemark = myDocumentRemark
                MyAcCSM.RefundReceiptNo = myRefundReceiptNo
                MyAcCSM.TableNo = String.Empty
                MyAcCSM.PaxCount = 0
                MyAcCSM.ShipToRemark = String.Empty
                MyAcCSM.ShipToShipVia = String.Empty
                ' The ship-to fields come from the customer record and not from the file.
                MyAcCSM.ShipToAddress1 = myCustomer.ShipToAddress1
                MyAcCSM.ShipToAddress2 = myCustomer.ShipToAddress2
                MyAcCSM.ShipToAddress3 = myCustomer.ShipToAddress3
                MyAcCSM.ShipToAddress4 = myCustomer.ShipToAddress4
                MyAcCSM.ShipToPhone1 = myCustomer.ShipToPhone1
                MyAcCSM.ShipToPhone2 = myCustomer.ShipToPhone2
                MyAcCSM.ShipToFax = myCustomer.ShipToFax
                MyAcCSM.ShipToContact1 = myCustomer.ShipToContact1
                MyAcCSM.ShipToContact2 = myCustomer.ShipToContact2
                MyAcCSM.ShipToAttention = myCustomer.ShipToAttention
                ' The creator, editor and both timestamps are the same for the header and all of
                ' its lines.
                MyAcCSM.CreateBy = myUserID
                MyAcCSM.CreateDate = myNow
                MyAcCSM.EditBy = myUserID
                MyAcCSM.EditDate = myNow
                ' New headers start with Stamp 0.
                MyAcCSM.Stamp = 0
                MyAcCSM.AcCountryID = String.Empty
                ' GST is switched off, while the SVT and SLT flags below come from the company
                ' settings.
                MyAcCSM.IsEnableGST = "N"

                ' The department, job and posting accounts come from the company settings. The
                ' same department and job are copied onto every line below.
                MyAcCSM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                MyAcCSM.AcAccountJobID = myCompanySetting.AcAccountJobID
                MyAcCSM.AccountNoBankCharge = myCompanySetting.AccountNoBankCharge
                MyAcCSM.AccountNoServiceCharge = myCompanySetting.AccountNoServiceCharge
                MyAcCSM.AccountNoRoundCent = myCompanySetting.AccountNoRoundCent
                MyAcCSM.AccountNoOtherBalance = myCompanySetting.AccountNoOtherBalance
                MyAcCSM.AccountNoSalesCashCollect = myCompanySetting.AccountNoSalesCashCollect
                ' AccountNoDiscount comes from the company's AccountNoSalesDiscount, and
                ' AccountNoTax on the next line comes from AccountNoSalesTax.
                MyAcCSM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                MyAcCSM.AccountNoTax = myCompanySetting.AccountNoSalesTax
                MyAcCSM.AccountNoServiceChargeGST = myCompanySetting.AccountNoServiceChargeGST
                MyAcCSM.IsDepositTransaction = "N"
                ' IsRoundCent is "Y", and the file's AmountCentBalance is used as the rounding
                ' amount.
                MyAcCSM.IsRoundCent = "Y"
                MyAcCSM.ExportDeclarationNumber = String.Empty

                MyAcCSM.IsEnableSVT = myCompanySetting.IsEnableSVT
                MyAcCSM.IsEnableSLT = myCompanySetting.IsEnableSLT
                MyAcCSM.SSTExemptionCertNumber = String.Empty
                MyAcCSM.AcShippingMethodID = String.Empty

                ' The test uses the document date from the file, not today's date. So the flag
                ' depends on when the sale took place.
                If myCompanySetting.IsEInvoiceMYSEffective(pDocumentDate) Then
                    MyAcCSM.IsEnableEInvoiceMYS = "Y"
                Else
                    MyAcCSM.IsEnableEInvoiceMYS = "N"
                End If

                ' New documents start in the "Open" flow, with empty status IDs.
                MyAcCSM.AcEInvoiceDocumentFlowID = "Open"
                MyAcCSM.AcEInvoiceDocumentStatusID = String.Empty
                MyAcCSM.AcEInvoiceDocumentOverallStatusID = String.Empty
                ' Every e-invoice date field below left as Nothing is written as NULL by
                ' DoSaveToDatabase.
                MyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                MyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                MyAcCSM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                MyAcCSM.EInvoiceEligibleSubmitDateFrom = Nothing
                MyAcCSM.EInvoiceEligibleSubmitDateTo = Nothing
                MyAcCSM.EInvoiceEligibleScheduledSubmitDate = Nothing
                MyAcCSM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                MyAcCSM.EInvoiceEligibleRequestRejectDateTo = Nothing
                MyAcCSM.EInvoiceEligibleCancelDateFrom = Nothing
                MyAcCSM.EInvoiceEligibleCancelDateTo = Nothing
                MyAcCSM.IsConsolidatedEInvoice = "N"
                MyAcCSM.EInvoiceDocumentNumber_Consolidated = Nothing
                ' Supplier fields come from the company settings, and buyer fields come from the
                ' file or the customer record.
                MyAcCSM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                ' For buyer name, registration type, email, state, country and contact number, a
                ' non-blank value from the file wins over the customer record. Buyer TIN,
                ' registration numbers, SST number and address lines always come from the customer
                ' record.
                If Not String.IsNullOrEmpty(myEInvoiceRegName_Buyer) Then
                    MyAcCSM.EInvoiceRegName_Buyer = myEInvoiceRegName_Buyer
                Else
                    MyAcCSM.EInvoiceRegName_Buyer = myCustomer.EInvoiceRegName
                End If
                ' The supplier TIN, registration number, flags and type are copied from the
                ' company settings as they are, with no "NA" fallback.
                MyAcCSM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                MyAcCSM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                MyAcCSM.EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                MyAcCSM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                MyAcCSM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                MyAcCSM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                MyAcCSM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                MyAcCSM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
                ' Example: a company with an empty SST number stores "NA", and one with a number
                ' stores that number.
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                    MyAcCSM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    ' "NA" is stored when the company has no SST number. The tourism tax number
                    ' and the buyer SST number use the same placeholder.
                    MyAcCSM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    MyAcCSM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    MyAcCSM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                ' The supplier email, classification, address and contact are taken from the
                ' company settings without any fallback.
                MyAcCSM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                MyAcCSM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                MyAcCSM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription
                MyAcCSM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                MyAcCSM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                MyAcCSM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                MyAcCSM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                MyAcCSM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                MyAcCSM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                MyAcCSM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID
                MyAcCSM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                ' Buyer TIN and registration number come from the customer record, even though the
                ' file must have these columns.
                MyAcCSM.EInvoiceRegTIN_Buyer = myCustomer.EInvoiceRegTIN
                MyAcCSM.EInvoiceRegNumber_Buyer = myCustomer.EInvoiceRegNumber
                MyAcCSM.EInvoiceBuyerIsMalaysian = myCustomer.EInvoiceIsMalaysian
                ' Example: a blank EInvoiceBuyerRegType cell takes the customer's EInvoiceRegType.
                If Not String.IsNullOrEmpty(myEInvoiceBuyerRegType) Then
                    MyAcCSM.EInvoiceBuyerRegType = myEInvoiceBuyerRegType
                Else
                    MyAcCSM.EInvoiceBuyerRegType = myCustomer.EInvoiceRegType
                End If
                ' All four buyer registration numbers come from the customer record.
                MyAcCSM.EInvoiceBuyerRegNumber_NRIC = myCustomer.EInvoiceRegNumber_NRIC
                MyAcCSM.EInvoiceBuyerRegNumber_PASSPORT = myCustomer.EInvoiceRegNumber_PASSPORT
                MyAcCSM.EInvoiceBuyerRegNumber_BRN = myCustomer.EInvoiceRegNumber_BRN
                MyAcCSM.EInvoiceBuyerRegNumber_ARMY = myCustomer.EInvoiceRegNumber_ARMY
                ' The buyer SST number uses "NA" when the customer has none. The file's SST column
                ' is not read.
                If Not String.IsNullOrEmpty(myCustomer.EInvoiceRegSSTNumber) Then
                    MyAcCSM.EInvoiceRegSSTNumber_Buyer = myCustomer.EInvoiceRegSSTNumber
                Else
                    MyAcCSM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                ' The email falls back to the customer record when the file cell is empty.
                If Not String.IsNullOrEmpty(myEInvoiceRegEmail_Buyer) Then
                    MyAcCSM.EInvoiceRegEmail_Buyer = myEInvoiceRegEmail_Buyer
                Else
                    MyAcCSM.EInvoiceRegEmail_Buyer = myCustomer.EInvoiceRegEmail
                End If
                ' The buyer address lines come from the customer record and never from the file.
                MyAcCSM.EInvoiceAddressLine0_Buyer = myCustomer.EInvoiceAddressLine0
                MyAcCSM.EInvoiceAddressLine1_Buyer = myCustomer.EInvoiceAddressLine1
                MyAcCSM.EInvoiceAddressLine2_Buyer = myCustomer.EInvoiceAddressLine2
                MyAcCSM.EInvoiceAddressPostalZone_Buyer = myCustomer.EInvoiceAddressPostalZone
                MyAcCSM.EInvoiceAddressCityName_Buyer = myCustomer.EInvoiceAddressCityName
                ' State and country are the only buyer fields with a fixed default instead of a
                ' customer fallback.
                If Not String.IsNullOrEmpty(myAcEInvoiceAddressStateID_Buyer) Then
                    MyAcCSM.AcEInvoiceAddressStateID_Buyer = myAcEInvoiceAddressStateID_Buyer
                Else
                    ' When the file gives no state, "00" is stored. When it gives no country,
                    ' "MYS" is stored below.
                    MyAcCSM.AcEInvoiceAddressStateID_Buyer = "00"
                End If
                If Not String.IsNullOrEmpty(myAcEInvoiceAddressCountryID_Buyer) Then
                    MyAcCSM.AcEInvoiceAddressCountryID_Buyer = myAcEInvoiceAddressCountryID_Buyer
                Else
                    MyAcCSM.AcEInvoiceAddressCountryID_Buyer = "MYS"
                End If
                ' The contact number falls back to the customer record.
                If Not String.IsNullOrEmpty(myEInvoiceRegContactNumber_Buyer) Then
                    MyAcCSM.EInvoiceRegContactNumber_Buyer = myEInvoiceRegContactNumber_Buyer
                Else
                    MyAcCSM.EInvoiceRegContactNumber_Buyer = myCustomer.EInvoiceRegContactNumber
                End If

                ' The version is read from the shared e-invoice client, so every document in the
                ' run gets the same value.
                MyAcCSM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                ' An empty or "0" refund receipt number selects type "01". Any other value selects
                ' "04", which turns on the match details below and the credit-note sign changes
                ' for line and total e-invoice amounts.
                If String.IsNullOrEmpty(myRefundReceiptNo) Or myRefundReceiptNo.Equals("0") Then
                    MyAcCSM.AcEInvoiceDocumentTypeID = "01"
                Else
                    MyAcCSM.AcEInvoiceDocumentTypeID = "04"
                End If
                ' The e-invoice document number is the import DocumentNo itself.
                MyAcCSM.EInvoiceDocumentNumber = MyAcCSM.DocumentNo
                MyAcCSM.EInvoiceValidationUUID_Original = String.Empty
                MyAcCSM.EInvoiceCancelReason = String.Empty
                ' EInvoiceDate is the file's date at midnight.
                MyAcCSM.EInvoiceDate = pDocumentDate
                ' The e-invoice date comes from the file, while its time of day is the clock time
                ' at import.
                MyAcCSM.EInvoiceDateTime = New DateTime(pDocumentDate.Year, pDocumentDate.Month, pDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                MyAcCSM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The currency comes from the company settings, at a fixed rate of 1.0.
                MyAcCSM.AcEInvoiceCurrencyID = myCompanySetting.AcCurrencyID
                MyAcCSM.EInvoiceCurrencyRate = 1.0
                MyAcCSM.AcEInvoiceBillingFrequencyID = String.Empty
                MyAcCSM.EInvoiceBillingPeriodStartDate = Nothing
                MyAcCSM.EInvoiceBillingPeriodEndDate = Nothing
                ' The document-level tax type is fixed at "06". Each line's own tax type also
                ' defaults to "06" when its cell is blank.
                MyAcCSM.AcEInvoiceItemTaxTypeID_Document = "06"
                ' These e-invoice totals start at 0. The block after the payment loop sets them
                ' again from the lines and payments.
                MyAcCSM.EInvoiceDocumentTaxAmountPerTaxType = 0.0
                MyAcCSM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0
                MyAcCSM.EInvoiceDocumentTaxExemptionDetails = Nothing
                MyAcCSM.EInvoiceDocumentAmountExemptedFromTax = 0.0
                MyAcCSM.EInvoiceTotalExcludingTax = 0.0
                MyAcCSM.EInvoiceTotalIncludingTax = 0.0
                MyAcCSM.EInvoiceTotalNetAmount = 0.0
                MyAcCSM.EInvoiceTotalDiscountValue = 0.0
                MyAcCSM.EInvoiceTotalFeeChargeAmount = 0.0
                MyAcCSM.EInvoiceTotalTaxAmount = 0.0
                MyAcCSM.EInvoiceTotalPayableAmount = 0.0
                MyAcCSM.EInvoiceRoundingAmount = 0.0
                ' The payment mode, bank account and terms are left empty.
                MyAcCSM.AcEInvoicePaymentModeID = String.Empty
                MyAcCSM.EInvoiceSupplierBankAccountNumber = String.Empty
                MyAcCSM.EInvoicePaymentTerms = String.Empty
                MyAcCSM.EInvoicePrePaymentAmount = 0.0
                MyAcCSM.EInvoicePrePaymentDate = Nothing
                MyAcCSM.EInvoicePrePaymentDateTime = Nothing
                MyAcCSM.EInvoicePrePaymentReferenceNumber = Nothing
                MyAcCSM.EInvoiceBillReferenceNumber = Nothing
                ' No separate shipping recipient is used. Billing is marked as the same as
                ' shipping, and all recipient fields stay empty.
                MyAcCSM.EInvoiceIsShippingRecipientApplicable = "N"
                MyAcCSM.EInvoiceIsBillingSameAsShipping = "Y"
                MyAcCSM.EInvoiceShippingRecipientName = String.Empty
                MyAcCSM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                MyAcCSM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                MyAcCSM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                MyAcCSM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                MyAcCSM.EInvoiceShippingRecipientAddressCityName = String.Empty
                MyAcCSM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                MyAcCSM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                MyAcCSM.EInvoiceShippingRecipientTIN = String.Empty
                MyAcCSM.EInvoiceShippingRecipientRegNumber = String.Empty
                MyAcCSM.EInvoiceShippingRecipientIsMalaysian = "Y"
                MyAcCSM.EInvoiceShippingRecipientRegType = "BRN"
                MyAcCSM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                MyAcCSM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                MyAcCSM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                MyAcCSM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                ' The customs, trade-agreement and other-charges fields are set to empty or zero
                ' for every imported document.
                MyAcCSM.EInvoiceCustomsFormReferenceNumber = String.Empty
                MyAcCSM.EInvoiceIncoterms = String.Empty
                MyAcCSM.EInvoiceFreeTradeAgreement = String.Empty
                MyAcCSM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                MyAcCSM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                MyAcCSM.EInvoiceAdditionalDiscountAmount = 0.0
                MyAcCSM.EInvoiceAdditionalFeeAmount = 0.0
                MyAcCSM.EInvoiceOtherChargesIsEnabled = "N"
                MyAcCSM.EInvoiceOtherChargesAmount = 0.0
                MyAcCSM.EInvoiceOtherChargesReason = String.Empty
                ' All submission, validation, get-submission, cancel and process fields are set to
                ' empty, zero, "N" or Nothing.
                MyAcCSM.EInvoiceSubmissionUUID = String.Empty
                MyAcCSM.EInvoiceValidationUUID = String.Empty
                MyAcCSM.EInvoiceValidationDateTime = Nothing
                MyAcCSM.EInvoiceValidationDate = Nothing
                MyAcCSM.EInvoiceValidationLink = String.Empty
                MyAcCSM.EInvoiceSubmissionDocumentUUID = String.Empty
                MyAcCSM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                MyAcCSM.EInvoiceSubmissionDocumentIsRejected = "N"
                MyAcCSM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                MyAcCSM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                MyAcCSM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                MyAcCSM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                MyAcCSM.EInvoiceSubmissionRequestDate = Nothing
                MyAcCSM.EInvoiceSubmissionRequestBy = String.Empty
                MyAcCSM.EInvoiceSubmissionRequestBody = String.Empty
                MyAcCSM.EInvoiceSubmissionResponseDate = Nothing
                MyAcCSM.EInvoiceSubmissionResponseBy = String.Empty
                MyAcCSM.EInvoiceSubmissionResponseBody = String.Empty
                MyAcCSM.EInvoiceSubmissionResponseIsError = "N"
                MyAcCSM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                MyAcCSM.EInvoiceSubmissionResponseErrorCode = String.Empty
                MyAcCSM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                MyAcCSM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                MyAcCSM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                MyAcCSM.EInvoiceGetSubmissionRequestDate = Nothing
                MyAcCSM.EInvoiceGetSubmissionRequestBy = String.Empty
                MyAcCSM.EInvoiceGetSubmissionRequestBody = String.Empty
                MyAcCSM.EInvoiceGetSubmissionResponseDate = Nothing
                MyAcCSM.EInvoiceGetSubmissionResponseBy = String.Empty
                MyAcCSM.EInvoiceGetSubmissionResponseBody = Nothing
                MyAcCSM.EInvoiceGetSubmissionResponseIsError = "N"
                MyAcCSM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                MyAcCSM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                MyAcCSM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                MyAcCSM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                MyAcCSM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentCount = 0
                MyAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                MyAcCSM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0.0
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0.0
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0.0
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentTotal = 0.0
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                MyAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                MyAcCSM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                MyAcCSM.EInvoiceCancelRequestDate = Nothing
                MyAcCSM.EInvoiceCancelRequestBy = String.Empty
                MyAcCSM.EInvoiceCancelRequestBody = String.Empty
                MyAcCSM.EInvoiceCancelResponseDate = Nothing
                MyAcCSM.EInvoiceCancelResponseBy = String.Empty
                MyAcCSM.EInvoiceCancelResponseBody = String.Empty
                MyAcCSM.EInvoiceCancelResponseIsError = "N"
                MyAcCSM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                MyAcCSM.EInvoiceCancelResponseErrorCode = String.Empty
                MyAcCSM.EInvoiceCancelResponseErrorMessage = String.Empty
                MyAcCSM.EInvoiceCancelResponseErrorTarget = String.Empty
                MyAcCSM.EInvoiceCancelResponseErrorDetails = String.Empty
                MyAcCSM.EInvoiceProcessStamp = 0
                MyAcCSM.EInvoiceProcessName = String.Empty
                MyAcCSM.EInvoiceProcessBy = String.Empty
                MyAcCSM.EInvoiceProcessStartDate = Nothing
                MyAcCSM.EInvoiceProcessEndDate = Nothing
                MyAcCSM.EInvoiceProcessLog = String.Empty
                MyAcCSM.EInvoiceSEPSelfServiceUrl = String.Empty

                'Match Details
                If MyAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then
                    ' These values are used only when the document type is "04".
                    Dim pEInvoiceMatchType As String = "Cash Sales"
                    Dim pMatchReferenceNumber As String = MyAcCSM.RefundReceiptNo

                    MyAcCSM.EInvoiceMatchType = pEInvoiceMatchType
                    ' The match document number and the reference number both hold the refund
                    ' receipt number.
                    MyAcCSM.EInvoiceMatchDocumentNo = pMatchReferenceNumber
                    MyAcCSM.EInvoiceMatchReferenceNumber = pMatchReferenceNumber
                    ' The validation UUID is read from the cash sale whose document number equals
                    ' the refund receipt number. That number was cut to 20 characters earlier, so
                    ' the match only works within that length.
                    MyAcCSM.EInvoiceValidationUUID_Original = SmartIntegrationLib.GetAcCSM_EInvoiceValidationUUID(pMatchReferenceNumber, myDBConnection)
                Else
                    ' For type "01" the match fields are cleared, so no original validation UUID
                    ' is stored.
                    MyAcCSM.EInvoiceMatchType = String.Empty
                    MyAcCSM.EInvoiceMatchDocumentNo = String.Empty
                    MyAcCSM.EInvoiceMatchReferenceNumber = String.Empty
                    MyAcCSM.EInvoiceValidationUUID_Original = String.Empty
                End If

                ' The line counter restarts at 0 for each header row, so line numbers begin at 1
                ' in each document.
                Dim myAcCSDCounter As Integer = 0
                ' This running fee total feeds the credit-note fee amount. It adds each line's
                ' EInvoiceItemFeeChargeAmount, which is set to 0.0 further down.
                Dim myAcCSDTotalFee As Decimal = 0.0

                ' Each row is one item line from the sheet, in sheet order, already filtered to
                ' this DocumentNo.
                For Each csdRow As DataRow In paramCSD.Rows
                    ' The counter advances before the tax check, so an item dropped by that check
                    ' leaves a gap in ItemNo. For example, three items with the second dropped are
                    ' numbered 1 and 3.
                    myAcCSDCounter += 1

                    ' The stock ID and UOM are copied as text. They are used for the barcode and
                    ' account lookup below.
                    Dim pAcStockID = csdRow("AcStockID").ToString()
                    Dim pAcStockUOMID = csdRow("AcStockUOMID").ToString()
                    Dim pItemNotes = csdRow("ItemNotes").ToString()
                    Dim pItemQuantity As Decimal = 0.0
                    Dim pItemPrice As Decimal = 0.0

                    ' This string is not used afterwards. The discount is read again from the cell
                    ' further down.
                    Dim pItemDiscountAmountStr = csdRow("ItemDiscountAmount").ToString()

                    Dim pItemDiscountAmount As Decimal = 0.0
                    Dim pTaxType As String = ""
                    Dim pItemGSTPercent As Decimal = 0.0
                    Dim pItemTaxAmountDec As Decimal = 0.0

                    ' ToString turns a DBNull cell into an empty string, so an empty cell and a
                    ' DBNull cell are both treated as blank.
                    If Not String.IsNullOrEmpty(csdRow("ItemQuantity").ToString()) Then
                        ' A blank quantity, price or discount counts as zero. Non-numeric text
                        ' makes Convert.ToDecimal throw, which fails the whole document.
                        pItemQuantity = Convert.ToDecimal(csdRow("ItemQuantity"))
                    End If

                    If Not String.IsNullOrEmpty(csdRow("ItemPrice").ToString()) Then
                        pItemPrice = Convert.ToDecimal(csdRow("ItemPrice"))
                    End If

                    If Not String.IsNullOrEmpty(csdRow("ItemDiscountAmount").ToString()) Then
                        pItemDiscountAmount = Convert.ToDecimal(csdRow("ItemDiscountAmount"))
                    End If

                    ' TaxType is a required item column, so this test passes for every row that
                    ' reaches DoCalculate.
                    If csdRow.Table.Columns.IndexOf("TaxType") >= 0 Then
                        ' A blank TaxType means the line has no tax. AcTaxID is left empty, the
                        ' percent stays 0, and the file's ItemTaxAmount is ignored.
                        If Not csdRow("TaxType").ToString().Trim() = String.Empty Then
                            ' Any non-blank TaxType, after trimming, is looked up in AcTax.
                            Dim myCheckValidTaxTypeDT As New DataTable()
                            Dim myCheckValidTaxTypeCmd As SymeTra = New SymeTra("SELECT 1 AS Result FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            myCheckValidTaxTypeCmd.SetParameter("AcTaxID", csdRow("TaxType").ToString().Trim(), True)
                            Dim myCheckValidTaxTypeCmdScript As String = myCheckValidTaxTypeCmd.GenerateScript(False)

                            ' myConnection is not opened in this class. Fill opens and closes it
                            ' for each query, which means two round trips per taxed line.
                            Using myCheckValidTaxTypeCmdSDA As New SqlDataAdapter(myCheckValidTaxTypeCmdScript, myConnection)
                                myCheckValidTaxTypeCmdSDA.Fill(myCheckValidTaxTypeDT)
                                Application.DoEvents()
                            End Using
                            ' Example: three lines where the second has an unknown TaxType give a
                            ' document with two lines, numbered 1 and 3.
                            If myCheckValidTaxTypeDT.Rows.Count = 0 Then
                                ' A TaxType not found in AcTax drops the item from the document
                                ' entirely. Its amount then leaves the totals, which usually stops
                                ' them matching the payments, so the document is skipped as a
                                ' mismatch.
                                Continue For
                            Else
                                ' The trimmed TaxType is the value stored as the line's AcTaxID.
                                pTaxType = csdRow("TaxType").ToString().Trim()
                            End If

                            ' The second query reads TaxPercent for the same ID that was just
                            ' confirmed.
                            Dim myTaxDt As New DataTable()
                            Dim myTaxCmd As SymeTra = New SymeTra("SELECT TaxPercent FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            myTaxCmd.SetParameter("AcTaxID", pTaxType, True)
                            Dim myTaxCmdScript As String = myTaxCmd.GenerateScript(False)

                            Using myTaxSDA As New SqlDataAdapter(myTaxCmdScript, myConnection)
                                myTaxSDA.Fill(myTaxDt)
                                Application.DoEvents()
                            End Using

                            ' A row is present here because the same AcTaxID was just found by the
                            ' check above.
                            pItemGSTPercent = CDec(myTaxDt.Rows(0)("TaxPercent").ToString())

                            ' A blank ItemTaxAmount leaves the tax at 0, even when the TaxType is
                            ' valid.
                            If Not String.IsNullOrEmpty(csdRow("ItemTaxAmount").ToString()) Then
                                ' The tax amount is taken from the file as given. TaxPercent is
                                ' only stored and is not used to work the amount out. Unparsable
                                ' text gives zero tax.
                                If Not Decimal.TryParse(csdRow("ItemTaxAmount").ToString(), pItemTaxAmountDec) Then
                                    pItemTaxAmountDec = 0.0
                                End If
                            End If
                        End If
                    End If

                    ' If the stock lookup returns several rows, the last one wins. If it returns
                    ' none, the barcode stays blank and the item uses the company's sales account.
                    Dim myViewStockForSKU As DataTable = SmartIntegrationLib.GetStockInfo(pAcCompanyID, pAcStockID, pAcStockUOMID, myDBConnection)
                    ' Example: when GetStockInfo returns no rows, StockBarcode is stored empty and
                    ' AccountNoItem is the company's sales account.
                    Dim pItemSKU As String = String.Empty
                    Dim pAccountNoItem As String = myCompanySetting.AccountNoSales
                    ' The item classification and tax type are read from the file and replaced
                    ' with defaults further down when blank.
                    Dim pEInvoiceItemClassificationID As String = csdRow("AcEInvoiceItemClassificationID").ToString()
                    Dim pEInvoiceItemTaxTypeID As String = csdRow("AcEInvoiceItemTaxTypeID").ToString()

                    ' Each returned row overwrites both values, so only the last row's barcode and
                    ' account are used.
                    For Each myItemRow As DataRow In myViewStockForSKU.Rows
                        pItemSKU = myItemRow("StockBarcode").ToString()
                        pAccountNoItem = myItemRow("AccountNoSales").ToString()
                    Next

                    Dim myNewAcCSD As New Models.AcCSD()
                    myNewAcCSD.DocumentNo = MyAcCSM.DocumentNo
                    ' ItemNo and ItemDisplaySeq are both set from the same counter, gaps included.
                    myNewAcCSD.ItemNo = myAcCSDCounter
                    myNewAcCSD.RecNo = String.Empty
                    myNewAcCSD.ItemDisplaySeq = myAcCSDCounter
                    myNewAcCSD.AcCompanyID = pAcCompanyID
                    myNewAcCSD.AcStockID = pAcStockID
                    myNewAcCSD.AcStockUOMID = pAcStockUOMID
                    myNewAcCSD.StockBarcode = pItemSKU
                    myNewAcCSD.ItemNotes = pItemNotes
                    myNewAcCSD.ItemQuantity = pItemQuantity
                    myNewAcCSD.ItemPrice = pItemPrice
                    ' Worked example: quantity 3 at price 2.50 gives ItemAmount 7.50. A discount
                    ' of 0.50 gives ItemTotal 7.00, and a file tax of 0.42 gives ItemTotalWithGST
                    ' 7.42.
                    myNewAcCSD.ItemAmount = pItemPrice * pItemQuantity
                    ' ItemDiscountType holds the discount amount written as text, using the
                    ' current culture's number format.
                    myNewAcCSD.ItemDiscountType = pItemDiscountAmount.ToString()
                    myNewAcCSD.ItemDiscountAmount = pItemDiscountAmount
                    ' The whole discount goes into the first of the three discount slots. The
                    ' other slots and all three percents are 0.
                    myNewAcCSD.ItemDiscount1Amount = myNewAcCSD.ItemDiscountAmount
                    myNewAcCSD.ItemDiscount2Amount = 0.0
                    myNewAcCSD.ItemDiscount3Amount = 0.0
                    myNewAcCSD.ItemDiscount1Percent = 0.0
                    myNewAcCSD.ItemDiscount2Percent = 0.0
                    myNewAcCSD.ItemDiscount3Percent = 0.0
                    ' Both branches give the amount minus the discount, so the sign of the
                    ' quantity does not change the formula. A return of -2 at 3.00 with no
                    ' discount gives -6.00.
                    If myNewAcCSD.ItemQuantity < 0 Then
                        myNewAcCSD.ItemTotal = myNewAcCSD.ItemAmount - myNewAcCSD.ItemDiscountAmount
                    Else
                        myNewAcCSD.ItemTotal = myNewAcCSD.ItemAmount - myNewAcCSD.ItemDiscountAmount
                    End If
                    myNewAcCSD.ItemPromotionPrice = 0.0
                    myNewAcCSD.AcSalesmanID = MyAcCSM.AcSalesmanID
                    myNewAcCSD.AcDiscountCode = String.Empty
                    myNewAcCSD.DiscountReason = String.Empty
                    myNewAcCSD.VoidReason = String.Empty
                    myNewAcCSD.CreateBy = myUserID
                    myNewAcCSD.CreateDate = myNow
                    myNewAcCSD.EditBy = myUserID
                    myNewAcCSD.EditDate = myNow
                    myNewAcCSD.Stamp = 0
                    ' A line with no tax, or an empty TaxType, stores an empty AcTaxID.
                    myNewAcCSD.AcTaxID = pTaxType
                    myNewAcCSD.MatchIsActive = "N"
                    myNewAcCSD.MatchType = String.Empty
                    myNewAcCSD.MatchDocumentNo = String.Empty
                    myNewAcCSD.MatchItemNo = 0
                    ' Prices are marked as tax-exclusive. The tax from the file is added on top in
                    ' the with-GST fields below.
                    myNewAcCSD.ItemIsGSTInclusive = "N"
                    myNewAcCSD.ItemIsCapitalGoods = "N"
                    myNewAcCSD.ItemGSTPercent = pItemGSTPercent
                    myNewAcCSD.ItemPriceInput = myNewAcCSD.ItemPrice
                    ' Example: price 2.50 and file tax 0.42 give ItemPriceWithGST 2.92. The whole
                    ' line's tax is added to the unit price, not tax divided by quantity.
                    myNewAcCSD.ItemPriceWithGST = myNewAcCSD.ItemPrice + pItemTaxAmountDec
                    myNewAcCSD.ItemPriceWithoutGST = myNewAcCSD.ItemPrice
                    myNewAcCSD.ItemDiscountAmountWithGST = myNewAcCSD.ItemDiscountAmount
                    myNewAcCSD.ItemDiscountAmountWithoutGST = myNewAcCSD.ItemDiscountAmount
                    myNewAcCSD.ItemTotalWithGST = myNewAcCSD.ItemTotal + pItemTaxAmountDec
                    myNewAcCSD.ItemTotalWithoutGST = myNewAcCSD.ItemTotal
                    myNewAcCSD.ItemGSTAmount = pItemTaxAmountDec
                    myNewAcCSD.ItemLocalGSTAmount = pItemTaxAmountDec
                    ' A stock record with an empty sales account falls back to the company's sales
                    ' account.
                    If pAccountNoItem = String.Empty Then
                        myNewAcCSD.AccountNoItem = myCompanySetting.AccountNoSales
                    Else
                        myNewAcCSD.AccountNoItem = pAccountNoItem
                    End If
                    ' Every line posts its tax to the company's output control account, whether or
                    ' not it has tax.
                    myNewAcCSD.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                    myNewAcCSD.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    myNewAcCSD.AcAccountJobID = myCompanySetting.AcAccountJobID
                    myNewAcCSD.AcDocumentChannelID = Nothing
                    myNewAcCSD.AcSalesmanID02 = String.Empty
                    myNewAcCSD.SalesmanCommissionAmount = 0.0
                    myNewAcCSD.SalesmanCommissionAmount02 = 0.0
                    myNewAcCSD.AcTariffID = String.Empty
                    myNewAcCSD.ItemRemark3 = String.Empty

                    'EInvoice-calculation-specific logic
                    myNewAcCSD.AcEInvoiceItemClassificationID = IIf(String.IsNullOrEmpty(pEInvoiceItemClassificationID), "022", pEInvoiceItemClassificationID)
                    ' The e-invoice description is capped at 300 characters, and the measurement
                    ' below at 5 characters of the UOM.
                    If myNewAcCSD.ItemNotes.Length <= 300 Then
                        myNewAcCSD.EInvoiceItemDescription = myNewAcCSD.ItemNotes
                    Else
                        myNewAcCSD.EInvoiceItemDescription = myNewAcCSD.ItemNotes.Substring(0, 300)
                    End If
                    ' The e-invoice unit price is the tax-exclusive price.
                    myNewAcCSD.EInvoiceItemUnitPrice = myNewAcCSD.ItemPriceWithoutGST
                    myNewAcCSD.AcEInvoiceItemTaxTypeID = IIf(String.IsNullOrEmpty(pEInvoiceItemTaxTypeID), "06", pEInvoiceItemTaxTypeID)
                    ' The e-invoice tax rate is the TaxPercent stored from AcTax, or 0 for a line
                    ' with no tax.
                    myNewAcCSD.EInvoiceItemTaxRate = myNewAcCSD.ItemGSTPercent
                    myNewAcCSD.EInvoiceItemTaxAmount = myNewAcCSD.ItemGSTAmount
                    myNewAcCSD.EInvoiceItemTaxExemptionDetails = String.Empty
                    myNewAcCSD.EInvoiceItemAmountExemptedFromTax = 0.0
                    ' The e-invoice subtotal is before discount: 2.50 × 3 gives 7.50, while
                    ' EInvoiceItemTotalExcludingTax is 7.00 after a 0.50 discount.
                    myNewAcCSD.EInvoiceItemSubTotal = myNewAcCSD.ItemPriceWithoutGST * myNewAcCSD.ItemQuantity
                    myNewAcCSD.EInvoiceItemTotalExcludingTax = myNewAcCSD.ItemTotalWithoutGST
                    myNewAcCSD.EInvoiceItemQuantity = myNewAcCSD.ItemQuantity
                    ' Example: a UOM of "CARTON" is sent as "CARTO".
                    If myNewAcCSD.AcStockUOMID.Length <= 5 Then
                        myNewAcCSD.EInvoiceItemMeasurement = myNewAcCSD.AcStockUOMID
                    Else
                        myNewAcCSD.EInvoiceItemMeasurement = myNewAcCSD.AcStockUOMID.Substring(0, 5)
                    End If
                    myNewAcCSD.EInvoiceItemDiscountRate = 0.0
                    myNewAcCSD.EInvoiceItemDiscountAmount = myNewAcCSD.ItemDiscountAmount
                    myNewAcCSD.EInvoiceItemFeeChargeRate = 0.0
                    ' Line fee charges are 0, so the aggregated fee total further down also stays
                    ' 0.
                    myNewAcCSD.EInvoiceItemFeeChargeAmount = 0.0
                    myNewAcCSD.EInvoiceItemProductTariffCode = String.Empty
                    myNewAcCSD.AcEInvoiceItemOriginCountryID = String.Empty
                    myNewAcCSD.AcINCardPointExemptID = String.Empty

                    If MyAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then
                        ' For type "04", the line's quantity, subtotal, excluding-tax total and
                        ' tax are negated. A refund line with quantity -2 and tax -0.28 is
                        ' reported with quantity 2 and tax 0.28. The discount amount keeps its
                        ' sign.
                        myNewAcCSD.EInvoiceItemTaxAmount = myNewAcCSD.ItemGSTAmount * -1
                        ' The subtotal is negated after multiplying, so -2 × 3.00 = -6.00 is
                        ' reported as 6.00.
                        myNewAcCSD.EInvoiceItemSubTotal = myNewAcCSD.ItemPriceWithoutGST * myNewAcCSD.ItemQuantity * -1
                        myNewAcCSD.EInvoiceItemTotalExcludingTax = myNewAcCSD.ItemTotalWithoutGST * -1
                        myNewAcCSD.EInvoiceItemDiscountAmount = myNewAcCSD.ItemDiscountAmount
                        ' The exempted amount stays 0 for credit-note lines as well.
                        myNewAcCSD.EInvoiceItemAmountExemptedFromTax = 0.0
                        myNewAcCSD.EInvoiceItemQuantity = myNewAcCSD.ItemQuantity * -1
                    End If

                    'Aggregate Fee Charge & Other Charges
                    myAcCSDTotalFee = myAcCSDTotalFee + myNewAcCSD.EInvoiceItemFeeChargeAmount

                    ' A line dropped by the tax check never reaches this Add, so it is not in any
                    ' total below.
                    myAcCSD.Add(myNewAcCSD)
                Next

                ' The payment counter restarts for each header row, so payment lines are numbered
                ' 1 to n in each document.
                Dim myAcCSMPaymentCounter As Integer = 0

                ' Payment rows are already filtered to this DocumentNo and limited to the four
                ' columns chosen in DoSyncData.
                For Each paymentRow As DataRow In paramCSMPayment.Rows
                    ' Payment lines are numbered 1 to n in sheet order. The sheet's own ItemNo
                    ' column is not used for numbering.
                    myAcCSMPaymentCounter += 1

                    Dim pAcPaymentCode As String = paymentRow("AcPaymentCode").ToString()
                    Dim pAmount As Decimal = 0.0
                    Dim pCardNo As String = String.Empty
                    Dim pApprovalCode As String = String.Empty

                    If paymentRow.Table.Columns.IndexOf("CardNo") > -1 Then
                        pCardNo = paymentRow("CardNo").ToString()
                        ' A card number longer than 50 characters would be cut to its first 50.
                        If pCardNo.Length > 50 Then pCardNo = pCardNo.Substring(0, 50)
                    End If
                    If paymentRow.Table.Columns.IndexOf("ApprovalCode") > -1 Then pApprovalCode = paymentRow("ApprovalCode").ToString()
                    ' A blank Amount counts as 0. Non-numeric text makes Convert.ToDecimal throw,
                    ' and the whole document fails.
                    If Not String.IsNullOrEmpty(paymentRow("Amount").ToString()) Then
                        pAmount = Convert.ToDecimal(paymentRow("Amount"))
                    End If

                    ' A new AcPayment is created here but is replaced by the result of
                    ' GetAcPayment on the next line.
                    Dim myNewAcCSMPayment As New Models.AcCSMPayment()
                    Dim MyAcPayment As New Models.AcPayment()
                    ' Payment codes were checked against the database before DoCalculate runs. If
                    ' GetAcPayment's query throws, that error passes through and fails the document.
                    MyAcPayment = GetAcPayment(pAcPaymentCode, myDBConnection)

                    myNewAcCSMPayment.DocumentNo = MyAcCSM.DocumentNo
                    ' The sheet's ItemNo value is not read, so two sheets that number payments
                    ' differently produce the same ItemNo values.
                    myNewAcCSMPayment.ItemNo = myAcCSMPaymentCounter
                    myNewAcCSMPayment.AcPaymentCode = pAcPaymentCode
                    ' PaymentType from AcPayment decides whether the amount counts as cash, card
                    ' or other in the header.
                    myNewAcCSMPayment.PaymentType = MyAcPayment.PaymentType
                    myNewAcCSMPayment.Amount = pAmount
                    myNewAcCSMPayment.CardNo = pCardNo
                    myNewAcCSMPayment.ApprovalCode = pApprovalCode
                    myNewAcCSMPayment.BankCharges = 0.0
                    myNewAcCSMPayment.BankName = String.Empty
                    myNewAcCSMPayment.CardName = String.Empty
                    ' The flag is copied from AcPayment and checked against "Y" when the
                    ' prepayment amount is worked out.
                    myNewAcCSMPayment.IsExcludeEInvoiceAmount = MyAcPayment.IsExcludeEInvoiceAmount

                    ' Payments are kept in sheet order, the same order as their ItemNo values.
                    myAcCSMPayment.Add(myNewAcCSMPayment)
                Next

                ' Worked example: two lines with totals 7.00 and 3.00, taxes 0.42 and 0.20, and a
                ' service charge of 1.00. AmountGross is 10.00, AmountGST is 0.62, AmountNet is
                ' 11.62, and with a cent balance of -0.02 AmountFinal is 11.60.
                MyAcCSM.AmountGross = myAcCSD.Sum(Function(x) x.ItemTotal)
                MyAcCSM.AmountItemDiscountTotal = myAcCSD.Sum(Function(x) x.ItemDiscountAmount)
                MyAcCSM.AmountItemAmountTotal = myAcCSD.Sum(Function(x) x.ItemAmount)

                ' The service charge is stored as read, with no tax applied to it.
                MyAcCSM.AmountServiceCharge = myServiceCharge

                ' AmountNet uses the lines' with-tax totals, so a line's file tax enters the bill
                ' only through ItemTotalWithGST.
                MyAcCSM.AmountNet = myAcCSD.Sum(Function(x) x.ItemTotalWithGST) + myServiceCharge
                MyAcCSM.AmountCentBalance = myAmountCentBalance
                ' AmountFinal is the same sum that DoSyncData compares with the payment total.
                MyAcCSM.AmountFinal = MyAcCSM.AmountNet + myAmountCentBalance
                MyAcCSM.AmountGST = myAcCSD.Sum(Function(x) x.ItemGSTAmount)
                MyAcCSM.AmountLocalGST = MyAcCSM.AmountGST
                ' All lines are tax-exclusive, so the exclusive tax figures equal AmountGST.
                MyAcCSM.AmountGSTExclusive = MyAcCSM.AmountGST
                MyAcCSM.AmountLocalGSTExclusive = MyAcCSM.AmountGST
                ' There is no service-charge tax, so the service charge with and without tax is
                ' the same value.
                MyAcCSM.AmountServiceChargeWithGSTAmount = MyAcCSM.AmountServiceCharge
                MyAcCSM.AmountServiceChargeWithoutGSTAmount = MyAcCSM.AmountServiceCharge
                MyAcCSM.AmountGSTTotal = MyAcCSM.AmountGST

                ' With no payment rows, AmountCash, AmountCard and AmountOther are left as the new
                ' AcCSM holds them.
                If myAcCSMPayment.Count > 0 Then
                    ' PaymentType is compared as exact text. "CHEQUE" payments count in none of
                    ' the three amounts, and any type other than CASH, CARD or CHEQUE counts as
                    ' other.
                    Dim cashAmount As Decimal = myAcCSMPayment.Where(Function(p) p.PaymentType = "CASH").Sum(Function(p) p.Amount)
                    ' Example: payments CASH 5.00, CARD 6.60 and CHEQUE 2.00 give AmountCash 5.00,
                    ' AmountCard 6.60 and AmountOther 0.
                    Dim cardAmount As Decimal = myAcCSMPayment.Where(Function(p) p.PaymentType = "CARD").Sum(Function(p) p.Amount)
                    Dim otherAmount As Decimal = myAcCSMPayment.Where(Function(p) p.PaymentType <> "CASH" AndAlso p.PaymentType <> "CARD" AndAlso p.PaymentType <> "CHEQUE").Sum(Function(p) p.Amount)

                    If Not IsDBNull(cashAmount) Then MyAcCSM.AmountCash = cashAmount
                    If Not IsDBNull(cardAmount) Then MyAcCSM.AmountCard = cardAmount
                    If Not IsDBNull(otherAmount) Then MyAcCSM.AmountOther = otherAmount
                End If

                ' The document-level tax-per-type figures stay 0, and the exemption details become
                ' empty.
                MyAcCSM.EInvoiceDocumentTaxAmountPerTaxType = 0.0
                MyAcCSM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0
                MyAcCSM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                MyAcCSM.EInvoiceDocumentAmountExemptedFromTax = 0.0
                ' AmountDiscount is not assigned in this method, so the total discount is the item
                ' discounts plus whatever AcCSM holds there. With item discounts of 0.50 that adds
                ' to 0.50.
                MyAcCSM.EInvoiceTotalDiscountValue = MyAcCSM.AmountItemDiscountTotal + MyAcCSM.AmountDiscount
                MyAcCSM.EInvoiceTotalFeeChargeAmount = 0.0
                ' The rounding amount is the file's cent balance. For example, -0.02 is reported
                ' as -0.02 for type "01".
                MyAcCSM.EInvoiceRoundingAmount = MyAcCSM.AmountCentBalance
                MyAcCSM.EInvoiceTotalTaxAmount = MyAcCSM.AmountGSTTotal
                ' The e-invoice net amount is the sum of price times quantity before any discount.
                ' The excluding-tax total subtracts only the header discount.
                MyAcCSM.EInvoiceTotalNetAmount = MyAcCSM.AmountItemAmountTotal
                ' Example: an AmountItemAmountTotal of 10.50 gives an excluding-tax total of 10.50
                ' less the header discount, not 10.00, because item discounts are not taken off
                ' here.
                MyAcCSM.EInvoiceTotalExcludingTax = MyAcCSM.AmountItemAmountTotal - MyAcCSM.AmountDiscount
                ' For type "01" the including-tax total is AmountNet, which does not include the
                ' cent balance.
                MyAcCSM.EInvoiceTotalIncludingTax = MyAcCSM.AmountNet

                ' PrePaymentAmount starts at 0, so a document without flagged payments has no
                ' prepayment.
                Dim PrePaymentAmount As Decimal = 0.0

                ' Payments whose code is flagged IsExcludeEInvoiceAmount "Y" count as prepayment
                ' and are taken out of the e-invoice payable amount.
                PrePaymentAmount = myAcCSMPayment.Where(Function(x) x.IsExcludeEInvoiceAmount = "Y").Sum(Function(x) x.Amount)

                PrePaymentAmount = Convert.ToDecimal(PrePaymentAmount)

                ' AmountOtherBalance is not assigned in this method. With a flagged payment of
                ' 5.00 and AmountOtherBalance 0, the prepayment is 5.00.
                MyAcCSM.EInvoicePrePaymentAmount = PrePaymentAmount - MyAcCSM.AmountOtherBalance

                ' Type "01" gets its payable amount here. Type "04" gets its own rule in the
                ' credit-note block below.
                If Not MyAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then
                    ' Worked example: with AmountFinal 11.60 and a flagged payment of 5.00, the
                    ' payable amount is 6.60. A flagged payment of 20.00 floors the payable amount
                    ' at 0.
                    If MyAcCSM.AmountFinal >= PrePaymentAmount Then
                        MyAcCSM.EInvoiceTotalPayableAmount = Convert.ToDecimal(MyAcCSM.AmountFinal) - PrePaymentAmount
                    Else
                        MyAcCSM.EInvoiceTotalPayableAmount = 0.0
                    End If
                End If

                'Credit Note Calk
                If MyAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then
                    ' Example: a refund line of -2 × 3.00 with tax -0.36 gives AmountNet -6.36 and
                    ' AmountGSTTotal -0.36. The net and excluding-tax totals are then (-6.36 +
                    ' 0.36) × -1 = 6.00.
                    MyAcCSM.EInvoiceTotalNetAmount = (MyAcCSM.AmountNet - MyAcCSM.AmountGSTTotal) * -1
                    MyAcCSM.EInvoiceTotalExcludingTax = (MyAcCSM.AmountNet - MyAcCSM.AmountGSTTotal) * -1
                    ' With a cent balance of 0, AmountFinal -6.36 is reported as an including-tax
                    ' total of 6.36.
                    MyAcCSM.EInvoiceTotalIncludingTax = MyAcCSM.AmountFinal * -1
                    ' Math.Abs makes the discount total positive, whatever sign the refund's
                    ' discounts carry.
                    MyAcCSM.EInvoiceTotalDiscountValue = Math.Abs(MyAcCSM.AmountItemDiscountTotal + MyAcCSM.AmountDiscount)
                    ' The prepayment is negated for credit notes, so a flagged refund payment of
                    ' -6.36 with no other balance gives 6.36.
                    MyAcCSM.EInvoicePrePaymentAmount = (PrePaymentAmount - MyAcCSM.AmountOtherBalance) * -1
                    ' Example: AmountFinal -6.36 with no flagged payments gives -6.36 - 0 = -6.36.
                    ' An AmountFinal above the prepayment gives 0.
                    If MyAcCSM.AmountFinal <= PrePaymentAmount Then
                        MyAcCSM.EInvoiceTotalPayableAmount = MyAcCSM.AmountFinal - PrePaymentAmount
                    Else
                        MyAcCSM.EInvoiceTotalPayableAmount = 0.0
                    End If
                    ' The additional fee is 0.0 and the line fees sum to 0, so this evaluates to
                    ' 0.
                    MyAcCSM.EInvoiceTotalFeeChargeAmount = (MyAcCSM.EInvoiceAdditionalFeeAmount + myAcCSDTotalFee) * -1
                    ' The credit-note tax and rounding amounts are the header values negated, for
                    ' example -0.36 becomes 0.36 and -0.02 becomes 0.02.
                    MyAcCSM.EInvoiceTotalTaxAmount = MyAcCSM.AmountGSTTotal * -1
                    MyAcCSM.EInvoiceRoundingAmount = MyAcCSM.AmountCentBalance * -1
                End If

                ' The outputs are overwritten on every header row, so the caller gets the document
                ' built from the last row.
                paramAcCSM = MyAcCSM
                ' The line and payment lists are replaced together with the header, so all three
                ' always come from the same header row.
                paramAcCSD = myAcCSD
                paramAcCSMPayment = myAcCSMPayment
            Next

            ' This is reached only after the loop has finished. A paramCSM with no rows also
            ' returns True, with the outputs unchanged.
            myValid = True

        Catch ex As Exception
            ' Only the exception message is passed back. DoSyncData raises it again only when the
            ' totals match.
            paramError = ex.Message
            myValid = False
        End Try

        Return myValid

    End Function

    ''' <summary>
    ''' Inserts one document as a header row, its item lines and its payment lines, in that order.
    ''' It returns False with paramError set when any step throws.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCSM As Models.AcCSM,
                                 ByRef paramMyAcCSD As List(Of Models.AcCSD),
                                 ByRef paramMyAcCSMPayment As List(Of Models.AcCSMPayment),
                                 ByRef paramError As String) As Boolean
        ' The result stays False unless the commit is reached.
        Dim myResult As Boolean = False

        Try
            ' WHERE 1 = 2 returns no rows, only the column layout, so Fill gives empty tables with
            ' the right columns for the new rows.
            Dim myCsmSQLString As String = "SELECT * FROM AcCSM WHERE 1 = 2"
            ' The item and payment tables are fetched the same way, each by its own adapter, so
            ' each has its own INSERT.
            Dim myCsdSQLString As String = "SELECT * FROM AcCSD WHERE 1 = 2"
            Dim myPaymentSQLString As String = "SELECT * FROM AcCSMPayment WHERE 1 = 2"

            ' The connection is opened here so that Fill and every Update run inside one
            ' transaction.
            Using myConnection As New SqlConnection(myDBConnection.DBConnectionString)
                ' The connection is open before Fill, so Fill leaves it open for the Updates that
                ' follow.
                myConnection.Open()
                ' The transaction belongs to this local connection. It is separate from the
                ' myConnection field used by DoCalculate.
                Dim myTransaction As SqlTransaction = myConnection.BeginTransaction()
                Dim myCsmSDA As SqlDataAdapter
                Dim myCsdSDA As SqlDataAdapter
                Dim myPaymentSDA As SqlDataAdapter
                Dim myCommandBuilder As SqlCommandBuilder

                myCsmSDA = New SqlDataAdapter(myCsmSQLString, myConnection)
                ' A command on a connection with a pending local transaction must carry that
                ' transaction, or SqlClient refuses to run it. So the SELECT used by Fill is given
                ' it here.
                myCsmSDA.SelectCommand.Transaction = myTransaction
                ' Each SqlCommandBuilder stays tied to the adapter it was built for after the
                ' variable is reused, and supplies that adapter's INSERT when Update runs.
                myCommandBuilder = New SqlCommandBuilder(myCsmSDA)

                ' The same setup is repeated for the item table.
                myCsdSDA = New SqlDataAdapter(myCsdSQLString, myConnection)
                myCsdSDA.SelectCommand.Transaction = myTransaction
                myCommandBuilder = New SqlCommandBuilder(myCsdSDA)

                ' The same setup is repeated for the payment table.
                myPaymentSDA = New SqlDataAdapter(myPaymentSQLString, myConnection)
                myPaymentSDA.SelectCommand.Transaction = myTransaction
                myCommandBuilder = New SqlCommandBuilder(myPaymentSDA)

                Dim myCSMDT As DataTable
                myCSMDT = New DataTable("AcCSM")
                ' The table comes back with AcCSM's columns and no rows, ready for one new header
                ' row.
                myCsmSDA.Fill(myCSMDT)

                Dim myCSDDT As DataTable
                myCSDDT = New DataTable("AcCSD")
                myCsdSDA.Fill(myCSDDT)

                Dim myCSMPaymentDT As DataTable
                myCSMPaymentDT = New DataTable("AcCSMPayment")
                myPaymentSDA.Fill(myCSMPaymentDT)

                ' One row variable is reused for the header, then for each line, then for each
                ' payment.
                Dim mySQLDR As DataRow

                'Header
                mySQLDR = myCSMDT.NewRow()
                ' Each column name must exist in the AcCSM table. A name the table lacks throws,
                ' and the method returns False before anything is written.
                mySQLDR.Item("DocumentNo") = paramMyAcCSM.DocumentNo
                mySQLDR.Item("AcCompanyID") = paramMyAcCSM.AcCompanyID
                mySQLDR.Item("AcLocationID") = paramMyAcCSM.AcLocationID
                mySQLDR.Item("AcTerminalID") = paramMyAcCSM.AcTerminalID
                mySQLDR.Item("AcCustomerID") = paramMyAcCSM.AcCustomerID
                mySQLDR.Item("AcSalesmanID") = paramMyAcCSM.AcSalesmanID
                mySQLDR.Item("DocumentDate") = paramMyAcCSM.DocumentDate
                mySQLDR.Item("DocumentTime") = paramMyAcCSM.DocumentTime
                mySQLDR.Item("DocumentStatus") = paramMyAcCSM.DocumentStatus
                mySQLDR.Item("AcPersonalID") = paramMyAcCSM.AcPersonalID
                mySQLDR.Item("DocumentRemark") = paramMyAcCSM.DocumentRemark
                mySQLDR.Item("TableNo") = paramMyAcCSM.TableNo
                mySQLDR.Item("PaxCount") = paramMyAcCSM.PaxCount
                ' The cash, card and other amounts are the sums split by PaymentType in
                ' DoCalculate.
                mySQLDR.Item("AmountCash") = paramMyAcCSM.AmountCash
                mySQLDR.Item("AmountCard") = paramMyAcCSM.AmountCard
                mySQLDR.Item("AmountOther") = paramMyAcCSM.AmountOther
                ' AmountChange, AmountGovernmentTax and AmountBankCharge are not assigned in
                ' DoCalculate, so whatever a new AcCSM holds is written.
                mySQLDR.Item("AmountChange") = paramMyAcCSM.AmountChange
                mySQLDR.Item("AmountGross") = paramMyAcCSM.AmountGross
                mySQLDR.Item("AmountDiscount") = paramMyAcCSM.AmountDiscount
                mySQLDR.Item("AmountGovernmentTax") = paramMyAcCSM.AmountGovernmentTax
                mySQLDR.Item("AmountServiceCharge") = paramMyAcCSM.AmountServiceCharge
                mySQLDR.Item("AmountBankCharge") = paramMyAcCSM.AmountBankCharge
                mySQLDR.Item("AmountCentBalance") = paramMyAcCSM.AmountCentBalance
                mySQLDR.Item("AmountNet") = paramMyAcCSM.AmountNet
                mySQLDR.Item("AcDiscountCode") = paramMyAcCSM.AcDiscountCode
                mySQLDR.Item("DiscountReason") = paramMyAcCSM.DiscountReason
                ' The stored refund receipt number is at most 20 characters, and empty when the
                ' file gave "0".
                mySQLDR.Item("RefundReceiptNo") = paramMyAcCSM.RefundReceiptNo
                mySQLDR.Item("CreateBy") = paramMyAcCSM.CreateBy
                mySQLDR.Item("CreateDate") = paramMyAcCSM.CreateDate
                mySQLDR.Item("EditBy") = paramMyAcCSM.EditBy
                mySQLDR.Item("EditDate") = paramMyAcCSM.EditDate
                mySQLDR.Item("Stamp") = paramMyAcCSM.Stamp
                ' With AmountNet 11.62 and AmountCentBalance -0.02, AmountFinal is written as
                ' 11.60.
                mySQLDR.Item("AmountFinal") = paramMyAcCSM.AmountFinal
                mySQLDR.Item("IsDepositTransaction") = paramMyAcCSM.IsDepositTransaction
                mySQLDR.Item("IsEnableGST") = paramMyAcCSM.IsEnableGST
                mySQLDR.Item("AmountGST") = paramMyAcCSM.AmountGST
                mySQLDR.Item("AmountLocalGST") = paramMyAcCSM.AmountLocalGST
                mySQLDR.Item("AmountGSTExclusive") = paramMyAcCSM.AmountGSTExclusive
                mySQLDR.Item("AmountLocalGSTExclusive") = paramMyAcCSM.AmountLocalGSTExclusive
                ' The service-charge tax ID, compound flag and service-charge tax amount are not
                ' assigned in DoCalculate, so AcCSM's own values are written.
                mySQLDR.Item("AcTaxIDServiceCharge") = paramMyAcCSM.AcTaxIDServiceCharge
                mySQLDR.Item("IsServiceChargeCompoundTax") = paramMyAcCSM.IsServiceChargeCompoundTax
                mySQLDR.Item("AmountServiceChargeGSTAmount") = paramMyAcCSM.AmountServiceChargeGSTAmount
                mySQLDR.Item("AmountServiceChargeWithGSTAmount") = paramMyAcCSM.AmountServiceChargeWithGSTAmount
                mySQLDR.Item("AmountServiceChargeWithoutGSTAmount") = paramMyAcCSM.AmountServiceChargeWithoutGSTAmount
                mySQLDR.Item("AcCountryID") = paramMyAcCSM.AcCountryID
                mySQLDR.Item("AmountItemAmountTotal") = paramMyAcCSM.AmountItemAmountTotal
                mySQLDR.Item("AmountItemDiscountTotal") = paramMyAcCSM.AmountItemDiscountTotal
                mySQLDR.Item("AmountGSTTotal") = paramMyAcCSM.AmountGSTTotal
                mySQLDR.Item("AmountOtherBalance") = paramMyAcCSM.AmountOtherBalance
                mySQLDR.Item("AcAccountDepartmentID") = paramMyAcCSM.AcAccountDepartmentID
                mySQLDR.Item("AcAccountJobID") = paramMyAcCSM.AcAccountJobID
                mySQLDR.Item("AccountNoBankCharge") = paramMyAcCSM.AccountNoBankCharge
                mySQLDR.Item("AccountNoServiceCharge") = paramMyAcCSM.AccountNoServiceCharge
                mySQLDR.Item("AccountNoDiscount") = paramMyAcCSM.AccountNoDiscount
                mySQLDR.Item("AccountNoTax") = paramMyAcCSM.AccountNoTax
                mySQLDR.Item("AccountNoRoundCent") = paramMyAcCSM.AccountNoRoundCent
                mySQLDR.Item("AccountNoOtherBalance") = paramMyAcCSM.AccountNoOtherBalance
                mySQLDR.Item("AccountNoSalesCashCollect") = paramMyAcCSM.AccountNoSalesCashCollect
                mySQLDR.Item("AccountNoServiceChargeGST") = paramMyAcCSM.AccountNoServiceChargeGST
                ' IsGSTFullTaxInv is not assigned in DoCalculate, so AcCSM's own value is written.
                mySQLDR.Item("IsGSTFullTaxInv") = paramMyAcCSM.IsGSTFullTaxInv
                mySQLDR.Item("ShipToRemark") = paramMyAcCSM.ShipToRemark
                mySQLDR.Item("ShipToShipVia") = paramMyAcCSM.ShipToShipVia
                mySQLDR.Item("ShipToAddress1") = paramMyAcCSM.ShipToAddress1
                mySQLDR.Item("ShipToAddress2") = paramMyAcCSM.ShipToAddress2
                mySQLDR.Item("ShipToAddress3") = paramMyAcCSM.ShipToAddress3
                mySQLDR.Item("ShipToAddress4") = paramMyAcCSM.ShipToAddress4
                mySQLDR.Item("ShipToPhone1") = paramMyAcCSM.ShipToPhone1
                mySQLDR.Item("ShipToPhone2") = paramMyAcCSM.ShipToPhone2
                mySQLDR.Item("ShipToFax") = paramMyAcCSM.ShipToFax
                mySQLDR.Item("ShipToContact1") = paramMyAcCSM.ShipToContact1
                mySQLDR.Item("ShipToContact2") = paramMyAcCSM.ShipToContact2
                mySQLDR.Item("ShipToAttention") = paramMyAcCSM.ShipToAttention
                mySQLDR.Item("IsRoundCent") = paramMyAcCSM.IsRoundCent
                mySQLDR.Item("ExportDeclarationNumber") = paramMyAcCSM.ExportDeclarationNumber
                ' Neither channel field is assigned on the header in DoCalculate.
                mySQLDR.Item("AcDocumentChannelID") = paramMyAcCSM.AcDocumentChannelID
                mySQLDR.Item("AcDocumentChannelOrderID") = paramMyAcCSM.AcDocumentChannelOrderID
                mySQLDR.Item("IsEnableSVT") = paramMyAcCSM.IsEnableSVT
                mySQLDR.Item("IsEnableSLT") = paramMyAcCSM.IsEnableSLT
                mySQLDR.Item("SSTExemptionCertNumber") = paramMyAcCSM.SSTExemptionCertNumber
                mySQLDR.Item("AcShippingMethodID") = paramMyAcCSM.AcShippingMethodID
                ' "Y" or "N", as decided by the company's e-invoice effective date.
                mySQLDR.Item("IsEnableEInvoiceMYS") = paramMyAcCSM.IsEnableEInvoiceMYS
                mySQLDR.Item("AcEInvoiceDocumentFlowID") = paramMyAcCSM.AcEInvoiceDocumentFlowID
                mySQLDR.Item("AcEInvoiceDocumentStatusID") = paramMyAcCSM.AcEInvoiceDocumentStatusID
                mySQLDR.Item("AcEInvoiceDocumentOverallStatusID") = paramMyAcCSM.AcEInvoiceDocumentOverallStatusID
                ' An unset nullable date is written as DBNull so the column stores NULL. The same
                ' pattern repeats for every nullable date below.
                If Not paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom.HasValue Then
                    mySQLDR.Item("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    mySQLDR.Item("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo.HasValue Then
                    mySQLDR.Item("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    mySQLDR.Item("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCSM.ConsolidatedEInvoiceScheduledSubmitDate.HasValue Then
                    mySQLDR.Item("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    mySQLDR.Item("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCSM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If Not paramMyAcCSM.EInvoiceEligibleSubmitDateFrom.HasValue Then
                    mySQLDR.Item("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceEligibleSubmitDateFrom") = paramMyAcCSM.EInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCSM.EInvoiceEligibleSubmitDateTo.HasValue Then
                    mySQLDR.Item("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceEligibleSubmitDateTo") = paramMyAcCSM.EInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCSM.EInvoiceEligibleScheduledSubmitDate.HasValue Then
                    mySQLDR.Item("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCSM.EInvoiceEligibleScheduledSubmitDate
                End If
                If Not paramMyAcCSM.EInvoiceEligibleRequestRejectDateFrom.HasValue Then
                    mySQLDR.Item("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCSM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If Not paramMyAcCSM.EInvoiceEligibleRequestRejectDateTo.HasValue Then
                    mySQLDR.Item("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCSM.EInvoiceEligibleRequestRejectDateTo
                End If
                If Not paramMyAcCSM.EInvoiceEligibleCancelDateFrom.HasValue Then
                    mySQLDR.Item("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceEligibleCancelDateFrom") = paramMyAcCSM.EInvoiceEligibleCancelDateFrom
                End If
                If Not paramMyAcCSM.EInvoiceEligibleCancelDateTo.HasValue Then
                    mySQLDR.Item("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceEligibleCancelDateTo") = paramMyAcCSM.EInvoiceEligibleCancelDateTo
                End If
                mySQLDR.Item("IsConsolidatedEInvoice") = paramMyAcCSM.IsConsolidatedEInvoice
                ' This was set to Nothing in DoCalculate and is written through as it stands.
                mySQLDR.Item("EInvoiceDocumentNumber_Consolidated") = paramMyAcCSM.EInvoiceDocumentNumber_Consolidated
                mySQLDR.Item("EInvoiceRegName_Supplier") = paramMyAcCSM.EInvoiceRegName_Supplier
                mySQLDR.Item("EInvoiceRegName_Buyer") = paramMyAcCSM.EInvoiceRegName_Buyer
                mySQLDR.Item("EInvoiceRegTIN_Supplier") = paramMyAcCSM.EInvoiceRegTIN_Supplier
                mySQLDR.Item("EInvoiceRegNumber_Supplier") = paramMyAcCSM.EInvoiceRegNumber_Supplier
                mySQLDR.Item("EInvoiceSupplierIsMalaysian") = paramMyAcCSM.EInvoiceSupplierIsMalaysian
                mySQLDR.Item("EInvoiceSupplierRegType") = paramMyAcCSM.EInvoiceSupplierRegType
                mySQLDR.Item("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCSM.EInvoiceSupplierRegNumber_NRIC
                mySQLDR.Item("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceSupplierRegNumber_PASSPORT
                mySQLDR.Item("EInvoiceSupplierRegNumber_BRN") = paramMyAcCSM.EInvoiceSupplierRegNumber_BRN
                mySQLDR.Item("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCSM.EInvoiceSupplierRegNumber_ARMY
                ' "NA" when the company has no SST number.
                mySQLDR.Item("EInvoiceRegSSTNumber_Supplier") = paramMyAcCSM.EInvoiceRegSSTNumber_Supplier
                mySQLDR.Item("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCSM.EInvoiceRegTourismTaxRegNumber_Supplier
                mySQLDR.Item("EInvoiceRegEmail_Supplier") = paramMyAcCSM.EInvoiceRegEmail_Supplier
                mySQLDR.Item("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCSM.AcEInvoiceSupplierMSICID_Supplier
                mySQLDR.Item("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCSM.EInvoiceRegBusinessActivityDescription_Supplier
                mySQLDR.Item("EInvoiceRegTIN_Buyer") = paramMyAcCSM.EInvoiceRegTIN_Buyer
                mySQLDR.Item("EInvoiceRegNumber_Buyer") = paramMyAcCSM.EInvoiceRegNumber_Buyer
                mySQLDR.Item("EInvoiceBuyerIsMalaysian") = paramMyAcCSM.EInvoiceBuyerIsMalaysian
                mySQLDR.Item("EInvoiceBuyerRegType") = paramMyAcCSM.EInvoiceBuyerRegType
                mySQLDR.Item("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCSM.EInvoiceBuyerRegNumber_NRIC
                mySQLDR.Item("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceBuyerRegNumber_PASSPORT
                mySQLDR.Item("EInvoiceBuyerRegNumber_BRN") = paramMyAcCSM.EInvoiceBuyerRegNumber_BRN
                mySQLDR.Item("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCSM.EInvoiceBuyerRegNumber_ARMY
                ' "NA" when the customer has no SST number.
                mySQLDR.Item("EInvoiceRegSSTNumber_Buyer") = paramMyAcCSM.EInvoiceRegSSTNumber_Buyer
                mySQLDR.Item("EInvoiceRegEmail_Buyer") = paramMyAcCSM.EInvoiceRegEmail_Buyer
                mySQLDR.Item("EInvoiceAddressLine0_Supplier") = paramMyAcCSM.EInvoiceAddressLine0_Supplier
                mySQLDR.Item("EInvoiceAddressLine1_Supplier") = paramMyAcCSM.EInvoiceAddressLine1_Supplier
                mySQLDR.Item("EInvoiceAddressLine2_Supplier") = paramMyAcCSM.EInvoiceAddressLine2_Supplier
                mySQLDR.Item("EInvoiceAddressPostalZone_Supplier") = paramMyAcCSM.EInvoiceAddressPostalZone_Supplier
                mySQLDR.Item("EInvoiceAddressCityName_Supplier") = paramMyAcCSM.EInvoiceAddressCityName_Supplier
                mySQLDR.Item("AcEInvoiceAddressStateID_Supplier") = paramMyAcCSM.AcEInvoiceAddressStateID_Supplier
                mySQLDR.Item("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCSM.AcEInvoiceAddressCountryID_Supplier
                mySQLDR.Item("EInvoiceAddressLine0_Buyer") = paramMyAcCSM.EInvoiceAddressLine0_Buyer
                mySQLDR.Item("EInvoiceAddressLine1_Buyer") = paramMyAcCSM.EInvoiceAddressLine1_Buyer
                mySQLDR.Item("EInvoiceAddressLine2_Buyer") = paramMyAcCSM.EInvoiceAddressLine2_Buyer
                mySQLDR.Item("EInvoiceAddressPostalZone_Buyer") = paramMyAcCSM.EInvoiceAddressPostalZone_Buyer
                mySQLDR.Item("EInvoiceAddressCityName_Buyer") = paramMyAcCSM.EInvoiceAddressCityName_Buyer
                ' "00" and "MYS" are written when the file left the buyer state and country blank.
                mySQLDR.Item("AcEInvoiceAddressStateID_Buyer") = paramMyAcCSM.AcEInvoiceAddressStateID_Buyer
                mySQLDR.Item("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCSM.AcEInvoiceAddressCountryID_Buyer
                mySQLDR.Item("EInvoiceRegContactNumber_Supplier") = paramMyAcCSM.EInvoiceRegContactNumber_Supplier
                mySQLDR.Item("EInvoiceRegContactNumber_Buyer") = paramMyAcCSM.EInvoiceRegContactNumber_Buyer
                mySQLDR.Item("EInvoiceVersion") = paramMyAcCSM.EInvoiceVersion
                ' "01" for a sale, "04" for a document with a refund receipt number.
                mySQLDR.Item("AcEInvoiceDocumentTypeID") = paramMyAcCSM.AcEInvoiceDocumentTypeID
                mySQLDR.Item("EInvoiceDocumentNumber") = paramMyAcCSM.EInvoiceDocumentNumber
                ' This is the UUID read from the matched original sale for "04", and empty for
                ' "01".
                mySQLDR.Item("EInvoiceValidationUUID_Original") = paramMyAcCSM.EInvoiceValidationUUID_Original
                mySQLDR.Item("EInvoiceCancelReason") = paramMyAcCSM.EInvoiceCancelReason
                mySQLDR.Item("EInvoiceDate") = paramMyAcCSM.EInvoiceDate
                ' The file's date with the clock time at import.
                mySQLDR.Item("EInvoiceDateTime") = paramMyAcCSM.EInvoiceDateTime
                mySQLDR.Item("EInvoiceIssuerDigitalSignature") = paramMyAcCSM.EInvoiceIssuerDigitalSignature
                mySQLDR.Item("AcEInvoiceCurrencyID") = paramMyAcCSM.AcEInvoiceCurrencyID
                mySQLDR.Item("EInvoiceCurrencyRate") = paramMyAcCSM.EInvoiceCurrencyRate
                mySQLDR.Item("AcEInvoiceBillingFrequencyID") = paramMyAcCSM.AcEInvoiceBillingFrequencyID
                If Not paramMyAcCSM.EInvoiceBillingPeriodStartDate.HasValue Then
                    mySQLDR.Item("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceBillingPeriodStartDate") = paramMyAcCSM.EInvoiceBillingPeriodStartDate
                End If
                If Not paramMyAcCSM.EInvoiceBillingPeriodEndDate.HasValue Then
                    mySQLDR.Item("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceBillingPeriodEndDate") = paramMyAcCSM.EInvoiceBillingPeriodEndDate
                End If
                mySQLDR.Item("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCSM.AcEInvoiceItemTaxTypeID_Document
                mySQLDR.Item("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCSM.EInvoiceDocumentTaxAmountPerTaxType
                mySQLDR.Item("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCSM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                mySQLDR.Item("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCSM.EInvoiceDocumentTaxExemptionDetails
                mySQLDR.Item("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCSM.EInvoiceDocumentAmountExemptedFromTax
                ' The e-invoice totals written here are the signed figures from DoCalculate,
                ' positive for credit notes after negation.
                mySQLDR.Item("EInvoiceTotalExcludingTax") = paramMyAcCSM.EInvoiceTotalExcludingTax
                mySQLDR.Item("EInvoiceTotalIncludingTax") = paramMyAcCSM.EInvoiceTotalIncludingTax
                mySQLDR.Item("EInvoiceTotalNetAmount") = paramMyAcCSM.EInvoiceTotalNetAmount
                mySQLDR.Item("EInvoiceTotalDiscountValue") = paramMyAcCSM.EInvoiceTotalDiscountValue
                mySQLDR.Item("EInvoiceTotalFeeChargeAmount") = paramMyAcCSM.EInvoiceTotalFeeChargeAmount
                mySQLDR.Item("EInvoiceTotalTaxAmount") = paramMyAcCSM.EInvoiceTotalTaxAmount
                mySQLDR.Item("EInvoiceTotalPayableAmount") = paramMyAcCSM.EInvoiceTotalPayableAmount
                mySQLDR.Item("EInvoiceRoundingAmount") = paramMyAcCSM.EInvoiceRoundingAmount
                mySQLDR.Item("AcEInvoicePaymentModeID") = paramMyAcCSM.AcEInvoicePaymentModeID
                mySQLDR.Item("EInvoiceSupplierBankAccountNumber") = paramMyAcCSM.EInvoiceSupplierBankAccountNumber
                mySQLDR.Item("EInvoicePaymentTerms") = paramMyAcCSM.EInvoicePaymentTerms
                ' For type "01" this is the flagged prepayment less AmountOtherBalance, and for
                ' "04" the same value negated.
                mySQLDR.Item("EInvoicePrePaymentAmount") = paramMyAcCSM.EInvoicePrePaymentAmount
                If Not paramMyAcCSM.EInvoicePrePaymentDate.HasValue Then
                    mySQLDR.Item("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoicePrePaymentDate") = paramMyAcCSM.EInvoicePrePaymentDate
                End If
                If Not paramMyAcCSM.EInvoicePrePaymentDateTime.HasValue Then
                    mySQLDR.Item("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoicePrePaymentDateTime") = paramMyAcCSM.EInvoicePrePaymentDateTime
                End If
                mySQLDR.Item("EInvoicePrePaymentReferenceNumber") = paramMyAcCSM.EInvoicePrePaymentReferenceNumber
                mySQLDR.Item("EInvoiceBillReferenceNumber") = paramMyAcCSM.EInvoiceBillReferenceNumber
                mySQLDR.Item("EInvoiceIsShippingRecipientApplicable") = paramMyAcCSM.EInvoiceIsShippingRecipientApplicable
                mySQLDR.Item("EInvoiceIsBillingSameAsShipping") = paramMyAcCSM.EInvoiceIsBillingSameAsShipping
                mySQLDR.Item("EInvoiceShippingRecipientName") = paramMyAcCSM.EInvoiceShippingRecipientName
                mySQLDR.Item("EInvoiceShippingRecipientAddressLine0") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine0
                mySQLDR.Item("EInvoiceShippingRecipientAddressLine1") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine1
                mySQLDR.Item("EInvoiceShippingRecipientAddressLine2") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine2
                mySQLDR.Item("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCSM.EInvoiceShippingRecipientAddressPostalZone
                mySQLDR.Item("EInvoiceShippingRecipientAddressCityName") = paramMyAcCSM.EInvoiceShippingRecipientAddressCityName
                mySQLDR.Item("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCSM.AcEInvoiceAddressStateID_ShippingRecipient
                mySQLDR.Item("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCSM.AcEInvoiceAddressCountryID_ShippingRecipient
                mySQLDR.Item("EInvoiceShippingRecipientTIN") = paramMyAcCSM.EInvoiceShippingRecipientTIN
                mySQLDR.Item("EInvoiceShippingRecipientRegNumber") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber
                mySQLDR.Item("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCSM.EInvoiceShippingRecipientIsMalaysian
                mySQLDR.Item("EInvoiceShippingRecipientRegType") = paramMyAcCSM.EInvoiceShippingRecipientRegType
                mySQLDR.Item("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_NRIC
                mySQLDR.Item("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_PASSPORT
                mySQLDR.Item("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_BRN
                mySQLDR.Item("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_ARMY
                mySQLDR.Item("EInvoiceCustomsFormReferenceNumber") = paramMyAcCSM.EInvoiceCustomsFormReferenceNumber
                mySQLDR.Item("EInvoiceIncoterms") = paramMyAcCSM.EInvoiceIncoterms
                mySQLDR.Item("EInvoiceFreeTradeAgreement") = paramMyAcCSM.EInvoiceFreeTradeAgreement
                mySQLDR.Item("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCSM.EInvoiceAuthorisationNumberForCertifiedExporter
                mySQLDR.Item("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCSM.EInvoiceCustomsFormNo2ReferenceNumber
                mySQLDR.Item("EInvoiceAdditionalDiscountAmount") = paramMyAcCSM.EInvoiceAdditionalDiscountAmount
                mySQLDR.Item("EInvoiceAdditionalFeeAmount") = paramMyAcCSM.EInvoiceAdditionalFeeAmount
                mySQLDR.Item("EInvoiceOtherChargesIsEnabled") = paramMyAcCSM.EInvoiceOtherChargesIsEnabled
                mySQLDR.Item("EInvoiceOtherChargesAmount") = paramMyAcCSM.EInvoiceOtherChargesAmount
                mySQLDR.Item("EInvoiceOtherChargesReason") = paramMyAcCSM.EInvoiceOtherChargesReason
                mySQLDR.Item("EInvoiceSubmissionUUID") = paramMyAcCSM.EInvoiceSubmissionUUID
                mySQLDR.Item("EInvoiceValidationUUID") = paramMyAcCSM.EInvoiceValidationUUID
                If Not paramMyAcCSM.EInvoiceValidationDateTime.HasValue Then
                    mySQLDR.Item("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceValidationDateTime") = paramMyAcCSM.EInvoiceValidationDateTime
                End If
                If Not paramMyAcCSM.EInvoiceValidationDate.HasValue Then
                    mySQLDR.Item("EInvoiceValidationDate") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceValidationDate") = paramMyAcCSM.EInvoiceValidationDate
                End If
                mySQLDR.Item("EInvoiceValidationLink") = paramMyAcCSM.EInvoiceValidationLink
                mySQLDR.Item("EInvoiceSubmissionDocumentUUID") = paramMyAcCSM.EInvoiceSubmissionDocumentUUID
                mySQLDR.Item("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCSM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                mySQLDR.Item("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCSM.EInvoiceSubmissionDocumentIsRejected
                mySQLDR.Item("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorCode
                mySQLDR.Item("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorMessage
                mySQLDR.Item("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorTarget
                mySQLDR.Item("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If Not paramMyAcCSM.EInvoiceSubmissionRequestDate.HasValue Then
                    mySQLDR.Item("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceSubmissionRequestDate") = paramMyAcCSM.EInvoiceSubmissionRequestDate
                End If
                mySQLDR.Item("EInvoiceSubmissionRequestBy") = paramMyAcCSM.EInvoiceSubmissionRequestBy
                mySQLDR.Item("EInvoiceSubmissionRequestBody") = paramMyAcCSM.EInvoiceSubmissionRequestBody
                If Not paramMyAcCSM.EInvoiceSubmissionResponseDate.HasValue Then
                    mySQLDR.Item("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceSubmissionResponseDate") = paramMyAcCSM.EInvoiceSubmissionResponseDate
                End If
                mySQLDR.Item("EInvoiceSubmissionResponseBy") = paramMyAcCSM.EInvoiceSubmissionResponseBy
                mySQLDR.Item("EInvoiceSubmissionResponseBody") = paramMyAcCSM.EInvoiceSubmissionResponseBody
                mySQLDR.Item("EInvoiceSubmissionResponseIsError") = paramMyAcCSM.EInvoiceSubmissionResponseIsError
                mySQLDR.Item("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceSubmissionResponseErrorHttpStatusCode
                mySQLDR.Item("EInvoiceSubmissionResponseErrorCode") = paramMyAcCSM.EInvoiceSubmissionResponseErrorCode
                mySQLDR.Item("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCSM.EInvoiceSubmissionResponseErrorMessage
                mySQLDR.Item("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCSM.EInvoiceSubmissionResponseErrorTarget
                mySQLDR.Item("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCSM.EInvoiceSubmissionResponseErrorDetails
                If Not paramMyAcCSM.EInvoiceGetSubmissionRequestDate.HasValue Then
                    mySQLDR.Item("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceGetSubmissionRequestDate") = paramMyAcCSM.EInvoiceGetSubmissionRequestDate
                End If
                mySQLDR.Item("EInvoiceGetSubmissionRequestBy") = paramMyAcCSM.EInvoiceGetSubmissionRequestBy
                mySQLDR.Item("EInvoiceGetSubmissionRequestBody") = paramMyAcCSM.EInvoiceGetSubmissionRequestBody
                If Not paramMyAcCSM.EInvoiceGetSubmissionResponseDate.HasValue Then
                    mySQLDR.Item("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceGetSubmissionResponseDate") = paramMyAcCSM.EInvoiceGetSubmissionResponseDate
                End If
                mySQLDR.Item("EInvoiceGetSubmissionResponseBy") = paramMyAcCSM.EInvoiceGetSubmissionResponseBy
                ' This response body was set to Nothing in DoCalculate, while the request body
                ' beside it was set to an empty string.
                mySQLDR.Item("EInvoiceGetSubmissionResponseBody") = paramMyAcCSM.EInvoiceGetSubmissionResponseBody
                mySQLDR.Item("EInvoiceGetSubmissionResponseIsError") = paramMyAcCSM.EInvoiceGetSubmissionResponseIsError
                mySQLDR.Item("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                mySQLDR.Item("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorCode
                mySQLDR.Item("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorMessage
                mySQLDR.Item("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorTarget
                mySQLDR.Item("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorDetails
                mySQLDR.Item("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputSubmissionUUID
                ' A new document starts with a get-submission document count of 0.
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentCount
                If Not paramMyAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived.HasValue Then
                    mySQLDR.Item("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                mySQLDR.Item("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCSM.EInvoiceGetSubmissionOutputOverallStatus
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentUUID
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentLongID
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentInternalID
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTypeName
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerName
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverID
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If Not paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued.HasValue Then
                    mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If Not paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived.HasValue Then
                    mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If Not paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated.HasValue Then
                    mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalSales
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentNetAmount
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotal
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentStatus
                If Not paramMyAcCSM.EInvoiceGetSubmissionOutputCancelDateTime.HasValue Then
                    mySQLDR.Item("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCSM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If Not paramMyAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime.HasValue Then
                    mySQLDR.Item("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentStatusReason
                mySQLDR.Item("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If Not paramMyAcCSM.EInvoiceCancelRequestDate.HasValue Then
                    mySQLDR.Item("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceCancelRequestDate") = paramMyAcCSM.EInvoiceCancelRequestDate
                End If
                mySQLDR.Item("EInvoiceCancelRequestBy") = paramMyAcCSM.EInvoiceCancelRequestBy
                mySQLDR.Item("EInvoiceCancelRequestBody") = paramMyAcCSM.EInvoiceCancelRequestBody
                If Not paramMyAcCSM.EInvoiceCancelResponseDate.HasValue Then
                    mySQLDR.Item("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceCancelResponseDate") = paramMyAcCSM.EInvoiceCancelResponseDate
                End If
                mySQLDR.Item("EInvoiceCancelResponseBy") = paramMyAcCSM.EInvoiceCancelResponseBy
                mySQLDR.Item("EInvoiceCancelResponseBody") = paramMyAcCSM.EInvoiceCancelResponseBody
                mySQLDR.Item("EInvoiceCancelResponseIsError") = paramMyAcCSM.EInvoiceCancelResponseIsError
                mySQLDR.Item("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceCancelResponseErrorHttpStatusCode
                mySQLDR.Item("EInvoiceCancelResponseErrorCode") = paramMyAcCSM.EInvoiceCancelResponseErrorCode
                mySQLDR.Item("EInvoiceCancelResponseErrorMessage") = paramMyAcCSM.EInvoiceCancelResponseErrorMessage
                mySQLDR.Item("EInvoiceCancelResponseErrorTarget") = paramMyAcCSM.EInvoiceCancelResponseErrorTarget
                mySQLDR.Item("EInvoiceCancelResponseErrorDetails") = paramMyAcCSM.EInvoiceCancelResponseErrorDetails
                ' A new document starts with a process stamp of 0 and an empty process name, user
                ' and log.
                mySQLDR.Item("EInvoiceProcessStamp") = paramMyAcCSM.EInvoiceProcessStamp
                mySQLDR.Item("EInvoiceProcessName") = paramMyAcCSM.EInvoiceProcessName
                mySQLDR.Item("EInvoiceProcessBy") = paramMyAcCSM.EInvoiceProcessBy
                If Not paramMyAcCSM.EInvoiceProcessStartDate.HasValue Then
                    mySQLDR.Item("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceProcessStartDate") = paramMyAcCSM.EInvoiceProcessStartDate
                End If
                If Not paramMyAcCSM.EInvoiceProcessEndDate.HasValue Then
                    mySQLDR.Item("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    mySQLDR.Item("EInvoiceProcessEndDate") = paramMyAcCSM.EInvoiceProcessEndDate
                End If
                mySQLDR.Item("EInvoiceProcessLog") = paramMyAcCSM.EInvoiceProcessLog
                mySQLDR.Item("EInvoiceSEPSelfServiceUrl") = paramMyAcCSM.EInvoiceSEPSelfServiceUrl
                ' For "04" all three match fields are written with the refund receipt number, and
                ' for "01" they are written empty.
                mySQLDR.Item("EInvoiceMatchType") = paramMyAcCSM.EInvoiceMatchType
                mySQLDR.Item("EInvoiceMatchDocumentNo") = paramMyAcCSM.EInvoiceMatchDocumentNo
                mySQLDR.Item("EInvoiceMatchReferenceNumber") = paramMyAcCSM.EInvoiceMatchReferenceNumber


                ' A row added with Rows.Add is in the Added state, so Update sends it as an
                ' INSERT.
                myCSMDT.Rows.Add(mySQLDR)

                ' One AcCSD row is written for each calculated line, in the order DoCalculate
                ' added them.
                For Each MyAcCSD As Models.AcCSD In paramMyAcCSD
                    mySQLDR = myCSDDT.NewRow()
                    mySQLDR.Item("DocumentNo") = MyAcCSD.DocumentNo
                    ' ItemNo may have gaps where a line was dropped for an unknown TaxType, for
                    ' example 1 and 3.
                    mySQLDR.Item("ItemNo") = MyAcCSD.ItemNo
                    mySQLDR.Item("RecNo") = MyAcCSD.RecNo
                    mySQLDR.Item("AcCompanyID") = MyAcCSD.AcCompanyID
                    mySQLDR.Item("AcStockID") = MyAcCSD.AcStockID
                    mySQLDR.Item("AcStockUOMID") = MyAcCSD.AcStockUOMID
                    mySQLDR.Item("StockBarcode") = MyAcCSD.StockBarcode
                    mySQLDR.Item("ItemNotes") = MyAcCSD.ItemNotes
                    ' DoCalculate does not assign ItemCost, IsTradeIn or ItemIsGSTExclusive, so
                    ' each new AcCSD's own values are written.
                    mySQLDR.Item("ItemCost") = MyAcCSD.ItemCost
                    mySQLDR.Item("ItemQuantity") = MyAcCSD.ItemQuantity
                    mySQLDR.Item("ItemPrice") = MyAcCSD.ItemPrice
                    mySQLDR.Item("ItemAmount") = MyAcCSD.ItemAmount
                    mySQLDR.Item("ItemDiscount1Amount") = MyAcCSD.ItemDiscount1Amount
                    mySQLDR.Item("ItemDiscount2Amount") = MyAcCSD.ItemDiscount2Amount
                    mySQLDR.Item("ItemDiscount3Amount") = MyAcCSD.ItemDiscount3Amount
                    mySQLDR.Item("ItemDiscount1Percent") = MyAcCSD.ItemDiscount1Percent
                    mySQLDR.Item("ItemDiscount2Percent") = MyAcCSD.ItemDiscount2Percent
                    mySQLDR.Item("ItemDiscount3Percent") = MyAcCSD.ItemDiscount3Percent
                    mySQLDR.Item("ItemTotal") = MyAcCSD.ItemTotal
                    mySQLDR.Item("ItemPromotionPrice") = MyAcCSD.ItemPromotionPrice
                    mySQLDR.Item("AcSalesmanID") = MyAcCSD.AcSalesmanID
                    mySQLDR.Item("AcDiscountCode") = MyAcCSD.AcDiscountCode
                    mySQLDR.Item("DiscountReason") = MyAcCSD.DiscountReason
                    mySQLDR.Item("VoidReason") = MyAcCSD.VoidReason
                    mySQLDR.Item("CreateBy") = MyAcCSD.CreateBy
                    mySQLDR.Item("CreateDate") = MyAcCSD.CreateDate
                    mySQLDR.Item("EditBy") = MyAcCSD.EditBy
                    mySQLDR.Item("EditDate") = MyAcCSD.EditDate
                    mySQLDR.Item("Stamp") = MyAcCSD.Stamp
                    mySQLDR.Item("IsTradeIn") = MyAcCSD.IsTradeIn
                    mySQLDR.Item("AcTaxID") = MyAcCSD.AcTaxID
                    mySQLDR.Item("ItemIsGSTExclusive") = MyAcCSD.ItemIsGSTExclusive
                    mySQLDR.Item("ItemGSTPercent") = MyAcCSD.ItemGSTPercent
                    mySQLDR.Item("ItemPriceInput") = MyAcCSD.ItemPriceInput
                    mySQLDR.Item("ItemPriceWithGST") = MyAcCSD.ItemPriceWithGST
                    mySQLDR.Item("ItemPriceWithoutGST") = MyAcCSD.ItemPriceWithoutGST
                    mySQLDR.Item("ItemDiscountType") = MyAcCSD.ItemDiscountType
                    mySQLDR.Item("ItemDiscountAmount") = MyAcCSD.ItemDiscountAmount
                    mySQLDR.Item("ItemDiscountAmountWithGST") = MyAcCSD.ItemDiscountAmountWithGST
                    mySQLDR.Item("ItemDiscountAmountWithoutGST") = MyAcCSD.ItemDiscountAmountWithoutGST
                    mySQLDR.Item("ItemTotalWithGST") = MyAcCSD.ItemTotalWithGST
                    mySQLDR.Item("ItemGSTAmount") = MyAcCSD.ItemGSTAmount
                    mySQLDR.Item("ItemLocalGSTAmount") = MyAcCSD.ItemLocalGSTAmount
                    mySQLDR.Item("MatchIsActive") = MyAcCSD.MatchIsActive
                    mySQLDR.Item("MatchType") = MyAcCSD.MatchType
                    mySQLDR.Item("MatchDocumentNo") = MyAcCSD.MatchDocumentNo
                    mySQLDR.Item("MatchItemNo") = MyAcCSD.MatchItemNo
                    mySQLDR.Item("ItemDisplaySeq") = MyAcCSD.ItemDisplaySeq
                    mySQLDR.Item("ItemIsGSTInclusive") = MyAcCSD.ItemIsGSTInclusive
                    mySQLDR.Item("ItemIsCapitalGoods") = MyAcCSD.ItemIsCapitalGoods
                    mySQLDR.Item("ItemTotalWithoutGST") = MyAcCSD.ItemTotalWithoutGST
                    mySQLDR.Item("AccountNoItem") = MyAcCSD.AccountNoItem
                    mySQLDR.Item("AccountNoGST") = MyAcCSD.AccountNoGST
                    mySQLDR.Item("AcAccountDepartmentID") = MyAcCSD.AcAccountDepartmentID
                    mySQLDR.Item("AcAccountJobID") = MyAcCSD.AcAccountJobID
                    mySQLDR.Item("AcDocumentChannelID") = MyAcCSD.AcDocumentChannelID
                    mySQLDR.Item("AcSalesmanID02") = MyAcCSD.AcSalesmanID02
                    mySQLDR.Item("SalesmanCommissionAmount") = MyAcCSD.SalesmanCommissionAmount
                    mySQLDR.Item("SalesmanCommissionAmount02") = MyAcCSD.SalesmanCommissionAmount02
                    mySQLDR.Item("AcTariffID") = MyAcCSD.AcTariffID
                    mySQLDR.Item("ItemRemark3") = MyAcCSD.ItemRemark3
                    ' The AcCSDID, PositionNo and auto-coupon fields are not assigned in
                    ' DoCalculate, so each line carries its own starting values.
                    mySQLDR.Item("AcCSDID") = MyAcCSD.AcCSDID
                    mySQLDR.Item("PositionNo") = MyAcCSD.PositionNo
                    mySQLDR.Item("AutoCouponFixDiscAmt") = MyAcCSD.AutoCouponFixDiscAmt
                    mySQLDR.Item("AutoCoupon") = MyAcCSD.AutoCoupon
                    mySQLDR.Item("AcEInvoiceItemClassificationID") = MyAcCSD.AcEInvoiceItemClassificationID
                    mySQLDR.Item("EInvoiceItemDescription") = MyAcCSD.EInvoiceItemDescription
                    mySQLDR.Item("EInvoiceItemUnitPrice") = MyAcCSD.EInvoiceItemUnitPrice
                    mySQLDR.Item("AcEInvoiceItemTaxTypeID") = MyAcCSD.AcEInvoiceItemTaxTypeID
                    mySQLDR.Item("EInvoiceItemTaxRate") = MyAcCSD.EInvoiceItemTaxRate
                    mySQLDR.Item("EInvoiceItemTaxAmount") = MyAcCSD.EInvoiceItemTaxAmount
                    mySQLDR.Item("EInvoiceItemTaxExemptionDetails") = MyAcCSD.EInvoiceItemTaxExemptionDetails
                    mySQLDR.Item("EInvoiceItemAmountExemptedFromTax") = MyAcCSD.EInvoiceItemAmountExemptedFromTax
                    mySQLDR.Item("EInvoiceItemSubTotal") = MyAcCSD.EInvoiceItemSubTotal
                    mySQLDR.Item("EInvoiceItemTotalExcludingTax") = MyAcCSD.EInvoiceItemTotalExcludingTax
                    mySQLDR.Item("EInvoiceItemQuantity") = MyAcCSD.EInvoiceItemQuantity
                    mySQLDR.Item("EInvoiceItemMeasurement") = MyAcCSD.EInvoiceItemMeasurement
                    mySQLDR.Item("EInvoiceItemDiscountRate") = MyAcCSD.EInvoiceItemDiscountRate
                    mySQLDR.Item("EInvoiceItemDiscountAmount") = MyAcCSD.EInvoiceItemDiscountAmount
                    mySQLDR.Item("EInvoiceItemFeeChargeRate") = MyAcCSD.EInvoiceItemFeeChargeRate
                    mySQLDR.Item("EInvoiceItemFeeChargeAmount") = MyAcCSD.EInvoiceItemFeeChargeAmount
                    mySQLDR.Item("EInvoiceItemProductTariffCode") = MyAcCSD.EInvoiceItemProductTariffCode
                    mySQLDR.Item("AcEInvoiceItemOriginCountryID") = MyAcCSD.AcEInvoiceItemOriginCountryID
                    mySQLDR.Item("AcINCardPointExemptID") = MyAcCSD.AcINCardPointExemptID

                    ' Each line row is added in the Added state for the item adapter's INSERT.
                    myCSDDT.Rows.Add(mySQLDR)
                Next

                ' One AcCSMPayment row is written per payment, numbered 1 to n.
                For Each MyAcCSMPayment As Models.AcCSMPayment In paramMyAcCSMPayment
                    mySQLDR = myCSMPaymentDT.NewRow()
                    mySQLDR.Item("DocumentNo") = MyAcCSMPayment.DocumentNo
                    mySQLDR.Item("ItemNo") = MyAcCSMPayment.ItemNo
                    mySQLDR.Item("AcPaymentCode") = MyAcCSMPayment.AcPaymentCode
                    mySQLDR.Item("Amount") = MyAcCSMPayment.Amount
                    ' With only four payment columns passed to DoCalculate, CardNo and
                    ' ApprovalCode are written as empty strings.
                    mySQLDR.Item("CardNo") = MyAcCSMPayment.CardNo
                    mySQLDR.Item("ApprovalCode") = MyAcCSMPayment.ApprovalCode
                    mySQLDR.Item("BankCharges") = MyAcCSMPayment.BankCharges
                    mySQLDR.Item("BankName") = MyAcCSMPayment.BankName
                    mySQLDR.Item("CardName") = MyAcCSMPayment.CardName
                    ' EwalletPaymentType and AcCSMPaymentID are not assigned in DoCalculate.
                    mySQLDR.Item("EwalletPaymentType") = MyAcCSMPayment.EwalletPaymentType
                    mySQLDR.Item("AcCSMPaymentID") = MyAcCSMPayment.AcCSMPaymentID

                    ' Each payment row is added in the Added state for the payment adapter's
                    ' INSERT.
                    myCSMPaymentDT.Rows.Add(mySQLDR)
                Next

                ' The header goes first, then lines, then payments, all in one transaction. If a
                ' later Update fails, the transaction is not committed and no rows of this
                ' document remain.
                myCsmSDA.Update(myCSMDT)
                ' Lines are inserted after the header row has been sent, within the same
                ' transaction.
                myCsdSDA.Update(myCSDDT)
                myPaymentSDA.Update(myCSMPaymentDT)
                ' Commit is reached only after all three Updates succeed. Until then, nothing from
                ' this document is visible to other connections.
                myTransaction.Commit()

            End Using

            ' The result is True only after the commit and the disposal of the connection.
            myResult = True

        Catch ex As Exception
            ' Only the message is passed back. DoSyncData throws it, and that ends the run.
            paramError = ex.Message()
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs the posting procedure for a document that has already been saved. It returns False with
    ''' paramError set on failure. In that case the saved document stays in the database, and the
    ''' existence check skips it on later runs of the same file.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCSM As Models.AcCSM, ByRef paramError As String) As Boolean
        Dim myResult As Boolean = False

        Try
            ' Posting uses a new connection. It runs after the save has committed, so it can read
            ' the saved rows.
            Using myConnection As New SqlConnection(myDBConnection.DBConnectionString)
                myConnection.Open()

                ' The procedure is called through an EXEC text command, not with
                ' CommandType.StoredProcedure.
                Dim myCmd As SqlCommand = New SqlCommand("EXEC pfPostCusCashSales @DocumentNo", myConnection)
                myCmd.CommandType = CommandType.Text
                ' Posting may run for up to ten minutes before the command times out.
                myCmd.CommandTimeout = 600
                ' AddWithValue takes the parameter type from the string value it is given.
                myCmd.Parameters.AddWithValue("DocumentNo", paramMyAcCSM.DocumentNo)
                ' The row count returned by ExecuteNonQuery is not checked. Only an exception
                ' counts as failure.
                myCmd.ExecuteNonQuery()

                ' The connection is closed explicitly and then disposed at End Using.
                myConnection.Close()
            End Using

            ' True means only that the procedure ran without raising an error.
            myResult = True
        Catch ex As Exception
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Fills the required column names for the three tables: headers, item lines and payments. A
    ''' file lacking any of these columns is sent to the Error folder.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Clearing first makes the list the same on every run, however many runs a session
            ' makes.
            .Clear()
            ' The order of these names is the order in which absent header columns are reported.
            .Add("DocumentNo")
            .Add("AcLocationID")
            .Add("AcTerminalID")
            .Add("AcCustomerID")
            .Add("DocumentDate")
            .Add("AcPersonalID")
            .Add("AmountCentBalance")
            .Add("AmountServiceCharge")
            .Add("DocumentRemark")
            .Add("RefundReceiptNo")
            .Add("EInvoiceRegName_Buyer")
            ' Buyer TIN, registration number, SST number and address columns are required even
            ' though DoCalculate takes those values from the customer record.
            .Add("EInvoiceRegTIN_Buyer")
            .Add("EInvoiceRegNumber_Buyer")
            .Add("EInvoiceBuyerRegType")
            .Add("EInvoiceRegSSTNumber_Buyer")
            .Add("EInvoiceRegEmail_Buyer")
            .Add("EInvoiceRegContactNumber_Buyer")
            .Add("EInvoiceAddressLine0_Buyer")
            .Add("EInvoiceAddressLine1_Buyer")
            .Add("EInvoiceAddressLine2_Buyer")
            .Add("EInvoiceAddressPostalZone_Buyer")
            .Add("EInvoiceAddressCityName_Buyer")
            .Add("AcEInvoiceAddressStateID_Buyer")
            .Add("AcEInvoiceAddressCountryID_Buyer")
        End With

        With FExpectedColumnList_AcCSD
            .Clear()
            ' The item table also needs DocumentNo, because the item view is filtered by it.
            .Add("DocumentNo")
            .Add("AcStockID")
            .Add("AcStockUOMID")
            .Add("ItemNotes")
            .Add("ItemQuantity")
            .Add("ItemPrice")
            .Add("ItemDiscountAmount")
            ' ItemTotal must be present, but its value is not used. DoCalculate computes the total
            ' itself.
            .Add("ItemTotal")
            ' Requiring TaxType guarantees the TaxType column check in DoCalculate passes.
            .Add("TaxType")
            .Add("ItemTaxAmount")
            .Add("AcEInvoiceItemClassificationID")
            .Add("AcEInvoiceItemTaxTypeID")
        End With

        With FExpectedColumnList_Payment
            .Clear()
            .Add("DocumentNo")
            ' ItemNo must be present, but DoCalculate numbers payments with its own counter.
            .Add("ItemNo")
            .Add("AcPaymentCode")
            .Add("Amount")
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when all three tables hold every expected column. Each absent column name
    ''' is added to paramColumnsNotFound. A file yielding fewer than three tables throws inside the
    ''' Try, which returns False with only the names found before the throw.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        ' The result starts False, so any exception gives False.
        Dim result As Boolean = False

        Try
            ' This counter records how many names were absent across all three tables.
            Dim myTotalColumnsNotFound As Integer = 0

            ' Header columns are checked first, then items, then payments, so the absent names
            ' come out in that order.
            For Each eachColumn As String In Me.FExpectedColumnList
                ' IndexOf returns -1 when the column is absent.
                If dsExcelImported.Tables(0).Columns.IndexOf(eachColumn) < 0 Then
                    myTotalColumnsNotFound += 1
                    paramColumnsNotFound.Add(eachColumn)
                End If
            Next

            For Each eachColumn As String In Me.FExpectedColumnList_AcCSD
                ' Tables(1) is used by position. A file that yields its sheets in a different
                ' order fails here or is checked against the wrong list.
                If dsExcelImported.Tables(1).Columns.IndexOf(eachColumn) < 0 Then
                    myTotalColumnsNotFound += 1
                    paramColumnsNotFound.Add(eachColumn)
                End If
            Next

            For Each eachColumn As String In Me.FExpectedColumnList_Payment
                ' Example: a payment table lacking Amount adds "Amount", and the file is sent to
                ' Error.
                If dsExcelImported.Tables(2).Columns.IndexOf(eachColumn) < 0 Then
                    myTotalColumnsNotFound += 1
                    paramColumnsNotFound.Add(eachColumn)
                End If
            Next

            ' Example: header and items complete but payments lacking AcPaymentCode give a count
            ' of 1 and a result of False.
            If myTotalColumnsNotFound = 0 Then
                result = True
            Else
                result = False
            End If

        Catch ex As Exception
            ' An exception, such as a file yielding fewer than three tables, is swallowed here,
            ' and the caller sees only False.
            result = False
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the PaymentType of the last matching row. An unknown code or a failed query gives an
    ''' empty string.
    ''' </summary>
    Private Function GetPaymentType(paramAcPaymentCode As String, paramAcDbConnection As AcDBConnection) As String
        ' The result starts empty, so no matching row gives an empty string.
        Dim result As String = String.Empty

        ' Each call opens and disposes its own connection from the given settings.
        Using myConnection As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                myConnection.Open()

                ' The code is bound as a parameter of the SymeTra command.
                Dim myGetPaymentTypeCmd As SymeTra = New SymeTra("SELECT PaymentType FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                myGetPaymentTypeCmd.SetParameter("AcPaymentCode", paramAcPaymentCode, True)
                Dim myGetPaymentType As DataTable = myGetPaymentTypeCmd.ExecuteDataTable(myConnection)

                For Each eachCategoryRow As DataRow In myGetPaymentType.Rows
                    ' The cell is converted to String implicitly. A NULL PaymentType throws, the
                    ' Catch below handles it, and the result is an empty string.
                    result = eachCategoryRow("PaymentType")
                Next

                myConnection.Close()

            Catch ex As Exception
                ' Any failure, from opening the connection to reading the row, gives an empty
                ' string.
                result = String.Empty
            End Try
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Returns an empty AcPayment when the code is not found. A failed query passes its error on.
    ''' </summary>
    Private Function GetAcPayment(paramAcPaymentCode As String, paramAcDbConnection As AcDBConnection) As Models.AcPayment
        ' The result starts as an empty AcPayment, which is returned when no row matches.
        Dim result As New Models.AcPayment()

        ' A separate connection is opened for each payment line, so a document with three payments
        ' opens three connections.
        Using myConnection As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                myConnection.Open()

                ' Only the four columns copied onto the result are selected.
                Dim myGetPaymentTypeCmd As SymeTra = New SymeTra("SELECT AcPaymentCode, AcPaymentDesc, PaymentType, IsExcludeEInvoiceAmount FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                myGetPaymentTypeCmd.SetParameter("AcPaymentCode", paramAcPaymentCode, True)
                Dim dt As DataTable = myGetPaymentTypeCmd.ExecuteDataTable(myConnection)

                ' If several rows match, the values of the last row win.
                For Each eachCategoryRow As DataRow In dt.Rows
                    ' ToString turns a NULL cell into an empty string. A NULL
                    ' IsExcludeEInvoiceAmount therefore does not count as "Y".
                    result.AcPaymentCode = eachCategoryRow("AcPaymentCode").ToString()
                    result.AcPaymentDesc = eachCategoryRow("AcPaymentDesc").ToString()
                    result.PaymentType = eachCategoryRow("PaymentType").ToString()
                    result.IsExcludeEInvoiceAmount = eachCategoryRow("IsExcludeEInvoiceAmount").ToString()
                Next

                ' Close runs before the connection is disposed at End Using.
                myConnection.Close()

            Catch ex As Exception
                result = Nothing
                Throw
            End Try
        End Using

        ' On success the filled AcPayment is returned. On failure the Throw above means nothing is
        ' returned.
        Return result
    End Function

End Class
