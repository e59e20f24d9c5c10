' Imports customer invoices from spreadsheet files in the task's import folder, one file at a time
' in sorted order. DoSyncData reads each file through SmartExcelLib and checks its column
' headings. It then resolves a location and groups the rows by document number. For each number
' not already in the database, it builds header and detail tables, passes them to DoCalculate,
' saves them with DoSaveToDatabase and posts them with DoPostingTransaction. Each file then moves
' to a Processed or Error subfolder, depending on whether any of its documents failed.
Imports System.Data.Common
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports ValbeRo.EldeNix.DynaMod.Models
Imports SmartAccLibrary

Partial Public Class SmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced with a new connection on each DoSyncData run; the company setting and the location
    ''' query both use it.
    ''' </summary>
    Dim myConnection As New SqlConnection

    ''' <summary>
    ''' Taken from the company setting, or else from the first AcLocation row for the company. Once
    ''' set, it is kept for all later files in the run.
    ''' </summary>
    Private _AcLocationID As String = ""

    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Spreadsheet column headings read by DoSyncData; they are matched against the file's own
    ''' headings after those have been trimmed of spaces.
    ''' </summary>
    Private colNameDocDate As String = "System Log Date"
    Private colNameDocNumber As String = "Doc No."
    Private colNameFeeType As String = "Fee Head Name"
    Private colNameDocItemRemark As String = "Description"
    Private colNameDocMatricNumber As String = "Matric Number"
    Private colNameDocItemTaxType As String = "TaxType"
    Private colNameDocItemEInvoiceItemTaxTypeID As String = "AcEInvoiceItemTaxTypeID"
    Private colNameDocItemBaseAmount As String = "Base Amount"
    Private colNameDocItemTaxAmount As String = "Tax Amount"
    Private colNameDocItemCreditAmount As String = "Credit Amount"
    Private colNameDocItemDebitAmount As String = "Debit Amount"
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        ' Passes the trigger method straight to the base implementation.
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Ties this class to the VALTERIA_IMPORT_CUS_INVOICE entry of IntegrationTaskEnum.
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.VALTERIA_IMPORT_CUS_INVOICE
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Captured once, so every task log entry written during this run shares the same start
        ' time.
        Dim TimeStart As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Incremented per file alongside pCount and passed to AddToTaskLog, so log entries from
        ' one file share a number.
        Dim AddNo As Integer = 0
        Dim myTaskLogID As String = String.Empty

        DoInit_ExpectedColumnList()

        myConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        Dim myCompanySetting As New SmartCompanySystemSetting(Me.AcCompanyID, myConnection)
        Dim cEInvoiceRestApiClientManager As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, myDBConnection)

        _AcLocationID = myCompanySetting.AcLocationID

        Dim myAcCustomerID = ""

        Try
            Dim myIntegrationManager As New SmartIntegrationManager(Me.myDBConnection.DBConnectionString)

            Dim pCount As Integer = 0
            Dim pMaxCount As Integer = 0
            Dim hasFailedFile As Boolean = False
            Dim fileProcessed As String = Me.ImportPath
            Dim fileFilter As String = Me.FileFormatFileName
            ' Both folders sit under the import path; since the file search is top-directory only,
            ' files moved there are not picked up again.
            Dim errDir As String = System.IO.Path.Combine(fileProcessed, "Error")
            Dim doneDir As String = System.IO.Path.Combine(fileProcessed, "Processed")


            'Start processing file
            Dim files() As String = System.IO.Directory.GetFiles(fileProcessed, fileFilter, IO.SearchOption.TopDirectoryOnly)
            ' Sorting fixes the processing order, so files are imported in sorted order of their
            ' full paths.
            Array.Sort(files)

            pMaxCount = files.Length
            pbarMaster.Properties.Maximum = pMaxCount
            pbarMaster.Position = 0

            For Each file As String In files

                ' Reset per file; the location check below can set it to Failed, and the outer
                ' handler then ends the whole run.
                Me.SyncStatus = SyncStatusEnum.Success
                pCount += 1
                AddNo += 1

                lblProgress.Text = $"Processing file: {file} [{pCount.ToString("n0")}/{pMaxCount.ToString("n0")} files]"
                Me.DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' DoEvents pumps the UI message queue so the label and progress bar repaint during
                ' the long loop.
                Application.DoEvents()

                Dim sbErr As New Text.StringBuilder
                Dim excelLib As New SmartExcelLib

                excelLib.DoImportFile(file, True)

                Dim dsExcel As DataSet = excelLib.DatasetForProcessing
                ' Headings are trimmed in place, so a heading like ' Doc No. ' still matches the
                ' expected name.
                For Each col As DataColumn In dsExcel.Tables(0).Columns
                    col.ColumnName = col.ColumnName.Trim()
                Next


                Dim errCol As New List(Of String)
                If Not IsValidExcelColumns(dsExcel, errCol) Then

                    sbErr.AppendLine()
                    sbErr.AppendLine($"Invalid File Format: {file}{vbCrLf}Columns must exists for:")

                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {file}{vbCrLf}Columns must exists for:")

                    For Each column As String In errCol
                        sbErr.AppendLine($"{column}")
                        SyncErrorLog.AppendLine($"{column}")
                    Next

                    Me.DoAddLog(sbErr.ToString())

                    If System.IO.Directory.Exists(errDir) = False Then
                        System.IO.Directory.CreateDirectory(errDir)
                    End If

                    Try

                        ' Copying with overwrite and then deleting acts as a move that replaces
                        ' any same-named file already in Error; if the copy fails, the original
                        ' stays in the import folder.
                        System.IO.File.Copy(file, System.IO.Path.Combine(errDir, System.IO.Path.GetFileName(file)), True)
                        System.IO.File.Delete(file)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {errDir}. {ex.Message}")
                    End Try

                    hasFailedFile = True
                    ' Skips all document work for this file and goes on to the next one.
                    Continue For
                End If


                Dim err As New Text.StringBuilder

                'Prepare Location
                If String.IsNullOrEmpty(_AcLocationID) Then

                    ' Runs only while no location is known; the first row returned is taken, and
                    ' if there are none the ID stays empty and goes to the existence check as is.
                    Dim objCmd As New SymeTra($"SELECT AcLocationID FROM AcLocation WHERE AcCompanyID = @AcCompanyID#s")

                    objCmd.SetParameter("AcCompanyID", Me.AcCompanyID, True)

                    Dim dt As DataTable = objCmd.ExecuteDataTable(myConnection)

                    If dt.Rows.Count > 0 Then
                        _AcLocationID = dt.Rows(0).Item("AcLocationID").ToString
                    End If
                End If

                If SmartIntegrationLib.IsLocationExists(_AcLocationID, myDBConnection) = False Then
                    Me.DoAddLog($"Location ID: {_AcLocationID} not found.")
                    err.AppendLine($"Location ID: {_AcLocationID} not found.")
                    Me.SyncStatus = SyncStatusEnum.Failed
                End If


                If Me.SyncStatus = SyncStatusEnum.Failed Then
                    ' Throwing here leaves the current file and all later files unmoved in the
                    ' import folder, since the outer Catch ends the run.
                    Throw New Exception(err.ToString)
                End If

                ' Distinct non-empty document numbers in order of first appearance; rows with a
                ' blank document number are never imported.
                Dim dtDocNo = (From row As DataRow In dsExcel.Tables(0).Rows
                               Let docNo = row.Field(Of String)(colNameDocNumber)
                               Where Not String.IsNullOrEmpty(docNo)
                               Select docNo).Distinct.ToList

                Dim docCount As Integer = 0
                Dim maxDocCount As Integer = dtDocNo.Count
                Dim failCount As Integer = 0
                For Each docNo As String In dtDocNo

                    docCount += 1
                    lblProgress.Text = $"Processing document: {docNo} [{docCount.ToString("n0")}/{maxDocCount.ToString("n0")} documents]"
                    Me.DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    ' Documents already in the database are skipped, so re-running a file from the
                    ' Error folder creates only the documents still missing.
                    If Not SmartIntegrationLib.IsExists_AcCusInvoiceMID(docNo, myDBConnection) Then

                        Me.DoAddLog($"Creating New Document: {docNo}")
                        Application.DoEvents()


                        Dim dv As DataView = New DataView(dsExcel.Tables(0))
                        ' Selects every row of this document; the same filter text is reused for
                        ' the detail view below.
                        Dim cmd As New SymeTra($"[{colNameDocNumber}] = @DocumentNumber#s")
                        cmd.SetParameter("DocumentNumber", docNo, True)
                        dv.RowFilter = cmd.GenerateScript(False)

                        ' Create header info
                        Dim Cols As String() = {colNameDocDate, colNameDocNumber, colNameDocMatricNumber}
                        ' Header rows are distinct on date, number and matric number together.
                        ' Rows sharing a document number but differing in date or matric
                        ' number give separate header rows; such a document counts as a failure
                        ' and is not created.
                        Dim dtHeader As DataTable = dv.ToTable(True, Cols)

                        ' Filled for the header row with the matric number once the customer check
                        ' passes, so DoCalculate receives it in the header table.
                        dtHeader.Columns.Add("AcCustomerID", GetType(String))
                        If dtHeader.Rows.Count > 1 Then
                            Dim errHeader As String = $"Date or matric number differ between lines of Document: {docNo}"
                            Me.DoAddLog(errHeader)
                            Me.AddToTaskLog(TimeStart, AddNo, file, 0, 0, 0, errHeader, "")
                            failCount += 1
                            ' This Continue moves on to the next document number, because the
                            ' header loop has not started yet.
                            Continue For
                        End If

                        For Each drHeader As DataRow In dtHeader.Rows

                            ' The matric number is used unchanged as the customer ID.
                            myAcCustomerID = drHeader.Item(colNameDocMatricNumber).ToString

                            Dim err2 As New Text.StringBuilder

                            If Not SmartIntegrationLib.IsExists_AcCustomerID(myAcCustomerID, myDBConnection) Then

                                err2.AppendLine($"Customer record not found Matric No : {myAcCustomerID}")
                                Me.SyncErrorLog.Append(err2.ToString)

                                Me.DoAddLog(err2.ToString)
                                Me.AddToTaskLog(TimeStart, AddNo, file, 0, 0, 0, err2.ToString, "")

                                failCount += 1

                                ' With a single header row, skipping it skips the whole document.
                                Continue For
                            End If

                            Dim CustomerID As String = myAcCustomerID

                            drHeader("AcCustomerID") = CustomerID

                            Dim DocDate As String = drHeader.Item(colNameDocDate).ToString
                            Dim docNumber As String = drHeader.Item(colNameDocNumber).ToString

                            Me.DoAddLog($"Document Date: {DocDate}")
                            Me.DoAddLog($"Customer ID : {CustomerID}")
                            Me.DoAddLog($"Invoice Number : {docNumber}")

                            Application.DoEvents()

                            Dim dv2 As DataView = New DataView(dsExcel.Tables(0))
                            dv2.RowFilter = cmd.GenerateScript(False)

                            ' Create detail info
                            Dim ColsDetail As String() = {colNameFeeType, colNameDocItemRemark, colNameDocItemCreditAmount, colNameDocItemDebitAmount, colNameDocItemTaxType, colNameDocItemEInvoiceItemTaxTypeID, colNameDocItemBaseAmount, colNameDocItemTaxAmount}
                            ' Distinct is False here, so two identical lines on one document both
                            ' become items.
                            Dim dtDetail As DataTable = dv2.ToTable(False, ColsDetail)

                            Dim ItemNo As Integer = 0
                            For Each drDetail As DataRow In dtDetail.Rows

                                ItemNo += 1

                                Dim ItemRemark As String = drDetail.Item(colNameDocItemRemark).ToString
                                Dim Qty As Decimal = 1
                                Dim BaseAmount As Decimal = 0
                                Dim TaxAmount As Decimal = 0
                                Dim DebitAmount As Decimal = 0
                                Dim CreditAmount As Decimal = 0

                                ' Unparseable or blank amounts are written back as 0 into
                                ' dtDetail, so DoCalculate sees 0; for example, a Base Amount of
                                ' 'n/a' becomes 0.
                                If Not Decimal.TryParse(drDetail.Item(colNameDocItemBaseAmount).ToString, BaseAmount) Then
                                    drDetail.Item(colNameDocItemBaseAmount) = 0
                                    BaseAmount = 0
                                End If

                                If Not Decimal.TryParse(drDetail.Item(colNameDocItemTaxAmount).ToString, TaxAmount) Then
                                    drDetail.Item(colNameDocItemTaxAmount) = 0
                                    TaxAmount = 0
                                End If

                                If Not Decimal.TryParse(drDetail.Item(colNameDocItemDebitAmount).ToString, DebitAmount) Then
                                    drDetail.Item(colNameDocItemDebitAmount) = 0
                                    DebitAmount = 0
                                End If

                                If Not Decimal.TryParse(drDetail.Item(colNameDocItemCreditAmount).ToString, CreditAmount) Then
                                    drDetail.Item(colNameDocItemCreditAmount) = 0
                                    CreditAmount = 0
                                End If


                                ' Amounts are signed from the debit side: Debit 106, Credit 0 and
                                ' Tax 6 give a total of 106 and a unit price ex tax of 100, while
                                ' Debit 0 and Credit 50 give -50.
                                Dim ItemTotalAmount As Decimal = DebitAmount - CreditAmount
                                Dim ItemTaxAmt As Decimal = TaxAmount
                                Dim ItemUnitPriceExTax As Decimal = ItemTotalAmount - TaxAmount
                                Dim ItemDiscAmt As Decimal = 0
                                Dim TaxRefName As String = drDetail.Item(colNameDocItemTaxType).ToString
                                ' The fee head is trimmed and lower-cased first, so 'Tuition Fee '
                                ' gives '010'; any other fee head, blank included, gives '022'.
                                Dim Classification As String = IIf(drDetail.Item(colNameFeeType).ToString.Trim.ToLower.Equals("tuition fee"), "010", "022")
                                ' '6' becomes '06' and a blank becomes '00'; values of two or more
                                ' characters are left as they are.
                                Dim AcEInvoiceItemTaxTypeID As String = drDetail.Item(colNameDocItemEInvoiceItemTaxTypeID).ToString.PadLeft(2, "0"c)


                                ' These locals only feed the log here; dtHeader and the sanitized
                                ' dtDetail are what go on to DoCalculate.
                                Me.DoAddLog($"   Item No: {ItemNo.ToString}")
                                Me.DoAddLog($"   Item Remark 1 : {ItemRemark}")
                                Me.DoAddLog($"   Quantity : {Qty.ToString("N0")}")
                                Me.DoAddLog($"   Unit Price : {ItemUnitPriceExTax.ToString("N2")}")
                                Me.DoAddLog($"   Discount : {ItemDiscAmt.ToString("N2")}")
                                Me.DoAddLog($"   Tax : {TaxRefName}")
                                Me.DoAddLog($"   TaxAmt : {ItemTaxAmt.ToString("N2")}")
                                Me.DoAddLog($"   Amount : {ItemTotalAmount.ToString("N2")}")
                                Me.DoAddLog($"   Classification : {Classification}")
                                Me.DoAddLog($"   Item Tax Type ID : {AcEInvoiceItemTaxTypeID}")

                                Application.DoEvents()
                            Next

                            Dim myInvoiceMain As New AcCusInvoiceM
                            Dim myInvoiceDetailList As New List(Of AcCusInvoiceD)

                            Dim calcErr As String = String.Empty
                            ' A calculation failure counts against the file and skips saving,
                            ' while a save or post failure below throws and ends the whole run.
                            If DoCalculate(dtHeader, dtDetail, myInvoiceMain, myInvoiceDetailList, myCompanySetting, cEInvoiceRestApiClientManager, calcErr) = False Then
                                Me.DoAddLog(calcErr)
                                Me.AddToTaskLog(TimeStart, AddNo, file, 0, 0, 0, calcErr, "")

                                failCount += 1
                                Continue For
                            End If


                            lblProgress.Text = $"Saving document: {docNo}..."
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            Dim ErrMsg As String = String.Empty
                            ' Saving comes before posting, which is handed the same main record
                            ' that was just saved.
                            If DoSaveToDatabase(myInvoiceMain, myInvoiceDetailList, ErrMsg) = False Then
                                Throw New Exception(ErrMsg)
                            End If

                            lblProgress.Text = $"Posting document: {docNo}..."
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            Dim ErrMsg2 As String = String.Empty
                            If DoPostingTransaction(myInvoiceMain, ErrMsg2) = False Then
                                Throw New Exception(ErrMsg2)
                            End If

                        Next

                    Else
                        Me.DoAddLog($"Record skipped due to Document already exists: {docNo}")
                        Application.DoEvents()

                    End If


                Next

                ' Both folders are created up front so the target chosen below always exists.
                If System.IO.Directory.Exists(doneDir) = False Then
                    System.IO.Directory.CreateDirectory(doneDir)
                End If

                If System.IO.Directory.Exists(errDir) = False Then
                    System.IO.Directory.CreateDirectory(errDir)
                End If

                Dim targetMoveDir As String = doneDir
                ' One failed document sends the whole file to Error, although documents already
                ' created from it stay saved.
                If failCount > 0 Then targetMoveDir = errDir
                If failCount > 0 Then hasFailedFile = True

                Try
                    System.IO.File.Copy(file, System.IO.Path.Combine(targetMoveDir, System.IO.Path.GetFileName(file)), True)
                    System.IO.File.Delete(file)
                Catch ex As Exception
                    ' A failed move is only logged; the file then stays in the import folder or,
                    ' if only the delete failed, ends up in both places.
                    Me.DoAddLog(ex.Message)
                    Application.DoEvents()
                End Try

            Next

            lblProgress.Text = $"Process completed."
            Application.DoEvents()
            ' A file moved to Error, by its columns or by a failed document, makes the run
            ' Failed.
            Me.SyncStatus = If(hasFailedFile, SyncStatusEnum.Failed, SyncStatusEnum.Success)

        Catch ex As Exception
            ' Reached on a location failure, a save or post failure, or any unexpected error; the
            ' message goes to SyncErrorLog and the remaining files are left unprocessed.
            lblProgress.Text = $"Process completed with errors."
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub


End Class
