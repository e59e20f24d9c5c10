Imports System.Data.SqlClient
Imports ValbeRo.EldeNix.DynaMod.Models
Imports SmartAccLibrary
Imports System.IO
Imports System.Globalization
Imports ValbeRo.SmartEInvoice.Integration.RestApi.Client

''' <summary>
''' Import task for supplier invoice spreadsheets. Each file in the import folder is read, each
''' distinct AcSupInvoiceMID in it becomes one supplier invoice that is saved and posted, and the
''' file then moves to the Processed or Error subfolder.
''' </summary>
Public Class SmartIntegrationTaskRun_MELDARIA_IMPORT_SUP_INVOICE : Inherits SmartIntegrationTaskBase

  ''' <summary>
  ''' The connection is replaced at the start of every DoSyncData run. DoCalculate then uses it for
  ''' the currency and tax lookups and for the AcSupplier constructor, so DoCalculate depends on
  ''' DoSyncData having assigned it first. DoSaveToDatabase and DoPostingTransaction do not use it;
  ''' each opens its own connection from the same connection string.
  ''' </summary>
  Dim myConnection As New SqlConnection
  ''' <summary>
  ''' Filled by DoInit_ExpectedColumnList at the start of each run and read by IsValidExcelColumns
  ''' for every file. Only membership matters, so the order of the names has no effect on the check.
  ''' </summary>
  Dim FExpectedColumnList As New List(Of String)
  ''' <summary>
  ''' isHasError and ErrorMsg are set by DoCalculate when a sheet check fails, and are read and
  ''' cleared by DoSyncData.
  ''' </summary>
  Dim isHasError As Boolean = False
  ''' <summary>
  ''' Holds the text of the most recent failed check, such as a currency or tax code not found or a
  ''' line total out of tolerance. DoSyncData writes it to the on-screen log, and to SyncErrorLog as
  ''' "document number: message", before clearing it for the next document.
  ''' </summary>
  Dim ErrorMsg As String = ""
  ''' <summary>
  ''' Set for the current file when any of its documents failed a check; it decides the Error or
  ''' Processed destination.
  ''' </summary>
  Dim isMoveToError As Boolean = False

  ''' <summary>
  ''' The base constructor runs first and the task ID is set afterwards, so AcIntegrationTaskMID
  ''' holds MELDARIA_IMPORT_SUP_INVOICE from construction onward, before any run starts.
  ''' </summary>
  Public Sub New()
    MyBase.New()
    Me.AcIntegrationTaskMID = ValbeRo.SmartIntegrationTaskBase.IntegrationTaskEnum.MELDARIA_IMPORT_SUP_INVOICE
  End Sub

  ''' <summary>
  ''' Adds nothing beyond the base implementation and passes the trigger method through unchanged;
  ''' the import work itself is in the DoSyncData override.
  ''' </summary>
  Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As ValbeRo.SmartIntegrationTaskBase.SyncTriggerMethodEnum)
    MyBase.RunProcess(paramSyncTriggerMethod)
  End Sub

  ''' <summary>
  ''' Processes every matching file in the import folder in sorted order. A column problem or a
  ''' failed check sends a file to Error; duplicates and already-imported documents are skipped and
  ''' logged. An unexpected exception stops the whole run with status Failed.
  ''' </summary>
  Protected Overrides Sub DoSyncData()
    ' The base step runs before any of this class's shared flags are reset and before any file is
    ' read.
    MyBase.DoSyncData()

    ' The three shared flags are reset at the start of every run. Otherwise a failure left over
    ' from an earlier run on the same instance could send this run's first file to Error or skip
    ' its error message.
    isHasError = False
    ErrorMsg = ""
    isMoveToError = False
    Dim vUpdated_Date As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff") 'format as ISO 8601
    Dim RunningNo As Integer = 0
    Dim RunningDocumentNo As String = String.Empty

    ' The expected column list must be filled before IsValidExcelColumns runs for the first file.
    ' The Clear inside that routine keeps repeated runs from stacking duplicate names.
    DoInit_ExpectedColumnList()

    ' The connection is left closed. SqlDataAdapter.Fill opens and closes a closed connection
    ' itself. It is passed to the company settings and used by the currency and tax lookups in
    ' DoCalculate.
    myConnection = New SqlConnection(myDBConnection.DBConnectionString)

    ' Company settings are loaded once per run and supply the location, the accounts and the buyer
    ' details for every document.
    Dim CompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
    ' Only EInvoiceVersion is read from this client in this class.
    Dim EInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

    ' The connection, the company settings and the e-invoice client are created above this Try. An
    ' exception while building them is therefore not handled by the Catch at the end of this
    ' routine, and SyncStatus is not set to Failed here.
    Try
      ' Run-level error flag. Nothing inside the file loop sets it back to False, so one failing
      ' file or document makes the whole run end as Failed, even when later files import without
      ' problems.
      Dim isErrorExists As Boolean = False
      Dim SmartIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

      ' RecordCount counts files, not spreadsheet rows. It supplies the current file's position in
      ' the "[n/total files]" progress text.
      Dim RecordCount As Integer = 0
      Dim FileCount As Integer = 0

      ' ImportPath and FileFormatFileName are properties of the task base. Together they decide
      ' which folder is scanned and which file names are picked up.
      Dim FolderPath As String = Me.ImportPath
      ' Used as the searchPattern of Directory.GetFiles, so wildcards apply. A pattern with a
      ' three-character extension such as *.xls also matches .xlsx names, because GetFiles treats
      ' that extension as a prefix.
      Dim FileFormat_FileName As String = Me.FileFormatFileName
      ' Error and Processed are created on demand inside the import folder.
      Dim ErrorPath As String = Path.Combine(FolderPath, "Error")
      ' Files with no failed check are copied here. The folder on disk is named "Processed" even
      ' though the variable is named CompletedPath.
      Dim CompletedPath As String = Path.Combine(FolderPath, "Processed")

      ' TopDirectoryOnly keeps the Error and Processed subfolders, which sit inside the import
      ' folder, out of the scan. The name pattern comes from FileFormatFileName.
      Dim filePaths As String() = Directory.GetFiles(FolderPath, FileFormat_FileName, SearchOption.TopDirectoryOnly)
      ' The sort fixes the order in which files, and so the documents across files, are imported.
      Array.Sort(filePaths) ' Sort files alphabetically or by name

      ' With no matching files the loop body never runs, isErrorExists stays False, and the run
      ' ends as Success with "Process completed."
      FileCount = filePaths.Length
      ' The bar's maximum is the file count. Position advances by one per file before the file is
      ' read, so the bar is full as the last file starts, not when it ends.
      pbarMaster.Properties.Maximum = FileCount
      pbarMaster.Position = 0

      ' GetFiles returns full paths built from FolderPath. excelFile can therefore go straight to
      ' the Excel reader, to File.Copy and to File.Delete, and Path.GetFileName strips it back to
      ' the bare name for the destination.
      For Each excelFile In filePaths

        ' Reset per file; the final status is set after the loop from isErrorExists.
        Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
        ' Set only when a document in this file is dropped as a duplicate inside the sheet. It
        ' keeps the file in the import folder after its copy to Processed, so the next run reads
        ' it again.
        Dim isFileErrorExists As Boolean = False

        ' RecordCount and RunningNo both count files and advance together, once per file.
        RecordCount += 1
        RunningNo += 1

        ' The "n0" format adds the current culture's group separator. In a culture that groups
        ' with commas, the 2nd of 1200 files reads as "[2/1,200 files]".
        lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", excelFile, RecordCount.ToString("n0"), FileCount.ToString("n0"))
        DoAddLog(lblProgress.Text)
        pbarMaster.Position += 1
        ' DoEvents keeps the form repainting and the progress labels current during the long loop.
        Application.DoEvents()

        ' Collects only the column-error message for the on-screen log; SyncErrorLog receives the
        ' same lines separately below.
        Dim excelString As New System.Text.StringBuilder

        Dim ExcelLib As New SmartExcelLib
        ' The workbook is read here. Everything that follows, including the column check, the
        ' document list and both filtered views, uses only the first table of
        ' DatasetForProcessing.
        ExcelLib.DoImportFile(excelFile, True)

        Dim objXLSReadDS As DataSet
        objXLSReadDS = ExcelLib.DatasetForProcessing
        ' IsValidExcelColumns fills this list ByRef. A new list per file keeps one file's missing
        ' names out of the next file's message.
        Dim lstColumnNotFound As New List(Of String)

        ' A file missing any expected column goes to Error without importing anything. This also
        ' sets isErrorExists, so the final status is Failed.
        If IsValidExcelColumns(objXLSReadDS, lstColumnNotFound) = False Then
          ' The heading names the file, then each missing column follows on its own line. The same
          ' text goes to the on-screen log through excelString and to SyncErrorLog directly.
          excelString.AppendLine()
          excelString.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", excelFile, ControlChars.NewLine))

          SyncErrorLog.AppendLine()
          SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", excelFile, ControlChars.NewLine))

          For Each sCol In lstColumnNotFound
            excelString.AppendLine(String.Format("{0}", sCol))
            SyncErrorLog.AppendLine(String.Format("{0}", sCol))
          Next
          DoAddLog(excelString.ToString)

          ' The Error folder is created on first use. CreateDirectory also succeeds when the
          ' folder exists, so the Exists test only avoids a redundant call.
          If Not Directory.Exists(ErrorPath) Then
            Directory.CreateDirectory(ErrorPath)
          End If

          Try
            ' Copy with overwrite, then delete: a file of the same name already in Error is
            ' replaced. If the delete fails after the copy, the file stays in the watched folder
            ' and is picked up again on the next run.
            File.Copy(excelFile, Path.Combine(ErrorPath, Path.GetFileName(excelFile)), True)
            File.Delete(excelFile)
          Catch ex As Exception
            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", ErrorPath, ex.Message))
          End Try

          ' The run is marked as failed before Continue For. This file is never read for
          ' documents, and the run's final status is Failed even if every other file imports.
          isErrorExists = True
          Continue For
        End If

        ' Get Distinct AcSupInvoiceMID
        Dim DocumentNumList = (From row As DataRow In objXLSReadDS.Tables(0).Rows
                               Select row.Field(Of String)("AcSupInvoiceMID")).
                                         Distinct().
                                         ToList()

        ' DocumentNumList holds each AcSupInvoiceMID once, in order of first appearance in the
        ' sheet. Field(Of String) requires that column to hold text; a numeric-typed column
        ' throws, and the outer Catch aborts the run.
        Dim RunningNum = 0
        ' TotalRowNum counts distinct documents, not sheet rows. A sheet with 12 lines spread over
        ' 3 AcSupInvoiceMID values gives 3, and the progress text reads "[1/3 documents]" for the
        ' first.
        Dim TotalRowNum = DocumentNumList.Count
        ' Documents are handled one at a time in first-appearance order. Each is checked, built,
        ' saved and posted before the next one is looked at, so a later failure cannot undo an
        ' earlier document.
        For Each DocumentNum In DocumentNumList
          RunningNum += 1
          lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", DocumentNum, RunningNum.ToString("n0"), TotalRowNum.ToString("n0"))
          DoAddLog(lblProgress.Text)
          Application.DoEvents()

          ' A document already in the database is skipped, not updated, and the file can still go
          ' to Processed.
          If SmartIntegrationLib.IsExists_AcSupInvoiceMID(DocumentNum, myDBConnection) = False Then
            DoAddLog($"Creating New Document: {DocumentNum}")
            Application.DoEvents()

            ' Server-Side Filtering
            Dim view = New DataView(objXLSReadDS.Tables(0))

            ' The filter is built from a template with a named parameter, and the document number
            ' is supplied through SetParameter rather than written into the template text.
            Dim cmd As New SymeTra("[AcSupInvoiceMID] = @DocumentNumber#s")
            cmd.SetParameter("DocumentNumber", DocumentNum, True)

            ' The generated text is used as a DataView filter expression and is not sent to SQL
            ' Server, so it has to stay valid DataColumn expression syntax. The same filter is
            ' applied again below to pick up the document's lines.
            view.RowFilter = cmd.GenerateScript(False)

            ' Merge same row
            Dim cols As String() = {"AcSupInvoiceMID", "DocumentDate", "TaxType",
                                    "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID",
                                    "EInvoiceRegName_Supplier", "EInvoiceRegTIN_Supplier", "EInvoiceRegNumber_Supplier",
                                    "EInvoiceSupplierRegType", "EInvoiceRegSSTNumber_Supplier",
                                    "EInvoiceRegEmail_Supplier", "EInvoiceAddressLine0_Supplier", "EInvoiceAddressLine1_Supplier",
                                    "EInvoiceAddressLine2_Supplier",
                                    "EInvoiceAddressPostalZone_Supplier", "EInvoiceAddressCityName_Supplier",
                                    "AcEInvoiceAddressStateID_Supplier", "AcEInvoiceAddressCountryID_Supplier",
                                    "EInvoiceRegContactNumber_Supplier", "SupplierInvoiceNumber", "CurrencyCode", "CurrencyRate"}
            ' distinct False keeps every matching row, one per sheet line, limited to the header
            ' columns.
            Dim datatable = view.ToTable(False, cols)

            ' Rows that share AcSupInvoiceMID and DocumentDate collapse into one header row,
            ' which takes the first row's values for every other column, TaxType among them. A
            ' document whose lines differ in DocumentDate yields more than one group and is
            ' rejected below as a duplicate. So every line of one document must carry the same
            ' date.
            Dim result = datatable.AsEnumerable().
                GroupBy(Function(row) New With {
                  Key .AcSupInvoiceMID = row("AcSupInvoiceMID"),
                  Key .DocumentDate = row("DocumentDate")}).
                Select(Function(grp) grp.First())

            ' The grouped rows are copied back into datatable, replacing the per-line table. The
            ' view already limits the rows to one AcSupInvoiceMID, so the resulting row count
            ' equals the number of distinct DocumentDate values among the document's lines.
            datatable = result.CopyToDataTable()

            ' Get Lines Count (count rows)
            If datatable.Rows.Count > 1 Then
              ' For example, a document with three lines, two carrying one date and the third
              ' another, gives two groups. It is logged here and not imported, while the other
              ' documents in the file carry on.
              DoAddLog("----------------------------------------------------------------------------------------------------")
              DoAddLog(($"Record skipped due to Duplicate AcSupInvoiceMID within the Excel: {DocumentNum}"))
              DoAddLog("----------------------------------------------------------------------------------------------------" & vbNewLine)
              Application.DoEvents()

              ' The rest of the file carries on; only this document is dropped, and the run will
              ' end as Failed.
              isErrorExists = True
              isFileErrorExists = True
              Continue For

            Else
              ' Runs once, since the duplicate check above leaves a single header row.
              For Each datarow As DataRow In datatable.Rows
                ' Update header here (for each group)
                Dim DocumentDate As String = (datarow("DocumentDate").ToString())
                ' These values only feed the log; DoCalculate sets the supplier and term on the
                ' model itself.
                Dim AcSupplier As String = "SUPPLIER"
                ' These values are fixed text and are only logged. The same supplier and term are
                ' set independently inside DoCalculate.
                Dim AcTerm As String = "CASH"

                ' Reference and remark are empty here and appear only in the log as empty values.
                Dim DocumentDONumber As String = String.Empty
                Dim DocumentRemark As String = String.Empty

                DoAddLog(String.Format("Document Date: {0}", DocumentDate))
                DoAddLog(String.Format("Supplier ID : {0}", AcSupplier))
                DoAddLog(String.Format("AcTerm ID : {0}", AcTerm))
                DoAddLog(String.Format("Document Reference : {0}", DocumentDONumber))
                DoAddLog(String.Format("Document Remark : {0}", DocumentRemark))
                Application.DoEvents()

                ' The view variable is rebuilt over the whole sheet table and filtered again with
                ' the same parameterised expression, this time to read the line columns of the
                ' same rows.
                view = New DataView(objXLSReadDS.Tables(0))
                view.RowFilter = cmd.GenerateScript(False)

                Dim cols1 As String() = {"ItemRemark1", "ItemQuantity", "ItemUnitPrice", "ItemDiscountAmount",
                                         "TaxType", "ItemTaxAmount",
                                         "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID",
                                         "ItemGrossTotal", "ItemTotalPrice", "ItemRemark3"}
                ' Lines keep their sheet order; DoCalculate numbers ItemNo from 1 in that order.
                Dim datatable1 = view.ToTable(False, cols1)

                ' This counter only numbers the log lines. DoCalculate keeps its own ItemNo for
                ' the saved lines, and both count from 1 over the same rows in the same order.
                Dim ItemNo = 0
                ' This pass only logs each line; the amounts are read again and checked in
                ' DoCalculate. A cell that Convert.ToDecimal cannot parse logs its message here,
                ' and DoCalculate fails the document on it.
                For Each datarow1 As DataRow In datatable1.Rows

                  ItemNo += 1

                  ' Lines carry no stock item or unit of measure in this import. Both values are
                  ' empty in the log, and DoCalculate also stores them empty on every line.
                  Dim StockID As String = String.Empty
                  Dim StockUOM As String = String.Empty
                  Dim Description As String = datarow1("ItemRemark1").ToString
                  Dim Description3 As String = datarow1("ItemRemark3").ToString

                  ' The literal 0.0 is a Double constant converted to Decimal zero. A blank cell
                  ' leaves the value at zero.
                  Dim ItemQuantity As Decimal = 0.0
                  Dim ItemUnitPrice As Decimal = 0.0
                  Dim ItemDiscount As Decimal = 0.0

                  'ItemDiscountAmount
                  Dim TaxType As String = (datarow1("TaxType").ToString)

                  'ItemTaxAmount
                  Dim ItemTaxAmount As Decimal = 0.0

                  'ItemTotalPrice
                  Dim ItemTotalPrice As Decimal = 0.0

                  Dim ClassificationID As String = datarow1("AcEInvoiceItemClassificationID").ToString()

                  ' The four conversions share one Try and run in the order tax, quantity, unit
                  ' price, discount. If the tax cell fails, the other three are not converted and
                  ' log as 0, even when their cells are valid.
                  Try
                  ' Convert.ToDecimal parses a text cell with the current culture. Which decimal
                  ' and group separators are accepted therefore depends on the regional settings
                  ' of the machine running the task.
                  If String.IsNullOrEmpty(datarow1("ItemTaxAmount").ToString) = False Then
                    ItemTaxAmount = Convert.ToDecimal(datarow1("ItemTaxAmount"))
                  End If

                  If String.IsNullOrEmpty(datarow1("ItemQuantity").ToString) = False Then
                    ItemQuantity = Convert.ToDecimal(datarow1("ItemQuantity"))
                  End If

                  If String.IsNullOrEmpty(datarow1("ItemUnitPrice").ToString) = False Then
                    ItemUnitPrice = Convert.ToDecimal(datarow1("ItemUnitPrice"))
                  End If

                  If String.IsNullOrEmpty(datarow1("ItemDiscountAmount").ToString) = False Then
                    ItemDiscount = Convert.ToDecimal(datarow1("ItemDiscountAmount"))
                  End If
                  Catch exLog As Exception
                    ' Only the exception message is logged here. The line is still logged below
                    ' with whatever values were converted before the failure.
                    DoAddLog(exLog.Message)
                  End Try

                  DoAddLog(String.Format("   Item No: {0}", ItemNo.ToString))
                  DoAddLog(String.Format("   Stock ID: {0}", StockID))
                  DoAddLog(String.Format("   UOM ID: {0}", StockUOM))
                  DoAddLog(String.Format("   Item Remark 1 : {0}", Description))
                  DoAddLog(String.Format("   Item Remark 3 : {0}", Description3))
                  ' Quantity is formatted with no decimals. A quantity of 1.75 appears as 2 in the
                  ' log, while DoCalculate works with the full value.
                  DoAddLog(String.Format("   Quantity : {0}", ItemQuantity.ToString("N0")))
                  DoAddLog(String.Format("   Unit Price : {0}", ItemUnitPrice.ToString("N2")))
                  DoAddLog(String.Format("   Discount : {0}", ItemDiscount.ToString("N2")))
                  DoAddLog(String.Format("   Tax : {0}", TaxType))
                  ' Despite the "Amount" label, this is the line's tax amount. The line total is
                  ' not logged.
                  DoAddLog(String.Format("   Amount : {0}", ItemTaxAmount.ToString("N2")))
                  DoAddLog(String.Format("   Classification : {0}", ClassificationID))
                  Application.DoEvents()
                Next

                ' Fresh, empty models for each document. DoCalculate replaces them through its
                ' ByRef parameters on success, so nothing carries over from the previous document.
                Dim AcSupInvoiceMRow As New ValbeRo.EldeNix.DynaMod.Models.AcSupInvoiceM
                Dim AcSupInvoiceDRow As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupInvoiceD)
                Dim isCalculateOK As Boolean = False

                ' Receives only exception text from DoCalculate. A failed check leaves it empty
                ' and reports through ErrorMsg instead.
                Dim ErrorPelohor As String = ""

                ' datatable is the merged single header row and datatable1 the document's lines in
                ' sheet order. The company settings and API client are the single instances
                ' created for the whole run.
                isCalculateOK = DoCalculate(datatable,
                                            datatable1,
                                            AcSupInvoiceMRow,
                                            AcSupInvoiceDRow,
                                            CompanySetting,
                                            EInvoiceApiClient,
                                            ErrorPelohor
                                            )

                ' DoCalculate returns False both when a sheet check fails and when it throws, so
                ' isHasError has to be tested before isCalculateOK. A failed check sends the file
                ' to the Error folder; only an exception reaches the Throw below. Exit For leaves
                ' just this header loop. The remaining documents of the same file are still saved
                ' and posted, and documents saved earlier in the file stay in the database.
                If isHasError = True Then
                  DoAddLog("----------------------------------------------------------------------------------------------------")
                  DoAddLog(ErrorMsg)
                  SyncErrorLog.AppendLine($"{DocumentNum}: {ErrorMsg}")
                  isErrorExists = True
                  DoAddLog("----------------------------------------------------------------------------------------------------" & vbNewLine)
                  isHasError = False
                  ErrorMsg = ""
                  ' Marks the current file for the Error folder. It is reset after the file is
                  ' moved, so the next file starts unmarked.
                  isMoveToError = True
                  Exit For
                End If

                If isCalculateOK = False Then
                  ' A thrown exception here, or after a failed save or post, leaves DoSyncData
                  ' through its outer Catch. The current file is neither moved nor deleted, later
                  ' files wait for the next run, and the status becomes Failed. A date or amount
                  ' that does not convert took the isHasError path above.
                  Throw New Exception(ErrorPelohor)
                Else
                  ' Save and post run per document, so each document is committed before the next
                  ' one is read.
                  lblProgress.Text = String.Format("Saving document: {0}...", DocumentNum)
                  DoAddLog(lblProgress.Text)
                  Application.DoEvents()
                  Dim ErrMsgArray1 As String = String.Empty
                  ' datatable is passed along so that the save can take the supplier e-invoice
                  ' columns from its first row.
                  Dim isSaveOK As Boolean = DoSaveToDatabase(
                    AcSupInvoiceMRow, AcSupInvoiceDRow, ErrMsgArray1, datatable)

                  ' A failed save throws before posting, so posting is never attempted for a
                  ' document whose insert did not commit.
                  If isSaveOK = False Then Throw New Exception(ErrMsgArray1)

                  lblProgress.Text = String.Format("Posting document: {0}...", DocumentNum)
                  DoAddLog(lblProgress.Text)
                  Application.DoEvents()

                  Dim ErrMsgArray15 As String = String.Empty
                  ' Posting is called only after a successful save, with the same header model.
                  ' Only its AcSupInvoiceMID reaches the stored procedure.
                  Dim isPostOK As Boolean = DoPostingTransaction(
                    AcSupInvoiceMRow, ErrMsgArray15)

                  If isPostOK = False Then Throw New Exception(ErrMsgArray15)
                End If

              Next
            End If
          Else
            ' This skip sets no error flag. A file whose documents all exist already ends up in
            ' Processed, and the run can still end as Success.
            DoAddLog($"Record skipped due to Document already exists: {DocumentNum}")
            Application.DoEvents()
          End If
        Next

        ' isMoveToError is set when any document in the file failed a check. Documents before and
        ' after it in the same file may already be saved and posted.
        If isMoveToError = True Then
          'move current file to Error folder, then skip to next file.

          If Not Directory.Exists(ErrorPath) Then
            Directory.CreateDirectory(ErrorPath)
          End If

          Try
            ' If the delete fails here, the next run reads the file again. Documents saved from it
            ' this time are then skipped as already existing, and only the documents not yet in
            ' the database are checked again.
            File.Copy(excelFile, Path.Combine(ErrorPath, Path.GetFileName(excelFile)), True)
            File.Delete(excelFile)
          Catch ex As Exception
            ' A failed move to Error is only written to SyncErrorLog. Unlike the Processed branch
            ' it does not touch SyncStatus or isErrorExists here, but isErrorExists is already
            ' True from the failed check.
            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", ErrorPath, ex.Message))
          End Try

          ' Without this reset, every later file in the run would also be sent to Error, whatever
          ' its contents.
          isMoveToError = False
        Else
          'move current file to Completed folder, then skip to next file.

          If Not Directory.Exists(CompletedPath) Then
            Directory.CreateDirectory(CompletedPath)
          End If

          Try
            ' The copy overwrites any file of the same name already in Processed, so only the
            ' latest copy of a repeated file name is kept there.
            File.Copy(excelFile, Path.Combine(CompletedPath, Path.GetFileName(excelFile)), True)
            ' A file with a document skipped as a duplicate is copied to Processed but left in the
            ' import folder.
            If Not isFileErrorExists Then
              File.Delete(excelFile)
            End If
          Catch ex As Exception
            ' A failed move to Processed is logged, also to SyncErrorLog, and fails the run; the
            ' file stays where it was.
            DoAddLog(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", CompletedPath, ex.Message))
            ' This status is overwritten when the next file's iteration starts. The status that
            ' counts is the one set after the loop from isErrorExists, which is set on the next
            ' line.
            Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
            isErrorExists = True
            Application.DoEvents()
          End Try
        End If
      Next

      ' The final status reflects files sent to Error for missing columns, duplicate documents,
      ' failed checks and failed moves to Processed.
      If isErrorExists = False Then
        ' Reached only when no file failed its column check, no document was a duplicate or failed
        ' a check, and every move to Processed succeeded. Documents skipped because they already
        ' exist do not prevent it.
        lblProgress.Text = $"Process completed."
        Application.DoEvents()

        Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
      Else
        lblProgress.Text = $"Process completed with errors."
        Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
        Application.DoEvents()
      End If

    Catch ex As Exception
      ' Failed set here is final for the run, because the file loop is not resumed. The message
      ' appended is the one carried by the exception, such as the DoCalculate, save or post error
      ' text.
      lblProgress.Text = $"Process completed with errors."
      Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
      SyncErrorLog.AppendLine(ex.Message)
      Application.DoEvents()
    End Try
  End Sub


  ''' <summary>
  ''' Builds one supplier invoice header and its lines from the merged header table and the
  ''' document's line rows, checking tax codes, currency and line amounts on the way. It returns
  ''' True with both ByRef outputs filled. It returns False in two ways: an exception sets
  ''' paramError, while a failed check sets isHasError and ErrorMsg and leaves paramError untouched.
  ''' Nothing is written to the database here apart from the currency and tax lookups.
  ''' </summary>
  Private Function DoCalculate(
    ByVal paramCusInvoiceM As DataTable,
    ByVal paramCusInvoiceD As DataTable,
    ByRef paramAcSupInvoiceM As ValbeRo.EldeNix.DynaMod.Models.AcSupInvoiceM,
    ByRef paramAcSupInvoiceD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupInvoiceD),
    paramCompanySetting As SmartCompanySystemSetting,
    paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
    ByRef paramError As String
  ) As Boolean
    ' Stays False until the last step of the Try. Every GoTo exit and the Catch leave it False.
    Dim ReturnResult As Boolean = False

    ' The shared settings object for the run; nothing in this function changes it.
    Dim mySmartCompanySetting As SmartCompanySystemSetting = paramCompanySetting

    Try
      ' Create and edit stamps on the header and the lines use this fixed user ID and one
      ' timestamp taken per document.
      Dim UserID = "SMART" 'myUserId
      Dim UserDate = Now

      For Each cRow As DataRow In paramCusInvoiceM.Rows
        Dim myAcCompanyID As String = AcCompanyID
        Dim AcSupInvoiceMID As String

        ' The raw cell text becomes the header key, the e-invoice document number and each line's
        ' AcSupInvoiceMID.
        AcSupInvoiceMID = cRow("AcSupInvoiceMID").ToString
        ' The cell text must be exactly dd/MM/yyyy with the day first. A value with a time part,
        ' or in another order, throws into the Catch below, which fails the document.
        Dim DocumentDate As Date = Date.ParseExact(cRow("DocumentDate").ToString, "dd/MM/yyyy", CultureInfo.InvariantCulture)

        Dim AcLocationID = mySmartCompanySetting.AcLocationID 'INTEGRATION
        ' Every imported invoice is booked to supplier account "SUPPLIER" on "CASH" terms. The
        ' actual supplier is identified only by the e-invoice fields taken from the sheet.
        Dim AcSupplierID As String = "SUPPLIER"
        Dim AcTermID As String = "CASH"
        ' No sheet column feeds the delivery order number or the two remarks. RefDocumentNo and
        ' DocumentRemark are therefore saved empty.
        Dim SupplierDONumber As String = String.Empty
        Dim SupplierInvoiceNumber As String = String.Empty
        Dim AcCurrencyID As String
        Dim CurrencyRate As Decimal
        Dim Remark1 As String = String.Empty
        Dim Remark2 As String = String.Empty

        ' The currency code is taken as written, untrimmed. The same text is looked up in
        ' AcCurrency and stored both on the header and as the e-invoice currency.
        AcCurrencyID = cRow("CurrencyCode").ToString
        ' CDec parses the text with the current culture. A blank or unparsable rate throws before
        ' the currency lookup, which aborts the run rather than sending the file to Error.
        CurrencyRate = CDec(cRow("CurrencyRate").ToString)

        '------------------
        ' Specially for AP Invoice
        SupplierInvoiceNumber = cRow("SupplierInvoiceNumber").ToString
        ' A blank SupplierInvoiceNumber falls back to the document number.
        If String.IsNullOrEmpty(SupplierInvoiceNumber) Then SupplierInvoiceNumber = cRow("AcSupInvoiceMID").ToString

        ' A blank CurrencyCode skips the lookup and leaves AcCurrencyID empty. A code not found in
        ' AcCurrency fails the file.
        If cRow.Table.Columns.IndexOf("CurrencyCode") >= 0 Then
          ' For a blank code no lookup is made, and the header is saved with an empty
          ' AcCurrencyID.
          If cRow("CurrencyCode").ToString <> String.Empty Then
            Dim dt_Curr As New DataTable
            ' The query result is only counted, not read. Any row returned for the code passes the
            ' check.
            Dim MySqlDtCurr As New SymeTra("SELECT AcCurrencyID FROM AcCurrency WHERE AcCurrencyID=@AcCurrencyID#s")

            ' The code is supplied as a named parameter, and GenerateScript on the next line
            ' produces the SQL text that the adapter runs.
            MySqlDtCurr.SetParameter("AcCurrencyID", cRow("CurrencyCode").ToString, True)
            Dim mySqlCmdCurr As String = MySqlDtCurr.GenerateScript(False)
            ' Fill opens the shared connection, which is closed at this point, runs the query and
            ' closes it again. The connection is never left open between lookups.
            Using da As New SqlClient.SqlDataAdapter(mySqlCmdCurr, myConnection)
              da.Fill(dt_Curr)
              Application.DoEvents()
            End Using
            ' Zero rows means the code is not in AcCurrency.
            If dt_Curr.Rows.Count = 0 Then
              isHasError = True
              ErrorMsg = "Currency Code not found in DB, Import failed."
              ' GoTo jumps past the Catch straight to EndProcess. The False result then carries
              ' its reason in ErrorMsg, and the caller sends the file to Error.
              GoTo EndProcess
            End If
          End If
        End If
        '------------------

        Dim bAcSupInvoiceMRow As New ValbeRo.EldeNix.DynaMod.Models.AcSupInvoiceM
        ' Lines are collected here and handed back to the caller only after every line has passed
        ' its checks.
        Dim bAcSupInvoiceDList As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupInvoiceD)

        Dim bSmartEInvoiceRestApiClientManager As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
        Dim oSupplier As New AcSupplier(AcSupplierID, myConnection)

        bAcSupInvoiceMRow.AcSupInvoiceMID = AcSupInvoiceMID
        bAcSupInvoiceMRow.AcSupplierID = AcSupplierID
        bAcSupInvoiceMRow.AcLocationID = AcLocationID
        ' DocumentDate is the parsed date with no time part; GSTDocumentDate and EInvoiceDate
        ' below reuse it.
        bAcSupInvoiceMRow.DocumentDate = DocumentDate
        bAcSupInvoiceMRow.AcTermID = AcTermID
        bAcSupInvoiceMRow.SupplierDONumber = SupplierDONumber
        bAcSupInvoiceMRow.SupplierInvoiceNumber = SupplierInvoiceNumber
        ' These totals start at zero and are overwritten by the sums after the line loop.
        bAcSupInvoiceMRow.DocumentItemGrossTotal = 0.0
        bAcSupInvoiceMRow.DocumentItemDiscountTotal = 0.0
        bAcSupInvoiceMRow.DocumentItemTaxTotal = 0.0
        bAcSupInvoiceMRow.DocumentItemTotalPrice = 0.0
        bAcSupInvoiceMRow.DocumentDiscountType = String.Empty
        bAcSupInvoiceMRow.DocumentDiscountAmount = 0.0
        bAcSupInvoiceMRow.DocumentNetAmount = 0.0
        bAcSupInvoiceMRow.DocumentCentBalance = 0.0
        bAcSupInvoiceMRow.DocumentFinalAmount = 0.0
        bAcSupInvoiceMRow.AcCurrencyID = AcCurrencyID
        bAcSupInvoiceMRow.CurrencyRate = CurrencyRate
        bAcSupInvoiceMRow.DocumentLocalItemTaxTotal = 0.0
        bAcSupInvoiceMRow.DocumentLocalItemTotalPrice = 0.0
        bAcSupInvoiceMRow.DocumentLocalDiscountAmount = 0.0
        bAcSupInvoiceMRow.DocumentLocalNetAmount = 0.0
        bAcSupInvoiceMRow.DocumentLocalCentBalance = 0.0
        bAcSupInvoiceMRow.DocumentLocalFinalAmount = 0.0
        bAcSupInvoiceMRow.RefDocumentNo = Remark1
        bAcSupInvoiceMRow.DocumentRemark = Remark2
        bAcSupInvoiceMRow.ExtraRemark1 = String.Empty
        bAcSupInvoiceMRow.ExtraRemark2 = String.Empty
        bAcSupInvoiceMRow.ExtraRemark3 = String.Empty
        bAcSupInvoiceMRow.ExtraRemark4 = String.Empty
        bAcSupInvoiceMRow.DocumentNote = String.Empty
        ' A new document is saved as not cancelled, and with Stamp 0 set below.
        bAcSupInvoiceMRow.IsCancel = "N"
        bAcSupInvoiceMRow.CreateBy = UserID
        bAcSupInvoiceMRow.CreateDate = UserDate
        bAcSupInvoiceMRow.EditBy = UserID
        bAcSupInvoiceMRow.EditDate = UserDate
        bAcSupInvoiceMRow.Stamp = 0
        bAcSupInvoiceMRow.DocumentIsGSTSelfBilled = "N"
        bAcSupInvoiceMRow.DocumentGSTSelfBilledApprovalNumber = String.Empty
        bAcSupInvoiceMRow.ImportDeclarationNumber = String.Empty
        ' The company of the running task, as for every line below.
        bAcSupInvoiceMRow.AcCompanyID = myAcCompanyID
        bAcSupInvoiceMRow.IsEnableGST = "N"
        bAcSupInvoiceMRow.DocumentItemGrossTotalWithGST = 0.0
        bAcSupInvoiceMRow.DocumentItemGrossTotalWithoutGST = 0.0
        bAcSupInvoiceMRow.DocumentItemDiscountAmountWithGST = 0.0
        bAcSupInvoiceMRow.DocumentItemDiscountAmountWithoutGST = 0.0
        bAcSupInvoiceMRow.DocumentItemTotalPriceWithGST = 0.0
        bAcSupInvoiceMRow.DocumentItemTotalPriceWithoutGST = 0.0
        bAcSupInvoiceMRow.DocumentItemGSTAmount = 0.0
        bAcSupInvoiceMRow.DocumentItemLocalGSTAmount = 0.0
        bAcSupInvoiceMRow.DocumentLocalItemGrossTotal = 0.0
        bAcSupInvoiceMRow.DocumentLocalItemGrossTotalWithGST = 0.0
        bAcSupInvoiceMRow.DocumentLocalItemGrossTotalWithoutGST = 0.0
        bAcSupInvoiceMRow.DocumentLocalItemDiscountTotalWithGST = 0.0
        bAcSupInvoiceMRow.DocumentLocalItemDiscountTotalWithoutGST = 0.0
        ' Ledger accounts, department and job all come from the company settings loaded once per
        ' run, so every document in the run carries the same values.
        bAcSupInvoiceMRow.AccountNoTrade = mySmartCompanySetting.AccountNoTradeCreditorControl
        bAcSupInvoiceMRow.AcAccountDepartmentID = mySmartCompanySetting.AcAccountDepartmentID
        bAcSupInvoiceMRow.AcAccountJobID = mySmartCompanySetting.AcAccountJobID
        bAcSupInvoiceMRow.AccountNoDiscount = mySmartCompanySetting.AccountNoSalesDiscount
        bAcSupInvoiceMRow.AccountNoTax = mySmartCompanySetting.AccountNoSalesTax
        bAcSupInvoiceMRow.DocumentItemGSTAdjustmentAmount = 0.0
        bAcSupInvoiceMRow.DocumentItemLocalGSTAdjustmentAmount = 0.0
        bAcSupInvoiceMRow.DocumentItemGSTSystemAmount = 0.0
        bAcSupInvoiceMRow.DocumentItemLocalGSTSystemAmount = 0.0
        ' The document-discount tax code is the company's purchase standard-rate code from the
        ' settings.
        bAcSupInvoiceMRow.AcTaxIDDocumentDiscount = mySmartCompanySetting.AcTaxIDPurchaseStandardRate
        bAcSupInvoiceMRow.DocumentDiscountIsGSTInclusive = "Y"
        bAcSupInvoiceMRow.DocumentDiscountGSTPercent = 0.0
        bAcSupInvoiceMRow.DocumentDiscountGSTAmount = 0.0
        bAcSupInvoiceMRow.DocumentLocalDiscountGSTAmount = 0.0
        bAcSupInvoiceMRow.DocumentDiscountAmountWithGST = 0.0
        bAcSupInvoiceMRow.DocumentDiscountAmountWithoutGST = 0.0
        bAcSupInvoiceMRow.DocumentLocalDiscountAmountWithGST = 0.0
        bAcSupInvoiceMRow.DocumentLocalDiscountAmountWithoutGST = 0.0
        bAcSupInvoiceMRow.DocumentTotalGSTAmount = 0.0
        bAcSupInvoiceMRow.DocumentTotalLocalGSTAmount = 0.0
        bAcSupInvoiceMRow.AccountNoGSTForDiscount = mySmartCompanySetting.AccountNoGSTInputControl
        bAcSupInvoiceMRow.IsDeferredGST = "N"
        ' The GST document date follows the document date.
        bAcSupInvoiceMRow.GSTDocumentDate = DocumentDate
        bAcSupInvoiceMRow.AcPurchaseGroupMID = "SYSTEM"
        bAcSupInvoiceMRow.DocumentItemGSTAdjustmentAmount_SRCA_C = 0.0
        bAcSupInvoiceMRow.DocumentItemLocalGSTAdjustmentAmount_SRCA_C = 0.0
        bAcSupInvoiceMRow.SSTExemptionCertNumber = String.Empty
        bAcSupInvoiceMRow.IsEnableSVT = "N"
        bAcSupInvoiceMRow.IsEnableSLT = "N"
        ' The flag depends on the document date, not on the date of the run.
        If mySmartCompanySetting.IsEInvoiceMYSEffective(DocumentDate) = True Then
          bAcSupInvoiceMRow.IsEnableEInvoiceMYS = "Y"
        Else
          bAcSupInvoiceMRow.IsEnableEInvoiceMYS = "N"
        End If
        ' Every imported document starts in flow "Open", with empty status IDs.
        bAcSupInvoiceMRow.AcEInvoiceDocumentFlowID = "Open"
        bAcSupInvoiceMRow.AcEInvoiceDocumentStatusID = String.Empty
        bAcSupInvoiceMRow.AcEInvoiceDocumentOverallStatusID = String.Empty
        ' Unset dates stay Nothing on the model and are written as NULL by DoSaveToDatabase.
        bAcSupInvoiceMRow.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
        bAcSupInvoiceMRow.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
        bAcSupInvoiceMRow.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
        bAcSupInvoiceMRow.EInvoiceEligibleSubmitDateFrom = Nothing
        bAcSupInvoiceMRow.EInvoiceEligibleSubmitDateTo = Nothing
        bAcSupInvoiceMRow.EInvoiceEligibleScheduledSubmitDate = Nothing
        bAcSupInvoiceMRow.EInvoiceEligibleRequestRejectDateFrom = Nothing
        bAcSupInvoiceMRow.EInvoiceEligibleRequestRejectDateTo = Nothing
        bAcSupInvoiceMRow.EInvoiceEligibleCancelDateFrom = Nothing
        bAcSupInvoiceMRow.EInvoiceEligibleCancelDateTo = Nothing
        bAcSupInvoiceMRow.IsConsolidatedEInvoice = "N"
        bAcSupInvoiceMRow.EInvoiceDocumentNumber_Consolidated = Nothing
        ' Supplier fields are filled from the company's own registration here. On save,
        ' DoSaveToDatabase replaces the supplier name, TIN, registration number and type, SST
        ' number, email, address and contact number with the values from the sheet.
        bAcSupInvoiceMRow.EInvoiceRegName_Supplier = mySmartCompanySetting.EInvoiceRegName 'MY_EINV_REGNAME
        ' The buyer is the company itself. All _Buyer fields below come from the company settings
        ' and are saved exactly as set here.
        bAcSupInvoiceMRow.EInvoiceRegName_Buyer = mySmartCompanySetting.EInvoiceRegName 'MY_EINV_REGNAME
        bAcSupInvoiceMRow.EInvoiceRegTIN_Supplier = mySmartCompanySetting.EInvoiceRegTIN 'MY_EINV_TIN
        bAcSupInvoiceMRow.EInvoiceRegNumber_Supplier = mySmartCompanySetting.EInvoiceRegNumber 'MY_EINV_ID4
        bAcSupInvoiceMRow.EInvoiceSupplierIsMalaysian = mySmartCompanySetting.EInvoiceIsMalaysian
        bAcSupInvoiceMRow.EInvoiceSupplierRegType = mySmartCompanySetting.EInvoiceRegType
        bAcSupInvoiceMRow.EInvoiceSupplierRegNumber_NRIC = mySmartCompanySetting.EInvoiceRegNumber_NRIC
        bAcSupInvoiceMRow.EInvoiceSupplierRegNumber_PASSPORT = mySmartCompanySetting.EInvoiceRegNumber_PASSPORT
        bAcSupInvoiceMRow.EInvoiceSupplierRegNumber_BRN = mySmartCompanySetting.EInvoiceRegNumber_BRN
        bAcSupInvoiceMRow.EInvoiceSupplierRegNumber_ARMY = mySmartCompanySetting.EInvoiceRegNumber_ARMY
        ' The "NA" default only survives in the buyer SST number; the supplier SST column is taken
        ' from the sheet on save.
        If String.IsNullOrEmpty(mySmartCompanySetting.EInvoiceRegSSTNumber) = False Then
          bAcSupInvoiceMRow.EInvoiceRegSSTNumber_Supplier = mySmartCompanySetting.EInvoiceRegSSTNumber 'MY_EINV_SST_NO
        Else
          bAcSupInvoiceMRow.EInvoiceRegSSTNumber_Supplier = "NA"
        End If
        If String.IsNullOrEmpty(mySmartCompanySetting.EInvoiceRegTourismTaxRegNumber) = False Then
          ' The tourism tax number falls back to "NA" when the company has none. This value is
          ' saved, because the sheet has no tourism tax column.
          bAcSupInvoiceMRow.EInvoiceRegTourismTaxRegNumber_Supplier = mySmartCompanySetting.EInvoiceRegTourismTaxRegNumber
        Else
          bAcSupInvoiceMRow.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
        End If
        bAcSupInvoiceMRow.EInvoiceRegEmail_Supplier = mySmartCompanySetting.EInvoiceRegEmail
        bAcSupInvoiceMRow.AcEInvoiceSupplierMSICID_Supplier = mySmartCompanySetting.AcEInvoiceSupplierMSICID
        bAcSupInvoiceMRow.EInvoiceRegBusinessActivityDescription_Supplier = mySmartCompanySetting.EInvoiceRegBusinessActivityDescription

        bAcSupInvoiceMRow.EInvoiceRegTIN_Buyer = mySmartCompanySetting.EInvoiceRegTIN 'MY_EINV_TIN
        bAcSupInvoiceMRow.EInvoiceRegNumber_Buyer = mySmartCompanySetting.EInvoiceRegNumber 'MY_EINV_ID4
        bAcSupInvoiceMRow.EInvoiceBuyerIsMalaysian = mySmartCompanySetting.EInvoiceIsMalaysian
        bAcSupInvoiceMRow.EInvoiceBuyerRegType = mySmartCompanySetting.EInvoiceRegType
        bAcSupInvoiceMRow.EInvoiceBuyerRegNumber_NRIC = mySmartCompanySetting.EInvoiceRegNumber_NRIC
        bAcSupInvoiceMRow.EInvoiceBuyerRegNumber_PASSPORT = mySmartCompanySetting.EInvoiceRegNumber_PASSPORT
        bAcSupInvoiceMRow.EInvoiceBuyerRegNumber_BRN = mySmartCompanySetting.EInvoiceRegNumber_BRN
        bAcSupInvoiceMRow.EInvoiceBuyerRegNumber_ARMY = mySmartCompanySetting.EInvoiceRegNumber_ARMY
        If String.IsNullOrEmpty(mySmartCompanySetting.EInvoiceRegSSTNumber) = False Then
          bAcSupInvoiceMRow.EInvoiceRegSSTNumber_Buyer = mySmartCompanySetting.EInvoiceRegSSTNumber 'MY_EINV_SST_NO
        Else
          bAcSupInvoiceMRow.EInvoiceRegSSTNumber_Buyer = "NA"
        End If
        bAcSupInvoiceMRow.EInvoiceRegEmail_Buyer = mySmartCompanySetting.EInvoiceRegEmail
        bAcSupInvoiceMRow.EInvoiceAddressLine0_Supplier = mySmartCompanySetting.EInvoiceAddressLine0
        bAcSupInvoiceMRow.EInvoiceAddressLine1_Supplier = mySmartCompanySetting.EInvoiceAddressLine1
        bAcSupInvoiceMRow.EInvoiceAddressLine2_Supplier = mySmartCompanySetting.EInvoiceAddressLine2
        bAcSupInvoiceMRow.EInvoiceAddressPostalZone_Supplier = mySmartCompanySetting.EInvoiceAddressPostalZone
        bAcSupInvoiceMRow.EInvoiceAddressCityName_Supplier = mySmartCompanySetting.EInvoiceAddressCityName
        bAcSupInvoiceMRow.AcEInvoiceAddressStateID_Supplier = mySmartCompanySetting.AcEInvoiceAddressStateID
        bAcSupInvoiceMRow.AcEInvoiceAddressCountryID_Supplier = mySmartCompanySetting.AcEInvoiceAddressCountryID
        bAcSupInvoiceMRow.EInvoiceAddressLine0_Buyer = mySmartCompanySetting.EInvoiceAddressLine0
        bAcSupInvoiceMRow.EInvoiceAddressLine1_Buyer = mySmartCompanySetting.EInvoiceAddressLine1
        bAcSupInvoiceMRow.EInvoiceAddressLine2_Buyer = mySmartCompanySetting.EInvoiceAddressLine2
        bAcSupInvoiceMRow.EInvoiceAddressPostalZone_Buyer = mySmartCompanySetting.EInvoiceAddressPostalZone
        bAcSupInvoiceMRow.EInvoiceAddressCityName_Buyer = mySmartCompanySetting.EInvoiceAddressCityName
        bAcSupInvoiceMRow.AcEInvoiceAddressStateID_Buyer = mySmartCompanySetting.AcEInvoiceAddressStateID
        bAcSupInvoiceMRow.AcEInvoiceAddressCountryID_Buyer = mySmartCompanySetting.AcEInvoiceAddressCountryID
        bAcSupInvoiceMRow.EInvoiceRegContactNumber_Supplier = mySmartCompanySetting.EInvoiceRegContactNumber
        bAcSupInvoiceMRow.EInvoiceRegContactNumber_Buyer = mySmartCompanySetting.EInvoiceRegContactNumber
        ' The version comes from the client created once per run, so every document in the run
        ' gets the same value.
        bAcSupInvoiceMRow.EInvoiceVersion = bSmartEInvoiceRestApiClientManager.EInvoiceVersion
        ' Every imported document carries this fixed type code.
        bAcSupInvoiceMRow.AcEInvoiceDocumentTypeID = "11"
        ' The e-invoice document number is the same as the imported document number.
        bAcSupInvoiceMRow.EInvoiceDocumentNumber = bAcSupInvoiceMRow.AcSupInvoiceMID
        bAcSupInvoiceMRow.EInvoiceValidationUUID_Original = String.Empty
        bAcSupInvoiceMRow.EInvoiceCancelReason = String.Empty
        ' EInvoiceDate is the document date.
        bAcSupInvoiceMRow.EInvoiceDate = DocumentDate
        ' The date part comes from the document and the time of day from the clock when the model
        ' is built.
        bAcSupInvoiceMRow.EInvoiceDateTime = New DateTime(DocumentDate.Year, DocumentDate.Month, DocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
        bAcSupInvoiceMRow.EInvoiceIssuerDigitalSignature = String.Empty
        ' The e-invoice currency and rate repeat the header's currency and rate.
        bAcSupInvoiceMRow.AcEInvoiceCurrencyID = AcCurrencyID
        bAcSupInvoiceMRow.EInvoiceCurrencyRate = CurrencyRate
        bAcSupInvoiceMRow.AcEInvoiceBillingFrequencyID = String.Empty
        bAcSupInvoiceMRow.EInvoiceBillingPeriodStartDate = Nothing
        bAcSupInvoiceMRow.EInvoiceBillingPeriodEndDate = Nothing
        ' The document-level e-invoice tax type is fixed at "06" regardless of the lines. The same
        ' code is required below on any line that has no tax code.
        bAcSupInvoiceMRow.AcEInvoiceItemTaxTypeID_Document = "06"
        ' These e-invoice amounts start at zero. The totals from excluding tax through payable are
        ' recomputed after the line loop, while the per-tax-type amounts are set to zero again
        ' there.
        bAcSupInvoiceMRow.EInvoiceDocumentTaxAmountPerTaxType = 0.0
        bAcSupInvoiceMRow.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0
        bAcSupInvoiceMRow.EInvoiceDocumentTaxExemptionDetails = Nothing
        bAcSupInvoiceMRow.EInvoiceDocumentAmountExemptedFromTax = 0.0
        bAcSupInvoiceMRow.EInvoiceTotalExcludingTax = 0.0
        bAcSupInvoiceMRow.EInvoiceTotalIncludingTax = 0.0
        bAcSupInvoiceMRow.EInvoiceTotalNetAmount = 0.0
        bAcSupInvoiceMRow.EInvoiceTotalDiscountValue = 0.0
        bAcSupInvoiceMRow.EInvoiceTotalFeeChargeAmount = 0.0
        bAcSupInvoiceMRow.EInvoiceTotalTaxAmount = 0.0
        bAcSupInvoiceMRow.EInvoiceTotalPayableAmount = 0.0
        bAcSupInvoiceMRow.EInvoiceRoundingAmount = 0.0
        bAcSupInvoiceMRow.AcEInvoicePaymentModeID = String.Empty
        bAcSupInvoiceMRow.EInvoiceSupplierBankAccountNumber = String.Empty
        bAcSupInvoiceMRow.EInvoicePaymentTerms = String.Empty
        bAcSupInvoiceMRow.EInvoicePrePaymentAmount = 0.0
        bAcSupInvoiceMRow.EInvoicePrePaymentDate = Nothing
        bAcSupInvoiceMRow.EInvoicePrePaymentDateTime = Nothing
        bAcSupInvoiceMRow.EInvoicePrePaymentReferenceNumber = Nothing
        bAcSupInvoiceMRow.EInvoiceBillReferenceNumber = Nothing
        ' No shipping recipient is used: the flag is "N" and billing equals shipping. The
        ' recipient type "BRN" and the Malaysian flag "Y" are defaults, and every other recipient
        ' field is empty.
        bAcSupInvoiceMRow.EInvoiceIsShippingRecipientApplicable = "N"
        bAcSupInvoiceMRow.EInvoiceIsBillingSameAsShipping = "Y"
        bAcSupInvoiceMRow.EInvoiceShippingRecipientName = String.Empty
        bAcSupInvoiceMRow.EInvoiceShippingRecipientAddressLine0 = String.Empty
        bAcSupInvoiceMRow.EInvoiceShippingRecipientAddressLine1 = String.Empty
        bAcSupInvoiceMRow.EInvoiceShippingRecipientAddressLine2 = String.Empty
        bAcSupInvoiceMRow.EInvoiceShippingRecipientAddressPostalZone = String.Empty
        bAcSupInvoiceMRow.EInvoiceShippingRecipientAddressCityName = String.Empty
        bAcSupInvoiceMRow.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
        bAcSupInvoiceMRow.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
        bAcSupInvoiceMRow.EInvoiceShippingRecipientTIN = String.Empty
        bAcSupInvoiceMRow.EInvoiceShippingRecipientRegNumber = String.Empty
        bAcSupInvoiceMRow.EInvoiceShippingRecipientIsMalaysian = "Y"
        bAcSupInvoiceMRow.EInvoiceShippingRecipientRegType = "BRN"
        bAcSupInvoiceMRow.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
        bAcSupInvoiceMRow.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
        bAcSupInvoiceMRow.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
        bAcSupInvoiceMRow.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
        bAcSupInvoiceMRow.EInvoiceCustomsFormReferenceNumber = String.Empty
        bAcSupInvoiceMRow.EInvoiceIncoterms = String.Empty
        bAcSupInvoiceMRow.EInvoiceFreeTradeAgreement = String.Empty
        bAcSupInvoiceMRow.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
        bAcSupInvoiceMRow.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
        bAcSupInvoiceMRow.EInvoiceAdditionalDiscountAmount = 0.0
        bAcSupInvoiceMRow.EInvoiceAdditionalFeeAmount = 0.0
        bAcSupInvoiceMRow.EInvoiceOtherChargesIsEnabled = "N"
        bAcSupInvoiceMRow.EInvoiceOtherChargesAmount = 0.0
        bAcSupInvoiceMRow.EInvoiceOtherChargesReason = String.Empty
        ' All submission, validation, cancel and process tracking fields start empty, "N" or
        ' Nothing, because the invoice has not been submitted anywhere yet.
        bAcSupInvoiceMRow.EInvoiceSubmissionUUID = String.Empty
        bAcSupInvoiceMRow.EInvoiceValidationUUID = String.Empty
        bAcSupInvoiceMRow.EInvoiceValidationDateTime = Nothing
        bAcSupInvoiceMRow.EInvoiceValidationDate = Nothing
        bAcSupInvoiceMRow.EInvoiceValidationLink = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionDocumentUUID = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionDocumentIsRejected = "N"
        bAcSupInvoiceMRow.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionRequestDate = Nothing
        bAcSupInvoiceMRow.EInvoiceSubmissionRequestBy = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionRequestBody = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionResponseDate = Nothing
        bAcSupInvoiceMRow.EInvoiceSubmissionResponseBy = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionResponseBody = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionResponseIsError = "N"
        bAcSupInvoiceMRow.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionResponseErrorCode = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionResponseErrorMessage = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionResponseErrorTarget = String.Empty
        bAcSupInvoiceMRow.EInvoiceSubmissionResponseErrorDetails = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionRequestDate = Nothing
        bAcSupInvoiceMRow.EInvoiceGetSubmissionRequestBy = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionRequestBody = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionResponseDate = Nothing
        bAcSupInvoiceMRow.EInvoiceGetSubmissionResponseBy = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionResponseBody = Nothing
        bAcSupInvoiceMRow.EInvoiceGetSubmissionResponseIsError = "N"
        bAcSupInvoiceMRow.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionResponseErrorCode = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentCount = 0
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentTotalSales = 0.0
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0.0
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentNetAmount = 0.0
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentTotal = 0.0
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
        bAcSupInvoiceMRow.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
        bAcSupInvoiceMRow.EInvoiceCancelRequestDate = Nothing
        bAcSupInvoiceMRow.EInvoiceCancelRequestBy = String.Empty
        bAcSupInvoiceMRow.EInvoiceCancelRequestBody = String.Empty
        bAcSupInvoiceMRow.EInvoiceCancelResponseDate = Nothing
        bAcSupInvoiceMRow.EInvoiceCancelResponseBy = String.Empty
        bAcSupInvoiceMRow.EInvoiceCancelResponseBody = String.Empty
        bAcSupInvoiceMRow.EInvoiceCancelResponseIsError = "N"
        bAcSupInvoiceMRow.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
        bAcSupInvoiceMRow.EInvoiceCancelResponseErrorCode = String.Empty
        bAcSupInvoiceMRow.EInvoiceCancelResponseErrorMessage = String.Empty
        bAcSupInvoiceMRow.EInvoiceCancelResponseErrorTarget = String.Empty
        bAcSupInvoiceMRow.EInvoiceCancelResponseErrorDetails = String.Empty
        bAcSupInvoiceMRow.EInvoiceProcessStamp = 0
        bAcSupInvoiceMRow.EInvoiceProcessName = String.Empty
        bAcSupInvoiceMRow.EInvoiceProcessBy = String.Empty
        bAcSupInvoiceMRow.EInvoiceProcessStartDate = Nothing
        bAcSupInvoiceMRow.EInvoiceProcessEndDate = Nothing
        bAcSupInvoiceMRow.EInvoiceProcessLog = String.Empty
        bAcSupInvoiceMRow.EInvoiceSEPSelfServiceUrl = String.Empty
        bAcSupInvoiceMRow.EInvoiceMatchType = String.Empty
        bAcSupInvoiceMRow.EInvoiceMatchDocumentNo = String.Empty
        bAcSupInvoiceMRow.EInvoiceMatchReferenceNumber = String.Empty
        'Advance Costing Calculation
        bAcSupInvoiceMRow.DocumentItemAdvanceCostAmount = 0.0
        bAcSupInvoiceMRow.DocumentItemLocalAdvanceCostAmount = 0.0
        bAcSupInvoiceMRow.AdvanceCostCalculationMethod = String.Empty

        ' Numbers the lines from 1 in sheet order. The same value becomes ItemDisplaySeq.
        Dim ItemNo As Integer = 0

        ' One model line per sheet line; any failed check ends the whole document, so no partial
        ' line list is returned.
        For Each dRow As DataRow In paramCusInvoiceD.Rows
          ItemNo += 1

          Dim bAcSupInvoiceDRow As ValbeRo.EldeNix.DynaMod.Models.AcSupInvoiceD

          Dim StockID As String = String.Empty
          Dim AcStockUOM As String = String.Empty
          Dim ItemRemark1 As String = dRow("ItemRemark1").ToString
          Dim ItemRemark3 As String = dRow("ItemRemark3").ToString

          Dim ItemQuantity As Decimal = 0.0
          Dim ItemUnitPrice As Decimal = 0.0
          Dim ItemDiscount As Decimal = 0.0
          Dim ItemIsGSTInclusive As String = "N"
          ' The classification is stored as text, untrimmed and not checked against any table.
          Dim AcEInvoiceItemClassificationID As String = dRow("AcEInvoiceItemClassificationID").ToString()
          ' Padding turns a numeric cell such as 6 into "06", so the string comparisons with "01",
          ' "02" and "06" below still work when the spreadsheet drops leading zeros. Values of two
          ' or more characters are left as they are.
          Dim AcEInvoiceItemTaxTypeID As String = dRow("AcEInvoiceItemTaxTypeID").ToString().PadLeft(2, "0"c)

          'ItemDiscountAmount
          Dim ItemGSTPercent As Decimal = 0.0
          ' The raw cell is kept for now. When the code is found in AcTax it is replaced by the
          ' trimmed text.
          Dim TaxType As String = (dRow("TaxType").ToString)

          Dim Taxtest As Integer = 0
          Dim ItemTaxAmount As Decimal = 0.0


          If dRow.Table.Columns.IndexOf("TaxType") >= 0 Then
            ' A non-blank tax code must exist in AcTax, and its percent then drives the tax check
            ' further down.
            If dRow("TaxType").ToString <> String.Empty Then
              Dim dt_Tax As New DataTable
              ' The query returns the rate and maps the tax category: SLT becomes '01', SVT
              ' becomes '02', anything else 'UNKNOWN'. A code whose category is SVT must therefore
              ' come with AcEInvoiceItemTaxTypeID 02 on the sheet.
              Dim MySqlDtTax As New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s")
              MySqlDtTax.SetParameter("AcTaxID", dRow("TaxType").ToString, True)
              Dim mySqlCmdTax As String = MySqlDtTax.GenerateScript(False)
              ' Same shared connection and the same open-and-close behaviour of Fill as in the
              ' currency lookup.
              Using da As New SqlClient.SqlDataAdapter(mySqlCmdTax, myConnection)
                da.Fill(dt_Tax)
                Application.DoEvents()
              End Using
              If dt_Tax.Rows.Count = 0 Then
                isHasError = True
                ErrorMsg = "Tax Type not found in DB, Import failed."
                GoTo EndProcess
              End If
              ' The lookup above used the untrimmed cell, while the trimmed code is what is stored
              ' as the line's AcTaxID.
              TaxType = dRow("TaxType").ToString.Trim
              ' A NULL TaxPercent makes CDec throw InvalidCastException. The Catch at the end
              ' treats that like a failed check, so the file goes to Error.
              ItemGSTPercent = CDec(dt_Tax.Rows(0)("TaxPercent"))
              ' Only tax codes that the query maps to '01' (SLT) or '02' (SVT) must match the
              ' row's AcEInvoiceItemTaxTypeID. For any other code, the e-invoice tax type is
              ' accepted as given. Because the row value was padded first, a sheet value of 1
              ' matches '01'.
              If dt_Tax.Rows(0)("TaxType") = "01" Or dt_Tax.Rows(0)("TaxType") = "02" Then
                ' For example, a code mapped to '01' on a line whose sheet value is "02" fails the
                ' whole document here.
                If dt_Tax.Rows(0)("TaxType") <> AcEInvoiceItemTaxTypeID Then
                  isHasError = True
                  ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                  GoTo EndProcess
                End If
              End If
            Else
              ' A line with no tax code must carry e-invoice tax type "06"; any other value fails
              ' the whole file.
              If AcEInvoiceItemTaxTypeID <> "06" Then
                isHasError = True
                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                GoTo EndProcess
              End If
            End If
          End If

          ' Blank quantity, price or discount counts as 0, which then has to agree with the total
          ' checks below.
          If String.IsNullOrEmpty(dRow("ItemQuantity").ToString) = False Then
            ' Conversions run in the order quantity, unit price, discount, tax, gross, total. The
            ' first cell that cannot be converted throws, and the Catch fails the document with
            ' that exception's message.
            ItemQuantity = Convert.ToDecimal(dRow("ItemQuantity"))
          End If

          If String.IsNullOrEmpty(dRow("ItemUnitPrice").ToString) = False Then
            ItemUnitPrice = Convert.ToDecimal(dRow("ItemUnitPrice"))
          End If

          If String.IsNullOrEmpty(dRow("ItemDiscountAmount").ToString) = False Then
            ItemDiscount = Convert.ToDecimal(dRow("ItemDiscountAmount"))
          End If

          If Taxtest = 0 Then
            ItemIsGSTInclusive = "N"
          Else
            ItemIsGSTInclusive = "Y"
          End If

          ' Blank tax counts as 0, and then passes the tax check only when the computed tax rounds
          ' within 0.01 of zero, as with a 0% code.
          If String.IsNullOrEmpty(dRow("ItemTaxAmount").ToString) = False Then
            ItemTaxAmount = Convert.ToDecimal(dRow("ItemTaxAmount"))
          End If

          'ItemTotalPrice
          Dim ItemTotalPrice As Decimal = 0

          If String.IsNullOrEmpty(dRow("ItemGrossTotal").ToString) = False Then
            ' Despite its name, this variable holds the sheet's ItemGrossTotal and is used only by
            ' the gross check.
            ItemTotalPrice = Convert.ToDecimal(dRow("ItemGrossTotal"))
          End If
          ' Gross must match price times quantity, rounded to 2 places, within 0.01. Math.Round on
          ' Decimal rounds half to even, so 3 × 33.335 = 100.005 rounds to 100.00, and sheet
          ' values from 99.99 to 100.01 pass. A blank ItemGrossTotal counts as 0 and passes only
          ' when price times quantity rounds within 0.01 of zero.
          If Math.Abs(Math.Round(ItemUnitPrice * ItemQuantity, 2) - ItemTotalPrice) > 0.01D Then
            ' Against 10 × 12.50 = 125.00, a sheet gross of 125.02 differs by 0.02 and fails here,
            ' while 125.01 passes.
            isHasError = True
            ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
            GoTo EndProcess
          End If

          ' The sheet's ItemTotalPrice is the tax-inclusive line total; a blank cell counts as 0.
          Dim BackendItemTotalPrice As Decimal = 0

          If String.IsNullOrEmpty(dRow("ItemTotalPrice").ToString) = False Then
            BackendItemTotalPrice = Convert.ToDecimal(dRow("ItemTotalPrice"))
          End If

          ' Same tolerance for the tax-inclusive line total. With the numbers in the tax check
          ' below, 125.00 − 5.00 + 7.20 = 127.20, so ItemTotalPrice must be within 0.01 of that.
          If Math.Abs(Math.Round((ItemUnitPrice * ItemQuantity) - ItemDiscount + ItemTaxAmount, 2) - BackendItemTotalPrice) > 0.01D Then
            ' Both total checks use the sheet's tax amount, not the one computed from the percent.
            ' Tax and total are therefore checked separately, and each must hold on its own.
            isHasError = True
            ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
            GoTo EndProcess
          End If

          ' Tax must be (gross − discount) × percent / 100, rounded to 2 places, within 0.01.
          ' Example at 6%: 10 × 12.50 = 125.00, less a 5.00 discount is 120.00, and 120.00 × 6 /
          ' 100 = 7.20. So ItemTaxAmount must lie between 7.19 and 7.21.
          If Math.Abs((Math.Round(((ItemUnitPrice * ItemQuantity) - ItemDiscount) * ItemGSTPercent / 100, 2) - ItemTaxAmount)) > 0.01D Then
            ' A line with no tax code has a percent of 0, so its tax amount must lie within 0.01
            ' of zero.
            isHasError = True
            ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
            GoTo EndProcess
          End If

          bAcSupInvoiceDRow = New ValbeRo.EldeNix.DynaMod.Models.AcSupInvoiceD

          ' A new GUID per line, so line IDs differ on every import of the same data.
          bAcSupInvoiceDRow.AcSupInvoiceDID = System.Guid.NewGuid().ToString
          ' Ties each line to its header through the document number.
          bAcSupInvoiceDRow.AcSupInvoiceMID = bAcSupInvoiceMRow.AcSupInvoiceMID
          ' ItemNo and ItemDisplaySeq are the same 1-based sheet position.
          bAcSupInvoiceDRow.ItemNo = ItemNo
          bAcSupInvoiceDRow.ItemDisplaySeq = ItemNo
          bAcSupInvoiceDRow.AcCompanyID = myAcCompanyID
          bAcSupInvoiceDRow.AcStockID = StockID
          bAcSupInvoiceDRow.AcStockUOMID = AcStockUOM
          bAcSupInvoiceDRow.ItemUnitPrice = ItemUnitPrice
          bAcSupInvoiceDRow.ItemQuantity = ItemQuantity
          ' Stored gross is not rounded: 3 × 33.335 stays 100.005.
          bAcSupInvoiceDRow.ItemGrossTotal = ItemUnitPrice * ItemQuantity
          ' The discount type column holds the discount amount converted to text.
          bAcSupInvoiceDRow.ItemDiscountType = CStr(ItemDiscount).ToString
          bAcSupInvoiceDRow.ItemDiscountAmount = ItemDiscount
          bAcSupInvoiceDRow.ItemTaxInput = String.Empty
          ' The stored tax is the sheet's value, not the one computed from the percent. The check
          ' above allows at most 0.01 between them.
          bAcSupInvoiceDRow.ItemTaxAmount = ItemTaxAmount
          ' The model's ItemTotalPrice excludes tax; the tax-inclusive figure is
          ' ItemTotalPriceWithGST.
          bAcSupInvoiceDRow.ItemTotalPrice = (bAcSupInvoiceDRow.ItemGrossTotal - bAcSupInvoiceDRow.ItemDiscountAmount)
          ' Every line takes the header rate. At a rate of 1 the local amounts equal the document
          ' amounts.
          bAcSupInvoiceDRow.ItemCurrencyRate = CurrencyRate
          ' Local amounts multiply by CurrencyRate: a gross of 125.00 at a rate of 4.5 gives
          ' 562.50.
          bAcSupInvoiceDRow.ItemLocalGrossTotal = bAcSupInvoiceDRow.ItemGrossTotal * bAcSupInvoiceDRow.ItemCurrencyRate
          bAcSupInvoiceDRow.ItemLocalDiscountAmount = bAcSupInvoiceDRow.ItemDiscountAmount * bAcSupInvoiceDRow.ItemCurrencyRate
          bAcSupInvoiceDRow.ItemLocalTaxAmount = bAcSupInvoiceDRow.ItemTaxAmount * bAcSupInvoiceDRow.ItemCurrencyRate
          bAcSupInvoiceDRow.ItemLocalTotalPrice = bAcSupInvoiceDRow.ItemTotalPrice * bAcSupInvoiceDRow.ItemCurrencyRate
          bAcSupInvoiceDRow.ItemRemark1 = ItemRemark1
          bAcSupInvoiceDRow.ItemRemark2 = String.Empty
          ' Lines are not matched to any other document.
          bAcSupInvoiceDRow.MatchIsActive = "N"
          bAcSupInvoiceDRow.MatchType = String.Empty
          bAcSupInvoiceDRow.MatchDocumentNo = String.Empty
          bAcSupInvoiceDRow.MatchItemNo = 0
          bAcSupInvoiceDRow.SupplierSKU = String.Empty
          ' The same user and timestamp as the header, so header and lines share one create and
          ' edit time.
          bAcSupInvoiceDRow.CreateBy = UserID
          bAcSupInvoiceDRow.CreateDate = UserDate
          bAcSupInvoiceDRow.EditBy = UserID
          bAcSupInvoiceDRow.EditDate = UserDate
          bAcSupInvoiceDRow.Stamp = 0
          ' Every line is booked to the company's location, the same as the header.
          bAcSupInvoiceDRow.AcLocationID = mySmartCompanySetting.AcLocationID
          ' The trimmed tax code, or empty when the sheet gave none.
          bAcSupInvoiceDRow.AcTaxID = TaxType
          bAcSupInvoiceDRow.ItemIsGSTInclusive = ItemIsGSTInclusive
          bAcSupInvoiceDRow.ItemIsCapitalGoods = "N"
          ' Zero for a line with no tax code, so every with-GST figure below equals its
          ' without-GST figure.
          bAcSupInvoiceDRow.ItemGSTPercent = ItemGSTPercent
          ' The input unit price equals the unit price; no conversion from a tax-inclusive price
          ' is made.
          bAcSupInvoiceDRow.ItemUnitPriceInput = bAcSupInvoiceDRow.ItemUnitPrice
          ' The with-GST unit, gross and discount figures add the looked-up tax percent to each
          ' amount: 12.50 at 6% gives 13.25. ItemTotalPriceWithGST below adds the sheet's tax
          ' amount instead.
          bAcSupInvoiceDRow.ItemUnitPriceWithGST = bAcSupInvoiceDRow.ItemUnitPrice + (bAcSupInvoiceDRow.ItemUnitPrice * ItemGSTPercent / 100)
          bAcSupInvoiceDRow.ItemUnitPriceWithoutGST = bAcSupInvoiceDRow.ItemUnitPrice
          bAcSupInvoiceDRow.ItemGrossTotalWithGST = bAcSupInvoiceDRow.ItemGrossTotal + (bAcSupInvoiceDRow.ItemGrossTotal * ItemGSTPercent / 100)
          bAcSupInvoiceDRow.ItemGrossTotalWithoutGST = bAcSupInvoiceDRow.ItemGrossTotal
          bAcSupInvoiceDRow.ItemDiscountAmountWithGST = bAcSupInvoiceDRow.ItemDiscountAmount + (bAcSupInvoiceDRow.ItemDiscountAmount * ItemGSTPercent / 100)
          bAcSupInvoiceDRow.ItemDiscountAmountWithoutGST = bAcSupInvoiceDRow.ItemDiscountAmount

          ' Like the 0.01 check above, gross minus discount plus tax, rounded to two places, must
          ' be within 0.01 of the sheet's ItemTotalPrice. Example: 3 × 33.335 gives a gross of
          ' 100.005, which rounds to 100.01 and passes against a sheet total of 100.01.
          If Math.Abs(Math.Round(bAcSupInvoiceDRow.ItemTotalPrice + ItemTaxAmount, 2, MidpointRounding.AwayFromZero) - BackendItemTotalPrice) > 0.01D Then
            isHasError = True
            ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
            GoTo EndProcess
          End If

          ' With a sheet tax of 7.21 on a 6% line of 120.00, this gives 127.21, while 120.00 plus
          ' the percent-based 7.20 would give 127.20.
          bAcSupInvoiceDRow.ItemTotalPriceWithGST = bAcSupInvoiceDRow.ItemTotalPrice + ItemTaxAmount
          bAcSupInvoiceDRow.ItemTotalPriceWithoutGST = bAcSupInvoiceDRow.ItemTotalPrice
          ' ItemGSTAmount repeats the sheet's tax amount.
          bAcSupInvoiceDRow.ItemGSTAmount = ItemTaxAmount
          ' Local tax is the sheet tax times the rate: 7.20 at a rate of 4.5 gives 32.40.
          bAcSupInvoiceDRow.ItemLocalGSTAmount = ItemTaxAmount * bAcSupInvoiceDRow.ItemCurrencyRate
          bAcSupInvoiceDRow.ItemLocalGrossTotalWithGST = bAcSupInvoiceDRow.ItemGrossTotalWithGST * bAcSupInvoiceDRow.ItemCurrencyRate
          bAcSupInvoiceDRow.ItemLocalGrossTotalWithoutGST = bAcSupInvoiceDRow.ItemGrossTotalWithoutGST * bAcSupInvoiceDRow.ItemCurrencyRate
          bAcSupInvoiceDRow.ItemLocalDiscountAmountWithGST = bAcSupInvoiceDRow.ItemDiscountAmountWithGST * bAcSupInvoiceDRow.ItemCurrencyRate
          bAcSupInvoiceDRow.ItemLocalDiscountAmountWithoutGST = bAcSupInvoiceDRow.ItemDiscountAmountWithoutGST * bAcSupInvoiceDRow.ItemCurrencyRate
          ' The local tax-inclusive total uses the same rate: 127.20 at 4.5 gives 572.40.
          bAcSupInvoiceDRow.ItemLocalTotalPriceWithGST = bAcSupInvoiceDRow.ItemTotalPriceWithGST * bAcSupInvoiceDRow.ItemCurrencyRate
          bAcSupInvoiceDRow.ItemLocalTotalPriceWithoutGST = bAcSupInvoiceDRow.ItemTotalPriceWithoutGST * bAcSupInvoiceDRow.ItemCurrencyRate
          ' Item and GST accounts come from the company settings, so every line of every document
          ' in the run gets the same accounts.
          bAcSupInvoiceDRow.AccountNoItem = mySmartCompanySetting.AccountNoSales
          bAcSupInvoiceDRow.AccountNoGST = mySmartCompanySetting.AccountNoGSTOutputControl
          bAcSupInvoiceDRow.AcAccountDepartmentID = mySmartCompanySetting.AcAccountDepartmentID
          bAcSupInvoiceDRow.AcAccountJobID = mySmartCompanySetting.AcAccountJobID
          bAcSupInvoiceDRow.ItemGSTAdjustmentAmount = 0.0
          bAcSupInvoiceDRow.ItemGSTSystemAmount = 0.0
          bAcSupInvoiceDRow.ItemLocalGSTAdjustmentAmount = 0.0
          bAcSupInvoiceDRow.ItemLocalGSTSystemAmount = 0.0
          bAcSupInvoiceDRow.AccountNoDeferredGST = mySmartCompanySetting.AccountNoDeferredGSTInput
          bAcSupInvoiceDRow.AcTaxID_SRCA_C = String.Empty
          bAcSupInvoiceDRow.AccountNoGST_SRCA_C = mySmartCompanySetting.AccountNoGSTOutputControl
          bAcSupInvoiceDRow.ItemGSTAdjustmentAmount_SRCA_C = 0.0
          bAcSupInvoiceDRow.ItemLocalGSTAdjustmentAmount_SRCA_C = 0.0
          bAcSupInvoiceDRow.AcTariffID = String.Empty
          bAcSupInvoiceDRow.StockBarcode = String.Empty
          bAcSupInvoiceDRow.ItemRemark3 = ItemRemark3
          bAcSupInvoiceDRow.AcEInvoiceItemClassificationID = AcEInvoiceItemClassificationID
          ' The e-invoice description is capped at 300 characters; ItemRemark1 itself is stored in
          ' full.
          If bAcSupInvoiceDRow.ItemRemark1.Length <= 300 Then
            bAcSupInvoiceDRow.EInvoiceItemDescription = bAcSupInvoiceDRow.ItemRemark1
          Else
            bAcSupInvoiceDRow.EInvoiceItemDescription = bAcSupInvoiceDRow.ItemRemark1.Substring(0, 300)
          End If
          ' The e-invoice unit price is the tax-exclusive price, equal to ItemUnitPrice.
          bAcSupInvoiceDRow.EInvoiceItemUnitPrice = bAcSupInvoiceDRow.ItemUnitPriceWithoutGST
          bAcSupInvoiceDRow.AcEInvoiceItemTaxTypeID = AcEInvoiceItemTaxTypeID
          bAcSupInvoiceDRow.EInvoiceItemTaxRate = bAcSupInvoiceDRow.ItemGSTPercent
          bAcSupInvoiceDRow.EInvoiceItemTaxAmount = bAcSupInvoiceDRow.ItemGSTAmount
          bAcSupInvoiceDRow.EInvoiceItemTaxExemptionDetails = String.Empty
          bAcSupInvoiceDRow.EInvoiceItemAmountExemptedFromTax = 0.0
          ' The subtotal is the gross before discount and the excluding-tax total is after it. In
          ' the worked line they are 125.00 and 120.00.
          bAcSupInvoiceDRow.EInvoiceItemSubTotal = bAcSupInvoiceDRow.ItemGrossTotalWithoutGST
          bAcSupInvoiceDRow.EInvoiceItemTotalExcludingTax = bAcSupInvoiceDRow.ItemTotalPriceWithoutGST
          bAcSupInvoiceDRow.EInvoiceItemQuantity = bAcSupInvoiceDRow.ItemQuantity
          ' The e-invoice measurement is capped at 5 characters.
          If bAcSupInvoiceDRow.AcStockUOMID.Length <= 5 Then
            ' AcStockUOMID is empty on every imported line, so the measurement is saved empty.
            bAcSupInvoiceDRow.EInvoiceItemMeasurement = bAcSupInvoiceDRow.AcStockUOMID
          Else
            bAcSupInvoiceDRow.EInvoiceItemMeasurement = bAcSupInvoiceDRow.AcStockUOMID.Substring(0, 5)
          End If

          bAcSupInvoiceDRow.EInvoiceItemDiscountRate = 0.0
          bAcSupInvoiceDRow.EInvoiceItemDiscountAmount = bAcSupInvoiceDRow.ItemDiscountAmount
          bAcSupInvoiceDRow.EInvoiceItemFeeChargeRate = 0.0
          bAcSupInvoiceDRow.EInvoiceItemFeeChargeAmount = 0.0
          bAcSupInvoiceDRow.EInvoiceItemProductTariffCode = String.Empty
          bAcSupInvoiceDRow.AcEInvoiceItemOriginCountryID = String.Empty
          'Advance Costing Calculation
          bAcSupInvoiceDRow.ItemAdvanceCostAmount = 0.0
          bAcSupInvoiceDRow.ItemLocalAdvanceCostAmount = 0.0
          ' A line is added only after all its checks pass. A failure jumps to EndProcess, and the
          ' partly filled list is dropped together with the model.
          bAcSupInvoiceDList.Add(bAcSupInvoiceDRow)
        Next 'sup inv d
        '-------------------------------------------------------------------------------------------
        bAcSupInvoiceMRow.DocumentItemGrossTotal = bAcSupInvoiceDList.Sum(Function(x) x.ItemGrossTotal)
        ' Header totals are plain sums of the line values with no extra rounding. Three lines with
        ' a gross of 100.005 each give 300.015.
        bAcSupInvoiceMRow.DocumentItemDiscountTotal = bAcSupInvoiceDList.Sum(Function(x) x.ItemDiscountAmount)
        bAcSupInvoiceMRow.DocumentItemTaxTotal = bAcSupInvoiceDList.Sum(Function(x) x.ItemTaxAmount)
        ' DocumentItemTotalPrice sums the tax-exclusive line totals and so excludes tax.
        ' DocumentNetAmount below includes it.
        bAcSupInvoiceMRow.DocumentItemTotalPrice = bAcSupInvoiceDList.Sum(Function(x) x.ItemTotalPrice)
        bAcSupInvoiceMRow.DocumentDiscountType = String.Empty
        bAcSupInvoiceMRow.DocumentDiscountAmount = 0.0
        ' Net and final amounts are the sum of the tax-inclusive line totals. A single line of
        ' 120.00 plus 7.20 tax gives 127.20.
        bAcSupInvoiceMRow.DocumentNetAmount = bAcSupInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithGST)
        bAcSupInvoiceMRow.DocumentCentBalance = 0.0
        ' With no document discount and no cent rounding, the final amount equals the net amount.
        bAcSupInvoiceMRow.DocumentFinalAmount = bAcSupInvoiceMRow.DocumentNetAmount
        bAcSupInvoiceMRow.DocumentLocalItemTaxTotal = bAcSupInvoiceDList.Sum(Function(x) x.ItemLocalTaxAmount)
        bAcSupInvoiceMRow.DocumentLocalItemTotalPrice = bAcSupInvoiceDList.Sum(Function(x) x.ItemLocalTotalPrice)
        bAcSupInvoiceMRow.DocumentLocalDiscountAmount = 0.0
        bAcSupInvoiceMRow.DocumentLocalNetAmount = bAcSupInvoiceDList.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
        bAcSupInvoiceMRow.DocumentLocalCentBalance = 0.0
        bAcSupInvoiceMRow.DocumentLocalFinalAmount = bAcSupInvoiceMRow.DocumentLocalNetAmount
        bAcSupInvoiceMRow.DocumentItemGrossTotalWithGST = bAcSupInvoiceDList.Sum(Function(x) x.ItemGrossTotalWithGST)
        bAcSupInvoiceMRow.DocumentItemGrossTotalWithoutGST = bAcSupInvoiceDList.Sum(Function(x) x.ItemGrossTotalWithoutGST)
        bAcSupInvoiceMRow.DocumentItemDiscountAmountWithGST = bAcSupInvoiceDList.Sum(Function(x) x.ItemDiscountAmountWithGST)
        bAcSupInvoiceMRow.DocumentItemDiscountAmountWithoutGST = bAcSupInvoiceDList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
        bAcSupInvoiceMRow.DocumentItemTotalPriceWithGST = bAcSupInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithGST)
        bAcSupInvoiceMRow.DocumentItemTotalPriceWithoutGST = bAcSupInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithoutGST)
        bAcSupInvoiceMRow.DocumentItemGSTAmount = bAcSupInvoiceDList.Sum(Function(x) x.ItemGSTAmount)
        bAcSupInvoiceMRow.DocumentItemLocalGSTAmount = bAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGSTAmount)
        bAcSupInvoiceMRow.DocumentLocalItemGrossTotal = bAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotal)
        bAcSupInvoiceMRow.DocumentLocalItemGrossTotalWithGST = bAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
        bAcSupInvoiceMRow.DocumentLocalItemGrossTotalWithoutGST = bAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
        bAcSupInvoiceMRow.DocumentLocalItemDiscountTotalWithGST = bAcSupInvoiceDList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
        bAcSupInvoiceMRow.DocumentLocalItemDiscountTotalWithoutGST = bAcSupInvoiceDList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
        ' Adjustment and system GST amounts are zero on every line, so these sums are zero.
        bAcSupInvoiceMRow.DocumentItemGSTAdjustmentAmount = bAcSupInvoiceDList.Sum(Function(x) x.ItemGSTAdjustmentAmount)
        bAcSupInvoiceMRow.DocumentItemLocalGSTAdjustmentAmount = bAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
        bAcSupInvoiceMRow.DocumentItemGSTSystemAmount = bAcSupInvoiceDList.Sum(Function(x) x.ItemGSTSystemAmount)
        bAcSupInvoiceMRow.DocumentItemLocalGSTSystemAmount = bAcSupInvoiceDList.Sum(Function(x) x.ItemLocalGSTSystemAmount)
        bAcSupInvoiceMRow.DocumentDiscountGSTPercent = 0.0
        bAcSupInvoiceMRow.DocumentDiscountGSTAmount = 0.0
        bAcSupInvoiceMRow.DocumentLocalDiscountGSTAmount = 0.0
        bAcSupInvoiceMRow.DocumentDiscountAmountWithGST = 0.0
        bAcSupInvoiceMRow.DocumentDiscountAmountWithoutGST = 0.0
        bAcSupInvoiceMRow.DocumentLocalDiscountAmountWithGST = 0.0
        bAcSupInvoiceMRow.DocumentLocalDiscountAmountWithoutGST = 0.0
        bAcSupInvoiceMRow.DocumentTotalGSTAmount = 0.0
        bAcSupInvoiceMRow.DocumentTotalLocalGSTAmount = 0.0
        bAcSupInvoiceMRow.DocumentItemGSTAdjustmentAmount_SRCA_C = 0.0
        bAcSupInvoiceMRow.DocumentItemLocalGSTAdjustmentAmount_SRCA_C = 0.0
        bAcSupInvoiceMRow.EInvoiceDocumentTaxAmountPerTaxType = 0.0
        bAcSupInvoiceMRow.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.0
        bAcSupInvoiceMRow.EInvoiceDocumentTaxExemptionDetails = String.Empty
        bAcSupInvoiceMRow.EInvoiceDocumentAmountExemptedFromTax = 0.0
        ' The e-invoice discount value is the sum of the line discounts without GST.
        bAcSupInvoiceMRow.EInvoiceTotalDiscountValue = bAcSupInvoiceMRow.DocumentItemDiscountAmountWithoutGST
        bAcSupInvoiceMRow.EInvoiceTotalFeeChargeAmount = 0.0
        bAcSupInvoiceMRow.EInvoiceRoundingAmount = 0.0
        ' Total tax is the sum of the line GST amounts, which are the sheet's tax amounts.
        bAcSupInvoiceMRow.EInvoiceTotalTaxAmount = bAcSupInvoiceMRow.DocumentItemGSTAmount
        bAcSupInvoiceMRow.EInvoiceTotalNetAmount = bAcSupInvoiceMRow.DocumentItemTotalPriceWithoutGST
        ' Final Discount - supplier invoice follows sales invoice logic
        bAcSupInvoiceMRow.EInvoiceTotalExcludingTax = bAcSupInvoiceMRow.DocumentItemTotalPriceWithoutGST - bAcSupInvoiceMRow.DocumentDiscountAmount
        ' DocumentDiscountAmount is always 0 here. The excluding-tax total therefore equals the
        ' summed line totals without tax, and the including-tax total adds the summed line tax to
        ' it.
        bAcSupInvoiceMRow.EInvoiceTotalIncludingTax = bAcSupInvoiceMRow.EInvoiceTotalExcludingTax + bAcSupInvoiceMRow.DocumentItemGSTAmount
        ' Payable and the including-tax total come out equal, since both add each line's sheet tax
        ' to its tax-exclusive total.
        bAcSupInvoiceMRow.EInvoiceTotalPayableAmount = bAcSupInvoiceMRow.DocumentFinalAmount
        bAcSupInvoiceMRow.DocumentItemAdvanceCostAmount = bAcSupInvoiceDList.Sum(Function(x) x.ItemAdvanceCostAmount)
        bAcSupInvoiceMRow.DocumentItemLocalAdvanceCostAmount = bAcSupInvoiceDList.Sum(Function(x) x.ItemLocalAdvanceCostAmount)

        ' datatable holds one header row by the time DoCalculate is called, so this loop runs
        ' once. With more rows, the outputs would hold the last one.
        paramAcSupInvoiceM = bAcSupInvoiceMRow
        paramAcSupInvoiceD = bAcSupInvoiceDList
      Next 'sup inv m
      '-------------------------------------------------------------------------------------------


      ReturnResult = True
    Catch ex As Exception
      ' A date or amount that does not convert fails the document like a failed check, so the
      ' caller sends the file to Error. Any other exception aborts the run.
      If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
        isHasError = True
        ErrorMsg = ex.Message
      End If
      ' paramError is set for every exception, including the three conversion types. The caller
      ' tests isHasError first, so for those the Error-folder path is taken, not the Throw.
      paramError = ex.Message
      ReturnResult = False
    End Try
    Return ReturnResult

