' Imports supplier invoices from spreadsheet files in the task's import folder into the
' AcSupInvoiceM and AcSupInvoiceD tables, then posts each new invoice through a stored procedure.
' DoSyncData takes the matching files in sorted order and checks each sheet's headers with
' IsValidExcelColumns against the list that DoInit_ExpectedColumnList fills. It then checks every
' location and groups the rows by document number. For each number not yet in the database,
' DoCalculate builds the header and line objects, DoSaveToDatabase inserts them in one
' transaction, and DoPostingTransaction runs only after the save has returned True. The fields
' isHasError, ErrorMsg and isMoveToError carry a zero-currency-rate failure from DoCalculate back
' to DoSyncData, which then sends the file to the Error subfolder instead of Processed.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports ValbeRo.EldeNix.DynaMod.Models
Imports SmartAccLibrary

''' <summary>
''' Members used below but not declared in this class, such as ImportPath, FileFormatFileName,
''' myDBConnection, AcCompanyID, SyncStatus, SyncErrorLog, DoAddLog, lblProgress and pbarMaster, are
''' reached through the inherited task type or other shared code, so their setup happens outside
''' this class.
''' </summary>
Public Class SmartIntegrationTaskRun_SYLANOR_IMPORT_SUP_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced at the start of each DoSyncData run by a connection built from the run's connection
    ''' string. It is handed to the SmartCompanySystemSetting and AcSupplier constructors. The
    ''' insert and posting code opens its own separate connections and does not use this one.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Holds the header names every imported sheet must contain. DoInit_ExpectedColumnList fills it
    ''' and IsValidExcelColumns compares the first table's columns against it.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Set True only inside DoCalculate, when a document's currency rate reads as zero. DoSyncData
    ''' checks it immediately after each DoCalculate call and resets it before moving on, so it
    ''' never spans two documents.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Text that goes with isHasError. DoSyncData logs it, adds it to SyncErrorLog with the
    ''' document number in front, and then clears it.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Raised when any document in the current file hit the zero-rate path. It is read only after
    ''' every document in that file has been tried, where it sends the file to the Error folder
    ''' instead of Processed. It is then cleared for the next file.
    ''' </summary>
    Private isMoveToError As Boolean = False
    ''' <summary>
    ''' Adds nothing of its own and passes the trigger method straight to the base implementation.
    ''' The import work itself is in the DoSyncData override below.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        Call MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Tags the instance with the SYLANOR_IMPORT_SUP_INVOICE task identifier, so the inherited task
    ''' code knows which integration this instance runs.
    ''' </summary>
    Public Sub New()
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_SUP_INVOICE
    End Sub


    ''' <summary>
    ''' Runs one import pass over every matching file. For each file, the steps are header check,
    ''' location check, then a per-document sequence of calculate, save and post, and finally moving
    ''' the file to Error or Processed. A failed header check or a failed location check skips that
    ''' file. A thrown exception anywhere in the pass ends the whole run with Failed status.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base step runs first, before any flags are reset or any file is read here.
        MyBase.DoSyncData()

        ' These instance fields are reset at the start of every run. Without this, a flag left
        ' over from an earlier run on the same instance would route the first file to the Error
        ' folder.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim nowDateString = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim RowCounter As Integer = 0
        Dim CurrentImportingExcelFile As String = String.Empty

        ' Must run before the file loop, because IsValidExcelColumns reads the list that this call
        ' fills.
        Call DoInit_ExpectedColumnList()
        ' Built from the same connection string used everywhere else in the run. It is not opened
        ' here.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        ' Company settings are loaded once per run and shared by every document. A settings change
        ' made during a run does not reach documents built later in the same run.
        Dim myCompanySystemSetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' Inside DoCalculate, this client supplies only the EInvoiceVersion value stamped on each
        ' header.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Dim filesProcessed As String()

        Try
            ' This flag is declared outside the file loop. Once any file has had a duplicate
            ' document number or failed its location check, it stays True for the rest of the
            ' run and makes the final status Failed.
            Dim isProcessError As Boolean = False

            Dim mySmartIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim fileCounter As Integer = 0
            Dim fileTotalCount As Integer = 0

            ' The Error and Processed folders are subfolders of the source folder. Because the
            ' search below covers only the top directory, files already moved into them are not
            ' picked up again.
            Dim SourceFolder As String = ImportPath
            Dim filePattern As String = FileFormatFileName
            Dim errorFolder As String = Path.Combine(SourceFolder, "Error")
            Dim processedFolder As String = Path.Combine(SourceFolder, "Processed")

            ' FileFormatFileName serves as the wildcard pattern. When nothing matches, the array
            ' is empty, the loop never runs, and the run ends as Success.
            filesProcessed = Directory.GetFiles(SourceFolder, filePattern, SearchOption.TopDirectoryOnly)
            ' Sorting by full path with the default string comparison fixes the processing order,
            ' so files are handled in name order.
            Array.Sort(filesProcessed)
            fileTotalCount = filesProcessed.Length

            ' One progress step per file. The bar reaches its maximum after the last file, whether
            ' that file succeeded or was skipped.
            pbarMaster.Properties.Maximum = fileTotalCount
            pbarMaster.Position = 0

            For Each filePath In filesProcessed
                ' A Failed status at this point was left by the previous file's location check. It
                ' is folded into isProcessError here, before the status is reset for the current
                ' file, so the earlier failure is not lost.
                If Me.SyncStatus = SyncStatusEnum.Failed Then isProcessError = True
                Dim isFileProcessError As Boolean = False
                ' The status is reset to Success so the location check below judges only the
                ' current file.
                Me.SyncStatus = SyncStatusEnum.Success

                fileCounter += 1
                RowCounter += 1

                lblProgress.Text = $"Processing file: {filePath} [{fileCounter.ToString("n0")}/{fileTotalCount.ToString("n0")} files]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' The work runs on the UI thread. DoEvents lets the label and progress bar repaint
                ' between steps.
                Application.DoEvents()

                Dim sb As New System.Text.StringBuilder()

                Dim myExcelLib As New SmartExcelLib()
                ' After the import, DatasetForProcessing holds the sheet contents. Only its first
                ' table is used anywhere below.
                myExcelLib.DoImportFile(filePath, True)

                Dim TheDataSet = myExcelLib.DatasetForProcessing
                ' Preparation is skipped when the dataset is Nothing or has no tables. In those
                ' cases IsValidExcelColumns returns False and the file goes to the Error folder.
                If TheDataSet IsNot Nothing Then
                    If TheDataSet.Tables.Count > 0 Then
                        Dim dt As DataTable = TheDataSet.Tables(0)

                        ' Identifier and text columns are trimmed in place, so a value like "
                        ' INV01 " matches "INV01" in the document grouping, the filters and the
                        ' database lookups. Columns absent from the sheet, and DBNull cells, are
                        ' left as they are.
                        Dim isTextColumns As String() = New String() {"Document Number", "Supplier ID", "Supplier Name", "Document Reference", "Document Remark", "Stock ID", "Item Remark 1", "UOM ID", "Location ID", "Classification"}

                        ' Loop through each row in the DataTable
                        For Each row1 As DataRow In dt.Rows
                            ' Loop through each column name
                            For Each colName As String In isTextColumns
                                ' Check if the column exists in the DataTable and the current value is not DBNull
                                If dt.Columns.Contains(colName) AndAlso Not IsDBNull(row1(colName)) Then
                                    ' Convert to string, apply Trim, and assign back to the cell
                                    row1(colName) = row1(colName).ToString().Trim()
                                End If
                            Next
                        Next

                        ' Columns read later but not required are added empty when the sheet lacks them.
                        For Each colName As String In New String() {"Supplier Name", "Document Reference", "Document Remark", "TaxAmt"}
                            ' The added column holds DBNull in every row. Later ToString calls
                            ' read that as an empty string, so a missing TaxAmt becomes 0 and
                            ' missing reference or remark text becomes empty.
                            If Not dt.Columns.Contains(colName) Then dt.Columns.Add(colName, GetType(String))
                        Next

                    End If
                End If


                Dim columns As New List(Of String)
                ' The columns list is filled through the ByRef parameter with every missing header
                ' name. It stays empty when validation failed because the dataset itself was
                ' unusable.
                If Me.IsValidExcelColumns(TheDataSet, columns) = False Then
                    sb.AppendLine()
                    ' The same message goes to the on-screen log, through sb, and to SyncErrorLog,
                    ' which collects the errors reported for the whole run.
                    sb.AppendLine($"Invalid File Format: {filePath}{vbCrLf}Columns must exists for:")
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {filePath}{vbCrLf}Columns must exists for:")
                    For Each col In columns
                        sb.AppendLine($"{col}")
                        SyncErrorLog.AppendLine($"{col}")
                    Next
                    DoAddLog(sb.ToString)

                    If Directory.Exists(errorFolder) = False Then
                        Directory.CreateDirectory(errorFolder)
                    End If

                    Try
                        ' The file is copied with overwrite and then deleted, so a file of the
                        ' same name already in Error is replaced. If the copy throws, the delete
                        ' is skipped and the file stays in the source folder, where the next run
                        ' tries it again.
                        File.Copy(filePath, Path.Combine(errorFolder, Path.GetFileName(filePath)), True)
                        File.Delete(filePath)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {errorFolder}. {ex.Message}")
                    End Try

                    ' A missing header fails the run as a whole, but the loop continues with the
                    ' next file.
                    isProcessError = True
                    Continue For
                End If

                Dim view As New DataView(TheDataSet.Tables(0))
                ' ToTable with True returns one row per distinct location value. For example, rows
                ' with L1, L1 and L2 give two rows, so each location is looked up once.
                Dim distinctValues As DataTable = view.ToTable(True, "Location ID")

                'check ic location
                Dim errorLocationMsg As New System.Text.StringBuilder()

                For Each dr As DataRow In distinctValues.Rows
                    Dim acLocationId As String = dr("Location ID").ToString

                    ' A blank location cell becomes an empty string and is checked like any other
                    ' value. Every missing location is logged before the file is judged, so one
                    ' pass reports all of them.
                    If Not SmartIntegrationLib.IsLocationExists(acLocationId, myDBConnection) Then
                        DoAddLog($"Location ID: {acLocationId} not found.")
                        errorLocationMsg.AppendLine($"Location ID: {acLocationId} not found.")
                        SyncErrorLog.AppendLine($"{filePath}: Location ID: {acLocationId} not found.")
                        ' A failed location check skips every document in the file and leaves the
                        ' file in the source folder, since neither move branch below runs. The
                        ' next file's first step then turns this status into isProcessError.
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' A location failure blocks the whole file, so no document from it is saved, not
                ' even the ones whose rows are valid.
                If SyncStatus <> SyncStatusEnum.Failed Then

                    'Loop through TheDataSet and Create a new AcSupInvoiceMID
                    Dim lstDocumentNumber As List(Of String) = TheDataSet.Tables(0).Rows.Cast(Of DataRow) _
                        .Select(Function(row As DataRow) row.Field(Of String)("Document Number")) _
                        .Distinct() _
                        .ToList()

                    Dim idxDocument As Integer = 0
                    ' Used only for the progress text, for example "[2/5 documents]".
                    Dim nosDocument As Integer = lstDocumentNumber.Count

                    For Each documentNumber As String In lstDocumentNumber
                        idxDocument += 1
                        lblProgress.Text = $"Processing document: {documentNumber} [{idxDocument.ToString("n0")}/{nosDocument.ToString("n0")} documents]"
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        ' The spreadsheet document number becomes the invoice key AcSupInvoiceMID
                        ' unchanged. The existence check and every insert use it as given.
                        Dim tmp_AcSupInvoiceMID As String = documentNumber

                        ' A number already in the database is only logged and skipped, not treated
                        ' as an error. Running the same file again therefore creates only the
                        ' documents that are still missing.
                        If Not SmartIntegrationLib.IsExists_AcSupInvoiceMID(tmp_AcSupInvoiceMID, myDBConnection) Then

                            DoAddLog($"Creating New Document: {tmp_AcSupInvoiceMID}")
                            Application.DoEvents()

                            Dim tmpview As New DataView(TheDataSet.Tables(0))
                            Dim mySymeTra As New SymeTra("[Document Number] = @DocumentNumber#s")
                            mySymeTra.SetParameter("DocumentNumber", tmp_AcSupInvoiceMID, True)
                            ' The generated filter text limits the view to rows whose Document
                            ' Number equals this document's number. The same filter is applied
                            ' again later to pick out the item rows.
                            tmpview.RowFilter = mySymeTra.GenerateScript(False)

                            ' Every name in this list must exist in the sheet, because
                            ' DataView.ToTable throws for an unknown column and the outer Catch
                            ' then stops the run. Supplier Name, Document Reference and Document
                            ' Remark are not among the headers that IsValidExcelColumns requires,
                            ' so they were added empty above when missing. ToTable with False
                            ' keeps one row per matching sheet row; the grouping below collapses
                            ' them.
                            Dim columnsInvoiceGrid As String() = New String() {"Document Number", "Document Date", "Supplier ID", "Supplier Name", "Document Reference", "Document Remark", "Location ID", "Currency Rate"}
                            ' distinctValues is reused here and now holds header rows, not
                            ' locations. This is possible because the location loop has already
                            ' finished.
                            distinctValues = tmpview.ToTable(False, columnsInvoiceGrid)

                            ' Both anonymous-type members are Key members, so grouping compares
                            ' the number and the date cell values. Every row here shares the same
                            ' number, so groups differ only by date. Rows with the same date but,
                            ' for example, different suppliers fall into one group, and grp.First
                            ' keeps only the first such row.
                            Dim query = distinctValues.AsEnumerable() _
                                .GroupBy(Function(row) New With {Key .AcSupInvoiceMID = row("Document Number"), Key .DocumentDate = row("Document Date")}) _
                                .Select(Function(grp) grp.First())

                            ' Convert the results back to a DataTable if needed
                            distinctValues = query.CopyToDataTable()

                            ' More than one row here means the number was used with different
                            ' document dates within this file. The document is not created, and
                            ' isProcessError and isFileProcessError are raised.
                            If distinctValues.Rows.Count > 1 Then
                                ' With two or more distinct dates for one number, nothing is built
                                ' for that number. Continue For moves on to the next document
                                ' number in the same file.
                                DoAddLog("----------------------------------------------------------------------------------------------------")
                                DoAddLog($"Record skipped due to Duplicate AcSupInvoiceMID within the Excel: {tmp_AcSupInvoiceMID}")
                                DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                Application.DoEvents()
                                ' isFileProcessError keeps the file in the source folder after its
                                ' copy to Processed, so the skipped number shows up again on the
                                ' next run.
                                isProcessError = True
                                isFileProcessError = True
                                Continue For
                            End If

                            ' After the count check, this loop runs exactly once, over the single
                            ' header row of the document.
                            For Each dr As DataRow In distinctValues.Rows

                                Dim myDocumentDate As String = dr("Document Date").ToString
                                Dim myAcSupplierID As String = dr("Supplier ID").ToString
                                ' The term is fixed to CASH for every imported invoice, and
                                ' DoCalculate sets the same value on the header.
                                Dim myAcTermID As String = "CASH"
                                Dim myDocumentReference As String = dr("Document Reference").ToString
                                Dim myDocumentRemark As String = dr("Document Remark").ToString

                                DoAddLog($"Document Date: {myDocumentDate}")
                                DoAddLog($"Supplier ID : {myAcSupplierID}")
                                DoAddLog($"AcTerm ID : {myAcTermID}")
                                DoAddLog($"Document Reference : {myDocumentReference}")
                                DoAddLog($"Document Remark : {myDocumentRemark}")
                                Application.DoEvents()

                                Dim itemView As New DataView(TheDataSet.Tables(0))
                                ' A fresh view over the whole sheet with the same filter text.
                                ' This yields every item row of the document, not just the one
                                ' grouped header row.
                                itemView.RowFilter = mySymeTra.GenerateScript(False)

                                ' Each name here must also exist in the sheet for ToTable to
                                ' succeed. TaxAmt is read here but is not part of the required
                                ' header list, so it was added empty above when missing.
                                Dim columnsItemGrid As String() = New String() {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "TaxAmt", "Amount", "Classification"}
                                ' ToTable with False keeps every matching row, even exact
                                ' duplicates. Two identical sheet lines therefore become two
                                ' invoice items.
                                Dim distinctValuesY As DataTable = itemView.ToTable(False, columnsItemGrid)

                                Dim ItemCount As Integer = 0

                                ' This loop only logs each item for the operator. The invoice
                                ' lines themselves are built again from the same rows inside
                                ' DoCalculate.
                                For Each dr2 As DataRow In distinctValuesY.Rows

                                    ItemCount += 1
                                    Dim MyAcStockID As String = String.Empty
                                    Dim MyAcStockUOMID As String = String.Empty

                                    Dim MyItemRemark1 As String = dr2("Item Remark 1").ToString

                                    Dim MyQuantity As Decimal = 0
                                    Dim MyUnitPrice As Decimal = 0
                                    Dim MyDiscount As Decimal = 0
                                    Dim MyDiscountPercent As String = String.Empty
                                    Dim MyAmount As Decimal = 0
                                    Dim MyClassification As String = dr2("Classification").ToString

                                    Dim MyTaxData As Decimal = 0

                                    If String.IsNullOrEmpty(dr2("TaxAmt").ToString) = False Then MyTaxData = Convert.ToDecimal(dr2("TaxAmt"))
                                    ' A blank cell leaves the value at 0. Non-numeric text makes
                                    ' Convert.ToDecimal throw under the current culture, and the
                                    ' outer Catch then ends the whole run.
                                    If String.IsNullOrEmpty(dr2("Quantity").ToString) = False Then MyQuantity = Convert.ToDecimal(dr2("Quantity"))
                                    If String.IsNullOrEmpty(dr2("Unit Price").ToString) = False Then MyUnitPrice = Convert.ToDecimal(dr2("Unit Price"))
                                    If String.IsNullOrEmpty(dr2("Discount").ToString) = False Then MyDiscount = Convert.ToDecimal(dr2("Discount"))
                                    If String.IsNullOrEmpty(dr2("Amount").ToString) = False Then MyAmount = Convert.ToDecimal(dr2("Amount"))

                                    DoAddLog($"   Item No: {ItemCount.ToString()}")
                                    DoAddLog($"   Stock ID: {MyAcStockID}")
                                    DoAddLog($"   UOM ID: {MyAcStockUOMID}")
                                    DoAddLog($"   Item Remark 1 : {MyItemRemark1}")
                                    DoAddLog($"   Quantity : {MyQuantity.ToString("N0")}")
                                    DoAddLog($"   Unit Price : {MyUnitPrice.ToString("N2")}")
                                    DoAddLog($"   Discount : {MyDiscount.ToString("N2")}")
                                    DoAddLog($"   Amount : {MyAmount.ToString("N2")}")
                                    DoAddLog($"   Classification : {MyClassification}")
                                    Application.DoEvents()
                                Next

                                Dim myAcSupInvoiceM As New AcSupInvoiceM
                                ' These are only starting values. DoCalculate replaces both
                                ' through its ByRef parameters when it succeeds.
                                Dim myAcSupInvoiceDList As New List(Of AcSupInvoiceD)

                                Dim myClassData As Boolean = False
                                Dim myErrorMsg As String = String.Empty

                                ' The one-row header table and the item table are passed in, and
                                ' the built objects come back through ByRef. Any message from a
                                ' failure other than a zero rate comes back in myErrorMsg.
                                myClassData = DoCalculate(distinctValues, distinctValuesY, myAcSupInvoiceM, myAcSupInvoiceDList, myCompanySystemSetting, myEInvoiceApiClient, myErrorMsg)

                                ' The zero-rate path returns False with an empty message. This
                                ' flag must therefore be checked before myClassData, or the Throw
                                ' below would end the whole run with a blank error.
                                If isHasError = True Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(ErrorMsg)
                                    SyncErrorLog.AppendLine($"{documentNumber}: {ErrorMsg}")
                                    isProcessError = True
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                                    isHasError = False
                                    ErrorMsg = ""
                                    isMoveToError = True
                                    ' Exit For leaves only the single-row header loop. The outer
                                    ' loop still processes the remaining document numbers of the
                                    ' file, and afterwards isMoveToError sends the whole file to
                                    ' Error, including any documents from it that were saved.
                                    Exit For
                                End If

                                If myClassData = False Then
                                    ' Any other calculation failure, such as a date not in
                                    ' year-month-day form, is thrown. The outer Catch then stops
                                    ' every remaining file, and the current file stays in the
                                    ' source folder.
                                    Throw New Exception(myErrorMsg)
                                End If

                                lblProgress.Text = $"Saving document: {documentNumber}..."
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim errorMsgX As String = String.Empty
                                ' The save is all-or-nothing for one document. A failure here is
                                ' thrown, ends the run, and leaves no partial header or lines for
                                ' this number.
                                If DoSaveToDatabase(myAcSupInvoiceM, myAcSupInvoiceDList, errorMsgX, distinctValues) = False Then
                                    Throw New Exception(errorMsgX)
                                End If

                                lblProgress.Text = $"Posting document: {documentNumber}..."
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim postingErrorMsg As String = String.Empty
                                ' Posting runs on its own connection after the insert has
                                ' committed. If posting fails, the saved header and lines stay in
                                ' the database even though the run ends here.
                                If DoPostingTransaction(myAcSupInvoiceM, postingErrorMsg) = False Then
                                    Throw New Exception(postingErrorMsg)
                                End If

                            Next
                        Else
                            ' Documents already in the database do not raise isProcessError, so a
                            ' fully re-imported file still ends the run as Success.
                            DoAddLog($"Record skipped due to Document already exists: {tmp_AcSupInvoiceMID}")
                            Application.DoEvents()
                        End If
                    Next

                    ' The file goes to Error when at least one of its documents had a zero
                    ' currency rate, even if other documents from it were saved and posted.
                    If isMoveToError = True Then
                        If Directory.Exists(errorFolder) = False Then
                            Directory.CreateDirectory(errorFolder)
                        End If
                        Try
                            ' Same copy-then-delete pattern as above. A failed copy leaves the
                            ' file in place and records the reason in SyncErrorLog.
                            File.Copy(filePath, Path.Combine(errorFolder, Path.GetFileName(filePath)), True)
                            File.Delete(filePath)
                        Catch ex As Exception
                            SyncErrorLog.AppendLine($"Failed to move file to {errorFolder}. {ex.Message}")
                        End Try
                        ' Cleared here because the field is shared across files. Otherwise the
                        ' next file would be routed to Error as well.
                        isMoveToError = False
                    Else
                        ' Files whose documents all passed, or were skipped as already existing or
                        ' as duplicate-date numbers, end up in Processed.
                        If Directory.Exists(processedFolder) = False Then
                            Directory.CreateDirectory(processedFolder)
                        End If

                        ' When isFileProcessError is True, the file is copied to Processed but also
                        ' left in the source folder. On the next run, the documents from it that
                        ' were already saved are skipped by the existence check.
                        Try
                            File.Copy(filePath, Path.Combine(processedFolder, Path.GetFileName(filePath)), True)
                            If isFileProcessError = False Then File.Delete(filePath)
                        Catch ex As Exception
                            ' A failure here is only logged on screen. Unlike a failed move to
                            ' Error, it does not reach SyncErrorLog and does not change the run
                            ' status.
                            DoAddLog(ex.Message)
                            Application.DoEvents()
                        End Try

                    End If
                End If

            Next

            ' The run fails when a file had missing columns, a duplicate document number or a zero
            ' currency rate, or failed its location check.
            If isProcessError = False AndAlso Me.SyncStatus <> SyncStatusEnum.Failed Then
                ' Both flags are checked because the last file's location failure is held only in
                ' SyncStatus, since no later file turned it into isProcessError.
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                Me.SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                Me.SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If
        Catch ex As Exception
            ' Reached by any exception from reading, filtering, calculating, saving or posting.
            ' Files after the failing one are not processed in this run and stay in the source
            ' folder.
            lblProgress.Text = "Process completed with errors."
            Me.SyncStatus = SyncStatusEnum.Failed
            ' Only the exception message is kept. It is not prefixed with a file name or document
            ' number.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Turns one document's header row and item rows into an AcSupInvoiceM with its AcSupInvoiceD
    ''' lines. It fills every header field with either a sheet value, a company or supplier setting,
    ''' or a fixed default. It returns True with both ByRef outputs set, or False with the message
    ''' in paramError. On a zero currency rate it returns False with an empty message and raises the
    ''' isHasError field instead.
    ''' </summary>
    Private Function DoCalculate(paramCusInvoiceM As DataTable, paramCusInvoiceD As DataTable, ByRef paramAcSupInvoiceM As AcSupInvoiceM, ByRef paramAcSupInvoiceD As List(Of AcSupInvoiceD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Stays False when the zero-rate check leaves through Exit Try, because the assignment of
        ' True at the end is never reached.
        Dim myMainResult As Boolean = False
        Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting

        Try
            ' The same user name and timestamp are used for the create and edit fields of the
            ' header and of every line, so all rows of one document carry identical audit values.
            Dim UsersID As String = "SMART"
            Dim LastUpdate As DateTime = Now

            ' The caller always passes exactly one header row. If more rows were passed, the ByRef
            ' outputs would hold only the document built from the last row.
            For Each row1 As DataRow In paramCusInvoiceM.Rows
                Dim myAcCompanyID As String = AcCompanyID
                Dim myAcSupInvoiceMID As String = row1("Document Number").ToString
                ' The cell text must read exactly as a four-digit year, two-digit month and
                ' two-digit day joined by hyphens. Any other form, including a cell whose text
                ' carries a time, makes ParseExact throw, and the Catch returns False with that
                ' message.
                Dim myDocumentDate As Date = DateTime.ParseExact(row1("Document Date").ToString, "yyyy-MM-dd", CultureInfo.InvariantCulture)
                Dim myAcLocationID As String = row1("Location ID").ToString

                Dim myAcSupplierID As String = row1("Supplier ID").ToString
                Dim myAcTermID As String = "CASH"
                Dim myDocumentReference As String = row1("Document Reference").ToString
                Dim myDocumentRemark As String = row1("Document Remark").ToString
                ' The cell text is converted implicitly under the current culture. Blank or
                ' non-numeric text throws and ends up in paramError, while text that reads as 0,
                ' such as "0.00", takes the zero-rate path below.
                Dim myCurrencyRate As Decimal = row1("Currency Rate").ToString()
                ' A zero rate would make every local amount zero. Instead of throwing, the method
                ' records the message in the shared fields and leaves the Try with nothing
                ' assigned to the ByRef outputs.
                If myCurrencyRate = 0 Then
                    isHasError = True
                    ErrorMsg = "Currency Rate cannot be 0. Import failed."
                    Exit Try
                End If

                Dim myDocumentRemark1 As String = String.Empty

                'Master
                Dim myAcSupInvoiceM As New AcSupInvoiceM
                'Detail
                Dim myAcSupInvoiceDList As New List(Of AcSupInvoiceD)

                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' The supplier record is loaded through the shared myConnection. It supplies the
                ' invoice currency and, for self-billed suppliers, the e-invoice identity fields.
                Dim myAcSupplier As New AcSupplier(myAcSupplierID, myConnection)

                myAcSupInvoiceM.AcSupInvoiceMID = myAcSupInvoiceMID
                myAcSupInvoiceM.AcSupplierID = myAcSupplierID
                myAcSupInvoiceM.AcLocationID = myAcLocationID
                ' The parsed date is reused below for GSTDocumentDate, EInvoiceDate, the date part
                ' of EInvoiceDateTime, and the e-invoice effective-date check.
                myAcSupInvoiceM.DocumentDate = myDocumentDate

                myAcSupInvoiceM.AcTermID = myAcTermID
                myAcSupInvoiceM.SupplierDONumber = String.Empty
                myAcSupInvoiceM.SupplierInvoiceNumber = myDocumentRemark ' Supplier Invoice Number
                ' The document totals start at 0 here and are overwritten from the built lines
                ' after the item loop.
                myAcSupInvoiceM.DocumentItemGrossTotal = 0
                myAcSupInvoiceM.DocumentItemDiscountTotal = 0
                myAcSupInvoiceM.DocumentItemTaxTotal = 0
                myAcSupInvoiceM.DocumentItemTotalPrice = 0
                myAcSupInvoiceM.DocumentDiscountType = String.Empty
                myAcSupInvoiceM.DocumentDiscountAmount = 0
                myAcSupInvoiceM.DocumentNetAmount = 0
                myAcSupInvoiceM.DocumentCentBalance = 0
                myAcSupInvoiceM.DocumentFinalAmount = 0

                ' The currency always follows the supplier record, while the rate comes from the
                ' sheet. The sheet therefore cannot change the currency, only its rate.
                myAcSupInvoiceM.AcCurrencyID = myAcSupplier.AcCurrencyID   ' S.ID
                myAcSupInvoiceM.CurrencyRate = myCurrencyRate
                myAcSupInvoiceM.DocumentLocalItemTaxTotal = 0
                myAcSupInvoiceM.DocumentLocalItemTotalPrice = 0
                myAcSupInvoiceM.DocumentLocalDiscountAmount = 0
                myAcSupInvoiceM.DocumentLocalNetAmount = 0
                myAcSupInvoiceM.DocumentLocalCentBalance = 0
                myAcSupInvoiceM.DocumentLocalFinalAmount = 0
                myAcSupInvoiceM.RefDocumentNo = myDocumentReference
                ' The Document Remark cell fills both this field and SupplierInvoiceNumber above,
                ' so the two always match on imported invoices.
                myAcSupInvoiceM.DocumentRemark = myDocumentRemark
                myAcSupInvoiceM.ExtraRemark1 = String.Empty
                myAcSupInvoiceM.ExtraRemark2 = String.Empty
                myAcSupInvoiceM.ExtraRemark3 = String.Empty
                myAcSupInvoiceM.ExtraRemark4 = String.Empty
                myAcSupInvoiceM.DocumentNote = String.Empty
                myAcSupInvoiceM.IsCancel = "N" ' S.N
                myAcSupInvoiceM.CreateBy = UsersID ' "SMART"
                myAcSupInvoiceM.CreateDate = LastUpdate ' Date
                myAcSupInvoiceM.EditBy = UsersID ' "SMART"
                myAcSupInvoiceM.EditDate = LastUpdate ' Date
                myAcSupInvoiceM.Stamp = 0 ' Number
                myAcSupInvoiceM.DocumentIsGSTSelfBilled = "N" ' S.N
                myAcSupInvoiceM.DocumentGSTSelfBilledApprovalNumber = String.Empty
                myAcSupInvoiceM.ImportDeclarationNumber = String.Empty
                myAcSupInvoiceM.AcCompanyID = myAcCompanyID ' S.ID
                myAcSupInvoiceM.IsEnableGST = "N" ' S.N
                myAcSupInvoiceM.DocumentItemGrossTotalWithGST = 0 ' Number
                myAcSupInvoiceM.DocumentItemGrossTotalWithoutGST = 0 ' Number
                myAcSupInvoiceM.DocumentItemDiscountAmountWithGST = 0 ' Number
                myAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST = 0 ' Number
                myAcSupInvoiceM.DocumentItemTotalPriceWithGST = 0 ' Number
                myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST = 0 ' Number
                myAcSupInvoiceM.DocumentItemGSTAmount = 0 ' Number
                myAcSupInvoiceM.DocumentItemLocalGSTAmount = 0 ' Number
                myAcSupInvoiceM.DocumentLocalItemGrossTotal = 0 ' Number
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST = 0 ' Number
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0 ' Number
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0 ' Number
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0 ' Number
                ' The header account numbers, department and job all come from company settings
                ' and not from the sheet, so every imported invoice of a company posts to the same
                ' accounts.
                myAcSupInvoiceM.AccountNoTrade = myCompanySetting.AccountNoTradeCreditorControl
                myAcSupInvoiceM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                myAcSupInvoiceM.AcAccountJobID = myCompanySetting.AcAccountJobID
                myAcSupInvoiceM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                myAcSupInvoiceM.AccountNoTax = myCompanySetting.AccountNoSalesTax
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount = 0 ' Number
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount = 0 ' Number
                myAcSupInvoiceM.DocumentItemGSTSystemAmount = 0 ' Number
                myAcSupInvoiceM.DocumentItemLocalGSTSystemAmount = 0 ' Number
                ' The document-discount tax code is taken from the company's purchase standard
                ' rate setting, although the document discount itself is always 0 on imported
                ' invoices.
                myAcSupInvoiceM.AcTaxIDDocumentDiscount = myCompanySetting.AcTaxIDPurchaseStandardRate
                myAcSupInvoiceM.DocumentDiscountIsGSTInclusive = "Y"
                myAcSupInvoiceM.DocumentDiscountGSTPercent = 0 ' Number
                myAcSupInvoiceM.DocumentDiscountGSTAmount = 0 ' Number
                myAcSupInvoiceM.DocumentLocalDiscountGSTAmount = 0 ' Number
                myAcSupInvoiceM.DocumentDiscountAmountWithGST = 0 ' Number
                myAcSupInvoiceM.DocumentDiscountAmountWithoutGST = 0 ' Number
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithGST = 0 ' Number
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST = 0 ' Number
                myAcSupInvoiceM.DocumentTotalGSTAmount = 0 ' Number
                myAcSupInvoiceM.DocumentTotalLocalGSTAmount = 0 ' Number
                myAcSupInvoiceM.AccountNoGSTForDiscount = myCompanySetting.AccountNoGSTInputControl  ' S.ID
                myAcSupInvoiceM.IsDeferredGST = "N" '  String
                ' The GST document date is always the same as the document date, since imports
                ' never defer GST.
                myAcSupInvoiceM.GSTDocumentDate = myDocumentDate '  Date
                myAcSupInvoiceM.AcPurchaseGroupMID = "SYSTEM" '  S.ID
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C = 0 '  Number
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C = 0 '  Number
                myAcSupInvoiceM.SSTExemptionCertNumber = String.Empty '  String
                myAcSupInvoiceM.IsEnableSVT = "N" '  S.N
                myAcSupInvoiceM.IsEnableSLT = "N" '  S.N

                ' Whether e-invoicing applies is decided per document from its own date. Invoices
                ' dated before the effective date in the same file get "N" while later ones get
                ' "Y".
                If myCompanySetting.IsEInvoiceMYSEffective(myDocumentDate) Then
                    myAcSupInvoiceM.IsEnableEInvoiceMYS = "Y" '  S.N
                Else
                    myAcSupInvoiceM.IsEnableEInvoiceMYS = "N" '  S.N
                End If

                ' Every imported header starts in the "Ready to Submit" flow with empty status
                ' fields, leaving submission to a later step.
                myAcSupInvoiceM.AcEInvoiceDocumentFlowID = "Ready to Submit" '  S.ID
                myAcSupInvoiceM.AcEInvoiceDocumentStatusID = String.Empty '  S.ID
                myAcSupInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty '  S.ID
                ' These date fields are left as Nothing. DoSaveToDatabase maps each of them to
                ' DBNull, so they are stored as NULL.
                myAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing '  Date
                myAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing '  Date
                myAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing '  Date
                myAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom = Nothing '  Date
                myAcSupInvoiceM.EInvoiceEligibleSubmitDateTo = Nothing '  Date
                myAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate = Nothing '  Date
                myAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom = Nothing '  Date
                myAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo = Nothing '  Date
                myAcSupInvoiceM.EInvoiceEligibleCancelDateFrom = Nothing '  Date
                myAcSupInvoiceM.EInvoiceEligibleCancelDateTo = Nothing '  Date
                myAcSupInvoiceM.IsConsolidatedEInvoice = "N" '  S.N
                myAcSupInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing '  String

                ' Only the exact value "N" uses the company's own registration details as the
                ' supplier identity. Any other value, including an empty one, copies the identity
                ' from the supplier record.
                If myAcSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                    myAcSupInvoiceM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName '  String
                    myAcSupInvoiceM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN '  String
                    myAcSupInvoiceM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber '  String
                    myAcSupInvoiceM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType '  S.ID
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC '  String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT '  String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN '  String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY '  String
                    myAcSupInvoiceM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail '  String
                    myAcSupInvoiceM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID '  S.ID
                    myAcSupInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription '  String
                    ' Use "NA" if company SST number or Tourism tax field is empty
                    If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                        myAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                    Else
                        myAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                    End If
                    If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                        myAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                    Else
                        myAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If
                    myAcSupInvoiceM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0 '  String
                    myAcSupInvoiceM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1 '  String
                    myAcSupInvoiceM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2 '  String
                    myAcSupInvoiceM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone '  String
                    myAcSupInvoiceM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName '  String
                    myAcSupInvoiceM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID '  S.ID
                    myAcSupInvoiceM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID '  S.ID
                    myAcSupInvoiceM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber '  String

                Else
                    ' For a self-billed supplier, every supplier-side e-invoice field comes from
                    ' the supplier record, while the buyer side below still comes from the
                    ' company.
                    myAcSupInvoiceM.EInvoiceRegName_Supplier = myAcSupplier.EInvoiceRegName '  String
                    myAcSupInvoiceM.EInvoiceRegTIN_Supplier = myAcSupplier.EInvoiceRegTIN '  String
                    myAcSupInvoiceM.EInvoiceRegNumber_Supplier = myAcSupplier.EInvoiceRegNumber '  String
                    myAcSupInvoiceM.EInvoiceSupplierRegType = myAcSupplier.EInvoiceRegType '  S.ID
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_NRIC = myAcSupplier.EInvoiceRegNumber_NRIC '  String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = myAcSupplier.EInvoiceRegNumber_PASSPORT '  String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_BRN = myAcSupplier.EInvoiceRegNumber_BRN '  String
                    myAcSupInvoiceM.EInvoiceSupplierRegNumber_ARMY = myAcSupplier.EInvoiceRegNumber_ARMY '  String
                    myAcSupInvoiceM.EInvoiceRegEmail_Supplier = myAcSupplier.EInvoiceRegEmail '  String
                    myAcSupInvoiceM.AcEInvoiceSupplierMSICID_Supplier = myAcSupplier.AcEInvoiceSupplierMSICID '  S.ID
                    myAcSupInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = myAcSupplier.EInvoiceRegBusinessActivityDescription '  String
                    myAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier = myAcSupplier.EInvoiceRegSSTNumber '  String
                    myAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = myAcSupplier.EInvoiceRegTourismTaxRegNumber '  String
                    myAcSupInvoiceM.EInvoiceAddressLine0_Supplier = myAcSupplier.EInvoiceAddressLine0 '  String
                    myAcSupInvoiceM.EInvoiceAddressLine1_Supplier = myAcSupplier.EInvoiceAddressLine1 '  String
                    myAcSupInvoiceM.EInvoiceAddressLine2_Supplier = myAcSupplier.EInvoiceAddressLine2 '  String
                    myAcSupInvoiceM.EInvoiceAddressPostalZone_Supplier = myAcSupplier.EInvoiceAddressPostalZone '  String
                    myAcSupInvoiceM.EInvoiceAddressCityName_Supplier = myAcSupplier.EInvoiceAddressCityName '  String
                    myAcSupInvoiceM.AcEInvoiceAddressStateID_Supplier = myAcSupplier.AcEInvoiceAddressStateID '  S.ID
                    myAcSupInvoiceM.AcEInvoiceAddressCountryID_Supplier = myAcSupplier.AcEInvoiceAddressCountryID '  S.ID
                    myAcSupInvoiceM.EInvoiceRegContactNumber_Supplier = myAcSupplier.EInvoiceRegContactNumber '  String
                End If

                ' The buyer identity is always the company itself, whichever branch filled the
                ' supplier side.
                myAcSupInvoiceM.EInvoiceRegName_Buyer = myCompanySetting.EInvoiceRegName '  String
                ' Both Malaysian flags take the company's setting, even in the branch where the
                ' supplier identity comes from the supplier record.
                myAcSupInvoiceM.EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myAcSupInvoiceM.EInvoiceRegTIN_Buyer = myCompanySetting.EInvoiceRegTIN '  String
                myAcSupInvoiceM.EInvoiceRegNumber_Buyer = myCompanySetting.EInvoiceRegNumber '  String
                myAcSupInvoiceM.EInvoiceBuyerIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myAcSupInvoiceM.EInvoiceBuyerRegType = myCompanySetting.EInvoiceRegType '  S.ID
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC '  String
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT '  String
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN '  String
                myAcSupInvoiceM.EInvoiceBuyerRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY '  String
                ' Use "NA" if company SST number is empty
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                    myAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    myAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                myAcSupInvoiceM.EInvoiceRegEmail_Buyer = myCompanySetting.EInvoiceRegEmail '  String
                myAcSupInvoiceM.EInvoiceAddressLine0_Buyer = myCompanySetting.EInvoiceAddressLine0 '  String
                myAcSupInvoiceM.EInvoiceAddressLine1_Buyer = myCompanySetting.EInvoiceAddressLine1 '  String
                myAcSupInvoiceM.EInvoiceAddressLine2_Buyer = myCompanySetting.EInvoiceAddressLine2 '  String
                myAcSupInvoiceM.EInvoiceAddressPostalZone_Buyer = myCompanySetting.EInvoiceAddressPostalZone '  String
                myAcSupInvoiceM.EInvoiceAddressCityName_Buyer = myCompanySetting.EInvoiceAddressCityName '  String
                myAcSupInvoiceM.AcEInvoiceAddressStateID_Buyer = myCompanySetting.AcEInvoiceAddressStateID '  S.ID
                myAcSupInvoiceM.AcEInvoiceAddressCountryID_Buyer = myCompanySetting.AcEInvoiceAddressCountryID '  S.ID
                myAcSupInvoiceM.EInvoiceRegContactNumber_Buyer = myCompanySetting.EInvoiceRegContactNumber '  String
                myAcSupInvoiceM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion '  S.V1.0    
                ' The same self-billed test as above picks the document type code, so the supplier
                ' source and the document type always agree.
                If myAcSupplier.EInvoiceIsSelfBilledSupplier = "N" Then
                    myAcSupInvoiceM.AcEInvoiceDocumentTypeID = "NA" 'EINV Document Code List Table 8.1
                Else
                    myAcSupInvoiceM.AcEInvoiceDocumentTypeID = "11" ' S.ID  'EINV Document Code List Table 8.1
                End If
                ' The e-invoice document number is the same as the invoice key, which is the
                ' spreadsheet's document number.
                myAcSupInvoiceM.EInvoiceDocumentNumber = myAcSupInvoiceM.AcSupInvoiceMID '  String
                myAcSupInvoiceM.EInvoiceValidationUUID_Original = String.Empty '  String
                myAcSupInvoiceM.EInvoiceCancelReason = String.Empty '  String
                myAcSupInvoiceM.EInvoiceDate = myDocumentDate '  Date
                ' The date comes from the sheet and the time of day from the clock at build time.
                ' For example, a document dated on one day and built at 14:05:09 gets that day at
                ' 14:05:09.
                myAcSupInvoiceM.EInvoiceDateTime = New DateTime(myDocumentDate.Year, myDocumentDate.Month, myDocumentDate.Day, Now.Hour, Now.Minute, Now.Second) '  Date
                myAcSupInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty '  String
                myAcSupInvoiceM.AcEInvoiceCurrencyID = myAcSupplier.AcCurrencyID '  S.ID
                ' The e-invoice rate repeats the sheet rate, so the header rate and the e-invoice
                ' rate never differ on imported invoices.
                myAcSupInvoiceM.EInvoiceCurrencyRate = myCurrencyRate '  Number
                myAcSupInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty '  S.ID
                myAcSupInvoiceM.EInvoiceBillingPeriodStartDate = Nothing '  Date
                myAcSupInvoiceM.EInvoiceBillingPeriodEndDate = Nothing '  Date
                ' The same tax type code is also given to every line, so the document level and
                ' the line level carry the same code.
                myAcSupInvoiceM.AcEInvoiceItemTaxTypeID_Document = "06" '  S.ID

                ' These four are set again after the item loop. There the exemption details change
                ' from Nothing to an empty string, which is what gets saved.
                myAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0 '  Number
                myAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0 '  Number 
                myAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing '  String
                myAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0 '  Number 

                ' These totals are only placeholders and are recomputed from the built lines after
                ' the item loop.
                myAcSupInvoiceM.EInvoiceTotalExcludingTax = 0 '  Number
                myAcSupInvoiceM.EInvoiceTotalIncludingTax = 0 '  Number 
                myAcSupInvoiceM.EInvoiceTotalNetAmount = 0 '  Number
                myAcSupInvoiceM.EInvoiceTotalDiscountValue = 0 '  Number 
                myAcSupInvoiceM.EInvoiceTotalFeeChargeAmount = 0 '  Number 
                myAcSupInvoiceM.EInvoiceTotalTaxAmount = 0 '  Number 
                myAcSupInvoiceM.EInvoiceTotalPayableAmount = 0 '  Number
                myAcSupInvoiceM.EInvoiceRoundingAmount = 0 '  Number
                myAcSupInvoiceM.AcEInvoicePaymentModeID = String.Empty '  S.ID
                myAcSupInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty '  String
                myAcSupInvoiceM.EInvoicePaymentTerms = String.Empty '  String
                myAcSupInvoiceM.EInvoicePrePaymentAmount = 0 '  Number
                myAcSupInvoiceM.EInvoicePrePaymentDate = Nothing '  Date
                myAcSupInvoiceM.EInvoicePrePaymentDateTime = Nothing '  Date
                myAcSupInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing '  String
                myAcSupInvoiceM.EInvoiceBillReferenceNumber = Nothing '  String
                ' No separate shipping recipient is used. Billing is marked the same as shipping,
                ' and the recipient fields stay empty apart from the fixed type defaults.
                myAcSupInvoiceM.EInvoiceIsShippingRecipientApplicable = "N" '  S.N
                myAcSupInvoiceM.EInvoiceIsBillingSameAsShipping = "Y" '  S.N
                myAcSupInvoiceM.EInvoiceShippingRecipientName = String.Empty '  String
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressLine0 = String.Empty '  String
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressLine1 = String.Empty '  String
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressLine2 = String.Empty '  String
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressPostalZone = String.Empty '  String
                myAcSupInvoiceM.EInvoiceShippingRecipientAddressCityName = String.Empty '  String
                myAcSupInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty '  S.ID
                myAcSupInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty ' S.ID
                myAcSupInvoiceM.EInvoiceShippingRecipientTIN = String.Empty '  String
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber = String.Empty '  String
                myAcSupInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y" '  S.N
                myAcSupInvoiceM.EInvoiceShippingRecipientRegType = "BRN" '  S.ID
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty '  String
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty '  String
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty '  String
                myAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty '  String
                myAcSupInvoiceM.EInvoiceCustomsFormReferenceNumber = String.Empty '  String
                myAcSupInvoiceM.EInvoiceIncoterms = String.Empty '  String
                myAcSupInvoiceM.EInvoiceFreeTradeAgreement = String.Empty '  String
                myAcSupInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty '  String
                myAcSupInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty '  String
                myAcSupInvoiceM.EInvoiceAdditionalDiscountAmount = 0 '  Number
                myAcSupInvoiceM.EInvoiceAdditionalFeeAmount = 0 '  Number
                myAcSupInvoiceM.EInvoiceOtherChargesIsEnabled = "N" '  S.N
                myAcSupInvoiceM.EInvoiceOtherChargesAmount = 0 '  Number
                myAcSupInvoiceM.EInvoiceOtherChargesReason = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionUUID = String.Empty '  String
                myAcSupInvoiceM.EInvoiceValidationUUID = String.Empty '  String
                myAcSupInvoiceM.EInvoiceValidationDateTime = Nothing '  Date
                myAcSupInvoiceM.EInvoiceValidationDate = Nothing '  Date
                myAcSupInvoiceM.EInvoiceValidationLink = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionDocumentUUID = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionDocumentIsRejected = "N" '  S.N
                myAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionRequestDate = Nothing '  Date
                myAcSupInvoiceM.EInvoiceSubmissionRequestBy = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionRequestBody = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionResponseDate = Nothing '  Date
                myAcSupInvoiceM.EInvoiceSubmissionResponseBy = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionResponseBody = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionResponseIsError = "N" '  S.N
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorCode = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorMessage = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorTarget = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSubmissionResponseErrorDetails = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionRequestDate = Nothing '  Date
                myAcSupInvoiceM.EInvoiceGetSubmissionRequestBy = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionRequestBody = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseDate = Nothing '  Date
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseBy = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseBody = Nothing '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseIsError = "N" '  S.N

                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorCode = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty '  String

                myAcSupInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCount = 0 '  Number
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing '  Date
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing '  Date
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing '  Date
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing '  Date
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0 '  Number
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0 '  Number
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0 '  Number
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0 '  Number
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing '  Date
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing '  Date
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty '  String
                myAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty '  String
                myAcSupInvoiceM.EInvoiceCancelRequestDate = Nothing '  Date
                myAcSupInvoiceM.EInvoiceCancelRequestBy = String.Empty '  String
                myAcSupInvoiceM.EInvoiceCancelRequestBody = String.Empty '  String
                myAcSupInvoiceM.EInvoiceCancelResponseDate = Nothing '  Date
                myAcSupInvoiceM.EInvoiceCancelResponseBy = String.Empty '  String
                myAcSupInvoiceM.EInvoiceCancelResponseBody = String.Empty '  String
                myAcSupInvoiceM.EInvoiceCancelResponseIsError = "N" '  S.N
                myAcSupInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty '  String
                myAcSupInvoiceM.EInvoiceCancelResponseErrorCode = String.Empty '  String
                myAcSupInvoiceM.EInvoiceCancelResponseErrorMessage = String.Empty '  String
                myAcSupInvoiceM.EInvoiceCancelResponseErrorTarget = String.Empty '  String
                myAcSupInvoiceM.EInvoiceCancelResponseErrorDetails = String.Empty '  String
                myAcSupInvoiceM.EInvoiceProcessStamp = 0 '  Number
                myAcSupInvoiceM.EInvoiceProcessName = String.Empty '  String
                myAcSupInvoiceM.EInvoiceProcessBy = String.Empty '  String
                myAcSupInvoiceM.EInvoiceProcessStartDate = Nothing '  Date
                myAcSupInvoiceM.EInvoiceProcessEndDate = Nothing '  Date
                myAcSupInvoiceM.EInvoiceProcessLog = String.Empty '  String
                myAcSupInvoiceM.EInvoiceSEPSelfServiceUrl = String.Empty '  String
                myAcSupInvoiceM.EInvoiceMatchType = String.Empty '  String
                myAcSupInvoiceM.EInvoiceMatchDocumentNo = String.Empty '  String
                myAcSupInvoiceM.EInvoiceMatchReferenceNumber = String.Empty '  String
                myAcSupInvoiceM.DocumentItemAdvanceCostAmount = 0 '  Number
                myAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount = 0 '  Number
                myAcSupInvoiceM.AdvanceCostCalculationMethod = String.Empty '  String

                ' Numbering starts at 1 and follows the order of the item rows. The same value is
                ' used as the line number and the display sequence.
                Dim ItemCount As Integer = 0

                ' Each item row becomes one line. A document with no matching item rows produces a
                ' header with all totals at 0.
                For Each row2 As DataRow In paramCusInvoiceD.Rows

                    ItemCount += 1

                    Dim MyAcStockID As String = row2("Stock ID").ToString
                    ' The UOM text is stored on the line as it is. Only its e-invoice copy below
                    ' is shortened.
                    Dim MyAcStockUOMID As String = row2("UOM ID").ToString
                    Dim MyItemRemark1 As String = row2("Item Remark 1").ToString

                    Dim MyQuantity As Decimal = 0
                    Dim MyUnitPrice As Decimal = 0
                    Dim MyDiscount As Decimal = 0
                    Dim MyDiscountPercent As String = String.Empty
                    Dim MyItemClassification As String = row2("Classification").ToString
                    ' Every line gets the same tax type code as the header's document-level code.
                    Dim MyAcEInvoiceItemTaxTypeID As String = "06"

                    Dim MyItemIsGSTInclusive As Integer = 0
                    Dim MyItemIsGSTInclusiveString As String = "N"
                    Dim MyTaxAmount As Decimal = 0

                    ' A blank quantity, price or discount stays 0. Non-numeric text throws under
                    ' the current culture and makes the method return False.
                    If String.IsNullOrEmpty(row2("Quantity").ToString) = False Then MyQuantity = Convert.ToDecimal(row2("Quantity"))
                    If String.IsNullOrEmpty(row2("Unit Price").ToString) = False Then MyUnitPrice = Convert.ToDecimal(row2("Unit Price"))
                    If String.IsNullOrEmpty(row2("Discount").ToString) = False Then MyDiscount = Convert.ToDecimal(row2("Discount"))
                    If MyItemIsGSTInclusive = 0 Then MyItemIsGSTInclusiveString = "N" Else MyItemIsGSTInclusiveString = "Y"

                    ' TaxAmt is always present, because DoSyncData adds an empty column when the
                    ' sheet lacks one. A missing column therefore means a tax amount of 0 on every
                    ' line.
                    If String.IsNullOrEmpty(row2("TaxAmt").ToString) = False Then MyTaxAmount = Convert.ToDecimal(row2("TaxAmt"))

                    Dim SupInvoiceD As New AcSupInvoiceD
                    ' Each line gets a new GUID on every build, so line identifiers are never
                    ' taken from the sheet.
                    SupInvoiceD.AcSupInvoiceDID = Guid.NewGuid.ToString() 'Guid
                    SupInvoiceD.AcSupInvoiceMID = myAcSupInvoiceM.AcSupInvoiceMID
                    SupInvoiceD.ItemNo = ItemCount 'Number
                    SupInvoiceD.ItemDisplaySeq = ItemCount ' Decimal  'Number
                    SupInvoiceD.AcCompanyID = myAcCompanyID 'S.ID
                    SupInvoiceD.AcStockID = MyAcStockID 'S.ID
                    SupInvoiceD.AcStockUOMID = MyAcStockUOMID 'S.ID
                    SupInvoiceD.ItemUnitPrice = MyUnitPrice 'Number
                    SupInvoiceD.ItemQuantity = MyQuantity 'Number
                    ' The gross total is price times quantity before discount. For example, a
                    ' quantity of 3 at a price of 10 gives 30.
                    SupInvoiceD.ItemGrossTotal = (MyUnitPrice * MyQuantity) 'Number
                    ' The discount amount is stored again as text. For example, a discount of 2
                    ' gives the text "2".
                    SupInvoiceD.ItemDiscountType = CStr(MyDiscount).ToString() 'String  
                    SupInvoiceD.ItemDiscountAmount = MyDiscount 'Number
                    SupInvoiceD.ItemTaxInput = String.Empty 'S.ID
                    SupInvoiceD.ItemTaxAmount = MyTaxAmount 'Number
                    ' The discount is an amount, not a percentage. Continuing the example, 30
                    ' minus 2 gives 28.
                    SupInvoiceD.ItemTotalPrice = SupInvoiceD.ItemGrossTotal - SupInvoiceD.ItemDiscountAmount 'Number
                    SupInvoiceD.ItemCurrencyRate = myCurrencyRate 'Number
                    ' Each local amount is the line amount times the sheet rate. At a rate of 4.5,
                    ' the gross total of 30 becomes 135 and the total of 28 becomes 126.
                    SupInvoiceD.ItemLocalGrossTotal = SupInvoiceD.ItemGrossTotal * SupInvoiceD.ItemCurrencyRate 'Number
                    SupInvoiceD.ItemLocalDiscountAmount = SupInvoiceD.ItemDiscountAmount * SupInvoiceD.ItemCurrencyRate 'Number
                    SupInvoiceD.ItemLocalTaxAmount = SupInvoiceD.ItemTaxAmount * SupInvoiceD.ItemCurrencyRate 'Number
                    SupInvoiceD.ItemLocalTotalPrice = SupInvoiceD.ItemTotalPrice * SupInvoiceD.ItemCurrencyRate 'Number
                    SupInvoiceD.ItemRemark1 = MyItemRemark1 'String
                    SupInvoiceD.ItemRemark2 = String.Empty 'String
                    SupInvoiceD.MatchIsActive = "N" 'S.N
                    SupInvoiceD.MatchType = String.Empty 'String
                    SupInvoiceD.MatchDocumentNo = String.Empty 'String
                    SupInvoiceD.MatchItemNo = 0 ' Number
                    SupInvoiceD.SupplierSKU = String.Empty 'String
                    SupInvoiceD.CreateBy = UsersID 'String
                    SupInvoiceD.CreateDate = LastUpdate 'Date
                    SupInvoiceD.EditBy = UsersID 'String
                    SupInvoiceD.EditDate = LastUpdate 'Date
                    SupInvoiceD.Stamp = 0 'Number
                    ' The line location comes from company settings. The header location comes
                    ' from the sheet's Location ID, so the two can differ.
                    SupInvoiceD.AcLocationID = myCompanySetting.AcLocationID 'S.ID
                    SupInvoiceD.AcTaxID = String.Empty 'S.ID
                    SupInvoiceD.ItemIsGSTInclusive = MyItemIsGSTInclusiveString 'S.N
                    SupInvoiceD.ItemIsCapitalGoods = "N" 'S.N
                    SupInvoiceD.ItemGSTPercent = 0 'Number
                    ' With no GST percent on imported lines, the with-GST and without-GST prices,
                    ' gross totals and discounts are all equal to their plain values.
                    SupInvoiceD.ItemUnitPriceInput = SupInvoiceD.ItemUnitPrice 'Number
                    SupInvoiceD.ItemUnitPriceWithGST = SupInvoiceD.ItemUnitPrice 'Number
                    SupInvoiceD.ItemUnitPriceWithoutGST = SupInvoiceD.ItemUnitPrice 'Number
                    SupInvoiceD.ItemGrossTotalWithGST = SupInvoiceD.ItemGrossTotal 'Number
                    SupInvoiceD.ItemGrossTotalWithoutGST = SupInvoiceD.ItemGrossTotal 'Number
                    SupInvoiceD.ItemDiscountAmountWithGST = SupInvoiceD.ItemDiscountAmount 'Number
                    SupInvoiceD.ItemDiscountAmountWithoutGST = SupInvoiceD.ItemDiscountAmount 'Number
                    ' Only this total includes the TaxAmt cell. With a tax amount of 1.68, the
                    ' total of 28 becomes 29.68.
                    SupInvoiceD.ItemTotalPriceWithGST = SupInvoiceD.ItemTotalPrice + MyTaxAmount 'Number
                    SupInvoiceD.ItemTotalPriceWithoutGST = SupInvoiceD.ItemTotalPrice 'Number
                    SupInvoiceD.ItemGSTAmount = MyTaxAmount 'Number
                    ' At a rate of 4.5, a tax amount of 1.68 becomes a local tax amount of 7.56.
                    SupInvoiceD.ItemLocalGSTAmount = MyTaxAmount * SupInvoiceD.ItemCurrencyRate 'Number
                    SupInvoiceD.ItemLocalGrossTotalWithGST = SupInvoiceD.ItemGrossTotalWithGST * SupInvoiceD.ItemCurrencyRate 'Number
                    SupInvoiceD.ItemLocalGrossTotalWithoutGST = SupInvoiceD.ItemGrossTotalWithoutGST * SupInvoiceD.ItemCurrencyRate 'Number
                    SupInvoiceD.ItemLocalDiscountAmountWithGST = SupInvoiceD.ItemDiscountAmountWithGST * SupInvoiceD.ItemCurrencyRate 'Number
                    SupInvoiceD.ItemLocalDiscountAmountWithoutGST = SupInvoiceD.ItemDiscountAmountWithoutGST * SupInvoiceD.ItemCurrencyRate 'Number
                    SupInvoiceD.ItemLocalTotalPriceWithGST = SupInvoiceD.ItemTotalPriceWithGST * SupInvoiceD.ItemCurrencyRate 'Number
                    SupInvoiceD.ItemLocalTotalPriceWithoutGST = SupInvoiceD.ItemTotalPriceWithoutGST * SupInvoiceD.ItemCurrencyRate 'Number
                    ' The line accounts come from company settings and are the same for every line
                    ' and every document.
                    SupInvoiceD.AccountNoItem = myCompanySetting.AccountNoSales 'Number
                    SupInvoiceD.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl 'Number
                    SupInvoiceD.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID 'S.ID
                    SupInvoiceD.AcAccountJobID = myCompanySetting.AcAccountJobID 'S.ID
                    SupInvoiceD.ItemGSTAdjustmentAmount = 0 'Number
                    SupInvoiceD.ItemGSTSystemAmount = 0 'Number
                    SupInvoiceD.ItemLocalGSTAdjustmentAmount = 0 'Number
                    SupInvoiceD.ItemLocalGSTSystemAmount = 0 'Number
                    SupInvoiceD.AccountNoDeferredGST = myCompanySetting.AccountNoDeferredGSTInput ' String 
                    SupInvoiceD.AcTaxID_SRCA_C = String.Empty 'S.ID
                    SupInvoiceD.AccountNoGST_SRCA_C = myCompanySetting.AccountNoGSTOutputControl 'S.ID
                    SupInvoiceD.ItemGSTAdjustmentAmount_SRCA_C = 0 'Number
                    SupInvoiceD.ItemLocalGSTAdjustmentAmount_SRCA_C = 0 'Number
                    SupInvoiceD.AcTariffID = String.Empty 'S.ID
                    SupInvoiceD.StockBarcode = String.Empty 'String
                    SupInvoiceD.ItemRemark3 = String.Empty 'String
                    ' The classification code is copied from the sheet as it is, with no lookup or
                    ' check here.
                    SupInvoiceD.AcEInvoiceItemClassificationID = MyItemClassification 'S.ID

                    ' The e-invoice description is capped at 300 characters, while ItemRemark1
                    ' itself keeps the full text.
                    If SupInvoiceD.ItemRemark1.Length <= 300 Then
                        SupInvoiceD.EInvoiceItemDescription = SupInvoiceD.ItemRemark1
                    Else
                        SupInvoiceD.EInvoiceItemDescription = SupInvoiceD.ItemRemark1.Substring(0, 300)
                    End If
                    ' The e-invoice line values copy the without-GST figures computed above, so
                    ' they match the document line.
                    SupInvoiceD.EInvoiceItemUnitPrice = SupInvoiceD.ItemUnitPriceWithoutGST 'Number
                    SupInvoiceD.AcEInvoiceItemTaxTypeID = MyAcEInvoiceItemTaxTypeID 'S.ID
                    SupInvoiceD.EInvoiceItemTaxRate = SupInvoiceD.ItemGSTPercent 'Number
                    SupInvoiceD.EInvoiceItemTaxAmount = SupInvoiceD.ItemGSTAmount 'Number
                    SupInvoiceD.EInvoiceItemTaxExemptionDetails = String.Empty 'String
                    SupInvoiceD.EInvoiceItemAmountExemptedFromTax = 0 ' Number
                    SupInvoiceD.EInvoiceItemSubTotal = SupInvoiceD.ItemGrossTotalWithoutGST 'Number
                    SupInvoiceD.EInvoiceItemTotalExcludingTax = SupInvoiceD.ItemTotalPriceWithoutGST 'Number
                    SupInvoiceD.EInvoiceItemQuantity = SupInvoiceD.ItemQuantity 'Number

                    ' The e-invoice unit of measure is capped at 5 characters. For example,
                    ' "CARTON" becomes "CARTO", while AcStockUOMID keeps the full value.
                    If SupInvoiceD.AcStockUOMID.Length <= 5 Then
                        SupInvoiceD.EInvoiceItemMeasurement = SupInvoiceD.AcStockUOMID
                    Else
                        SupInvoiceD.EInvoiceItemMeasurement = SupInvoiceD.AcStockUOMID.Substring(0, 5)
                    End If

                    SupInvoiceD.EInvoiceItemDiscountRate = 0 ' Number
                    SupInvoiceD.EInvoiceItemDiscountAmount = SupInvoiceD.ItemDiscountAmount 'Number
                    SupInvoiceD.EInvoiceItemFeeChargeRate = 0 ' Number
                    SupInvoiceD.EInvoiceItemFeeChargeAmount = 0 ' Number
                    SupInvoiceD.EInvoiceItemProductTariffCode = String.Empty 'String
                    SupInvoiceD.AcEInvoiceItemOriginCountryID = String.Empty 'S.ID
                    SupInvoiceD.ItemAdvanceCostAmount = 0 '  Number
                    SupInvoiceD.ItemLocalAdvanceCostAmount = 0 '  Number

                    myAcSupInvoiceDList.Add(SupInvoiceD)
                Next

                ' The header totals are plain sums over the built lines. For the single example
                ' line they are gross 30, discount 2, tax 1.68 and total 28.
                myAcSupInvoiceM.DocumentItemGrossTotal = myAcSupInvoiceDList.Sum(Function(x) x.ItemGrossTotal)
                myAcSupInvoiceM.DocumentItemDiscountTotal = myAcSupInvoiceDList.Sum(Function(x) x.ItemDiscountAmount)
                myAcSupInvoiceM.DocumentItemTaxTotal = myAcSupInvoiceDList.Sum(Function(x) x.ItemTaxAmount)
                myAcSupInvoiceM.DocumentItemTotalPrice = myAcSupInvoiceDList.Sum(Function(x) x.ItemTotalPrice)
                myAcSupInvoiceM.DocumentDiscountType = String.Empty
                myAcSupInvoiceM.DocumentDiscountAmount = 0
                ' The net amount sums the with-GST line totals, so it includes TaxAmt. For the
                ' example, it is 29.68.
                myAcSupInvoiceM.DocumentNetAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcSupInvoiceM.DocumentCentBalance = 0
                ' No cent rounding is applied, so the final amount always equals the net amount.
                myAcSupInvoiceM.DocumentFinalAmount = myAcSupInvoiceM.DocumentNetAmount
                myAcSupInvoiceM.DocumentLocalItemTaxTotal = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalTaxAmount)
                myAcSupInvoiceM.DocumentLocalItemTotalPrice = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalTotalPrice)
                myAcSupInvoiceM.DocumentLocalDiscountAmount = 0
                ' The local net amount is the document net amount times the rate, not a sum of
                ' line values. For the example, 29.68 times 4.5 gives 133.56.
                myAcSupInvoiceM.DocumentLocalNetAmount = myAcSupInvoiceM.DocumentNetAmount * myCurrencyRate
                myAcSupInvoiceM.DocumentLocalCentBalance = 0
                myAcSupInvoiceM.DocumentLocalFinalAmount = myAcSupInvoiceM.DocumentLocalNetAmount
                myAcSupInvoiceM.DocumentItemGrossTotalWithGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemGrossTotalWithGST)
                myAcSupInvoiceM.DocumentItemGrossTotalWithoutGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myAcSupInvoiceM.DocumentItemDiscountAmountWithGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myAcSupInvoiceM.DocumentItemTotalPriceWithGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                myAcSupInvoiceM.DocumentItemGSTAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemGSTAmount)
                myAcSupInvoiceM.DocumentItemLocalGSTAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGSTAmount)
                myAcSupInvoiceM.DocumentLocalItemGrossTotal = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotal)
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                myAcSupInvoiceM.DocumentItemGSTSystemAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemGSTSystemAmount)
                myAcSupInvoiceM.DocumentItemLocalGSTSystemAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGSTSystemAmount)

                myAcSupInvoiceM.DocumentDiscountGSTPercent = 0
                myAcSupInvoiceM.DocumentDiscountGSTAmount = 0
                myAcSupInvoiceM.DocumentLocalDiscountGSTAmount = 0
                myAcSupInvoiceM.DocumentDiscountAmountWithGST = 0
                myAcSupInvoiceM.DocumentDiscountAmountWithoutGST = 0
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithGST = 0
                myAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST = 0
                myAcSupInvoiceM.DocumentTotalGSTAmount = 0
                myAcSupInvoiceM.DocumentTotalLocalGSTAmount = 0
                myAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C = 0
                myAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C = 0

                myAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0 '  Number
                myAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0 '  Number 
                myAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails = String.Empty '  String
                myAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0 '  Number 

                ' The e-invoice totals come from the sums above. For the example, excluding tax is
                ' 28 minus a document discount of 0, including tax is 28 plus 1.68, which gives
                ' 29.68, and the payable amount is the final amount of 29.68.
                myAcSupInvoiceM.EInvoiceTotalDiscountValue = myAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST
                myAcSupInvoiceM.EInvoiceTotalFeeChargeAmount = 0 '  Number
                myAcSupInvoiceM.EInvoiceRoundingAmount = 0 '  Number
                myAcSupInvoiceM.EInvoiceTotalTaxAmount = myAcSupInvoiceM.DocumentItemGSTAmount
                myAcSupInvoiceM.EInvoiceTotalNetAmount = myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST
                myAcSupInvoiceM.EInvoiceTotalExcludingTax = myAcSupInvoiceM.DocumentItemTotalPriceWithoutGST - myAcSupInvoiceM.DocumentDiscountAmount
                myAcSupInvoiceM.EInvoiceTotalIncludingTax = myAcSupInvoiceM.EInvoiceTotalExcludingTax + myAcSupInvoiceM.DocumentItemGSTAmount
                myAcSupInvoiceM.EInvoiceTotalPayableAmount = myAcSupInvoiceM.DocumentFinalAmount

                myAcSupInvoiceM.DocumentItemAdvanceCostAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemAdvanceCostAmount)
                myAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount = myAcSupInvoiceDList.Sum(Function(x) x.ItemLocalAdvanceCostAmount)

                ' The outputs are assigned only after the whole document is built. A failure
                ' partway through leaves the caller's objects unchanged.
                paramAcSupInvoiceM = myAcSupInvoiceM
                paramAcSupInvoiceD = myAcSupInvoiceDList
            Next

            ' Set only when every row was built without an exception and without the zero-rate
            ' exit.
            myMainResult = True
        Catch ex As Exception
            ' Only the message comes back. The caller wraps it in a new exception, which ends the
            ' import run.
            paramError = ex.Message
            myMainResult = False
        End Try

        Return myMainResult
    End Function

    ''' <summary>
    ''' Inserts one header row and its lines into AcSupInvoiceM and AcSupInvoiceD inside a single
    ''' transaction. Each row is built from the table schema so that a SqlCommandBuilder can
    ''' generate the INSERT statements. It returns True after the commit, or False with the
    ''' exception message. The last parameter is passed in but its contents are not read here.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupInvoiceM As AcSupInvoiceM, ByRef paramMyAcSupInvoiceD As List(Of AcSupInvoiceD), ByRef paramError As String, ByRef paramAcSupInvoiceMFromExcel As DataTable) As Boolean
        Dim myResult As Boolean = False
        Dim myAcSupInvoiceMSQL As String = String.Empty
        Dim myAcSupInvoiceDSQL As String = String.Empty

        Try

            ' Create SQL queries and data adapters
            myAcSupInvoiceMSQL = "SELECT * FROM AcSupInvoiceM WHERE 1 = 2"
            ' The condition 1 = 2 matches no rows, so Fill loads only the column schema. That
            ' schema is what NewRow and the command builder need.
            myAcSupInvoiceDSQL = "SELECT * FROM AcSupInvoiceD WHERE 1 = 2"

            ' Create SQL connection
            Using mySqlConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' The adapters open and close the connection themselves during Fill. It is opened
                ' for the Updates, which run in one transaction. The Using block disposes it.
                Dim AcSupInvoiceMSQLAdapter As New SqlClient.SqlDataAdapter(myAcSupInvoiceMSQL, mySqlConnection)
                ' The builder derives its INSERT statement from the adapter's SELECT, so every
                ' column in the table is included in the statement.
                Dim AcSupInvoiceMSQLCommandBuilder As New SqlClient.SqlCommandBuilder(AcSupInvoiceMSQLAdapter)

                Dim AcSupInvoiceDSQLAdapter As New SqlClient.SqlDataAdapter(myAcSupInvoiceDSQL, mySqlConnection)
                Dim AcSupInvoiceDSQLCommandBuilder As New SqlClient.SqlCommandBuilder(AcSupInvoiceDSQLAdapter)

                Dim AcSupInvoiceMTable As New DataTable("AcSupInvoiceM")
                ' Fill opens and closes the connection by itself, leaving the table empty but with
                ' the database column names and types.
                AcSupInvoiceMSQLAdapter.Fill(AcSupInvoiceMTable)

                Dim AcSupInvoiceDTable As New DataTable("AcSupInvoiceD")
                AcSupInvoiceDSQLAdapter.Fill(AcSupInvoiceDTable)

                ' Each column name below must exist in the table. An unknown name makes the row
                ' indexer throw, and the method returns False before anything is written.
                Dim newAcSupInvoiceMRow As DataRow = AcSupInvoiceMTable.NewRow()

                newAcSupInvoiceMRow("AcSupInvoiceMID") = paramMyAcSupInvoiceM.AcSupInvoiceMID
                newAcSupInvoiceMRow("AcSupplierID") = paramMyAcSupInvoiceM.AcSupplierID
                newAcSupInvoiceMRow("AcLocationID") = paramMyAcSupInvoiceM.AcLocationID
                newAcSupInvoiceMRow("DocumentDate") = paramMyAcSupInvoiceM.DocumentDate
                ' The stored term falls back to CASH when the header's term is empty. DoCalculate
                ' always sets CASH anyway, so imported invoices always carry that term.
                newAcSupInvoiceMRow("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupInvoiceM.AcTermID), "CASH", paramMyAcSupInvoiceM.AcTermID)
                newAcSupInvoiceMRow("SupplierDONumber") = paramMyAcSupInvoiceM.SupplierDONumber
                newAcSupInvoiceMRow("SupplierInvoiceNumber") = paramMyAcSupInvoiceM.SupplierInvoiceNumber
                newAcSupInvoiceMRow("DocumentItemGrossTotal") = paramMyAcSupInvoiceM.DocumentItemGrossTotal
                newAcSupInvoiceMRow("DocumentItemDiscountTotal") = paramMyAcSupInvoiceM.DocumentItemDiscountTotal
                newAcSupInvoiceMRow("DocumentItemTaxTotal") = paramMyAcSupInvoiceM.DocumentItemTaxTotal
                newAcSupInvoiceMRow("DocumentItemTotalPrice") = paramMyAcSupInvoiceM.DocumentItemTotalPrice
                newAcSupInvoiceMRow("DocumentDiscountType") = paramMyAcSupInvoiceM.DocumentDiscountType
                newAcSupInvoiceMRow("DocumentDiscountAmount") = paramMyAcSupInvoiceM.DocumentDiscountAmount
                newAcSupInvoiceMRow("DocumentNetAmount") = paramMyAcSupInvoiceM.DocumentNetAmount
                newAcSupInvoiceMRow("DocumentCentBalance") = paramMyAcSupInvoiceM.DocumentCentBalance
                newAcSupInvoiceMRow("DocumentFinalAmount") = paramMyAcSupInvoiceM.DocumentFinalAmount
                newAcSupInvoiceMRow("AcCurrencyID") = paramMyAcSupInvoiceM.AcCurrencyID
                newAcSupInvoiceMRow("CurrencyRate") = paramMyAcSupInvoiceM.CurrencyRate
                newAcSupInvoiceMRow("DocumentLocalItemTaxTotal") = paramMyAcSupInvoiceM.DocumentLocalItemTaxTotal
                newAcSupInvoiceMRow("DocumentLocalItemTotalPrice") = paramMyAcSupInvoiceM.DocumentLocalItemTotalPrice
                newAcSupInvoiceMRow("DocumentLocalDiscountAmount") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmount
                newAcSupInvoiceMRow("DocumentLocalNetAmount") = paramMyAcSupInvoiceM.DocumentLocalNetAmount
                newAcSupInvoiceMRow("DocumentLocalCentBalance") = paramMyAcSupInvoiceM.DocumentLocalCentBalance
                newAcSupInvoiceMRow("DocumentLocalFinalAmount") = paramMyAcSupInvoiceM.DocumentLocalFinalAmount
                newAcSupInvoiceMRow("RefDocumentNo") = paramMyAcSupInvoiceM.RefDocumentNo
                newAcSupInvoiceMRow("DocumentRemark") = paramMyAcSupInvoiceM.DocumentRemark
                newAcSupInvoiceMRow("ExtraRemark1") = paramMyAcSupInvoiceM.ExtraRemark1
                newAcSupInvoiceMRow("ExtraRemark2") = paramMyAcSupInvoiceM.ExtraRemark2
                newAcSupInvoiceMRow("ExtraRemark3") = paramMyAcSupInvoiceM.ExtraRemark3
                newAcSupInvoiceMRow("ExtraRemark4") = paramMyAcSupInvoiceM.ExtraRemark4
                newAcSupInvoiceMRow("DocumentNote") = paramMyAcSupInvoiceM.DocumentNote
                newAcSupInvoiceMRow("IsCancel") = paramMyAcSupInvoiceM.IsCancel
                newAcSupInvoiceMRow("CreateBy") = paramMyAcSupInvoiceM.CreateBy
                newAcSupInvoiceMRow("CreateDate") = paramMyAcSupInvoiceM.CreateDate
                newAcSupInvoiceMRow("EditBy") = paramMyAcSupInvoiceM.EditBy
                newAcSupInvoiceMRow("EditDate") = paramMyAcSupInvoiceM.EditDate
                newAcSupInvoiceMRow("Stamp") = paramMyAcSupInvoiceM.Stamp
                newAcSupInvoiceMRow("DocumentIsGSTSelfBilled") = paramMyAcSupInvoiceM.DocumentIsGSTSelfBilled
                newAcSupInvoiceMRow("DocumentGSTSelfBilledApprovalNumber") = paramMyAcSupInvoiceM.DocumentGSTSelfBilledApprovalNumber
                newAcSupInvoiceMRow("ImportDeclarationNumber") = paramMyAcSupInvoiceM.ImportDeclarationNumber
                newAcSupInvoiceMRow("AcCompanyID") = paramMyAcSupInvoiceM.AcCompanyID
                newAcSupInvoiceMRow("IsEnableGST") = paramMyAcSupInvoiceM.IsEnableGST
                newAcSupInvoiceMRow("DocumentItemGrossTotalWithGST") = paramMyAcSupInvoiceM.DocumentItemGrossTotalWithGST
                newAcSupInvoiceMRow("DocumentItemGrossTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentItemGrossTotalWithoutGST
                newAcSupInvoiceMRow("DocumentItemDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentItemDiscountAmountWithGST
                newAcSupInvoiceMRow("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST
                newAcSupInvoiceMRow("DocumentItemTotalPriceWithGST") = paramMyAcSupInvoiceM.DocumentItemTotalPriceWithGST
                newAcSupInvoiceMRow("DocumentItemTotalPriceWithoutGST") = paramMyAcSupInvoiceM.DocumentItemTotalPriceWithoutGST
                newAcSupInvoiceMRow("DocumentItemGSTAmount") = paramMyAcSupInvoiceM.DocumentItemGSTAmount
                newAcSupInvoiceMRow("DocumentItemLocalGSTAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAmount
                newAcSupInvoiceMRow("DocumentLocalItemGrossTotal") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotal
                newAcSupInvoiceMRow("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST
                newAcSupInvoiceMRow("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                newAcSupInvoiceMRow("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST
                newAcSupInvoiceMRow("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                newAcSupInvoiceMRow("AccountNoTrade") = paramMyAcSupInvoiceM.AccountNoTrade
                newAcSupInvoiceMRow("AcAccountDepartmentID") = paramMyAcSupInvoiceM.AcAccountDepartmentID
                newAcSupInvoiceMRow("AcAccountJobID") = paramMyAcSupInvoiceM.AcAccountJobID
                newAcSupInvoiceMRow("AccountNoDiscount") = paramMyAcSupInvoiceM.AccountNoDiscount
                newAcSupInvoiceMRow("AccountNoTax") = paramMyAcSupInvoiceM.AccountNoTax
                newAcSupInvoiceMRow("DocumentItemGSTAdjustmentAmount") = paramMyAcSupInvoiceM.DocumentItemGSTAdjustmentAmount
                newAcSupInvoiceMRow("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount
                newAcSupInvoiceMRow("DocumentItemGSTSystemAmount") = paramMyAcSupInvoiceM.DocumentItemGSTSystemAmount
                newAcSupInvoiceMRow("DocumentItemLocalGSTSystemAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTSystemAmount
                newAcSupInvoiceMRow("AcTaxIDDocumentDiscount") = paramMyAcSupInvoiceM.AcTaxIDDocumentDiscount
                newAcSupInvoiceMRow("DocumentDiscountIsGSTInclusive") = paramMyAcSupInvoiceM.DocumentDiscountIsGSTInclusive
                newAcSupInvoiceMRow("DocumentDiscountGSTPercent") = paramMyAcSupInvoiceM.DocumentDiscountGSTPercent
                newAcSupInvoiceMRow("DocumentDiscountGSTAmount") = paramMyAcSupInvoiceM.DocumentDiscountGSTAmount
                newAcSupInvoiceMRow("DocumentLocalDiscountGSTAmount") = paramMyAcSupInvoiceM.DocumentLocalDiscountGSTAmount
                newAcSupInvoiceMRow("DocumentDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentDiscountAmountWithGST
                newAcSupInvoiceMRow("DocumentDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentDiscountAmountWithoutGST
                newAcSupInvoiceMRow("DocumentLocalDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmountWithGST
                newAcSupInvoiceMRow("DocumentLocalDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST
                newAcSupInvoiceMRow("DocumentTotalGSTAmount") = paramMyAcSupInvoiceM.DocumentTotalGSTAmount
                newAcSupInvoiceMRow("DocumentTotalLocalGSTAmount") = paramMyAcSupInvoiceM.DocumentTotalLocalGSTAmount
                newAcSupInvoiceMRow("AccountNoGSTForDiscount") = paramMyAcSupInvoiceM.AccountNoGSTForDiscount
                newAcSupInvoiceMRow("IsDeferredGST") = paramMyAcSupInvoiceM.IsDeferredGST
                newAcSupInvoiceMRow("GSTDocumentDate") = paramMyAcSupInvoiceM.GSTDocumentDate
                newAcSupInvoiceMRow("AcPurchaseGroupMID") = paramMyAcSupInvoiceM.AcPurchaseGroupMID
                newAcSupInvoiceMRow("DocumentItemGSTAdjustmentAmount_SRCA_C") = paramMyAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C
                newAcSupInvoiceMRow("DocumentItemLocalGSTAdjustmentAmount_SRCA_C") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C
                newAcSupInvoiceMRow("SSTExemptionCertNumber") = paramMyAcSupInvoiceM.SSTExemptionCertNumber
                newAcSupInvoiceMRow("IsEnableSVT") = paramMyAcSupInvoiceM.IsEnableSVT
                newAcSupInvoiceMRow("IsEnableSLT") = paramMyAcSupInvoiceM.IsEnableSLT
                newAcSupInvoiceMRow("IsEnableEInvoiceMYS") = paramMyAcSupInvoiceM.IsEnableEInvoiceMYS
                newAcSupInvoiceMRow("AcEInvoiceDocumentFlowID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentFlowID
                newAcSupInvoiceMRow("AcEInvoiceDocumentStatusID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentStatusID
                newAcSupInvoiceMRow("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentOverallStatusID
                ' Nullable dates left as Nothing are written as DBNull.Value, so the insert stores
                ' SQL NULL for them. The same pattern repeats for each optional date below.
                If paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    newAcSupInvoiceMRow("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    newAcSupInvoiceMRow("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    newAcSupInvoiceMRow("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceEligibleSubmitDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceEligibleCancelDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceEligibleCancelDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateTo
                End If
                newAcSupInvoiceMRow("IsConsolidatedEInvoice") = paramMyAcSupInvoiceM.IsConsolidatedEInvoice
                newAcSupInvoiceMRow("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupInvoiceM.EInvoiceDocumentNumber_Consolidated
                newAcSupInvoiceMRow("EInvoiceRegName_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegName_Supplier
                newAcSupInvoiceMRow("EInvoiceRegName_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegName_Buyer
                newAcSupInvoiceMRow("EInvoiceRegTIN_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegTIN_Supplier
                newAcSupInvoiceMRow("EInvoiceRegNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegNumber_Supplier
                newAcSupInvoiceMRow("EInvoiceSupplierIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceSupplierIsMalaysian
                newAcSupInvoiceMRow("EInvoiceSupplierRegType") = paramMyAcSupInvoiceM.EInvoiceSupplierRegType
                newAcSupInvoiceMRow("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_NRIC
                newAcSupInvoiceMRow("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                newAcSupInvoiceMRow("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_BRN
                newAcSupInvoiceMRow("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_ARMY
                newAcSupInvoiceMRow("EInvoiceRegSSTNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegSSTNumber_Supplier
                newAcSupInvoiceMRow("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                newAcSupInvoiceMRow("EInvoiceRegEmail_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegEmail_Supplier
                newAcSupInvoiceMRow("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                newAcSupInvoiceMRow("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
                newAcSupInvoiceMRow("EInvoiceRegTIN_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegTIN_Buyer
                newAcSupInvoiceMRow("EInvoiceRegNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegNumber_Buyer
                newAcSupInvoiceMRow("EInvoiceBuyerIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceBuyerIsMalaysian
                newAcSupInvoiceMRow("EInvoiceBuyerRegType") = paramMyAcSupInvoiceM.EInvoiceBuyerRegType
                newAcSupInvoiceMRow("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_NRIC
                newAcSupInvoiceMRow("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                newAcSupInvoiceMRow("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_BRN
                newAcSupInvoiceMRow("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_ARMY
                newAcSupInvoiceMRow("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer
                newAcSupInvoiceMRow("EInvoiceRegEmail_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegEmail_Buyer
                newAcSupInvoiceMRow("EInvoiceAddressLine0_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressLine0_Supplier
                newAcSupInvoiceMRow("EInvoiceAddressLine1_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressLine1_Supplier
                newAcSupInvoiceMRow("EInvoiceAddressLine2_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressLine2_Supplier
                newAcSupInvoiceMRow("EInvoiceAddressPostalZone_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressPostalZone_Supplier
                newAcSupInvoiceMRow("EInvoiceAddressCityName_Supplier") = paramMyAcSupInvoiceM.EInvoiceAddressCityName_Supplier
                newAcSupInvoiceMRow("AcEInvoiceAddressStateID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_Supplier
                newAcSupInvoiceMRow("AcEInvoiceAddressCountryID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_Supplier
                newAcSupInvoiceMRow("EInvoiceAddressLine0_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine0_Buyer
                newAcSupInvoiceMRow("EInvoiceAddressLine1_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine1_Buyer
                newAcSupInvoiceMRow("EInvoiceAddressLine2_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine2_Buyer
                newAcSupInvoiceMRow("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressPostalZone_Buyer
                newAcSupInvoiceMRow("EInvoiceAddressCityName_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressCityName_Buyer
                newAcSupInvoiceMRow("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_Buyer
                newAcSupInvoiceMRow("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_Buyer
                newAcSupInvoiceMRow("EInvoiceRegContactNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegContactNumber_Supplier
                newAcSupInvoiceMRow("EInvoiceRegContactNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegContactNumber_Buyer
                newAcSupInvoiceMRow("EInvoiceVersion") = paramMyAcSupInvoiceM.EInvoiceVersion
                newAcSupInvoiceMRow("AcEInvoiceDocumentTypeID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentTypeID
                newAcSupInvoiceMRow("EInvoiceDocumentNumber") = paramMyAcSupInvoiceM.EInvoiceDocumentNumber
                newAcSupInvoiceMRow("EInvoiceValidationUUID_Original") = paramMyAcSupInvoiceM.EInvoiceValidationUUID_Original
                newAcSupInvoiceMRow("EInvoiceCancelReason") = paramMyAcSupInvoiceM.EInvoiceCancelReason
                newAcSupInvoiceMRow("EInvoiceDate") = paramMyAcSupInvoiceM.EInvoiceDate
                newAcSupInvoiceMRow("EInvoiceDateTime") = paramMyAcSupInvoiceM.EInvoiceDateTime
                newAcSupInvoiceMRow("EInvoiceIssuerDigitalSignature") = paramMyAcSupInvoiceM.EInvoiceIssuerDigitalSignature
                newAcSupInvoiceMRow("AcEInvoiceCurrencyID") = paramMyAcSupInvoiceM.AcEInvoiceCurrencyID
                newAcSupInvoiceMRow("EInvoiceCurrencyRate") = paramMyAcSupInvoiceM.EInvoiceCurrencyRate
                newAcSupInvoiceMRow("AcEInvoiceBillingFrequencyID") = paramMyAcSupInvoiceM.AcEInvoiceBillingFrequencyID
                If paramMyAcSupInvoiceM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceBillingPeriodStartDate") = paramMyAcSupInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcSupInvoiceM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceBillingPeriodEndDate") = paramMyAcSupInvoiceM.EInvoiceBillingPeriodEndDate
                End If
                newAcSupInvoiceMRow("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupInvoiceM.AcEInvoiceItemTaxTypeID_Document
                newAcSupInvoiceMRow("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                newAcSupInvoiceMRow("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                newAcSupInvoiceMRow("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails
                newAcSupInvoiceMRow("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                newAcSupInvoiceMRow("EInvoiceTotalExcludingTax") = paramMyAcSupInvoiceM.EInvoiceTotalExcludingTax
                newAcSupInvoiceMRow("EInvoiceTotalIncludingTax") = paramMyAcSupInvoiceM.EInvoiceTotalIncludingTax
                newAcSupInvoiceMRow("EInvoiceTotalNetAmount") = paramMyAcSupInvoiceM.EInvoiceTotalNetAmount
                newAcSupInvoiceMRow("EInvoiceTotalDiscountValue") = paramMyAcSupInvoiceM.EInvoiceTotalDiscountValue
                newAcSupInvoiceMRow("EInvoiceTotalFeeChargeAmount") = paramMyAcSupInvoiceM.EInvoiceTotalFeeChargeAmount
                newAcSupInvoiceMRow("EInvoiceTotalTaxAmount") = paramMyAcSupInvoiceM.EInvoiceTotalTaxAmount
                newAcSupInvoiceMRow("EInvoiceTotalPayableAmount") = paramMyAcSupInvoiceM.EInvoiceTotalPayableAmount
                newAcSupInvoiceMRow("EInvoiceRoundingAmount") = paramMyAcSupInvoiceM.EInvoiceRoundingAmount
                newAcSupInvoiceMRow("AcEInvoicePaymentModeID") = paramMyAcSupInvoiceM.AcEInvoicePaymentModeID
                newAcSupInvoiceMRow("EInvoiceSupplierBankAccountNumber") = paramMyAcSupInvoiceM.EInvoiceSupplierBankAccountNumber
                newAcSupInvoiceMRow("EInvoicePaymentTerms") = paramMyAcSupInvoiceM.EInvoicePaymentTerms
                newAcSupInvoiceMRow("EInvoicePrePaymentAmount") = paramMyAcSupInvoiceM.EInvoicePrePaymentAmount
                If paramMyAcSupInvoiceM.EInvoicePrePaymentDate Is Nothing Then
                    newAcSupInvoiceMRow("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoicePrePaymentDate") = paramMyAcSupInvoiceM.EInvoicePrePaymentDate
                End If
                If paramMyAcSupInvoiceM.EInvoicePrePaymentDateTime Is Nothing Then
                    newAcSupInvoiceMRow("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoicePrePaymentDateTime") = paramMyAcSupInvoiceM.EInvoicePrePaymentDateTime
                End If
                newAcSupInvoiceMRow("EInvoicePrePaymentReferenceNumber") = paramMyAcSupInvoiceM.EInvoicePrePaymentReferenceNumber
                newAcSupInvoiceMRow("EInvoiceBillReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceBillReferenceNumber
                newAcSupInvoiceMRow("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupInvoiceM.EInvoiceIsShippingRecipientApplicable
                newAcSupInvoiceMRow("EInvoiceIsBillingSameAsShipping") = paramMyAcSupInvoiceM.EInvoiceIsBillingSameAsShipping
                newAcSupInvoiceMRow("EInvoiceShippingRecipientName") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientName
                newAcSupInvoiceMRow("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine0
                newAcSupInvoiceMRow("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine1
                newAcSupInvoiceMRow("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine2
                newAcSupInvoiceMRow("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                newAcSupInvoiceMRow("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressCityName
                newAcSupInvoiceMRow("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                newAcSupInvoiceMRow("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                newAcSupInvoiceMRow("EInvoiceShippingRecipientTIN") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientTIN
                newAcSupInvoiceMRow("EInvoiceShippingRecipientRegNumber") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber
                newAcSupInvoiceMRow("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientIsMalaysian
                newAcSupInvoiceMRow("EInvoiceShippingRecipientRegType") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegType
                newAcSupInvoiceMRow("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                newAcSupInvoiceMRow("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                newAcSupInvoiceMRow("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                newAcSupInvoiceMRow("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
                newAcSupInvoiceMRow("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceCustomsFormReferenceNumber
                newAcSupInvoiceMRow("EInvoiceIncoterms") = paramMyAcSupInvoiceM.EInvoiceIncoterms
                newAcSupInvoiceMRow("EInvoiceFreeTradeAgreement") = paramMyAcSupInvoiceM.EInvoiceFreeTradeAgreement
                newAcSupInvoiceMRow("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                newAcSupInvoiceMRow("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                newAcSupInvoiceMRow("EInvoiceAdditionalDiscountAmount") = paramMyAcSupInvoiceM.EInvoiceAdditionalDiscountAmount
                newAcSupInvoiceMRow("EInvoiceAdditionalFeeAmount") = paramMyAcSupInvoiceM.EInvoiceAdditionalFeeAmount
                newAcSupInvoiceMRow("EInvoiceOtherChargesIsEnabled") = paramMyAcSupInvoiceM.EInvoiceOtherChargesIsEnabled
                newAcSupInvoiceMRow("EInvoiceOtherChargesAmount") = paramMyAcSupInvoiceM.EInvoiceOtherChargesAmount
                newAcSupInvoiceMRow("EInvoiceOtherChargesReason") = paramMyAcSupInvoiceM.EInvoiceOtherChargesReason
                newAcSupInvoiceMRow("EInvoiceSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceSubmissionUUID
                newAcSupInvoiceMRow("EInvoiceValidationUUID") = paramMyAcSupInvoiceM.EInvoiceValidationUUID
                If paramMyAcSupInvoiceM.EInvoiceValidationDateTime Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceValidationDateTime") = paramMyAcSupInvoiceM.EInvoiceValidationDateTime
                End If
                If paramMyAcSupInvoiceM.EInvoiceValidationDate Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceValidationDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceValidationDate") = paramMyAcSupInvoiceM.EInvoiceValidationDate
                End If
                newAcSupInvoiceMRow("EInvoiceValidationLink") = paramMyAcSupInvoiceM.EInvoiceValidationLink
                newAcSupInvoiceMRow("EInvoiceSubmissionDocumentUUID") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentUUID
                newAcSupInvoiceMRow("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                newAcSupInvoiceMRow("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentIsRejected
                newAcSupInvoiceMRow("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                newAcSupInvoiceMRow("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                newAcSupInvoiceMRow("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                newAcSupInvoiceMRow("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcSupInvoiceM.EInvoiceSubmissionRequestDate Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceSubmissionRequestDate") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestDate
                End If
                newAcSupInvoiceMRow("EInvoiceSubmissionRequestBy") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestBy
                newAcSupInvoiceMRow("EInvoiceSubmissionRequestBody") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestBody
                If paramMyAcSupInvoiceM.EInvoiceSubmissionResponseDate Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceSubmissionResponseDate") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseDate
                End If
                newAcSupInvoiceMRow("EInvoiceSubmissionResponseBy") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseBy
                newAcSupInvoiceMRow("EInvoiceSubmissionResponseBody") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseBody
                newAcSupInvoiceMRow("EInvoiceSubmissionResponseIsError") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseIsError
                newAcSupInvoiceMRow("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                newAcSupInvoiceMRow("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorCode
                newAcSupInvoiceMRow("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorMessage
                newAcSupInvoiceMRow("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorTarget
                newAcSupInvoiceMRow("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionRequestDate") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                newAcSupInvoiceMRow("EInvoiceGetSubmissionRequestBy") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestBy
                newAcSupInvoiceMRow("EInvoiceGetSubmissionRequestBody") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestBody
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionResponseDate") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                newAcSupInvoiceMRow("EInvoiceGetSubmissionResponseBy") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseBy
                newAcSupInvoiceMRow("EInvoiceGetSubmissionResponseBody") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseBody
                newAcSupInvoiceMRow("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseIsError
                newAcSupInvoiceMRow("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                newAcSupInvoiceMRow("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                newAcSupInvoiceMRow("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                newAcSupInvoiceMRow("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                newAcSupInvoiceMRow("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                newAcSupInvoiceMRow("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcSupInvoiceM.EInvoiceCancelRequestDate Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceCancelRequestDate") = paramMyAcSupInvoiceM.EInvoiceCancelRequestDate
                End If
                newAcSupInvoiceMRow("EInvoiceCancelRequestBy") = paramMyAcSupInvoiceM.EInvoiceCancelRequestBy
                newAcSupInvoiceMRow("EInvoiceCancelRequestBody") = paramMyAcSupInvoiceM.EInvoiceCancelRequestBody
                If paramMyAcSupInvoiceM.EInvoiceCancelResponseDate Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceCancelResponseDate") = paramMyAcSupInvoiceM.EInvoiceCancelResponseDate
                End If
                newAcSupInvoiceMRow("EInvoiceCancelResponseBy") = paramMyAcSupInvoiceM.EInvoiceCancelResponseBy
                newAcSupInvoiceMRow("EInvoiceCancelResponseBody") = paramMyAcSupInvoiceM.EInvoiceCancelResponseBody
                newAcSupInvoiceMRow("EInvoiceCancelResponseIsError") = paramMyAcSupInvoiceM.EInvoiceCancelResponseIsError
                newAcSupInvoiceMRow("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                newAcSupInvoiceMRow("EInvoiceCancelResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorCode
                newAcSupInvoiceMRow("EInvoiceCancelResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorMessage
                newAcSupInvoiceMRow("EInvoiceCancelResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorTarget
                newAcSupInvoiceMRow("EInvoiceCancelResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorDetails
                newAcSupInvoiceMRow("EInvoiceProcessStamp") = paramMyAcSupInvoiceM.EInvoiceProcessStamp
                newAcSupInvoiceMRow("EInvoiceProcessName") = paramMyAcSupInvoiceM.EInvoiceProcessName
                newAcSupInvoiceMRow("EInvoiceProcessBy") = paramMyAcSupInvoiceM.EInvoiceProcessBy
                If paramMyAcSupInvoiceM.EInvoiceProcessStartDate Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceProcessStartDate") = paramMyAcSupInvoiceM.EInvoiceProcessStartDate
                End If
                If paramMyAcSupInvoiceM.EInvoiceProcessEndDate Is Nothing Then
                    newAcSupInvoiceMRow("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    newAcSupInvoiceMRow("EInvoiceProcessEndDate") = paramMyAcSupInvoiceM.EInvoiceProcessEndDate
                End If
                newAcSupInvoiceMRow("EInvoiceProcessLog") = paramMyAcSupInvoiceM.EInvoiceProcessLog
                newAcSupInvoiceMRow("EInvoiceSEPSelfServiceUrl") = paramMyAcSupInvoiceM.EInvoiceSEPSelfServiceUrl
                newAcSupInvoiceMRow("EInvoiceMatchType") = paramMyAcSupInvoiceM.EInvoiceMatchType
                newAcSupInvoiceMRow("EInvoiceMatchDocumentNo") = paramMyAcSupInvoiceM.EInvoiceMatchDocumentNo
                newAcSupInvoiceMRow("EInvoiceMatchReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceMatchReferenceNumber
                newAcSupInvoiceMRow("DocumentItemAdvanceCostAmount") = paramMyAcSupInvoiceM.DocumentItemAdvanceCostAmount
                newAcSupInvoiceMRow("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount
                newAcSupInvoiceMRow("AdvanceCostCalculationMethod") = paramMyAcSupInvoiceM.AdvanceCostCalculationMethod
                ' Adding the row marks it as Added, which is the state the adapter's Update turns
                ' into an INSERT.
                AcSupInvoiceMTable.Rows.Add(newAcSupInvoiceMRow)

                ' One detail row is added per built line, in the order DoCalculate produced them.
                For Each myAcSupInvoiceD As AcSupInvoiceD In paramMyAcSupInvoiceD
                    Dim newAcSupInvoiceDRow As DataRow = AcSupInvoiceDTable.NewRow()

                    newAcSupInvoiceDRow("AcSupInvoiceDID") = myAcSupInvoiceD.AcSupInvoiceDID
                    newAcSupInvoiceDRow("AcSupInvoiceMID") = myAcSupInvoiceD.AcSupInvoiceMID
                    newAcSupInvoiceDRow("ItemNo") = myAcSupInvoiceD.ItemNo
                    newAcSupInvoiceDRow("ItemDisplaySeq") = myAcSupInvoiceD.ItemDisplaySeq
                    newAcSupInvoiceDRow("AcCompanyID") = myAcSupInvoiceD.AcCompanyID
                    newAcSupInvoiceDRow("AcStockID") = myAcSupInvoiceD.AcStockID
                    newAcSupInvoiceDRow("AcStockUOMID") = myAcSupInvoiceD.AcStockUOMID
                    newAcSupInvoiceDRow("ItemUnitPrice") = myAcSupInvoiceD.ItemUnitPrice
                    newAcSupInvoiceDRow("ItemQuantity") = myAcSupInvoiceD.ItemQuantity
                    newAcSupInvoiceDRow("ItemGrossTotal") = myAcSupInvoiceD.ItemGrossTotal
                    ' Reference values that may be Nothing are written as DBNull, so a missing
                    ' value is stored as NULL.
                    newAcSupInvoiceDRow("ItemDiscountType") = If(myAcSupInvoiceD.ItemDiscountType Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.ItemDiscountType, Object))
                    newAcSupInvoiceDRow("ItemDiscountAmount") = myAcSupInvoiceD.ItemDiscountAmount
                    newAcSupInvoiceDRow("ItemTaxInput") = myAcSupInvoiceD.ItemTaxInput
                    newAcSupInvoiceDRow("ItemTaxAmount") = myAcSupInvoiceD.ItemTaxAmount
                    newAcSupInvoiceDRow("ItemTotalPrice") = myAcSupInvoiceD.ItemTotalPrice
                    newAcSupInvoiceDRow("ItemCurrencyRate") = myAcSupInvoiceD.ItemCurrencyRate
                    newAcSupInvoiceDRow("ItemLocalGrossTotal") = myAcSupInvoiceD.ItemLocalGrossTotal
                    newAcSupInvoiceDRow("ItemLocalDiscountAmount") = myAcSupInvoiceD.ItemLocalDiscountAmount
                    newAcSupInvoiceDRow("ItemLocalTaxAmount") = myAcSupInvoiceD.ItemLocalTaxAmount
                    newAcSupInvoiceDRow("ItemLocalTotalPrice") = myAcSupInvoiceD.ItemLocalTotalPrice
                    newAcSupInvoiceDRow("ItemRemark1") = If(myAcSupInvoiceD.ItemRemark1 Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.ItemRemark1, Object))
                    newAcSupInvoiceDRow("ItemRemark2") = If(myAcSupInvoiceD.ItemRemark2 Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.ItemRemark2, Object))
                    newAcSupInvoiceDRow("MatchIsActive") = myAcSupInvoiceD.MatchIsActive
                    newAcSupInvoiceDRow("MatchType") = If(myAcSupInvoiceD.MatchType Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.MatchType, Object))
                    newAcSupInvoiceDRow("MatchDocumentNo") = If(myAcSupInvoiceD.MatchDocumentNo Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.MatchDocumentNo, Object))
                    newAcSupInvoiceDRow("MatchItemNo") = myAcSupInvoiceD.MatchItemNo
                    newAcSupInvoiceDRow("SupplierSKU") = myAcSupInvoiceD.SupplierSKU
                    newAcSupInvoiceDRow("CreateBy") = If(myAcSupInvoiceD.CreateBy Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.CreateBy, Object))
                    newAcSupInvoiceDRow("CreateDate") = If(myAcSupInvoiceD.CreateDate Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.CreateDate, Object))
                    newAcSupInvoiceDRow("EditBy") = If(myAcSupInvoiceD.EditBy Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.EditBy, Object))
                    newAcSupInvoiceDRow("EditDate") = If(myAcSupInvoiceD.EditDate Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.EditDate, Object))
                    newAcSupInvoiceDRow("Stamp") = myAcSupInvoiceD.Stamp
                    newAcSupInvoiceDRow("AcLocationID") = myAcSupInvoiceD.AcLocationID
                    newAcSupInvoiceDRow("AcTaxID") = If(myAcSupInvoiceD.AcTaxID Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.AcTaxID, Object))
                    newAcSupInvoiceDRow("ItemIsGSTInclusive") = myAcSupInvoiceD.ItemIsGSTInclusive
                    newAcSupInvoiceDRow("ItemIsCapitalGoods") = myAcSupInvoiceD.ItemIsCapitalGoods
                    newAcSupInvoiceDRow("ItemGSTPercent") = myAcSupInvoiceD.ItemGSTPercent
                    newAcSupInvoiceDRow("ItemUnitPriceInput") = myAcSupInvoiceD.ItemUnitPriceInput
                    newAcSupInvoiceDRow("ItemUnitPriceWithGST") = myAcSupInvoiceD.ItemUnitPriceWithGST
                    newAcSupInvoiceDRow("ItemUnitPriceWithoutGST") = myAcSupInvoiceD.ItemUnitPriceWithoutGST
                    newAcSupInvoiceDRow("ItemGrossTotalWithGST") = myAcSupInvoiceD.ItemGrossTotalWithGST
                    newAcSupInvoiceDRow("ItemGrossTotalWithoutGST") = myAcSupInvoiceD.ItemGrossTotalWithoutGST
                    newAcSupInvoiceDRow("ItemDiscountAmountWithGST") = myAcSupInvoiceD.ItemDiscountAmountWithGST
                    newAcSupInvoiceDRow("ItemDiscountAmountWithoutGST") = myAcSupInvoiceD.ItemDiscountAmountWithoutGST
                    newAcSupInvoiceDRow("ItemTotalPriceWithGST") = myAcSupInvoiceD.ItemTotalPriceWithGST
                    newAcSupInvoiceDRow("ItemTotalPriceWithoutGST") = myAcSupInvoiceD.ItemTotalPriceWithoutGST
                    newAcSupInvoiceDRow("ItemGSTAmount") = myAcSupInvoiceD.ItemGSTAmount
                    newAcSupInvoiceDRow("ItemLocalGSTAmount") = myAcSupInvoiceD.ItemLocalGSTAmount
                    newAcSupInvoiceDRow("ItemLocalGrossTotalWithGST") = myAcSupInvoiceD.ItemLocalGrossTotalWithGST
                    newAcSupInvoiceDRow("ItemLocalGrossTotalWithoutGST") = myAcSupInvoiceD.ItemLocalGrossTotalWithoutGST
                    newAcSupInvoiceDRow("ItemLocalDiscountAmountWithGST") = myAcSupInvoiceD.ItemLocalDiscountAmountWithGST
                    newAcSupInvoiceDRow("ItemLocalDiscountAmountWithoutGST") = myAcSupInvoiceD.ItemLocalDiscountAmountWithoutGST
                    newAcSupInvoiceDRow("ItemLocalTotalPriceWithGST") = myAcSupInvoiceD.ItemLocalTotalPriceWithGST
                    newAcSupInvoiceDRow("ItemLocalTotalPriceWithoutGST") = myAcSupInvoiceD.ItemLocalTotalPriceWithoutGST
                    newAcSupInvoiceDRow("AccountNoItem") = myAcSupInvoiceD.AccountNoItem
                    newAcSupInvoiceDRow("AccountNoGST") = myAcSupInvoiceD.AccountNoGST
                    newAcSupInvoiceDRow("AcAccountDepartmentID") = myAcSupInvoiceD.AcAccountDepartmentID
                    newAcSupInvoiceDRow("AcAccountJobID") = myAcSupInvoiceD.AcAccountJobID
                    newAcSupInvoiceDRow("ItemGSTAdjustmentAmount") = myAcSupInvoiceD.ItemGSTAdjustmentAmount
                    newAcSupInvoiceDRow("ItemGSTSystemAmount") = myAcSupInvoiceD.ItemGSTSystemAmount
                    newAcSupInvoiceDRow("ItemLocalGSTAdjustmentAmount") = myAcSupInvoiceD.ItemLocalGSTAdjustmentAmount
                    newAcSupInvoiceDRow("ItemLocalGSTSystemAmount") = myAcSupInvoiceD.ItemLocalGSTSystemAmount
                    newAcSupInvoiceDRow("AccountNoDeferredGST") = myAcSupInvoiceD.AccountNoDeferredGST
                    newAcSupInvoiceDRow("AcTaxID_SRCA_C") = myAcSupInvoiceD.AcTaxID_SRCA_C
                    newAcSupInvoiceDRow("AccountNoGST_SRCA_C") = myAcSupInvoiceD.AccountNoGST_SRCA_C
                    newAcSupInvoiceDRow("ItemGSTAdjustmentAmount_SRCA_C") = myAcSupInvoiceD.ItemGSTAdjustmentAmount_SRCA_C
                    newAcSupInvoiceDRow("ItemLocalGSTAdjustmentAmount_SRCA_C") = myAcSupInvoiceD.ItemLocalGSTAdjustmentAmount_SRCA_C
                    newAcSupInvoiceDRow("AcTariffID") = If(myAcSupInvoiceD.AcTariffID Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.AcTariffID, Object))
                    newAcSupInvoiceDRow("StockBarcode") = If(myAcSupInvoiceD.StockBarcode Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.StockBarcode, Object))
                    newAcSupInvoiceDRow("ItemRemark3") = If(myAcSupInvoiceD.ItemRemark3 Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.ItemRemark3, Object))
                    newAcSupInvoiceDRow("AcEInvoiceItemClassificationID") = If(myAcSupInvoiceD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.AcEInvoiceItemClassificationID, Object))
                    newAcSupInvoiceDRow("EInvoiceItemDescription") = myAcSupInvoiceD.EInvoiceItemDescription
                    newAcSupInvoiceDRow("EInvoiceItemUnitPrice") = myAcSupInvoiceD.EInvoiceItemUnitPrice
                    newAcSupInvoiceDRow("AcEInvoiceItemTaxTypeID") = myAcSupInvoiceD.AcEInvoiceItemTaxTypeID
                    newAcSupInvoiceDRow("EInvoiceItemTaxRate") = myAcSupInvoiceD.EInvoiceItemTaxRate
                    newAcSupInvoiceDRow("EInvoiceItemTaxAmount") = myAcSupInvoiceD.EInvoiceItemTaxAmount
                    newAcSupInvoiceDRow("EInvoiceItemTaxExemptionDetails") = If(myAcSupInvoiceD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.EInvoiceItemTaxExemptionDetails, Object))
                    newAcSupInvoiceDRow("EInvoiceItemAmountExemptedFromTax") = myAcSupInvoiceD.EInvoiceItemAmountExemptedFromTax
                    newAcSupInvoiceDRow("EInvoiceItemSubTotal") = myAcSupInvoiceD.EInvoiceItemSubTotal
                    newAcSupInvoiceDRow("EInvoiceItemTotalExcludingTax") = myAcSupInvoiceD.EInvoiceItemTotalExcludingTax
                    newAcSupInvoiceDRow("EInvoiceItemQuantity") = myAcSupInvoiceD.EInvoiceItemQuantity
                    newAcSupInvoiceDRow("EInvoiceItemMeasurement") = If(myAcSupInvoiceD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.EInvoiceItemMeasurement, Object))
                    newAcSupInvoiceDRow("EInvoiceItemDiscountRate") = myAcSupInvoiceD.EInvoiceItemDiscountRate
                    newAcSupInvoiceDRow("EInvoiceItemDiscountAmount") = myAcSupInvoiceD.EInvoiceItemDiscountAmount
                    newAcSupInvoiceDRow("EInvoiceItemFeeChargeRate") = myAcSupInvoiceD.EInvoiceItemFeeChargeRate
                    newAcSupInvoiceDRow("EInvoiceItemFeeChargeAmount") = myAcSupInvoiceD.EInvoiceItemFeeChargeAmount
                    newAcSupInvoiceDRow("EInvoiceItemProductTariffCode") = If(myAcSupInvoiceD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.EInvoiceItemProductTariffCode, Object))
                    newAcSupInvoiceDRow("AcEInvoiceItemOriginCountryID") = If(myAcSupInvoiceD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, CType(myAcSupInvoiceD.AcEInvoiceItemOriginCountryID, Object))
                    newAcSupInvoiceDRow("ItemAdvanceCostAmount") = myAcSupInvoiceD.ItemAdvanceCostAmount
                    newAcSupInvoiceDRow("ItemLocalAdvanceCostAmount") = myAcSupInvoiceD.ItemLocalAdvanceCostAmount

                    AcSupInvoiceDTable.Rows.Add(newAcSupInvoiceDRow)
                Next

                ' The insert commands are fetched explicitly so that the transaction can be
                ' attached to them before Update runs. Commands on a connection with an open
                ' transaction must be enlisted in it.
                AcSupInvoiceMSQLAdapter.InsertCommand = AcSupInvoiceMSQLCommandBuilder.GetInsertCommand()
                AcSupInvoiceDSQLAdapter.InsertCommand = AcSupInvoiceDSQLCommandBuilder.GetInsertCommand()
                ' The connection is opened here, so both Updates share this single open connection
                ' and its transaction.
                mySqlConnection.Open()
                Using myTrans As SqlClient.SqlTransaction = mySqlConnection.BeginTransaction()
                    AcSupInvoiceMSQLAdapter.InsertCommand.Transaction = myTrans
                    AcSupInvoiceDSQLAdapter.InsertCommand.Transaction = myTrans
                    ' The header is inserted before its lines. Both inserts are in the same
                    ' transaction, so they are committed together or not at all.
                    AcSupInvoiceMSQLAdapter.Update(AcSupInvoiceMTable)
                    AcSupInvoiceDSQLAdapter.Update(AcSupInvoiceDTable)
                    ' If either Update throws, Commit is never reached, and disposing the
                    ' transaction rolls back whatever was inserted.
                    myTrans.Commit()
                End Using
            End Using

            ' Set only after the commit and after both Using blocks have closed the connection.
            myResult = True
        Catch ex As Exception
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Runs the posting stored procedure for one saved invoice, identified by its AcSupInvoiceMID.
    ''' It returns True when the call completes, or False with the exception message.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcSupInvoiceM As AcSupInvoiceM, ByRef paramError As String) As Boolean
        Dim myMainResult As Boolean = False

        Try
            ' A new connection is used, so posting runs outside the insert transaction and sees
            ' only data that has already been committed.
            Using myMainConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                myMainConn.Open()

                ' The procedure is called through an EXEC text command with a single named
                ' parameter.
                Dim sqlCmd As New SqlClient.SqlCommand("EXEC pfPostSupInvoiceEInvoice @AcSupInvoiceMID", myMainConn)
                sqlCmd.CommandType = CommandType.Text
                ' The timeout is 10 times 60, which is 600 seconds, to give the posting procedure
                ' up to ten minutes before the call fails.
                sqlCmd.CommandTimeout = 10 * 60

                ' The invoice key passed here is the spreadsheet's document number saved by
                ' DoSaveToDatabase.
                sqlCmd.Parameters.AddWithValue("AcSupInvoiceMID", paramMyAcSupInvoiceM.AcSupInvoiceMID)
                sqlCmd.ExecuteNonQuery()

                myMainConn.Close()
            End Using

            myMainResult = True
        Catch ex As Exception
            ' A timeout or a database error ends up here. The caller turns it into an exception
            ' that stops the run, while the inserted document stays saved.
            paramError = ex.Message
            myMainResult = False
        End Try

        Return myMainResult
    End Function

    ''' <summary>
    ''' Adds the 14 header names that every sheet must contain. Supplier Name, Document Reference,
    ''' Document Remark and TaxAmt are not in the list, because DoSyncData adds them empty when they
    ''' are missing.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            .Add("Document Date")
            .Add("Document Number")
            .Add("Supplier ID")
            .Add("Currency Rate")
            ' SEQ must be present for a file to pass validation, although none of the import steps
            ' reads its values.
            .Add("SEQ")
            .Add("Stock ID")
            .Add("Item Remark 1")
            .Add("Quantity")
            .Add("UOM ID")
            .Add("Unit Price")
            .Add("Discount")
            .Add("Amount")
            .Add("Location ID")
            .Add("Classification")
        End With
    End Sub

    ''' <summary>
    ''' Checks the first table of the imported dataset against FExpectedColumnList. Each missing
    ''' name is added to the ByRef list. It returns True only when nothing is missing.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim myResult As Boolean = False
        Dim nosOfColumnMissing As Integer

        Try
            nosOfColumnMissing = 0
            For Each str As String In FExpectedColumnList
                ' IndexOf returns a negative value when no column by that name exists, so the name
                ' is counted and reported.
                If dsExcelImported.Tables(0).Columns.IndexOf(str) < 0 Then
                    nosOfColumnMissing += 1
                    paramColumnsNotFound.Add(str)
                End If
            Next

            ' For example, a sheet missing SEQ and Discount gives a count of 2, both names in the
            ' list, and a result of False.
            If nosOfColumnMissing = 0 Then
                myResult = True
            Else
                myResult = False
            End If
        Catch ex As Exception
            ' A dataset that is Nothing or has no tables throws on Tables(0) and ends up here. The
            ' result is False, and the list holds only the names recorded before the throw, which
            ' is none in that case.
            myResult = False
        End Try

        Return myResult
    End Function
End Class
