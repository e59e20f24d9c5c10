' Imports supplier debit notes from spreadsheet files in the import folder, one file at a time in
' sorted name order, and creates, saves and posts one document per new document number. DoSyncData
' reads each file into a DataSet and normalises its text. It then checks the required columns and
' every referenced location and supplier before any document is built, so one unknown code holds
' back the whole file. Each document's header and line rows go to DoCalculate, DoSaveToDatabase
' and DoPostingTransaction in that order. The shared fields isHasError, ErrorMsg and isMoveToError
' are read after DoCalculate and decide whether the file ends up in the Error subfolder or the
' Processed subfolder. In some cases the file stays in the import folder instead.
Imports ValbeRo.EldeNix.Common
Imports ValbeRo.EldeNix.DynaMod.Models
Imports ValbeRo.EldeNix.DynaMod.Repositories
Imports SmartAccLibrary
Imports SmartAccLibrary.ModuleControl
Imports SmartEInvoiceRestClient

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' These are reset because DoCalculate's failure is read back through these shared fields;
        ' a value left from an earlier run would send the first document straight to the error
        ' path.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim currentDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim iRecCount As Integer = 0   'How many Record Synchronize
        Dim msg As String = String.Empty  'Number of record being process

        ' Builds the expected column list once, before any file is read.
        DoInit_ExpectedColumnList()
        ' A new connection object is created per run and handed to the company settings object;
        ' the API client manager and the lookup helpers below take myDBConnection instead.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Dim myGlobal As SmartCompanySystemSetting = New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' myGlobal and apiClientMgr are built once and passed to DoCalculate for every document of
        ' every file.
        Dim apiClientMgr As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            Dim isHasErrOrder As Boolean = False

            Dim myGWLib As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            '#3 Loop each import file in directory, and process the import functionalities
            Dim FileCount As Integer = 0
            Dim FileTotalCount As Integer = 0
            Dim sDir As String = ImportPath
            Dim sFFileName As String = FileFormatFileName
            ' Error and Processed are subfolders of the import folder; because the search below is
            ' top-directory only, files moved there are never picked up again.
            Dim sErrorDir As String = IO.Path.Combine(sDir, "Error")
            Dim sProcessDir As String = IO.Path.Combine(sDir, "Processed")

            Dim sFiles As String() = IO.Directory.GetFiles(sDir, sFFileName, IO.SearchOption.TopDirectoryOnly)
            ' Array.Sort orders the full paths with the default string comparison, so files are
            ' handled in name order, e.g. a file named A.xlsx before B.xlsx.
            Array.Sort(sFiles)
            FileTotalCount = sFiles.Length
            ' The progress bar counts files, one step per file, whether the file succeeds, is
            ' skipped or fails.
            pbarMaster.Properties.Maximum = FileTotalCount
            pbarMaster.Position = 0
            For Each sFile As String In sFiles
                ' Status is reset per file because the location and supplier checks below test
                ' SyncStatus to decide whether to skip this file; without the reset, one bad file
                ' would make every later file skip as well.
                SyncStatus = SyncStatusEnum.Success
                Dim isHasErrOrderInFile As Boolean = False
                FileCount = FileCount + 1

                iRecCount += 1

                '#3.1 Preparation
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", sFile, FileCount.ToString("n0"), FileTotalCount.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' DoEvents pumps the message queue so the label and progress bar repaint during
                ' this long synchronous work; the later calls serve the same purpose.
                Application.DoEvents()

                Dim strb As New System.Text.StringBuilder

                '#3.2 Datasource validation
                '' Proceed if file is excel file
                Dim oDs As New SmartExcelLib
                oDs.DoImportFile(sFile, True)

                Dim dsDataSource As DataSet = oDs.DatasetForProcessing
