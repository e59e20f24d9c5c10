Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports ValbeRo.EldeNix.DynaMod.Models

''' <summary>
''' Import task for supplier debit notes read from spreadsheet files in the configured import
''' folder.
''' </summary>
Public Class SmartIntegrationTaskRun_MELDARIA_IMPORT_SUP_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase


    ''' <summary>
    ''' This connection is replaced at the start of each DoSyncData run and is used for the currency
    ''' and tax lookups.
    ''' </summary>
    Dim myConnection As SqlConnection = New SqlClient.SqlConnection

    ''' <summary>
    ''' Adds nothing to the base run. The import work happens in DoSyncData.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' The list is created once with the instance and filled by DoInit_ExpectedColumnList at the
    ''' start of each DoSyncData run. IsValidExcelColumns then reads it for every file. Names are
    ''' appended and never removed in this class, so a second run on the same instance holds each
    ''' name twice. The column check still passes or fails the same way, but a missing column is
    ''' then listed once per copy in both logs.
    ''' </summary>
    Private FExpectedColumnList As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Sets the task ID that identifies this import to the base class.
    ''' </summary>
    Public Sub New()

        ' The task ID is set in the constructor, so it is in place before RunProcess or DoSyncData
        ' can be called on this instance. It is the enum member that matches this import.
        AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.MELDARIA_IMPORT_SUP_DEBIT_NOTE

    End Sub

    ''' <summary>
    ''' These fields are shared with DoCalculate. isHasError and ErrorMsg carry validation failures
    ''' that must skip a document without throwing. isMoveToError marks the current file for the
    ''' Error folder.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' ErrorMsg holds only the most recent validation message. DoCalculate overwrites it at each
    ''' failure. DoSyncData logs it, appends it to SyncErrorLog together with the document ID, and
    ''' resets it to empty, so one document's text never appears under the next document.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Unlike the other two fields, this flag is not cleared per document. It collects failures
    ''' over every document of one file and is cleared only after that file has been copied to the
    ''' Error folder. One failed document is therefore enough to send the whole file there, even
    ''' when other documents of the same file were saved and posted.
    ''' </summary>
    Private isMoveToError As Boolean = False
    ''' <summary>
    ''' Processes each matching file in name order. Each distinct document ID in a file is
    ''' validated, saved and posted unless it already exists. The file then moves to Processed, or
    ''' to Error when any of its documents failed validation.
    ''' </summary>
    Protected Overrides Sub DoSyncData()

        ' The base run happens first, before the shared error fields are reset and before any file
        ' is listed or read.
        MyBase.DoSyncData()

        ' The shared fields live on the instance, so a run that ended through the outer Catch can
        ' leave them set. For example, isMoveToError can still be True when an earlier document of
        ' a file failed validation and a later save threw. Resetting them here keeps such a
        ' leftover from sending the first file of this run to Error.
        isHasError = False
        ErrorMsg = ""

        isMoveToError = False
        Dim ProcessStartDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim iDoc As Integer = 0
        Dim sCurrentDocumentNumber As String = String.Empty

        ' The expected names must be in place before the first call to IsValidExcelColumns in the
        ' file loop. With an empty list, the check finds nothing missing and returns True for any
        ' sheet.
        DoInit_ExpectedColumnList()

        ' A new connection is made for each run from the current connection string. It is not
        ' opened here, because each adapter Fill opens and closes it.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' Company settings are loaded once and used for every document in every file of the run.
        Dim mySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' Both this client and the company settings above are created before the Try. An exception
        ' from either constructor is therefore not handled by this method's Catch, and no
        ' SyncStatus is set here. In the shown code, only EInvoiceVersion is read from the client,
        ' once per document in DoCalculate.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try

            ' The flag starts False and inside the loop is only ever set to True, never back.
            ' After the loop it alone decides between the Success and Failed status and the final
            ' label text.
            Dim bIsStopProcess As Boolean = False

            Dim myIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim iFile As Integer = 0, iTotalFiles As Integer = 0

            ' ImportPath and FileFormatFileName are inherited members. The second is used as the
            ' Directory.GetFiles search pattern, so it may hold wildcards such as "*" and "?".
            Dim sImportFilePath = ImportPath

            Dim sFileFormatFileName = FileFormatFileName
            Dim arrProcessingFileList As String()
            ' The Error and Processed folders are subfolders of the import folder itself. Each is
            ' created only when a file first needs it, so a run that finds no files leaves the
            ' import folder unchanged.
            Dim sImportErrorPath As String = System.IO.Path.Combine(sImportFilePath, "Error")
            Dim sImportProcessedPath As String = System.IO.Path.Combine(sImportFilePath, "Processed")

            ' Only the top folder is searched, so files already moved into the Error or Processed
            ' subfolders are not picked up again.
            arrProcessingFileList = Directory.GetFiles(sImportFilePath, sFileFormatFileName, SearchOption.TopDirectoryOnly)
            ' Files are processed in sorted name order, which is alphabetical, so "N10" comes
            ' before "N2".
            Array.Sort(arrProcessingFileList)
            ' With no matching files, the bar maximum is 0 and the loop body never runs.
            ' bIsStopProcess stays False, and the run ends as Success with "Process completed.". A
            ' missing import folder makes Directory.GetFiles throw instead, and the outer Catch
            ' marks the run Failed.
            iTotalFiles = arrProcessingFileList.Length
            pbarMaster.Properties.Maximum = iTotalFiles
            pbarMaster.Position = 0

            ' Each pass handles one file from start to finish: column check, document loop, then a
            ' move to Error or Processed. Files do not depend on each other except through
            ' bIsStopProcess, which carries over, and the shared error fields, which are reset per
            ' document or per file.
            For Each sFileName As String In arrProcessingFileList

                ' SyncStatus is set for each file, but the outcome of the whole run is decided
                ' after the loop by bIsStopProcess or by the outer Catch.
                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
                ' The flag is reset per file, so only a file whose own documents disagreed on date
                ' or match number stays in the import folder.
                Dim bIsSkipFile As Boolean = False

                ' iFile drives the "[n/total files]" progress text. The n0 format adds group
                ' separators, so file 1200 of 1500 shows as "1,200/1,500" in a culture that uses
                ' commas.
                iFile += 1
                iDoc += 1

                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", sFileName, iFile.ToString("n0"), iTotalFiles.ToString("n0"))

                DoAddLog(lblProgress.Text)
                ' The bar advances before the file is read, so it shows the number of files
                ' started rather than finished.
                pbarMaster.Position += 1
                ' DoEvents lets the form repaint the progress label and bar between files.
                Application.DoEvents()

                ' The builder collects the column-check message for this file only. SyncErrorLog
                ' receives the same lines and keeps them across all files of the run.
                Dim logForImportFail As New System.Text.StringBuilder()

                ' A new reader is made for each file, so nothing from the previous file remains.
                ' An exception while reading is caught only by the outer Catch. That ends the run,
                ' leaving this file and all later files in the import folder.
                Dim mySL As New SmartExcelLib
                mySL.DoImportFile(sFileName, True)
                ' Only Tables(0) of this data set is used below. Any further tables that the
                ' reader produces are ignored.
                Dim DatasetForProcessing = mySL.DatasetForProcessing
                ' IsValidExcelColumns fills this list through its ByRef parameter. The list stays
                ' empty when the data set has no first table, because that case ends the check
                ' through its Catch. The log then shows the header text with no column names under
                ' it.
                Dim mylistForColumnsNotFound As New List(Of String)
                ' Every missing column is collected, so the log names them all at once.
                If IsValidExcelColumns(DatasetForProcessing, mylistForColumnsNotFound) = False Then

                    ' A blank line separates this file's message from earlier entries. The message
                    ' and every missing name go both to the progress log and to SyncErrorLog.
                    logForImportFail.AppendLine()
                    logForImportFail.AppendLine($"Invalid File Format: {sFileName}{vbCrLf}Columns must exists for:")

                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {sFileName}{vbCrLf}Columns must exists for:")

                    For Each sColumnName In mylistForColumnsNotFound
                        logForImportFail.AppendLine($"{sColumnName}")
                        SyncErrorLog.AppendLine($"{sColumnName}")
                    Next

                    DoAddLog(logForImportFail.ToString)

                    ' The folder is created on first use. The existence check only avoids a
                    ' needless CreateDirectory call when the folder is already there.
                    If Not Directory.Exists(sImportErrorPath) Then
                        Directory.CreateDirectory(sImportErrorPath)
                    End If

                    Try
                        ' Copy with overwrite, then Delete, lets a file replace a same-named file
                        ' left in the folder by an earlier run, which File.Move would refuse. If
                        ' Delete fails, the copy stays and the original remains in the import
                        ' folder. The error is only logged and the run continues.
                        File.Copy(sFileName, Path.Combine(sImportErrorPath, Path.GetFileName(sFileName)), True)
                        File.Delete(sFileName)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {sImportErrorPath}. {ex.Message}")
                    End Try
                    ' A file without its columns fails the run but does not stop it. Continue For
                    ' skips this file's documents and the move at the bottom of the loop, which
                    ' has already happened here, and the next file is read. isMoveToError is left
                    ' untouched, because this file is already out of the import folder.
                    bIsStopProcess = True
                    Continue For
                End If

                ' --------------------------------------------
                ' Retrieve Supplier Debit Note M
                ' --------------------------------------------
                Dim sAll_AcSupDebitNoteMID = (From MARow In DatasetForProcessing.Tables(0).Rows
                                              Select row = CType(MARow, DataRow)
                                              Select row.Field(Of String)("AcSupDebitNoteMID")
                                              Distinct).ToList

                ' The list above holds each document ID once, however many sheet rows share it.
                Dim iProcessCount As Integer = 0
                ' Distinct compares the IDs as strings with ordinal, case-sensitive equality, so
                ' "DN1" and "dn1" count as two documents. Field(Of String) needs the column to
                ' hold text or DBNull. Any other column type throws, which ends the run through
                ' the outer Catch.
                Dim iTotalCount As Integer = sAll_AcSupDebitNoteMID.Count

                ' Documents are taken in the order their IDs first appear in the sheet. A document
                ' that fails validation does not stop this loop. A save, post or non-validation
                ' error does, through a Throw that leaves both loops.
                For Each sAcSupDebitNoteMID As String In sAll_AcSupDebitNoteMID
                    iProcessCount += 1

                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", sAcSupDebitNoteMID, iProcessCount.ToString("n0"), iTotalCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    ' A document ID that already exists is skipped without changes, and its file
                    ' can still move to Processed.
                    If Not SmartIntegrationLib.IsExists_AcSupDebitNoteMID(sAcSupDebitNoteMID, myDBConnection) Then

                        ' A document reaches this branch only when IsExists_AcSupDebitNoteMID
                        ' returns False for its ID. The logging, checks, save and post below all
                        ' run inside this branch.
                        DoAddLog($"Creating New Document: {sAcSupDebitNoteMID}")
                        Application.DoEvents()

                        ' The view filters the whole first table, so every sheet row with this ID
                        ' belongs to the document, wherever it sits in the sheet.
                        Dim dvMaster As DataView = New DataView(DatasetForProcessing.Tables(0))
                        Dim strFilterForMaster As String = "[AcSupDebitNoteMID] = @DocumentNumber#s"

                        Dim SCRIPTforMaster As New SymeTra(strFilterForMaster)
                        ' SetParameter hands the document ID to SymeTra separately from the filter
                        ' text. The text that GenerateScript returns is then used as the DataView
                        ' RowFilter expression.
                        SCRIPTforMaster.SetParameter("DocumentNumber", sAcSupDebitNoteMID, True)

                        ' The same filter is reused for the detail view, so the master and detail
                        ' tables both hold only this document's rows.
                        dvMaster.RowFilter = (SCRIPTforMaster.GenerateScript(False))

                        ' Only these header columns are carried into dtMaster. DoCalculate reads
                        ' the ID, date, currency columns and MatchDocumentNo from it.
                        ' DoSaveToDatabase reads the supplier e-invoice columns from the same row.
                        ' The line amounts stay in the detail view.
                        Dim iViewMaster As String() = {"AcSupDebitNoteMID", "DocumentDate", "TaxType", "MatchDocumentNo",
                "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID",
                "EInvoiceRegName_Supplier",
                "EInvoiceRegTIN_Supplier",
                "EInvoiceRegNumber_Supplier",
                "EInvoiceSupplierRegType",
                "EInvoiceRegSSTNumber_Supplier", "EInvoiceRegEmail_Supplier",
                "EInvoiceAddressLine0_Supplier", "EInvoiceAddressLine1_Supplier", "EInvoiceAddressLine2_Supplier", "EInvoiceAddressPostalZone_Supplier", "EInvoiceAddressCityName_Supplier",
                "AcEInvoiceAddressStateID_Supplier", "AcEInvoiceAddressCountryID_Supplier",
                "EInvoiceRegContactNumber_Supplier", "CurrencyCode", "CurrencyRate"
                }
                        ' Every listed column, CurrencyCode and CurrencyRate included, is in the
                        ' expected column list, so the column check has already found them.
                        Dim dtMaster As DataTable = dvMaster.ToTable(False, iViewMaster)


                        ' The three key columns must agree across all sheet rows of one document.
                        ' Any other column, such as tax type, currency, rate or the supplier
                        ' e-invoice fields, is taken from the first row of each group. Differences
                        ' in those columns between lines are silently ignored.
                        Dim query = dtMaster.AsEnumerable.GroupBy(Function(row) New With {
                                                                      Key .AcSupDebitNoteMID = row("AcSupDebitNoteMID"),
                                                                      Key .DocumentDate = row("DocumentDate"),
                                                                      Key .MatchDocumentNo = row("MatchDocumentNo")
                                                                  }).Select(Function(grp) grp.First)

                        ' dtMaster is replaced by one row per distinct key. For example, three
                        ' sheet rows with ID DN1, the same date and match number INV5 collapse
                        ' into one row. If one of them had INV6 instead, two rows would remain,
                        ' and the check below rejects the document.
                        dtMaster = query.CopyToDataTable()

                        ' More than one group means the document's lines disagree on date or
                        ' match document number, and the whole document is skipped.
                        If dtMaster.Rows.Count > 1 Then
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            DoAddLog($"Record skipped due to Duplicate AcSupDebitNoteMID within the Excel: {sAcSupDebitNoteMID}")
                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                            Application.DoEvents()

                            ' Once set, bIsStopProcess stays set for the rest of the run, and the
                            ' run ends as Failed. bIsSkipFile keeps only this file in the import
                            ' folder after its copy to Processed.
                            bIsStopProcess = True
                            bIsSkipFile = True
                        Else
                            For Each MasterRow As DataRow In dtMaster.Rows
                                ' The date is turned into text here only for the log. DoCalculate
                                ' parses the same cell again against its strict format.
                                Dim sDocumentDate As String = MasterRow("DocumentDate").ToString
                                ' These fixed values mirror the ones DoCalculate writes, so the
                                ' log shows what will be saved rather than anything read from the
                                ' sheet.
                                Dim sSupplierID As String = "SUPPLIER"
                                Dim sSalesmanID As String = "NA"
                                Dim sTermID As String = "CASH"
                                Dim sDocDescription As String = String.Empty
                                Dim sAcCustomerPOMID As String = String.Empty
                                ' The match number is logged as read, so a blank one shows blank
                                ' here even though DoCalculate saves it as "NA".
                                Dim sMatchDocumentNo As String = MasterRow("MatchDocumentNo").ToString
                                DoAddLog($"Document Date: {sDocumentDate}")
                                DoAddLog($"Supplier ID : {sSupplierID}")
                                DoAddLog($"Salesman ID : {sSalesmanID}")
                                DoAddLog($"AcTerm ID : {sTermID}")
                                DoAddLog($"Document Reference : {sDocDescription}")
                                DoAddLog($"Document Remark : {sAcCustomerPOMID}")
                                DoAddLog($"Match Document No : {sMatchDocumentNo}")
                                Application.DoEvents()

                                'Process Detail
                                Dim dvDetail As DataView = New DataView(DatasetForProcessing.Tables(0))
                                ' This is a second view over the same first table with the same
                                ' filter. It is kept separate from dvMaster, so the line columns
                                ' are projected without the grouping applied to the header.
                                dvDetail.RowFilter = (SCRIPTforMaster.GenerateScript(False))
                                ' These are the columns DoCalculate reads for each line.
                                ' ToTable(False, ...) keeps every matching sheet row, including
                                ' exact copies, so a repeated line is imported as a separate line.
                                Dim iViewDetail As String() = {"ItemRemark1", "ItemQuantity", "ItemUnitPrice", "ItemDiscountAmount",
                                                               "TaxType", "ItemTaxAmount",
                                                               "AcEInvoiceItemClassificationID", "MatchDocumentNo", "AcEInvoiceItemTaxTypeID",
                                                               "ItemGrossTotal", "ItemTotalPrice"
                                                               }
                                ' Every sheet row of the document becomes one line, in sheet
                                ' order.
                                Dim dtDetail As DataTable = dvDetail.ToTable(False, iViewDetail)

                                ' Numbering starts at 1 for each document and follows sheet order.
                                ' DoCalculate walks the same table in the same order, so the item
                                ' numbers logged here match the ItemNo values saved.
                                Dim iItem As Integer = 0
                                For Each DetailRow As DataRow In dtDetail.Rows
                                    iItem = iItem + 1

                                    ' Stock and UOM are not read from the sheet. They are logged
                                    ' empty, and they are saved empty.
                                    Dim sStockID As String = String.Empty
                                    Dim sUOMID As String = String.Empty
                                    ' ToString turns a DBNull cell into an empty string, so a
                                    ' blank remark is logged and later saved as empty text.
                                    Dim sDescription As String = DetailRow("ItemRemark1").ToString
                                    Dim oQuantity As Decimal = 0D
                                    Dim oPrice As Decimal = 0D
                                    Dim oDiscount As Decimal = 0D
                                    ' The tax code is logged as the raw cell text, before
                                    ' DoCalculate trims it and looks it up in AcTax.
                                    Dim sTaxID As String = DetailRow("TaxType").ToString
                                    Dim oTaxAmount As Decimal = 0D
                                    Dim sAcEInvoiceItemClassificationID As String = DetailRow("AcEInvoiceItemClassificationID").ToString
                                    ' A blank cell counts as 0. Non-numeric text throws here,
                                    ' before DoCalculate runs; its message is logged, and
                                    ' DoCalculate fails the document on it.
                                    Try
                                    ' The four conversions run in this order inside one Try, so
                                    ' the first bad cell stops the rest. A non-numeric tax amount
                                    ' therefore leaves quantity, price and discount logged as 0,
                                    ' even when those cells are valid.
                                    If Not String.IsNullOrEmpty(DetailRow("ItemTaxAmount").ToString) Then
                                        oTaxAmount = CDec(DetailRow("ItemTaxAmount"))
                                    End If
                                    If Not String.IsNullOrEmpty(DetailRow("ItemQuantity").ToString) Then
                                        oQuantity = CDec(DetailRow("ItemQuantity"))
                                    End If
                                    If Not String.IsNullOrEmpty(DetailRow("ItemUnitPrice").ToString) Then
                                        oPrice = CDec(DetailRow("ItemUnitPrice"))
                                    End If
                                    If Not String.IsNullOrEmpty(DetailRow("ItemDiscountAmount").ToString) Then
                                        oDiscount = CDec(DetailRow("ItemDiscountAmount"))
                                    End If
                                    Catch exLog As Exception
                                        ' Only the exception message is logged. The document still
                                        ' goes to DoCalculate, which converts the same cells again
                                        ' and reports the failure through isHasError.
                                        DoAddLog(exLog.Message)
                                    End Try

                                    ' The item log shows the values that will be saved for the
                                    ' line, with stock and UOM always empty.
                                    DoAddLog($"   Item No: {iItem.ToString}")
                                    DoAddLog($"   Stock ID: {sStockID}")
                                    DoAddLog($"   UOM ID: {sUOMID}")
                                    DoAddLog($"   Item Remark 1 : {sDescription}")
                                    ' N0 shows whole numbers only, so a quantity of 2.5 is logged
                                    ' as 3 while the full value is used.
                                    DoAddLog($"   Quantity : {oQuantity.ToString("N0")}")
                                    ' The N2 format shows amounts with two decimals and the
                                    ' current culture's separators. The full values are kept for
                                    ' the checks and the save.
                                    DoAddLog($"   Unit Price : {oPrice.ToString("N2")}")
                                    DoAddLog($"   Discount : {oDiscount.ToString("N2")}")
                                    DoAddLog($"   Tax : {sTaxID}")
                                    DoAddLog($"   TaxAmt : {oTaxAmount.ToString("N2")}")
                                    ' The classification is logged as read. DoCalculate saves it
                                    ' unchanged, without a lookup or padding.
                                    DoAddLog($"   Classification : {sAcEInvoiceItemClassificationID}")
                                    Application.DoEvents()

                                Next

                                ' =================================================================
                                ' 1. Assign Master Table
                                ' =================================================================


                                Dim myMaster As New ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteM
                                ' New, empty objects are passed into DoCalculate by reference. It
                                ' replaces them only when it reaches the end of its master-row
                                ' loop. After an early validation exit they are still these empty
                                ' objects, and the code below is not reached for them.
                                Dim myDetails As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD)
                                Dim blnSuccess As Boolean = False
                                Dim sError As String = String.Empty

                                ' dtMaster holds this document's single header row and dtDetail
                                ' holds all of its lines. The same company settings and e-invoice
                                ' client serve every document of the run.
                                blnSuccess = DoCalculate(dtMaster, dtDetail, myMaster, myDetails, mySetting, myEInvoiceApiClient, sError)
                                ' Validation failures come back through the shared fields, not
                                ' through the return value, so they are checked first. Such a
                                ' document is neither saved nor posted, and the loop goes on to
                                ' the next document in the file. The fields are cleared here
                                ' because DoCalculate only ever sets them.
                                If isHasError Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(ErrorMsg)
                                    SyncErrorLog.AppendLine($"{sAcSupDebitNoteMID}: {ErrorMsg}")
                                    bIsStopProcess = True
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                    isHasError = False
                                    ErrorMsg = ""

                                    ' Marks the whole file for the Error folder. Documents of the
                                    ' same file that pass validation are still saved and posted.
                                    isMoveToError = True

                                    ' dtMaster holds a single row at this point, so leaving this
                                    ' loop ends work on the current document only.
                                    Exit For
                                End If

                                ' A failure that is not a validation error, such as a failed
                                ' query, becomes an exception. The outer Catch then ends the whole
                                ' run. Later documents and files are not processed, and the
                                ' current file stays in the import folder. An unparsable date,
                                ' rate or amount took the isHasError path above.
                                If blnSuccess = False Then
                                    Throw New Exception(sError)
                                End If


                                ' Saving starts only after DoCalculate has returned True with
                                ' isHasError clear.
                                lblProgress.Text = $"Saving document: {sAcSupDebitNoteMID}..."
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim sError1 As String = String.Empty
                                ' dtMaster is passed as well, because the supplier e-invoice
                                ' fields are written from the sheet row there rather than from
                                ' myMaster.
                                blnSuccess = DoSaveToDatabase(myMaster, myDetails, sError1, dtMaster)

                                ' A failed save throws and ends the run in the same way as a
                                ' calculation error.
                                If blnSuccess = False Then
                                    Throw New Exception(sError1)
                                End If

                                ' The label changes only after the insert has committed, so a
                                ' document shown as "Posting" is already in the database.
                                lblProgress.Text = $"Posting document: {sAcSupDebitNoteMID}..."
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim sError2 As String = String.Empty

                                ' Posting runs only after the save has succeeded. If posting
                                ' fails, the run ends with this document already saved.
                                blnSuccess = DoPostingTransaction(myMaster, sError2)
                                If blnSuccess = False Then
                                    Throw New Exception(sError2)
                                End If

                            Next

                        End If
                    Else
                        ' An existing document is only logged. It neither marks the file for Error
                        ' nor sets bIsStopProcess, so a file made only of existing IDs moves to
                        ' Processed and leaves the run status unchanged.
                        DoAddLog($"Record skipped due to Document already exists: {sAcSupDebitNoteMID}")
                        Application.DoEvents()
                    End If

                Next
                '=========================================================================

                ' ----------------------------------------------------------
                ' Processing files (move to error or processed path)
                ' ----------------------------------------------------------
                If isMoveToError = True Then
                    If Not Directory.Exists(sImportErrorPath) Then
                        Directory.CreateDirectory(sImportErrorPath)
                    End If
                    Try
                        ' Same copy-then-delete move as above. A failure is recorded in
                        ' SyncErrorLog and does not stop the run.
                        File.Copy(sFileName, Path.Combine(sImportErrorPath, Path.GetFileName(sFileName)), True)
                        File.Delete(sFileName)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {sImportErrorPath}. {ex.Message}")
                    End Try
                    ' Cleared so the next file starts with no error mark.
                    isMoveToError = False

                Else

                    ' Processed is created on first use, like Error.
                    If Not Directory.Exists(sImportProcessedPath) Then
                        Directory.CreateDirectory(sImportProcessedPath)
                    End If
                    Try
                        ' The copy is made even when bIsSkipFile is set. A failure here goes to
                        ' the progress log and to SyncErrorLog, and fails the run.
                        File.Copy(sFileName, Path.Combine(sImportProcessedPath, Path.GetFileName(sFileName)), True)
                        ' With bIsSkipFile set, the original stays in the import folder and
                        ' will be read again on the next run.
                        If bIsSkipFile = False Then
                            File.Delete(sFileName)
                        End If
                    Catch ex As Exception
                        ' This Catch is reached if either the copy or the delete throws. If the
                        ' copy succeeded and only the delete failed, the file exists in both
                        ' folders. The original is then read again on the next run, and its
                        ' documents are skipped there as already existing.
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine($"Failed to move file to {sImportProcessedPath}. {ex.Message}")
                        ' This Failed status is confirmed by the check after the loop, because
                        ' bIsStopProcess is also set.
                        Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                        bIsStopProcess = True
                        Application.DoEvents()
                    End Try
                End If
            Next


            ' The run counts as Failed because of a file without its columns, a skipped duplicate
            ' document, a document that failed validation, a failed move to Processed or an
            ' exception.
            If bIsStopProcess = False Then

                ' This branch is reached only when no file, document or move raised a failure flag
                ' during the whole run.
                lblProgress.Text = "Process completed."
                Application.DoEvents()

                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
            Else
                ' The per-file Success status set at the top of each pass is overwritten here, so
                ' one failed file makes the whole run Failed.
                lblProgress.Text = "Process completed with errors."
                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Only the exception message is kept. The file being processed is not moved.
            lblProgress.Text = "Process completed with errors."
            ' An exception from a save, a post, a non-validation calculation error, the file
            ' reader or the file listing lands here. The appended message names neither the file
            ' nor the document. The progress lines written just before the throw, such as "Saving
            ' document", show which one was being handled.
            Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try


    End Sub

    ''' <summary>
    ''' Builds the header and lines for one document from the filtered sheet rows, and checks
    ''' currency, tax code and line totals. Validation failures set isHasError and ErrorMsg.
    ''' Exceptions set paramError. Both cases return False.
    ''' </summary>
    Private Function DoCalculate(paramSupDebitNoteM As DataTable,
                                 paramSupDebitNoteD As DataTable,
                                 ByRef paramAcSupDebitNoteM As ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteM,
                                 ByRef paramAcSupDebitNoteD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD),
                                 paramCompanySetting As SmartCompanySystemSetting,
                                 paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                 ByRef paramError As String) As Boolean

        ' blnValid stays False unless the master-row loop finishes. Every early exit and every
        ' caught exception leaves the method returning False.
        Dim blnValid As Boolean = False

        Dim mySetting As ValbeRo.SmartCompanySystemSetting = paramCompanySetting

        Try

            ' The creator name and time are fixed once per call, so the header and all of its
            ' lines carry the same CreateDate and EditDate.
            Dim sCreateBy As String = "SMART"
            Dim dCreateDate As DateTime = Now

            ' DoSyncData passes the single grouped header row, so this body runs once per call.
            ' With several rows, each pass would rebuild the objects, and only the last row's
            ' objects would be handed back.
            For Each row_ExcelData As DataRow In paramSupDebitNoteM.Rows

                Dim sCompanyID As String = AcCompanyID
                ' The document ID is taken as read, without trimming. It becomes the header key,
                ' the supplier invoice number, the e-invoice document number and each line's
                ' AcSupDebitNoteMID.
                Dim sDocNo As String = row_ExcelData("AcSupDebitNoteMID").ToString
                ' DocumentDate text must be exactly a two-digit day, a two-digit month and a
                ' four-digit year, separated by slashes. Any other text, including one with a time
                ' part, throws here. The exception fails the document, and the caller sends the
                ' file to Error.
                Dim dDocDate As DateTime = DateTime.ParseExact(row_ExcelData("DocumentDate").ToString, "dd/MM/yyyy", CultureInfo.InvariantCulture)
                ' The location comes from the company settings, not from the sheet. The same value
                ' is set on every line.
                Dim sLocationID As String = mySetting.AcLocationID

                ' Every note is saved against the fixed supplier ID "SUPPLIER" and term "CASH".
                ' The sheet identifies the real supplier only through the e-invoice supplier
                ' columns.
                Dim sSupplierID As String = "SUPPLIER"
                Dim sTermID As String = "CASH"

                ' These stay empty on this import. They are written to RefDocumentNo and
                ' DocumentRemark.
                Dim sDocDescription As String = String.Empty
                Dim sAcCustomerPOMID As String = String.Empty

                ' The currency code is saved as read, also when it is blank. Only a non-blank code
                ' is checked against AcCurrency below.
                Dim sCurrencyID As String = row_ExcelData("CurrencyCode").ToString
                ' The rate is parsed from text using the current culture. A blank or non-numeric
                ' rate throws, and the run ends the same way as for a bad date.
                Dim oRate As Decimal = CDec(row_ExcelData("CurrencyRate").ToString)


                ' The supplier invoice number and the e-invoice document number are both the
                ' sheet's document ID.
                Dim sSupplierInvoiceNumber As String = sDocNo

                ' ToString turns a DBNull cell into an empty string, which the check below
                ' replaces with "NA".
                Dim sMatchDocumentNo As String = row_ExcelData("MatchDocumentNo").ToString
                ' A blank match document number becomes "NA". This value goes into AcSupInvoiceMID
                ' and into every line's MatchDocumentNo.
                If String.IsNullOrEmpty(sMatchDocumentNo) Then
                    sMatchDocumentNo = "NA"
                End If

                ' --------------------------------------------------------------------
                ' Currency validate
                ' --------------------------------------------------------------------
                If row_ExcelData.Table.Columns.IndexOf("CurrencyCode") >= 0 AndAlso row_ExcelData("CurrencyCode").ToString <> String.Empty Then
                    ' The currency lookup runs only when the CurrencyCode column exists and is not
                    ' blank. A blank code is saved as blank.
                    Dim dtCheckCurrency As New DataTable
                    ' SymeTra combines this text with the value given through SetParameter. The
                    ' adapter runs the text that GenerateScript returns.
                    Dim checkCurrencySQL = "SELECT AcCurrencyID FROM AcCurrency WHERE AcCurrencyID=@AcCurrencyID#s"
                    Dim mySCCommand As New SymeTra(checkCurrencySQL)
                    mySCCommand.SetParameter("AcCurrencyID", row_ExcelData("CurrencyCode").ToString, True)
                    ' SqlDataAdapter.Fill opens the closed class-level connection and closes it
                    ' again, so no explicit Open is needed around these lookups.
                    Using sqlDA As New SqlClient.SqlDataAdapter(mySCCommand.GenerateScript(False), myConnection)
                        ' Only the row count is used. A matching AcCurrencyID is enough, and no
                        ' other currency data is read.
                        sqlDA.Fill(dtCheckCurrency)
                        Application.DoEvents()
                    End Using
                    ' An unknown currency stops the document before any lines are built.
                    If dtCheckCurrency.Rows.Count = 0 Then
                        isHasError = True
                        ErrorMsg = "Currency Code not found in DB, Import failed."
                        ' Exit Function leaves before any object is built. The ByRef outputs keep
                        ' the caller's empty objects, and the function returns False.
                        Exit Function
                    End If
                End If
                ' --------------------------------------------------------------------

                ' =================================================================
                ' 1. Assign Master Table
                ' =================================================================

                Dim myMaster As New ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteM
                ' myDetails collects the lines in sheet order. It goes back to the caller only
                ' after the header totals have been summed from it.
                Dim myDetails As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD)
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient


                Dim myAcSupplier As New AcSupplier(sSupplierID, myConnection)

                ' The document ID is the key of the header and is also set on every line below.
                myMaster.AcSupDebitNoteMID = sDocNo
                myMaster.AcSupplierID = sSupplierID
                myMaster.AcLocationID = sLocationID
                ' The parsed date has no time part, because ParseExact with a date-only format
                ' gives midnight.
                myMaster.DocumentDate = dDocDate
                myMaster.AcTermID = sTermID

                ' No delivery order reference comes from the sheet.
                myMaster.SupplierDONumber = String.Empty
                myMaster.SupplierInvoiceNumber = sSupplierInvoiceNumber

                ' These totals start at zero and are replaced from the line sums after the detail
                ' loop. With no lines, those sums are zero as well.
                myMaster.DocumentItemGrossTotal = 0
                myMaster.DocumentItemDiscountTotal = 0
                myMaster.DocumentItemTaxTotal = 0
                myMaster.DocumentItemTotalPrice = 0

                myMaster.DocumentDiscountType = String.Empty
                myMaster.DocumentDiscountAmount = 0

                myMaster.DocumentNetAmount = 0
                myMaster.DocumentCentBalance = 0
                myMaster.DocumentFinalAmount = 0

                ' The currency code and rate are stored as read. The rate also multiplies every
                ' local amount on the lines.
                myMaster.AcCurrencyID = sCurrencyID
                myMaster.CurrencyRate = oRate

                ' The local header totals also start at zero and are filled from line sums later.
                myMaster.DocumentLocalItemTaxTotal = 0
                myMaster.DocumentLocalItemTotalPrice = 0
                myMaster.DocumentLocalDiscountAmount = 0

                myMaster.DocumentLocalNetAmount = 0
                myMaster.DocumentLocalCentBalance = 0
                myMaster.DocumentLocalFinalAmount = 0

                ' The match number, or "NA" when blank, goes into AcSupInvoiceMID.
                myMaster.AcSupInvoiceMID = sMatchDocumentNo
                ' Reason, reference and remark are all empty on this import.
                myMaster.DocumentReason = String.Empty
                myMaster.RefDocumentNo = sDocDescription

                myMaster.DocumentRemark = sAcCustomerPOMID
                myMaster.ExtraRemark1 = String.Empty
                myMaster.ExtraRemark2 = String.Empty
                myMaster.ExtraRemark3 = String.Empty
                myMaster.ExtraRemark4 = String.Empty
                myMaster.DocumentNote = String.Empty

                ' New notes are saved as not cancelled. The create and edit fields share the same
                ' user and time, and Stamp is 0.
                myMaster.IsCancel = "N"
                myMaster.CreateBy = sCreateBy
                myMaster.CreateDate = dCreateDate
                myMaster.EditBy = sCreateBy
                myMaster.EditDate = dCreateDate
                myMaster.Stamp = 0
                myMaster.ImportDeclarationNumber = String.Empty
                ' The company comes from the task's AcCompanyID and is also set on each line.
                myMaster.AcCompanyID = sCompanyID
                ' GST is marked off for the header, yet the line WithGST fields below are still
                ' computed from the AcTax rate.
                myMaster.IsEnableGST = "N"
                ' The GST-split totals start at zero. The recalculation after the detail loop
                ' replaces them with line sums.
                myMaster.DocumentItemGrossTotalWithGST = 0
                myMaster.DocumentItemGrossTotalWithoutGST = 0
                myMaster.DocumentItemDiscountAmountWithGST = 0
                myMaster.DocumentItemDiscountAmountWithoutGST = 0

                myMaster.DocumentItemTotalPriceWithGST = 0
                myMaster.DocumentItemTotalPriceWithoutGST = 0
                myMaster.DocumentItemGSTAmount = 0
                myMaster.DocumentItemLocalGSTAmount = 0

                myMaster.DocumentLocalItemGrossTotal = 0
                myMaster.DocumentLocalItemGrossTotalWithGST = 0
                myMaster.DocumentLocalItemGrossTotalWithoutGST = 0
                myMaster.DocumentLocalItemDiscountTotalWithGST = 0
                myMaster.DocumentLocalItemDiscountTotalWithoutGST = 0

                ' The posting accounts, department and job come from the company settings.
                ' AccountNoDiscount and AccountNoTax use the settings' sales discount and sales
                ' tax accounts.
                myMaster.AccountNoTrade = mySetting.AccountNoTradeCreditorControl
                myMaster.AcAccountDepartmentID = mySetting.AcAccountDepartmentID
                myMaster.AcAccountJobID = mySetting.AcAccountJobID
                myMaster.AccountNoDiscount = mySetting.AccountNoSalesDiscount
                myMaster.AccountNoTax = mySetting.AccountNoSalesTax
                myMaster.IsDeferredGST = "N"

                ' The GST document date is the same parsed document date.
                myMaster.GSTDocumentDate = dDocDate
                ' The GST adjustment and system amounts start at zero. The lines also carry zeros,
                ' so their later sums stay zero.
                myMaster.DocumentItemGSTAdjustmentAmount = 0.0
                myMaster.DocumentItemLocalGSTAdjustmentAmount = 0.0
                myMaster.DocumentItemGSTSystemAmount = 0.0
                myMaster.DocumentItemLocalGSTSystemAmount = 0.0

                ' The purchase group is fixed to "SYSTEM" for every imported note.
                myMaster.AcPurchaseGroupMID = "SYSTEM"

                myMaster.SSTExemptionCertNumber = String.Empty
                ' SVT and SLT are flagged off on the header whatever tax codes the lines carry.
                myMaster.IsEnableSVT = "N"
                myMaster.IsEnableSLT = "N"
                '-------------------------------------------------
                If mySetting.IsEInvoiceMYSEffective(dDocDate) Then
                    ' Whether e-invoicing is enabled depends on the document date, not on the date
                    ' of the run.
                    myMaster.IsEnableEInvoiceMYS = "Y"
                Else
                    ' When the setting is not in effect for the document date, the note is saved
                    ' with e-invoicing off, while the other e-invoice fields are still filled.
                    myMaster.IsEnableEInvoiceMYS = "N"
                End If
                ' Every imported note starts in the "Open" flow state, with empty status fields.
                myMaster.AcEInvoiceDocumentFlowID = "Open"

                myMaster.AcEInvoiceDocumentStatusID = String.Empty
                myMaster.AcEInvoiceDocumentOverallStatusID = String.Empty

                ' These consolidated and eligibility dates are Nothing. DoSaveToDatabase writes
                ' each of them as DBNull.Value.
                myMaster.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myMaster.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myMaster.ConsolidatedEInvoiceScheduledSubmitDate = Nothing

                myMaster.EInvoiceEligibleSubmitDateFrom = Nothing
                myMaster.EInvoiceEligibleSubmitDateTo = Nothing
                myMaster.EInvoiceEligibleScheduledSubmitDate = Nothing
                myMaster.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myMaster.EInvoiceEligibleRequestRejectDateTo = Nothing
                myMaster.EInvoiceEligibleCancelDateFrom = Nothing
                myMaster.EInvoiceEligibleCancelDateTo = Nothing

                ' The note is not consolidated, so no consolidated document number is set.
                myMaster.IsConsolidatedEInvoice = "N"
                myMaster.EInvoiceDocumentNumber_Consolidated = Nothing

                ''For EInvoice - Company Tax Setting
                'Supplier
                myMaster.EInvoiceRegName_Supplier = mySetting.EInvoiceRegName
                'Buyer
                myMaster.EInvoiceRegName_Buyer = mySetting.EInvoiceRegName

                'Supplier
                myMaster.EInvoiceRegTIN_Supplier = mySetting.EInvoiceRegTIN
                ' Supplier and buyer are both filled from the company settings here.
                ' DoSaveToDatabase then replaces the supplier name, TIN, registration number,
                ' registration type, SST number, email, address lines, postal zone, city, state,
                ' country and contact number with the sheet's values. The supplier NRIC, passport,
                ' BRN, army numbers, tourism tax number, MSIC and business activity keep the
                ' company values.
                myMaster.EInvoiceRegNumber_Supplier = mySetting.EInvoiceRegNumber

                ' The supplier identity fields start as copies of the company's own registration
                ' data. The registration type is later replaced from the sheet. IsMalaysian and
                ' the NRIC, passport, BRN and army numbers are saved as set here.
                myMaster.EInvoiceSupplierIsMalaysian = mySetting.EInvoiceIsMalaysian
                myMaster.EInvoiceSupplierRegType = mySetting.EInvoiceRegType
                myMaster.EInvoiceSupplierRegNumber_NRIC = mySetting.EInvoiceRegNumber_NRIC
                myMaster.EInvoiceSupplierRegNumber_PASSPORT = mySetting.EInvoiceRegNumber_PASSPORT
                myMaster.EInvoiceSupplierRegNumber_BRN = mySetting.EInvoiceRegNumber_BRN
                myMaster.EInvoiceSupplierRegNumber_ARMY = mySetting.EInvoiceRegNumber_ARMY

                ' A blank company SST number is stored as "NA". The buyer side below follows the
                ' same rule.
                If Not String.IsNullOrEmpty(mySetting.EInvoiceRegSSTNumber) Then
                    myMaster.EInvoiceRegSSTNumber_Supplier = mySetting.EInvoiceRegSSTNumber
                Else
                    myMaster.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                ' The tourism tax number follows the same blank-to-"NA" rule. The sheet has no
                ' column for it, so this value is the one saved.
                If Not String.IsNullOrEmpty(mySetting.EInvoiceRegTourismTaxRegNumber) Then
                    myMaster.EInvoiceRegTourismTaxRegNumber_Supplier = mySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myMaster.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                ' The supplier email set here is replaced from the sheet at save time. MSIC and
                ' the business activity description below are kept.
                myMaster.EInvoiceRegEmail_Supplier = mySetting.EInvoiceRegEmail

                myMaster.AcEInvoiceSupplierMSICID_Supplier = mySetting.AcEInvoiceSupplierMSICID
                myMaster.EInvoiceRegBusinessActivityDescription_Supplier = mySetting.EInvoiceRegBusinessActivityDescription

                'Buyer
                myMaster.EInvoiceRegTIN_Buyer = mySetting.EInvoiceRegTIN
                ' The buyer is the company itself. Every buyer field is filled from the settings
                ' and saved as set here.
                myMaster.EInvoiceRegNumber_Buyer = mySetting.EInvoiceRegNumber

                myMaster.EInvoiceBuyerIsMalaysian = mySetting.EInvoiceIsMalaysian
                myMaster.EInvoiceBuyerRegType = mySetting.EInvoiceRegType
                myMaster.EInvoiceBuyerRegNumber_NRIC = mySetting.EInvoiceRegNumber_NRIC
                myMaster.EInvoiceBuyerRegNumber_PASSPORT = mySetting.EInvoiceRegNumber_PASSPORT
                myMaster.EInvoiceBuyerRegNumber_BRN = mySetting.EInvoiceRegNumber_BRN
                myMaster.EInvoiceBuyerRegNumber_ARMY = mySetting.EInvoiceRegNumber_ARMY

                ' The buyer SST number uses the same blank-to-"NA" rule as the supplier's, but
                ' unlike the supplier's it is not replaced later.
                If Not String.IsNullOrEmpty(mySetting.EInvoiceRegSSTNumber) Then
                    myMaster.EInvoiceRegSSTNumber_Buyer = mySetting.EInvoiceRegSSTNumber
                Else
                    myMaster.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                myMaster.EInvoiceRegEmail_Buyer = mySetting.EInvoiceRegEmail

                ''For EInvoice - Company Address Setting
                'Supplier
                myMaster.EInvoiceAddressLine0_Supplier = mySetting.EInvoiceAddressLine0
                ' The supplier address lines, postal zone, city, state and country set here hold
                ' the company address only until DoSaveToDatabase writes the sheet's supplier
                ' address in their place.
                myMaster.EInvoiceAddressLine1_Supplier = mySetting.EInvoiceAddressLine1
                myMaster.EInvoiceAddressLine2_Supplier = mySetting.EInvoiceAddressLine2
                myMaster.EInvoiceAddressPostalZone_Supplier = mySetting.EInvoiceAddressPostalZone
                myMaster.EInvoiceAddressCityName_Supplier = mySetting.EInvoiceAddressCityName
                myMaster.AcEInvoiceAddressStateID_Supplier = mySetting.AcEInvoiceAddressStateID
                myMaster.AcEInvoiceAddressCountryID_Supplier = mySetting.AcEInvoiceAddressCountryID
                'Buyer
                myMaster.EInvoiceAddressLine0_Buyer = mySetting.EInvoiceAddressLine0
                ' The buyer address is the company address and is saved unchanged.
                myMaster.EInvoiceAddressLine1_Buyer = mySetting.EInvoiceAddressLine1
                myMaster.EInvoiceAddressLine2_Buyer = mySetting.EInvoiceAddressLine2
                myMaster.EInvoiceAddressPostalZone_Buyer = mySetting.EInvoiceAddressPostalZone
                myMaster.EInvoiceAddressCityName_Buyer = mySetting.EInvoiceAddressCityName
                myMaster.AcEInvoiceAddressStateID_Buyer = mySetting.AcEInvoiceAddressStateID
                myMaster.AcEInvoiceAddressCountryID_Buyer = mySetting.AcEInvoiceAddressCountryID

                ' The supplier contact number is replaced from the sheet at save time. The buyer
                ' contact number is kept.
                myMaster.EInvoiceRegContactNumber_Supplier = mySetting.EInvoiceRegContactNumber
                myMaster.EInvoiceRegContactNumber_Buyer = mySetting.EInvoiceRegContactNumber

                ' The version comes from the API client built once for the run, so every note of
                ' the run carries the same version.
                myMaster.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion

                ' The document type code is a fixed text value for this import.
                myMaster.AcEInvoiceDocumentTypeID = "13"
                ' The e-invoice document number equals the sheet's document ID.
                myMaster.EInvoiceDocumentNumber = myMaster.AcSupDebitNoteMID
                myMaster.EInvoiceValidationUUID_Original = String.Empty

                myMaster.EInvoiceCancelReason = String.Empty
                ' EInvoiceDate is the document date with no time part.
                myMaster.EInvoiceDate = dDocDate
                ' Keeps the sheet's document date but takes the time of day from the moment of
                ' import.
                myMaster.EInvoicedatetime = New DateTime(dDocDate.Year, dDocDate.Month, dDocDate.Day, Now.Hour, Now.Minute, Now.Second)

                ' The signature is empty. Nothing on this import fills it.
                myMaster.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency and rate repeat the header currency and rate.
                myMaster.AcEInvoiceCurrencyID = sCurrencyID
                myMaster.EInvoiceCurrencyRate = oRate

                myMaster.AcEInvoiceBillingFrequencyID = String.Empty
                myMaster.EInvoiceBillingPeriodStartDate = Nothing
                myMaster.EInvoiceBillingPeriodEndDate = Nothing
                ' The document-level tax type is fixed at "06" for every note, even when its lines
                ' carry other codes such as "01" or "02".
                myMaster.AcEInvoiceItemTaxTypeID_Document = "06"
                ' The per-tax-type and exemption figures stay zero on this import. The other
                ' e-invoice totals set here are recomputed after the lines are built.
                myMaster.EInvoiceDocumentTaxAmountPerTaxType = 0.0
                myMaster.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0
                myMaster.EInvoiceDocumentTaxExemptionDetails = Nothing
                myMaster.EInvoiceDocumentAmountExemptedFromTax = 0.0
                myMaster.EInvoiceTotalExcludingTax = 0.0
                myMaster.EInvoiceTotalIncludingTax = 0.0
                myMaster.EInvoiceTotalNetAmount = 0.0
                myMaster.EInvoiceTotalDiscountValue = 0.0
                myMaster.EInvoiceTotalFeeChargeAmount = 0.0
                myMaster.EInvoiceTotalTaxAmount = 0.0
                myMaster.EInvoiceTotalPayableAmount = 0.0
                myMaster.EInvoiceRoundingAmount = 0.0

                ' Payment, prepayment and bill reference details are not taken from the sheet. The
                ' prepayment date fields among them become DBNull.Value at save time.
                myMaster.AcEInvoicePaymentModeID = String.Empty
                myMaster.EInvoiceSupplierBankAccountNumber = String.Empty
                myMaster.EInvoicePaymentTerms = String.Empty
                myMaster.EInvoicePrePaymentAmount = 0.0
                myMaster.EInvoicePrePaymentDate = Nothing
                myMaster.EInvoicePrePaymentdatetime = Nothing
                myMaster.EInvoicePrePaymentReferenceNumber = Nothing
                myMaster.EInvoiceBillReferenceNumber = Nothing

                ' There is no separate shipping recipient. Billing is marked the same as shipping,
                ' the recipient fields are empty, and the nationality flag and registration type
                ' take the fixed defaults "Y" and "BRN".
                myMaster.EInvoiceIsShippingRecipientApplicable = "N"
                myMaster.EInvoiceIsBillingSameAsShipping = "Y"
                myMaster.EInvoiceShippingRecipientName = String.Empty
                myMaster.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myMaster.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myMaster.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myMaster.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myMaster.EInvoiceShippingRecipientAddressCityName = String.Empty
                myMaster.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myMaster.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myMaster.EInvoiceShippingRecipientTIN = String.Empty
                myMaster.EInvoiceShippingRecipientRegNumber = String.Empty
                myMaster.EInvoiceShippingRecipientIsMalaysian = "Y"
                myMaster.EInvoiceShippingRecipientRegType = "BRN"
                myMaster.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myMaster.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myMaster.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myMaster.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty

                ' The customs, incoterms and trade agreement fields are empty. Additional
                ' discount, fee and other charges are zero, and other charges are off.
                myMaster.EInvoiceCustomsFormReferenceNumber = String.Empty
                myMaster.EInvoiceIncoterms = String.Empty
                myMaster.EInvoiceFreeTradeAgreement = String.Empty
                myMaster.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myMaster.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty

                myMaster.EInvoiceAdditionalDiscountAmount = 0.0
                myMaster.EInvoiceAdditionalFeeAmount = 0.0
                myMaster.EInvoiceOtherChargesIsEnabled = "N"
                myMaster.EInvoiceOtherChargesAmount = 0.0
                myMaster.EInvoiceOtherChargesReason = String.Empty

                ' The submission fields start empty, with the rejection and error flags at "N" and
                ' the request and response dates Nothing.
                myMaster.EInvoiceSubmissionUUID = String.Empty

                myMaster.EInvoiceValidationUUID = String.Empty
                myMaster.EInvoiceValidationdatetime = Nothing
                myMaster.EInvoiceValidationDate = Nothing

                myMaster.EInvoiceValidationLink = String.Empty
                myMaster.EInvoiceSubmissionDocumentUUID = String.Empty
                myMaster.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myMaster.EInvoiceSubmissionDocumentIsRejected = "N"
                myMaster.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myMaster.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myMaster.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myMaster.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myMaster.EInvoiceSubmissionRequestDate = Nothing
                myMaster.EInvoiceSubmissionRequestBy = String.Empty
                myMaster.EInvoiceSubmissionRequestBody = String.Empty
                myMaster.EInvoiceSubmissionResponseDate = Nothing
                myMaster.EInvoiceSubmissionResponseBy = String.Empty
                myMaster.EInvoiceSubmissionResponseBody = String.Empty
                myMaster.EInvoiceSubmissionResponseIsError = "N"
                myMaster.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myMaster.EInvoiceSubmissionResponseErrorCode = String.Empty
                myMaster.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myMaster.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myMaster.EInvoiceSubmissionResponseErrorDetails = String.Empty

                ' The get-submission request, response and output fields start empty or zero, with
                ' their error flag at "N".
                myMaster.EInvoiceGetSubmissionRequestDate = Nothing
                myMaster.EInvoiceGetSubmissionRequestBy = String.Empty
                myMaster.EInvoiceGetSubmissionRequestBody = String.Empty
                myMaster.EInvoiceGetSubmissionResponseDate = Nothing
                myMaster.EInvoiceGetSubmissionResponseBy = String.Empty
                myMaster.EInvoiceGetSubmissionResponseBody = Nothing
                myMaster.EInvoiceGetSubmissionResponseIsError = "N"
                myMaster.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myMaster.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myMaster.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myMaster.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myMaster.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myMaster.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myMaster.EInvoiceGetSubmissionOutputDocumentCount = 0
                myMaster.EInvoiceGetSubmissionOutputdatetimeReceived = Nothing
                myMaster.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myMaster.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myMaster.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myMaster.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myMaster.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myMaster.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myMaster.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myMaster.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myMaster.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myMaster.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myMaster.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myMaster.EInvoiceGetSubmissionOutputDocumentdatetimeIssued = Nothing
                myMaster.EInvoiceGetSubmissionOutputDocumentdatetimeReceived = Nothing
                myMaster.EInvoiceGetSubmissionOutputDocumentdatetimeValidated = Nothing
                myMaster.EInvoiceGetSubmissionOutputDocumentTotalSales = 0.0
                myMaster.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0.0
                myMaster.EInvoiceGetSubmissionOutputDocumentNetAmount = 0.0
                myMaster.EInvoiceGetSubmissionOutputDocumentTotal = 0.0
                myMaster.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myMaster.EInvoiceGetSubmissionOutputCanceldatetime = Nothing
                myMaster.EInvoiceGetSubmissionOutputRejectRequestdatetime = Nothing
                myMaster.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myMaster.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                ' The cancel request and response fields start empty, with their error flag at
                ' "N".
                myMaster.EInvoiceCancelRequestDate = Nothing
                myMaster.EInvoiceCancelRequestBy = String.Empty
                myMaster.EInvoiceCancelRequestBody = String.Empty
                myMaster.EInvoiceCancelResponseDate = Nothing
                myMaster.EInvoiceCancelResponseBy = String.Empty
                myMaster.EInvoiceCancelResponseBody = String.Empty
                myMaster.EInvoiceCancelResponseIsError = "N"
                myMaster.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myMaster.EInvoiceCancelResponseErrorCode = String.Empty
                myMaster.EInvoiceCancelResponseErrorMessage = String.Empty
                myMaster.EInvoiceCancelResponseErrorTarget = String.Empty
                myMaster.EInvoiceCancelResponseErrorDetails = String.Empty

                ' The process tracking fields start at zero or empty, with no start or end date.
                myMaster.EInvoiceProcessStamp = 0
                myMaster.EInvoiceProcessName = String.Empty
                myMaster.EInvoiceProcessBy = String.Empty
                myMaster.EInvoiceProcessStartDate = Nothing
                myMaster.EInvoiceProcessEndDate = Nothing
                myMaster.EInvoiceProcessLog = String.Empty

                myMaster.EInvoiceSEPSelfServiceUrl = String.Empty

                ' No e-invoice match is recorded. The sheet's match number goes only into
                ' AcSupInvoiceMID and the lines.
                myMaster.EInvoiceMatchType = String.Empty
                myMaster.EInvoiceMatchDocumentNo = String.Empty
                myMaster.EInvoiceMatchReferenceNumber = String.Empty
                '-------------------------------------------------


                myMaster.DocumentItemAdvanceCostAmount = 0.0
                ' Advance cost is zero here and on every line, so the summed header amounts also
                ' stay zero.
                myMaster.DocumentItemLocalAdvanceCostAmount = 0.0
                myMaster.AdvanceCostCalculationMethod = String.Empty

                ' =================================================================
                ' 2.0 Assign Detail Table
                ' =================================================================

                Dim iItem As Integer = 0

                ' One line is built per detail row, in sheet order. Any failed check leaves
                ' through Exit Function, so a document is either built with all of its lines or
                ' not at all.
                For Each row_ExcelDataDetail As DataRow In paramSupDebitNoteD.Rows


                    ' iItem restarts at 1 on each call and becomes both ItemNo and ItemDisplaySeq.
                    iItem = iItem + 1

                    ' Stock and UOM stay empty, so each line has no stock item and is described
                    ' only by ItemRemark1.
                    Dim sStockID As String = String.Empty
                    Dim sUOMID As String = String.Empty
                    Dim sDescription As String = row_ExcelDataDetail("ItemRemark1").ToString()

                    Dim oQuantity As Decimal = 0D
                    Dim oPrice As Decimal = 0D
                    Dim oDiscount As Decimal = 0D
                    Dim sTaxID As String = String.Empty
                    ' The status starts as "N" and is set again from conversionRate below.
                    Dim sGSTInclusiveStatus As String = "N"

                    ' The classification is taken as read, with no lookup and no padding.
                    Dim sAcEInvoiceItemClassificationID As String = row_ExcelDataDetail("AcEInvoiceItemClassificationID").ToString()
                    ' PadLeft(2, "0"c) pads single-digit codes, so "1" becomes "01" and "6"
                    ' becomes "06". Two-character values stay as they are, and a blank cell
                    ' becomes "00". All later comparisons, and the value saved on the line, use
                    ' this padded form.
                    Dim sItemTaxTypeID As String = row_ExcelDataDetail("AcEInvoiceItemTaxTypeID").ToString.PadLeft(2, "0"c)

                    ' GSTRate stays 0 unless an AcTax row is found, so a line with a blank TaxType
                    ' is checked and stored as untaxed.
                    Dim GSTRate As Decimal = 0D
                    Dim TaxType As String = row_ExcelDataDetail("TaxType").ToString()

                    ' conversionRate is 0 and is not changed in this method, so the check below
                    ' always sets ItemIsGSTInclusive to "N".
                    Dim conversionRate As Integer = 0

                    ''check the value of Tax Type if it is exists in the system return TaxPercent value, otherwise return error report.
                    If row_ExcelDataDetail.Table.Columns.IndexOf("TaxType") >= 0 Then
                        ' A non-blank code is looked up in AcTax. A blank one is checked only
                        ' against the item tax type.
                        If row_ExcelDataDetail("TaxType").ToString <> String.Empty Then
                            Dim dtCheckTaxPercentage As New DataTable
                            ' The CASE maps the AcTax row to the e-invoice tax type code that is
                            ' compared below. TaxPercent is read as a percentage, so 6 means 6%.
                            Dim SCCommand As New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            ' The raw cell text is sent untrimmed, while the value saved later is
                            ' trimmed.
                            SCCommand.SetParameter("AcTaxID", row_ExcelDataDetail("TaxType").ToString, True)
                            Using sqlDA As New SqlClient.SqlDataAdapter(SCCommand.GenerateScript(False), myConnection)
                                ' Fill opens and closes the class connection around the query.
                                ' Only the first returned row is used below.
                                sqlDA.Fill(dtCheckTaxPercentage)
                                Application.DoEvents()
                            End Using

                            ' No matching AcTax row is a validation failure, not an exception.
                            ' Exit Function returns False, and the caller sees isHasError before
                            ' it looks at the return value.
                            If dtCheckTaxPercentage.Rows.Count = 0 Then
                                isHasError = True
                                ErrorMsg = "Tax Type not found in DB, Import failed."
                                Exit Function
                            End If

                            ' AcTaxID is saved trimmed of surrounding spaces.
                            TaxType = row_ExcelDataDetail("TaxType").ToString.Trim
                            ' TaxPercent must convert to Decimal. A DBNull value throws
                            ' InvalidCastException, which the Catch turns into a validation
                            ' failure of this document.
                            GSTRate = CDec(dtCheckTaxPercentage.Rows(0)("TaxPercent"))

                            ' The lookup above turns AcTax.TaxType into an e-invoice code: 'SLT'
                            ' becomes '01', 'SVT' becomes '02', and anything else becomes
                            ' 'UNKNOWN'. When the code is '01' or '02', the padded
                            ' AcEInvoiceItemTaxTypeID from the sheet must equal it, otherwise the
                            ' document fails validation. An 'UNKNOWN' code accepts any sheet
                            ' value. For example, an AcTax row of type SVT with a sheet value of
                            ' "2" passes, because "2" is padded to "02".
                            If (dtCheckTaxPercentage.Rows(0)("TaxType") = "01" Or dtCheckTaxPercentage.Rows(0)("TaxType") = "02") AndAlso dtCheckTaxPercentage.Rows(0)("TaxType") <> sItemTaxTypeID Then
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If
                        Else
                            ' A line with a blank TaxType must carry the item tax type "06" once
                            ' padded. In that case GSTRate stays 0 and TaxType stays blank. The
                            ' tax check below then requires ItemTaxAmount to be within 0.01 of
                            ' zero.
                            If sItemTaxTypeID <> "06" Then
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If
                        End If
                    End If


                    ' These are the same conversions as in the logging pass, and blank cells give
                    ' 0. A non-numeric cell throws InvalidCastException or FormatException. The
                    ' Catch treats either as a validation failure, so the file goes to Error.
                    If Not String.IsNullOrEmpty(row_ExcelDataDetail("ItemQuantity").ToString) Then
                        oQuantity = CDec(row_ExcelDataDetail("ItemQuantity"))
                    End If

                    If Not String.IsNullOrEmpty(row_ExcelDataDetail("ItemUnitPrice").ToString) Then
                        oPrice = CDec(row_ExcelDataDetail("ItemUnitPrice"))
                    End If

                    If Not String.IsNullOrEmpty(row_ExcelDataDetail("ItemDiscountAmount").ToString) Then
                        oDiscount = CDec(row_ExcelDataDetail("ItemDiscountAmount"))
                    End If

                    ' With conversionRate fixed at 0, only the "N" branch runs.
                    If conversionRate = 0 Then
                        sGSTInclusiveStatus = "N"
                    Else
                        sGSTInclusiveStatus = "Y"
                    End If

                    ' The sheet tax amount becomes the line's tax once it passes the rate check
                    ' below. The rate itself never sets the saved tax.
                    Dim GSTAmount As Decimal = 0D
                    If Not String.IsNullOrEmpty(row_ExcelDataDetail("ItemTaxAmount").ToString) Then
                        GSTAmount = CDec(row_ExcelDataDetail("ItemTaxAmount"))
                    End If

                    'Check ItemGrossTotal
                    Dim ExcelItemGrossTotal As Decimal = 0D
                    ' ItemGrossTotal from the sheet is read only for the check. The stored gross
                    ' total is recomputed from price and quantity.
                    If Not String.IsNullOrEmpty(row_ExcelDataDetail("ItemGrossTotal").ToString) Then
                        ExcelItemGrossTotal = CDec(row_ExcelDataDetail("ItemGrossTotal"))
                    End If

                    ' Math.Round on Decimal rounds half to even, so 0.125 becomes 0.12. The check
                    ' fails only when the gap is more than 0.01. With price 12.50 and quantity 4,
                    ' a sheet ItemGrossTotal of 50.00 or 50.01 passes, but 50.02 fails.
                    Dim CalecuatedItemGrossTotal As Decimal = Math.Round(oPrice * oQuantity, 2)
                    If Math.Abs(CalecuatedItemGrossTotal - ExcelItemGrossTotal) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                        Exit Function
                    End If
                    'Check ItemTotalPrice
                    Dim ExcelItemTotalPrice As Decimal = 0D
                    ' Like the gross total, the sheet ItemTotalPrice is used only to check the
                    ' line and is not stored.
                    If Not String.IsNullOrEmpty(row_ExcelDataDetail("ItemTotalPrice").ToString) Then
                        ExcelItemTotalPrice = CDec(row_ExcelDataDetail("ItemTotalPrice"))
                    End If

                    ' ItemTotalPrice must be gross minus discount plus tax, within 0.01. For
                    ' example, 12.50 × 4 − 5.00 + 2.70 = 47.70.
                    Dim CalecuatedItemTotalPrice As Decimal = Math.Round((oPrice * oQuantity) - oDiscount + GSTAmount, 2)
                    If Math.Abs(CalecuatedItemTotalPrice - ExcelItemTotalPrice) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    'Check ItemTaxAmount
                    Dim CalecuatedTaxAmount As Decimal = Math.Round(((oPrice * oQuantity) - oDiscount) * GSTRate / 100, 2)
                    ' Tax is worked out on the discounted amount. For example, (12.50 × 4 − 5.00)
                    ' × 6 / 100 = 2.70, and the sheet ItemTaxAmount must be within 0.01 of that.
                    ' The order of the three checks sets which error message a row with several
                    ' wrong totals reports.
                    If Math.Abs(CalecuatedTaxAmount - GSTAmount) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                        Exit Function
                    End If

                    ' -----------------------------------------------------------------
                    ' AcSupDebitNoteD
                    ' -----------------------------------------------------------------

                    Dim myDetail As New ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD

                    ' A new GUID string is made for each line on every call, so line IDs never
                    ' come from the sheet and differ between calls.
                    myDetail.AcSupDebitNoteDID = Guid.NewGuid.ToString
                    ' Each line points to its header through the header's document ID.
                    myDetail.AcSupDebitNoteMID = myMaster.AcSupDebitNoteMID
                    myDetail.ItemNo = iItem
                    myDetail.ItemDisplaySeq = iItem
                    myDetail.AcCompanyID = sCompanyID

                    ' Empty stock and UOM are saved as empty strings, not DBNull.
                    myDetail.AcStockID = sStockID
                    myDetail.AcStockUOMID = sUOMID


                    ' Price and quantity are stored at full precision. A negative quantity or
                    ' price passes as long as the sheet totals agree with it.
                    myDetail.ItemUnitPrice = oPrice
                    myDetail.ItemQuantity = oQuantity
                    ' The gross total is stored unrounded, while the check above compared the
                    ' rounded value. For example, 3 × 0.335 = 1.005 is stored as is, although it
                    ' was compared as 1.00.
                    myDetail.ItemGrossTotal = oPrice * oQuantity

                    ' ItemDiscountType holds the text form of the discount amount, not a type
                    ' code.
                    myDetail.ItemDiscountType = CStr(oDiscount).ToString
                    ' The discount is one amount for the whole line, not per unit: a gross of
                    ' 50.00 minus a discount of 5.00 gives 45.00.
                    myDetail.ItemDiscountAmount = oDiscount

                    ' ItemTaxInput stays empty. ItemTaxAmount is the sheet tax amount that passed
                    ' the rate check.
                    myDetail.ItemTaxInput = String.Empty
                    myDetail.ItemTaxAmount = GSTAmount
                    ' ItemTotalPrice excludes tax: 50.00 − 5.00 = 45.00. Tax is added only in the
                    ' WithGST fields and in the document net amount.
                    myDetail.ItemTotalPrice = myDetail.ItemGrossTotal - myDetail.ItemDiscountAmount

                    ' Every line carries the header's currency rate, so all lines of one note
                    ' convert at the same rate.
                    myDetail.ItemCurrencyRate = oRate
                    ' Local amounts are the foreign amounts times CurrencyRate, with no rounding.
                    ' For example, a gross of 50.00 at rate 4.5 gives 225.00.
                    myDetail.ItemLocalGrossTotal = myDetail.ItemGrossTotal * myDetail.ItemCurrencyRate
                    ' The local discount, tax and total use the same unrounded multiplication. At
                    ' a rate of 4.5, a discount of 5.00 gives 22.50 and a total of 45.00 gives
                    ' 202.50.
                    myDetail.ItemLocalDiscountAmount = myDetail.ItemDiscountAmount * myDetail.ItemCurrencyRate
                    myDetail.ItemLocalTaxAmount = myDetail.ItemTaxAmount * myDetail.ItemCurrencyRate
                    myDetail.ItemLocalTotalPrice = myDetail.ItemTotalPrice * myDetail.ItemCurrencyRate

                    ' ItemRemark1 carries the sheet text in full. ItemRemark2 is empty.
                    myDetail.ItemRemark1 = sDescription
                    myDetail.ItemRemark2 = String.Empty

                    ' Matching is inactive on the line, even though MatchDocumentNo holds the
                    ' sheet value or "NA". MatchItemNo is 0.
                    myDetail.MatchIsActive = "N"
                    myDetail.MatchType = String.Empty
                    myDetail.MatchDocumentNo = sMatchDocumentNo
                    myDetail.MatchItemNo = 0
                    myDetail.SupplierSKU = String.Empty

                    ' The lines share the header's creator and timestamp.
                    myDetail.CreateBy = sCreateBy
                    myDetail.CreateDate = dCreateDate
                    myDetail.EditBy = sCreateBy
                    myDetail.EditDate = dCreateDate
                    myDetail.Stamp = 0

                    ' The line location is read from the settings again, which gives the same
                    ' value as the header's.
                    myDetail.AcLocationID = mySetting.AcLocationID
                    ' AcTaxID is the trimmed tax code, or empty when the cell was blank.
                    myDetail.AcTaxID = TaxType
                    myDetail.ItemIsGSTInclusive = sGSTInclusiveStatus
                    myDetail.ItemIsCapitalGoods = "N"
                    ' ItemGSTPercent holds the AcTax percentage, for example 6 for 6%, or 0 for an
                    ' untaxed line.
                    myDetail.ItemGSTPercent = GSTRate
                    ' The price entered equals the unit price, because prices are never
                    ' tax-inclusive on this import.
                    myDetail.ItemUnitPriceInput = myDetail.ItemUnitPrice
                    ' Each WithGST figure is the plain figure times (1 + GSTRate / 100). At 6%, a
                    ' unit price of 12.50 gives 13.25, a gross of 50.00 gives 53.00, and a
                    ' discount of 5.00 gives 5.30.
                    myDetail.ItemUnitPriceWithGST = myDetail.ItemUnitPrice + (myDetail.ItemUnitPrice * GSTRate / 100)
                    ' The WithoutGST figures equal the plain figures, since no tax is included in
                    ' the sheet prices.
                    myDetail.ItemUnitPriceWithoutGST = myDetail.ItemUnitPrice
                    myDetail.ItemGrossTotalWithGST = myDetail.ItemGrossTotal + (myDetail.ItemGrossTotal * GSTRate / 100)
                    myDetail.ItemGrossTotalWithoutGST = myDetail.ItemGrossTotal
                    myDetail.ItemDiscountAmountWithGST = myDetail.ItemDiscountAmount + (myDetail.ItemDiscountAmount * GSTRate / 100)
                    myDetail.ItemDiscountAmountWithoutGST = myDetail.ItemDiscountAmount

                    ' Like the 0.01 tolerance above, the gross minus discount, plus the sheet
                    ' tax, rounded to two places, must be within 0.01 of the sheet total. With
                    ' 45.00 + 2.70, a sheet total of 47.70 or 47.71 passes.
                    If Math.Abs(Math.Round(myDetail.ItemTotalPrice + GSTAmount, 2, MidpointRounding.AwayFromZero) - ExcelItemTotalPrice) > 0.01D Then
                        isHasError = True
                        ErrorMsg = $"The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    ' This uses the sheet tax amount, not the rate: 45.00 + 2.70 = 47.70.
                    myDetail.ItemTotalPriceWithGST = myDetail.ItemTotalPrice + GSTAmount

                    ' The total without GST equals ItemTotalPrice, and ItemGSTAmount repeats the
                    ' sheet tax amount.
                    myDetail.ItemTotalPriceWithoutGST = myDetail.ItemTotalPrice
                    myDetail.ItemGSTAmount = GSTAmount

                    ' At a rate of 4.5, a tax of 2.70 gives a local tax of 12.15.
                    myDetail.ItemLocalGSTAmount = (GSTAmount * myDetail.ItemCurrencyRate)


                    ' Each local WithGST and WithoutGST figure is its foreign figure times the
                    ' line's currency rate, with no rounding.
                    myDetail.ItemLocalGrossTotalWithGST = myDetail.ItemGrossTotalWithGST * myDetail.ItemCurrencyRate
                    myDetail.ItemLocalGrossTotalWithoutGST = myDetail.ItemGrossTotalWithoutGST * myDetail.ItemCurrencyRate
                    myDetail.ItemLocalDiscountAmountWithGST = myDetail.ItemDiscountAmountWithGST * myDetail.ItemCurrencyRate
                    myDetail.ItemLocalDiscountAmountWithoutGST = myDetail.ItemDiscountAmountWithoutGST * myDetail.ItemCurrencyRate
                    myDetail.ItemLocalTotalPriceWithGST = myDetail.ItemTotalPriceWithGST * myDetail.ItemCurrencyRate
                    myDetail.ItemLocalTotalPriceWithoutGST = myDetail.ItemTotalPriceWithoutGST * myDetail.ItemCurrencyRate

                    ' Every line posts to the same item, GST and deferred GST accounts from the
                    ' company settings. The sheet has no account columns.
                    myDetail.AccountNoItem = mySetting.AccountNoSales
                    myDetail.AccountNoGST = mySetting.AccountNoGSTOutputControl
                    myDetail.AcAccountDepartmentID = mySetting.AcAccountDepartmentID
                    myDetail.AcAccountJobID = mySetting.AcAccountJobID
                    myDetail.AccountNoDeferredGST = mySetting.AccountNoDeferredGSTInput


                    ' The GST adjustment and system amounts are zero on every line.
                    myDetail.ItemGSTAdjustmentAmount = 0.0
                    myDetail.ItemGSTSystemAmount = 0.0
                    myDetail.ItemLocalGSTAdjustmentAmount = 0.0
                    myDetail.ItemLocalGSTSystemAmount = 0.0

                    ' Tariff, barcode and the third remark are empty.
                    myDetail.AcTariffID = String.Empty
                    myDetail.StockBarcode = String.Empty
                    myDetail.ItemRemark3 = String.Empty
                    myDetail.AcEInvoiceItemClassificationID = sAcEInvoiceItemClassificationID

                    ' The e-invoice description is capped at 300 characters. ItemRemark1 itself is
                    ' saved in full.
                    If myDetail.ItemRemark1.Length <= 300 Then
                        myDetail.EInvoiceItemDescription = myDetail.ItemRemark1
                    Else
                        myDetail.EInvoiceItemDescription = myDetail.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price is the price without tax.
                    myDetail.EInvoiceItemUnitPrice = myDetail.ItemUnitPriceWithoutGST
                    ' The padded item tax type is saved, so a sheet value of "1" is stored as
                    ' "01".
                    myDetail.AcEInvoiceItemTaxTypeID = sItemTaxTypeID
                    ' EInvoiceItemTaxRate copies ItemGSTPercent, which holds the looked-up GSTRate.
                    myDetail.EInvoiceItemTaxRate = myDetail.ItemGSTPercent
                    ' The e-invoice tax amount repeats ItemGSTAmount. The exemption details are
                    ' empty and the exempted amount is zero.
                    myDetail.EInvoiceItemTaxAmount = myDetail.ItemGSTAmount
                    myDetail.EInvoiceItemTaxExemptionDetails = String.Empty
                    myDetail.EInvoiceItemAmountExemptedFromTax = 0.0

                    ' The e-invoice subtotal is the gross before discount, and the total excluding
                    ' tax is the amount after discount: 50.00 and 45.00 in the running example.
                    myDetail.EInvoiceItemSubTotal = myDetail.ItemGrossTotalWithoutGST
                    myDetail.EInvoiceItemTotalExcludingTax = myDetail.ItemTotalPriceWithoutGST
                    ' The e-invoice quantity is the full-precision quantity.
                    myDetail.EInvoiceItemQuantity = myDetail.ItemQuantity

                    'Sample: UNIT / CTN
                    'Refer TABLE 5.2 UOM Codes PDF Appendix
                    'https://preprod.myinvois.hasil.gov.my/resources/MyInvois_Data_Dictionary.pdf
                    'https://sdk.myinvois.hasil.gov.my/codes/unit-types/
                    If myDetail.AcStockUOMID.Length <= 5 Then
                        ' The measurement is capped at 5 characters. AcStockUOMID is always empty
                        ' on this import, so the measurement is empty too.
                        myDetail.EInvoiceItemMeasurement = myDetail.AcStockUOMID
                    Else
                        myDetail.EInvoiceItemMeasurement = myDetail.AcStockUOMID.Substring(0, 5)
                    End If

                    ' The discount is sent as an amount with a zero rate. The fee charge rate and
                    ' amount are zero.
                    myDetail.EInvoiceItemDiscountRate = 0
                    myDetail.EInvoiceItemDiscountAmount = myDetail.ItemDiscountAmount
                    myDetail.EInvoiceItemFeeChargeRate = 0.0
                    myDetail.EInvoiceItemFeeChargeAmount = 0.0
                    ' No tariff code or origin country is set.
                    myDetail.EInvoiceItemProductTariffCode = String.Empty
                    myDetail.AcEInvoiceItemOriginCountryID = String.Empty

                    ' The advance cost is zero on every line.
                    myDetail.ItemAdvanceCostAmount = 0.0
                    myDetail.ItemLocalAdvanceCostAmount = 0.0


                    ' Only a line that passed every check is added.
                    myDetails.Add(myDetail)

                Next

                ' -----------------------------------------------------------------
                ' Recalculate Header
                ' -----------------------------------------------------------------
                myMaster.DocumentItemGrossTotal = myDetails.Sum(Function(x) x.ItemGrossTotal)
                ' Header totals are sums over the lines built above. The document-level discount
                ' is always zero, so the net amount equals the sum of the line totals including
                ' tax.
                myMaster.DocumentItemDiscountTotal = myDetails.Sum(Function(x) x.ItemDiscountAmount)
                ' The tax total sums the sheet tax amounts kept on the lines, not figures
                ' recomputed from the rate: 2.70 + 0.60 = 3.30.
                myMaster.DocumentItemTaxTotal = myDetails.Sum(Function(x) x.ItemTaxAmount)
                ' The item total price sums the lines without tax: 45.00 + 10.00 = 55.00.
                myMaster.DocumentItemTotalPrice = myDetails.Sum(Function(x) x.ItemTotalPrice)

                ' The document-level discount is cleared again, since no sheet column supplies
                ' one.
                myMaster.DocumentDiscountType = String.Empty
                myMaster.DocumentDiscountAmount = 0

                ' DocumentNetAmount includes tax, while DocumentItemTotalPrice does not. With
                ' lines of 45.00 + 2.70 tax and 10.00 + 0.60 tax, the item total price is 55.00
                ' and the net and final amounts are 58.30.
                myMaster.DocumentNetAmount = myDetails.Sum(Function(x) x.ItemTotalPriceWithGST)
                ' The cent balance is zero, so the final amount equals the net amount.
                myMaster.DocumentCentBalance = 0
                myMaster.DocumentFinalAmount = myMaster.DocumentNetAmount

                ' The local totals sum the unrounded local line amounts. They can carry more than
                ' two decimals when the rate has several decimals.
                myMaster.DocumentLocalItemTaxTotal = myDetails.Sum(Function(x) x.ItemLocalTaxAmount)
                myMaster.DocumentLocalItemTotalPrice = myDetails.Sum(Function(x) x.ItemLocalTotalPrice)
                myMaster.DocumentLocalDiscountAmount = 0
                ' The local net amount sums the local totals with tax. At a rate of 4.5, lines of
                ' 47.70 and 10.60 give 214.65 + 47.70 = 262.35.
                myMaster.DocumentLocalNetAmount = myDetails.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                myMaster.DocumentLocalCentBalance = 0
                myMaster.DocumentLocalFinalAmount = myMaster.DocumentLocalNetAmount

                ' The WithGST and WithoutGST header figures are plain sums of the line figures
                ' with the same names.
                myMaster.DocumentItemGrossTotalWithGST = myDetails.Sum(Function(x) x.ItemGrossTotalWithGST)
                myMaster.DocumentItemGrossTotalWithoutGST = myDetails.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myMaster.DocumentItemDiscountAmountWithGST = myDetails.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myMaster.DocumentItemDiscountAmountWithoutGST = myDetails.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myMaster.DocumentItemTotalPriceWithGST = myDetails.Sum(Function(x) x.ItemTotalPriceWithGST)
                myMaster.DocumentItemTotalPriceWithoutGST = myDetails.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                myMaster.DocumentItemGSTAmount = myDetails.Sum(Function(x) x.ItemGSTAmount)
                myMaster.DocumentItemLocalGSTAmount = myDetails.Sum(Function(x) x.ItemLocalGSTAmount)

                ' The local gross and discount totals likewise sum the local line figures.
                myMaster.DocumentLocalItemGrossTotal = myDetails.Sum(Function(x) x.ItemLocalGrossTotal)
                myMaster.DocumentLocalItemGrossTotalWithGST = myDetails.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myMaster.DocumentLocalItemGrossTotalWithoutGST = myDetails.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myMaster.DocumentLocalItemDiscountTotalWithGST = myDetails.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myMaster.DocumentLocalItemDiscountTotalWithoutGST = myDetails.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                ' These stay zero, because every line carries zero adjustment and system amounts.
                myMaster.DocumentItemGSTAdjustmentAmount = myDetails.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                myMaster.DocumentItemLocalGSTAdjustmentAmount = myDetails.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)

                myMaster.DocumentItemGSTSystemAmount = myDetails.Sum(Function(x) x.ItemGSTSystemAmount)
                myMaster.DocumentItemLocalGSTSystemAmount = myDetails.Sum(Function(x) x.ItemLocalGSTSystemAmount)

                ' The exemption certificate and per-tax-type figures are cleared again.
                ' EInvoiceDocumentTaxExemptionDetails becomes an empty string here instead of
                ' Nothing.
                myMaster.SSTExemptionCertNumber = String.Empty

                myMaster.EInvoiceDocumentTaxAmountPerTaxType = 0.0
                myMaster.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0
                myMaster.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myMaster.EInvoiceDocumentAmountExemptedFromTax = 0

                ' The e-invoice discount total is the summed line discount without tax, for
                ' example 5.00 from one discounted line.
                myMaster.EInvoiceTotalDiscountValue = myMaster.DocumentItemDiscountAmountWithoutGST
                myMaster.EInvoiceTotalFeeChargeAmount = 0.0
                myMaster.EInvoiceRoundingAmount = 0.0

                ' With no document discount, the total excluding tax equals the sum of line totals
                ' without tax. The total including tax adds the summed line tax, for example 55.00
                ' + 3.30 = 58.30. The payable amount is the final amount.
                myMaster.EInvoiceTotalTaxAmount = myMaster.DocumentItemGSTAmount
                ' The net amount is the sum of the line totals without tax, 55.00 in the example.
                myMaster.EInvoiceTotalNetAmount = myMaster.DocumentItemTotalPriceWithoutGST
                myMaster.EInvoiceTotalExcludingTax = myMaster.DocumentItemTotalPriceWithoutGST - myMaster.DocumentDiscountAmount
                myMaster.EInvoiceTotalIncludingTax = myMaster.EInvoiceTotalExcludingTax + myMaster.DocumentItemGSTAmount

                ' The payable amount is the final amount including tax, 58.30 in the example.
                myMaster.EInvoiceTotalPayableAmount = myMaster.DocumentFinalAmount

                ' The advance cost sums stay zero.
                myMaster.DocumentItemAdvanceCostAmount = myDetails.Sum(Function(x) x.ItemAdvanceCostAmount)
                myMaster.DocumentItemLocalAdvanceCostAmount = myDetails.Sum(Function(x) x.ItemLocalAdvanceCostAmount)

                '-------------------------------------------------

                paramAcSupDebitNoteM = myMaster
                ' These outputs are set once for each master row. With the single row passed in,
                ' they hold that document. On an early Exit Function they keep the empty objects
                ' the caller passed in.
                paramAcSupDebitNoteD = myDetails

            Next

            ' This line is reached only after every master row and every line has passed. True
            ' therefore also means the ByRef outputs hold the newly built objects.
            blnValid = True

        Catch ex As Exception
            ' A date, rate or amount that does not convert fails the document like a failed
            ' check, so the caller sends the file to Error. Any other exception ends the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError carries the message for every caught exception. The caller reads
            ' isHasError first, so for a conversion failure the message is logged as ErrorMsg, and
            ' paramError is not thrown.
            paramError = ex.Message
            blnValid = False

        End Try

        ' The Exit Function paths above never reach this line, so they return the default False.
        DoCalculate = blnValid

    End Function

    ''' <summary>
    ''' Inserts one header row and its lines, using empty tables shaped like AcSupDebitNoteM and
    ''' AcSupDebitNoteD. Supplier e-invoice fields come from the sheet row. Returns False with
    ''' paramError set on any exception.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupDebitNoteM As ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteM,
                                      ByRef paramMyAcSupDebitNoteD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteD),
                                      ByRef paramError As String,
                                      ByRef paramAcSupDebitNoteMFromExcel As DataTable) As Boolean
        ' blnSave stays False unless both inserts commit.
        Dim blnSave As Boolean = False

        Try
            ' The WHERE 1 = 2 condition returns the table's columns and no rows. Fill then yields
            ' an empty table with the real schema, and Update has only new rows to insert.
            Dim queryMaster As String = "SELECT * FROM AcSupDebitNoteM WHERE 1 = 2"
            Dim queryDetail As String = "SELECT * FROM AcSupDebitNoteD WHERE 1 = 2"

            ' A separate connection is built from the connection string instead of using the class
            ' connection of the lookups, so the transaction below covers only these inserts. The
            ' Using block disposes the connection whether or not the inserts succeed.
            Using conn As New SqlConnection(myDBConnection.DBConnectionString)
                ' Each adapter gets its own command builder. The builders derive the insert
                ' commands from the SELECT text.
                Dim adapterMaster As New SqlClient.SqlDataAdapter(queryMaster, conn)
                ' The command builder derives the INSERT from the SELECT. Only Added rows are
                ' sent, so only the INSERT is used.
                Dim builder1 As New SqlClient.SqlCommandBuilder(adapterMaster)
                Dim adapterDetail As New SqlClient.SqlDataAdapter(queryDetail, conn)
                Dim builder2 As New SqlClient.SqlCommandBuilder(adapterDetail)
                Dim tempMaster As New DataTable("AcSupDebitNoteM")
                ' Fill opens the closed connection, reads the schema with no rows and closes it
                ' again. The connection is therefore closed when the explicit Open below runs.
                adapterMaster.Fill(tempMaster)
                Dim tempDetail As New DataTable("AcSupDebitNoteD")
                adapterDetail.Fill(tempDetail)

                ' ===============================================================================
                ' 1. Save AcSupDebitNoteM
                ' ===============================================================================
                Dim rowMaster As DataRow = tempMaster.NewRow()

                ' Every column is set by name. A column missing from the table throws
                ' ArgumentException here, and that becomes paramError.
                rowMaster("AcSupDebitNoteMID") = paramMyAcSupDebitNoteM.AcSupDebitNoteMID
                ' The header row is filled column by column from the model built in DoCalculate.
                ' DocumentDate keeps the parsed value with no time part.
                rowMaster("AcSupplierID") = paramMyAcSupDebitNoteM.AcSupplierID
                rowMaster("AcLocationID") = paramMyAcSupDebitNoteM.AcLocationID
                rowMaster("DocumentDate") = paramMyAcSupDebitNoteM.DocumentDate
                ' A blank term falls back to "CASH".
                rowMaster("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupDebitNoteM.AcTermID), "CASH", paramMyAcSupDebitNoteM.AcTermID)

                rowMaster("SupplierDONumber") = paramMyAcSupDebitNoteM.SupplierDONumber
                rowMaster("SupplierInvoiceNumber") = paramMyAcSupDebitNoteM.SupplierInvoiceNumber
                ' The header totals written here are the line sums computed at the end of
                ' DoCalculate.
                rowMaster("DocumentItemGrossTotal") = paramMyAcSupDebitNoteM.DocumentItemGrossTotal
                rowMaster("DocumentItemDiscountTotal") = paramMyAcSupDebitNoteM.DocumentItemDiscountTotal
                rowMaster("DocumentItemTaxTotal") = paramMyAcSupDebitNoteM.DocumentItemTaxTotal
                rowMaster("DocumentItemTotalPrice") = paramMyAcSupDebitNoteM.DocumentItemTotalPrice

                rowMaster("DocumentDiscountType") = paramMyAcSupDebitNoteM.DocumentDiscountType
                rowMaster("DocumentDiscountAmount") = paramMyAcSupDebitNoteM.DocumentDiscountAmount
                rowMaster("DocumentNetAmount") = paramMyAcSupDebitNoteM.DocumentNetAmount
                rowMaster("DocumentCentBalance") = paramMyAcSupDebitNoteM.DocumentCentBalance
                rowMaster("DocumentFinalAmount") = paramMyAcSupDebitNoteM.DocumentFinalAmount

                rowMaster("AcCurrencyID") = paramMyAcSupDebitNoteM.AcCurrencyID
                ' The currency rate written here also underlies every local amount on the lines.
                rowMaster("CurrencyRate") = paramMyAcSupDebitNoteM.CurrencyRate

                rowMaster("DocumentLocalItemTaxTotal") = paramMyAcSupDebitNoteM.DocumentLocalItemTaxTotal
                rowMaster("DocumentLocalItemTotalPrice") = paramMyAcSupDebitNoteM.DocumentLocalItemTotalPrice
                rowMaster("DocumentLocalDiscountAmount") = paramMyAcSupDebitNoteM.DocumentLocalDiscountAmount
                rowMaster("DocumentLocalNetAmount") = paramMyAcSupDebitNoteM.DocumentLocalNetAmount
                rowMaster("DocumentLocalCentBalance") = paramMyAcSupDebitNoteM.DocumentLocalCentBalance
                rowMaster("DocumentLocalFinalAmount") = paramMyAcSupDebitNoteM.DocumentLocalFinalAmount

                ' AcSupInvoiceMID holds the match number or "NA".
                rowMaster("AcSupInvoiceMID") = paramMyAcSupDebitNoteM.AcSupInvoiceMID
                rowMaster("DocumentReason") = paramMyAcSupDebitNoteM.DocumentReason
                rowMaster("RefDocumentNo") = paramMyAcSupDebitNoteM.RefDocumentNo

                rowMaster("DocumentRemark") = paramMyAcSupDebitNoteM.DocumentRemark
                rowMaster("ExtraRemark1") = paramMyAcSupDebitNoteM.ExtraRemark1
                rowMaster("ExtraRemark2") = paramMyAcSupDebitNoteM.ExtraRemark2
                rowMaster("ExtraRemark3") = paramMyAcSupDebitNoteM.ExtraRemark3
                rowMaster("ExtraRemark4") = paramMyAcSupDebitNoteM.ExtraRemark4

                rowMaster("DocumentNote") = paramMyAcSupDebitNoteM.DocumentNote
                ' The audit fields hold IsCancel "N", "SMART" as creator and editor with the same
                ' timestamp, and Stamp 0.
                rowMaster("IsCancel") = paramMyAcSupDebitNoteM.IsCancel
                rowMaster("CreateBy") = paramMyAcSupDebitNoteM.CreateBy
                rowMaster("CreateDate") = paramMyAcSupDebitNoteM.CreateDate

                rowMaster("EditBy") = paramMyAcSupDebitNoteM.EditBy
                rowMaster("EditDate") = paramMyAcSupDebitNoteM.EditDate
                rowMaster("Stamp") = paramMyAcSupDebitNoteM.Stamp

                rowMaster("ImportDeclarationNumber") = paramMyAcSupDebitNoteM.ImportDeclarationNumber

                ' The company ID and the GST flag are written as set in DoCalculate.
                rowMaster("AcCompanyID") = paramMyAcSupDebitNoteM.AcCompanyID
                rowMaster("IsEnableGST") = paramMyAcSupDebitNoteM.IsEnableGST

                rowMaster("DocumentItemGrossTotalWithGST") = paramMyAcSupDebitNoteM.DocumentItemGrossTotalWithGST
                rowMaster("DocumentItemGrossTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemGrossTotalWithoutGST
                rowMaster("DocumentItemDiscountAmountWithGST") = paramMyAcSupDebitNoteM.DocumentItemDiscountAmountWithGST
                rowMaster("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST

                rowMaster("DocumentItemTotalPriceWithGST") = paramMyAcSupDebitNoteM.DocumentItemTotalPriceWithGST
                rowMaster("DocumentItemTotalPriceWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST
                rowMaster("DocumentItemGSTAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTAmount
                rowMaster("DocumentItemLocalGSTAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTAmount

                rowMaster("DocumentLocalItemGrossTotal") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotal
                rowMaster("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotalWithGST
                rowMaster("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                rowMaster("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                rowMaster("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST

                ' The account fields come from the company settings through the model.
                rowMaster("AccountNoTrade") = paramMyAcSupDebitNoteM.AccountNoTrade
                rowMaster("AcAccountDepartmentID") = paramMyAcSupDebitNoteM.AcAccountDepartmentID
                rowMaster("AcAccountJobID") = paramMyAcSupDebitNoteM.AcAccountJobID
                rowMaster("AccountNoDiscount") = paramMyAcSupDebitNoteM.AccountNoDiscount
                rowMaster("AccountNoTax") = paramMyAcSupDebitNoteM.AccountNoTax
                rowMaster("IsDeferredGST") = paramMyAcSupDebitNoteM.IsDeferredGST
                rowMaster("GSTDocumentDate") = paramMyAcSupDebitNoteM.GSTDocumentDate

                rowMaster("DocumentItemGSTAdjustmentAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTAdjustmentAmount
                rowMaster("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTAdjustmentAmount
                rowMaster("DocumentItemGSTSystemAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTSystemAmount
                rowMaster("DocumentItemLocalGSTSystemAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTSystemAmount

                ' The purchase group is "SYSTEM", the SST exemption certificate is empty, and the
                ' SVT and SLT flags are "N".
                rowMaster("AcPurchaseGroupMID") = paramMyAcSupDebitNoteM.AcPurchaseGroupMID
                rowMaster("SSTExemptionCertNumber") = paramMyAcSupDebitNoteM.SSTExemptionCertNumber
                rowMaster("IsEnableSVT") = paramMyAcSupDebitNoteM.IsEnableSVT
                rowMaster("IsEnableSLT") = paramMyAcSupDebitNoteM.IsEnableSLT

                ' The e-invoice flag is the one decided from the document date in DoCalculate.
                rowMaster("IsEnableEInvoiceMYS") = paramMyAcSupDebitNoteM.IsEnableEInvoiceMYS
                rowMaster("AcEInvoiceDocumentFlowID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentFlowID

                rowMaster("AcEInvoiceDocumentStatusID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentStatusID
                rowMaster("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentOverallStatusID
                ' DataRow does not accept Nothing for a column value, so empty dates must be
                ' written as DBNull.Value. The same pattern is used for every optional date below.
                If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    rowMaster("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowMaster("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    rowMaster("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowMaster("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    rowMaster("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    rowMaster("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    rowMaster("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    rowMaster("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleSubmitDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    rowMaster("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    rowMaster("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    rowMaster("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    rowMaster("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleCancelDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If

                If paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    rowMaster("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    rowMaster("EInvoiceEligibleCancelDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateTo
                End If

                ' The note is written as not consolidated.
                rowMaster("IsConsolidatedEInvoice") = paramMyAcSupDebitNoteM.IsConsolidatedEInvoice
                rowMaster("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupDebitNoteM.EInvoiceDocumentNumber_Consolidated

                ' Rows(0) is the single master row left after grouping in DoSyncData. The supplier
                ' e-invoice fields read from it override the company values set in DoCalculate.
                rowMaster("EInvoiceRegName_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceRegName_Supplier")
                ' The buyer name stays the company's registered name. Only the supplier side is
                ' read from the sheet.
                rowMaster("EInvoiceRegName_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegName_Buyer

                ' The supplier TIN and registration number come from the sheet row as stored in
                ' the data table. A blank cell is written as whatever that row holds.
                rowMaster("EInvoiceRegTIN_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceRegTIN_Supplier")
                rowMaster("EInvoiceRegNumber_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceRegNumber_Supplier")

                ' The supplier nationality flag and the NRIC, passport, BRN and army numbers keep
                ' the company values set in DoCalculate.
                rowMaster("EInvoiceSupplierIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceSupplierIsMalaysian
                ' The supplier registration type comes from the sheet.
                rowMaster("EInvoiceSupplierRegType") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceSupplierRegType")

                rowMaster("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                rowMaster("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                rowMaster("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_BRN
                rowMaster("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_ARMY

                ' The supplier SST number comes from the sheet, so the blank-to-"NA" rule of
                ' DoCalculate does not apply to it. The tourism tax number on the next line keeps
                ' that rule.
                rowMaster("EInvoiceRegSSTNumber_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceRegSSTNumber_Supplier")
                rowMaster("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                rowMaster("EInvoiceRegEmail_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceRegEmail_Supplier")

                ' MSIC and the business activity description are the company's.
                rowMaster("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                rowMaster("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier

                ' Every buyer identity field comes from the model and holds the company's data.
                rowMaster("EInvoiceRegTIN_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegTIN_Buyer
                rowMaster("EInvoiceRegNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegNumber_Buyer

                rowMaster("EInvoiceBuyerIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceBuyerIsMalaysian
                rowMaster("EInvoiceBuyerRegType") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegType
                rowMaster("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                rowMaster("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                rowMaster("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_BRN
                rowMaster("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_ARMY

                rowMaster("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegSSTNumber_Buyer
                rowMaster("EInvoiceRegEmail_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegEmail_Buyer

                ' The supplier address, state and country are copied as the sheet gives them. No
                ' lookup checks the state or country IDs.
                rowMaster("EInvoiceAddressLine0_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceAddressLine0_Supplier")
                rowMaster("EInvoiceAddressLine1_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceAddressLine1_Supplier")
                rowMaster("EInvoiceAddressLine2_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceAddressLine2_Supplier")
                rowMaster("EInvoiceAddressPostalZone_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceAddressPostalZone_Supplier")
                rowMaster("EInvoiceAddressCityName_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceAddressCityName_Supplier")
                rowMaster("AcEInvoiceAddressStateID_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Supplier")
                rowMaster("AcEInvoiceAddressCountryID_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Supplier")

                ' The buyer address fields hold the company address.
                rowMaster("EInvoiceAddressLine0_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine0_Buyer
                rowMaster("EInvoiceAddressLine1_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine1_Buyer
                rowMaster("EInvoiceAddressLine2_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine2_Buyer
                rowMaster("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressPostalZone_Buyer
                rowMaster("EInvoiceAddressCityName_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressCityName_Buyer
                rowMaster("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_Buyer
                rowMaster("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_Buyer

                ' The supplier contact number comes from the sheet, and the buyer contact number
                ' from the company.
                rowMaster("EInvoiceRegContactNumber_Supplier") = paramAcSupDebitNoteMFromExcel.Rows(0)("EInvoiceRegContactNumber_Supplier")
                rowMaster("EInvoiceRegContactNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegContactNumber_Buyer

                ' The version and the document type are written as set in DoCalculate.
                rowMaster("EInvoiceVersion") = paramMyAcSupDebitNoteM.EInvoiceVersion
                rowMaster("AcEInvoiceDocumentTypeID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentTypeID

                rowMaster("EInvoiceDocumentNumber") = paramMyAcSupDebitNoteM.EInvoiceDocumentNumber
                rowMaster("EInvoiceValidationUUID_Original") = paramMyAcSupDebitNoteM.EInvoiceValidationUUID_Original

                rowMaster("EInvoiceCancelReason") = paramMyAcSupDebitNoteM.EInvoiceCancelReason
                ' EInvoiceDate is date only, while EInvoiceDateTime carries the time of day of the
                ' import.
                rowMaster("EInvoiceDate") = paramMyAcSupDebitNoteM.EInvoiceDate
                rowMaster("EInvoiceDateTime") = paramMyAcSupDebitNoteM.EInvoicedatetime

                rowMaster("EInvoiceIssuerDigitalSignature") = paramMyAcSupDebitNoteM.EInvoiceIssuerDigitalSignature
                ' The e-invoice currency and rate repeat the header currency.
                rowMaster("AcEInvoiceCurrencyID") = paramMyAcSupDebitNoteM.AcEInvoiceCurrencyID
                rowMaster("EInvoiceCurrencyRate") = paramMyAcSupDebitNoteM.EInvoiceCurrencyRate
                rowMaster("AcEInvoiceBillingFrequencyID") = paramMyAcSupDebitNoteM.AcEInvoiceBillingFrequencyID

                If paramMyAcSupDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    rowMaster("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceBillingPeriodStartDate") = paramMyAcSupDebitNoteM.EInvoiceBillingPeriodStartDate
                End If

                If paramMyAcSupDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    rowMaster("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceBillingPeriodEndDate") = paramMyAcSupDebitNoteM.EInvoiceBillingPeriodEndDate
                End If

                ' The document tax type is "06", and the e-invoice totals are those computed at
                ' the end of DoCalculate.
                rowMaster("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                rowMaster("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                rowMaster("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                rowMaster("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                rowMaster("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                rowMaster("EInvoiceTotalExcludingTax") = paramMyAcSupDebitNoteM.EInvoiceTotalExcludingTax
                rowMaster("EInvoiceTotalIncludingTax") = paramMyAcSupDebitNoteM.EInvoiceTotalIncludingTax
                rowMaster("EInvoiceTotalNetAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalNetAmount
                rowMaster("EInvoiceTotalDiscountValue") = paramMyAcSupDebitNoteM.EInvoiceTotalDiscountValue

                rowMaster("EInvoiceTotalFeeChargeAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalFeeChargeAmount
                rowMaster("EInvoiceTotalTaxAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalTaxAmount
                rowMaster("EInvoiceTotalPayableAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalPayableAmount
                rowMaster("EInvoiceRoundingAmount") = paramMyAcSupDebitNoteM.EInvoiceRoundingAmount

                ' The payment mode, bank account and terms are empty, and the prepayment amount is
                ' zero.
                rowMaster("AcEInvoicePaymentModeID") = paramMyAcSupDebitNoteM.AcEInvoicePaymentModeID
                rowMaster("EInvoiceSupplierBankAccountNumber") = paramMyAcSupDebitNoteM.EInvoiceSupplierBankAccountNumber
                rowMaster("EInvoicePaymentTerms") = paramMyAcSupDebitNoteM.EInvoicePaymentTerms
                rowMaster("EInvoicePrePaymentAmount") = paramMyAcSupDebitNoteM.EInvoicePrePaymentAmount

                If paramMyAcSupDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
                    rowMaster("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    rowMaster("EInvoicePrePaymentDate") = paramMyAcSupDebitNoteM.EInvoicePrePaymentDate
                End If

                If paramMyAcSupDebitNoteM.EInvoicePrePaymentdatetime Is Nothing Then
                    rowMaster("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    rowMaster("EInvoicePrePaymentDateTime") = paramMyAcSupDebitNoteM.EInvoicePrePaymentdatetime
                End If

                rowMaster("EInvoicePrePaymentReferenceNumber") = paramMyAcSupDebitNoteM.EInvoicePrePaymentReferenceNumber
                rowMaster("EInvoiceBillReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceBillReferenceNumber

                ' Shipping is not applicable, and billing is marked the same as shipping.
                rowMaster("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupDebitNoteM.EInvoiceIsShippingRecipientApplicable
                rowMaster("EInvoiceIsBillingSameAsShipping") = paramMyAcSupDebitNoteM.EInvoiceIsBillingSameAsShipping
                rowMaster("EInvoiceShippingRecipientName") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientName

                rowMaster("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine0
                rowMaster("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine1
                rowMaster("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine2
                rowMaster("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                rowMaster("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressCityName
                rowMaster("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                rowMaster("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient

                rowMaster("EInvoiceShippingRecipientTIN") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientTIN
                rowMaster("EInvoiceShippingRecipientRegNumber") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber
                rowMaster("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                rowMaster("EInvoiceShippingRecipientRegType") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegType

                rowMaster("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                rowMaster("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                rowMaster("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                rowMaster("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY

                ' The customs and trade fields are empty.
                rowMaster("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceCustomsFormReferenceNumber
                rowMaster("EInvoiceIncoterms") = paramMyAcSupDebitNoteM.EInvoiceIncoterms
                rowMaster("EInvoiceFreeTradeAgreement") = paramMyAcSupDebitNoteM.EInvoiceFreeTradeAgreement
                rowMaster("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                rowMaster("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber

                ' The additional amounts are zero, and other charges are off.
                rowMaster("EInvoiceAdditionalDiscountAmount") = paramMyAcSupDebitNoteM.EInvoiceAdditionalDiscountAmount
                rowMaster("EInvoiceAdditionalFeeAmount") = paramMyAcSupDebitNoteM.EInvoiceAdditionalFeeAmount
                rowMaster("EInvoiceOtherChargesIsEnabled") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesIsEnabled
                rowMaster("EInvoiceOtherChargesAmount") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesAmount
                rowMaster("EInvoiceOtherChargesReason") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesReason

                ' The submission and validation identifiers are empty on insert.
                rowMaster("EInvoiceSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceSubmissionUUID

                rowMaster("EInvoiceValidationUUID") = paramMyAcSupDebitNoteM.EInvoiceValidationUUID

                If paramMyAcSupDebitNoteM.EInvoiceValidationdatetime Is Nothing Then
                    rowMaster("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    rowMaster("EInvoiceValidationDateTime") = paramMyAcSupDebitNoteM.EInvoiceValidationdatetime
                End If

                If paramMyAcSupDebitNoteM.EInvoiceValidationDate Is Nothing Then
                    rowMaster("EInvoiceValidationDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceValidationDate") = paramMyAcSupDebitNoteM.EInvoiceValidationDate
                End If

                rowMaster("EInvoiceValidationLink") = paramMyAcSupDebitNoteM.EInvoiceValidationLink

                ' The submission document result fields are written as not rejected, with empty
                ' error fields.
                rowMaster("EInvoiceSubmissionDocumentUUID") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentUUID
                rowMaster("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                rowMaster("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                rowMaster("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                rowMaster("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                rowMaster("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                rowMaster("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails

                If paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    rowMaster("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceSubmissionRequestDate") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestDate
                End If

                ' The request and response By and Body fields are empty, and the error flags are
                ' "N".
                rowMaster("EInvoiceSubmissionRequestBy") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestBy
                rowMaster("EInvoiceSubmissionRequestBody") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestBody

                If paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    rowMaster("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceSubmissionResponseDate") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseDate
                End If

                rowMaster("EInvoiceSubmissionResponseBy") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseBy
                rowMaster("EInvoiceSubmissionResponseBody") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseBody
                rowMaster("EInvoiceSubmissionResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseIsError
                rowMaster("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                rowMaster("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorCode
                rowMaster("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                rowMaster("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                rowMaster("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorDetails

                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    rowMaster("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionRequestDate") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If

                rowMaster("EInvoiceGetSubmissionRequestBy") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestBy
                rowMaster("EInvoiceGetSubmissionRequestBody") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestBody

                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    rowMaster("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionResponseDate") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If

                rowMaster("EInvoiceGetSubmissionResponseBy") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseBy
                rowMaster("EInvoiceGetSubmissionResponseBody") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseBody
                rowMaster("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseIsError
                rowMaster("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                rowMaster("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                rowMaster("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                rowMaster("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                rowMaster("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails

                ' The get-submission output fields are empty or zero on insert.
                rowMaster("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                rowMaster("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount

                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived Is Nothing Then
                    rowMaster("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived
                End If

                rowMaster("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                rowMaster("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                rowMaster("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                rowMaster("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                rowMaster("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID

                rowMaster("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                rowMaster("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                rowMaster("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                rowMaster("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                rowMaster("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                rowMaster("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName

                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued Is Nothing Then
                    rowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued
                End If

                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived Is Nothing Then
                    rowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived
                End If

                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated Is Nothing Then
                    rowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated
                End If

                rowMaster("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                rowMaster("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                rowMaster("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                rowMaster("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                rowMaster("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus

                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime Is Nothing Then
                    rowMaster("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime
                End If

                If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime Is Nothing Then
                    rowMaster("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    rowMaster("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime
                End If

                rowMaster("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                rowMaster("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                If paramMyAcSupDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    rowMaster("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceCancelRequestDate") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestDate
                End If

                rowMaster("EInvoiceCancelRequestBy") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestBy
                rowMaster("EInvoiceCancelRequestBody") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestBody

                If paramMyAcSupDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    rowMaster("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceCancelResponseDate") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseDate
                End If

                rowMaster("EInvoiceCancelResponseBy") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseBy
                rowMaster("EInvoiceCancelResponseBody") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseBody
                rowMaster("EInvoiceCancelResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseIsError
                rowMaster("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                rowMaster("EInvoiceCancelResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorCode
                rowMaster("EInvoiceCancelResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorMessage
                rowMaster("EInvoiceCancelResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorTarget
                rowMaster("EInvoiceCancelResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorDetails

                ' The process stamp is zero, and the process name and by fields are empty.
                rowMaster("EInvoiceProcessStamp") = paramMyAcSupDebitNoteM.EInvoiceProcessStamp
                rowMaster("EInvoiceProcessName") = paramMyAcSupDebitNoteM.EInvoiceProcessName
                rowMaster("EInvoiceProcessBy") = paramMyAcSupDebitNoteM.EInvoiceProcessBy

                If paramMyAcSupDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
                    rowMaster("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceProcessStartDate") = paramMyAcSupDebitNoteM.EInvoiceProcessStartDate
                End If

                If paramMyAcSupDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
                    rowMaster("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    rowMaster("EInvoiceProcessEndDate") = paramMyAcSupDebitNoteM.EInvoiceProcessEndDate
                End If

                rowMaster("EInvoiceProcessLog") = paramMyAcSupDebitNoteM.EInvoiceProcessLog
                rowMaster("EInvoiceSEPSelfServiceUrl") = paramMyAcSupDebitNoteM.EInvoiceSEPSelfServiceUrl

                ' The match fields are empty.
                rowMaster("EInvoiceMatchType") = paramMyAcSupDebitNoteM.EInvoiceMatchType
                rowMaster("EInvoiceMatchDocumentNo") = paramMyAcSupDebitNoteM.EInvoiceMatchDocumentNo
                rowMaster("EInvoiceMatchReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceMatchReferenceNumber

                ' The advance cost amounts are zero, and the calculation method is empty.
                rowMaster("DocumentItemAdvanceCostAmount") = paramMyAcSupDebitNoteM.DocumentItemAdvanceCostAmount
                rowMaster("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalAdvanceCostAmount
                rowMaster("AdvanceCostCalculationMethod") = paramMyAcSupDebitNoteM.AdvanceCostCalculationMethod

                ' The row is added in the Added state, so Update inserts it. Nothing is written
                ' until the transaction below.
                tempMaster.Rows.Add(rowMaster)

                ' ===============================================================================
                ' 2. Save AcSupDebitNoteD
                ' ===============================================================================

                For Each detail In paramMyAcSupDebitNoteD

                    ' Each line becomes one new detail row. Null reference values are written as
                    ' DBNull.Value, as for the header.
                    Dim row As DataRow = tempDetail.NewRow()

                    ' Each line row gets its GUID key and the header ID that links it to the
                    ' header row.
                    row("AcSupDebitNoteDID") = detail.AcSupDebitNoteDID
                    row("AcSupDebitNoteMID") = detail.AcSupDebitNoteMID

                    ' The item number and the display sequence both hold the 1-based line
                    ' position.
                    row("ItemNo") = detail.ItemNo
                    row("ItemDisplaySeq") = detail.ItemDisplaySeq
                    row("AcCompanyID") = detail.AcCompanyID

                    row("AcStockID") = detail.AcStockID
                    row("AcStockUOMID") = detail.AcStockUOMID

                    ' Price, quantity and gross total are written unrounded.
                    row("ItemUnitPrice") = detail.ItemUnitPrice
                    row("ItemQuantity") = detail.ItemQuantity
                    row("ItemGrossTotal") = detail.ItemGrossTotal

                    ' ItemDiscountType holds the discount amount as text.
                    row("ItemDiscountType") = If(detail.ItemDiscountType Is Nothing, DBNull.Value, detail.ItemDiscountType)
                    row("ItemDiscountAmount") = detail.ItemDiscountAmount
                    row("ItemTaxInput") = detail.ItemTaxInput
                    row("ItemTaxAmount") = detail.ItemTaxAmount
                    row("ItemTotalPrice") = detail.ItemTotalPrice

                    ' The local amounts are at the line's currency rate.
                    row("ItemCurrencyRate") = detail.ItemCurrencyRate
                    row("ItemLocalGrossTotal") = detail.ItemLocalGrossTotal
                    row("ItemLocalDiscountAmount") = detail.ItemLocalDiscountAmount
                    row("ItemLocalTaxAmount") = detail.ItemLocalTaxAmount
                    row("ItemLocalTotalPrice") = detail.ItemLocalTotalPrice

                    ' DoCalculate sets both remarks to strings, so in this import they are written
                    ' as text rather than DBNull.
                    row("ItemRemark1") = If(detail.ItemRemark1 Is Nothing, DBNull.Value, detail.ItemRemark1)
                    row("ItemRemark2") = If(detail.ItemRemark2 Is Nothing, DBNull.Value, detail.ItemRemark2)

                    ' Matching is inactive, the match type is empty, and the match number is the
                    ' header's.
                    row("MatchIsActive") = detail.MatchIsActive
                    row("MatchType") = If(detail.MatchType Is Nothing, DBNull.Value, detail.MatchType)
                    row("MatchDocumentNo") = If(detail.MatchDocumentNo Is Nothing, DBNull.Value, detail.MatchDocumentNo)

                    row("MatchItemNo") = detail.MatchItemNo
                    row("SupplierSKU") = detail.SupplierSKU

                    row("CreateBy") = If(detail.CreateBy Is Nothing, DBNull.Value, detail.CreateBy)
                    row("CreateDate") = If(detail.CreateDate Is Nothing, DBNull.Value, detail.CreateDate)

                    row("EditBy") = If(detail.EditBy Is Nothing, DBNull.Value, detail.EditBy)
                    row("EditDate") = If(detail.EditDate Is Nothing, DBNull.Value, detail.EditDate)
                    row("Stamp") = detail.Stamp

                    ' The line gets the location, the trimmed tax code, the non-inclusive flag
                    ' "N", the not-capital-goods flag and the AcTax percentage.
                    row("AcLocationID") = detail.AcLocationID
                    row("AcTaxID") = If(detail.AcTaxID Is Nothing, DBNull.Value, detail.AcTaxID)
                    row("ItemIsGSTInclusive") = detail.ItemIsGSTInclusive
                    row("ItemIsCapitalGoods") = detail.ItemIsCapitalGoods
                    row("ItemGSTPercent") = detail.ItemGSTPercent
                    row("ItemUnitPriceInput") = detail.ItemUnitPriceInput
                    row("ItemUnitPriceWithGST") = detail.ItemUnitPriceWithGST
                    row("ItemUnitPriceWithoutGST") = detail.ItemUnitPriceWithoutGST
                    row("ItemGrossTotalWithGST") = detail.ItemGrossTotalWithGST
                    row("ItemGrossTotalWithoutGST") = detail.ItemGrossTotalWithoutGST
                    row("ItemDiscountAmountWithGST") = detail.ItemDiscountAmountWithGST
                    row("ItemDiscountAmountWithoutGST") = detail.ItemDiscountAmountWithoutGST

                    ' The totals with tax add the sheet tax amount.
                    row("ItemTotalPriceWithGST") = detail.ItemTotalPriceWithGST
                    row("ItemTotalPriceWithoutGST") = detail.ItemTotalPriceWithoutGST
                    row("ItemGSTAmount") = detail.ItemGSTAmount
                    row("ItemLocalGSTAmount") = detail.ItemLocalGSTAmount

                    row("ItemLocalGrossTotalWithGST") = detail.ItemLocalGrossTotalWithGST
                    row("ItemLocalGrossTotalWithoutGST") = detail.ItemLocalGrossTotalWithoutGST
                    row("ItemLocalDiscountAmountWithGST") = detail.ItemLocalDiscountAmountWithGST
                    row("ItemLocalDiscountAmountWithoutGST") = detail.ItemLocalDiscountAmountWithoutGST

                    row("ItemLocalTotalPriceWithGST") = detail.ItemLocalTotalPriceWithGST
                    row("ItemLocalTotalPriceWithoutGST") = detail.ItemLocalTotalPriceWithoutGST

                    ' The accounts come from the settings and are the same on every line.
                    row("AccountNoItem") = detail.AccountNoItem
                    row("AccountNoGST") = detail.AccountNoGST
                    row("AcAccountDepartmentID") = detail.AcAccountDepartmentID
                    row("AcAccountJobID") = detail.AcAccountJobID
                    row("AccountNoDeferredGST") = detail.AccountNoDeferredGST

                    ' The GST adjustment and system amounts are zero.
                    row("ItemGSTAdjustmentAmount") = detail.ItemGSTAdjustmentAmount
                    row("ItemGSTSystemAmount") = detail.ItemGSTSystemAmount
                    row("ItemLocalGSTAdjustmentAmount") = detail.ItemLocalGSTAdjustmentAmount
                    row("ItemLocalGSTSystemAmount") = detail.ItemLocalGSTSystemAmount
                    row("AcTariffID") = If(detail.AcTariffID Is Nothing, DBNull.Value, detail.AcTariffID)
                    row("StockBarcode") = If(detail.StockBarcode Is Nothing, DBNull.Value, detail.StockBarcode)
                    row("ItemRemark3") = If(detail.ItemRemark3 Is Nothing, DBNull.Value, detail.ItemRemark3)

                    ' These are the line's e-invoice fields, including the padded tax type and the
                    ' description capped at 300 characters.
                    row("AcEInvoiceItemClassificationID") = If(detail.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, detail.AcEInvoiceItemClassificationID)
                    row("EInvoiceItemDescription") = detail.EInvoiceItemDescription
                    row("EInvoiceItemUnitPrice") = detail.EInvoiceItemUnitPrice
                    row("AcEInvoiceItemTaxTypeID") = detail.AcEInvoiceItemTaxTypeID
                    row("EInvoiceItemTaxRate") = detail.EInvoiceItemTaxRate
                    row("EInvoiceItemTaxAmount") = detail.EInvoiceItemTaxAmount
                    row("EInvoiceItemTaxExemptionDetails") = If(detail.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, detail.EInvoiceItemTaxExemptionDetails)
                    row("EInvoiceItemAmountExemptedFromTax") = detail.EInvoiceItemAmountExemptedFromTax
                    row("EInvoiceItemSubTotal") = detail.EInvoiceItemSubTotal
                    row("EInvoiceItemTotalExcludingTax") = detail.EInvoiceItemTotalExcludingTax
                    row("EInvoiceItemQuantity") = detail.EInvoiceItemQuantity
                    row("EInvoiceItemMeasurement") = If(detail.EInvoiceItemMeasurement Is Nothing, DBNull.Value, detail.EInvoiceItemMeasurement)
                    row("EInvoiceItemDiscountRate") = detail.EInvoiceItemDiscountRate
                    row("EInvoiceItemDiscountAmount") = detail.EInvoiceItemDiscountAmount
                    row("EInvoiceItemFeeChargeRate") = detail.EInvoiceItemFeeChargeRate
                    row("EInvoiceItemFeeChargeAmount") = detail.EInvoiceItemFeeChargeAmount
                    row("EInvoiceItemProductTariffCode") = If(detail.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, detail.EInvoiceItemProductTariffCode)
                    row("AcEInvoiceItemOriginCountryID") = If(detail.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, detail.AcEInvoiceItemOriginCountryID)

                    ' The advance cost is zero.
                    row("ItemAdvanceCostAmount") = detail.ItemAdvanceCostAmount
                    row("ItemLocalAdvanceCostAmount") = detail.ItemLocalAdvanceCostAmount
                    ' Each line row is added in the Added state and is inserted by the detail
                    ' adapter.
                    tempDetail.Rows.Add(row)

                Next

                ' The header is written before the lines, in one transaction, so a failed line
                ' insert rolls the header back.
                conn.Open()
                Using trans As SqlTransaction = conn.BeginTransaction()
                    ' The transaction is attached to each adapter's SelectCommand, the command its
                    ' builder was made from.
                    adapterMaster.SelectCommand.Transaction = trans
                    adapterDetail.SelectCommand.Transaction = trans
                    ' The header is inserted before the lines.
                    adapterMaster.Update(tempMaster)

                    adapterDetail.Update(tempDetail)
                    ' If either Update throws, Commit is not reached, and disposing the
                    ' transaction at End Using rolls back both inserts. The exception then becomes
                    ' paramError.
                    trans.Commit()
                End Using


            End Using

            ' True is set only after the commit has completed.
            blnSave = True

        Catch ex As Exception
            ' Only the message is kept. The caller throws it, which ends the run.
            paramError = ex.Message
            blnSave = False
        End Try

        DoSaveToDatabase = blnSave

    End Function

    ''' <summary>
    ''' Runs pfPostSupDebitNoteEInvoice for the saved document on its own connection. Returns False
    ''' with paramError set on any exception.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcSupDebitNoteM As ValbeRo.EldeNix.DynaMod.Models.AcSupDebitNoteM,
                                          ByRef paramError As String) As Boolean

        ' blnSuccess stays False unless the procedure call completes without an exception.
        Dim blnSuccess As Boolean = False
        Dim sSQL As String

        Try
            ' The post uses its own connection, separate from the save's. The save has therefore
            ' committed before posting starts, and a failed post leaves the saved rows in place.
            Using myConn As New SqlConnection(myDBConnection.DBConnectionString)
                myConn.Open()

                ' Only the document ID is passed to the procedure.
                sSQL = "EXEC pfPostSupDebitNoteEInvoice @AcSupDebitNoteMID"
                Dim myCmd As New SqlClient.SqlCommand(sSQL, myConn)

                myCmd.CommandType = CommandType.Text
                ' Allows the procedure up to 600 seconds instead of the 30-second default.
                myCmd.CommandTimeout = 600
                ' The document ID is sent as a parameter, not built into the SQL text.
                myCmd.Parameters.AddWithValue("AcSupDebitNoteMID", paramMyAcSupDebitNoteM.AcSupDebitNoteMID)

                ' The affected-row count is ignored, so success means only that no exception was
                ' raised.
                myCmd.ExecuteNonQuery()

                ' The connection is closed here explicitly, and End Using would close it as well.
                myConn.Close()

            End Using

            blnSuccess = True

        Catch ex As Exception
            ' Only the message is kept. The caller throws it after the document has already been
            ' saved.
            paramError = ex.Message
            blnSuccess = False
        End Try

        DoPostingTransaction = blnSuccess

    End Function


    ''' <summary>
    ''' These are the column names a sheet must have to pass IsValidExcelColumns.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' The list holds 29 names. Every column that DoSyncData projects into the master or detail
        ' table is among them, so passing the check means those ToTable calls find their columns.
        With FExpectedColumnList
            .Add("AcSupDebitNoteMID")
            .Add("DocumentDate")
            .Add("ItemRemark1")
            .Add("ItemUnitPrice")
            .Add("ItemQuantity")
            .Add("ItemGrossTotal")
            .Add("ItemDiscountAmount")
            .Add("TaxType")
            .Add("ItemTaxAmount")
            .Add("ItemTotalPrice")
            .Add("MatchDocumentNo")
            .Add("AcEInvoiceItemClassificationID")
            .Add("AcEInvoiceItemTaxTypeID")
            .Add("EInvoiceRegName_Supplier")
            .Add("EInvoiceRegTIN_Supplier")
            .Add("EInvoiceRegNumber_Supplier")
            .Add("EInvoiceSupplierRegType")
            .Add("EInvoiceRegSSTNumber_Supplier")
            .Add("EInvoiceRegEmail_Supplier")
            .Add("EInvoiceAddressLine0_Supplier")
            .Add("EInvoiceAddressLine1_Supplier")
            .Add("EInvoiceAddressLine2_Supplier")
            .Add("EInvoiceAddressPostalZone_Supplier")
            .Add("EInvoiceAddressCityName_Supplier")
            .Add("AcEInvoiceAddressStateID_Supplier")
            .Add("AcEInvoiceAddressCountryID_Supplier")
            .Add("EInvoiceRegContactNumber_Supplier")
            .Add("CurrencyCode")
            .Add("CurrencyRate")
        End With
    End Sub
    ''' <summary>
    ''' Checks only the first table of the data set. Each expected column that is missing is added
    ''' to paramColumnsNotFound. Returns True only when none are missing, and False on any
    ''' exception.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        ' The default result is False, so an exception returns False.
        IsValidExcelColumns = False
        Try
            ' The counter rises once for each expected name that the first table lacks.
            Dim iColumnsNotFound As Integer = 0
            For Each sColumnName As String In FExpectedColumnList
                If dsExcelImported.Tables(0).Columns.IndexOf(sColumnName) < 0 Then
                    iColumnsNotFound = iColumnsNotFound + 1
                    ' Every missing name is added, not only the first one.
                    paramColumnsNotFound.Add(sColumnName)
                End If
            Next
            ' The check passes only when nothing is missing.
            If iColumnsNotFound = 0 Then
                IsValidExcelColumns = True
            Else
                IsValidExcelColumns = False
            End If
        Catch ex As Exception
            ' A data set with no first table ends here with False and an empty list.
            IsValidExcelColumns = False
        End Try
    End Function

End Class
