' Imports credit-note rows from spreadsheet files in the import folder, one file at a time, and
' turns each distinct document number into a saved and posted supplier credit note. Each file goes
' through the same steps in order: read and trim the sheet, check required columns, check every
' location, then group rows per document number, calculate, save and post. Files end up in the
' Error or Processed subfolder. The instance flags isHasError, ErrorMsg and isMoveToError are
' shared with DoCalculate and the move step. SyncStatus is reset per file but also feeds the
' overall result.
Imports System.IO
Imports System.Text
Imports DevExpress
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports ValbeRo.EldeNix.DynaMod
Imports ValbeRo.EldeNix.DynaMod.Models

Partial Public Class SmartIntegrationTaskRun_SYLANOR_IMPORT_SUP_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        ' The error flags are cleared at the start of each run so a failed earlier run cannot send
        ' this run's first file to Error.
        Me.isHasError = False
        Me.ErrorMsg = ""
        Me.isMoveToError = False
        Dim DoTime As String = Now().ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim iTotalRowCount As Integer = 0
        Dim Counter As Integer = 0
        Dim DBResult As String = String.Empty

        Call DoInit_ExpectedColumnList()

        ' The connection and the wrapper built from the same connection string serve different
        ' helpers. The company settings and the REST client are created once per run and reused
        ' for every document through DoCalculate.
        Me.myConnection = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        Dim CompanySetting As New SmartCompanySystemSetting(AcCompanyID, Me.myConnection)
        Dim rest As New SmartEInvoiceRestApiClientManager(AcCompanyID, Me.myDBConnection)

        Try
            Dim isError As Boolean = False
            Dim myMgr As New SmartIntegrationManager(Me.myDBConnection.DBConnectionString)

            Dim iFileRunCount As Integer = 0
            Dim iTotalFileCount As Integer = 0

            Dim MasterFilePath As String = Me.ImportPath
            Dim MasterFileFormat As String = Me.FileFormatFileName

            Dim ErrorPath As String = System.IO.Path.Combine(MasterFilePath, "Error")
            Dim ProcessedPath As String = System.IO.Path.Combine(MasterFilePath, "Processed")

            ' Only the top folder is scanned, so files already moved into Error or Processed are
            ' not picked up again. The list is sorted so files are handled in name order.
            Dim FileList() As String = Directory.GetFiles(MasterFilePath, MasterFileFormat, SearchOption.TopDirectoryOnly)
            Array.Sort(FileList)

            iTotalFileCount = FileList.Length
            ' The progress bar moves one step per file, not per document.
            Me.pbarMaster.Properties.Maximum = iTotalFileCount
            Me.pbarMaster.Position = 0

            For Each FilePath As String In FileList
                ' A location failure in the previous file is carried into the run result here,
                ' before SyncStatus is reset to Success for this file.
                If Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed Then isError = True
                ' isFileError is set only by a duplicate document inside this file. It decides
                ' later whether the file is deleted from the import folder.
                Dim isFileError As Boolean = False
                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
                iFileRunCount = iFileRunCount + 1
                Counter += 1
                Me.lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", FilePath, iFileRunCount.ToString("n0"), iTotalFileCount.ToString("n0"))
                Me.DoAddLog(Me.lblProgress.Text)
                Me.pbarMaster.Position += 1
                ' DoEvents lets the label and progress bar repaint while this long loop runs.
                Application.DoEvents()

                Dim sbError As New StringBuilder
                Dim myExcelLib As New SmartExcelLib

                Call myExcelLib.DoImportFile(FilePath, True)

                Dim ds As DataSet = myExcelLib.DatasetForProcessing

                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                    Dim dtData As DataTable = ds.Tables(0)

                    ' Only text and identifier columns are trimmed; numeric columns such as
                    ' Quantity are left untouched. Trimming matters because Document Number drives
                    ' the distinct list, the row filter and the existence check. Without it, "
                    ' CN001" and "CN001" would count as two documents.
                    Dim ColumnTitles() As String = {"Document Number", "Supplier ID", "Supplier Name", "Document Reference", "Document Remark", "Stock ID", "Item Remark 1", "UOM ID", "Location ID", "Classification", "Document Number Orig"}

                    For Each row As DataRow In dtData.Rows
                        For Each item As String In ColumnTitles
                            ' Columns the sheet lacks are skipped, and DBNull cells are left as
                            ' DBNull.
                            If dtData.Columns.Contains(item) AndAlso Not IsDBNull(row(item)) Then
                                row(item) = row(item).ToString().Trim()
                            End If
                        Next
                    Next

                    ' Columns read later but not required are added empty when the sheet lacks them.
                    For Each item As String In New String() {"Supplier Name", "Document Reference", "Document Remark", "TaxAmt"}
                        If Not dtData.Columns.Contains(item) Then dtData.Columns.Add(item, GetType(String))
                    Next

                End If

                Dim v As New List(Of String)
                ' v receives the names of the missing columns. Both the visible log and
                ' SyncErrorLog get the same listing.
                Dim isvalid As Boolean = Me.IsValidExcelColumns(ds, v)
                If Not isvalid Then
                    sbError.AppendLine()
                    sbError.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", FilePath, vbCrLf))
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", FilePath, vbCrLf))

                    For Each str As String In v
                        sbError.AppendLine(String.Format("{0}", str))
                        SyncErrorLog.AppendLine(String.Format("{0}", str))
                    Next
                    Me.DoAddLog(sbError.ToString)

                    If Not Directory.Exists(ErrorPath) Then
                        Directory.CreateDirectory(ErrorPath)
                    End If

                    Try
                        ' The file is moved by copy with overwrite, then delete. An older file of
                        ' the same name in Error is therefore replaced. If the delete fails, the
                        ' file stays in the import folder and the failure is only logged.
                        File.Copy(FilePath, System.IO.Path.Combine(ErrorPath, System.IO.Path.GetFileName(FilePath)), True)
                        File.Delete(FilePath)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", ErrorPath, ex.Message))
                    End Try

                    isError = True
                    ' A file with a bad layout is not processed further, and the run is marked as
                    ' errored.
                    Continue For
                End If

                Dim dvHeader As New DataView(ds.Tables(0))
                Dim HeaderColumn() As String = {"Location ID"}
                ' ToTable with distinct=True yields one row per Location ID, so each location is
                ' looked up once per file. For example, 10 rows spread over 2 locations give 2
                ' lookups.
                Dim TotalItemList As DataTable = dvHeader.ToTable(True, HeaderColumn)
                Dim ErrorMessage As New StringBuilder

                For Each drHeader As DataRow In TotalItemList.Rows
                    Dim LocationID As String = drHeader("Location ID").ToString
                    If Not SmartIntegrationLib.IsLocationExists(LocationID, Me.myDBConnection) Then
                        Me.DoAddLog(String.Format("Location ID: {0} not found.", LocationID))
                        ErrorMessage.AppendLine(String.Format("Location ID: {0} not found.", LocationID))
                        ' Every missing location is collected before deciding, so the log lists
                        ' all of them rather than only the first.
                        Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                    End If
                Next

                ' When any location is missing, no document in this file is created. The file is
                ' also not moved and stays in the import folder.
                If Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed Then
                    SyncErrorLog.AppendLine(FilePath)
                    SyncErrorLog.Append(ErrorMessage.ToString)
                Else

                    ' Distinct keeps the first-seen order, so documents are created in the order
                    ' they first appear in the sheet.
                    Dim DistinctDocumentIDList = ds.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row.Field(Of String)("Document Number")).Distinct().ToList()
                    Dim iCount As Integer = 0
                    Dim iTotalCount As Integer = DistinctDocumentIDList.Count

                    For Each DocID As String In DistinctDocumentIDList
                        iCount += 1

                        Me.lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", DocID, iCount.ToString("n0"), iTotalCount.ToString("n0"))
                        Me.DoAddLog(Me.lblProgress.Text)

                        Application.DoEvents()

                        ' Documents that already exist are skipped and only logged, not counted as
                        ' errors, so re-importing the same file does not create duplicates.
                        If Not SmartIntegrationLib.IsExists_AcSupCreditNoteMID(DocID, Me.myDBConnection) Then
                            Call DoAddLog(String.Format("Creating New Document: {0}", DocID))
                            Application.DoEvents()

                            Dim dv As New DataView(ds.Tables(0))
                            ' The same SymeTra filter is reused at 195, so the header view and the
                            ' detail view select exactly the same rows.
                            Dim cmd As New SymeTra("[Document Number] = @DocumentNumber#s")
                            cmd.SetParameter("DocumentNumber", DocID, True)
                            dv.RowFilter = cmd.GenerateScript(False)

                            Dim ColumnTitles() As String = {"Document Number", "Document Date", "Supplier ID", "Supplier Name", "Document Reference", "Document Remark", "Location ID", "Currency Rate", "Document Number Orig"}
                            ' ToTable(False, ...) keeps every line of the document, so a
                            ' three-line document yields three header rows. The grouping below
                            ' collapses them to one row per Document Date. If two lines carry
                            ' different dates, two rows remain and the document is treated as a
                            ' duplicate.
                            Dim dtGroup As DataTable = dv.ToTable(False, ColumnTitles)

                            ' Group by 'Document Number' and 'Document Date' to get the first row of each group
                            Dim GroupedData = dtGroup.AsEnumerable().GroupBy(Function(row) New With {
                                Key .AcSupInvoiceMID = row("Document Number"),
                                Key .DocumentDate = row("Document Date")
                            }).Select(Function(grp) grp.First())

                            ' Convert the result back to a DataTable
                            dtGroup = GroupedData.CopyToDataTable

                            ' Check if the DataTable has more than 1 row
                            If dtGroup.Rows.Count > 1 Then
                                Call DoAddLog("----------------------------------------------------------------------------------------------------")
                                Call DoAddLog(String.Format("Record skipped due to Duplicate AcSupCreditNoteMID within the Excel: {0}", DocID))
                                Call DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                Application.DoEvents()

                                ' A duplicate marks both the run and this file as errored but does
                                ' not send the file to Error. Other documents in the file
                                ' continue.
                                isError = True
                                isFileError = True
                            Else
                                For Each row As DataRow In dtGroup.Rows
                                    ' Perform operations with each row
                                    Dim TransactionDate As String = row("Document Date").ToString
                                    Dim CardID As String = row("Supplier ID").ToString
                                    ' The term ID is fixed and is only written to the log in this
                                    ' method.
                                    Dim AcTermID As String = "CASH"
                                    Dim DocRef As String = row("Document Reference").ToString
                                    Dim DocRemark As String = row("Document Remark").ToString

                                    Call DoAddLog(String.Format("Document Date: {0}", TransactionDate))
                                    Call DoAddLog(String.Format("Supplier ID : {0}", CardID))
                                    Call DoAddLog(String.Format("AcTerm ID : {0}", AcTermID))
                                    Call DoAddLog(String.Format("Document Reference : {0}", DocRef))
                                    Call DoAddLog(String.Format("Document Remark : {0}", DocRemark))
                                    Application.DoEvents()

                                    Dim dvDetail As New DataView(ds.Tables(0))
                                    dvDetail.RowFilter = cmd.GenerateScript(False)

                                    Dim ColumnTitles1() As String = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "TaxAmt", "Amount", "Classification"}
                                    ' dtGroupDetail is what DoCalculate receives. The decimals
                                    ' parsed in the loop below feed only the log.
                                    Dim dtGroupDetail As DataTable = dvDetail.ToTable(False, ColumnTitles1)

                                    Dim iErr As Integer = 0

                                    For Each detailRow As DataRow In dtGroupDetail.Rows
                                        iErr += 1

                                        Dim StockID As String = detailRow("Stock ID").ToString
                                        Dim UOMID As String = detailRow("UOM ID").ToString
                                        Dim HistoryRemark As String = detailRow("Item Remark 1").ToString

                                        Dim Qty As Decimal = 0
                                        Dim UnitPrice As Decimal = 0
                                        Dim Discount As Decimal = 0
                                        Dim DiscountString As String = String.Empty
                                        Dim TaxAmt As Decimal = 0
                                        Dim Amount As Decimal = 0
                                        Dim ClassificationIN As String = detailRow("Classification").ToString

                                        ' A blank or DBNull cell turns into an empty string, so it
                                        ' stays 0. Non-numeric text makes Convert.ToDecimal throw,
                                        ' and that exception ends the whole run through the outer
                                        ' Catch.
                                        If Not String.IsNullOrEmpty(detailRow("TaxAmt").ToString) Then
                                            TaxAmt = Convert.ToDecimal(detailRow("TaxAmt"))
                                        End If

                                        If Not String.IsNullOrEmpty(detailRow("Quantity").ToString) Then
                                            Qty = Convert.ToDecimal(detailRow("Quantity"))
                                        End If

                                        If Not String.IsNullOrEmpty(detailRow("Unit Price").ToString) Then
                                            UnitPrice = Convert.ToDecimal(detailRow("Unit Price"))
                                        End If

                                        If Not String.IsNullOrEmpty(detailRow("Discount").ToString) Then
                                            Discount = Convert.ToDecimal(detailRow("Discount"))
                                        End If

                                        If Not String.IsNullOrEmpty(detailRow("Amount").ToString) Then
                                            Amount = Convert.ToDecimal(detailRow("Amount"))
                                        End If

                                        Call DoAddLog(String.Format("   Item No: {0}", iErr.ToString))
                                        Call DoAddLog(String.Format("   Stock ID: {0}", StockID))
                                        Call DoAddLog(String.Format("   UOM ID: {0}", UOMID))
                                        Call DoAddLog(String.Format("   Item Remark 1 : {0}", HistoryRemark))
                                        ' Quantity is logged without decimals, so fractional
                                        ' quantities appear rounded in the log only.
                                        Call DoAddLog(String.Format("   Quantity : {0}", Qty.ToString("N0")))
                                        Call DoAddLog(String.Format("   Unit Price : {0}", UnitPrice.ToString("N2")))
                                        Call DoAddLog(String.Format("   Discount : {0}", Discount.ToString("N2")))
                                        Call DoAddLog(String.Format("   TaxAmt : {0}", TaxAmt.ToString("N2")))
                                        Call DoAddLog(String.Format("   Amount : {0}", Amount.ToString("N2")))
                                        Call DoAddLog(String.Format("   Classification : {0}", ClassificationIN))

                                        Application.DoEvents()
                                    Next

                                    Dim myOrder As New AcSupCreditNoteM
                                    Dim myOrderDetails As New List(Of AcSupCreditNoteD)

                                    Dim DoCalculateResult As Boolean = False
                                    Dim DoResultMessage As String = String.Empty
                                    ' myOrder and myOrderDetails are the same instances later
                                    ' passed to DoSaveToDatabase and DoPostingTransaction, so
                                    ' calculation must come first. DoResultMessage carries the
                                    ' reason when the result is False.
                                    DoCalculateResult = DoCalculate(dtGroup, dtGroupDetail, myOrder, myOrderDetails, CompanySetting, rest, DoResultMessage)

                                    ' The shared isHasError flag is checked right after
                                    ' DoCalculate. It is cleared here so the next document starts
                                    ' clean, and isMoveToError is kept so the whole file goes to
                                    ' Error after all its documents are tried. Exit For leaves
                                    ' only the header-row loop, which holds one row at this point,
                                    ' so the remaining documents are still processed.
                                    If Me.isHasError = True Then
                                        Call DoAddLog("----------------------------------------------------------------------------------------------------")
                                        Call DoAddLog(Me.ErrorMsg)
                                        SyncErrorLog.AppendLine(String.Format("{0}: {1}", DocID, Me.ErrorMsg))
                                        isError = True
                                        Call DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                                        Me.isHasError = False
                                        Me.ErrorMsg = ""
                                        Me.isMoveToError = True
                                        Exit For
                                    End If

                                    If DoCalculateResult = False Then
                                        ' Any exception thrown here jumps to the outer Catch. That
                                        ' stops all remaining documents and files, marks the run
                                        ' Failed, and leaves the current file in the import
                                        ' folder.
                                        Throw New Exception(DoResultMessage)
                                    End If

                                    Me.lblProgress.Text = String.Format("Saving document: {0}...", DocID)
                                    Me.DoAddLog(Me.lblProgress.Text)
                                    Application.DoEvents()

                                    Dim DBMessage As String = String.Empty
                                    ' Saving happens before posting; a failed save means nothing
                                    ' is posted for this document.
                                    If Me.DoSaveToDatabase(myOrder, myOrderDetails, DBMessage, dtGroup) = False Then
                                        Throw New Exception(DBMessage)
                                    End If

                                    Me.lblProgress.Text = String.Format("Posting document: {0}...", DocID)
                                    Me.DoAddLog(Me.lblProgress.Text)
                                    Application.DoEvents()

                                    Dim PostMessage As String = String.Empty
                                    If Me.DoPostingTransaction(myOrder, PostMessage) = False Then
                                        Throw New Exception(PostMessage)
                                    End If

                                Next
                            End If
                        Else
                            Call DoAddLog(String.Format("Record skipped due to Document already exists: {0}", DocID))
                            Application.DoEvents()
                        End If
                    Next

                    ' isMoveToError is reset after the move so the next file is judged on its own
                    ' documents.
                    If Me.isMoveToError = True Then
                        If Not Directory.Exists(ErrorPath) Then
                            Directory.CreateDirectory(ErrorPath)
                        End If

                        Try
                            File.Copy(FilePath, System.IO.Path.Combine(ErrorPath, System.IO.Path.GetFileName(FilePath)), True)
                            File.Delete(FilePath)
                        Catch ex As Exception
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", ErrorPath, ex.Message))
                        End Try

                        Me.isMoveToError = False
                    Else
                        If Not Directory.Exists(ProcessedPath) Then
                            Directory.CreateDirectory(ProcessedPath)
                        End If

                        Try
                            ' The copy overwrites any same-named file already in Processed.
                            File.Copy(FilePath, System.IO.Path.Combine(ProcessedPath, System.IO.Path.GetFileName(FilePath)), True)

                            ' isFileError is reset for each file, so after a duplicate in this
                            ' file, only this file is copied to Processed but also left in the
                            ' import folder.
                            If isFileError = False Then
                                File.Delete(FilePath)
                            End If
                        Catch ex As Exception
                            ' A failed copy or delete into Processed is only logged and does not
                            ' mark the run as errored.
                            Me.DoAddLog(ex.Message)
                            Application.DoEvents()
                        End Try

                    End If

                End If
            Next

            ' Missing columns, a duplicate, a failed location check or a file sent to Error by a
            ' calculation problem ends the run as Failed.
            If isError = False AndAlso Me.SyncStatus <> SmartIntegrationTaskBase.SyncStatusEnum.Failed Then
                Me.lblProgress.Text = "Process completed."
                Application.DoEvents()
                ' Success requires both no recorded errors and no location failure in the last
                ' file. The last file's location failure never reaches the check at 51.
                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
            Else
                Me.lblProgress.Text = "Process completed with errors."
                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' The outer Catch handles every thrown error the same way: it adds the message to
            ' SyncErrorLog and marks the run Failed, with no further files processed.
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

End Class