#Region "Remove unwanted characters e.g. tab,non-breaking-space  for all text columns imported from Excel"
                If dsDataSource IsNot Nothing AndAlso dsDataSource.Tables.Count > 0 Then
                    Dim dtImported As DataTable = dsDataSource.Tables(0)
                    ' Header names are normalised first, so a header ending in a non-breaking
                    ' space still matches the exact names used by the Contains checks and column
                    ' lookups further down.
                    For Each importColumn As DataColumn In dtImported.Columns
                        ' Replace non-breaking spaces
                        importColumn.ColumnName = importColumn.ColumnName.Replace(ChrW(160), " ").Trim()
                    Next


                    Dim expectedStringColList As String() = New String() {"Document Number", "Supplier ID", "Supplier Name", "Document Reference", "Match Document No", "Document Remark", "Stock ID", "Item Remark 1", "UOM ID", "Location ID", "Classification", "EInvoiceRefNumberCustom"}

                    ' String.Trim treats tabs and non-breaking spaces as white space, so leading
                    ' and trailing ones are removed while inner ones stay. Only the listed text
                    ' columns are touched, and DBNull cells are left as they are.
                    For Each importRow As DataRow In dtImported.Rows
                        For Each col In expectedStringColList
                            If dtImported.Columns.Contains(col) AndAlso Not IsDBNull(importRow(col)) Then
                                'Remove tabs and non-breaking spaces
                                importRow(col) = importRow(col).ToString().Trim()
                            End If
                        Next
                    Next
                End If