' Reached only by GoTo from a failed check. ReturnResult is still False, paramError is left
' unchanged, and isHasError and ErrorMsg carry the reason.
EndProcess:

    Return ReturnResult
  End Function

  ''' <summary>
  ''' Inserts one AcSupInvoiceM row and its AcSupInvoiceD rows from the models built by DoCalculate.
  ''' The supplier e-invoice columns are taken from the sheet's header table. It returns False with
  ''' the exception text in paramError on any failure.
  ''' </summary>
  Private Function DoSaveToDatabase(
    ByRef paramMyAcSupInvoiceM As ValbeRo.EldeNix.DynaMod.Models.AcSupInvoiceM,
    ByRef paramMyAcSupInvoiceD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcSupInvoiceD),
    ByRef paramError As String,
    ByRef paramAcSupInvoiceMFromExcel As DataTable
  ) As Boolean
    ' The function name carries the result. It stays False unless both inserts commit.
    DoSaveToDatabase = False
    Dim mySqlM As String
    Dim mySqlD As String
    Try
      ' WHERE 1 = 2 returns no rows, only the table schema. The adapters therefore start from
      ' empty tables whose columns match the database, and SqlCommandBuilder can generate the
      ' INSERT commands from them.
      mySqlM = "SELECT * FROM AcSupInvoiceM WHERE 1 = 2"
      mySqlD = "SELECT * FROM AcSupInvoiceD WHERE 1 = 2"
      ' A separate connection per save; the adapters open and close it around Fill, and it is
      ' opened before the two updates so that both run in one transaction.
      Using objConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Dim DaM As New SqlClient.SqlDataAdapter(mySqlM, objConnection)
        ' SqlCommandBuilder derives the INSERT from the adapter's SELECT. Every row added here is
        ' new, so Update issues only INSERT commands.
        Dim DaCBM As New SqlClient.SqlCommandBuilder(DaM)
        Dim DaD As New SqlClient.SqlDataAdapter(mySqlD, objConnection)
        Dim DaCBD As New SqlClient.SqlCommandBuilder(DaD)
        ' The names only label the DataTables; the adapters decide which database table each one
        ' maps to.
        Dim dt As New DataTable("AcSupInvoiceM")
        ' Fill opens the closed connection, loads the empty schema and closes it again. The
        ' connection is only opened for good just before the transaction.
        DaM.Fill(dt)
        Dim dt1 As New DataTable("AcSupInvoiceD")
        DaD.Fill(dt1)
        Dim myItemRow As DataRow

        ' Columns not assigned below stay DBNull in the new row.
        myItemRow = dt.NewRow()

        ' Header values are copied column by column from the model. A name missing from
        ' AcSupInvoiceM makes the assignment throw, and the Catch returns False with that message.
        myItemRow.Item("AcSupInvoiceMID") = paramMyAcSupInvoiceM.AcSupInvoiceMID
        myItemRow.Item("AcSupplierID") = paramMyAcSupInvoiceM.AcSupplierID
        myItemRow.Item("AcLocationID") = paramMyAcSupInvoiceM.AcLocationID
        myItemRow.Item("DocumentDate") = paramMyAcSupInvoiceM.DocumentDate
        ' An empty term falls back to "CASH".
        myItemRow.Item("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupInvoiceM.AcTermID), "CASH", paramMyAcSupInvoiceM.AcTermID)
        myItemRow.Item("SupplierDONumber") = paramMyAcSupInvoiceM.SupplierDONumber
        myItemRow.Item("SupplierInvoiceNumber") = paramMyAcSupInvoiceM.SupplierInvoiceNumber
        myItemRow.Item("DocumentItemGrossTotal") = paramMyAcSupInvoiceM.DocumentItemGrossTotal
        myItemRow.Item("DocumentItemDiscountTotal") = paramMyAcSupInvoiceM.DocumentItemDiscountTotal
        myItemRow.Item("DocumentItemTaxTotal") = paramMyAcSupInvoiceM.DocumentItemTaxTotal
        myItemRow.Item("DocumentItemTotalPrice") = paramMyAcSupInvoiceM.DocumentItemTotalPrice
        myItemRow.Item("DocumentDiscountType") = paramMyAcSupInvoiceM.DocumentDiscountType
        myItemRow.Item("DocumentDiscountAmount") = paramMyAcSupInvoiceM.DocumentDiscountAmount
        myItemRow.Item("DocumentNetAmount") = paramMyAcSupInvoiceM.DocumentNetAmount
        myItemRow.Item("DocumentCentBalance") = paramMyAcSupInvoiceM.DocumentCentBalance
        myItemRow.Item("DocumentFinalAmount") = paramMyAcSupInvoiceM.DocumentFinalAmount
        myItemRow.Item("AcCurrencyID") = paramMyAcSupInvoiceM.AcCurrencyID
        myItemRow.Item("CurrencyRate") = paramMyAcSupInvoiceM.CurrencyRate
        myItemRow.Item("DocumentLocalItemTaxTotal") = paramMyAcSupInvoiceM.DocumentLocalItemTaxTotal
        myItemRow.Item("DocumentLocalItemTotalPrice") = paramMyAcSupInvoiceM.DocumentLocalItemTotalPrice
        myItemRow.Item("DocumentLocalDiscountAmount") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmount
        myItemRow.Item("DocumentLocalNetAmount") = paramMyAcSupInvoiceM.DocumentLocalNetAmount
        myItemRow.Item("DocumentLocalCentBalance") = paramMyAcSupInvoiceM.DocumentLocalCentBalance
        myItemRow.Item("DocumentLocalFinalAmount") = paramMyAcSupInvoiceM.DocumentLocalFinalAmount
        myItemRow.Item("RefDocumentNo") = paramMyAcSupInvoiceM.RefDocumentNo
        myItemRow.Item("DocumentRemark") = paramMyAcSupInvoiceM.DocumentRemark
        myItemRow.Item("ExtraRemark1") = paramMyAcSupInvoiceM.ExtraRemark1
        myItemRow.Item("ExtraRemark2") = paramMyAcSupInvoiceM.ExtraRemark2
        myItemRow.Item("ExtraRemark3") = paramMyAcSupInvoiceM.ExtraRemark3
        myItemRow.Item("ExtraRemark4") = paramMyAcSupInvoiceM.ExtraRemark4
        myItemRow.Item("DocumentNote") = paramMyAcSupInvoiceM.DocumentNote
        myItemRow.Item("IsCancel") = paramMyAcSupInvoiceM.IsCancel
        myItemRow.Item("CreateBy") = paramMyAcSupInvoiceM.CreateBy
        myItemRow.Item("CreateDate") = paramMyAcSupInvoiceM.CreateDate
        myItemRow.Item("EditBy") = paramMyAcSupInvoiceM.EditBy
        myItemRow.Item("EditDate") = paramMyAcSupInvoiceM.EditDate
        myItemRow.Item("Stamp") = paramMyAcSupInvoiceM.Stamp
        myItemRow.Item("DocumentIsGSTSelfBilled") = paramMyAcSupInvoiceM.DocumentIsGSTSelfBilled
        myItemRow.Item("DocumentGSTSelfBilledApprovalNumber") = paramMyAcSupInvoiceM.DocumentGSTSelfBilledApprovalNumber
        myItemRow.Item("ImportDeclarationNumber") = paramMyAcSupInvoiceM.ImportDeclarationNumber
        myItemRow.Item("AcCompanyID") = paramMyAcSupInvoiceM.AcCompanyID
        myItemRow.Item("IsEnableGST") = paramMyAcSupInvoiceM.IsEnableGST
        myItemRow.Item("DocumentItemGrossTotalWithGST") = paramMyAcSupInvoiceM.DocumentItemGrossTotalWithGST
        myItemRow.Item("DocumentItemGrossTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentItemGrossTotalWithoutGST
        myItemRow.Item("DocumentItemDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentItemDiscountAmountWithGST
        myItemRow.Item("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentItemDiscountAmountWithoutGST
        myItemRow.Item("DocumentItemTotalPriceWithGST") = paramMyAcSupInvoiceM.DocumentItemTotalPriceWithGST
        myItemRow.Item("DocumentItemTotalPriceWithoutGST") = paramMyAcSupInvoiceM.DocumentItemTotalPriceWithoutGST
        myItemRow.Item("DocumentItemGSTAmount") = paramMyAcSupInvoiceM.DocumentItemGSTAmount
        myItemRow.Item("DocumentItemLocalGSTAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAmount
        myItemRow.Item("DocumentLocalItemGrossTotal") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotal
        myItemRow.Item("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotalWithGST
        myItemRow.Item("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalItemGrossTotalWithoutGST
        myItemRow.Item("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupInvoiceM.DocumentLocalItemDiscountTotalWithGST
        myItemRow.Item("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
        myItemRow.Item("AccountNoTrade") = paramMyAcSupInvoiceM.AccountNoTrade
        myItemRow.Item("AcAccountDepartmentID") = paramMyAcSupInvoiceM.AcAccountDepartmentID
        myItemRow.Item("AcAccountJobID") = paramMyAcSupInvoiceM.AcAccountJobID
        myItemRow.Item("AccountNoDiscount") = paramMyAcSupInvoiceM.AccountNoDiscount
        myItemRow.Item("AccountNoTax") = paramMyAcSupInvoiceM.AccountNoTax
        myItemRow.Item("DocumentItemGSTAdjustmentAmount") = paramMyAcSupInvoiceM.DocumentItemGSTAdjustmentAmount
        myItemRow.Item("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount
        myItemRow.Item("DocumentItemGSTSystemAmount") = paramMyAcSupInvoiceM.DocumentItemGSTSystemAmount
        myItemRow.Item("DocumentItemLocalGSTSystemAmount") = paramMyAcSupInvoiceM.DocumentItemLocalGSTSystemAmount
        myItemRow.Item("AcTaxIDDocumentDiscount") = paramMyAcSupInvoiceM.AcTaxIDDocumentDiscount
        myItemRow.Item("DocumentDiscountIsGSTInclusive") = paramMyAcSupInvoiceM.DocumentDiscountIsGSTInclusive
        myItemRow.Item("DocumentDiscountGSTPercent") = paramMyAcSupInvoiceM.DocumentDiscountGSTPercent
        myItemRow.Item("DocumentDiscountGSTAmount") = paramMyAcSupInvoiceM.DocumentDiscountGSTAmount
        myItemRow.Item("DocumentLocalDiscountGSTAmount") = paramMyAcSupInvoiceM.DocumentLocalDiscountGSTAmount
        myItemRow.Item("DocumentDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentDiscountAmountWithGST
        myItemRow.Item("DocumentDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentDiscountAmountWithoutGST
        myItemRow.Item("DocumentLocalDiscountAmountWithGST") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmountWithGST
        myItemRow.Item("DocumentLocalDiscountAmountWithoutGST") = paramMyAcSupInvoiceM.DocumentLocalDiscountAmountWithoutGST
        myItemRow.Item("DocumentTotalGSTAmount") = paramMyAcSupInvoiceM.DocumentTotalGSTAmount
        myItemRow.Item("DocumentTotalLocalGSTAmount") = paramMyAcSupInvoiceM.DocumentTotalLocalGSTAmount
        myItemRow.Item("AccountNoGSTForDiscount") = paramMyAcSupInvoiceM.AccountNoGSTForDiscount
        myItemRow.Item("IsDeferredGST") = paramMyAcSupInvoiceM.IsDeferredGST
        myItemRow.Item("GSTDocumentDate") = paramMyAcSupInvoiceM.GSTDocumentDate
        myItemRow.Item("AcPurchaseGroupMID") = paramMyAcSupInvoiceM.AcPurchaseGroupMID
        myItemRow.Item("DocumentItemGSTAdjustmentAmount_SRCA_C") = paramMyAcSupInvoiceM.DocumentItemGSTAdjustmentAmount_SRCA_C
        myItemRow.Item("DocumentItemLocalGSTAdjustmentAmount_SRCA_C") = paramMyAcSupInvoiceM.DocumentItemLocalGSTAdjustmentAmount_SRCA_C
        myItemRow.Item("SSTExemptionCertNumber") = paramMyAcSupInvoiceM.SSTExemptionCertNumber
        myItemRow.Item("IsEnableSVT") = paramMyAcSupInvoiceM.IsEnableSVT
        myItemRow.Item("IsEnableSLT") = paramMyAcSupInvoiceM.IsEnableSLT
        myItemRow.Item("IsEnableEInvoiceMYS") = paramMyAcSupInvoiceM.IsEnableEInvoiceMYS
        myItemRow.Item("AcEInvoiceDocumentFlowID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentFlowID
        myItemRow.Item("AcEInvoiceDocumentStatusID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentStatusID
        myItemRow.Item("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentOverallStatusID
        ' Unset dates are written as DBNull, so the column is stored as NULL.
        If paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
          myItemRow.Item("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
        Else
          myItemRow.Item("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
        End If
        If paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
          myItemRow.Item("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
        Else
          myItemRow.Item("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
        End If
        If paramMyAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
          myItemRow.Item("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
        Else
          myItemRow.Item("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
        End If
        If paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
          myItemRow.Item("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateFrom
        End If
        If paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateTo Is Nothing Then
          myItemRow.Item("EInvoiceEligibleSubmitDateTo") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceEligibleSubmitDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleSubmitDateTo
        End If
        If paramMyAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
          myItemRow.Item("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupInvoiceM.EInvoiceEligibleScheduledSubmitDate
        End If
        If paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
          myItemRow.Item("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateFrom
        End If
        If paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
          myItemRow.Item("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleRequestRejectDateTo
        End If
        If paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateFrom Is Nothing Then
          myItemRow.Item("EInvoiceEligibleCancelDateFrom") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceEligibleCancelDateFrom") = paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateFrom
        End If
        If paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateTo Is Nothing Then
          myItemRow.Item("EInvoiceEligibleCancelDateTo") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceEligibleCancelDateTo") = paramMyAcSupInvoiceM.EInvoiceEligibleCancelDateTo
        End If
        myItemRow.Item("IsConsolidatedEInvoice") = paramMyAcSupInvoiceM.IsConsolidatedEInvoice
        myItemRow.Item("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupInvoiceM.EInvoiceDocumentNumber_Consolidated
        ' The supplier's e-invoice identity is read from the first sheet row of the document and
        ' replaces the company-setting values DoCalculate put on the model. The other _Supplier
        ' columns are still written from the company settings: the IsMalaysian flag, the NRIC,
        ' PASSPORT, BRN and ARMY numbers, the tourism tax number, MSIC and business activity.
        myItemRow.Item("EInvoiceRegName_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0)("EInvoiceRegName_Supplier")
        ' Buyer values come from the model, which holds the company's own registration.
        myItemRow.Item("EInvoiceRegName_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegName_Buyer
        myItemRow.Item("EInvoiceRegTIN_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0)("EInvoiceRegTIN_Supplier")
        myItemRow.Item("EInvoiceRegNumber_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0)("EInvoiceRegNumber_Supplier")
        myItemRow.Item("EInvoiceSupplierIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceSupplierIsMalaysian
        myItemRow.Item("EInvoiceSupplierRegType") = paramAcSupInvoiceMFromExcel.Rows(0)("EInvoiceSupplierRegType")
        myItemRow.Item("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_NRIC
        myItemRow.Item("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
        myItemRow.Item("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_BRN
        myItemRow.Item("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceSupplierRegNumber_ARMY
        myItemRow.Item("EInvoiceRegSSTNumber_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0)("EInvoiceRegSSTNumber_Supplier")
        myItemRow.Item("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
        myItemRow.Item("EInvoiceRegEmail_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0)("EInvoiceRegEmail_Supplier")
        myItemRow.Item("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupInvoiceM.AcEInvoiceSupplierMSICID_Supplier
        myItemRow.Item("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
        myItemRow.Item("EInvoiceRegTIN_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegTIN_Buyer

        myItemRow.Item("EInvoiceRegNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegNumber_Buyer

        myItemRow.Item("EInvoiceBuyerIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceBuyerIsMalaysian
        myItemRow.Item("EInvoiceBuyerRegType") = paramMyAcSupInvoiceM.EInvoiceBuyerRegType
        myItemRow.Item("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_NRIC
        myItemRow.Item("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
        myItemRow.Item("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_BRN
        myItemRow.Item("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceBuyerRegNumber_ARMY
        myItemRow.Item("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegSSTNumber_Buyer
        myItemRow.Item("EInvoiceRegEmail_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegEmail_Buyer
        ' Supplier address lines, postal zone, city, state and country are taken from the sheet's
        ' header row, not from the model.
        myItemRow.Item("EInvoiceAddressLine0_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine0_Supplier")
        myItemRow.Item("EInvoiceAddressLine1_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine1_Supplier")
        myItemRow.Item("EInvoiceAddressLine2_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine2_Supplier")
        myItemRow.Item("EInvoiceAddressPostalZone_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0)("EInvoiceAddressPostalZone_Supplier")
        myItemRow.Item("EInvoiceAddressCityName_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0)("EInvoiceAddressCityName_Supplier")
        myItemRow.Item("AcEInvoiceAddressStateID_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Supplier")
        myItemRow.Item("AcEInvoiceAddressCountryID_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Supplier")
        myItemRow.Item("EInvoiceAddressLine0_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine0_Buyer
        myItemRow.Item("EInvoiceAddressLine1_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine1_Buyer
        myItemRow.Item("EInvoiceAddressLine2_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressLine2_Buyer
        myItemRow.Item("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressPostalZone_Buyer
        myItemRow.Item("EInvoiceAddressCityName_Buyer") = paramMyAcSupInvoiceM.EInvoiceAddressCityName_Buyer
        myItemRow.Item("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_Buyer
        myItemRow.Item("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_Buyer
        myItemRow.Item("EInvoiceRegContactNumber_Supplier") = paramAcSupInvoiceMFromExcel.Rows(0)("EInvoiceRegContactNumber_Supplier")
        myItemRow.Item("EInvoiceRegContactNumber_Buyer") = paramMyAcSupInvoiceM.EInvoiceRegContactNumber_Buyer
        myItemRow.Item("EInvoiceVersion") = paramMyAcSupInvoiceM.EInvoiceVersion
        myItemRow.Item("AcEInvoiceDocumentTypeID") = paramMyAcSupInvoiceM.AcEInvoiceDocumentTypeID
        myItemRow.Item("EInvoiceDocumentNumber") = paramMyAcSupInvoiceM.EInvoiceDocumentNumber
        myItemRow.Item("EInvoiceValidationUUID_Original") = paramMyAcSupInvoiceM.EInvoiceValidationUUID_Original
        myItemRow.Item("EInvoiceCancelReason") = paramMyAcSupInvoiceM.EInvoiceCancelReason
        myItemRow.Item("EInvoiceDate") = paramMyAcSupInvoiceM.EInvoiceDate
        ' EInvoiceDateTime carries the clock time from when DoCalculate built the model, not the
        ' time of this save.
        myItemRow.Item("EInvoiceDateTime") = paramMyAcSupInvoiceM.EInvoiceDateTime
        myItemRow.Item("EInvoiceIssuerDigitalSignature") = paramMyAcSupInvoiceM.EInvoiceIssuerDigitalSignature
        myItemRow.Item("AcEInvoiceCurrencyID") = paramMyAcSupInvoiceM.AcEInvoiceCurrencyID
        myItemRow.Item("EInvoiceCurrencyRate") = paramMyAcSupInvoiceM.EInvoiceCurrencyRate
        myItemRow.Item("AcEInvoiceBillingFrequencyID") = paramMyAcSupInvoiceM.AcEInvoiceBillingFrequencyID
        If paramMyAcSupInvoiceM.EInvoiceBillingPeriodStartDate Is Nothing Then
          myItemRow.Item("EInvoiceBillingPeriodStartDate") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceBillingPeriodStartDate") = paramMyAcSupInvoiceM.EInvoiceBillingPeriodStartDate
        End If
        If paramMyAcSupInvoiceM.EInvoiceBillingPeriodEndDate Is Nothing Then
          myItemRow.Item("EInvoiceBillingPeriodEndDate") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceBillingPeriodEndDate") = paramMyAcSupInvoiceM.EInvoiceBillingPeriodEndDate
        End If
        myItemRow.Item("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupInvoiceM.AcEInvoiceItemTaxTypeID_Document
        myItemRow.Item("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
        myItemRow.Item("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
        myItemRow.Item("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupInvoiceM.EInvoiceDocumentTaxExemptionDetails
        myItemRow.Item("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupInvoiceM.EInvoiceDocumentAmountExemptedFromTax
        myItemRow.Item("EInvoiceTotalExcludingTax") = paramMyAcSupInvoiceM.EInvoiceTotalExcludingTax
        myItemRow.Item("EInvoiceTotalIncludingTax") = paramMyAcSupInvoiceM.EInvoiceTotalIncludingTax
        myItemRow.Item("EInvoiceTotalNetAmount") = paramMyAcSupInvoiceM.EInvoiceTotalNetAmount
        myItemRow.Item("EInvoiceTotalDiscountValue") = paramMyAcSupInvoiceM.EInvoiceTotalDiscountValue
        myItemRow.Item("EInvoiceTotalFeeChargeAmount") = paramMyAcSupInvoiceM.EInvoiceTotalFeeChargeAmount
        myItemRow.Item("EInvoiceTotalTaxAmount") = paramMyAcSupInvoiceM.EInvoiceTotalTaxAmount
        myItemRow.Item("EInvoiceTotalPayableAmount") = paramMyAcSupInvoiceM.EInvoiceTotalPayableAmount
        myItemRow.Item("EInvoiceRoundingAmount") = paramMyAcSupInvoiceM.EInvoiceRoundingAmount
        myItemRow.Item("AcEInvoicePaymentModeID") = paramMyAcSupInvoiceM.AcEInvoicePaymentModeID
        myItemRow.Item("EInvoiceSupplierBankAccountNumber") = paramMyAcSupInvoiceM.EInvoiceSupplierBankAccountNumber
        myItemRow.Item("EInvoicePaymentTerms") = paramMyAcSupInvoiceM.EInvoicePaymentTerms
        myItemRow.Item("EInvoicePrePaymentAmount") = paramMyAcSupInvoiceM.EInvoicePrePaymentAmount
        If paramMyAcSupInvoiceM.EInvoicePrePaymentDate Is Nothing Then
          myItemRow.Item("EInvoicePrePaymentDate") = DBNull.Value
        Else
          myItemRow.Item("EInvoicePrePaymentDate") = paramMyAcSupInvoiceM.EInvoicePrePaymentDate
        End If
        If paramMyAcSupInvoiceM.EInvoicePrePaymentDateTime Is Nothing Then
          myItemRow.Item("EInvoicePrePaymentDateTime") = DBNull.Value
        Else
          myItemRow.Item("EInvoicePrePaymentDateTime") = paramMyAcSupInvoiceM.EInvoicePrePaymentDateTime
        End If
        myItemRow.Item("EInvoicePrePaymentReferenceNumber") = paramMyAcSupInvoiceM.EInvoicePrePaymentReferenceNumber
        myItemRow.Item("EInvoiceBillReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceBillReferenceNumber
        myItemRow.Item("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupInvoiceM.EInvoiceIsShippingRecipientApplicable
        myItemRow.Item("EInvoiceIsBillingSameAsShipping") = paramMyAcSupInvoiceM.EInvoiceIsBillingSameAsShipping
        myItemRow.Item("EInvoiceShippingRecipientName") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientName
        myItemRow.Item("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine0
        myItemRow.Item("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine1
        myItemRow.Item("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressLine2
        myItemRow.Item("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressPostalZone
        myItemRow.Item("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientAddressCityName
        myItemRow.Item("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
        myItemRow.Item("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
        myItemRow.Item("EInvoiceShippingRecipientTIN") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientTIN
        myItemRow.Item("EInvoiceShippingRecipientRegNumber") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber
        myItemRow.Item("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientIsMalaysian
        myItemRow.Item("EInvoiceShippingRecipientRegType") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegType
        myItemRow.Item("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
        myItemRow.Item("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
        myItemRow.Item("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
        myItemRow.Item("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
        myItemRow.Item("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceCustomsFormReferenceNumber
        myItemRow.Item("EInvoiceIncoterms") = paramMyAcSupInvoiceM.EInvoiceIncoterms
        myItemRow.Item("EInvoiceFreeTradeAgreement") = paramMyAcSupInvoiceM.EInvoiceFreeTradeAgreement
        myItemRow.Item("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
        myItemRow.Item("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
        myItemRow.Item("EInvoiceAdditionalDiscountAmount") = paramMyAcSupInvoiceM.EInvoiceAdditionalDiscountAmount
        myItemRow.Item("EInvoiceAdditionalFeeAmount") = paramMyAcSupInvoiceM.EInvoiceAdditionalFeeAmount
        myItemRow.Item("EInvoiceOtherChargesIsEnabled") = paramMyAcSupInvoiceM.EInvoiceOtherChargesIsEnabled
        myItemRow.Item("EInvoiceOtherChargesAmount") = paramMyAcSupInvoiceM.EInvoiceOtherChargesAmount
        myItemRow.Item("EInvoiceOtherChargesReason") = paramMyAcSupInvoiceM.EInvoiceOtherChargesReason
        myItemRow.Item("EInvoiceSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceSubmissionUUID
        myItemRow.Item("EInvoiceValidationUUID") = paramMyAcSupInvoiceM.EInvoiceValidationUUID
        If paramMyAcSupInvoiceM.EInvoiceValidationDateTime Is Nothing Then
          myItemRow.Item("EInvoiceValidationDateTime") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceValidationDateTime") = paramMyAcSupInvoiceM.EInvoiceValidationDateTime
        End If
        If paramMyAcSupInvoiceM.EInvoiceValidationDate Is Nothing Then
          myItemRow.Item("EInvoiceValidationDate") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceValidationDate") = paramMyAcSupInvoiceM.EInvoiceValidationDate
        End If
        myItemRow.Item("EInvoiceValidationLink") = paramMyAcSupInvoiceM.EInvoiceValidationLink
        myItemRow.Item("EInvoiceSubmissionDocumentUUID") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentUUID
        myItemRow.Item("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
        myItemRow.Item("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentIsRejected
        myItemRow.Item("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
        myItemRow.Item("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
        myItemRow.Item("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
        myItemRow.Item("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
        If paramMyAcSupInvoiceM.EInvoiceSubmissionRequestDate Is Nothing Then
          myItemRow.Item("EInvoiceSubmissionRequestDate") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceSubmissionRequestDate") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestDate
        End If
        myItemRow.Item("EInvoiceSubmissionRequestBy") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestBy
        myItemRow.Item("EInvoiceSubmissionRequestBody") = paramMyAcSupInvoiceM.EInvoiceSubmissionRequestBody
        If paramMyAcSupInvoiceM.EInvoiceSubmissionResponseDate Is Nothing Then
          myItemRow.Item("EInvoiceSubmissionResponseDate") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceSubmissionResponseDate") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseDate
        End If
        myItemRow.Item("EInvoiceSubmissionResponseBy") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseBy
        myItemRow.Item("EInvoiceSubmissionResponseBody") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseBody
        myItemRow.Item("EInvoiceSubmissionResponseIsError") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseIsError
        myItemRow.Item("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
        myItemRow.Item("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorCode
        myItemRow.Item("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorMessage
        myItemRow.Item("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorTarget
        myItemRow.Item("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceSubmissionResponseErrorDetails
        If paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestDate Is Nothing Then
          myItemRow.Item("EInvoiceGetSubmissionRequestDate") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceGetSubmissionRequestDate") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestDate
        End If
        myItemRow.Item("EInvoiceGetSubmissionRequestBy") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestBy
        myItemRow.Item("EInvoiceGetSubmissionRequestBody") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionRequestBody
        If paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseDate Is Nothing Then
          myItemRow.Item("EInvoiceGetSubmissionResponseDate") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceGetSubmissionResponseDate") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseDate
        End If
        myItemRow.Item("EInvoiceGetSubmissionResponseBy") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseBy
        myItemRow.Item("EInvoiceGetSubmissionResponseBody") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseBody
        myItemRow.Item("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseIsError
        myItemRow.Item("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
        myItemRow.Item("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorCode
        myItemRow.Item("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
        myItemRow.Item("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
        myItemRow.Item("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
        myItemRow.Item("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
        If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
          myItemRow.Item("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
        End If
        myItemRow.Item("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
        If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
          myItemRow.Item("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
        End If
        If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
          myItemRow.Item("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
        End If
        If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
          myItemRow.Item("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
        End If
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
        If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
          myItemRow.Item("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
        End If
        If paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
          myItemRow.Item("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
        End If
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
        myItemRow.Item("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
        If paramMyAcSupInvoiceM.EInvoiceCancelRequestDate Is Nothing Then
          myItemRow.Item("EInvoiceCancelRequestDate") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceCancelRequestDate") = paramMyAcSupInvoiceM.EInvoiceCancelRequestDate
        End If
        myItemRow.Item("EInvoiceCancelRequestBy") = paramMyAcSupInvoiceM.EInvoiceCancelRequestBy
        myItemRow.Item("EInvoiceCancelRequestBody") = paramMyAcSupInvoiceM.EInvoiceCancelRequestBody
        If paramMyAcSupInvoiceM.EInvoiceCancelResponseDate Is Nothing Then
          myItemRow.Item("EInvoiceCancelResponseDate") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceCancelResponseDate") = paramMyAcSupInvoiceM.EInvoiceCancelResponseDate
        End If
        myItemRow.Item("EInvoiceCancelResponseBy") = paramMyAcSupInvoiceM.EInvoiceCancelResponseBy
        myItemRow.Item("EInvoiceCancelResponseBody") = paramMyAcSupInvoiceM.EInvoiceCancelResponseBody
        myItemRow.Item("EInvoiceCancelResponseIsError") = paramMyAcSupInvoiceM.EInvoiceCancelResponseIsError
        myItemRow.Item("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
        myItemRow.Item("EInvoiceCancelResponseErrorCode") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorCode
        myItemRow.Item("EInvoiceCancelResponseErrorMessage") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorMessage
        myItemRow.Item("EInvoiceCancelResponseErrorTarget") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorTarget
        myItemRow.Item("EInvoiceCancelResponseErrorDetails") = paramMyAcSupInvoiceM.EInvoiceCancelResponseErrorDetails
        myItemRow.Item("EInvoiceProcessStamp") = paramMyAcSupInvoiceM.EInvoiceProcessStamp
        myItemRow.Item("EInvoiceProcessName") = paramMyAcSupInvoiceM.EInvoiceProcessName
        myItemRow.Item("EInvoiceProcessBy") = paramMyAcSupInvoiceM.EInvoiceProcessBy
        If paramMyAcSupInvoiceM.EInvoiceProcessStartDate Is Nothing Then
          myItemRow.Item("EInvoiceProcessStartDate") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceProcessStartDate") = paramMyAcSupInvoiceM.EInvoiceProcessStartDate
        End If
        If paramMyAcSupInvoiceM.EInvoiceProcessEndDate Is Nothing Then
          myItemRow.Item("EInvoiceProcessEndDate") = DBNull.Value
        Else
          myItemRow.Item("EInvoiceProcessEndDate") = paramMyAcSupInvoiceM.EInvoiceProcessEndDate
        End If
        myItemRow.Item("EInvoiceProcessLog") = paramMyAcSupInvoiceM.EInvoiceProcessLog
        myItemRow.Item("EInvoiceSEPSelfServiceUrl") = paramMyAcSupInvoiceM.EInvoiceSEPSelfServiceUrl
        myItemRow.Item("EInvoiceMatchType") = paramMyAcSupInvoiceM.EInvoiceMatchType
        myItemRow.Item("EInvoiceMatchDocumentNo") = paramMyAcSupInvoiceM.EInvoiceMatchDocumentNo
        myItemRow.Item("EInvoiceMatchReferenceNumber") = paramMyAcSupInvoiceM.EInvoiceMatchReferenceNumber
        'Advance Costing Calculation
        myItemRow.Item("DocumentItemAdvanceCostAmount") = paramMyAcSupInvoiceM.DocumentItemAdvanceCostAmount
        myItemRow.Item("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupInvoiceM.DocumentItemLocalAdvanceCostAmount
        myItemRow.Item("AdvanceCostCalculationMethod") = paramMyAcSupInvoiceM.AdvanceCostCalculationMethod
        ' Adding the row marks it as Added, which is what makes DaM.Update insert it.
        dt.Rows.Add(myItemRow)

        ' One detail row per model line, in ItemNo order.
        For Each dRow In paramMyAcSupInvoiceD
          Dim dRow1 As DataRow = dt1.NewRow()
          ' Each line keeps the GUID assigned to it in DoCalculate.
          dRow1("AcSupInvoiceDID") = dRow.AcSupInvoiceDID
          dRow1("AcSupInvoiceMID") = dRow.AcSupInvoiceMID
          dRow1("ItemNo") = dRow.ItemNo
          dRow1("ItemDisplaySeq") = dRow.ItemDisplaySeq
          dRow1("AcCompanyID") = dRow.AcCompanyID
          dRow1("AcStockID") = dRow.AcStockID
          dRow1("AcStockUOMID") = dRow.AcStockUOMID
          dRow1("ItemUnitPrice") = dRow.ItemUnitPrice
          dRow1("ItemQuantity") = dRow.ItemQuantity
          dRow1("ItemGrossTotal") = dRow.ItemGrossTotal
          ' Nothing becomes DBNull for the columns wrapped in If. The other string columns receive
          ' the model value as it is.
          dRow1("ItemDiscountType") = If(dRow.ItemDiscountType Is Nothing, DBNull.Value, dRow.ItemDiscountType)
          dRow1("ItemDiscountAmount") = dRow.ItemDiscountAmount
          dRow1("ItemTaxInput") = dRow.ItemTaxInput
          dRow1("ItemTaxAmount") = dRow.ItemTaxAmount
          dRow1("ItemTotalPrice") = dRow.ItemTotalPrice
          dRow1("ItemCurrencyRate") = dRow.ItemCurrencyRate
          dRow1("ItemLocalGrossTotal") = dRow.ItemLocalGrossTotal
          dRow1("ItemLocalDiscountAmount") = dRow.ItemLocalDiscountAmount
          dRow1("ItemLocalTaxAmount") = dRow.ItemLocalTaxAmount
          dRow1("ItemLocalTotalPrice") = dRow.ItemLocalTotalPrice
          dRow1("ItemRemark1") = If(dRow.ItemRemark1 Is Nothing, DBNull.Value, dRow.ItemRemark1)
          dRow1("ItemRemark2") = If(dRow.ItemRemark2 Is Nothing, DBNull.Value, dRow.ItemRemark2)
          dRow1("MatchIsActive") = dRow.MatchIsActive
          dRow1("MatchType") = If(dRow.MatchType Is Nothing, DBNull.Value, dRow.MatchType)
          dRow1("MatchDocumentNo") = If(dRow.MatchDocumentNo Is Nothing, DBNull.Value, dRow.MatchDocumentNo)
          dRow1("MatchItemNo") = dRow.MatchItemNo
          dRow1("SupplierSKU") = dRow.SupplierSKU
          dRow1("CreateBy") = If(dRow.CreateBy Is Nothing, DBNull.Value, dRow.CreateBy)
          dRow1("CreateDate") = If(dRow.CreateDate Is Nothing, DBNull.Value, dRow.CreateDate)
          dRow1("EditBy") = If(dRow.EditBy Is Nothing, DBNull.Value, dRow.EditBy)
          dRow1("EditDate") = If(dRow.EditDate Is Nothing, DBNull.Value, dRow.EditDate)
          dRow1("Stamp") = dRow.Stamp
          dRow1("AcLocationID") = dRow.AcLocationID
          dRow1("AcTaxID") = If(dRow.AcTaxID Is Nothing, DBNull.Value, dRow.AcTaxID)
          dRow1("ItemIsGSTInclusive") = dRow.ItemIsGSTInclusive
          dRow1("ItemIsCapitalGoods") = dRow.ItemIsCapitalGoods
          dRow1("ItemGSTPercent") = dRow.ItemGSTPercent
          dRow1("ItemUnitPriceInput") = dRow.ItemUnitPriceInput
          dRow1("ItemUnitPriceWithGST") = dRow.ItemUnitPriceWithGST
          dRow1("ItemUnitPriceWithoutGST") = dRow.ItemUnitPriceWithoutGST
          dRow1("ItemGrossTotalWithGST") = dRow.ItemGrossTotalWithGST
          dRow1("ItemGrossTotalWithoutGST") = dRow.ItemGrossTotalWithoutGST
          dRow1("ItemDiscountAmountWithGST") = dRow.ItemDiscountAmountWithGST
          dRow1("ItemDiscountAmountWithoutGST") = dRow.ItemDiscountAmountWithoutGST
          dRow1("ItemTotalPriceWithGST") = dRow.ItemTotalPriceWithGST
          dRow1("ItemTotalPriceWithoutGST") = dRow.ItemTotalPriceWithoutGST
          dRow1("ItemGSTAmount") = dRow.ItemGSTAmount
          dRow1("ItemLocalGSTAmount") = dRow.ItemLocalGSTAmount
          dRow1("ItemLocalGrossTotalWithGST") = dRow.ItemLocalGrossTotalWithGST
          dRow1("ItemLocalGrossTotalWithoutGST") = dRow.ItemLocalGrossTotalWithoutGST
          dRow1("ItemLocalDiscountAmountWithGST") = dRow.ItemLocalDiscountAmountWithGST
          dRow1("ItemLocalDiscountAmountWithoutGST") = dRow.ItemLocalDiscountAmountWithoutGST
          dRow1("ItemLocalTotalPriceWithGST") = dRow.ItemLocalTotalPriceWithGST
          dRow1("ItemLocalTotalPriceWithoutGST") = dRow.ItemLocalTotalPriceWithoutGST
          dRow1("AccountNoItem") = dRow.AccountNoItem
          dRow1("AccountNoGST") = dRow.AccountNoGST
          dRow1("AcAccountDepartmentID") = dRow.AcAccountDepartmentID
          dRow1("AcAccountJobID") = dRow.AcAccountJobID
          dRow1("ItemGSTAdjustmentAmount") = dRow.ItemGSTAdjustmentAmount
          dRow1("ItemGSTSystemAmount") = dRow.ItemGSTSystemAmount
          dRow1("ItemLocalGSTAdjustmentAmount") = dRow.ItemLocalGSTAdjustmentAmount
          dRow1("ItemLocalGSTSystemAmount") = dRow.ItemLocalGSTSystemAmount
          dRow1("AccountNoDeferredGST") = dRow.AccountNoDeferredGST
          dRow1("AcTaxID_SRCA_C") = dRow.AcTaxID_SRCA_C
          dRow1("AccountNoGST_SRCA_C") = dRow.AccountNoGST_SRCA_C
          dRow1("ItemGSTAdjustmentAmount_SRCA_C") = dRow.ItemGSTAdjustmentAmount_SRCA_C
          dRow1("ItemLocalGSTAdjustmentAmount_SRCA_C") = dRow.ItemLocalGSTAdjustmentAmount_SRCA_C
          dRow1("AcTariffID") = If(dRow.AcTariffID Is Nothing, DBNull.Value, dRow.AcTariffID)
          dRow1("StockBarcode") = If(dRow.StockBarcode Is Nothing, DBNull.Value, dRow.StockBarcode)
          dRow1("ItemRemark3") = If(dRow.ItemRemark3 Is Nothing, DBNull.Value, dRow.ItemRemark3)
          dRow1("AcEInvoiceItemClassificationID") = If(dRow.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, dRow.AcEInvoiceItemClassificationID)
          dRow1("EInvoiceItemDescription") = dRow.EInvoiceItemDescription
          dRow1("EInvoiceItemUnitPrice") = dRow.EInvoiceItemUnitPrice
          dRow1("AcEInvoiceItemTaxTypeID") = dRow.AcEInvoiceItemTaxTypeID
          dRow1("EInvoiceItemTaxRate") = dRow.EInvoiceItemTaxRate
          dRow1("EInvoiceItemTaxAmount") = dRow.EInvoiceItemTaxAmount
          dRow1("EInvoiceItemTaxExemptionDetails") = If(dRow.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, dRow.EInvoiceItemTaxExemptionDetails)
          dRow1("EInvoiceItemAmountExemptedFromTax") = dRow.EInvoiceItemAmountExemptedFromTax
          dRow1("EInvoiceItemSubTotal") = dRow.EInvoiceItemSubTotal
          dRow1("EInvoiceItemTotalExcludingTax") = dRow.EInvoiceItemTotalExcludingTax
          dRow1("EInvoiceItemQuantity") = dRow.EInvoiceItemQuantity
          dRow1("EInvoiceItemMeasurement") = If(dRow.EInvoiceItemMeasurement Is Nothing, DBNull.Value, dRow.EInvoiceItemMeasurement)
          dRow1("EInvoiceItemDiscountRate") = dRow.EInvoiceItemDiscountRate
          dRow1("EInvoiceItemDiscountAmount") = dRow.EInvoiceItemDiscountAmount
          dRow1("EInvoiceItemFeeChargeRate") = dRow.EInvoiceItemFeeChargeRate
          dRow1("EInvoiceItemFeeChargeAmount") = dRow.EInvoiceItemFeeChargeAmount
          dRow1("EInvoiceItemProductTariffCode") = If(dRow.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, dRow.EInvoiceItemProductTariffCode)
          dRow1("AcEInvoiceItemOriginCountryID") = If(dRow.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, dRow.AcEInvoiceItemOriginCountryID)
          'Advance Costing Calculation
          dRow1("ItemAdvanceCostAmount") = dRow.ItemAdvanceCostAmount
          dRow1("ItemLocalAdvanceCostAmount") = dRow.ItemLocalAdvanceCostAmount
          dt1.Rows.Add(dRow1)

        Next

        'Update and Save here
        objConnection.Open()
        ' Disposing the transaction without a Commit rolls it back. Any exception before Commit
        ' therefore also undoes the header insert.
        Using objTransaction As SqlClient.SqlTransaction = objConnection.BeginTransaction()
          ' The builder's generated insert commands take their connection and transaction from the
          ' SelectCommand at update time. Setting it on both SelectCommands enlists both inserts
          ' in the one transaction.
          DaM.SelectCommand.Transaction = objTransaction
          DaD.SelectCommand.Transaction = objTransaction
          ' The header is inserted first, before its lines.
          DaM.Update(dt)
          ' Lines are written after the header in the same transaction. If this call fails, the
          ' header insert is rolled back and the caller aborts the run.
          DaD.Update(dt1)
          ' Commit makes both inserts durable together. DoSaveToDatabase returns True only after
          ' this point.
          objTransaction.Commit()
        End Using

      End Using

      DoSaveToDatabase = True

    Catch ex As Exception
      ' Only the message is kept, and DoSyncData throws it again as a new exception.
      paramError = ex.Message
      DoSaveToDatabase = False
    End Try
  End Function

  ''' <summary>
  ''' Posts a saved supplier invoice by document number. It returns False with the exception text in
  ''' paramError if the procedure fails or times out.
  ''' </summary>
  Private Function DoPostingTransaction(
    ByVal paramMyAcSupInvoiceM As ValbeRo.EldeNix.DynaMod.Models.AcSupInvoiceM,
    ByRef paramError As String
  ) As Boolean

    ' Returns True only when the procedure call completes without an exception.
    DoPostingTransaction = False

    Try
      ' A fresh connection per document, opened on the next line and disposed by Using.
      Using objConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        objConnection.Open()

        ' Posting runs only after the save succeeded, so a posting failure leaves the document
        ' saved but not posted. The timeout is 600 seconds.
        Dim objCommand As New SqlClient.SqlCommand("EXEC pfPostSupInvoiceEInvoice @AcSupInvoiceMID", objConnection) With
      {
        .CommandType = CommandType.Text,
        .CommandTimeout = 600
      }

        ' AddWithValue infers the parameter type from the .NET value, so the document number is
        ' sent as a Unicode string.
        objCommand.Parameters.AddWithValue("AcSupInvoiceMID", paramMyAcSupInvoiceM.AcSupInvoiceMID)
        ' The returned row count is ignored. Success means only that the call did not throw within
        ' the timeout.
        objCommand.ExecuteNonQuery()
        objConnection.Close()

      End Using
      DoPostingTransaction = True
    Catch ex As Exception
      paramError = ex.Message
      DoPostingTransaction = False
    End Try

  End Function

  ''' <summary>
  ''' Columns every sheet must have before anything is imported. Only their presence is checked, not
  ''' their content or type.
  ''' </summary>
  Private Sub DoInit_ExpectedColumnList()
    With FExpectedColumnList
      ' Clear keeps a second run on the same instance from adding the names again.
      .Clear()
      ' Every column that DoSyncData later copies into the header or line views is in this list.
      ' ToTable cannot fail on a missing column once the check passes.
      .Add("AcSupInvoiceMID")
      .Add("SupplierInvoiceNumber")
      .Add("DocumentDate")
      .Add("CurrencyCode")
      .Add("CurrencyRate")
      .Add("ItemRemark1")
      .Add("ItemUnitPrice")
      .Add("ItemQuantity")
      .Add("ItemGrossTotal")
      .Add("ItemDiscountAmount")
      .Add("TaxType")
      .Add("ItemTaxAmount")
      .Add("ItemTotalPrice")
      .Add("AcEInvoiceItemClassificationID")
      .Add("AcEInvoiceItemTaxTypeID")
      ' The supplier columns from here down to the contact number are the ones DoSaveToDatabase
      ' writes from the sheet's header row.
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
      ' ItemRemark3 is stored on each line as given.
      .Add("ItemRemark3")
    End With
  End Sub

  ''' <summary>
  ''' Checks only the first table of the imported workbook and collects every missing name rather
  ''' than stopping at the first. Any exception returns False.
  ''' </summary>
  Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet,
                                     ByRef paramColumnsNotFound As List(Of String)) As Boolean
    ' False until every expected name is found.
    IsValidExcelColumns = False
    Try
      Dim i As Integer = 0
      ' IndexOf returns -1 for an absent name. DataColumnCollection name lookup ignores case, so
      ' "taxtype" would satisfy "TaxType".
      For Each sColName In FExpectedColumnList
        If dsExcelImported.Tables(0).Columns.IndexOf(sColName) < 0 Then
          ' i counts the missing names and matches the number added to the list in this call.
          i += 1
          paramColumnsNotFound.Add(sColName)
        End If
      Next

      ' A sheet lacking TaxType and ItemRemark3 gives i = 2. The function returns False, and both
      ' names appear in the error message.
      If i = 0 Then
        IsValidExcelColumns = True
      Else
        IsValidExcelColumns = False
      End If

    Catch ex As Exception
      ' A dataset that is Nothing, or one with no tables, throws on Tables(0) and ends here. The
      ' file then goes to Error with a heading but no column names listed.
      IsValidExcelColumns = False
      Exit Function
    End Try

  End Function

End Class
