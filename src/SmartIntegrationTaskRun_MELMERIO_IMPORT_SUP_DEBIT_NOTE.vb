Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports System.Globalization
Imports DevExpress.XtraGrid.Columns
Imports ValbeRo.EldeNix.DynaMod.Models
Imports ValbeRo.SmartEInvoice
Imports DevExpress.XtraSpreadsheet.Services

''' <summary>
''' A scheduled integration task that imports supplier debit notes from spreadsheet files, one
''' note per Document Number, and posts each note after saving it.
''' </summary>
Public Class SmartIntegrationTaskRun_MELMERIO_IMPORT_SUP_DEBIT_NOTE : Inherits SmartIntegrationTaskBase
   ''' <summary>
   ''' Connection used for the company-settings and supplier lookups. DoSyncData replaces it at the
   ''' start of each run with a new one built from the same connection string. The save and post
   ''' steps open their own separate connections, so this one never joins their transaction.
   ''' </summary>
   Dim myConnection As New SqlClient.SqlConnection


#Region "Init Const"
   ''' <summary>
   ''' Names of the header cells a sheet must carry. DoInit_ExpectedColumnList refills it at the
   ''' start of every run, and IsValidExcelColumns reads it to decide whether a file may be
   ''' processed at all.
   ''' </summary>
   Private FExpectedColumnList As New List(Of String)
