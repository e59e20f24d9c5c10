' Imports supplier invoices from spreadsheet files in ImportPath, creating, saving and posting one
' invoice for each document number not yet in the database. DoSyncData reads each file into a
' DataTable, normalises column names and key text values, and checks that the required columns are
' present. It then checks every referenced location and supplier before any document is built.
' Each new document's header and line tables go to DoCalculate, DoSaveToDatabase and
' DoPostingTransaction in that order, and DoCalculate can also flag an error through the shared
' isHasError and ErrorMsg fields. Each file ends up in the Error or Processed subfolder or stays
' in ImportPath, and isNeedLog gathers whether any file needs attention so the final SyncStatus is
' set once.
Imports ValbeRo.EldeNix.Response
Imports System.ComponentModel.DataAnnotations
Imports System.IO
Imports System.Windows.Interop
Imports CsvHelper.TypeConversion
Imports Newtonsoft.Json
Imports ValbeRo.EldeNix.DynaMod.Models
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit.Import.Html.CssProperty
Imports SmartEInvoiceRestClient
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraRichEdit.API.Native

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Runs one pass over the import folder and drives the progress bar and label directly, with
    ''' Application.DoEvents calls keeping the form responsive during the loop. An exception not
    ''' caught per file ends the whole run in the outer Catch and leaves the current and all later
    ''' files in ImportPath. Examples are a non-numeric Quantity or a failed calculation, save or
    ''' posting.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        ' The shared error fields are cleared first because DoCalculate reports through them, and
        ' a value left from an earlier run would send the first calculated document's file to
        ' Error.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False
        Dim dtProcessingDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intSequence As Integer = 0

        Dim docNoList As String = String.Empty

        DoInit_ExpectedColumnList()

        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' The settings object and the e-invoice API client are created once per run and shared by
        ' every DoCalculate call.
        Dim mySysSetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        Dim myEInvRestAPI As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            '-----------------------------------------
            'Do Check If Folder Not Create, then Create
            '-----------------------------------------
            Dim isNeedLog As Boolean = False
            Dim isImportOK As Boolean = False
            Dim myIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            Dim intSuccessCount As Integer = 0
            Dim intTotalFileToProcess As Integer = 0
            Dim errorPath As String = System.IO.Path.Combine(ImportPath, "Error")
            Dim processedFilePath As String = System.IO.Path.Combine(ImportPath, "Processed")
            Dim FileFormat As String = FileFormatFileName
            ' Only files directly in ImportPath that match FileFormatFileName are taken, so the
            ' Error and Processed subfolders under it are not rescanned. Sorting gives a
            ' repeatable processing order by file name.
            Dim files As String() = IO.Directory.GetFiles(ImportPath, FileFormat, IO.SearchOption.TopDirectoryOnly)
            Array.Sort(files)
            intTotalFileToProcess = files.Length
            ' The progress bar advances one step per file, so its maximum is the file count.
            pbarMaster.Properties.Maximum = intTotalFileToProcess
            pbarMaster.Position = 0

            For Each strFilePath As String In files
                ' SyncStatus is reset for each file, so a failed location or supplier check in one
                ' file does not block the next one; the run-wide outcome is carried by isNeedLog
                ' instead.
                SyncStatus = SyncStatusEnum.Success
                Dim isNeedLogInFile As Boolean = False
                ' Despite its name, this counts files started rather than files imported, and it
                ' is only used for the progress text.
                intSuccessCount += 1
                intSequence = intSequence + 1
                lblProgress.Text = $"Processing file: {strFilePath} [{intSuccessCount.ToString("n0")}/{intTotalFileToProcess.ToString("n0")} files]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()

                Dim strSQL As String = ""
                Dim strLogSQL As String = ""
                Dim mySbLog As New System.Text.StringBuilder

                Dim myExcel As New SmartExcelLib
                myExcel.DoImportFile(strFilePath, True)
                Dim myDs As DataSet = myExcel.DatasetForProcessing

                If myDs IsNot Nothing Then
                    If myDs.Tables.Count > 0 Then
                        Dim dtData As DataTable = myDs.Tables(0)

                        For Each col As DataColumn In dtData.Columns
                            ' Spreadsheet headers can contain non-breaking spaces (character 160)
                            ' that look like ordinary spaces. Replacing them and trimming lets a
                            ' header typed with a trailing non-breaking space still match names
                            ' such as "Supplier ID" used below.
                            col.ColumnName = col.ColumnName.Replace(Chr(160), " ").Trim()
                        Next

                        ' These key text columns are trimmed in every row so the lookups, distinct
                        ' lists and document filter compare values without stray spaces; for
                        ' example " L01 " and "L01" become one location to check. DBNull cells are
                        ' left as they are.
                        Dim LineReplace As String() = {"Document Number", "Supplier ID", "Supplier Name", "Document Reference", "Document Remark", "Stock ID", "Item Remark 1", "UOM ID", "Location ID", "Classification", "EInvoiceRefNumberCustom"}
                        For Each drR As DataRow In dtData.Rows
                            For Each strFieldName As String In LineReplace
                                If dtData.Columns.Contains(strFieldName) Then
                                    If Not IsDBNull(drR(strFieldName)) Then
                                        drR(strFieldName) = drR(strFieldName).ToString().Trim()

                                    End If
                                End If
                            Next
                        Next
                    End If
                End If

                Dim strMustHave As New List(Of String)

                ' IsValidExcelColumns fills strMustHave, and each entry is printed under the
                ' "Columns must exists for:" line in both the run log and SyncErrorLog.
                If IsValidExcelColumns(myDs, strMustHave) = False Then
                    mySbLog.AppendLine()

                    mySbLog.AppendLine($"Invalid File Format: {strFilePath}" & vbCrLf & "Columns must exists for:")
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {strFilePath}" & vbCrLf & "Columns must exists for:")
                    For Each strL As String In strMustHave
                        mySbLog.AppendLine($"{strL}")
                        SyncErrorLog.AppendLine($"{strL}")
                    Next
                    DoAddLog(mySbLog.ToString())
                    ' The file is moved by copying with overwrite and then deleting, so a
                    ' same-named file already in Error is replaced. If the copy fails, the delete
                    ' is not reached and the file stays in ImportPath.
                    If Not (Directory.Exists(errorPath)) Then
                        Directory.CreateDirectory(errorPath)
                    End If
                    Try
                        File.Copy(strFilePath, Path.Combine(errorPath, Path.GetFileName(strFilePath)), True)
                        File.Delete(strFilePath)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {errorPath}. {ex.Message}")
                    End Try
                    isNeedLog = True
                    Continue For
                End If


                ' The computed LocationTrim column lets the filter keep only rows whose trimmed
                ' Location ID is neither NULL nor empty. ToTable with distinct set to True then
                ' yields each location ID once, so each one is looked up a single time.
                myDs.Tables(0).Columns.Add("LocationTrim", GetType(String), "TRIM([Location ID])")
                Dim dvLocation As New DataView(myDs.Tables(0))
                dvLocation.RowFilter = "LocationTrim IS NOT NULL AND LocationTrim <> ''"
                Dim strColsLocation() As String = {"Location ID"}
                Dim dtLocation As DataTable = dvLocation.ToTable(True, strColsLocation)
                Dim strInLocation As New System.Text.StringBuilder

                For Each drC As DataRow In dtLocation.Rows
                    Dim strLocationID = drC.Item("Location ID").ToString
                    If SmartIntegrationLib.IsLocationExists(strLocationID, myDBConnection) = False Then
                        DoAddLog($"Location ID: {strLocationID} not found.")
                        strInLocation.AppendLine($"Location ID: {strLocationID} not found.")
                        SyncErrorLog.AppendLine($"Location ID: {strLocationID} not found.")
                        ' A missing location marks the file Failed, but the loop continues so that
                        ' every unknown location is logged in one pass.
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                'Supplier
                If SyncStatus <> SyncStatusEnum.Failed Then
                    ' Suppliers are checked only when all locations exist, using the same trim,
                    ' filter and distinct pattern. A new DataSet is read for each file, so adding
                    ' these computed columns does not clash across files.
                    myDs.Tables(0).Columns.Add("SupplierTrim", GetType(String), "TRIM([Supplier ID])")
                    Dim dvSupplier As New DataView(myDs.Tables(0))
                    dvSupplier.RowFilter = "SupplierTrim IS NOT NULL AND SupplierTrim <> ''"
                    Dim strColsSupplier() As String = {"Supplier ID"}
                    Dim dtSupplier As DataTable = dvSupplier.ToTable(True, strColsSupplier)
                    Dim strInSupplier As New System.Text.StringBuilder

                    For Each drC As DataRow In dtSupplier.Rows
                        Dim strSupplierID = drC.Item("Supplier ID").ToString
                        If SmartIntegrationLib.IsSupplierExists(strSupplierID, myDBConnection) = False Then
                            DoAddLog($"Supplier ID: {strSupplierID} not found.")
                            strInSupplier.AppendLine($"Supplier ID: {strSupplierID} not found.")
                            SyncErrorLog.AppendLine($"Supplier ID: {strSupplierID} not found.")
                            SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next
                End If


                ' Documents are built only when every location and supplier exists. Otherwise
                ' nothing below runs for this file, it stays in ImportPath unmoved, and the status
                ' check after this block sets isNeedLog.
                If SyncStatus <> SyncStatusEnum.Failed Then
                    '-----------------------------------------
                    'Do Check Document Exists or Not
                    '-----------------------------------------
                    Dim CList As List(Of String) = (From row As DataRow In myDs.Tables(0).Rows Select row.Field(Of String)("Document Number")).Distinct().ToList()
                    ' The distinct list can hold one empty or Nothing entry for rows without a
                    ' document number. That entry is skipped, but finlistTotalCount still includes
                    ' it while finlistCount does not.
                    Dim finlistCount As Integer = 0
                    Dim finlistTotalCount As Integer = CList.Count
                    Dim strMstNo As String
                    For Each strMstNo In CList
                        ' In VB string comparison Nothing equals String.Empty, so the first test
                        ' already covers both cases; Or evaluates both sides regardless.
                        If strMstNo = String.Empty Or strMstNo Is Nothing Then
                            Continue For
                        End If

                        finlistCount = finlistCount + 1
                        lblProgress.Text = $"Processing document: {strMstNo} [{finlistCount.ToString("n0")}/{finlistTotalCount.ToString("n0")} documents]"
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        ' Only document numbers not already in the database are created. An
                        ' existing one is logged and skipped without being treated as an error, so
                        ' a document imported by an earlier run is not created again.
                        If SmartIntegrationLib.IsExists_AcSupInvoiceMID(strMstNo, myDBConnection) = False Then
                            DoAddLog($"Creating New Document: {strMstNo}")
                            Application.DoEvents()

                            'Filter to get just the lines  belong to this MstNo
                            Dim oFilterView As New DataView(myDs.Tables(0))

                            ' SymeTra builds the RowFilter text with the document number supplied
                            ' through SetParameter. The same cmd object is reused below for the
                            ' detail view, so header and lines are selected by the same condition.
                            Dim cmd As New SymeTra("[Document Number] = @DocumentNumber#s")
                            cmd.SetParameter("DocumentNumber", strMstNo, True)

                            oFilterView.RowFilter = cmd.GenerateScript(False)
                            Dim strColsHeader() As String = {"Document Date", "Document Number", "Supplier ID", "Supplier Name", "Document Reference", "Document Remark", "Location ID", "Currency Rate", "EInvoiceRefNumberCustom"}
                            Dim dtH As DataTable = oFilterView.ToTable(False, strColsHeader)

                            ' Grouping by document number and date keeps the first row of each
                            ' distinct date, so lines that share one date give a single header
                            ' row. For example, three lines of one document with the same Document
                            ' Date give one row, while one line with a different date leaves two
                            ' rows and the document is skipped. Header fields other than the two
                            ' keys come from the first row of each group.
                            dtH = dtH.AsEnumerable() _
                                        .GroupBy(Function(row) New With {
                                                 Key .AcSupInvoiceMID = row("Document Number"),
                                                 Key .DocumentDate = row("Document Date")
                                             }) _
                                        .Select(Function(grp) grp.First()) _
                                        .CopyToDataTable()

                            ' A skipped document saves nothing, and isNeedLog makes the run end as
                            ' Failed. isNeedLogInFile keeps the file in ImportPath after it is
                            ' copied to Processed, while the file's other documents are still
                            ' processed.
                            If dtH.Rows.Count > 1 Then
                                DoAddLog("----------------------------------------------------------------------------------------------------")
                                DoAddLog($"Record skipped due to Duplicate AcSupInvoiceMID within the Excel: {strMstNo}")
                                DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                Application.DoEvents()
                                isNeedLog = True
                                isNeedLogInFile = True
                            Else
                                For Each drH As DataRow In dtH.Rows
                                    Dim strDocDateH As String = drH("Document Date").ToString
                                    Dim strSupplierIDH As String = drH("Supplier ID").ToString
                                    ' The term is not read from the file, and this value is only
                                    ' written to the log here.
                                    Dim strTermIDH As String = "CASH"
                                    Dim strDocRefH As String = drH("Document Reference").ToString
                                    Dim strDocRemarkH As String = drH("Document Remark").ToString

                                    DoAddLog($"Document Date: {strDocDateH}")
                                    DoAddLog($"Supplier ID : {strSupplierIDH}")
                                    DoAddLog($"AcTerm ID : {strTermIDH}")
                                    DoAddLog($"Document Reference : {strDocRefH}")
                                    DoAddLog($"Document Remark : {strDocRemarkH}")
                                    Application.DoEvents()

                                    'Filter to get just the lines  belong to this MstNo
                                    Dim oFilterViewDet As New DataView(myDs.Tables(0))
                                    ' The detail view reuses the header's filter, so dtDet holds
                                    ' exactly the rows for this document number, projected to the
                                    ' line columns.
                                    oFilterViewDet.RowFilter = cmd.GenerateScript(False)
                                    Dim strColsDetail() As String = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "TaxAmt", "Amount", "Classification"}
                                    Dim dtDet As DataTable = oFilterViewDet.ToTable(False, strColsDetail)

                                    ' Line values are parsed here only for logging, since
                                    ' DoCalculate receives the raw dtDet rather than these locals.
                                    ' Blank cells fall back to quantity 1 and zero for price,
                                    ' discount, tax and amount. Non-blank text that is not a
                                    ' number makes Convert.ToDecimal throw, which ends the run
                                    ' through the outer Catch.
                                    Dim intCount As Integer = 0
                                    For Each row As DataRow In dtDet.Rows
                                        intCount += 1
                                        Dim strStockID As String = row("Stock ID").ToString
                                        Dim strUOMID As String = row("UOM ID").ToString
                                        Dim strItemRemark1 As String = row("Item Remark 1").ToString
                                        Dim decQty As Decimal = 1
                                        Dim decUnitPrice As Decimal = 0.0
                                        Dim decDiscPerc As Decimal = 0.0
                                        Dim decTaxID As String = String.Empty
                                        Dim decTaxAmt As Decimal = 0.0
                                        Dim decLineAmt As Decimal = 0.0
                                        Dim strClassification As String = row("Classification").ToString

                                        If Not String.IsNullOrEmpty(row("TaxAmt").ToString) Then
                                            decTaxAmt = Convert.ToDecimal(row("TaxAmt"))
                                        End If
                                        If Not String.IsNullOrEmpty(row("Quantity").ToString) Then
                                            decQty = Convert.ToDecimal(row("Quantity"))
                                        End If
                                        If Not String.IsNullOrEmpty(row("Unit Price").ToString) Then
                                            decUnitPrice = Convert.ToDecimal(row("Unit Price"))
                                        End If
                                        If Not String.IsNullOrEmpty(row("Discount").ToString) Then
                                            decDiscPerc = Convert.ToDecimal(row("Discount"))
                                        End If
                                        If Not String.IsNullOrEmpty(row("Amount").ToString) Then
                                            decLineAmt = Convert.ToDecimal(row("Amount"))
                                        End If

                                        DoAddLog($"   Item No: {intCount.ToString}")
                                        DoAddLog($"   Stock ID: {strStockID}")
                                        DoAddLog($"   UOM ID: {strUOMID}")
                                        DoAddLog($"   Item Remark 1 : {strItemRemark1}")
                                        ' The N0 format shows fractional quantities rounded in the
                                        ' log, while the table value itself is unchanged.
                                        DoAddLog($"   Quantity : {decQty.ToString("N0")}")
                                        DoAddLog($"   Unit Price : {decUnitPrice.ToString("N2")}")
                                        DoAddLog($"   Discount : {decDiscPerc.ToString("N2")}")
                                        DoAddLog($"   Amount : {decLineAmt.ToString("N2")}")
                                        DoAddLog($"   Classification : {strClassification}")
                                        Application.DoEvents()

                                    Next


                                    Dim itmM As New AcSupInvoiceM
                                    Dim itmD As New List(Of AcSupInvoiceD)
                                    Dim isOK As Boolean = False
                                    Dim errMsg As String = String.Empty
                                    ' itmM and itmD start empty here and are what DoSaveToDatabase
                                    ' and DoPostingTransaction receive afterwards. DoCalculate
                                    ' reports failure in two ways. A False return with errMsg
                                    ' throws and ends the run. The isHasError and ErrorMsg fields
                                    ' are checked first and only send the file to Error.
                                    isOK = DoCalculate(dtH, dtDet, itmM, itmD, mySysSetting, myEInvRestAPI, errMsg)
                                    ' A flagged error is logged, and the fields are reset so the
                                    ' next document starts clean. isMoveToError sends the whole
                                    ' file to Error once all its documents are done. Exit For
                                    ' leaves only the header loop, so later documents in the same
                                    ' file are still calculated, saved and posted.
                                    If isHasError = True Then
                                        DoAddLog("----------------------------------------------------------------------------------------------------")
                                        DoAddLog(ErrorMsg)
                                        DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                        isHasError = False
                                        ErrorMsg = ""
                                        isMoveToError = True
                                        Exit For
                                    End If

                                    If isOK = False Then
                                        Throw New Exception(errMsg)
                                    End If

                                    lblProgress.Text = $"Saving document: {strMstNo}..."
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim savemsg As String = String.Empty
                                    ' Saving must succeed before posting is tried; a failed save
                                    ' throws with savemsg and ends the run before any posting for
                                    ' this document.
                                    If Not DoSaveToDatabase(itmM, itmD, savemsg, dtH) Then
                                        Throw New Exception(savemsg)
                                    End If

                                    lblProgress.Text = $"Posting document: {strMstNo}..."
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim errmsg_Posting As String = String.Empty
                                    ' A posting failure throws after the document is already
                                    ' saved, ending the run with this file still in ImportPath.
                                    If Not DoPostingTransaction(itmM, errmsg_Posting) Then
                                        Throw New Exception(errmsg_Posting)
                                    End If
                                Next

                            End If

                        Else
                            ' An existing document does not set any error flag, so a file
                            ' containing only existing documents still goes to Processed.
                            DoAddLog($"Record skipped due to Document already exists: {strMstNo}")
                            Application.DoEvents()
                        End If

                    Next strMstNo

                    ' isMoveToError is reset after the move so the next file does not inherit it.
                    If isMoveToError = True Then
                        isNeedLog = True
                        'Move to error Folder
                        If Not (Directory.Exists(errorPath)) Then
                            Directory.CreateDirectory(errorPath)
                        End If
                        Try
                            File.Copy(strFilePath, Path.Combine(errorPath, Path.GetFileName(strFilePath)), True)
                            File.Delete(strFilePath)
                        Catch ex As Exception
                            SyncErrorLog.AppendLine($"Failed to move file to {errorPath}. {ex.Message}")
                        End Try
                        isMoveToError = False
                    Else
                        'Move to Processed Folder
                        If Not (Directory.Exists(processedFilePath)) Then
                            Directory.CreateDirectory(processedFilePath)
                        End If
                        Try
                            ' The copy overwrites any same-named file already in Processed.
                            File.Copy(strFilePath, Path.Combine(processedFilePath, Path.GetFileName(strFilePath)), True)
                            ' After a date conflict in this file, it is copied to Processed but
                            ' kept in ImportPath.
                            If Not isNeedLogInFile Then
                                ' A file kept in ImportPath is picked up again by the next run's
                                ' scan, where documents created now are skipped if the existence
                                ' check finds them.
                                File.Delete(strFilePath)
                            End If
                        Catch ex As Exception
                            DoAddLog(ex.Message)
                            SyncErrorLog.AppendLine($"Failed to move file to {processedFilePath}. {ex.Message}")
                            ' A failed move marks this file Failed, which sets isNeedLog just
                            ' after this block.
                            SyncStatus = SyncStatusEnum.Failed
                            Application.DoEvents()
                        End Try
                    End If

                End If
                ' Every file that did not leave early through Continue For reaches this check.
                ' Here a failed location or supplier check, or a failed move to Processed, turns
                ' into the run-wide isNeedLog.
                If SyncStatus = SyncStatusEnum.Failed Then isNeedLog = True
            Next

            ' The overall status depends only on isNeedLog, which a date conflict, a file moved to
            ' Error and a file left behind by failed checks set.
            If isNeedLog = False Then
                lblProgress.Text = $"Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = $"Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Any exception from the file loop lands here, so the remaining files are not
            ' processed and only the exception message is added to SyncErrorLog.
            lblProgress.Text = $"Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

End Class