#End Region

                Dim errMsg As New List(Of String)

                ' On a failed check the message goes both to the on-screen log and to
                ' SyncErrorLog, then the file is moved to Error and the loop goes on to the next
                ' file.
                If IsValidExcelColumns(dsDataSource, errMsg) = False Then

                    strb.AppendLine()
                    strb.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sFile, vbCrLf))

                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sFile, vbCrLf))

                    For Each msg2 As String In errMsg
                        strb.AppendLine(String.Format("{0}", msg2))
                        SyncErrorLog.AppendLine(String.Format("{0}", msg2))
                    Next

                    DoAddLog(strb.ToString)

                    If Not IO.Directory.Exists(sErrorDir) Then
                        IO.Directory.CreateDirectory(sErrorDir)
                    End If

                    Try
                        ' Copy the file to the "error" directory
                        IO.File.Copy(sFile, IO.Path.Combine(sErrorDir, IO.Path.GetFileName(sFile)), True)

                        IO.File.Delete(sFile)

                    Catch ex As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", sErrorDir, ex.Message))
                    End Try

                    isHasErrOrder = True
                    Continue For

                End If

                ' Only filter rows where the Location ID is not empty
                dsDataSource.Tables(0).Columns.Add("LocationTrim", GetType(String), "TRIM([Location ID])")
                ' The computed LocationTrim column lets the filter reject cells that are blank
                ' after trimming; e.g. values "L1", "", "L1" and "L2" leave two distinct rows, L1
                ' and L2.
                Dim deptFilteredView As New DataView(dsDataSource.Tables(0))
                deptFilteredView.RowFilter = "LocationTrim IS NOT NULL AND LocationTrim <> ''" 'empty or null only

                Dim columns() As String = {"Location ID"}
                ' Call ToTable() with distinct being TRUE.
                Dim distinctdepTable As DataTable = deptFilteredView.ToTable(True, columns)

                Dim strbUserLoc As New System.Text.StringBuilder
                For Each row As DataRow In distinctdepTable.Rows
                    Dim docLocID As String = row("Location ID").ToString
                    ' Every distinct location is checked rather than stopping at the first missing
                    ' one, so the log lists all unknown codes of the file in one pass.
                    If SmartIntegrationLib.IsLocationExists(docLocID, Me.myDBConnection) = False Then
                        DoAddLog(String.Format("Location ID: {0} not found.", docLocID))
                        strbUserLoc.AppendLine(String.Format("Location ID: {0} not found.", docLocID))
                        SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", docLocID))
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' A file with any unknown location is skipped without being moved, so it stays in
                ' the import folder and is read again on the next run; no document from it is
                ' created.
                If SyncStatus = SyncStatusEnum.Failed Then

                    isHasErrOrder = True
                    Continue For

                Else

                    'Check SupplierID
                    ' Only filter rows where the SupplierID is not empty
                    dsDataSource.Tables(0).Columns.Add("SupplierTrim", GetType(String), "TRIM([Supplier ID])")
                    ' The same blank-filter and distinct pattern is applied to suppliers, and it
                    ' only runs once every location has been found.
                    Dim SupplierFilteredView As New DataView(dsDataSource.Tables(0))
                    SupplierFilteredView.RowFilter = "SupplierTrim IS NOT NULL AND SupplierTrim <> ''" 'empty or null only

                    Dim suppliercolumns() As String = {"Supplier ID"}
                    ' Call ToTable() with distinct being TRUE.
                    Dim distinctSupplierTable As DataTable = SupplierFilteredView.ToTable(True, suppliercolumns)

                    Dim strbSup As New System.Text.StringBuilder
                    For Each row As DataRow In distinctSupplierTable.Rows
                        Dim docSupplierID As String = row("Supplier ID").ToString
                        If SmartIntegrationLib.IsSupplierExists(docSupplierID, Me.myDBConnection) = False Then
                            DoAddLog(String.Format("Supplier ID: {0} not found.", docSupplierID))
                            strbSup.AppendLine(String.Format("Supplier ID: {0} not found.", docSupplierID))
                            SyncErrorLog.AppendLine(String.Format("Supplier ID: {0} not found.", docSupplierID))
                            SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next

                    ' As with locations, the file stays in place, none of its documents are
                    ' created, and the run ends as Failed.
                    If SyncStatus = SyncStatusEnum.Failed Then
                        isHasErrOrder = True
                        Continue For
                    End If

                    'Loop every records based on same document number
                    Dim distinctDocNoList = dsDataSource.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row.Field(Of String)("Document Number")).Distinct().ToList()
                    Dim iDocNo As Integer = 0
                    Dim iDocCount As Integer = distinctDocNoList.Count
                    For Each docNoStr As String In distinctDocNoList

                        ' VB string equality treats Nothing as equal to String.Empty, so the first
                        ' test already catches both cases.
                        If docNoStr = String.Empty Or docNoStr Is Nothing Then
                            'Stop processing this document due to the data is empty
                            Continue For
                        End If

                        iDocNo = iDocNo + 1
                        lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", docNoStr, iDocNo.ToString("n0"), iDocCount.ToString("n0"))
                        DoAddLog(lblProgress.Text)

                        Application.DoEvents()

                        ' When IsExists_AcSupDebitNoteMID reports the number as present, the
                        ' document is only logged as skipped and none of its rows are read.
                        If SmartIntegrationLib.IsExists_AcSupDebitNoteMID(docNoStr, myDBConnection) = False Then

                            DoAddLog(String.Format("Creating New Document: {0}", docNoStr))
                            Application.DoEvents()

                            Dim deptFilteredView2 As New DataView(dsDataSource.Tables(0))
                            ' The row filter text is generated from cmd2 with docNoStr bound as a
                            ' parameter; the same cmd2 is reused for the detail view, so the
                            ' header and the lines come from the same set of rows.
                            Dim cmd2 = New SymeTra("[Document Number] = @DocumentNumber#s")
                            cmd2.SetParameter("DocumentNumber", docNoStr, True)
                            deptFilteredView2.RowFilter = cmd2.GenerateScript(False)


                            Dim mastercolumns() As String = New String() {"Document Date", "Document Number", "Supplier ID", "Supplier Name", "Currency Rate", "Document Reference", "Match Document No", "Document Remark", "Location ID"}
                            Dim masterSelectedColList As New List(Of String)

                            masterSelectedColList.AddRange(mastercolumns)
                            'Add additional expected columns that need to return only if it exists.
                            If dsDataSource.Tables(0).Columns.Contains("EInvoiceRefNumberCustom") Then
                                masterSelectedColList.Add("EInvoiceRefNumberCustom")
                            End If

                            Dim masterSelectedCols() As String = masterSelectedColList.ToArray

                            ' Call ToTable() with distinct being FALSE.

                            'Filter with row founded under the same docno
                            Dim dtDistinctMaster As DataTable = deptFilteredView2.ToTable(False, masterSelectedCols)

                            'Make sure no duplicate doc no within the excel	
                            dtDistinctMaster = dtDistinctMaster.AsEnumerable() _
                                                    .GroupBy(Function(row) New With {
                                                     Key .AcSupInvoiceMID = row("Document Number"),
                                                     Key .DocumentDate = row("Document Date")
                                                    }) _
                                                    .Select(Function(grp) grp.First()) _
                                                    .CopyToDataTable()

                            ' Rows were grouped by the key pair of document number and date, so
                            ' the lines of one document collapse to one header row unless their
                            ' dates differ. E.g. three lines of DN1, two on date A and one on date
                            ' B, give two groups, so Count is 2 and the document is skipped. Other
                            ' header fields such as Supplier ID are not compared, and the first
                            ' row of each group is the one kept.
                            If dtDistinctMaster.Rows.Count > 1 Then
                                DoAddLog("----------------------------------------------------------------------------------------------------")
                                DoAddLog(String.Format("Record skipped due to Duplicate AcSupDebitNoteMID within the Excel: {0}", docNoStr))
                                DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                Application.DoEvents()
                                ' This file is copied to Processed but kept in the import folder,
                                ' and the run ends as Failed.
                                isHasErrOrder = True
                                isHasErrOrderInFile = True
                                Continue For
                            End If

                            ' After the duplicate check the header table holds exactly one row, so
                            ' this loop body runs once per document.
                            For Each dr As DataRow In dtDistinctMaster.Rows
                                Dim docDate As String = dr("Document Date").ToString
                                Dim docSupplierID As String = dr("Supplier ID").ToString
                                ' The term is fixed and only logged here; DoCalculate receives the
                                ' header table, not this variable.
                                Dim docTermID As String = "CASH"
                                Dim docReference As String = dr("Document Reference").ToString
                                Dim docRemark As String = dr("Document Remark").ToString
                                Dim docMatchDocNo As String = dr("Match Document No").ToString

                                DoAddLog(String.Format("Document Date: {0}", docDate))
                                DoAddLog(String.Format("Supplier ID : {0}", docSupplierID))
                                DoAddLog(String.Format("AcTerm ID : {0}", docTermID))
                                DoAddLog(String.Format("Document Reference : {0}", docReference))
                                DoAddLog(String.Format("Document Remark : {0}", docRemark))
                                DoAddLog(String.Format("Match Document No : {0}", docMatchDocNo))

                                Application.DoEvents()

                                Dim deptFilteredView4 As New DataView(dsDataSource.Tables(0))
                                deptFilteredView4.RowFilter = cmd2.GenerateScript(False)

                                Dim selectColumns As String() = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "TaxAmt", "Amount", "Classification"}
                                ' ToTable requires every listed detail column; a file lacking one
                                ' throws here and the outer Catch ends the run.
                                Dim dtDetails As DataTable = deptFilteredView4.ToTable(False, selectColumns)

                                Dim iiCount As Integer = 0
                                For Each drDet As DataRow In dtDetails.Rows
                                    iiCount = iiCount + 1
                                    ' The "00" mapping and the numeric parsing in this loop feed
                                    ' only the log lines; DoCalculate below receives the raw
                                    ' dtDetails.
                                    Dim docItemStockID As String = If(drDet("Stock ID").ToString = "00", String.Empty, drDet("Stock ID").ToString)
                                    Dim docStockUOMID As String = drDet("UOM ID").ToString
                                    Dim docItemRemark As String = drDet("Item Remark 1").ToString
                                    Dim docQuantity As Decimal = 0
                                    Dim docUnitPrice As Decimal = 0
                                    Dim docDiscountPercent As Decimal = 0
                                    Dim docClassification As String = String.Empty
                                    Dim docTaxAmt As Decimal = 0

                                    docClassification = drDet("Classification").ToString()

                                    If Not String.IsNullOrEmpty(drDet("TaxAmt").ToString()) Then
                                        ' Convert.ToDecimal throws on non-numeric text. The
                                        ' exception reaches the outer Catch, which ends the whole
                                        ' run as Failed and leaves this file and any later files
                                        ' in the import folder.
                                        docTaxAmt = Convert.ToDecimal(drDet("TaxAmt"))
                                    End If

                                    If Not String.IsNullOrEmpty(drDet("Quantity").ToString()) Then
                                        docQuantity = Convert.ToDecimal(drDet("Quantity"))
                                    End If

                                    If Not String.IsNullOrEmpty(drDet("Unit Price").ToString()) Then
                                        docUnitPrice = Convert.ToDecimal(drDet("Unit Price"))
                                    End If

                                    If Not String.IsNullOrEmpty(drDet("Discount").ToString()) Then
                                        docDiscountPercent = Convert.ToDecimal(drDet("Discount"))
                                    End If

                                    DoAddLog(String.Format("   Item No: {0}", iiCount.ToString))
                                    DoAddLog(String.Format("   Stock ID: {0}", docItemStockID))
                                    DoAddLog(String.Format("   UOM ID: {0}", docStockUOMID))
                                    DoAddLog(String.Format("   Item Remark 1 : {0}", docItemRemark))
                                    ' Quantity is logged with N0, so a fractional quantity such as
                                    ' 2.5 appears rounded in the log only.
                                    DoAddLog(String.Format("   Quantity : {0}", docQuantity.ToString("N0")))
                                    DoAddLog(String.Format("   Unit Price : {0}", docUnitPrice.ToString("N2")))
                                    DoAddLog(String.Format("   Discount : {0}", docDiscountPercent.ToString("N2")))
                                    DoAddLog(String.Format("   TaxAmt : {0}", docTaxAmt.ToString("N2")))
                                    DoAddLog(String.Format("   Classification : {0}", docClassification))

                                    Application.DoEvents()

                                Next

                                Dim returnAcSupInvoiceM As New AcSupDebitNoteM
                                Dim returnAcSupInvoiceDList As New List(Of AcSupDebitNoteD)
                                Dim isValid As Boolean = False

                                Dim msg3 As String = String.Empty
                                ' DoCalculate fills the header object and line list passed in and
                                ' returns validity. A separate failure is reported through
                                ' isHasError and ErrorMsg, which is checked first.
                                isValid = DoCalculate(dtDistinctMaster, dtDetails, returnAcSupInvoiceM, returnAcSupInvoiceDList, myGlobal, apiClientMgr, msg3)
                                ' This failure is logged and cleared so the next document starts
                                ' clean, and the file is marked for the Error folder. Exit For
                                ' leaves only the header loop, so later documents in the same file
                                ' are still processed.
                                If isHasError Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(ErrorMsg)
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                    isHasError = False
                                    ErrorMsg = ""
                                    isMoveToError = True
                                    Exit For
                                End If
                                ' A False result without isHasError throws, and the outer Catch
                                ' then stops all remaining documents and files.
                                If isValid = False Then
                                    Throw New Exception(msg3)
                                End If

                                lblProgress.Text = String.Format("Saving document: {0}...", docNoStr)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim msg4 As String = String.Empty
                                ' Saving comes before posting, and posting receives the same
                                ' header object that was just saved; a False result from either
                                ' throws and aborts the run like a calculation failure.
                                isValid = DoSaveToDatabase(returnAcSupInvoiceM, returnAcSupInvoiceDList, msg4, dtDistinctMaster)
                                If isValid = False Then
                                    Throw New Exception(msg4)
                                End If

                                lblProgress.Text = String.Format("Posting document: {0}...", docNoStr)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                'If Posting
                                Dim msg5 As String = String.Empty
                                isValid = DoPostingTransaction(returnAcSupInvoiceM, msg5)
                                If isValid = False Then
                                    Throw New Exception(msg5)
                                End If
                            Next
                        Else
                            DoAddLog(String.Format("Record skipped due to Document already exists: {0}", docNoStr))
                            Application.DoEvents()
                        End If
                    Next
                    ' isMoveToError takes precedence over the duplicate flag, so the file goes to
                    ' Error even if it also held duplicates. The flag is cleared so the next file
                    ' starts clean.
                    If isMoveToError = True Then
                        isHasErrOrder = True
                        'Move file to error folder and Add Log to SyncErrorLog
                        If Not IO.Directory.Exists(sErrorDir) Then
                            IO.Directory.CreateDirectory(sErrorDir)
                        End If
                        Try
                            ' Copy the file to the "error" directory
                            IO.File.Copy(sFile, IO.Path.Combine(sErrorDir, IO.Path.GetFileName(sFile)), True)
                            IO.File.Delete(sFile)
                        Catch ex As Exception
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", sErrorDir, ex.Message))
                        End Try
                        isMoveToError = False
                    Else
                        If Not IO.Directory.Exists(sProcessDir) Then
                            IO.Directory.CreateDirectory(sProcessDir)
                        End If
                        Try
                            ' Copy the file to the "processed" directory
                            IO.File.Copy(sFile, IO.Path.Combine(sProcessDir, IO.Path.GetFileName(sFile)), True)
                            ' A file with a duplicate document is copied to Processed but left in
                            ' place, so the next run reads it again; documents that
                            ' IsExists_AcSupDebitNoteMID then reports as present are skipped.
                            If isHasErrOrderInFile = False Then
                                IO.File.Delete(sFile)
                            End If
                        Catch ex As Exception
                            ' A failed copy or delete marks the run as Failed; because the copy
                            ' comes first, a failed delete leaves the file in both folders.
                            DoAddLog(ex.Message)
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", sProcessDir, ex.Message))
                            SyncStatus = SyncStatusEnum.Failed
                            isHasErrOrder = True
                            Application.DoEvents()
                        End Try
                    End If
                End If
            Next

            ' The final status depends only on isHasErrOrder, which a duplicate document, a column,
            ' location or supplier failure and a file moved to Error set.
            If isHasErrOrder = False Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Any exception not handled per file lands here and stops the remaining files. Its
            ' message is kept in SyncErrorLog, and files not yet moved stay in the import folder.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

End Class