#End Region

   ''' <summary>
   ''' Set only by DoCalculate when it finds a zero currency rate. DoSyncData reads it right after
   ''' each DoCalculate call and clears it. It carries that one case beside the normal True or False
   ''' result and paramError.
   ''' </summary>
   Private isHasError As Boolean = False
   ''' <summary>
   ''' Text that goes with isHasError. DoSyncData writes it to the log and clears it in the same
   ''' step that resets the flag, so one message never shows up for a later document.
   ''' </summary>
   Private ErrorMsg As String = ""
   ''' <summary>
   ''' Flag for the whole file, not for one note. It is raised when any note in the current file
   ''' hits the zero-rate case. It is read only after all the file's document numbers are done, to
   ''' choose the Error folder over Processed.
   ''' </summary>
   Private isMoveToError As Boolean = False

   ''' <summary>
   ''' Passes the trigger to the base implementation; this class adds no behaviour of its own at
   ''' this point.
   ''' </summary>
   Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
      MyBase.RunProcess(paramSyncTriggerMethod)
   End Sub

   Public Sub New()
      ' Ties this task instance to its own entry in IntegrationTaskEnum. This is the only
      ' task-specific setup the constructor does.
      AcIntegrationTaskMID = IntegrationTaskEnum.MELMERIO_IMPORT_SUP_DEBIT_NOTE
   End Sub

   ''' <summary>
   ''' Reads every file matching FileFormatFileName in the import folder. For each file it trims
   ''' text cells, checks the columns, then each distinct location, then each distinct supplier.
   ''' For every document number not yet in the database, it builds, saves and posts one debit
   ''' note. Finally it moves the file to the Error or Processed subfolder.
   ''' </summary>
   Protected Overrides Sub DoSyncData()
      MyBase.DoSyncData()

      Dim li_RecordProcessed As Integer = 0

      Dim trnCount As Integer = 0
      Dim MyExcelFileName As String = ""

      Dim lb_ProcessOK As Boolean = True
      Dim lb_ProcessError As Boolean = False

      ' These fields live on the instance and keep their values between runs, so they are
      ' cleared before any file is read.
      isHasError = False
      ErrorMsg = ""
      isMoveToError = False


      Dim MySyncDateTimeUpdate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

      'Get excel columns

      DoInit_ExpectedColumnList()

      'cari file import.. 
      Dim ItemCode As String = String.Empty
      Dim i, intTotal As Integer

      ' A fresh connection for this run. It is not opened here. It is only handed to the
      ' SmartCompanySystemSetting constructor below and to each AcSupplier built in DoCalculate.
      myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

      ' Loaded once per run and passed to every DoCalculate call. As a result, every note from
      ' every file in the run uses the same accounts, department, job, line location and e-invoice
      ' identity. A settings change made during the run is not seen until the next run.
      Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

      ' Created once per run. DoCalculate reads only its EInvoiceVersion, which is stamped on
      ' every note header built in this run.
      Dim myeInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

      ' Any exception raised inside this block ends the loop over files, including those thrown
      ' after a failed calculation, save or post. The current file stays in the import folder,
      ' and later files wait for the next run.
      Try
         'check if any pending upload excel file

         Dim myIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

         ' All the working paths come from ImportPath. Error and Processed are plain subfolders of
         ' it, each created only when a file first has to be moved there.
         Dim tPath As String = ImportPath
         ' Used as the Directory.GetFiles search pattern, so wildcards such as * and ? decide
         ' which files in the import folder are picked up.
         Dim tFilter As String = FileFormatFileName
         Dim tErrorPath As String = Path.Combine(tPath, "Error")
         Dim tProcessedPath As String = Path.Combine(tPath, "Processed")
         Dim iCounter As Integer = 0


         'Search File if Existed
         Dim tFileArray = Directory.GetFiles(tPath, tFilter, SearchOption.TopDirectoryOnly)
         ' TopDirectoryOnly keeps files already moved into the Error and Processed subfolders
         ' out of the scan. Sorting gives a fixed processing order by file name.
         Array.Sort(tFileArray)

         ' The file count, fixed before any file is processed. It is used both for the progress
         ' bar range and for the "n of total" text in the label.
         intTotal = tFileArray.Length
         ' The bar advances one step per file, however many documents the file holds.
         pbarMaster.Properties.Maximum = intTotal
         ' The position is raised before each file is worked on, so the bar reaches its maximum
         ' when the last file starts, not when it finishes.
         pbarMaster.Position = 0

         'loop all File in Directory

         For Each tFileName As String In tFileArray

            ' The status is reset for each file, so a failed location or supplier check in one
            ' file does not stop the next file's checks.
            SyncStatus = SyncStatusEnum.Success
            ' Becomes True when at least one note in this file is skipped for carrying mixed
            ' dates. It does not change where the file goes. It only decides, after the copy to
            ' Processed, whether the original is deleted from the import folder.
            Dim lb_ProcessErrorInFile As Boolean = False

            ' One-based position of the current file, used only in the progress text. It starts at
            ' 0 on every run because it is a local of this method.
            i += 1
            trnCount = trnCount + 1

            'Display progress
            lblProgress.Text = $"Processing file: {tFileName} [{i.ToString("n0")}/{intTotal.ToString("n0")} files]"
            ' The same text shown in the label is also written to the activity log, so the log
            ' records which file each later message belongs to.
            DoAddLog(lblProgress.Text)	' log this progress
            pbarMaster.Position += 1
            Application.DoEvents()
            'Do processing

            Dim j As Integer = 0
            Dim tValue As String

            Dim sbMsg As New StringBuilder

            Dim myAcSupDebitNoteM As AcSupDebitNoteM
            Dim myAcSupDebitNoteD As List(Of AcSupDebitNoteD)

            Dim myDataSet As DataSet
            Dim mySourceTable As DataTable

            Dim tColumnName As String

            Dim oneTable As DataTable
            Dim mySqlScript As String

            'Begin Checking

            Dim myExcelLib As New SmartExcelLib
            ' The sheet is read into DatasetForProcessing, and only its first table is used
            ' below.
            myExcelLib.DoImportFile(tFileName, True)
            ' DatasetForProcessing holds what DoImportFile read from the sheet. It may be Nothing
            ' or hold no tables. The guard below and IsValidExcelColumns both allow for that.
            myDataSet = myExcelLib.DatasetForProcessing

            ' A file that yields no table skips the trim step.
            If myDataSet IsNot Nothing AndAlso myDataSet.Tables.Count > 0 Then
               ' Only the first table is read anywhere in this method. Any further sheets or
               ' tables the import produces are ignored.
               mySourceTable = myDataSet.Tables(0)

               'Trim Excel column
               Dim tTrimColumns() As String = {"Document Number",
                                               "Supplier ID",
                                               "Supplier Name",
                                               "Document Reference",
                                               "Document Remark",
                                               "Stock ID",
                                               "Item Remark 1",
                                               "UOM ID",
                                               "Location ID",
                                               "Classification"}

               ' Trimming happens before the distinct and lookup steps below, so "A1 " and "A1"
               ' count as the same value. Empty cells stay DBNull and are left untouched.
               For Each oneRow As DataRow In mySourceTable.Rows
                  For Each theColumn In tTrimColumns
                     ' Contains skips any listed column the sheet does not have, so this step
                     ' never fails on a column that is not there.
                     If mySourceTable.Columns.Contains(theColumn) AndAlso IsDBNull(oneRow(theColumn)) = False Then
                        ' The trimmed text is written back into the dataset itself. Every later
                        ' DataView, distinct list and DoCalculate read therefore sees it. For
                        ' example, a Document Number of " DN01 " becomes "DN01" before the row
                        ' filter for that number is built, so the filter matches it.
                        oneRow(theColumn) = oneRow(theColumn).ToString.Trim
                     End If
                  Next
               Next
            End If

            ' Filled through the ByRef argument with each expected column the sheet lacks. It
            ' stays empty when every column is present, and also when the dataset has no table.
            Dim theColumnsNotFound As New List(Of String)

            ' Runs after trimming but before any database lookup. A sheet with missing columns
            ' therefore costs no queries and goes straight to the Error folder.
            If IsValidExcelColumns(myDataSet, theColumnsNotFound) = False Then

               ' The message starts with a blank line so that, in a log holding several files,
               ' each file's list of missing columns stands apart from the one before.
               sbMsg.AppendLine()
               sbMsg.AppendLine($"Invalid File Format: {tFileName}{vbCrLf}Columns must exists for:")

               ' The same text goes to SyncErrorLog, which collects the problems of every file in
               ' the run. sbMsg is written once to the activity log above.
               SyncErrorLog.AppendLine()
               SyncErrorLog.AppendLine($"Invalid File Format: {tFileName}{vbCrLf}Columns must exists for:")

               For Each oneItem In theColumnsNotFound
                  sbMsg.AppendLine($"{oneItem}")
                  SyncErrorLog.AppendLine($"{oneItem}")
               Next

               DoAddLog(sbMsg.ToString)

               ' The Error folder is created on first use, so a run in which no file fails never
               ' creates it.
               If Directory.Exists(tErrorPath) = False Then Directory.CreateDirectory(tErrorPath)

               Try

                  ' Copy with overwrite followed by Delete replaces a file of the same name
                  ' already in the target folder; File.Move in .NET Framework throws when the
                  ' destination exists. If the copy fails, Delete is not reached and the file
                  ' stays in the import folder.
                  File.Copy(tFileName, Path.Combine(tErrorPath, Path.GetFileName(tFileName)), True)
                  ' Delete runs only after the copy has succeeded, so the file always exists in at
                  ' least one of the two places.
                  File.Delete(tFileName)

               Catch tmpEx As Exception
                  ' A failed move is recorded and the loop goes on. The file then stays in the
                  ' import folder and is checked again, and rejected again, on the next run.
                  SyncErrorLog.AppendLine($"Failed to move file to {tErrorPath}. {tmpEx.Message}")
               End Try
               ' Marks the whole run as finishing with errors, even if later files succeed.
               lb_ProcessError = True
               ' Skips the location and supplier checks and the document loop for this file and
               ' moves on to the next file.
               Continue For
            End If

            '--- Get Location ---
            Dim tmpView1 As New DataView(myDataSet.Tables(0))
            ' Distinct is taken on this single column only. A view over the whole first table
            ' gives one row per location used anywhere in the file.
            Dim tmpLocation() As String = {"Location ID"}

            ' ToTable with distinct set to True returns each location once, so each is looked
            ' up in the database once however many lines use it.
            Dim myLocTable As DataTable = tmpView1.ToTable(True, tmpLocation)

            Dim myErrLoc As New StringBuilder

            ' Every unknown location is logged before the status is tested, so one pass lists
            ' all unknown locations in the file.
            For Each oneRow As DataRow In myLocTable.Rows

               ' ToString turns each cell into text before the lookup, whatever type the sheet
               ' gave the column.
               Dim tmpLocationID As String = oneRow("Location ID").ToString

               ' Each distinct location costs one lookup through myDBConnection. Nothing is cached
               ' between files, so the same location in two files is looked up twice.
               If SmartIntegrationLib.IsLocationExists(tmpLocationID, myDBConnection) = False Then
                  DoAddLog($"Location ID: {tmpLocationID} not found.")
                  myErrLoc.AppendLine($"Location ID: {tmpLocationID} not found.")
                  SyncErrorLog.AppendLine($"Location ID: {tmpLocationID} not found.")
                  ' Failed here blocks the supplier check and the document loop for this file. The
                  ' test at the bottom of the file loop then turns it into lb_ProcessError for the
                  ' run.
                  SyncStatus = SyncStatusEnum.Failed

               End If
            Next


            ' Suppliers are checked only when all locations exist, so a file with both kinds of
            ' error reports only the locations. A file that fails either check is not moved. It
            ' stays in the import folder and is read again on the next run.
            If SyncStatus <> SyncStatusEnum.Failed Then

               '--- Get Supplier ---
               Dim tmpView2 As New DataView(myDataSet.Tables(0))
               Dim tmpSupplier() As String = {"Supplier ID"}

               ' Distinct works the same way as for locations. Three lines for supplier S1 and one
               ' for S2 give two rows and therefore two lookups.
               Dim mySupplierTable As DataTable = tmpView2.ToTable(True, tmpSupplier)

               Dim myErrSupp As New StringBuilder
               For Each oneRow As DataRow In mySupplierTable.Rows

                  Dim tmpSupplierID As String = oneRow("Supplier ID").ToString

                  ' Supplier IDs are looked up once per distinct trimmed value, in the same way
                  ' as locations.
                  If SmartIntegrationLib.IsSupplierExists(tmpSupplierID, myDBConnection) = False Then
                     DoAddLog($"Supplier ID: {tmpSupplierID} not found.")
                     myErrSupp.AppendLine($"Supplier ID: {tmpSupplierID} not found.")
                     SyncErrorLog.AppendLine($"Supplier ID: {tmpSupplierID} not found.")
                     ' As with locations, every unknown supplier is logged before this status
                     ' stops the document loop. One pass therefore lists all the missing suppliers
                     ' in the file.
                     SyncStatus = SyncStatusEnum.Failed
                  End If
               Next

               If SyncStatus <> SyncStatusEnum.Failed Then

                  'Get Total Document
                  Dim IntTotalDoc = (From row As DataRow In myDataSet.Tables(0).Rows
                                     Select row.Field(Of String)("Document Number")).Distinct().ToList()

                  ' One-based position of the current document number within IntTotalDoc. It is
                  ' used only in the progress label.
                  Dim IntDocCount As Integer = 0
                  ' Each distinct Document Number becomes one debit note. Field(Of String)
                  ' above throws if that column is not typed as string.
                  Dim IntTotalDocCount As Integer = IntTotalDoc.Count


                  'Get Distinct Document No
                  For Each tDocumentNo In IntTotalDoc

                     IntDocCount = IntDocCount + 1
                     ' The label shows the document's place among the distinct numbers of this
                     ' file. A file with numbers DN01, DN01, DN02 reports the second as 2 of 2.
                     lblProgress.Text = $"Processing document: {tDocumentNo} [{IntDocCount.ToString("n0")}/{IntTotalDocCount.ToString("n0")} documents]"
                     DoAddLog(lblProgress.Text)

                     ' DoEvents lets the label and log repaint while this loop runs on the
                     ' form's thread.
                     Application.DoEvents()


                     'Check exist record
                     If SmartIntegrationLib.IsExists_AcSupDebitNoteMID(tDocumentNo, myDBConnection) = False Then

                        ' Only numbers not yet stored reach this branch. That check lets a file
                        ' left in the import folder be read again on a later run without saving
                        ' its notes twice.
                        DoAddLog($"Creating New Document: {tDocumentNo}")
                        Application.DoEvents()

                        ' A view over the whole first table. The row filter below narrows it to
                        ' the lines of this one document number.
                        Dim myView As New DataView(myDataSet.Tables(0))
                        ' The document number is bound to a named parameter of the filter template
                        ' instead of being joined into the filter text directly.
                        Dim myFilter As New SymeTra("[Document Number] = @DocumentNumber#s")

                        myFilter.SetParameter("DocumentNumber", tDocumentNo, True)

                        ' The same filter is reused for the detail view below, so a note's
                        ' header and its lines come from the same sheet rows.
                        myView.RowFilter = myFilter.GenerateScript(False)

                        ' Only header-level columns are taken here. Each line of the note adds one
                        ' row, which the grouping below collapses.
                        Dim mytabledataBDMM() As String = {"Document Number", "Document Date", "Supplier ID", "Supplier Name", "Document Reference", "Document Remark", "Location ID", "Currency Rate", "Document Number Orig"}
                        Dim myheaderTable As DataTable

                        ' ToTable throws if any of these columns is absent from the sheet.
                        ' IsValidExcelColumns lists all of them, so such a sheet is sent to the
                        ' Error folder before this point.
                        myheaderTable = myView.ToTable(False, mytabledataBDMM)

                        '--------------------
                        myheaderTable = myheaderTable.AsEnumerable().GroupBy(Function(row) New With {
                                             Key .AcSupInvoiceMID = row("Document Number"),
                                             Key .DocumentDate = row("Document Date")
                                          }).Select(Function(grp) grp.First()).CopyToDataTable()

                        ' Grouping on Document Number and Document Date leaves one row for each
                        ' distinct date under this number. More than one row means the lines of
                        ' one note carry different dates, and the whole note is skipped.
                        ' Supplier, location, rate, reference, remark and Document Number Orig
                        ' are taken from the first line of the group. Other values in those
                        ' columns on later lines with the same date are not compared.
                        If myheaderTable.Rows.Count > 1 Then
                           ' Separator lines make this skip easy to spot in a long activity log.
                           DoAddLog("----------------------------------------------------------------------------------------------------")
                           DoAddLog($"Record skipped due to Duplicate AcSupDebitNoteMID within the Excel: {tDocumentNo}")
                           DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                           Application.DoEvents()

                           ' This makes the run finish as Failed even though the file's other
                           ' notes are still processed.
                           lb_ProcessError = True
                           ' This keeps the original file in the import folder after its copy
                           ' reaches Processed, so it is read again on the next run.
                           lb_ProcessErrorInFile = True
                           ' Moves on to the next document number. Nothing is built, saved or
                           ' posted for this one.
                           Continue For
                        End If
                        '--------------------

                        For Each oneCheckListRow As DataRow In myheaderTable.Rows

                           ' Kept as the cell's text only for the log. DoCalculate parses the same
                           ' cell itself, strictly as yyyy-MM-dd.
                           Dim tDocumentDate As String = oneCheckListRow("Document Date").ToString
                           Dim tSupplierID As String = oneCheckListRow("Supplier ID").ToString
                           ' The term is fixed at CASH for every note; this value is only
                           ' logged, and DoCalculate sets the same term.
                           Dim tAcTermID As String = "CASH"
                           ' Reference and remark are logged here and then read again by
                           ' DoCalculate, which copies them to RefDocumentNo and DocumentRemark.
                           Dim tDocumentReference As String = oneCheckListRow("Document Reference").ToString
                           Dim tDocumentRemark As String = oneCheckListRow("Document Remark").ToString
                           ' This is the value as the sheet gives it. DoCalculate later turns an
                           ' empty value into "NA", so the log shows it blank in that case.
                           Dim tDocumentNumberOrig As String = oneCheckListRow("Document Number Orig").ToString

                           ' Each header value goes on its own log line, so a rejected note can be
                           ' traced back to the exact cell values that were read.
                           DoAddLog($"Document Date: {tDocumentDate}")
                           DoAddLog($"Supplier ID : {tSupplierID}")
                           DoAddLog($"AcTerm ID : {tAcTermID}")
                           DoAddLog($"Document Reference : {tDocumentReference}")
                           DoAddLog($"Document Remark : {tDocumentRemark}")
                           DoAddLog($"Match Document No : {tDocumentNumberOrig}")

                           Application.DoEvents()

                           '------------------- Process Detail ------------------
                           Dim myViewDetailTable As New DataView(myDataSet.Tables(0))

                           ' Same rows as the header view, but with no grouping. Every sheet row
                           ' of the document becomes one line, including a row that repeats
                           ' another exactly.
                           myViewDetailTable.RowFilter = myFilter.GenerateScript(False)

                           ' The same rule applies to TaxAmt, which is also in the expected
                           ' column list.
                           Dim myTableData() As String = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "TaxAmt", "Amount", "Classification"}
                           ' DoCalculate reads each value from this table by column name, so the
                           ' order listed here does not affect the note that is built.
                           Dim mydetailTable = myViewDetailTable.ToTable(False, myTableData)

                           ' Counts lines for the log only. DoCalculate numbers the lines again
                           ' itself, in the same row order.
                           Dim intItemNo As Integer = 0
                           ' This loop only logs. Its Convert.ToDecimal calls use the current
                           ' culture and throw on text that is not a number. That exception
                           ' ends the run before anything is saved for this document.
                           For Each Trows As DataRow In mydetailTable.Rows
                              intItemNo = intItemNo + 1

                              ' Text fields are taken with ToString, so an empty cell logs as an
                              ' empty value and never throws.
                              Dim tStockID As String = Trows("Stock ID").ToString
                              Dim tUomID As String = Trows("UOM ID").ToString
                              Dim tItemRemark1 As String = Trows("Item Remark 1").ToString
                              ' These locals exist only for the log. DoCalculate converts the same
                              ' cells again on its own.
                              Dim tQuantity As Decimal = 0
                              Dim tUnitPrice As Decimal = 0
                              Dim tDiscount As Decimal = 0
                              Dim tGSTInputTaxCode As String = String.Empty
                              Dim tTaxAmount As Decimal = 0
                              Dim tClassification As String = Trows("Classification").ToString

                              ' DBNull.ToString returns an empty string, so an empty cell
                              ' leaves the value at 0.
                              If Trows("TaxAmt").ToString <> "" Then
                                 tTaxAmount = Convert.ToDecimal(Trows("TaxAmt"))
                              End If

                              If Trows("Quantity").ToString <> "" Then
                                 tQuantity = Convert.ToDecimal(Trows("Quantity"))
                              End If

                              If Trows("Unit Price").ToString <> "" Then
                                 tUnitPrice = Convert.ToDecimal(Trows("Unit Price"))
                              End If

                              If Trows("Discount").ToString <> "" Then
                                 tDiscount = Convert.ToDecimal(Trows("Discount"))
                              End If

                              DoAddLog($"   Item No: {intItemNo.ToString}")
                              DoAddLog($"   Stock ID: {tStockID}")
                              DoAddLog($"   UOM ID: {tUomID}")
                              DoAddLog($"   Item Remark 1 : {tItemRemark1}")
                              ' N0 shows no decimals, so a quantity of 2.5 is logged rounded to a
                              ' whole number. The stored quantity keeps its decimals.
                              DoAddLog($"   Quantity : {tQuantity.ToString("N0")}")
                              ' Money values are logged with two decimals and thousands separators
                              ' from the current culture. This formatting does not affect any
                              ' stored value.
                              DoAddLog($"   Unit Price : {tUnitPrice.ToString("N2")}")
                              DoAddLog($"   Discount : {tDiscount.ToString("N2")}")
                              DoAddLog($"   TaxAmt : {tTaxAmount.ToString("N2")}")
                              DoAddLog($"   Classification : {tClassification}")

                              Application.DoEvents()
                           Next

                           ' Fresh objects are created for each header row; DoCalculate
                           ' replaces them through its ByRef parameters.
                           myAcSupDebitNoteM = New AcSupDebitNoteM
                           ' This starts as an empty list. If DoCalculate fails, this empty list
                           ' is what remains, and the method throws before it is ever saved.
                           myAcSupDebitNoteD = New List(Of AcSupDebitNoteD)

                           ' False until DoCalculate returns. Despite its name, it reports whether
                           ' the whole note was built, not only its tax.
                           Dim MyIsCalculateGST As Boolean = False
                           Dim MyCalculateError As String = String.Empty
                           ' Gets the grouped header table, which has exactly one row by this
                           ' point, together with this document's lines. A True result means both
                           ' ByRef objects now hold the built note.
                           MyIsCalculateGST = DoCalculate(myheaderTable, mydetailTable, myAcSupDebitNoteM, myAcSupDebitNoteD, myCompanySetting, myeInvoiceApiClient, MyCalculateError)

                           ' DoCalculate also returns False when the currency rate is zero. In
                           ' that case it sets isHasError and ErrorMsg and leaves
                           ' MyCalculateError empty. This check therefore has to come before
                           ' the MyIsCalculateGST test. In the other order, a zero rate would
                           ' throw an exception with an empty message and end the whole run,
                           ' instead of only sending this file to the Error folder.
                           If isHasError = True Then
                              DoAddLog("----------------------------------------------------------------------------------------------------")
                              DoAddLog(ErrorMsg)
                              DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                              'Log
                              isHasError = False
                              ' Cleared here, together with isHasError above, so the next
                              ' document's zero-rate test starts clean.
                              ErrorMsg = ""
                              ' This decision is kept until every document number in the file has
                              ' been handled. Only then is the file moved.
                              isMoveToError = True

                              ' Exit For only leaves the loop over header rows, which holds a
                              ' single row here, so the next document number is still
                              ' processed. Because isMoveToError is now set, the file goes to
                              ' the Error folder once all its documents are done, even if other
                              ' notes in it were saved and posted.
                              Exit For
                           End If

                           If MyIsCalculateGST = False Then
                              ' An exception message from DoCalculate, such as a Document Date
                              ' that is not in yyyy-MM-dd form, is thrown again here. The outer
                              ' Catch then ends the whole run. Notes already saved from this file
                              ' stay saved, and the file stays in the import folder.
                              Throw New Exception(MyCalculateError)
                           End If

                           ' The label is updated before the database work so the form shows which
                           ' document a slow save belongs to.
                           lblProgress.Text = $"Saving document: {tDocumentNo}..."
                           DoAddLog(lblProgress.Text)
                           Application.DoEvents()

                           'save to db
                           Dim MySaveError As String = String.Empty
                           ' False until DoSaveToDatabase returns. It is True only when the header
                           ' and all lines were committed.
                           Dim MySaveBDM As Boolean = False
                           ' Posting comes only after a successful save, because the posting
                           ' call receives nothing but the note ID.
                           MySaveBDM = DoSaveToDatabase(myAcSupDebitNoteM, myAcSupDebitNoteD, MySaveError, myheaderTable)

                           ' A failed save also ends the run. The transaction in DoSaveToDatabase
                           ' was never committed, so no part of this note is stored, and the next
                           ' run builds it again from the sheet.
                           If MySaveBDM = False Then
                              Throw New Exception(MySaveError)
                           End If

                           ' Reached only after the commit, so the posting procedure always finds
                           ' the header and lines it needs in the database.
                           lblProgress.Text = $"Posting document: {tDocumentNo}..."
                           DoAddLog(lblProgress.Text)
                           Application.DoEvents()

                           Dim MyPostError As String = String.Empty
                           Dim MyPostBDM As Boolean = False
                           ' Only the note ID is used from the object passed in.
                           MyPostBDM = DoPostingTransaction(myAcSupDebitNoteM, MyPostError)

                           If MyPostBDM = False Then
                              ' The note was already committed when posting began. A later run
                              ' finds it in the database and skips it at the existence check
                              ' instead of building it again.
                              Throw New Exception(MyPostError)
                           End If

                        Next

                     Else
                        ' An existing number is neither an error nor new work. A file whose
                        ' numbers all exist still goes to Processed.
                        DoAddLog($"Record skipped due to Document already exists: {tDocumentNo}")
                        Application.DoEvents()

                     End If

                  Next

                  ' isMoveToError is set when a document in this file had a zero currency rate.
                  If isMoveToError = True Then
                     ' A zero-rate note makes the whole run finish as Failed, even when every
                     ' other note in the file was saved and posted.
                     lb_ProcessError = True

                     If Directory.Exists(tErrorPath) = False Then Directory.CreateDirectory(tErrorPath)

                     Try
                        ' Overwrite is allowed, so a file of the same name left in Error by an
                        ' earlier run is replaced by this one.
                        File.Copy(tFileName, Path.Combine(tErrorPath, Path.GetFileName(tFileName)), True)
                        File.Delete(tFileName)

                     Catch tmpEx As Exception
                        ' If the move fails the file stays in the import folder. Its saved notes
                        ' are skipped on the next read, and the zero-rate note fails again.
                        SyncErrorLog.AppendLine($"Failed to move file to {tErrorPath}. {tmpEx.Message}")
                     End Try

                     ' Cleared so the next file does not inherit the Error routing.
                     isMoveToError = False

                  Else
                     ' Created on first use, like the Error folder.
                     If Directory.Exists(tProcessedPath) = False Then Directory.CreateDirectory(tProcessedPath)
                     Try
                        ' The copy is made in every case, including after a mixed-date skip. The
                        ' Processed folder therefore always holds the latest version of each
                        ' finished file.
                        File.Copy(tFileName, Path.Combine(tProcessedPath, Path.GetFileName(tFileName)), True)

                        ' After a duplicate in this file, a copy goes to Processed but the
                        ' original stays in the import folder and is read again on the next
                        ' run. On that run its already saved notes are skipped.
                        If lb_ProcessErrorInFile = False Then
                           File.Delete(tFileName)
                        End If

                     Catch ax As Exception
                        ' The failure goes to both the activity log and SyncErrorLog, so it shows
                        ' in the run's error report as well.
                        DoAddLog(ax.Message)
                        SyncErrorLog.AppendLine($"Failed to move file to {tProcessedPath}. {ax.Message}")
                        ' Failed here is turned into lb_ProcessError by the check just after this
                        ' block, even though the file's notes were saved.
                        SyncStatus = SyncStatusEnum.Failed
                        Application.DoEvents()

                     End Try
                  End If
               End If
            End If
            ' Covers the location, supplier and Processed-move failures, which all leave
            ' SyncStatus at Failed. lb_ProcessError keeps that result after the next file resets
            ' SyncStatus to Success.
            If SyncStatus = SyncStatusEnum.Failed Then lb_ProcessError = True
         Next

         ' Only lb_ProcessError decides the final status here. It is set when a note was skipped
         ' for mixed dates and by any file that fails its checks or goes to Error.
         If lb_ProcessError = False Then
            ' An empty import folder also ends here, because the file loop never runs and
            ' lb_ProcessError stays False.
            lblProgress.Text = "Process completed."
            Application.DoEvents()

            ' SyncStatus may still hold the last file's value. It is set again here so the final
            ' status reflects the whole run.
            SyncStatus = SyncStatusEnum.Success
         Else
            lblProgress.Text = "Process completed with errors."
            ' Failed even if most files went through. The details are in SyncErrorLog and the
            ' activity log.
            SyncStatus = SyncStatusEnum.Failed
            Application.DoEvents()

         End If

      Catch ex As Exception
         ' Anything thrown inside the file loop ends here. The run is marked failed and the
         ' message is kept in SyncErrorLog.
         lblProgress.Text = "Process completed with errors."
         SyncStatus = SyncStatusEnum.Failed
         ' Only the message is kept. Files and notes handled before the exception keep whatever
         ' state they had reached.
         SyncErrorLog.AppendLine(ex.Message)

         ' Lets the form repaint the final label before the method returns.
         Application.DoEvents()

      End Try

   End Sub

   ''' <summary>
   ''' Builds one debit note header and its lines from a single header row and its detail rows.
   ''' Returns False with the message in paramError when an exception is thrown. For a zero
   ''' currency rate it also returns False, but reports through isHasError and ErrorMsg instead.
   ''' </summary>
   Private Function DoCalculate(paramSupDebitNoteM As DataTable, paramSupDebitNoteD As DataTable,
                                ByRef paramAcSupDebitNoteM As AcSupDebitNoteM, ByRef paramAcSupDebitNoteD As List(Of AcSupDebitNoteD),
                                paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                ByRef paramError As String) As Boolean

      ' Stays False unless every header row is built. The zero-rate exit and the Catch both return
      ' it unchanged as False.
      Dim lb_Status As Boolean = False
      ' The settings loaded once by DoSyncData are used for account numbers, the company's
      ' e-invoice identity and the line location.
      Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting

      Try
         ' Every imported note and line is stamped with this user and with one timestamp taken
         ' once. The header and all its lines therefore carry the same create and edit time.
         Dim DocUserid As String = "SMART"
         Dim DocDateTime As DateTime = Now

         ' One iteration per header row; DoSyncData only calls this with exactly one row.
         For Each oneRow As DataRow In paramSupDebitNoteM.Rows

            ' The company comes from the running task, not from the sheet, so one file cannot
            ' create notes for another company.
            Dim MyAcCompanyID As String = AcCompanyID
            ' The sheet's Document Number becomes the note's primary ID as it stands, after the
            ' trim in DoSyncData. It is also reused below as the supplier invoice number and the
            ' e-invoice document number.
            Dim MyAcSupDebitNoteMID As String = oneRow("Document Number").ToString
            ' Document Date is parsed from the cell's text and must read exactly as a
            ' four-digit year, two-digit month and two-digit day joined by dashes. Any other
            ' form raises a FormatException. That exception is caught below and fails the
            ' calculation for this document.
            Dim MyDocumentDate As Date = DateTime.ParseExact(oneRow("Document Date").ToString, "yyyy-MM-dd", CultureInfo.InvariantCulture)
            ' The header's location comes from the sheet and was checked against the database in
            ' DoSyncData. The lines take theirs from company settings instead.
            Dim MyAcLocationID As String = oneRow("Location ID").ToString
            ' The supplier is taken from the first row of the group and was checked against the
            ' database in DoSyncData. It also drives the currency and the self-billed choice
            ' below.
            Dim MyAcSupplierID As String = oneRow("Supplier ID").ToString
            ' The term does not come from the sheet. Every imported note uses this one value.
            Dim MyAcTermID As String = "CASH"
            Dim MyRefDocumentNo As String = oneRow("Document Reference").ToString
            Dim MyDocumentRemark As String = oneRow("Document Remark").ToString
            ' CDec parses the text with the current culture. An empty cell raises an
            ' InvalidCastException, which is caught below. This rate multiplies every local
            ' amount on the lines.
            Dim MyCurrencyRate As Decimal = CDec(oneRow("Currency Rate").ToString)

            ' Every local line amount is the foreign amount times this rate, so a zero rate
            ' would store zero for all local values. Exit Function leaves lb_Status False and
            ' paramError unchanged. The caller reads isHasError to tell this case apart from an
            ' exception.
            If MyCurrencyRate = 0 Then
               ' Setting this flag, instead of throwing, lets DoSyncData send the file to Error
               ' while it goes on with the file's other documents.
               isHasError = True
               ErrorMsg = "Currency Rate cannot be 0. Import failed."
               ' Leaves at once. The ByRef outputs keep the empty objects DoSyncData passed in,
               ' and nothing for this document is saved.
               Exit Function
            End If

            ' The supplier invoice number is the debit note's own document number from the
            ' sheet.
            Dim MySupplierInvoiceNumber As String = MyAcSupDebitNoteMID
            ' The original invoice number links this debit note back to what it adjusts. It is
            ' stored on the header and on every line.
            Dim MyAcSupInvoiceMID As String = oneRow("Document Number Orig").ToString

            ' An empty Document Number Orig becomes "NA". The same value goes to the header's
            ' AcSupInvoiceMID and to each line's MatchDocumentNo.
            If String.IsNullOrEmpty(MyAcSupInvoiceMID) Then
               MyAcSupInvoiceMID = "NA"
            End If

            ' The note is built in locals and copied to the ByRef parameters only after the whole
            ' row has been processed.
            Dim myAcSupDebitNoteM As New AcSupDebitNoteM
            Dim myAcSupDebitNoteD As New List(Of AcSupDebitNoteD)
            ' Only EInvoiceVersion is read from this client.
            Dim myeInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
            ' The currency comes from the supplier record, not from the sheet; only the rate is
            ' read from the sheet.
            Dim mySupplier As New AcSupplier(MyAcSupplierID, myConnection)

            ' The document number from the sheet is the key that later lines, the save and the
            ' posting procedure all refer to.
            myAcSupDebitNoteM.AcSupDebitNoteMID = MyAcSupDebitNoteMID
            myAcSupDebitNoteM.AcSupplierID = MyAcSupplierID
            myAcSupDebitNoteM.AcLocationID = MyAcLocationID
            ' ParseExact with a date-only format gives midnight, so DocumentDate carries no time
            ' of day.
            myAcSupDebitNoteM.DocumentDate = MyDocumentDate
            myAcSupDebitNoteM.AcTermID = MyAcTermID
            ' The delivery order number is not supplied by the sheet and is stored empty.
            myAcSupDebitNoteM.SupplierDONumber = String.Empty
            myAcSupDebitNoteM.SupplierInvoiceNumber = MySupplierInvoiceNumber
            ' The totals start at zero here and are overwritten from the finished lines at the end
            ' of this method. Their values at this point are never saved.
            myAcSupDebitNoteM.DocumentItemGrossTotal = 0
            myAcSupDebitNoteM.DocumentItemDiscountTotal = 0
            myAcSupDebitNoteM.DocumentItemTaxTotal = 0
            myAcSupDebitNoteM.DocumentItemTotalPrice = 0
            myAcSupDebitNoteM.DocumentDiscountType = String.Empty
            myAcSupDebitNoteM.DocumentDiscountAmount = 0
            myAcSupDebitNoteM.DocumentNetAmount = 0
            myAcSupDebitNoteM.DocumentCentBalance = 0
            myAcSupDebitNoteM.DocumentFinalAmount = 0
            ' The currency comes from the supplier record, while the rate comes from the sheet.
            ' The sheet must therefore give the rate for the supplier's currency.
            myAcSupDebitNoteM.AcCurrencyID = mySupplier.AcCurrencyID
            myAcSupDebitNoteM.CurrencyRate = MyCurrencyRate
            myAcSupDebitNoteM.DocumentLocalItemTaxTotal = 0
            myAcSupDebitNoteM.DocumentLocalItemTotalPrice = 0
            myAcSupDebitNoteM.DocumentLocalDiscountAmount = 0
            myAcSupDebitNoteM.DocumentLocalNetAmount = 0
            myAcSupDebitNoteM.DocumentLocalCentBalance = 0
            myAcSupDebitNoteM.DocumentLocalFinalAmount = 0
            ' This is "NA" when the sheet's Document Number Orig is empty.
            myAcSupDebitNoteM.AcSupInvoiceMID = MyAcSupInvoiceMID
            myAcSupDebitNoteM.DocumentReason = String.Empty
            ' The reference and remark are copied as trimmed text from the first row of the group.
            myAcSupDebitNoteM.RefDocumentNo = MyRefDocumentNo
            myAcSupDebitNoteM.DocumentRemark = MyDocumentRemark
            myAcSupDebitNoteM.ExtraRemark1 = String.Empty
            myAcSupDebitNoteM.ExtraRemark2 = String.Empty
            myAcSupDebitNoteM.ExtraRemark3 = String.Empty
            myAcSupDebitNoteM.ExtraRemark4 = String.Empty
            myAcSupDebitNoteM.DocumentNote = String.Empty
            ' Imported notes start uncancelled with a stamp of 0.
            myAcSupDebitNoteM.IsCancel = "N"
            ' The same user and timestamp are used for creation and last edit, since the import
            ' both creates and finishes the note.
            myAcSupDebitNoteM.CreateBy = DocUserid
            myAcSupDebitNoteM.CreateDate = DocDateTime
            myAcSupDebitNoteM.EditBy = DocUserid
            myAcSupDebitNoteM.EditDate = DocDateTime
            myAcSupDebitNoteM.Stamp = 0
            myAcSupDebitNoteM.ImportDeclarationNumber = String.Empty
            myAcSupDebitNoteM.AcCompanyID = MyAcCompanyID
            ' GST is switched off for the note. Tax still comes in through the TaxAmt column on
            ' each line.
            myAcSupDebitNoteM.IsEnableGST = "N"
            myAcSupDebitNoteM.DocumentItemGrossTotalWithGST = 0
            myAcSupDebitNoteM.DocumentItemGrossTotalWithoutGST = 0
            myAcSupDebitNoteM.DocumentItemDiscountAmountWithGST = 0
            myAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST = 0
            myAcSupDebitNoteM.DocumentItemTotalPriceWithGST = 0
            myAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST = 0
            myAcSupDebitNoteM.DocumentItemGSTAmount = 0
            myAcSupDebitNoteM.DocumentItemLocalGSTAmount = 0
            myAcSupDebitNoteM.DocumentLocalItemGrossTotal = 0
            myAcSupDebitNoteM.DocumentLocalItemGrossTotalWithGST = 0
            myAcSupDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
            myAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithGST = 0
            myAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0
            ' Posting accounts, department and job come from company settings for every note;
            ' no sheet column overrides them.
            myAcSupDebitNoteM.AccountNoTrade = myCompanySetting.AccountNoTradeCreditorControl
            ' Department and job for the header come from company settings. The lines take the
            ' same two values.
            myAcSupDebitNoteM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
            myAcSupDebitNoteM.AcAccountJobID = myCompanySetting.AcAccountJobID
            myAcSupDebitNoteM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
            myAcSupDebitNoteM.AccountNoTax = myCompanySetting.AccountNoSalesTax
            myAcSupDebitNoteM.IsDeferredGST = "N"
            ' The GST document date follows the note's own document date.
            myAcSupDebitNoteM.GSTDocumentDate = MyDocumentDate
            myAcSupDebitNoteM.DocumentItemGSTAdjustmentAmount = 0
            myAcSupDebitNoteM.DocumentItemLocalGSTAdjustmentAmount = 0
            myAcSupDebitNoteM.DocumentItemGSTSystemAmount = 0
            myAcSupDebitNoteM.DocumentItemLocalGSTSystemAmount = 0
            ' Every imported note is put into the same purchase group, "SYSTEM".
            myAcSupDebitNoteM.AcPurchaseGroupMID = "SYSTEM"
            myAcSupDebitNoteM.SSTExemptionCertNumber = String.Empty
            ' SVT and SLT are both switched off for imported notes.
            myAcSupDebitNoteM.IsEnableSVT = "N"
            myAcSupDebitNoteM.IsEnableSLT = "N"

            ' Whether e-invoicing applies is decided by the note's document date, not by the
            ' date of the import run.
            If myCompanySetting.IsEInvoiceMYSEffective(MyDocumentDate) Then
               ' The test uses the parsed document date, so a note dated before e-invoicing took
               ' effect gets "N" even when the run happens later.
               myAcSupDebitNoteM.IsEnableEInvoiceMYS = "Y"
            Else
               myAcSupDebitNoteM.IsEnableEInvoiceMYS = "N"
            End If

            ' Every imported note starts in this e-invoice flow state. Its status fields start
            ' empty until a submission fills them.
            myAcSupDebitNoteM.AcEInvoiceDocumentFlowID = "Ready to Submit"
            myAcSupDebitNoteM.AcEInvoiceDocumentStatusID = String.Empty
            myAcSupDebitNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty
            ' The nullable e-invoice scheduling dates start as Nothing, and DoSaveToDatabase
            ' writes each of them as DBNull.
            myAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
            myAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
            myAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
            myAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
            myAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo = Nothing
            myAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
            myAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
            myAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
            myAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom = Nothing
            myAcSupDebitNoteM.EInvoiceEligibleCancelDateTo = Nothing
            ' Imported notes are never marked as consolidated, so the consolidated document number
            ' stays Nothing.
            myAcSupDebitNoteM.IsConsolidatedEInvoice = "N"
            myAcSupDebitNoteM.EInvoiceDocumentNumber_Consolidated = Nothing

            ' Any value other than "N", including an empty one, takes the Else branch, which
            ' fills the supplier block from the supplier record. The document type test further
            ' down uses the same condition and has to stay in step with this one.
            If mySupplier.EInvoiceIsSelfBilledSupplier = "N" Then
               ' When the supplier is not self-billed, the supplier block carries the company's
               ' own registration details.
               myAcSupDebitNoteM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
               myAcSupDebitNoteM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
               myAcSupDebitNoteM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
               myAcSupDebitNoteM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
               myAcSupDebitNoteM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
               myAcSupDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
               myAcSupDebitNoteM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
               myAcSupDebitNoteM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
               myAcSupDebitNoteM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
               myAcSupDebitNoteM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
               ' The business activity description is copied together with the MSIC code from the
               ' same source.
               myAcSupDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

               ' Empty SST and tourism tax numbers from company settings are stored as "NA". In
               ' the Else branch the supplier's own values are copied as they are, even when
               ' empty.
               If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                  ' A non-empty SST number is copied as it is.
                  myAcSupDebitNoteM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
               Else
                  myAcSupDebitNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
               End If

               If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                  myAcSupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
               Else
                  myAcSupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
               End If

               myAcSupDebitNoteM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
               myAcSupDebitNoteM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
               myAcSupDebitNoteM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
               myAcSupDebitNoteM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
               myAcSupDebitNoteM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
               myAcSupDebitNoteM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
               myAcSupDebitNoteM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID
               myAcSupDebitNoteM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
            Else
               ' A supplier that is self-billed, or whose flag is anything but "N", supplies its
               ' own registration, address and contact details.
               myAcSupDebitNoteM.EInvoiceRegName_Supplier = mySupplier.EInvoiceRegName
               myAcSupDebitNoteM.EInvoiceRegTIN_Supplier = mySupplier.EInvoiceRegTIN
               myAcSupDebitNoteM.EInvoiceRegNumber_Supplier = mySupplier.EInvoiceRegNumber
               myAcSupDebitNoteM.EInvoiceSupplierRegType = mySupplier.EInvoiceRegType
               myAcSupDebitNoteM.EInvoiceSupplierRegNumber_NRIC = mySupplier.EInvoiceRegNumber_NRIC
               myAcSupDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT = mySupplier.EInvoiceRegNumber_PASSPORT
               myAcSupDebitNoteM.EInvoiceSupplierRegNumber_BRN = mySupplier.EInvoiceRegNumber_BRN
               myAcSupDebitNoteM.EInvoiceSupplierRegNumber_ARMY = mySupplier.EInvoiceRegNumber_ARMY
               myAcSupDebitNoteM.EInvoiceRegEmail_Supplier = mySupplier.EInvoiceRegEmail
               myAcSupDebitNoteM.AcEInvoiceSupplierMSICID_Supplier = mySupplier.AcEInvoiceSupplierMSICID
               myAcSupDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier = mySupplier.EInvoiceRegBusinessActivityDescription
               ' No "NA" fallback is applied in this branch, so an empty SST or tourism tax number
               ' on the supplier stays empty.
               myAcSupDebitNoteM.EInvoiceRegSSTNumber_Supplier = mySupplier.EInvoiceRegSSTNumber
               myAcSupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = mySupplier.EInvoiceRegTourismTaxRegNumber
               myAcSupDebitNoteM.EInvoiceAddressLine0_Supplier = mySupplier.EInvoiceAddressLine0
               myAcSupDebitNoteM.EInvoiceAddressLine1_Supplier = mySupplier.EInvoiceAddressLine1
               myAcSupDebitNoteM.EInvoiceAddressLine2_Supplier = mySupplier.EInvoiceAddressLine2
               myAcSupDebitNoteM.EInvoiceAddressPostalZone_Supplier = mySupplier.EInvoiceAddressPostalZone
               myAcSupDebitNoteM.EInvoiceAddressCityName_Supplier = mySupplier.EInvoiceAddressCityName
               myAcSupDebitNoteM.AcEInvoiceAddressStateID_Supplier = mySupplier.AcEInvoiceAddressStateID
               myAcSupDebitNoteM.AcEInvoiceAddressCountryID_Supplier = mySupplier.AcEInvoiceAddressCountryID
               myAcSupDebitNoteM.EInvoiceRegContactNumber_Supplier = mySupplier.EInvoiceRegContactNumber
            End If

            ' The buyer block is always filled from company settings, whichever branch filled
            ' the supplier block.
            myAcSupDebitNoteM.EInvoiceRegName_Buyer = myCompanySetting.EInvoiceRegName
            ' The buyer TIN and registration number come from the same company settings as the
            ' buyer name.
            myAcSupDebitNoteM.EInvoiceRegTIN_Buyer = myCompanySetting.EInvoiceRegTIN
            myAcSupDebitNoteM.EInvoiceRegNumber_Buyer = myCompanySetting.EInvoiceRegNumber
            ' The buyer's nationality flag is taken from company settings. The supplier block has
            ' no matching assignment in either branch.
            myAcSupDebitNoteM.EInvoiceBuyerIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
            myAcSupDebitNoteM.EInvoiceBuyerRegType = myCompanySetting.EInvoiceRegType
            myAcSupDebitNoteM.EInvoiceBuyerRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
            myAcSupDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
            myAcSupDebitNoteM.EInvoiceBuyerRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
            myAcSupDebitNoteM.EInvoiceBuyerRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY

            ' The buyer SST number uses the same "NA" fallback as the supplier branch for
            ' companies that are not self-billed.
            If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
               myAcSupDebitNoteM.EInvoiceRegSSTNumber_Buyer = myCompanySetting.EInvoiceRegSSTNumber
            Else
               myAcSupDebitNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
            End If

            ' The buyer email, address and contact number all come from company settings.
            myAcSupDebitNoteM.EInvoiceRegEmail_Buyer = myCompanySetting.EInvoiceRegEmail
            myAcSupDebitNoteM.EInvoiceAddressLine0_Buyer = myCompanySetting.EInvoiceAddressLine0
            myAcSupDebitNoteM.EInvoiceAddressLine1_Buyer = myCompanySetting.EInvoiceAddressLine1
            myAcSupDebitNoteM.EInvoiceAddressLine2_Buyer = myCompanySetting.EInvoiceAddressLine2
            myAcSupDebitNoteM.EInvoiceAddressPostalZone_Buyer = myCompanySetting.EInvoiceAddressPostalZone
            myAcSupDebitNoteM.EInvoiceAddressCityName_Buyer = myCompanySetting.EInvoiceAddressCityName
            myAcSupDebitNoteM.AcEInvoiceAddressStateID_Buyer = myCompanySetting.AcEInvoiceAddressStateID
            myAcSupDebitNoteM.AcEInvoiceAddressCountryID_Buyer = myCompanySetting.AcEInvoiceAddressCountryID
            myAcSupDebitNoteM.EInvoiceRegContactNumber_Buyer = myCompanySetting.EInvoiceRegContactNumber
            ' Records which e-invoice version the note was built for, taken from the client
            ' created for this run.
            myAcSupDebitNoteM.EInvoiceVersion = myeInvoiceApiClient.EInvoiceVersion

            ' This is the same self-billed test as the supplier block above.
            If mySupplier.EInvoiceIsSelfBilledSupplier = "N" Then
               ' Both document type values are stored as text codes.
               myAcSupDebitNoteM.AcEInvoiceDocumentTypeID = "NA"
            Else
               myAcSupDebitNoteM.AcEInvoiceDocumentTypeID = "13"
            End If

            ' The e-invoice document number is the debit note ID itself.
            myAcSupDebitNoteM.EInvoiceDocumentNumber = myAcSupDebitNoteM.AcSupDebitNoteMID
            ' The original validation UUID and the cancel reason start empty on a new note.
            myAcSupDebitNoteM.EInvoiceValidationUUID_Original = String.Empty
            myAcSupDebitNoteM.EInvoiceCancelReason = String.Empty
            ' The e-invoice date is the note's document date, at midnight.
            myAcSupDebitNoteM.EInvoiceDate = MyDocumentDate

            ' Declared here and reset to 0 just before the line loop.
            Dim intItemNo As Integer

            ' The e-invoice timestamp keeps the document's day but takes the hour, minute and
            ' second of the moment this line runs.
            myAcSupDebitNoteM.EInvoicedatetime = New DateTime(MyDocumentDate.Year, MyDocumentDate.Month, MyDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
            ' The issuer signature, billing frequency and billing period are left blank.
            myAcSupDebitNoteM.EInvoiceIssuerDigitalSignature = String.Empty
            ' The e-invoice currency and rate repeat the note's own currency and rate, so both
            ' always agree.
            myAcSupDebitNoteM.AcEInvoiceCurrencyID = mySupplier.AcCurrencyID
            myAcSupDebitNoteM.EInvoiceCurrencyRate = MyCurrencyRate
            myAcSupDebitNoteM.AcEInvoiceBillingFrequencyID = String.Empty
            myAcSupDebitNoteM.EInvoiceBillingPeriodStartDate = Nothing
            myAcSupDebitNoteM.EInvoiceBillingPeriodEndDate = Nothing
            myAcSupDebitNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
            ' These per-tax-type amounts stay 0. The summary block at the end sets them to 0
            ' again.
            myAcSupDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
            myAcSupDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
            myAcSupDebitNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
            myAcSupDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
            ' Placeholders only. The excluding, including, net, discount, tax and payable totals
            ' are all overwritten after the lines are built.
            myAcSupDebitNoteM.EInvoiceTotalExcludingTax = 0
            myAcSupDebitNoteM.EInvoiceTotalIncludingTax = 0
            myAcSupDebitNoteM.EInvoiceTotalNetAmount = 0
            myAcSupDebitNoteM.EInvoiceTotalDiscountValue = 0
            myAcSupDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
            myAcSupDebitNoteM.EInvoiceTotalTaxAmount = 0
            myAcSupDebitNoteM.EInvoiceTotalPayableAmount = 0
            myAcSupDebitNoteM.EInvoiceRoundingAmount = 0
            ' Payment mode, bank account, payment terms and prepayment details are not taken from
            ' the sheet and start empty or 0.
            myAcSupDebitNoteM.AcEInvoicePaymentModeID = String.Empty
            myAcSupDebitNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
            myAcSupDebitNoteM.EInvoicePaymentTerms = String.Empty
            myAcSupDebitNoteM.EInvoicePrePaymentAmount = 0
            myAcSupDebitNoteM.EInvoicePrePaymentDate = Nothing
            myAcSupDebitNoteM.EInvoicePrePaymentdatetime = Nothing
            myAcSupDebitNoteM.EInvoicePrePaymentReferenceNumber = Nothing
            myAcSupDebitNoteM.EInvoiceBillReferenceNumber = Nothing
            ' Shipping recipient details are marked not applicable, with billing the same as
            ' shipping. The recipient fields below are therefore left blank.
            myAcSupDebitNoteM.EInvoiceIsShippingRecipientApplicable = "N"
            myAcSupDebitNoteM.EInvoiceIsBillingSameAsShipping = "Y"
            myAcSupDebitNoteM.EInvoiceShippingRecipientName = String.Empty
            myAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
            myAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
            myAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
            myAcSupDebitNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
            myAcSupDebitNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
            myAcSupDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
            myAcSupDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
            myAcSupDebitNoteM.EInvoiceShippingRecipientTIN = String.Empty
            myAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
            ' Fixed defaults for the unused shipping recipient block. They are not checked against
            ' any other setting.
            myAcSupDebitNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
            myAcSupDebitNoteM.EInvoiceShippingRecipientRegType = "BRN"
            myAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
            myAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
            myAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
            myAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
            myAcSupDebitNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
            myAcSupDebitNoteM.EInvoiceIncoterms = String.Empty
            myAcSupDebitNoteM.EInvoiceFreeTradeAgreement = String.Empty
            myAcSupDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
            myAcSupDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
            ' Additional discount, additional fee and other charges are all off or 0 for imported
            ' notes.
            myAcSupDebitNoteM.EInvoiceAdditionalDiscountAmount = 0
            myAcSupDebitNoteM.EInvoiceAdditionalFeeAmount = 0
            myAcSupDebitNoteM.EInvoiceOtherChargesIsEnabled = "N"
            myAcSupDebitNoteM.EInvoiceOtherChargesAmount = 0
            myAcSupDebitNoteM.EInvoiceOtherChargesReason = String.Empty
            ' From here the submission, validation, retrieval and cancellation tracking fields
            ' start empty, "N", 0 or Nothing. Nothing has been submitted for a new note.
            myAcSupDebitNoteM.EInvoiceSubmissionUUID = String.Empty
            myAcSupDebitNoteM.EInvoiceValidationUUID = String.Empty
            myAcSupDebitNoteM.EInvoiceValidationdatetime = Nothing
            myAcSupDebitNoteM.EInvoiceValidationDate = Nothing
            myAcSupDebitNoteM.EInvoiceValidationLink = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
            myAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionRequestDate = Nothing
            myAcSupDebitNoteM.EInvoiceSubmissionRequestBy = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionRequestBody = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionResponseDate = Nothing
            myAcSupDebitNoteM.EInvoiceSubmissionResponseBy = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionResponseBody = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionResponseIsError = "N"
            myAcSupDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
            myAcSupDebitNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate = Nothing
            myAcSupDebitNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate = Nothing
            myAcSupDebitNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionResponseBody = Nothing
            myAcSupDebitNoteM.EInvoiceGetSubmissionResponseIsError = "N"
            myAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived = Nothing
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued = Nothing
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived = Nothing
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated = Nothing
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime = Nothing
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime = Nothing
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
            myAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
            myAcSupDebitNoteM.EInvoiceCancelRequestDate = Nothing
            myAcSupDebitNoteM.EInvoiceCancelRequestBy = String.Empty
            myAcSupDebitNoteM.EInvoiceCancelRequestBody = String.Empty
            myAcSupDebitNoteM.EInvoiceCancelResponseDate = Nothing
            myAcSupDebitNoteM.EInvoiceCancelResponseBy = String.Empty
            myAcSupDebitNoteM.EInvoiceCancelResponseBody = String.Empty
            myAcSupDebitNoteM.EInvoiceCancelResponseIsError = "N"
            myAcSupDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
            myAcSupDebitNoteM.EInvoiceCancelResponseErrorCode = String.Empty
            myAcSupDebitNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
            myAcSupDebitNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
            myAcSupDebitNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
            ' Process tracking starts at stamp 0 with no name, user, dates or log.
            myAcSupDebitNoteM.EInvoiceProcessStamp = 0
            myAcSupDebitNoteM.EInvoiceProcessName = String.Empty
            myAcSupDebitNoteM.EInvoiceProcessBy = String.Empty
            myAcSupDebitNoteM.EInvoiceProcessStartDate = Nothing
            myAcSupDebitNoteM.EInvoiceProcessEndDate = Nothing
            myAcSupDebitNoteM.EInvoiceProcessLog = String.Empty
            myAcSupDebitNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
            myAcSupDebitNoteM.EInvoiceMatchType = String.Empty
            myAcSupDebitNoteM.EInvoiceMatchDocumentNo = String.Empty
            myAcSupDebitNoteM.EInvoiceMatchReferenceNumber = String.Empty
            ' Advance cost starts at 0 here and is summed again from the lines, which are also 0,
            ' at the end.
            myAcSupDebitNoteM.DocumentItemAdvanceCostAmount = 0
            myAcSupDebitNoteM.DocumentItemLocalAdvanceCostAmount = 0
            myAcSupDebitNoteM.AdvanceCostCalculationMethod = String.Empty

            ' Restarts line numbering for this document at 0. The loop raises it before the first
            ' line, so lines run 1, 2, 3.
            intItemNo = 0

            For Each oneDetailRow As DataRow In paramSupDebitNoteD.Rows
               ' Item numbers restart at 1 for each document and follow the order of the
               ' filtered sheet rows; ItemNo and ItemDisplaySeq always match.
               intItemNo = intItemNo + 1

               ' Stock, UOM and remark are read as text, so an empty cell becomes an empty string
               ' and never throws.
               Dim tStockID As String = oneDetailRow("Stock ID").ToString
               Dim tUomID As String = oneDetailRow("UOM ID").ToString
               Dim tItemRemark1 As String = oneDetailRow("Item Remark 1").ToString
               Dim tQuantity As Decimal = 0
               Dim tUnitPrice As Decimal = 0
               Dim tGSTInputTaxCode As String = String.Empty
               Dim tDiscount As Decimal = 0
               ' Starts at "N". The test on tIsInclusive below decides its final value.
               Dim tIsGSTInclusive As String = "N"
               ' The classification code is copied from the sheet as it stands. Only its trimming
               ' happened in DoSyncData.
               Dim tClassification As String = oneDetailRow("Classification").ToString
               ' Every line uses tax type "06", the same value set on the header's
               ' AcEInvoiceItemTaxTypeID_Document. Changing one without the other makes header
               ' and lines disagree.
               Dim tTaxTypeID As String = "06"
               Dim tIsInclusive As Integer = 0
               ' Stays 0 when the TaxAmt cell is empty.
               Dim tTaxAmount As Decimal = 0

               If oneDetailRow("Quantity").ToString <> "" Then
                  ' Convert.ToDecimal on a text cell parses with the current culture. Text that is
                  ' not a number throws, and the Catch of this method returns False with that
                  ' message.
                  tQuantity = Convert.ToDecimal(oneDetailRow("Quantity"))
               End If

               ' Unit price follows the same empty-as-zero rule as quantity.
               If oneDetailRow("Unit Price").ToString <> "" Then
                  tUnitPrice = Convert.ToDecimal(oneDetailRow("Unit Price"))
               End If

               ' The discount is read as an amount, so a cell holding 10 means 10.00 off the line,
               ' not ten percent.
               If oneDetailRow("Discount").ToString <> "" Then
                  tDiscount = Convert.ToDecimal(oneDetailRow("Discount"))
               End If

               ' tIsInclusive is set to 0 above and never changed, so ItemIsGSTInclusive is
               ' always "N" for imported lines.
               If tIsInclusive = 0 Then
                  tIsGSTInclusive = "N"
               Else
                  tIsGSTInclusive = "Y"
               End If

               ' The tax amount is taken as given in the sheet. Nothing here checks it against any
               ' rate.
               If oneDetailRow("TaxAmt").ToString <> "" Then
                  tTaxAmount = Convert.ToDecimal(oneDetailRow("TaxAmt"))
               End If

               ' One object per sheet row. It is only added to the list after all its fields are
               ' set.
               Dim oneDetail As New AcSupDebitNoteD

               ' Line IDs are new GUIDs and never come from the sheet.
               oneDetail.AcSupDebitNoteDID = Guid.NewGuid().ToString
               ' Each line carries the header's ID, which links them when both are inserted in
               ' DoSaveToDatabase.
               oneDetail.AcSupDebitNoteMID = myAcSupDebitNoteM.AcSupDebitNoteMID
               oneDetail.ItemNo = intItemNo
               oneDetail.ItemDisplaySeq = intItemNo
               ' The line company repeats the header company, so both always match.
               oneDetail.AcCompanyID = MyAcCompanyID
               ' The stock ID is stored as given, after trimming. This method does not look it up
               ' in the database.
               oneDetail.AcStockID = tStockID
               oneDetail.AcStockUOMID = tUomID
               oneDetail.ItemUnitPrice = tUnitPrice
               ' A quantity of 0 from an empty cell gives a gross total of 0 for the line.
               oneDetail.ItemQuantity = tQuantity
               ' Gross is quantity times unit price, before any discount: 3 × 12.50 = 37.50.
               oneDetail.ItemGrossTotal = tUnitPrice * tQuantity
               oneDetail.ItemDiscountType = CStr(tDiscount).ToString
               oneDetail.ItemDiscountAmount = tDiscount
               ' No tax code is set on the line. The tax amount alone carries the tax.
               oneDetail.ItemTaxInput = String.Empty
               ' This foreign-currency tax is also summed into DocumentItemTaxTotal later.
               oneDetail.ItemTaxAmount = tTaxAmount
               ' Discount is an amount, not a percentage, and is subtracted once per line:
               ' 37.50 − 2.50 = 35.00. A discount larger than the gross gives a negative line
               ' total.
               oneDetail.ItemTotalPrice = oneDetail.ItemGrossTotal - oneDetail.ItemDiscountAmount
               ' Every line uses the header's rate, so the local line totals always add up to the
               ' local header totals.
               oneDetail.ItemCurrencyRate = MyCurrencyRate
               ' Each local amount is the matching foreign amount times ItemCurrencyRate. At a
               ' rate of 4.20, a line total of 35.00 becomes 147.00. Decimal keeps these
               ' products exact, and no rounding is applied here.
               oneDetail.ItemLocalGrossTotal = oneDetail.ItemGrossTotal * oneDetail.ItemCurrencyRate
               oneDetail.ItemLocalDiscountAmount = oneDetail.ItemDiscountAmount * oneDetail.ItemCurrencyRate
               oneDetail.ItemLocalTaxAmount = oneDetail.ItemTaxAmount * oneDetail.ItemCurrencyRate
               oneDetail.ItemLocalTotalPrice = oneDetail.ItemTotalPrice * oneDetail.ItemCurrencyRate
               ' The full remark text is kept here. Only the e-invoice description below is cut to
               ' 300 characters.
               oneDetail.ItemRemark1 = tItemRemark1
               oneDetail.ItemRemark2 = String.Empty
               ' Matching is off for imported lines, while MatchDocumentNo still records the
               ' original invoice number.
               oneDetail.MatchIsActive = "N"
               oneDetail.MatchType = String.Empty
               oneDetail.MatchDocumentNo = MyAcSupInvoiceMID
               ' No specific item of the original invoice is matched, so the match item number is
               ' 0.
               oneDetail.MatchItemNo = 0
               oneDetail.SupplierSKU = String.Empty
               ' The user and timestamp match the header's exactly, since both come from DocUserid
               ' and DocDateTime.
               oneDetail.CreateBy = DocUserid
               oneDetail.CreateDate = DocDateTime
               oneDetail.EditBy = DocUserid
               oneDetail.EditDate = DocDateTime
               ' New lines start with a stamp of 0, like the header.
               oneDetail.Stamp = 0
               ' Line location comes from company settings, not from the sheet's Location ID,
               ' which is used only for the header.
               oneDetail.AcLocationID = myCompanySetting.AcLocationID
               oneDetail.AcTaxID = String.Empty
               ' Always "N" here, which keeps the lines consistent with the tax-exclusive amounts
               ' computed below.
               oneDetail.ItemIsGSTInclusive = tIsGSTInclusive
               oneDetail.ItemIsCapitalGoods = "N"
               ' The percentage stays 0 even when TaxAmt is not 0, because tax is given as an
               ' amount, not a rate.
               oneDetail.ItemGSTPercent = 0
               ' With no tax percentage, the input, with-GST and without-GST unit prices are all
               ' the plain unit price.
               oneDetail.ItemUnitPriceInput = oneDetail.ItemUnitPrice
               oneDetail.ItemUnitPriceWithGST = oneDetail.ItemUnitPrice
               oneDetail.ItemUnitPriceWithoutGST = oneDetail.ItemUnitPrice
               ' The gross total is the same with or without GST, since tax is only added to the
               ' line total.
               oneDetail.ItemGrossTotalWithGST = oneDetail.ItemGrossTotal
               oneDetail.ItemGrossTotalWithoutGST = oneDetail.ItemGrossTotal
               ' The discount is likewise the same in both forms.
               oneDetail.ItemDiscountAmountWithGST = oneDetail.ItemDiscountAmount
               oneDetail.ItemDiscountAmountWithoutGST = oneDetail.ItemDiscountAmount
               ' Tax comes from the TaxAmt column as given and is added on top, because lines
               ' are stored as tax-exclusive with ItemGSTPercent at 0: 35.00 + 2.10 = 37.10.
               oneDetail.ItemTotalPriceWithGST = oneDetail.ItemTotalPrice + tTaxAmount
               ' The without-GST total is the discounted total, 35.00 in the running example.
               oneDetail.ItemTotalPriceWithoutGST = oneDetail.ItemTotalPrice
               ' GST amount and tax amount hold the same sheet value, so both header sums give the
               ' same figure.
               oneDetail.ItemGSTAmount = tTaxAmount
               ' Local GST at a rate of 4.20 on a tax of 2.10 is 8.82.
               oneDetail.ItemLocalGSTAmount = tTaxAmount * oneDetail.ItemCurrencyRate
               ' The local gross with GST uses the foreign gross, not the taxed total: 37.50 ×
               ' 4.20 = 157.50.
               oneDetail.ItemLocalGrossTotalWithGST = oneDetail.ItemGrossTotalWithGST * oneDetail.ItemCurrencyRate
               oneDetail.ItemLocalGrossTotalWithoutGST = oneDetail.ItemGrossTotalWithoutGST * oneDetail.ItemCurrencyRate
               oneDetail.ItemLocalDiscountAmountWithGST = oneDetail.ItemDiscountAmountWithGST * oneDetail.ItemCurrencyRate
               oneDetail.ItemLocalDiscountAmountWithoutGST = oneDetail.ItemDiscountAmountWithoutGST * oneDetail.ItemCurrencyRate
               ' The local taxed line total is 37.10 × 4.20 = 155.82. Summed over all lines, this
               ' figure becomes DocumentLocalNetAmount.
               oneDetail.ItemLocalTotalPriceWithGST = oneDetail.ItemTotalPriceWithGST * oneDetail.ItemCurrencyRate
               oneDetail.ItemLocalTotalPriceWithoutGST = oneDetail.ItemTotalPriceWithoutGST * oneDetail.ItemCurrencyRate
               ' The line account numbers, department and job all come from company settings. No
               ' sheet column overrides them.
               oneDetail.AccountNoItem = myCompanySetting.AccountNoSales
               oneDetail.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
               oneDetail.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
               oneDetail.AcAccountJobID = myCompanySetting.AcAccountJobID
               oneDetail.AccountNoDeferredGST = myCompanySetting.AccountNoDeferredGSTInput
               ' GST adjustment and system amounts are 0 on every line, so their header sums are 0
               ' too.
               oneDetail.ItemGSTAdjustmentAmount = 0
               oneDetail.ItemGSTSystemAmount = 0
               oneDetail.ItemLocalGSTAdjustmentAmount = 0
               oneDetail.ItemLocalGSTSystemAmount = 0
               ' Tariff, barcode and third remark are not supplied by the sheet and are stored
               ' empty.
               oneDetail.AcTariffID = String.Empty
               oneDetail.StockBarcode = String.Empty
               oneDetail.ItemRemark3 = String.Empty
               ' The e-invoice classification code is taken straight from the sheet's
               ' Classification column.
               oneDetail.AcEInvoiceItemClassificationID = tClassification

               ' The e-invoice description holds at most 300 characters, so longer remarks are
               ' cut there while ItemRemark1 keeps the full text. ItemRemark1 comes from
               ' ToString and is never Nothing, so Length can always be read.
               If oneDetail.ItemRemark1.Length <= 300 Then
                  oneDetail.EInvoiceItemDescription = oneDetail.ItemRemark1
               Else
                  oneDetail.EInvoiceItemDescription = oneDetail.ItemRemark1.Substring(0, 300)
               End If

               ' The e-invoice unit price is the tax-exclusive unit price.
               oneDetail.EInvoiceItemUnitPrice = oneDetail.ItemUnitPriceWithoutGST
               oneDetail.AcEInvoiceItemTaxTypeID = tTaxTypeID
               ' Because ItemGSTPercent is 0, the e-invoice tax rate is 0 while the e-invoice tax
               ' amount carries the real tax.
               oneDetail.EInvoiceItemTaxRate = oneDetail.ItemGSTPercent
               oneDetail.EInvoiceItemTaxAmount = oneDetail.ItemGSTAmount
               oneDetail.EInvoiceItemTaxExemptionDetails = String.Empty
               oneDetail.EInvoiceItemAmountExemptedFromTax = 0
               ' The subtotal is the gross before discount, 37.50 in the running example. The
               ' total excluding tax below is after discount, 35.00.
               oneDetail.EInvoiceItemSubTotal = oneDetail.ItemGrossTotalWithoutGST
               oneDetail.EInvoiceItemTotalExcludingTax = oneDetail.ItemTotalPriceWithoutGST
               ' The e-invoice quantity keeps the full decimal quantity.
               oneDetail.EInvoiceItemQuantity = oneDetail.ItemQuantity

               ' The e-invoice measurement holds at most 5 characters. A UOM ID of "PIECES" is
               ' stored there as "PIECE", while AcStockUOMID keeps all six.
               If oneDetail.AcStockUOMID.Length <= 5 Then
                  oneDetail.EInvoiceItemMeasurement = oneDetail.AcStockUOMID
               Else
                  oneDetail.EInvoiceItemMeasurement = oneDetail.AcStockUOMID.Substring(0, 5)
               End If

               ' The discount rate stays 0 because the discount is an amount. The amount itself is
               ' copied into the e-invoice discount below.
               oneDetail.EInvoiceItemDiscountRate = 0
               oneDetail.EInvoiceItemDiscountAmount = oneDetail.ItemDiscountAmount
               oneDetail.EInvoiceItemFeeChargeRate = 0
               oneDetail.EInvoiceItemFeeChargeAmount = 0
               oneDetail.EInvoiceItemProductTariffCode = String.Empty
               oneDetail.AcEInvoiceItemOriginCountryID = String.Empty
               ' Advance cost is 0 on every line.
               oneDetail.ItemAdvanceCostAmount = 0
               oneDetail.ItemLocalAdvanceCostAmount = 0

               ' Lines are added in sheet row order, matching the item numbers given above.
               myAcSupDebitNoteD.Add(oneDetail)
            Next

            ' Header totals are sums over the lines built above. A document with no detail rows
            ' gets 0 in every total, since Sum over an empty list returns 0.
            myAcSupDebitNoteM.DocumentItemGrossTotal = myAcSupDebitNoteD.Sum(Function(x) x.ItemGrossTotal)
            ' Total line discount, a sum of the amounts subtracted on each line.
            myAcSupDebitNoteM.DocumentItemDiscountTotal = myAcSupDebitNoteD.Sum(Function(x) x.ItemDiscountAmount)
            ' Sum of the sheet tax amounts in foreign currency.
            myAcSupDebitNoteM.DocumentItemTaxTotal = myAcSupDebitNoteD.Sum(Function(x) x.ItemTaxAmount)
            ' Sum of the discounted, tax-exclusive line totals.
            myAcSupDebitNoteM.DocumentItemTotalPrice = myAcSupDebitNoteD.Sum(Function(x) x.ItemTotalPrice)
            ' No document-level discount is applied on import, so the type is empty and the amount
            ' 0.
            myAcSupDebitNoteM.DocumentDiscountType = String.Empty
            myAcSupDebitNoteM.DocumentDiscountAmount = 0
            ' Net amount is the sum of the tax-inclusive line totals. Lines of 37.10 and 20.00
            ' give 57.10. That figure also becomes the final and payable amount, because the
            ' document discount and cent balance are 0.
            myAcSupDebitNoteM.DocumentNetAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
            myAcSupDebitNoteM.DocumentCentBalance = 0
            ' With no cent balance or document discount, the final amount is exactly the net
            ' amount.
            myAcSupDebitNoteM.DocumentFinalAmount = myAcSupDebitNoteM.DocumentNetAmount
            ' The local tax total and local price total are sums of the per-line local values.
            myAcSupDebitNoteM.DocumentLocalItemTaxTotal = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalTaxAmount)
            myAcSupDebitNoteM.DocumentLocalItemTotalPrice = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
            ' There is no document discount, so its local value is 0 too.
            myAcSupDebitNoteM.DocumentLocalDiscountAmount = 0
            ' The local net is the sum of each line's taxed total times the rate. For 57.10 at
            ' 4.20 it is 239.82.
            myAcSupDebitNoteM.DocumentLocalNetAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
            myAcSupDebitNoteM.DocumentLocalCentBalance = 0
            myAcSupDebitNoteM.DocumentLocalFinalAmount = myAcSupDebitNoteM.DocumentLocalNetAmount
            ' The with-GST and without-GST gross sums are equal, since the two line fields hold
            ' the same value.
            myAcSupDebitNoteM.DocumentItemGrossTotalWithGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
            myAcSupDebitNoteM.DocumentItemGrossTotalWithoutGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
            myAcSupDebitNoteM.DocumentItemDiscountAmountWithGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
            myAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
            myAcSupDebitNoteM.DocumentItemTotalPriceWithGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
            myAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
            ' Sum of the sheet tax amounts, the same figure as DocumentItemTaxTotal.
            myAcSupDebitNoteM.DocumentItemGSTAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemGSTAmount)
            myAcSupDebitNoteM.DocumentItemLocalGSTAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGSTAmount)
            ' The local gross total is the sum of the per-line local gross figures.
            myAcSupDebitNoteM.DocumentLocalItemGrossTotal = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
            myAcSupDebitNoteM.DocumentLocalItemGrossTotalWithGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
            myAcSupDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
            myAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
            myAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
            ' These sums are 0, because every line set these amounts to 0.
            myAcSupDebitNoteM.DocumentItemGSTAdjustmentAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemGSTAdjustmentAmount)
            myAcSupDebitNoteM.DocumentItemLocalGSTAdjustmentAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
            myAcSupDebitNoteM.DocumentItemGSTSystemAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemGSTSystemAmount)
            myAcSupDebitNoteM.DocumentItemLocalGSTSystemAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalGSTSystemAmount)
            ' Same values as set earlier, applied again at the end.
            myAcSupDebitNoteM.SSTExemptionCertNumber = String.Empty
            myAcSupDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
            myAcSupDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
            myAcSupDebitNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
            myAcSupDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
            ' The e-invoice discount is the sum of the line discounts.
            myAcSupDebitNoteM.EInvoiceTotalDiscountValue = myAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST
            myAcSupDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
            myAcSupDebitNoteM.EInvoiceRoundingAmount = 0
            ' The e-invoice tax is the sum of the line tax amounts.
            myAcSupDebitNoteM.EInvoiceTotalTaxAmount = myAcSupDebitNoteM.DocumentItemGSTAmount
            ' The net amount is the tax-exclusive total after line discounts.
            myAcSupDebitNoteM.EInvoiceTotalNetAmount = myAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST
            ' DocumentDiscountAmount is set to 0 above, so the excluding-tax total equals the
            ' sum of the lines' totals without tax.
            myAcSupDebitNoteM.EInvoiceTotalExcludingTax = myAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST - myAcSupDebitNoteM.DocumentDiscountAmount
            ' This always equals DocumentFinalAmount, since both are the line totals plus line
            ' tax. For example, lines of 35.00 with 2.10 tax and 20.00 with none give 55.00 +
            ' 2.10 = 57.10.
            myAcSupDebitNoteM.EInvoiceTotalIncludingTax = myAcSupDebitNoteM.EInvoiceTotalExcludingTax + myAcSupDebitNoteM.DocumentItemGSTAmount
            ' The payable amount follows the final amount, with no prepayment or rounding taken
            ' off.
            myAcSupDebitNoteM.EInvoiceTotalPayableAmount = myAcSupDebitNoteM.DocumentFinalAmount
            ' Both advance cost sums are 0 from the lines.
            myAcSupDebitNoteM.DocumentItemAdvanceCostAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemAdvanceCostAmount)
            myAcSupDebitNoteM.DocumentItemLocalAdvanceCostAmount = myAcSupDebitNoteD.Sum(Function(x) x.ItemLocalAdvanceCostAmount)

            ' The ByRef outputs are replaced once per header row. The caller passes a single
            ' row, since mixed-date notes are skipped before the call; with more rows only the
            ' last would remain. They are set only after the whole row succeeds, so after an
            ' exception the caller still holds the empty objects it passed in.
            paramAcSupDebitNoteM = myAcSupDebitNoteM
            paramAcSupDebitNoteD = myAcSupDebitNoteD
         Next

         ' Reached only when every header row was built; an early exit on a zero rate leaves
         ' lb_Status False.
         lb_Status = True

      Catch ex As Exception
         ' Only the message is passed back. DoSyncData throws it again as a new exception, which
         ' ends the run.
         paramError = ex.Message
         lb_Status = False
      End Try

      ' True means the ByRef parameters now hold a complete note ready for DoSaveToDatabase.
      Return lb_Status

   End Function

   ''' <summary>
   ''' Inserts one debit note header and its lines through data adapters. Returns False with the
   ''' message in paramError on any exception.
   ''' </summary>
   Private Function DoSaveToDatabase(ByRef paramMyAcSupDebitNoteM As AcSupDebitNoteM,
                          ByRef paramMyAcSupDebitNoteD As List(Of AcSupDebitNoteD), ByRef paramError As String,
                          ByRef paramAcSupDebitNoteMFromExcel As DataTable) As Boolean

      ' Set to True only after the commit.
      Dim lb_Status As Boolean = False

      Try

         ' WHERE 1 = 2 returns no rows, so Fill brings only the table's schema. NewRow then has
         ' every column of the table, and the command builders derive their INSERT commands
         ' from this select.
         Dim mySQL_Master As String = "SELECT * FROM AcSupDebitNoteM WHERE 1 = 2"

         ' The same schema-only query as the master, applied to the line table.
         Dim mySQL_Detail = "SELECT * FROM AcSupDebitNoteD WHERE 1 = 2"

         ' This connection is separate from myConnection, and Using closes it even when an
         ' exception is thrown. Fill opens and closes it on its own while it is closed. It is
         ' opened before the inserts so that both run in one transaction.
         Using sqlMyConn As New SqlConnection(myDBConnection.DBConnectionString)

            ' Both adapters share one connection, which is what allows a single transaction to
            ' cover both inserts.
            Dim daMaster As New SqlClient.SqlDataAdapter(mySQL_Master, sqlMyConn)
            ' Each builder supplies the INSERT command its adapter runs in Update. It needs the
            ' table's key information to do so.
            Dim cmdMasterBuilder As New SqlClient.SqlCommandBuilder(daMaster)

            Dim daDetail As New SqlClient.SqlDataAdapter(mySQL_Detail, sqlMyConn)
            Dim cmdDetailBuilder As New SqlClient.SqlCommandBuilder(daDetail)


            ' An empty table that Fill shapes from the database schema. No column list is written
            ' by hand here.
            Dim dtAcSupDebitNoteM As New DataTable("AcSupDebitNoteM")

            ' After Fill the table has every column of AcSupDebitNoteM and no rows.
            daMaster.Fill(dtAcSupDebitNoteM)

            Dim dtAcSupDebitNoteD As New DataTable("AcSupDebitNoteD")

            ' The line table is shaped the same way, so NewRow below carries every line column.
            daDetail.Fill(dtAcSupDebitNoteD)

            '------------------------- BEGIN Insert Master Table -------------------
            Dim myNewRowMaster As DataRow = dtAcSupDebitNoteM.NewRow

            ' Each name must match a column in the filled schema. An unknown name throws, the
            ' Catch returns False, and nothing is inserted, because the Update calls come later.
            myNewRowMaster("AcSupDebitNoteMID") = paramMyAcSupDebitNoteM.AcSupDebitNoteMID
            myNewRowMaster("AcSupplierID") = paramMyAcSupDebitNoteM.AcSupplierID
            myNewRowMaster("AcLocationID") = paramMyAcSupDebitNoteM.AcLocationID
            myNewRowMaster("DocumentDate") = paramMyAcSupDebitNoteM.DocumentDate
            ' An empty term falls back to "CASH", the same term DoCalculate always sets.
            myNewRowMaster("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupDebitNoteM.AcTermID), "CASH", paramMyAcSupDebitNoteM.AcTermID)
            myNewRowMaster("SupplierDONumber") = paramMyAcSupDebitNoteM.SupplierDONumber
            myNewRowMaster("SupplierInvoiceNumber") = paramMyAcSupDebitNoteM.SupplierInvoiceNumber
            myNewRowMaster("DocumentItemGrossTotal") = paramMyAcSupDebitNoteM.DocumentItemGrossTotal
            myNewRowMaster("DocumentItemDiscountTotal") = paramMyAcSupDebitNoteM.DocumentItemDiscountTotal
            myNewRowMaster("DocumentItemTaxTotal") = paramMyAcSupDebitNoteM.DocumentItemTaxTotal
            myNewRowMaster("DocumentItemTotalPrice") = paramMyAcSupDebitNoteM.DocumentItemTotalPrice
            myNewRowMaster("DocumentDiscountType") = paramMyAcSupDebitNoteM.DocumentDiscountType
            myNewRowMaster("DocumentDiscountAmount") = paramMyAcSupDebitNoteM.DocumentDiscountAmount
            myNewRowMaster("DocumentNetAmount") = paramMyAcSupDebitNoteM.DocumentNetAmount
            myNewRowMaster("DocumentCentBalance") = paramMyAcSupDebitNoteM.DocumentCentBalance
            myNewRowMaster("DocumentFinalAmount") = paramMyAcSupDebitNoteM.DocumentFinalAmount
            ' The currency comes from the supplier record and the rate from the sheet, as set in
            ' DoCalculate.
            myNewRowMaster("AcCurrencyID") = paramMyAcSupDebitNoteM.AcCurrencyID
            myNewRowMaster("CurrencyRate") = paramMyAcSupDebitNoteM.CurrencyRate
            myNewRowMaster("DocumentLocalItemTaxTotal") = paramMyAcSupDebitNoteM.DocumentLocalItemTaxTotal
            myNewRowMaster("DocumentLocalItemTotalPrice") = paramMyAcSupDebitNoteM.DocumentLocalItemTotalPrice
            myNewRowMaster("DocumentLocalDiscountAmount") = paramMyAcSupDebitNoteM.DocumentLocalDiscountAmount
            myNewRowMaster("DocumentLocalNetAmount") = paramMyAcSupDebitNoteM.DocumentLocalNetAmount
            myNewRowMaster("DocumentLocalCentBalance") = paramMyAcSupDebitNoteM.DocumentLocalCentBalance
            myNewRowMaster("DocumentLocalFinalAmount") = paramMyAcSupDebitNoteM.DocumentLocalFinalAmount
            myNewRowMaster("AcSupInvoiceMID") = paramMyAcSupDebitNoteM.AcSupInvoiceMID
            myNewRowMaster("DocumentReason") = paramMyAcSupDebitNoteM.DocumentReason
            myNewRowMaster("RefDocumentNo") = paramMyAcSupDebitNoteM.RefDocumentNo
            myNewRowMaster("DocumentRemark") = paramMyAcSupDebitNoteM.DocumentRemark
            myNewRowMaster("ExtraRemark1") = paramMyAcSupDebitNoteM.ExtraRemark1
            myNewRowMaster("ExtraRemark2") = paramMyAcSupDebitNoteM.ExtraRemark2
            myNewRowMaster("ExtraRemark3") = paramMyAcSupDebitNoteM.ExtraRemark3
            myNewRowMaster("ExtraRemark4") = paramMyAcSupDebitNoteM.ExtraRemark4
            myNewRowMaster("DocumentNote") = paramMyAcSupDebitNoteM.DocumentNote
            myNewRowMaster("IsCancel") = paramMyAcSupDebitNoteM.IsCancel
            myNewRowMaster("CreateBy") = paramMyAcSupDebitNoteM.CreateBy
            ' Creation and edit stamps are written as DoCalculate set them, all the same moment.
            myNewRowMaster("CreateDate") = paramMyAcSupDebitNoteM.CreateDate
            myNewRowMaster("EditBy") = paramMyAcSupDebitNoteM.EditBy
            myNewRowMaster("EditDate") = paramMyAcSupDebitNoteM.EditDate
            ' Stamp is saved as 0 for a new note.
            myNewRowMaster("Stamp") = paramMyAcSupDebitNoteM.Stamp
            myNewRowMaster("ImportDeclarationNumber") = paramMyAcSupDebitNoteM.ImportDeclarationNumber
            myNewRowMaster("AcCompanyID") = paramMyAcSupDebitNoteM.AcCompanyID
            myNewRowMaster("IsEnableGST") = paramMyAcSupDebitNoteM.IsEnableGST
            myNewRowMaster("DocumentItemGrossTotalWithGST") = paramMyAcSupDebitNoteM.DocumentItemGrossTotalWithGST
            myNewRowMaster("DocumentItemGrossTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemGrossTotalWithoutGST
            myNewRowMaster("DocumentItemDiscountAmountWithGST") = paramMyAcSupDebitNoteM.DocumentItemDiscountAmountWithGST
            myNewRowMaster("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemDiscountAmountWithoutGST
            myNewRowMaster("DocumentItemTotalPriceWithGST") = paramMyAcSupDebitNoteM.DocumentItemTotalPriceWithGST
            myNewRowMaster("DocumentItemTotalPriceWithoutGST") = paramMyAcSupDebitNoteM.DocumentItemTotalPriceWithoutGST
            myNewRowMaster("DocumentItemGSTAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTAmount
            myNewRowMaster("DocumentItemLocalGSTAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTAmount
            myNewRowMaster("DocumentLocalItemGrossTotal") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotal
            myNewRowMaster("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotalWithGST
            myNewRowMaster("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
            myNewRowMaster("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithGST
            myNewRowMaster("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
            myNewRowMaster("AccountNoTrade") = paramMyAcSupDebitNoteM.AccountNoTrade
            myNewRowMaster("AcAccountDepartmentID") = paramMyAcSupDebitNoteM.AcAccountDepartmentID
            myNewRowMaster("AcAccountJobID") = paramMyAcSupDebitNoteM.AcAccountJobID
            myNewRowMaster("AccountNoDiscount") = paramMyAcSupDebitNoteM.AccountNoDiscount
            myNewRowMaster("AccountNoTax") = paramMyAcSupDebitNoteM.AccountNoTax
            myNewRowMaster("IsDeferredGST") = paramMyAcSupDebitNoteM.IsDeferredGST
            myNewRowMaster("GSTDocumentDate") = paramMyAcSupDebitNoteM.GSTDocumentDate
            myNewRowMaster("DocumentItemGSTAdjustmentAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTAdjustmentAmount
            myNewRowMaster("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTAdjustmentAmount
            myNewRowMaster("DocumentItemGSTSystemAmount") = paramMyAcSupDebitNoteM.DocumentItemGSTSystemAmount
            myNewRowMaster("DocumentItemLocalGSTSystemAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalGSTSystemAmount
            myNewRowMaster("AcPurchaseGroupMID") = paramMyAcSupDebitNoteM.AcPurchaseGroupMID
            myNewRowMaster("SSTExemptionCertNumber") = paramMyAcSupDebitNoteM.SSTExemptionCertNumber
            myNewRowMaster("IsEnableSVT") = paramMyAcSupDebitNoteM.IsEnableSVT
            myNewRowMaster("IsEnableSLT") = paramMyAcSupDebitNoteM.IsEnableSLT
            ' Y or N, depending on whether e-invoicing applied on the document date.
            myNewRowMaster("IsEnableEInvoiceMYS") = paramMyAcSupDebitNoteM.IsEnableEInvoiceMYS
            myNewRowMaster("AcEInvoiceDocumentFlowID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentFlowID
            myNewRowMaster("AcEInvoiceDocumentStatusID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentStatusID
            myNewRowMaster("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentOverallStatusID

            ' A date that is Nothing is written as DBNull so the column stores NULL. Every
            ' nullable date below follows the same pattern.
            If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
               myNewRowMaster("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
            Else
               ' Only reached when the property has a value.
               myNewRowMaster("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
            End If

            If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
               myNewRowMaster("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
            Else
               myNewRowMaster("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
            End If

            If paramMyAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
               myNewRowMaster("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
            Else
               myNewRowMaster("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
            End If

            If paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
               myNewRowMaster("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateFrom
            End If

            If paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
               myNewRowMaster("EInvoiceEligibleSubmitDateTo") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceEligibleSubmitDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleSubmitDateTo
            End If

            If paramMyAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
               myNewRowMaster("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupDebitNoteM.EInvoiceEligibleScheduledSubmitDate
            End If

            If paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
               myNewRowMaster("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
            End If

            If paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
               myNewRowMaster("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleRequestRejectDateTo
            End If

            If paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
               myNewRowMaster("EInvoiceEligibleCancelDateFrom") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceEligibleCancelDateFrom") = paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateFrom
            End If

            If paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
               myNewRowMaster("EInvoiceEligibleCancelDateTo") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceEligibleCancelDateTo") = paramMyAcSupDebitNoteM.EInvoiceEligibleCancelDateTo
            End If

            myNewRowMaster("IsConsolidatedEInvoice") = paramMyAcSupDebitNoteM.IsConsolidatedEInvoice
            myNewRowMaster("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupDebitNoteM.EInvoiceDocumentNumber_Consolidated
            ' The supplier and buyer names are written next to each other. The rest of each block
            ' follows in its own group.
            myNewRowMaster("EInvoiceRegName_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegName_Supplier
            myNewRowMaster("EInvoiceRegName_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegName_Buyer
            myNewRowMaster("EInvoiceRegTIN_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegTIN_Supplier
            myNewRowMaster("EInvoiceRegNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegNumber_Supplier
            myNewRowMaster("EInvoiceSupplierIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceSupplierIsMalaysian
            myNewRowMaster("EInvoiceSupplierRegType") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegType
            myNewRowMaster("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_NRIC
            myNewRowMaster("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
            myNewRowMaster("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_BRN
            myNewRowMaster("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceSupplierRegNumber_ARMY
            myNewRowMaster("EInvoiceRegSSTNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegSSTNumber_Supplier
            myNewRowMaster("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
            myNewRowMaster("EInvoiceRegEmail_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegEmail_Supplier
            myNewRowMaster("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
            myNewRowMaster("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
            myNewRowMaster("EInvoiceRegTIN_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegTIN_Buyer
            myNewRowMaster("EInvoiceRegNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegNumber_Buyer
            myNewRowMaster("EInvoiceBuyerIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceBuyerIsMalaysian
            myNewRowMaster("EInvoiceBuyerRegType") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegType
            myNewRowMaster("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_NRIC
            myNewRowMaster("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
            myNewRowMaster("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_BRN
            myNewRowMaster("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceBuyerRegNumber_ARMY
            myNewRowMaster("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegSSTNumber_Buyer
            myNewRowMaster("EInvoiceRegEmail_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegEmail_Buyer
            myNewRowMaster("EInvoiceAddressLine0_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressLine0_Supplier
            myNewRowMaster("EInvoiceAddressLine1_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressLine1_Supplier
            myNewRowMaster("EInvoiceAddressLine2_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressLine2_Supplier
            myNewRowMaster("EInvoiceAddressPostalZone_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressPostalZone_Supplier
            myNewRowMaster("EInvoiceAddressCityName_Supplier") = paramMyAcSupDebitNoteM.EInvoiceAddressCityName_Supplier
            myNewRowMaster("AcEInvoiceAddressStateID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_Supplier
            myNewRowMaster("AcEInvoiceAddressCountryID_Supplier") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_Supplier
            myNewRowMaster("EInvoiceAddressLine0_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine0_Buyer
            myNewRowMaster("EInvoiceAddressLine1_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine1_Buyer
            myNewRowMaster("EInvoiceAddressLine2_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressLine2_Buyer
            myNewRowMaster("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressPostalZone_Buyer
            myNewRowMaster("EInvoiceAddressCityName_Buyer") = paramMyAcSupDebitNoteM.EInvoiceAddressCityName_Buyer
            myNewRowMaster("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_Buyer
            myNewRowMaster("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_Buyer
            myNewRowMaster("EInvoiceRegContactNumber_Supplier") = paramMyAcSupDebitNoteM.EInvoiceRegContactNumber_Supplier
            myNewRowMaster("EInvoiceRegContactNumber_Buyer") = paramMyAcSupDebitNoteM.EInvoiceRegContactNumber_Buyer
            myNewRowMaster("EInvoiceVersion") = paramMyAcSupDebitNoteM.EInvoiceVersion
            myNewRowMaster("AcEInvoiceDocumentTypeID") = paramMyAcSupDebitNoteM.AcEInvoiceDocumentTypeID
            ' This is the note ID, as set in DoCalculate.
            myNewRowMaster("EInvoiceDocumentNumber") = paramMyAcSupDebitNoteM.EInvoiceDocumentNumber
            myNewRowMaster("EInvoiceValidationUUID_Original") = paramMyAcSupDebitNoteM.EInvoiceValidationUUID_Original
            myNewRowMaster("EInvoiceCancelReason") = paramMyAcSupDebitNoteM.EInvoiceCancelReason
            myNewRowMaster("EInvoiceDate") = paramMyAcSupDebitNoteM.EInvoiceDate
            ' The property spelled EInvoicedatetime goes to the column EInvoiceDateTime.
            ' DataColumnCollection finds columns by name without regard to case, so this lookup
            ' works.
            myNewRowMaster("EInvoiceDateTime") = paramMyAcSupDebitNoteM.EInvoicedatetime
            myNewRowMaster("EInvoiceIssuerDigitalSignature") = paramMyAcSupDebitNoteM.EInvoiceIssuerDigitalSignature
            myNewRowMaster("AcEInvoiceCurrencyID") = paramMyAcSupDebitNoteM.AcEInvoiceCurrencyID
            ' The rate saved for the e-invoice is the same rate used on every line.
            myNewRowMaster("EInvoiceCurrencyRate") = paramMyAcSupDebitNoteM.EInvoiceCurrencyRate
            myNewRowMaster("AcEInvoiceBillingFrequencyID") = paramMyAcSupDebitNoteM.AcEInvoiceBillingFrequencyID

            If paramMyAcSupDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
               myNewRowMaster("EInvoiceBillingPeriodStartDate") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceBillingPeriodStartDate") = paramMyAcSupDebitNoteM.EInvoiceBillingPeriodStartDate
            End If

            If paramMyAcSupDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
               myNewRowMaster("EInvoiceBillingPeriodEndDate") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceBillingPeriodEndDate") = paramMyAcSupDebitNoteM.EInvoiceBillingPeriodEndDate
            End If

            ' The document-level tax type code is saved as set in DoCalculate.
            myNewRowMaster("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupDebitNoteM.AcEInvoiceItemTaxTypeID_Document
            myNewRowMaster("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
            myNewRowMaster("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
            myNewRowMaster("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupDebitNoteM.EInvoiceDocumentTaxExemptionDetails
            myNewRowMaster("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
            ' These e-invoice totals were computed from the lines at the end of DoCalculate.
            myNewRowMaster("EInvoiceTotalExcludingTax") = paramMyAcSupDebitNoteM.EInvoiceTotalExcludingTax
            myNewRowMaster("EInvoiceTotalIncludingTax") = paramMyAcSupDebitNoteM.EInvoiceTotalIncludingTax
            myNewRowMaster("EInvoiceTotalNetAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalNetAmount
            myNewRowMaster("EInvoiceTotalDiscountValue") = paramMyAcSupDebitNoteM.EInvoiceTotalDiscountValue
            myNewRowMaster("EInvoiceTotalFeeChargeAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalFeeChargeAmount
            myNewRowMaster("EInvoiceTotalTaxAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalTaxAmount
            myNewRowMaster("EInvoiceTotalPayableAmount") = paramMyAcSupDebitNoteM.EInvoiceTotalPayableAmount
            myNewRowMaster("EInvoiceRoundingAmount") = paramMyAcSupDebitNoteM.EInvoiceRoundingAmount
            myNewRowMaster("AcEInvoicePaymentModeID") = paramMyAcSupDebitNoteM.AcEInvoicePaymentModeID
            myNewRowMaster("EInvoiceSupplierBankAccountNumber") = paramMyAcSupDebitNoteM.EInvoiceSupplierBankAccountNumber
            myNewRowMaster("EInvoicePaymentTerms") = paramMyAcSupDebitNoteM.EInvoicePaymentTerms
            myNewRowMaster("EInvoicePrePaymentAmount") = paramMyAcSupDebitNoteM.EInvoicePrePaymentAmount

            If paramMyAcSupDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
               myNewRowMaster("EInvoicePrePaymentDate") = DBNull.Value
            Else
               myNewRowMaster("EInvoicePrePaymentDate") = paramMyAcSupDebitNoteM.EInvoicePrePaymentDate
            End If

            If paramMyAcSupDebitNoteM.EInvoicePrePaymentdatetime Is Nothing Then
               myNewRowMaster("EInvoicePrePaymentDateTime") = DBNull.Value
            Else
               myNewRowMaster("EInvoicePrePaymentDateTime") = paramMyAcSupDebitNoteM.EInvoicePrePaymentdatetime
            End If

            myNewRowMaster("EInvoicePrePaymentReferenceNumber") = paramMyAcSupDebitNoteM.EInvoicePrePaymentReferenceNumber
            myNewRowMaster("EInvoiceBillReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceBillReferenceNumber
            myNewRowMaster("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupDebitNoteM.EInvoiceIsShippingRecipientApplicable
            myNewRowMaster("EInvoiceIsBillingSameAsShipping") = paramMyAcSupDebitNoteM.EInvoiceIsBillingSameAsShipping
            myNewRowMaster("EInvoiceShippingRecipientName") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientName
            myNewRowMaster("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine0
            myNewRowMaster("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine1
            myNewRowMaster("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressLine2
            myNewRowMaster("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
            myNewRowMaster("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientAddressCityName
            myNewRowMaster("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
            myNewRowMaster("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
            myNewRowMaster("EInvoiceShippingRecipientTIN") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientTIN
            myNewRowMaster("EInvoiceShippingRecipientRegNumber") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber
            myNewRowMaster("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientIsMalaysian
            myNewRowMaster("EInvoiceShippingRecipientRegType") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegType
            myNewRowMaster("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
            myNewRowMaster("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
            myNewRowMaster("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
            myNewRowMaster("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
            myNewRowMaster("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceCustomsFormReferenceNumber
            myNewRowMaster("EInvoiceIncoterms") = paramMyAcSupDebitNoteM.EInvoiceIncoterms
            myNewRowMaster("EInvoiceFreeTradeAgreement") = paramMyAcSupDebitNoteM.EInvoiceFreeTradeAgreement
            myNewRowMaster("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
            myNewRowMaster("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
            myNewRowMaster("EInvoiceAdditionalDiscountAmount") = paramMyAcSupDebitNoteM.EInvoiceAdditionalDiscountAmount
            myNewRowMaster("EInvoiceAdditionalFeeAmount") = paramMyAcSupDebitNoteM.EInvoiceAdditionalFeeAmount
            myNewRowMaster("EInvoiceOtherChargesIsEnabled") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesIsEnabled
            myNewRowMaster("EInvoiceOtherChargesAmount") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesAmount
            myNewRowMaster("EInvoiceOtherChargesReason") = paramMyAcSupDebitNoteM.EInvoiceOtherChargesReason
            myNewRowMaster("EInvoiceSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceSubmissionUUID
            myNewRowMaster("EInvoiceValidationUUID") = paramMyAcSupDebitNoteM.EInvoiceValidationUUID

            If paramMyAcSupDebitNoteM.EInvoiceValidationdatetime Is Nothing Then
               myNewRowMaster("EInvoiceValidationDateTime") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceValidationDateTime") = paramMyAcSupDebitNoteM.EInvoiceValidationdatetime
            End If

            If paramMyAcSupDebitNoteM.EInvoiceValidationDate Is Nothing Then
               myNewRowMaster("EInvoiceValidationDate") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceValidationDate") = paramMyAcSupDebitNoteM.EInvoiceValidationDate
            End If

            myNewRowMaster("EInvoiceValidationLink") = paramMyAcSupDebitNoteM.EInvoiceValidationLink
            myNewRowMaster("EInvoiceSubmissionDocumentUUID") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentUUID
            myNewRowMaster("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
            ' Flags are stored as "N" or "Y" text, as set in DoCalculate.
            myNewRowMaster("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentIsRejected
            myNewRowMaster("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
            myNewRowMaster("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
            myNewRowMaster("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
            myNewRowMaster("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails

            If paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
               myNewRowMaster("EInvoiceSubmissionRequestDate") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceSubmissionRequestDate") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestDate
            End If

            myNewRowMaster("EInvoiceSubmissionRequestBy") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestBy
            myNewRowMaster("EInvoiceSubmissionRequestBody") = paramMyAcSupDebitNoteM.EInvoiceSubmissionRequestBody

            If paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
               myNewRowMaster("EInvoiceSubmissionResponseDate") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceSubmissionResponseDate") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseDate
            End If

            myNewRowMaster("EInvoiceSubmissionResponseBy") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseBy
            myNewRowMaster("EInvoiceSubmissionResponseBody") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseBody
            myNewRowMaster("EInvoiceSubmissionResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseIsError
            myNewRowMaster("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
            myNewRowMaster("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorCode
            myNewRowMaster("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorMessage
            myNewRowMaster("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorTarget
            myNewRowMaster("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceSubmissionResponseErrorDetails

            If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
               myNewRowMaster("EInvoiceGetSubmissionRequestDate") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceGetSubmissionRequestDate") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestDate
            End If

            myNewRowMaster("EInvoiceGetSubmissionRequestBy") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestBy
            myNewRowMaster("EInvoiceGetSubmissionRequestBody") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionRequestBody

            If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
               myNewRowMaster("EInvoiceGetSubmissionResponseDate") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceGetSubmissionResponseDate") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseDate
            End If
            myNewRowMaster("EInvoiceGetSubmissionResponseBy") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseBy
            myNewRowMaster("EInvoiceGetSubmissionResponseBody") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseBody
            myNewRowMaster("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseIsError
            myNewRowMaster("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
            myNewRowMaster("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
            myNewRowMaster("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
            myNewRowMaster("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
            myNewRowMaster("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
            myNewRowMaster("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
            ' 0 for a new note, since no submission has been retrieved yet.
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount

            If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived Is Nothing Then
               myNewRowMaster("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputdatetimeReceived
            End If

            myNewRowMaster("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName

            If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued Is Nothing Then
               myNewRowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeIssued
            End If

            If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived Is Nothing Then
               myNewRowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeReceived
            End If

            If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated Is Nothing Then
               myNewRowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentdatetimeValidated
            End If

            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus

            If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime Is Nothing Then
               myNewRowMaster("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputCanceldatetime
            End If

            If paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime Is Nothing Then
               myNewRowMaster("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestdatetime
            End If

            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
            myNewRowMaster("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

            If paramMyAcSupDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
               myNewRowMaster("EInvoiceCancelRequestDate") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceCancelRequestDate") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestDate
            End If

            myNewRowMaster("EInvoiceCancelRequestBy") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestBy
            myNewRowMaster("EInvoiceCancelRequestBody") = paramMyAcSupDebitNoteM.EInvoiceCancelRequestBody

            If paramMyAcSupDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
               myNewRowMaster("EInvoiceCancelResponseDate") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceCancelResponseDate") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseDate
            End If


            myNewRowMaster("EInvoiceCancelResponseBy") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseBy
            myNewRowMaster("EInvoiceCancelResponseBody") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseBody
            myNewRowMaster("EInvoiceCancelResponseIsError") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseIsError
            myNewRowMaster("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
            myNewRowMaster("EInvoiceCancelResponseErrorCode") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorCode
            myNewRowMaster("EInvoiceCancelResponseErrorMessage") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorMessage
            myNewRowMaster("EInvoiceCancelResponseErrorTarget") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorTarget
            myNewRowMaster("EInvoiceCancelResponseErrorDetails") = paramMyAcSupDebitNoteM.EInvoiceCancelResponseErrorDetails
            ' Process tracking starts at stamp 0 with blank fields.
            myNewRowMaster("EInvoiceProcessStamp") = paramMyAcSupDebitNoteM.EInvoiceProcessStamp
            myNewRowMaster("EInvoiceProcessName") = paramMyAcSupDebitNoteM.EInvoiceProcessName
            myNewRowMaster("EInvoiceProcessBy") = paramMyAcSupDebitNoteM.EInvoiceProcessBy

            If paramMyAcSupDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
               myNewRowMaster("EInvoiceProcessStartDate") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceProcessStartDate") = paramMyAcSupDebitNoteM.EInvoiceProcessStartDate
            End If

            If paramMyAcSupDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
               myNewRowMaster("EInvoiceProcessEndDate") = DBNull.Value
            Else
               myNewRowMaster("EInvoiceProcessEndDate") = paramMyAcSupDebitNoteM.EInvoiceProcessEndDate
            End If

            myNewRowMaster("EInvoiceProcessLog") = paramMyAcSupDebitNoteM.EInvoiceProcessLog
            myNewRowMaster("EInvoiceSEPSelfServiceUrl") = paramMyAcSupDebitNoteM.EInvoiceSEPSelfServiceUrl
            myNewRowMaster("EInvoiceMatchType") = paramMyAcSupDebitNoteM.EInvoiceMatchType
            myNewRowMaster("EInvoiceMatchDocumentNo") = paramMyAcSupDebitNoteM.EInvoiceMatchDocumentNo
            myNewRowMaster("EInvoiceMatchReferenceNumber") = paramMyAcSupDebitNoteM.EInvoiceMatchReferenceNumber
            myNewRowMaster("DocumentItemAdvanceCostAmount") = paramMyAcSupDebitNoteM.DocumentItemAdvanceCostAmount
            myNewRowMaster("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupDebitNoteM.DocumentItemLocalAdvanceCostAmount
            ' The last master column. The row is complete before it is added to the table.
            myNewRowMaster("AdvanceCostCalculationMethod") = paramMyAcSupDebitNoteM.AdvanceCostCalculationMethod

            ' Rows added this way are in the Added state, which makes Update issue an INSERT
            ' for each of them.
            dtAcSupDebitNoteM.Rows.Add(myNewRowMaster)

            'Loop detail import
            For Each DRows As AcSupDebitNoteD In paramMyAcSupDebitNoteD

               ' One row per line built by DoCalculate, all carrying the header's
               ' AcSupDebitNoteMID.
               Dim myNewRowDetail As DataRow = dtAcSupDebitNoteD.NewRow

               ' The line IDs are the GUIDs from DoCalculate, so they never collide with existing
               ' rows.
               myNewRowDetail("AcSupDebitNoteDID") = DRows.AcSupDebitNoteDID
               ' Links each line to the header inserted first in the same transaction.
               myNewRowDetail("AcSupDebitNoteMID") = DRows.AcSupDebitNoteMID
               ' Item number and display sequence are saved equal, as DoCalculate assigns them.
               myNewRowDetail("ItemNo") = DRows.ItemNo
               myNewRowDetail("ItemDisplaySeq") = DRows.ItemDisplaySeq
               myNewRowDetail("AcCompanyID") = DRows.AcCompanyID
               myNewRowDetail("AcStockID") = DRows.AcStockID
               myNewRowDetail("AcStockUOMID") = DRows.AcStockUOMID
               myNewRowDetail("ItemUnitPrice") = DRows.ItemUnitPrice
               myNewRowDetail("ItemQuantity") = DRows.ItemQuantity
               myNewRowDetail("ItemGrossTotal") = DRows.ItemGrossTotal
               ' Text fields that are Nothing are written as DBNull.
               myNewRowDetail("ItemDiscountType") = If(DRows.ItemDiscountType Is Nothing, DBNull.Value, DRows.ItemDiscountType)
               myNewRowDetail("ItemDiscountAmount") = DRows.ItemDiscountAmount
               ' This is an empty string from DoCalculate, so it is saved as empty text, not NULL.
               myNewRowDetail("ItemTaxInput") = DRows.ItemTaxInput
               myNewRowDetail("ItemTaxAmount") = DRows.ItemTaxAmount
               myNewRowDetail("ItemTotalPrice") = DRows.ItemTotalPrice
               myNewRowDetail("ItemCurrencyRate") = DRows.ItemCurrencyRate
               myNewRowDetail("ItemLocalGrossTotal") = DRows.ItemLocalGrossTotal
               myNewRowDetail("ItemLocalDiscountAmount") = DRows.ItemLocalDiscountAmount
               myNewRowDetail("ItemLocalTaxAmount") = DRows.ItemLocalTaxAmount
               myNewRowDetail("ItemLocalTotalPrice") = DRows.ItemLocalTotalPrice
               myNewRowDetail("ItemRemark1") = If(DRows.ItemRemark1 Is Nothing, DBNull.Value, DRows.ItemRemark1)
               myNewRowDetail("ItemRemark2") = If(DRows.ItemRemark2 Is Nothing, DBNull.Value, DRows.ItemRemark2)
               ' Matching is stored as inactive for every imported line.
               myNewRowDetail("MatchIsActive") = DRows.MatchIsActive
               myNewRowDetail("MatchType") = If(DRows.MatchType Is Nothing, DBNull.Value, DRows.MatchType)
               myNewRowDetail("MatchDocumentNo") = If(DRows.MatchDocumentNo Is Nothing, DBNull.Value, DRows.MatchDocumentNo)
               myNewRowDetail("MatchItemNo") = DRows.MatchItemNo
               myNewRowDetail("SupplierSKU") = DRows.SupplierSKU
               myNewRowDetail("CreateBy") = If(DRows.CreateBy Is Nothing, DBNull.Value, DRows.CreateBy)
               ' CreateDate and EditDate are nullable; .Value is read only after the Nothing
               ' check.
               myNewRowDetail("CreateDate") = If(DRows.CreateDate Is Nothing, DBNull.Value, DRows.CreateDate.Value)
               myNewRowDetail("EditBy") = If(DRows.EditBy Is Nothing, DBNull.Value, DRows.EditBy)
               myNewRowDetail("EditDate") = If(DRows.EditDate Is Nothing, DBNull.Value, DRows.EditDate.Value)
               myNewRowDetail("Stamp") = DRows.Stamp
               ' This is the company-settings location, not the sheet's Location ID.
               myNewRowDetail("AcLocationID") = DRows.AcLocationID
               myNewRowDetail("AcTaxID") = If(DRows.AcTaxID Is Nothing, DBNull.Value, DRows.AcTaxID)
               ' Always "N" for imported lines.
               myNewRowDetail("ItemIsGSTInclusive") = DRows.ItemIsGSTInclusive
               myNewRowDetail("ItemIsCapitalGoods") = DRows.ItemIsCapitalGoods
               myNewRowDetail("ItemGSTPercent") = DRows.ItemGSTPercent
               myNewRowDetail("ItemUnitPriceInput") = DRows.ItemUnitPriceInput
               myNewRowDetail("ItemUnitPriceWithGST") = DRows.ItemUnitPriceWithGST
               myNewRowDetail("ItemUnitPriceWithoutGST") = DRows.ItemUnitPriceWithoutGST
               myNewRowDetail("ItemGrossTotalWithGST") = DRows.ItemGrossTotalWithGST
               myNewRowDetail("ItemGrossTotalWithoutGST") = DRows.ItemGrossTotalWithoutGST
               myNewRowDetail("ItemDiscountAmountWithGST") = DRows.ItemDiscountAmountWithGST
               myNewRowDetail("ItemDiscountAmountWithoutGST") = DRows.ItemDiscountAmountWithoutGST
               myNewRowDetail("ItemTotalPriceWithGST") = DRows.ItemTotalPriceWithGST
               myNewRowDetail("ItemTotalPriceWithoutGST") = DRows.ItemTotalPriceWithoutGST
               myNewRowDetail("ItemGSTAmount") = DRows.ItemGSTAmount
               myNewRowDetail("ItemLocalGSTAmount") = DRows.ItemLocalGSTAmount
               myNewRowDetail("ItemLocalGrossTotalWithGST") = DRows.ItemLocalGrossTotalWithGST
               myNewRowDetail("ItemLocalGrossTotalWithoutGST") = DRows.ItemLocalGrossTotalWithoutGST
               myNewRowDetail("ItemLocalDiscountAmountWithGST") = DRows.ItemLocalDiscountAmountWithGST
               myNewRowDetail("ItemLocalDiscountAmountWithoutGST") = DRows.ItemLocalDiscountAmountWithoutGST
               myNewRowDetail("ItemLocalTotalPriceWithGST") = DRows.ItemLocalTotalPriceWithGST
               myNewRowDetail("ItemLocalTotalPriceWithoutGST") = DRows.ItemLocalTotalPriceWithoutGST
               myNewRowDetail("AccountNoItem") = DRows.AccountNoItem
               myNewRowDetail("AccountNoGST") = DRows.AccountNoGST
               myNewRowDetail("AcAccountDepartmentID") = DRows.AcAccountDepartmentID
               myNewRowDetail("AcAccountJobID") = DRows.AcAccountJobID
               myNewRowDetail("AccountNoDeferredGST") = DRows.AccountNoDeferredGST
               myNewRowDetail("ItemGSTAdjustmentAmount") = DRows.ItemGSTAdjustmentAmount
               myNewRowDetail("ItemGSTSystemAmount") = DRows.ItemGSTSystemAmount
               myNewRowDetail("ItemLocalGSTAdjustmentAmount") = DRows.ItemLocalGSTAdjustmentAmount
               myNewRowDetail("ItemLocalGSTSystemAmount") = DRows.ItemLocalGSTSystemAmount
               myNewRowDetail("AcTariffID") = If(DRows.AcTariffID Is Nothing, DBNull.Value, DRows.AcTariffID)
               myNewRowDetail("StockBarcode") = If(DRows.StockBarcode Is Nothing, DBNull.Value, DRows.StockBarcode)
               myNewRowDetail("ItemRemark3") = If(DRows.ItemRemark3 Is Nothing, DBNull.Value, DRows.ItemRemark3)
               myNewRowDetail("AcEInvoiceItemClassificationID") = If(DRows.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, DRows.AcEInvoiceItemClassificationID)
               ' The description is already cut to 300 characters by DoCalculate.
               myNewRowDetail("EInvoiceItemDescription") = DRows.EInvoiceItemDescription
               myNewRowDetail("EInvoiceItemUnitPrice") = DRows.EInvoiceItemUnitPrice
               myNewRowDetail("AcEInvoiceItemTaxTypeID") = DRows.AcEInvoiceItemTaxTypeID
               myNewRowDetail("EInvoiceItemTaxRate") = DRows.EInvoiceItemTaxRate
               myNewRowDetail("EInvoiceItemTaxAmount") = DRows.EInvoiceItemTaxAmount
               myNewRowDetail("EInvoiceItemTaxExemptionDetails") = If(DRows.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, DRows.EInvoiceItemTaxExemptionDetails)
               myNewRowDetail("EInvoiceItemAmountExemptedFromTax") = DRows.EInvoiceItemAmountExemptedFromTax
               myNewRowDetail("EInvoiceItemSubTotal") = DRows.EInvoiceItemSubTotal
               myNewRowDetail("EInvoiceItemTotalExcludingTax") = DRows.EInvoiceItemTotalExcludingTax
               myNewRowDetail("EInvoiceItemQuantity") = DRows.EInvoiceItemQuantity
               ' The measurement is already cut to 5 characters by DoCalculate.
               myNewRowDetail("EInvoiceItemMeasurement") = If(DRows.EInvoiceItemMeasurement Is Nothing, DBNull.Value, DRows.EInvoiceItemMeasurement)
               myNewRowDetail("EInvoiceItemDiscountRate") = DRows.EInvoiceItemDiscountRate
               myNewRowDetail("EInvoiceItemDiscountAmount") = DRows.EInvoiceItemDiscountAmount
               myNewRowDetail("EInvoiceItemFeeChargeRate") = DRows.EInvoiceItemFeeChargeRate
               myNewRowDetail("EInvoiceItemFeeChargeAmount") = DRows.EInvoiceItemFeeChargeAmount
               myNewRowDetail("EInvoiceItemProductTariffCode") = If(DRows.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, DRows.EInvoiceItemProductTariffCode)
               myNewRowDetail("AcEInvoiceItemOriginCountryID") = If(DRows.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, DRows.AcEInvoiceItemOriginCountryID)
               myNewRowDetail("ItemAdvanceCostAmount") = DRows.ItemAdvanceCostAmount
               myNewRowDetail("ItemLocalAdvanceCostAmount") = DRows.ItemLocalAdvanceCostAmount

               ' Rows.Add puts each line in the Added state, so Update issues one INSERT per line.
               dtAcSupDebitNoteD.Rows.Add(myNewRowDetail)
            Next

            ' The header is inserted first, then the lines, each by its own Update call on this
            ' connection, both in one transaction.
            sqlMyConn.Open()
            ' The connection is opened only here, after all rows are built, which keeps it open
            ' only while the inserts run. If either Update throws before Commit, disposing the
            ' transaction rolls both inserts back.
            Using sqlMyTrans As SqlTransaction = sqlMyConn.BeginTransaction()
               ' The command builders take the connection and transaction for their INSERT
               ' commands from these select commands.
               daMaster.SelectCommand.Transaction = sqlMyTrans
               daDetail.SelectCommand.Transaction = sqlMyTrans
               ' Runs one INSERT for the single header row.
               daMaster.Update(dtAcSupDebitNoteM)
               ' Runs one INSERT per line. A note with no lines still inserts its header.
               daDetail.Update(dtAcSupDebitNoteD)
               ' Only this call makes the header and lines visible to other connections, including
               ' the posting step that follows.
               sqlMyTrans.Commit()
            End Using

         End Using

         '---------------------- END insert table ----

         lb_Status = True

      Catch ex As Exception

         ' A key clash, an unknown column or a failed insert all come back here as a message.
         ' DoSyncData throws it again.
         paramError = ex.Message
         lb_Status = False
      End Try

      Return lb_Status

   End Function

   ''' <summary>
   ''' Posts one saved debit note by running pfPostSupDebitNoteEInvoice with its ID. Returns
   ''' False with the message in paramError if the call throws.
   ''' </summary>
   Private Function DoPostingTransaction(paramMyAcSupDebitNoteM As AcSupDebitNoteM, ByRef paramError As String) As Boolean

      ' Set to True only when the procedure call returns without an exception.
      Dim lb_Status As Boolean = False

      Try

         ' A separate connection from the save step. The save has already committed, so the
         ' procedure can see the note.
         Using SQLMyConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            ' Opened explicitly because ExecuteNonQuery needs an open connection.
            SQLMyConn.Open()
            ' CommandTimeout is in seconds, so 600 allows the procedure up to 10 minutes before
            ' SqlClient stops waiting.
            Dim mySQLCmd As New SqlCommand("EXEC pfPostSupDebitNoteEInvoice @AcSupDebitNoteMID", SQLMyConn) With {
                  .CommandType = CommandType.Text,
                  .CommandTimeout = 600
            }

            ' Add parameters to the SQL command object.
            mySQLCmd.Parameters.AddWithValue("AcSupDebitNoteMID", paramMyAcSupDebitNoteM.AcSupDebitNoteMID)

            ' The row count returned here is not checked; only an exception marks the post as
            ' failed.
            mySQLCmd.ExecuteNonQuery()

            SQLMyConn.Close()

         End Using

         ' Reached only if ExecuteNonQuery did not throw.
         lb_Status = True

      Catch tSQLEx As Exception

         ' Any failure, including a timeout after 600 seconds, is returned as its message.
         ' DoSyncData turns it into an exception.
         paramError = tSQLEx.Message
         lb_Status = False

      End Try

      Return lb_Status

   End Function

   ''' <summary>
   ''' Names the header cells a sheet must have; IsValidExcelColumns compares them against the
   ''' first table.
   ''' </summary>
   Private Sub DoInit_ExpectedColumnList()

      ' Filled fresh on each run from DoSyncData.
      With FExpectedColumnList
         ' Clearing first keeps repeated runs on the same instance from adding each name again.
         .Clear()
         ' The order here only sets the order in which missing columns are reported.
         .Add("Document Date")
         .Add("Document Number")
         .Add("Supplier ID")
         .Add("Currency Rate")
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
         .Add("Supplier Name")
         .Add("Document Reference")
         .Add("Document Remark")
         .Add("Document Number Orig")
         .Add("TaxAmt")
      End With

   End Sub

   ''' <summary>
   ''' Collects every absent column rather than stopping at the first, so the log lists them all.
   ''' If the dataset is Nothing or has no table, reading Tables(0) throws into the Catch. The
   ''' result is then False with an empty list.
   ''' </summary>
   Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
      ' Starts False, so any exception returns False.
      Dim lb_Result As Boolean = False

      Try
         ' Counts missing columns. Zero means the sheet passes.
         Dim columnsInvalid As Integer = 0

         For Each columnName In FExpectedColumnList
            ' DataColumnCollection matches names without regard to case, so a header of "stock
            ' id" satisfies "Stock ID".
            If dsExcelImported.Tables(0).Columns.IndexOf(columnName) < 0 Then
               ' Each missing name is counted and added to the caller's list.
               columnsInvalid = columnsInvalid + 1
               paramColumnsNotFound.Add(columnName)
            End If
         Next

         ' The check passes only when no expected column was missing.
         If columnsInvalid = 0 Then
            lb_Result = True
         Else
            lb_Result = False
         End If

      Catch ex As Exception
         ' If the dataset is Nothing or has no table, the caller logs "Invalid File Format" with
         ' no column names under it.
         lb_Result = False
      End Try

      Return lb_Result

   End Function

End Class
