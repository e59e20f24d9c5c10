' Imports spreadsheet files of supplier credit notes from the import folder and turns each new
' document number into a saved and posted credit note. Each file is loaded into a DataSet, and its
' headers and key text cells are cleaned. The file is then checked for required columns, known
' locations and known suppliers, in that order, and its rows are grouped by Document Number. For
' each document not already in the database, DoCalculate builds the header and item models, then
' DoSaveToDatabase and DoPostingTransaction run in turn. The members isHasError, ErrorMsg,
' isMoveToError, SyncStatus and SyncErrorLog carry per-document and per-file outcomes between
' these steps and decide whether a file goes to the Error or the Processed subfolder.
Imports System.IO
Imports DevExpress.XtraEditors
Imports ValbeRo.EldeNix.DynaMod.Models
Imports MailBee

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

#Region "Do Sync Data"
    ''' <summary>
    ''' Runs one import pass over every matching file. Any exception thrown inside the file loop,
    ''' including the ones raised for a failed calculation, save or post, jumps to the outer Catch.
    ''' That ends the whole pass, so later files are left unread and the current file stays in the
    ''' import folder.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' These flags are cleared at the start so that state left over from an earlier run cannot
        ' send the first file to Error.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim strDateTimeNow As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        ' Counts the files in step with TotalFileImported.
        Dim Seq As Integer = 0

        Dim strStockIDList As String = String.Empty

        '----------------------------------------------------------------------------------------------------

        DoInit_ExpectedColumnList()

        ' The connection is opened from the task's connection string and handed to the company
        ' settings object. The e-invoice client manager gets the connection wrapper instead. Both
        ' are built once and reused by DoCalculate for every document in every file.
        Me.myConnection = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)

        Dim clsCompanySystemSetting As New SmartCompanySystemSetting(Me.AcCompanyID, Me.myConnection)
        Dim clsEInvoiceRestApiClientManager As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)

        '----------------------------------------------------------------------------------------------------

        Dim isHasWarning As Boolean = False

        Try

            '------------------------------------------------------------

            Dim clsIntegrationMgr As New SmartIntegrationManager(Me.myDBConnection.DBConnectionString)

            '------------------------------------------------------------

            Dim TotalFileImported As Integer = 0
            ' TotalFiles sets the progress bar maximum, while TotalFileImported is the 1-based
            ' position shown in the progress label.
            Dim TotalFiles As Integer = 0

            Dim ifnImportPath As String = Me.ImportPath
            Dim filFileName As String = Me.FileFormatFileName
            Dim errorPath As String = IO.Path.Combine(ifnImportPath, "Error")
            Dim processedPath As String = IO.Path.Combine(ifnImportPath, "Processed")

            ' Only the top directory is searched, so files already moved into the Error and
            ' Processed subfolders under the same path are not picked up again.
            Dim FileList = Directory.GetFiles(ifnImportPath, filFileName, System.IO.SearchOption.TopDirectoryOnly)

            ' Sorting the names gives a stable processing order. For example, file_01 is imported
            ' before file_02, so the documents in the earlier file are created first.
            Array.Sort(FileList)

            '------------------------------------------------------------

            TotalFiles = FileList.Length
            pbarMaster.Properties.Maximum = TotalFiles
            pbarMaster.Position = 0

            '------------------------------------------------------------

            For Each ifnImportFile In FileList
                ' Marks a warning that belongs to this file alone, as opposed to isHasWarning,
                ' which covers the whole pass. It decides below whether the processed file is
                ' deleted from the import folder.
                Dim isHasWarningInFile As Boolean = False

                '---------------------------------------------

                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success

                TotalFileImported += 1
                Seq += 1

                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", ifnImportFile, TotalFileImported.ToString("n0"), TotalFiles.ToString("n0"))

                '---------------------------------------------

                DoAddLog(lblProgress.Text)

                ' Advances the progress bar as soon as a file is started, whatever happens to that
                ' file afterwards.
                pbarMaster.Position += 1

                ' Lets the form repaint the label and progress bar while the long loop keeps
                ' running.
                System.Windows.Forms.Application.DoEvents()

                '---------------------------------------------

                Dim sb As New System.Text.StringBuilder()

                ' A new Excel reader is created per file, so each file's DataSet is independent of
                ' the ones before it.
                Dim clsExcelClass As New SmartExcelLib()

                '---------------------------------------------

                clsExcelClass.DoImportFile(ifnImportFile, True)

                ' The DataSet may be Nothing or have no tables. In that case cleaning is skipped,
                ' and the column check below decides what happens to the file.
                Dim myDataSet As DataSet = clsExcelClass.DatasetForProcessing

                ' Only the first sheet's table is cleaned and used by every later step.
                If myDataSet IsNot Nothing AndAlso myDataSet.Tables.Count > 0 Then

                    Dim myDataTable As DataTable = myDataSet.Tables(0)

                    '------------------------------------------------------------

                    ' 清理所有欄名的前後空格與 non-breaking space
                    For Each dc As DataColumn In myDataTable.Columns
                        ' Cleaning runs before the column check, so a header typed as "Stock ID"
                        ' followed by a non-breaking space still matches the expected name.
                        dc.ColumnName = dc.ColumnName.Replace(ChrW(160), " ").Trim()
                    Next

                    '------------------------------------------------------------

                    Dim strColList() As String = {
                    "Document Number", "Supplier ID", "Supplier Name",
                    "Document Reference", "Document Number Original", "Document Remark",
                    "Stock ID", "Item Remark 1",
                    "UOM ID", "Location ID", "Classification", "EInvoiceRefNumberCustom"
                }

                    ' Trims the text key columns in place. For example, "CN001 " and "CN001" then
                    ' fall into a single document when rows are grouped, and they match the
                    ' parameterised filter. Other columns, such as Quantity and Amount, are left
                    ' as read.
                    For Each dr As DataRow In myDataTable.Rows
                        For Each col In strColList
                            If myDataTable.Columns.Contains(col) Then
                                ' DBNull cells are left alone, since calling ToString on them and
                                ' writing the result back would turn them into empty strings.
                                If Not IsDBNull(dr(col)) Then
                                    dr(col) = dr(col).ToString().Trim()
                                End If
                            End If
                        Next
                    Next

                End If

                '------------------------------------------------------------

                Dim missingCols As New List(Of String)

                ' IsValidExcelColumns fills missingCols with the names of the absent columns. A
                ' file that fails this check never reaches the location or supplier checks.
                If Me.IsValidExcelColumns(myDataSet, missingCols) = False Then

                    sb.AppendLine()
                    ' The same text goes to the on-screen log through sb and to SyncErrorLog, so
                    ' the task's error report lists the file and each missing column.
                    sb.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", ifnImportFile, vbCrLf))

                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", ifnImportFile, vbCrLf))

                    '----------------------------------------

                    For Each curMissingCol In missingCols

                        sb.AppendLine(String.Format("{0}", curMissingCol))

                        SyncErrorLog.AppendLine(String.Format("{0}", curMissingCol))

                    Next

                    '----------------------------------------

                    DoAddLog(sb.ToString())

                    '----------------------------------------

                    If IO.Directory.Exists(errorPath) = False Then
                        ' Creates the Error subfolder the first time it is needed.
                        IO.Directory.CreateDirectory(errorPath)
                    End If

                    Try

                        ' The file is copied with overwrite and then deleted, which acts as a move
                        ' that replaces an older file of the same name in Error. If the copy
                        ' fails, the delete is skipped and the source file stays in the import
                        ' folder.
                        File.Copy(ifnImportFile, Path.Combine(errorPath, Path.GetFileName(ifnImportFile)), True)
                        File.Delete(ifnImportFile)

                    Catch ex As Exception

                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", errorPath, ex.Message))

                    End Try
                    ' A file with an invalid format does not stop the pass, but it makes the final
                    ' status Failed.
                    isHasWarning = True

                Else   '-- If Me.IsValidExcelColumns(myDataSet) = False Then

                    '------------------------------------------------------------
                    ' Begin Filtering

                    myDataSet.Tables(0).Columns.Add("LocationTrim", GetType(String), "TRIM([Location ID])")

                    ' The computed LocationTrim column lets the filter drop rows whose Location ID
                    ' is blank or only spaces before the distinct list is built.
                    Dim dvFiltered As New DataView(myDataSet.Tables(0))

                    dvFiltered.RowFilter = "LocationTrim IS NOT NULL AND LocationTrim <> ''"

                    Dim specificColumns() As String = {"Location ID"}
                    ' Passing True to ToTable gives one row per distinct Location ID. As a result,
                    ' each location is checked against the database only once, however many rows
                    ' use it.
                    Dim dtDistinct As DataTable = dvFiltered.ToTable(True, specificColumns)


                    ' Collects the unknown locations for this file. The same text is also written
                    ' to the on-screen log and SyncErrorLog.
                    Dim sbErrorLocation As New Text.StringBuilder


                    For Each dataRow As DataRow In dtDistinct.Rows

                        Dim locationID As String = dataRow("Location ID").ToString

                        ' Every distinct location is checked before the result is used, so all
                        ' unknown locations are reported in one go rather than just the first.
                        If Not SmartIntegrationLib.IsLocationExists(locationID, Me.myDBConnection) Then
                            DoAddLog($"Location ID: {locationID} not found.")
                            sbErrorLocation.AppendLine($"Location ID: {locationID} not found.")
                            SyncErrorLog.AppendLine($"Location ID: {locationID} not found.")
                            ' A failed location check leaves the file in the import folder. Only
                            ' the Error and Processed branches below move or delete files.
                            Me.SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next

                    ' Supplier validation runs only when every location was found.
                    If SyncStatus <> SyncStatusEnum.Failed Then


                        'validate Supplier

                        myDataSet.Tables(0).Columns.Add("SupplierTrim", GetType(String), "TRIM([Supplier ID])")

                        Dim dvFiltered_Supplier As New DataView(myDataSet.Tables(0))

                        dvFiltered_Supplier.RowFilter = "SupplierTrim IS NOT NULL AND SupplierTrim <> ''"

                        Dim specificColumns_Supplier() As String = {"Supplier ID"}
                        ' Builds one row per distinct non-blank Supplier ID, in the same way as
                        ' the location check above.
                        Dim dtDistinct_Supplier As DataTable = dvFiltered_Supplier.ToTable(True, specificColumns_Supplier)


                        Dim sbErrorSupplier As New Text.StringBuilder


                        For Each dataRow As DataRow In dtDistinct_Supplier.Rows

                            Dim SupplierID As String = dataRow("Supplier ID").ToString

                            ' Each unknown supplier is logged, and the file is marked Failed
                            ' without being moved.
                            If Not SmartIntegrationLib.IsSupplierExists(SupplierID, Me.myDBConnection) Then
                                DoAddLog($"Supplier ID: {SupplierID} not found.")
                                sbErrorSupplier.AppendLine($"Supplier ID: {SupplierID} not found.")
                                SyncErrorLog.AppendLine($"Supplier ID: {SupplierID} not found.")
                                Me.SyncStatus = SyncStatusEnum.Failed
                            End If
                        Next

                        ' Documents are created only once every location and every supplier in the
                        ' file has passed.
                        If SyncStatus <> SyncStatusEnum.Failed Then


                            ' Collects the distinct Document Number values in order of first
                            ' appearance. A row with a DBNull number contributes Nothing to the
                            ' list.
                            Dim dmGroupByList = myDataSet.Tables(0).Rows.Cast(Of DataRow)() _
                                                                       .Select(Function(row) row.Field(Of String)("Document Number")) _
                                                                       .Distinct().ToList()

                            Dim cntDocument As Integer = 0
                            Dim totalDocs As Integer = dmGroupByList.Count


                            '------------------------------------------------------------

                            For Each _DocumentNumber As String In dmGroupByList


                                ' Blank or missing document numbers are skipped without raising a
                                ' warning.
                                If _DocumentNumber = String.Empty Or _DocumentNumber Is Nothing Then
                                    Continue For
                                End If

                                '------------------------------------------------------------

                                cntDocument += 1

                                ' The counter goes up only for non-blank numbers, while the total
                                ' is the size of the distinct list.
                                lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", _DocumentNumber, cntDocument.ToString("n0"), totalDocs.ToString("n0"))

                                '------------------------------------------------------------

                                DoAddLog(lblProgress.Text)

                                System.Windows.Forms.Application.DoEvents()

                                '------------------------------------------------------------

                                If SmartIntegrationLib.IsExists_AcSupCreditNoteMID(_DocumentNumber, Me.myDBConnection) = False Then

                                    DoAddLog(String.Format("Creating New Document: {0}", _DocumentNumber))

                                    System.Windows.Forms.Application.DoEvents()

                                    '------------------------------------------------------------

                                    ' 只過滤屬於這張單的資料
                                    Dim dvPerDoc As DataView = New DataView(myDataSet.Tables(0))
                                    ' The same generated filter is used for both the header view
                                    ' and the item view, so they always select the same rows of
                                    ' the sheet.
                                    Dim cmdPerDoc As New SymeTra("[Document Number] = @DocumentNumber#s")
                                    cmdPerDoc.SetParameter("DocumentNumber", _DocumentNumber, True)
                                    dvPerDoc.RowFilter = cmdPerDoc.GenerateScript(False)

                                    ' These are the header-level columns. Their values are read
                                    ' from the first row of each group below.
                                    Dim strColList_Per() As String = {"Document Date", "Document Number", "Supplier ID", "Supplier Name", "Currency Rate", "Document Reference", "Document Remark", "Location ID", "EInvoiceRefNumberCustom"}

                                    ' Passing False keeps every matching row, one per item line,
                                    ' before the grouping below.
                                    Dim dtData_Per As DataTable = dvPerDoc.ToTable(False, strColList_Per)

                                    '------------------------------------------------------------

                                    ' get only top 1 record
                                    dtData_Per = dtData_Per.AsEnumerable() _
                                                    .GroupBy(Function(row) New With {Key .AcSupInvoiceMID = row.Item("Document Number"), Key .DocumentDate = row.Item("Document Date")}) _
                                                    .Select(Function(grp) grp.First()) _
                                                    .CopyToDataTable()

                                    'each file only 1 document number/transid 

                                    If dtData_Per.Rows.Count > 1 Then

                                        Me.DoAddLog("----------------------------------------------------------------------------------------------------")
                                        ' Only this document is skipped. The other documents in
                                        ' the file continue, and the file-level warning keeps the
                                        ' file in the import folder after it is copied.
                                        Me.DoAddLog(String.Format("Record skipped due to Duplicate AcSupCreditNoteMID within the Excel: {0}", _DocumentNumber))
                                        Me.DoAddLog("----------------------------------------------------------------------------------------------------" + vbCrLf)

                                        System.Windows.Forms.Application.DoEvents()
                                        isHasWarning = True
                                        isHasWarningInFile = True

                                        Continue For

                                    End If

                                    '------------------------------------------------------------

                                    For Each dr As DataRow In dtData_Per.Rows

                                        ' After the check above, this loop runs at most once per
                                        ' document.
                                        Dim strDocDate As String = dr.Item("Document Date").ToString()

                                        Dim strSupplierID As String = dr.Item("Supplier ID").ToString()
                                        ' The term is fixed as CASH for the log. No column in the
                                        ' sheet supplies it.
                                        Dim strAcTermID As String = "CASH"
                                        Dim strDocRef As String = dr.Item("Document Reference").ToString()
                                        Dim strDocRemark As String = dr.Item("Document Remark").ToString()

                                        DoAddLog(String.Format("Document Date: {0}", strDocDate))
                                        DoAddLog(String.Format("Supplier ID : {0}", strSupplierID))
                                        DoAddLog(String.Format("AcTerm ID : {0}", strAcTermID))
                                        DoAddLog(String.Format("Document Reference : {0}", strDocRef))
                                        DoAddLog(String.Format("Document Remark : {0}", strDocRemark))

                                        System.Windows.Forms.Application.DoEvents()

                                        '----------------------------------------------------------------------------------------------------

                                        ' 只過滤屬於這張單的資料
                                        Dim dvItemPerDoc As DataView = New DataView(myDataSet.Tables(0))
                                        ' Uses the full set of rows for the document, one per item
                                        ' line, unlike the single grouped header row.
                                        dvItemPerDoc.RowFilter = cmdPerDoc.GenerateScript(False)

                                        Dim strColList_Item() As String = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "TaxAmt", "Amount", "Classification", "Document Number Original"}

                                        ' dtItem_Per is the item table passed to DoCalculate. The
                                        ' values parsed in the loop below are used only for
                                        ' logging.
                                        Dim dtItem_Per As DataTable = dvItemPerDoc.ToTable(False, strColList_Item)

                                        Dim EachItemSeq As Integer = 0

                                        For Each drItem As DataRow In dtItem_Per.Rows

                                            EachItemSeq += 1

                                            ' A Stock ID of "00" is shown as blank.
                                            Dim strItemStockID As String = If(drItem.Item("Stock ID").ToString() = "00", String.Empty, drItem.Item("Stock ID").ToString())
                                            Dim strUOMID As String = drItem.Item("UOM ID").ToString()
                                            Dim strItemRemark1 As String = drItem.Item("Item Remark 1").ToString()

                                            ' When the cell is blank, the quantity defaults to 1
                                            ' and the money values default to 0. A non-numeric
                                            ' cell makes Convert.ToDecimal throw, and that ends
                                            ' the whole pass.
                                            Dim dQty As Decimal = 1
                                            Dim dUOMUnitPrice As Decimal = 0
                                            Dim dDiscount As Decimal = 0


                                            Dim strUOMRemark As String = String.Empty
                                            Dim dItemTaxAmt As Decimal = 0
                                            Dim dPostAmount As Decimal = 0

                                            Dim strAcTaxCode As String = drItem.Item("Classification").ToString()

                                            If Not String.IsNullOrEmpty(drItem.Item("TaxAmt").ToString()) Then
                                                dItemTaxAmt = Convert.ToDecimal(drItem.Item("TaxAmt"))
                                            End If

                                            If Not String.IsNullOrEmpty(drItem.Item("Quantity").ToString()) Then
                                                dQty = Convert.ToDecimal(drItem.Item("Quantity"))
                                            End If

                                            If Not String.IsNullOrEmpty(drItem.Item("Unit Price").ToString()) Then
                                                dUOMUnitPrice = Convert.ToDecimal(drItem.Item("Unit Price"))
                                            End If

                                            If Not String.IsNullOrEmpty(drItem.Item("Discount").ToString()) Then
                                                dDiscount = Convert.ToDecimal(drItem.Item("Discount"))
                                            End If

                                            If Not String.IsNullOrEmpty(drItem.Item("Amount").ToString()) Then
                                                dPostAmount = Convert.ToDecimal(drItem.Item("Amount"))
                                            End If

                                            DoAddLog(String.Format("   Item No: {0}", EachItemSeq.ToString()))
                                            DoAddLog(String.Format("   Stock ID: {0}", strItemStockID))
                                            DoAddLog(String.Format("   UOM ID: {0}", strUOMID))
                                            DoAddLog(String.Format("   Item Remark 1 : {0}", strItemRemark1))
                                            ' The quantity is logged with no decimals, so 2.5 is
                                            ' displayed as 3.
                                            DoAddLog(String.Format("   Quantity : {0}", dQty.ToString("N0")))
                                            DoAddLog(String.Format("   Unit Price : {0}", dUOMUnitPrice.ToString("N2")))
                                            DoAddLog(String.Format("   Discount : {0}", dDiscount.ToString("N2")))
                                            DoAddLog(String.Format("   TaxAmt : {0}", dItemTaxAmt.ToString("N2")))
                                            DoAddLog(String.Format("   Amount : {0}", dPostAmount.ToString("N2")))
                                            DoAddLog(String.Format("   Classification : {0}", strAcTaxCode))

                                            System.Windows.Forms.Application.DoEvents()

                                        Next

                                        '----------------------------------------------------------------------------------------------------

                                        Dim clsHeader As New SmartAcc.DynaMod.Models.AcSupCreditNoteM

                                        ' DoCalculate fills clsHeader and lstItem, which are then
                                        ' passed on to the save and posting steps.
                                        Dim lstItem As New List(Of AcSupCreditNoteD)

                                        Dim blnCalculateSuccess As Boolean = False
                                        Dim strCalculationMsg As String = String.Empty

                                        '1) Do Calculation

                                        blnCalculateSuccess = DoCalculate(dtData_Per, dtItem_Per, clsHeader, lstItem, clsCompanySystemSetting, clsEInvoiceRestApiClientManager, strCalculationMsg)

                                        ' isHasError is checked before the return value. An error
                                        ' DoCalculate reports this way sends the file to Error
                                        ' without throwing. The flag and message are cleared so
                                        ' the next document starts clean, and processing goes on
                                        ' with the next document.
                                        If Me.isHasError Then

                                            Me.DoAddLog("----------------------------------------------------------------------------------------------------")
                                            Me.DoAddLog(Me.ErrorMsg)
                                            Me.DoAddLog("----------------------------------------------------------------------------------------------------" + vbCrLf)

                                            '---------------------------------------------

                                            Me.isHasError = False
                                            Me.ErrorMsg = ""

                                            '---------------------------------------------

                                            Me.isMoveToError = True

                                            '---------------------------------------------

                                            Exit For

                                        End If

                                        '2) Try Saving Process

                                        If blnCalculateSuccess = False Then
                                            ' A calculation failure reported only through the
                                            ' return value throws. That ends the whole pass
                                            ' instead of just this document.
                                            Throw New Exception(strCalculationMsg)
                                        End If

                                        lblProgress.Text = String.Format("Saving document: {0}...", _DocumentNumber)
                                        Me.DoAddLog(lblProgress.Text)
                                        System.Windows.Forms.Application.DoEvents()

                                        Dim strSaveMsg As String = String.Empty

                                        ' Saving comes before posting, since posting works on the
                                        ' header once it has been stored. If the save fails, the
                                        ' exception skips posting.
                                        If DoSaveToDatabase(clsHeader, lstItem, strSaveMsg, dtData_Per) = False Then
                                            Throw New Exception(strSaveMsg)
                                        End If

                                        '3) Try Posting Process
                                        lblProgress.Text = String.Format("Posting document: {0}...", _DocumentNumber)
                                        Me.DoAddLog(lblProgress.Text)
                                        System.Windows.Forms.Application.DoEvents()

                                        Dim strPostMsg As String = String.Empty

                                        ' If posting fails, the exception ends the pass. Nothing
                                        ' here undoes the save that has already happened.
                                        If DoPostingTransaction(clsHeader, strPostMsg) = False Then
                                            Throw New Exception(strPostMsg)
                                        End If

                                        '------------------------------------

                                    Next

                                Else

                                    '------------------------------------------------------------

                                    Me.DoAddLog(String.Format("Record skipped due to Document already exists: {0}", _DocumentNumber))

                                    System.Windows.Forms.Application.DoEvents()

                                    '------------------------------------------------------------

                                End If

                            Next

                            '----------------------------------------------------------------------------------------------------

                            If isMoveToError Then
                                ' A file is sent to Error if any of its documents failed in
                                ' calculation, even when other documents in it were saved and
                                ' posted.
                                isHasWarning = True

                                If IO.Directory.Exists(errorPath) = False Then
                                    IO.Directory.CreateDirectory(errorPath)
                                End If

                                Try

                                    ' Copy with overwrite, then delete. If the copy fails, the
                                    ' original is kept in the import folder.
                                    File.Copy(ifnImportFile, Path.Combine(errorPath, Path.GetFileName(ifnImportFile)), True)
                                    File.Delete(ifnImportFile)

                                Catch ex As Exception

                                    SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", errorPath, ex.Message))

                                End Try

                                ' Cleared so the next file starts without the Error mark.
                                isMoveToError = False

                            Else
                                ' 3) After Import File
                                If IO.Directory.Exists(processedPath) = False Then
                                    IO.Directory.CreateDirectory(processedPath)
                                End If

                                Try
                                    ' Overwriting lets a file with the same name replace an
                                    ' earlier copy in Processed.
                                    File.Copy(ifnImportFile, Path.Combine(processedPath, Path.GetFileName(ifnImportFile)), True)

                                    ' With a warning, the file is copied to Processed but left in
                                    ' the import folder, so the next run reads it again.
                                    ' Only a file with a warning of its own is kept.
                                    If isHasWarningInFile = False Then
                                        File.Delete(ifnImportFile)
                                    End If

                                Catch ex As Exception
                                    ' A failed copy or delete marks the file Failed, which makes
                                    ' the final status Failed through the check after this block.
                                    Me.DoAddLog(ex.Message)
                                    SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", processedPath, ex.Message))
                                    Me.SyncStatus = SyncStatusEnum.Failed
                                    System.Windows.Forms.Application.DoEvents()
                                End Try

                            End If
                        End If
                    End If
                End If   '-- If Me.IsValidExcelColumns(myDataSet) = False Then
                ' Turns this file's failure from the location or supplier check, or from the move
                ' to Processed, into a pass-level warning before SyncStatus is reset for the next
                ' file.
                If SyncStatus = SyncStatusEnum.Failed Then isHasWarning = True

            Next

            ' Only isHasWarning decides the final status. A per-file Failed from a column, location
            ' or supplier check, or a file sent to Error, is carried into it.
            If isHasWarning = False Then

                lblProgress.Text = "Process completed."
                System.Windows.Forms.Application.DoEvents()

                ' With no warnings from any file, the pass ends as Success, overriding any value
                ' set per file.
                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success

            Else

                lblProgress.Text = "Process completed with errors."
                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed

                System.Windows.Forms.Application.DoEvents()

            End If

        Catch ex As Exception

            lblProgress.Text = "Process completed with errors."
            ' Reached only when an exception escapes the file loop. The message is added to
            ' SyncErrorLog, and the files not yet read stay in the import folder for the next run.
            SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed

            SyncErrorLog.AppendLine(ex.Message)

            System.Windows.Forms.Application.DoEvents()
        End Try

    End Sub
#End Region


End Class
