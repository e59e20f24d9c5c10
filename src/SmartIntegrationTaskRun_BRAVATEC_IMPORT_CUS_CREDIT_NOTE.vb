' Imports credit notes from spreadsheet files into the AcCusCreditNoteM header and
' AcCusCreditNoteD line tables, then posts each one through a stored procedure. DoSyncData lists
' the files and checks each sheet's columns against the list DoInit_ExpectedColumnList fills. It
' splits the rows by document number and, for each number that IsExists_AcCusCreditNoteMID does
' not find, runs three steps. DoCalculate validates the amounts and builds the models,
' DoSaveToDatabase inserts them in one transaction, and DoPostingTransaction posts them.
' DoCalculate reports broken rules through the shared isHasError and ErrorMsg fields instead of
' throwing, and DoSyncData reads and clears them after each call. Each handled file is copied into
' an Error or Processed subfolder of the import folder and, unless a step below keeps it, deleted
' from the import folder.
Imports ValbeRo.EldeNix.DynaMod.Models
Imports ValbeRo.EldeNix.DynaMod

''' <summary>
''' Task class whose import work lives in the DoSyncData override. The private fields below carry
''' state between DoSyncData and the helpers it calls, so their values mean something only while a
''' run is in progress. Each run resets them before reading any file.
''' </summary>
Public Class SmartIntegrationTaskRun_BRAVATEC_IMPORT_CUS_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Connection shared by DoSyncData and DoCalculate for the company settings, the CASH customer
    ''' record and the AcTax lookups. DoSyncData replaces it with a new connection built from the
    ''' task's connection string at the start of every run. SqlDataAdapter.Fill opens a closed
    ''' connection and closes it again afterwards, so the tax lookups need no explicit Open call.
    ''' DoSaveToDatabase and DoPostingTransaction do not use it; each opens a private connection of
    ''' its own.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Holds every column name a sheet must have. DoInit_ExpectedColumnList refills it at the start
    ''' of each run, and IsValidExcelColumns reads it once for every file.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Set to True by DoCalculate when a line breaks a rule or a cell fails to convert. DoSyncData
    ''' checks it right after each DoCalculate call, before it looks at the return value, and clears
    ''' it together with ErrorMsg, so the next document starts clean.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Message that goes with isHasError. DoSyncData logs it and adds it to SyncErrorLog with the
    ''' document number in front, for example "CN001: Tax Type not found in DB, Import failed." when
    ''' the sheet names an AcTaxID that AcTax lacks.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Per-file flag. Once any document in the current file fails DoCalculate's rules, the file is
    ''' moved to the Error folder after all of its documents have been handled, instead of to
    ''' Processed. It is cleared after that move. The missing-columns path moves its file directly
    ''' and never sets this flag.
    ''' </summary>
    Private isMoveToError As Boolean = False

    ''' <summary>
    ''' Passes the trigger method straight to the base class and adds nothing of its own; the import
    ''' steps are all in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Tags this instance with the credit note import's IntegrationTaskEnum value through
    ''' AcIntegrationTaskMID, which the base class carries.
    ''' </summary>
    Public Sub New()
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.BRAVATEC_IMPORT_CUS_CREDIT_NOTE
    End Sub

    ''' <summary>
    ''' Per file, the steps are: check the columns, collect the distinct document numbers, and for
    ''' each number not yet stored group its header rows, build the models, save and post. A broken
    ''' rule in DoCalculate marks the file for Error and the loop carries on. A failed save or
    ''' posting, or any unexpected exception, throws to the outer Catch, which ends the whole run.
    ''' SyncStatus ends as Success only if no file and no document raised a problem.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' These fields can keep values from an earlier run on the same instance, so they are reset
        ' before any file is read. For example, say document A breaks a rule, which sets
        ' isMoveToError, and document B in the same file then fails to save. The throw skips the
        ' file move, so isMoveToError would still be True when the next run starts.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim dtmStart As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim iRecordCountProcessed As Integer = 0
        Dim FLogPath As String = String.Empty

        ' Rebuilt on every run. The Clear inside DoInit_ExpectedColumnList keeps each expected
        ' name listed exactly once, however many runs the instance has made.
        DoInit_ExpectedColumnList()

        ' A new connection for this run, built from the same connection string that the save and
        ' posting helpers use for their own connections.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' Built once per run from the shared connection and handed to DoCalculate for every
        ' document. Location, ledger accounts, department, job and supplier e-invoice details
        ' therefore stay the same for every document in the run.
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Passed to DoCalculate, which reads only its EInvoiceVersion for each header it builds.
        Dim myApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            ' Records a problem from any file in this run: missing columns, a document skipped by
            ' the date-group check, a rule failure in DoCalculate, or a failed copy to Processed.
            ' It decides the final SyncStatus. An exception skips that decision and goes through
            ' the outer Catch instead.
            Dim isHasProcessError As Boolean = False

            Dim LM As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ' iCounter numbers the files for the progress label, from 1 up to iTotalFiles.
            Dim iCounter As Integer = 0
            Dim iTotalFiles As Integer = 0

            Dim ImportRootPath As String = ImportPath
            Dim strFileFormat As String = FileFormatFileName
            ' Both folders sit inside the import folder. GetFiles below searches only the top
            ' level, so files already moved into these folders are never picked up again.
            Dim ErrorDirectory As String = IO.Path.Combine(ImportRootPath, "Error")
            Dim ProcessedDirectory As String = IO.Path.Combine(ImportRootPath, "Processed")

            ' FileFormatFileName is the search pattern that decides which files are read. GetFiles
            ' throws if the import folder does not exist, and the outer Catch then fails the run.
            ' Sorting by full path gives a stable order, so files in the same folder are handled
            ' by name; for example, CN_01.xlsx is handled before CN_02.xlsx.
            Dim filePaths As String() = IO.Directory.GetFiles(ImportRootPath, strFileFormat, IO.SearchOption.TopDirectoryOnly)
            Array.Sort(filePaths)

            iTotalFiles = filePaths.Length
            ' The bar advances one step per file, including files that end in Error, so it reaches
            ' Maximum once the loop finishes.
            pbarMaster.Properties.Maximum = iTotalFiles
            pbarMaster.Position = 0

            For Each filePath As String In filePaths
                ' Reset for each file, but the block after the loop sets SyncStatus again from
                ' isHasProcessError. Only that final value counts when the loop completes.
                SyncStatus = SyncStatusEnum.Success
                ' Set when a document in this file fails the date-group check. The file is then
                ' still copied to Processed but stays in the import folder.
                Dim isSkipFile As Boolean = False

                iCounter += 1
                iRecordCountProcessed += 1

                ' The counters are formatted with n0, so large counts get group separators, for
                ' example [3/1,200 files].
                lblProgress.Text = $"Processing file: {filePath} [{iCounter.ToString("n0")}/{iTotalFiles.ToString("n0")} files]"
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' DoEvents lets the form repaint the label and the progress bar while this long
                ' loop keeps the UI thread busy; the same call follows each later status update.
                Application.DoEvents()

                ' msg collects the lines for the on-screen log of this file, while SyncErrorLog
                ' collects the same text for the run's error report.
                Dim msg As New Text.StringBuilder
                Dim myInfoLog As Text.StringBuilder

                ' The whole sheet is loaded into a DataSet, and only its first table is used from
                ' here on.
                Dim cExcel As New SmartExcelLib
                cExcel.DoImportFile(filePath, True)
                Dim ds As DataSet = cExcel.DatasetForProcessing

                ' A new list for each file, because IsValidExcelColumns adds to the list it is
                ' given and never clears it.
                Dim colNotFound As New List(Of String)
                ' IsValidExcelColumns also returns False when it throws inside, for example on a
                ' DataSet that has no tables. colNotFound may then be empty, so the log shows the
                ' heading with no column names under it.
                If (IsValidExcelColumns(ds, colNotFound) = False) Then
                    msg.AppendLine()
                    msg.AppendLine($"Invalid File Format: {filePath}{vbCrLf}Columns must exists for:")
                    ' Missing columns are written to SyncErrorLog and the file goes to Error.
                    ' isHasProcessError is set, so the run ends as Failed.
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {filePath}{vbCrLf}Columns must exists for:")
                    ' Each missing name gets a line of its own, in the order of the expected list.
                    For Each sLine In colNotFound
                        msg.AppendLine($"{sLine}")
                        SyncErrorLog.AppendLine($"{sLine}")
                    Next
                    DoAddLog(msg.ToString())

                    ' The folder is created only when it is missing; CreateDirectory also creates
                    ' any missing parent folders.
                    If IO.Directory.Exists(ErrorDirectory) = False Then
                        IO.Directory.CreateDirectory(ErrorDirectory)
                    End If
                    ' Copy with overwrite set to True, followed by Delete, works as a move that
                    ' replaces any file of the same name already in Error. If Copy throws, Delete
                    ' is never reached, so the file stays in the import folder and the next run
                    ' reads it again.
                    Try
                        IO.File.Copy(filePath, IO.Path.Combine(ErrorDirectory, IO.Path.GetFileName(filePath)), True)
                        IO.File.Delete(filePath)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {ErrorDirectory}. {ex.Message}")
                    End Try

                    ' Missing columns fail the run as a whole, even though later files are still
                    ' processed.
                    isHasProcessError = True
                    ' Continue For skips all document processing for this file and does not touch
                    ' isMoveToError, so the move logic after the document loop does not run a
                    ' second time for it.
                    Continue For
                End If

                ' Collects each document number once. DataTable column lookups fall back to a
                ' case-insensitive match, so "AcCusCreditnoteMID" finds the AcCusCreditNoteMID
                ' column that the check required. Field(Of String) accepts text or DBNull only. A
                ' blank cell gives Nothing, which then counts as one more number. A non-text cell
                ' makes the cast throw, which ends the run through the outer Catch.
                Dim lstDocumentNo As List(Of String) = (From row In ds.Tables(0).Rows
                                                        Select CType(row, DataRow)).Select(Function(x) x.Field(Of String)("AcCusCreditnoteMID")).Distinct().ToList

                Dim iDocCounter As Integer = 0
                Dim isAllowPosting As Boolean = False
                Dim isIgnorePosting As Boolean = False

                ' Each number is handled on its own. Failures of one number do not stop the others
                ' unless they throw.
                For Each strDocumentNo As String In lstDocumentNo
                    iDocCounter += 1

                    lblProgress.Text = $"Processing document: {strDocumentNo} [{iDocCounter.ToString("n0")}/{lstDocumentNo.Count.ToString("n0")} documents]"
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    ' Only numbers for which IsExists_AcCusCreditNoteMID returns False are built.
                    ' The Else branch just logs and moves on, and that skip does not count as a
                    ' failure for SyncStatus.
                    If SmartIntegrationLib.IsExists_AcCusCreditNoteMID(strDocumentNo, myDBConnection) = False Then
                        DoAddLog($"Creating New Document: {strDocumentNo}")
                        Application.DoEvents()

                        ' The filter text is generated once from the SymeTra template, with the
                        ' number bound as a string parameter. The detail view below reuses the
                        ' same text, so the header view and the line view always select the same
                        ' sheet rows.
                        Dim dvExcelFilter As New DataView(ds.Tables(0))
                        Dim cmdE As New SymeTra("[AcCusCreditnoteMID] = @DocumentNumber#s")
                        cmdE.SetParameter("DocumentNumber", strDocumentNo, True)
                        dvExcelFilter.RowFilter = cmdE.GenerateScript(False)

                        ' ToTable(False, ...) keeps every matching row, not only distinct ones,
                        ' and only the header and buyer columns. Each of these names is in the
                        ' expected list, so this projection cannot fail for a missing column on a
                        ' file that passed the check.
                        Dim dtExcel As DataTable = dvExcelFilter.ToTable(False, "AcCusCreditNoteMID", "DocumentDate", "TaxType", "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID",
                                                                         "EInvoiceRegName_Buyer", "EInvoiceRegTIN_Buyer", "EInvoiceRegNumber_Buyer", "EInvoiceBuyerRegType", "EInvoiceRegSSTNumber_Buyer",
                                                                         "EInvoiceRegEmail_Buyer", "EInvoiceAddressLine0_Buyer", "EInvoiceAddressLine1_Buyer", "EInvoiceAddressLine2_Buyer",
                                                                         "EInvoiceAddressPostalZone_Buyer", "EInvoiceAddressCityName_Buyer", "AcEInvoiceAddressStateID_Buyer", "AcEInvoiceAddressCountryID_Buyer",
                                                                         "EInvoiceRegContactNumber_Buyer")

                        ' Groups this document's rows by number and date. Every sheet
                        ' row is one credit note line and repeats the header columns, so a
                        ' consistent document gives exactly one group. Rows that disagree on
                        ' DocumentDate give more than one group, and the check below
                        ' then skips the document as a duplicate. All lines of one credit note
                        ' must therefore share one date. The buyer columns are
                        ' not part of the key, so they come from the first row of the group.
                        dtExcel = (From row In dtExcel.AsEnumerable
                                   Group row By grp = New With
                                                {
                                                    Key .AcCusCreditNoteMID = row("AcCusCreditNoteMID"),
                                                    Key .DocumentDate = row("DocumentDate")
                                                } Into Group
                                   Select Group.First).CopyToDataTable

                        ' A skip here does not set isMoveToError. Unless another document in the
                        ' file fails DoCalculate, the file therefore takes the Processed path with
                        ' isSkipFile set.
                        If dtExcel.Rows.Count > 1 Then
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            DoAddLog($"Record skipped due to Duplicate AcCusCreditnoteMID within the Excel: {strDocumentNo}")
                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                            Application.DoEvents()
                            isHasProcessError = True
                            isSkipFile = True

                        Else
                            ' After the check above, dtExcel holds exactly one row, so this body
                            ' runs once per document.
                            For Each drExcel As DataRow In dtExcel.Rows
                                ' The values logged below are the same fixed customer, salesman
                                ' and term that DoCalculate writes into the header, plus empty
                                ' reference fields. A change to those literals in DoCalculate does
                                ' not change this log. The date is logged as the cell's raw text,
                                ' which DoCalculate later parses.
                                Dim sDocumentDate As String = drExcel("DocumentDate").ToString()
                                Dim sAcCustomerID As String = "CASH"
                                Dim sAcSalesmanID As String = "NA"
                                Dim sAcTermID As String = "CASH"

                                Dim sRefDocumentNo As String = String.Empty
                                Dim sDocumentRemark As String = String.Empty
                                Dim sAcCusCreditNoteMID As String = String.Empty

                                'Below for log message
                                DoAddLog($"Document Date: {sDocumentDate}")
                                DoAddLog($"Customer ID : {sAcCustomerID}")
                                DoAddLog($"Salesman ID : {sAcSalesmanID}")
                                DoAddLog($"AcTerm ID : {sAcTermID}")
                                DoAddLog($"Document Reference : {sRefDocumentNo}")
                                DoAddLog($"Document Remark : {sDocumentRemark}")
                                DoAddLog($"AcCusCreditnoteMID Original : {sAcCusCreditNoteMID}")
                                Application.DoEvents()

                                ' Selects every row of this document, one per credit note line, in
                                ' sheet order. The same view drives both the log below and
                                ' DoCalculate's line loop, so log item 1 and ItemNo 1 refer to the
                                ' same sheet row.
                                Dim dv As New DataView(ds.Tables(0))
                                dv.RowFilter = cmdE.GenerateScript(False)
                                Dim dx As DataTable = dv.ToTable(False, "ItemRemark1", "ItemQuantity", "ItemUnitPrice", "ItemDiscountAmount", "TaxType", "ItemTaxAmount", "AcEInvoiceItemClassificationID", "MatchDocumentNo", "AcEInvoiceItemTaxTypeID", "ItemGrossTotal", "ItemTotalPrice")

                                ' Numbers the lines in the log the same way DoCalculate numbers
                                ' ItemNo: from 1, in the view's row order.
                                Dim iDetailCounter As Integer = 0

                                ' This loop only logs. Nothing it computes reaches the saved
                                ' document, because DoCalculate reads the same rows again.
                                For Each drItem As DataRow In dx.Rows
                                    iDetailCounter += 1

                                    ' Both stay empty because no stock column is in the expected
                                    ' list; DoCalculate also writes empty values for both.
                                    Dim sAcStockID As String = String.Empty
                                    Dim sAcStockUOMID As String = String.Empty
                                    'Below for log message

                                    Dim sItemRemark1 As String = drItem("ItemRemark1").ToString()

                                    ' TaxType is logged as the raw AcTaxID text from the sheet,
                                    ' before any trimming or lookup.
                                    Dim sTaxType As String = drItem("TaxType").ToString()

                                    Dim decItemTaxAmount As Decimal = 0
                                    Dim decItemQuantity As Decimal = 0
                                    Dim decItemUnitPrice As Decimal = 0
                                    Dim decItemDiscountAmount As Decimal = 0
                                    Dim sAcEInvoiceItemClassificationID As String = drItem("AcEInvoiceItemClassificationID").ToString()

                                    'Below for log message
                                    Try
                                    If (String.IsNullOrEmpty(drItem("ItemTaxAmount").ToString()) = False) Then
                                        ' Blank cells count as 0, because both DBNull and empty
                                        ' text give an empty string here. A non-numeric value
                                        ' makes Convert.ToDecimal throw; its message is logged,
                                        ' and DoCalculate, which reads the same rows again, fails
                                        ' the document on it.
                                        decItemTaxAmount = Convert.ToDecimal(drItem("ItemTaxAmount"))
                                    End If
                                    If (String.IsNullOrEmpty(drItem("ItemQuantity").ToString()) = False) Then
                                        decItemQuantity = Convert.ToDecimal(drItem("ItemQuantity"))
                                    End If
                                    If (String.IsNullOrEmpty(drItem("ItemUnitPrice").ToString()) = False) Then
                                        decItemUnitPrice = Convert.ToDecimal(drItem("ItemUnitPrice"))
                                    End If
                                    If (String.IsNullOrEmpty(drItem("ItemDiscountAmount").ToString()) = False) Then
                                        decItemDiscountAmount = Convert.ToDecimal(drItem("ItemDiscountAmount"))
                                    End If
                                    Catch exLog As Exception
                                        ' The message is logged without the document number and
                                        ' does not stop the loop. The same bad value fails the
                                        ' document later, in DoCalculate.
                                        DoAddLog(exLog.Message)
                                    End Try
                                    DoAddLog($"   Item No: {iDetailCounter.ToString()}")
                                    DoAddLog($"   Stock ID: {sAcStockID}")
                                    DoAddLog($"   UOM ID: {sAcStockUOMID}")
                                    DoAddLog($"   Item Remark 1 : {sItemRemark1}")
                                    ' Quantity uses N0, so a fractional quantity appears rounded
                                    ' to a whole number in the log only; the model keeps the
                                    ' decimals.
                                    DoAddLog($"   Quantity : {decItemQuantity.ToString("N0")}")
                                    DoAddLog($"   Unit Price : {decItemUnitPrice.ToString("N2")}")
                                    DoAddLog($"   Discount : {decItemDiscountAmount.ToString("N2")}")
                                    DoAddLog($"   Tax : {sTaxType}")
                                    DoAddLog($"   TaxAmt : {decItemTaxAmount.ToString("N2")}")
                                    DoAddLog($"   Classification : {sAcEInvoiceItemClassificationID}")
                                    Application.DoEvents()

                                Next

                                ' Empty placeholders. DoCalculate replaces both through its ByRef
                                ' parameters, and only when the whole document passes.
                                Dim obj3anCusCreditNoteM As New AcCusCreditNoteM
                                Dim lst3anCusCreditNoteD As New List(Of AcCusCreditNoteD)

                                Dim isPass As Boolean = False
                                Dim sError As String = String.Empty
                                ' dx is passed instead of the full sheet, so DoCalculate sees only
                                ' this document's lines. dtExcel supplies the single grouped
                                ' header row.
                                isPass = DoCalculate(dtExcel, dx, obj3anCusCreditNoteM, lst3anCusCreditNoteD, myCompanySetting, myApiClient, sError) 'Calculate and fill the data

                                ' Checked before isPass, because a broken rule also makes
                                ' DoCalculate return False. Handling it here turns the failure
                                ' into a move to Error for the file, instead of the throw below
                                ' that would end the run.
                                If isHasError Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(ErrorMsg)
                                    SyncErrorLog.AppendLine($"{strDocumentNo}: {ErrorMsg}")
                                    ' The document is not saved or posted, and the run as a whole
                                    ' will end as Failed.
                                    isHasProcessError = True
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                    isHasError = False
                                    ErrorMsg = ""
                                    isMoveToError = True
                                    ' Exit For leaves only the header-row loop. The loop over
                                    ' document numbers carries on, so later documents in the same
                                    ' file are still built, saved and posted, even though the file
                                    ' itself is moved to Error afterwards.
                                    Exit For
                                End If

                                ' This is reached only for an error DoCalculate caught itself,
                                ' such as a failed tax lookup (a DocumentDate in another format or
                                ' a non-numeric amount took the isHasError path above). The throw goes to the outer Catch, which ends the run and leaves
                                ' this file and all later ones in the import folder.
                                If isPass = False Then
                                    Throw New Exception(sError)
                                End If

                                ' Saving is reached only after DoCalculate returned True with
                                ' isHasError still False, so the models hold a document whose
                                ' every line passed the checks.
                                lblProgress.Text = $"Saving document: {strDocumentNo}..."
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim sSaveError As String = String.Empty
                                Dim isSavePass As Boolean = False
                                ' dtExcel is passed along because DoSaveToDatabase takes the buyer
                                ' columns from its first row. A failed insert throws and ends the
                                ' run. Documents of this file saved before the failure stay in the
                                ' tables, while the file itself stays in the import folder.
                                isSavePass = DoSaveToDatabase(obj3anCusCreditNoteM, lst3anCusCreditNoteD, sSaveError, dtExcel)
                                If isSavePass = False Then
                                    Throw New Exception(sSaveError)
                                End If

                                lblProgress.Text = $"Posting document: {strDocumentNo}..."
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim sPostingError As String = String.Empty
                                Dim isPostingPass As Boolean = False
                                ' Posting runs only after the save has committed, on a separate
                                ' connection, so the stored procedure sees the inserted rows. If
                                ' posting throws, the saved document is not removed.
                                isPostingPass = DoPostingTransaction(obj3anCusCreditNoteM, sPostingError)
                                If isPostingPass = False Then
                                    Throw New Exception(sPostingError)
                                End If
                            Next
                        End If
                    Else
                        ' Already stored: nothing is built or saved for this number, and the
                        ' file's outcome does not change.
                        DoAddLog($"Record skipped due to Document already exists: {strDocumentNo}")
                        Application.DoEvents()
                    End If
                Next

                ' isMoveToError is cleared after the move so the next file starts without it. The
                ' copy failure below is only logged, because a rule failure has already marked the
                ' run as Failed.
                If isMoveToError = True Then
                    If IO.Directory.Exists(ErrorDirectory) = False Then
                        IO.Directory.CreateDirectory(ErrorDirectory)
                    End If
                    Try
                        ' Same copy-then-delete move as on the missing-columns path; a failed Copy
                        ' leaves the file in the import folder.
                        IO.File.Copy(filePath, IO.Path.Combine(ErrorDirectory, IO.Path.GetFileName(filePath)), True)
                        IO.File.Delete(filePath)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {ErrorDirectory}. {ex.Message}")
                    End Try

                    isMoveToError = False
                Else
                    ' Reached by files whose documents all passed, were skipped as already stored,
                    ' or failed only the date-group check.
                    If IO.Directory.Exists(ProcessedDirectory) = False Then
                        IO.Directory.CreateDirectory(ProcessedDirectory)
                    End If

                    Try
                        ' The file is copied first, with overwrite set to True, so a file of the
                        ' same name from an earlier run in Processed is replaced.
                        IO.File.Copy(filePath, IO.Path.Combine(ProcessedDirectory, IO.Path.GetFileName(filePath)), True)
                        ' A file with a document skipped by the duplicate check is copied to
                        ' Processed and also left in the import folder, so the next run reads it
                        ' again.
                        If isSkipFile = False Then
                            IO.File.Delete(filePath)
                        End If

                    Catch ex As Exception
                        ' Unlike a failed move to Error, a failed copy to Processed also marks the
                        ' run as Failed.
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine($"Failed to move file to {ProcessedDirectory}. {ex.Message}")
                        ' This per-file status is set again after the loop, but isHasProcessError,
                        ' set next, keeps the run's final status at Failed.
                        SyncStatus = SyncStatusEnum.Failed
                        isHasProcessError = True
                        Application.DoEvents()
                    End Try
                End If
            Next

            ' A file sent to Error for missing columns, a document skipped by the duplicate check
            ' or failed validation, or a failed move to Processed, makes a run that reached this
            ' point Failed.
            If isHasProcessError = False Then
                ' Reached only when no file added a problem, including the case of an empty import
                ' folder, where the loop never runs.
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Any exception from the file loop lands here: a failed save or posting, an error
            ' inside DoCalculate other than a conversion error, a failed folder listing or a
            ' failed sheet read. Only the exception's message goes to SyncErrorLog, with no
            ' document number in front.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            ' isMoveToError may still be True at this point; the reset at the start of the next
            ' run clears it.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one AcCusCreditNoteM header and its AcCusCreditNoteD lines from the single grouped
    ''' header row and the document's line rows. It checks each line's gross, total and tax against
    ''' values recomputed from price, quantity, discount and the AcTax percent. It returns True with
    ''' the models filled. On a broken rule it sets isHasError and ErrorMsg and returns False,
    ''' leaving the ByRef models and paramError untouched. Conversion errors take the isHasError
    ''' path from the Catch. Other exceptions return False with only paramError set, and DoSyncData
    ''' then throws it.
    ''' </summary>
    Private Function DoCalculate(paramCusCreditNoteM As DataTable, paramCusCreditNoteD As DataTable, ByRef paramAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramAcCusCreditNoteD As List(Of AcCusCreditNoteD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        Dim isPass As Boolean = False

        Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting

        Try
            ' A fixed login is written as CreateBy and EditBy. dtNow is read once, so the header
            ' and every line share one timestamp.
            Dim strLoginID As String = "SMART"
            Dim dtNow As DateTime = Now

            ' One pass per header row. DoSyncData passes exactly one row, and the ByRef outputs
            ' are assigned at the end of the pass.
            For Each drExcel As DataRow In paramCusCreditNoteM.Rows
                Dim strAcCompanyID As String = AcCompanyID
                ' The sheet's text becomes the header key, the e-invoice document number and each
                ' line's parent key.
                Dim strAcCusCreditNoteMID As String = drExcel("AcCusCreditNoteMID").ToString()
                ' DocumentDate is parsed from its text with day first, then month, then a
                ' four-digit year, separated by slashes, under the invariant culture. Any other
                ' form throws, and so does a DateTime value, whose ToString includes the time. The
                ' Catch below fails the document, and the caller sends the file to Error.
                Dim dtDocumentDate As DateTime = Date.ParseExact(drExcel("DocumentDate").ToString(), "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
                ' Location comes from the company settings, so every imported credit note gets the
                ' same location.
                Dim strAcLocationID As String = myCompanySetting.AcLocationID
                ' Every imported credit note is booked to the CASH customer with salesman NA and
                ' term CASH. DoSaveToDatabase overwrites most buyer identity columns with values
                ' from the sheet.
                Dim strAcCustomerID As String = "CASH"
                Dim strAcSalesmanID As String = "NA"
                Dim strAcTermID As String = "CASH"
                Dim strAcTaxID As String = String.Empty
                Dim sDocumentRemark As String = String.Empty
                Dim strItemIsCapitalGoods As String = String.Empty

                ' Currency is fixed at USD with rate 1, so every Local figure below equals its
                ' document figure.
                Dim sAcCurrencyID As String = "USD"
                Dim decCurrencyRate As Decimal = 1.0
                Dim sDocumentYourReference As String = String.Empty

                ' New models are built for each header row and handed back only at the end, so a
                ' document that fails partway returns nothing.
                Dim FMyAcCusCreditNoteM As New AcCusCreditNoteM
                Dim FMyAcCusCreditNoteDList As New List(Of AcCusCreditNoteD)

                Dim FmySmartEInvoiceRestApiClientManager As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' Loads the CASH customer record through the shared connection. Its ship-to fields
                ' are kept as set here. Its buyer e-invoice fields are kept only for the ones
                ' DoSaveToDatabase does not take from the sheet.
                Dim FAcCustomer As AcCustomer = New AcCustomer(strAcCustomerID, myConnection)

                'Set AcCusCreditNoteM header here
                FMyAcCusCreditNoteM.AcCusCreditNoteMID = strAcCusCreditNoteMID
                ' The header's customer, location, date, term and salesman are set from the values
                ' chosen above; amounts start at zero.
                FMyAcCusCreditNoteM.AcCustomerID = strAcCustomerID
                FMyAcCusCreditNoteM.AcLocationID = strAcLocationID
                FMyAcCusCreditNoteM.DocumentDate = dtDocumentDate
                FMyAcCusCreditNoteM.AcTermID = strAcTermID
                FMyAcCusCreditNoteM.AcSalesmanID = strAcSalesmanID
                ' Every amount starts at zero and is set from the line sums after the line loop.
                FMyAcCusCreditNoteM.DocumentItemGrossTotal = 0.0
                FMyAcCusCreditNoteM.DocumentItemDiscountTotal = 0.0
                FMyAcCusCreditNoteM.DocumentItemTotalPrice = 0.0
                FMyAcCusCreditNoteM.DocumentDiscountType = String.Empty
                FMyAcCusCreditNoteM.DocumentDiscountAmount = 0.0
                FMyAcCusCreditNoteM.DocumentNetAmount = 0.0
                FMyAcCusCreditNoteM.DocumentCentBalance = 0.0
                FMyAcCusCreditNoteM.DocumentFinalAmount = 0.0
                FMyAcCusCreditNoteM.AcCurrencyID = sAcCurrencyID
                FMyAcCusCreditNoteM.CurrencyRate = decCurrencyRate
                FMyAcCusCreditNoteM.DocumentLocalItemTotalPrice = 0.0
                FMyAcCusCreditNoteM.DocumentLocalDiscountAmount = 0.0
                FMyAcCusCreditNoteM.DocumentLocalNetAmount = 0.0
                FMyAcCusCreditNoteM.DocumentLocalCentBalance = 0.0
                FMyAcCusCreditNoteM.DocumentLocalFinalAmount = 0.0
                FMyAcCusCreditNoteM.RefDocumentNo = String.Empty
                ' The remark, reference and extra remark fields are all empty for imported
                ' documents.
                FMyAcCusCreditNoteM.DocumentRemark = sDocumentRemark
                FMyAcCusCreditNoteM.ExtraRemark1 = String.Empty
                FMyAcCusCreditNoteM.ExtraRemark2 = String.Empty
                FMyAcCusCreditNoteM.ExtraRemark3 = String.Empty
                FMyAcCusCreditNoteM.ExtraRemark4 = String.Empty
                FMyAcCusCreditNoteM.DocumentNote = String.Empty
                ' Imported documents are never marked as cancelled.
                FMyAcCusCreditNoteM.IsCancel = "N"

                'To build DocumentYourReference
                Dim lstReference As List(Of String) = New List(Of String)
                ' Joins the trimmed, non-blank MatchDocumentNo of every line, in line order, with
                ' commas, keeping repeats. For example, lines holding "INV1", a blank and " INV1 "
                ' give "INV1,INV1". The line rows store an empty MatchDocumentNo, so this header
                ' field is the only place the sheet's matches are kept.
                For Each drItem As DataRow In paramCusCreditNoteD.Rows
                    Dim strRelatedDocumentNo As String = drItem("MatchDocumentNo").ToString().Trim()
                    If Not String.IsNullOrEmpty(strRelatedDocumentNo) Then
                        lstReference.Add(strRelatedDocumentNo)
                    End If
                Next
                sDocumentYourReference = String.Join(",", lstReference)
                ' The joined text has no length limit here, so a long list reaches the table as it
                ' is.
                FMyAcCusCreditNoteM.DocumentYourReference = sDocumentYourReference
                '-------------------------

                FMyAcCusCreditNoteM.ShipToRemark = String.Empty
                FMyAcCusCreditNoteM.ShipToShipVia = String.Empty
                ' Ship-to address, phones, fax and contacts all come from the CASH customer
                ' record, not from the sheet.
                FMyAcCusCreditNoteM.ShipToAddress1 = FAcCustomer.ShipToAddress1
                FMyAcCusCreditNoteM.ShipToAddress2 = FAcCustomer.ShipToAddress2
                FMyAcCusCreditNoteM.ShipToAddress3 = FAcCustomer.ShipToAddress3
                FMyAcCusCreditNoteM.ShipToAddress4 = FAcCustomer.ShipToAddress4
                FMyAcCusCreditNoteM.ShipToPhone1 = FAcCustomer.ShipToPhone1
                FMyAcCusCreditNoteM.ShipToPhone2 = FAcCustomer.ShipToPhone2
                FMyAcCusCreditNoteM.ShipToFax = FAcCustomer.ShipToFax
                FMyAcCusCreditNoteM.ShipToContact1 = FAcCustomer.ShipToContact1
                FMyAcCusCreditNoteM.ShipToContact2 = FAcCustomer.ShipToContact2
                FMyAcCusCreditNoteM.ShipToAttention = FAcCustomer.ShipToAttention

                ' Create and edit audit fields share the fixed login and the single dtNow.
                FMyAcCusCreditNoteM.CreateBy = strLoginID
                FMyAcCusCreditNoteM.CreateDate = dtNow
                FMyAcCusCreditNoteM.EditBy = strLoginID
                FMyAcCusCreditNoteM.EditDate = dtNow
                FMyAcCusCreditNoteM.Stamp = 0
                FMyAcCusCreditNoteM.AcCountryID = String.Empty
                ' The header's company is the task's AcCompanyID; each line gets the same value.
                FMyAcCusCreditNoteM.AcCompanyID = strAcCompanyID

                ' GST is disabled and all GST totals start at zero; the later line sums fill them
                ' in.
                FMyAcCusCreditNoteM.IsEnableGST = "N"
                FMyAcCusCreditNoteM.DocumentItemGrossTotalWithGST = 0.0
                FMyAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST = 0.0
                FMyAcCusCreditNoteM.DocumentItemDiscountAmountWithGST = 0.0
                FMyAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST = 0.0
                FMyAcCusCreditNoteM.DocumentItemTotalPriceWithGST = 0.0
                FMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST = 0.0
                FMyAcCusCreditNoteM.DocumentItemGSTAmount = 0.0
                FMyAcCusCreditNoteM.DocumentItemLocalGSTAmount = 0.0
                FMyAcCusCreditNoteM.DocumentLocalItemGrossTotal = 0.0
                FMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST = 0.0
                FMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = 0.0
                FMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST = 0.0
                FMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0.0

                ' Trade, discount and tax ledger accounts, department and job come from the
                ' company settings, the same for every document.
                FMyAcCusCreditNoteM.AccountNoTrade = myCompanySetting.AccountNoTradeDebtorControl
                FMyAcCusCreditNoteM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                FMyAcCusCreditNoteM.AcAccountJobID = myCompanySetting.AcAccountJobID
                FMyAcCusCreditNoteM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                FMyAcCusCreditNoteM.AccountNoTax = myCompanySetting.AccountNoSalesTax
                ' Cent rounding, SVT and SLT are disabled, so no cent balance is ever added;
                ' DocumentCentBalance stays 0.
                FMyAcCusCreditNoteM.IsRoundCent = "N"
                FMyAcCusCreditNoteM.ExportDeclarationNumber = String.Empty

                FMyAcCusCreditNoteM.IsEnableSVT = "N"
                FMyAcCusCreditNoteM.IsEnableSLT = "N"
                FMyAcCusCreditNoteM.SSTExemptionCertNumber = String.Empty
                FMyAcCusCreditNoteM.AcShippingMethodID = String.Empty

                ' IsEInvoiceMYSEffective decides the flag from the document date taken from the
                ' sheet, not from the date of the run.
                If (myCompanySetting.IsEInvoiceMYSEffective(dtDocumentDate)) Then
                    FMyAcCusCreditNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    FMyAcCusCreditNoteM.IsEnableEInvoiceMYS = "N"
                End If
                ' The e-invoice flow starts at Open with empty statuses. The consolidation and
                ' eligibility dates below are all left Nothing, and DoSaveToDatabase writes them
                ' as NULL.
                FMyAcCusCreditNoteM.AcEInvoiceDocumentFlowID = "Open"
                FMyAcCusCreditNoteM.AcEInvoiceDocumentStatusID = String.Empty
                FMyAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty
                FMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                FMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                FMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                FMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                FMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                FMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                FMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                FMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                FMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                FMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo = Nothing
                FMyAcCusCreditNoteM.IsConsolidatedEInvoice = "N"
                FMyAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated = Nothing

                ' Supplier identity, registration numbers, address and contact all come from the
                ' company settings.
                FMyAcCusCreditNoteM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                FMyAcCusCreditNoteM.EInvoiceRegName_Buyer = FAcCustomer.EInvoiceRegName
                FMyAcCusCreditNoteM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                FMyAcCusCreditNoteM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                FMyAcCusCreditNoteM.EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                FMyAcCusCreditNoteM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                FMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                FMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                FMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                FMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
                ' A blank SST number or tourism tax number is stored as the literal text NA, not
                ' as an empty string.
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                    FMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    FMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    FMyAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    FMyAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                FMyAcCusCreditNoteM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                FMyAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                FMyAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                ' These buyer fields come from the CASH customer. DoSaveToDatabase replaces the
                ' TIN, registration number, registration type, SST number, email, address and
                ' contact number with the sheet's values, but keeps IsMalaysian and the four typed
                ' numbers from this record.
                FMyAcCusCreditNoteM.EInvoiceRegTIN_Buyer = FAcCustomer.EInvoiceRegTIN
                FMyAcCusCreditNoteM.EInvoiceRegNumber_Buyer = FAcCustomer.EInvoiceRegNumber
                FMyAcCusCreditNoteM.EInvoiceBuyerIsMalaysian = FAcCustomer.EInvoiceIsMalaysian
                FMyAcCusCreditNoteM.EInvoiceBuyerRegType = FAcCustomer.EInvoiceRegType
                FMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC = FAcCustomer.EInvoiceRegNumber_NRIC
                FMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT = FAcCustomer.EInvoiceRegNumber_PASSPORT
                FMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN = FAcCustomer.EInvoiceRegNumber_BRN
                FMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY = FAcCustomer.EInvoiceRegNumber_ARMY
                If Not String.IsNullOrEmpty(FAcCustomer.EInvoiceRegSSTNumber) Then
                    FMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer = FAcCustomer.EInvoiceRegSSTNumber
                Else
                    FMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                FMyAcCusCreditNoteM.EInvoiceRegEmail_Buyer = FAcCustomer.EInvoiceRegEmail
                ' Supplier address lines, postcode, city, state and country come from the company
                ' settings.
                FMyAcCusCreditNoteM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                FMyAcCusCreditNoteM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                FMyAcCusCreditNoteM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                FMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                FMyAcCusCreditNoteM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                FMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                FMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID

                FMyAcCusCreditNoteM.EInvoiceAddressLine0_Buyer = FAcCustomer.EInvoiceAddressLine0
                FMyAcCusCreditNoteM.EInvoiceAddressLine1_Buyer = FAcCustomer.EInvoiceAddressLine1
                FMyAcCusCreditNoteM.EInvoiceAddressLine2_Buyer = FAcCustomer.EInvoiceAddressLine2
                FMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Buyer = FAcCustomer.EInvoiceAddressPostalZone
                FMyAcCusCreditNoteM.EInvoiceAddressCityName_Buyer = FAcCustomer.EInvoiceAddressCityName
                FMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Buyer = FAcCustomer.AcEInvoiceAddressStateID
                FMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Buyer = FAcCustomer.AcEInvoiceAddressCountryID

                FMyAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                FMyAcCusCreditNoteM.EInvoiceRegContactNumber_Buyer = FAcCustomer.EInvoiceRegContactNumber
                ' The e-invoice version is the only value taken from the REST client manager.
                FMyAcCusCreditNoteM.EInvoiceVersion = FmySmartEInvoiceRestApiClientManager.EInvoiceVersion
                ' The document type code is fixed for every document this import creates.
                FMyAcCusCreditNoteM.AcEInvoiceDocumentTypeID = "02"
                ' The e-invoice document number is the credit note number itself.
                FMyAcCusCreditNoteM.EInvoiceDocumentNumber = FMyAcCusCreditNoteM.AcCusCreditNoteMID
                FMyAcCusCreditNoteM.EInvoiceValidationUUID_Original = String.Empty
                FMyAcCusCreditNoteM.EInvoiceCancelReason = String.Empty
                FMyAcCusCreditNoteM.EInvoiceDate = dtDocumentDate
                ' The date part comes from the sheet and the time of day from the clock while this
                ' line runs, so two documents dated the same day get different times.
                FMyAcCusCreditNoteM.EInvoiceDateTime = New DateTime(dtDocumentDate.Year, dtDocumentDate.Month, dtDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                FMyAcCusCreditNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency repeats the header's fixed USD at rate 1.
                FMyAcCusCreditNoteM.AcEInvoiceCurrencyID = "USD"
                FMyAcCusCreditNoteM.EInvoiceCurrencyRate = 1
                FMyAcCusCreditNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                FMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate = Nothing
                FMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate = Nothing
                ' The document-level tax type code is fixed; the per-type tax totals stay zero
                ' here and are set to zero again after the lines.
                FMyAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
                FMyAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                FMyAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                FMyAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                FMyAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The e-invoice totals start at zero and are filled from the line sums at the end
                ' of the pass.
                FMyAcCusCreditNoteM.EInvoiceTotalExcludingTax = 0
                FMyAcCusCreditNoteM.EInvoiceTotalIncludingTax = 0
                FMyAcCusCreditNoteM.EInvoiceTotalNetAmount = 0
                FMyAcCusCreditNoteM.EInvoiceTotalDiscountValue = 0
                FMyAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
                FMyAcCusCreditNoteM.EInvoiceTotalTaxAmount = 0
                FMyAcCusCreditNoteM.EInvoiceTotalPayableAmount = 0
                FMyAcCusCreditNoteM.EInvoiceRoundingAmount = 0
                FMyAcCusCreditNoteM.AcEInvoicePaymentModeID = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                FMyAcCusCreditNoteM.EInvoicePaymentTerms = String.Empty
                FMyAcCusCreditNoteM.EInvoicePrePaymentAmount = 0
                FMyAcCusCreditNoteM.EInvoicePrePaymentDate = Nothing
                FMyAcCusCreditNoteM.EInvoicePrePaymentDateTime = Nothing
                FMyAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                FMyAcCusCreditNoteM.EInvoiceBillReferenceNumber = Nothing
                ' No separate shipping recipient is used and billing counts as the shipping
                ' address, so all recipient fields stay empty apart from the fixed flags Y and
                ' BRN.
                FMyAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                FMyAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientName = String.Empty
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                FMyAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                FMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientTIN = String.Empty
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientRegType = "BRN"
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                FMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                FMyAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                FMyAcCusCreditNoteM.EInvoiceIncoterms = String.Empty
                FMyAcCusCreditNoteM.EInvoiceFreeTradeAgreement = String.Empty
                FMyAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                FMyAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                FMyAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount = 0
                FMyAcCusCreditNoteM.EInvoiceAdditionalFeeAmount = 0
                ' Other charges, additional discounts and fees are disabled and zero, so the
                ' e-invoice totals consist of line amounts only.
                FMyAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled = "N"
                FMyAcCusCreditNoteM.EInvoiceOtherChargesAmount = 0
                FMyAcCusCreditNoteM.EInvoiceOtherChargesReason = String.Empty
                ' Every submission, validation, status, cancel and process field starts blank,
                ' zero, N or Nothing, because a new import has never been sent.
                FMyAcCusCreditNoteM.EInvoiceSubmissionUUID = String.Empty
                FMyAcCusCreditNoteM.EInvoiceValidationUUID = String.Empty
                FMyAcCusCreditNoteM.EInvoiceValidationDateTime = Nothing
                FMyAcCusCreditNoteM.EInvoiceValidationDate = Nothing
                FMyAcCusCreditNoteM.EInvoiceValidationLink = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                FMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate = Nothing
                FMyAcCusCreditNoteM.EInvoiceSubmissionRequestBy = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionRequestBody = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate = Nothing
                FMyAcCusCreditNoteM.EInvoiceSubmissionResponseBy = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionResponseBody = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionResponseIsError = "N"
                FMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                ' The get-submission request, response and output fields also start empty; their
                ' dates are Nothing and are stored as NULL.
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                FMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                ' Cancel request and response fields start empty, with their error flag set to N.
                FMyAcCusCreditNoteM.EInvoiceCancelRequestDate = Nothing
                FMyAcCusCreditNoteM.EInvoiceCancelRequestBy = String.Empty
                FMyAcCusCreditNoteM.EInvoiceCancelRequestBody = String.Empty
                FMyAcCusCreditNoteM.EInvoiceCancelResponseDate = Nothing
                FMyAcCusCreditNoteM.EInvoiceCancelResponseBy = String.Empty
                FMyAcCusCreditNoteM.EInvoiceCancelResponseBody = String.Empty
                FMyAcCusCreditNoteM.EInvoiceCancelResponseIsError = "N"
                FMyAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                FMyAcCusCreditNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                FMyAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                FMyAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                FMyAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
                ' The process stamp, name, user, dates and log start empty; only
                ' DoSaveToDatabase's Nothing-to-NULL mapping touches the two process dates.
                FMyAcCusCreditNoteM.EInvoiceProcessStamp = 0
                FMyAcCusCreditNoteM.EInvoiceProcessName = String.Empty
                FMyAcCusCreditNoteM.EInvoiceProcessBy = String.Empty
                FMyAcCusCreditNoteM.EInvoiceProcessStartDate = Nothing
                FMyAcCusCreditNoteM.EInvoiceProcessEndDate = Nothing
                FMyAcCusCreditNoteM.EInvoiceProcessLog = String.Empty
                FMyAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                ' The match fields on the header are empty; the lines' MatchDocumentNo values
                ' survive only in DocumentYourReference.
                FMyAcCusCreditNoteM.EInvoiceMatchType = String.Empty
                FMyAcCusCreditNoteM.EInvoiceMatchDocumentNo = String.Empty
                FMyAcCusCreditNoteM.EInvoiceMatchReferenceNumber = String.Empty
                'Set AcCusCreditNoteM header here

                Dim iDCount As Integer = 0
                ' Builds one AcCusCreditNoteD for each sheet line. The first failing line ends the
                ' whole method, so no partial line list is ever returned.
                For Each drCusCreditNoteD As DataRow In paramCusCreditNoteD.Rows
                    iDCount += 1
                    ' The line key is set later from a new GUID, and stock and UOM stay empty for
                    ' every imported line.
                    Dim strAcCusCreditNoteDID As String = String.Empty
                    Dim strAcStockID As String = String.Empty
                    Dim strAcStockUOMID As String = String.Empty
                    Dim sItemRemark1 As String = drCusCreditNoteD("ItemRemark1").ToString()

                    Dim decItemUnitPrice As Decimal = 0
                    Dim decItemQuantity As Decimal = 0
                    Dim sItemDiscountType As String = String.Empty
                    Dim decItemDiscountAmount As Decimal = 0
                    ' Kept untrimmed here; it is trimmed only when the AcTax lookup runs.
                    Dim sTaxType As String = drCusCreditNoteD("TaxType").ToString()
                    ' The tax-inclusive flag and the GST amount start as not inclusive and zero;
                    ' the percent stays 0 unless the AcTax lookup sets it.
                    Dim sItemIsGSTInclusive As String = "N"
                    Dim decItemGSTPercent As Decimal = 0
                    Dim iItemIsGSTInclusive As Integer = 0
                    Dim decItemGSTAmount As Decimal = 0
                    Dim sAcEInvoiceItemClassificationID As String = drCusCreditNoteD("AcEInvoiceItemClassificationID").ToString()
                    ' PadLeft makes a one-digit code two digits, so a cell read as 1 or "1"
                    ' becomes "01". A blank cell becomes "00", which never equals any code
                    ' compared below.
                    Dim sAcEInvoiceItemTaxTypeID As String = drCusCreditNoteD("AcEInvoiceItemTaxTypeID").ToString().PadLeft(2, "0"c)

                    If paramCusCreditNoteD.Columns.IndexOf("TaxType") >= 0 Then
                        ' A non-empty TaxType must be an AcTaxID found in AcTax. A blank one means
                        ' no tax, with percent 0, and the sheet's code must then be 06. A cell
                        ' holding only spaces does not count as blank and goes to the lookup
                        ' untrimmed.
                        If (drCusCreditNoteD("TaxType").ToString() <> String.Empty) Then
                            Dim dtAcTax As New DataTable()
                            ' The query turns AcTax.TaxType SLT into "01", SVT into "02" and
                            ' anything else into "UNKNOWN", so the result can be compared with the
                            ' sheet's padded code. The sheet's TaxType is bound as a string
                            ' parameter before GenerateScript turns the template into SQL text.
                            Dim cmd As New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            cmd.SetParameter("AcTaxID", drCusCreditNoteD("TaxType").ToString(), True)
                            Dim sSQL As String = cmd.GenerateScript(False)
                            ' The adapter opens the shared connection if it is closed and closes
                            ' it after Fill; the Using disposes only the adapter.
                            Using da As New SqlClient.SqlDataAdapter(sSQL, myConnection)
                                da.Fill(dtAcTax)
                                Application.DoEvents()
                            End Using
                            ' An unknown AcTaxID is a broken rule, not an exception, so the file
                            ' goes to Error while the run continues.
                            If dtAcTax.Rows.Count = 0 Then
                                isHasError = True
                                ErrorMsg = "Tax Type not found in DB, Import failed."
                                Exit Function
                            End If

                            'assign Stock Tax ID will search from AcTax to get back TaxType and TaxPercent
                            sTaxType = drCusCreditNoteD("TaxType").ToString().Trim()
                            ' A NULL TaxPercent makes CDec throw. The Catch fails the document and
                            ' the caller sends the file to Error.
                            decItemGSTPercent = CDec(dtAcTax.Rows(0)("TaxPercent"))

                            ' Only the SLT and SVT mappings are checked against the sheet. An
                            ' AcTax row of type SVT needs 02 in AcEInvoiceItemTaxTypeID. A row
                            ' that maps to UNKNOWN accepts any sheet code, including "00".
                            If (dtAcTax.Rows(0)("TaxType") = "01" Or dtAcTax.Rows(0)("TaxType") = "02") Then
                                If (dtAcTax.Rows(0)("TaxType") <> sAcEInvoiceItemTaxTypeID) Then
                                    isHasError = True
                                    ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                    Exit Function
                                End If
                            End If

                        Else
                            ' With no tax type on the line, only the code 06 is accepted; for
                            ' example, a blank AcEInvoiceItemTaxTypeID padded to "00" fails here.
                            If (sAcEInvoiceItemTaxTypeID <> "06") Then
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If
                        End If
                    End If

                    ' Blank cells count as 0. A non-numeric value throws a FormatException or
                    ' InvalidCastException, which the Catch turns into a broken rule.
                    If (String.IsNullOrEmpty(drCusCreditNoteD("ItemQuantity").ToString()) = False) Then
                        decItemQuantity = Convert.ToDecimal(drCusCreditNoteD("ItemQuantity"))
                    End If

                    If (String.IsNullOrEmpty(drCusCreditNoteD("ItemUnitPrice").ToString()) = False) Then
                        decItemUnitPrice = Convert.ToDecimal(drCusCreditNoteD("ItemUnitPrice"))
                    End If

                    If (String.IsNullOrEmpty(drCusCreditNoteD("ItemDiscountAmount").ToString()) = False) Then
                        decItemDiscountAmount = Convert.ToDecimal(drCusCreditNoteD("ItemDiscountAmount"))
                    End If

                    ' iItemIsGSTInclusive stays 0, so every line is stored as tax-exclusive with
                    ' N, and the unit price is read as net of tax.
                    If iItemIsGSTInclusive = 0 Then
                        sItemIsGSTInclusive = "N"
                    Else
                        sItemIsGSTInclusive = "Y"
                    End If

                    ' The sheet's tax amount is kept as entered. Only the check below compares it
                    ' with the AcTax percent, within 0.01.
                    If (String.IsNullOrEmpty(drCusCreditNoteD("ItemTaxAmount").ToString()) = False) Then
                        decItemGSTAmount = Convert.ToDecimal(drCusCreditNoteD("ItemTaxAmount"))
                    End If

                    Dim decGrossTotal As Decimal = 0
                    If (String.IsNullOrEmpty(drCusCreditNoteD("ItemGrossTotal").ToString()) = False) Then
                        decGrossTotal = Convert.ToDecimal(drCusCreditNoteD("ItemGrossTotal"))
                    End If

                    ' Unit price times quantity, rounded half away from zero to two places, must
                    ' be within 0.01 of ItemGrossTotal. For example, 10.005 × 3 = 30.015 rounds to
                    ' 30.02, so a sheet value of 30.01 passes with a difference of exactly 0.01,
                    ' while 30.00 fails.
                    If Math.Abs(Math.Round((decItemUnitPrice * decItemQuantity), 2, MidpointRounding.AwayFromZero) - decGrossTotal) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                        Exit Function
                    End If

                    Dim decLineTotalPrice As Decimal = 0
                    ' A blank ItemTotalPrice counts as 0, so any line with a non-zero amount then
                    ' fails the total check.
                    If (String.IsNullOrEmpty(drCusCreditNoteD("ItemTotalPrice").ToString()) = False) Then
                        decLineTotalPrice = Convert.ToDecimal(drCusCreditNoteD("ItemTotalPrice"))
                    End If
                    ' The sheet's total includes tax. With price 10, quantity 3, discount 2 and
                    ' tax 2.80, it must be within 0.01 of 30 − 2 + 2.80 = 30.80. The checks run in
                    ' order gross, total, tax, and the message names the first that fails.
                    If Math.Abs(Math.Round(((decItemUnitPrice * decItemQuantity) - decItemDiscountAmount + decItemGSTAmount), 2, MidpointRounding.AwayFromZero) - decLineTotalPrice) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    ' Tax must match the net line amount times the AcTax percent, within 0.01.
                    ' With a 10 percent rate, (30 − 2) × 10 / 100 = 2.80. With a blank TaxType the
                    ' percent is 0, so ItemTaxAmount must be within 0.01 of zero.
                    If Math.Abs(Math.Round(((((decItemUnitPrice * decItemQuantity) - decItemDiscountAmount) * decItemGSTPercent) / 100), 2, MidpointRounding.AwayFromZero) - decItemGSTAmount) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                        Exit Function
                    End If

                    Dim FMyAcCusCreditNoteD As New AcCusCreditNoteD
                    'Set AcCusCreditNoteD detail line here
                    'Set Default Value First
                    FMyAcCusCreditNoteD.AcCusCreditNoteDID = Guid.NewGuid.ToString
                    ' Each line points at its header's number and company; ItemNo and
                    ' ItemDisplaySeq count from 1 in the view's row order.
                    FMyAcCusCreditNoteD.AcCusCreditNoteMID = FMyAcCusCreditNoteM.AcCusCreditNoteMID
                    FMyAcCusCreditNoteD.ItemNo = iDCount
                    FMyAcCusCreditNoteD.ItemDisplaySeq = iDCount
                    FMyAcCusCreditNoteD.AcCompanyID = strAcCompanyID
                    FMyAcCusCreditNoteD.AcStockID = strAcStockID
                    FMyAcCusCreditNoteD.AcStockUOMID = strAcStockUOMID
                    FMyAcCusCreditNoteD.ItemUnitPrice = decItemUnitPrice
                    FMyAcCusCreditNoteD.ItemQuantity = decItemQuantity
                    ' The stored gross is the unrounded product, so 10.005 × 3 keeps 30.015 in the
                    ' model even though the check compared 30.02 with the sheet.
                    FMyAcCusCreditNoteD.ItemGrossTotal = decItemUnitPrice * decItemQuantity
                    FMyAcCusCreditNoteD.ItemDiscountType = CStr(decItemDiscountAmount).ToString()
                    FMyAcCusCreditNoteD.ItemDiscountAmount = decItemDiscountAmount
                    ' The line total excludes tax. Tax is added only in the WithGST figures, so 30
                    ' − 2 gives 28 here.
                    FMyAcCusCreditNoteD.ItemTotalPrice = FMyAcCusCreditNoteD.ItemGrossTotal - FMyAcCusCreditNoteD.ItemDiscountAmount
                    FMyAcCusCreditNoteD.ItemCurrencyRate = 1
                    ' The local figures multiply by the line currency rate of 1, so they equal the
                    ' document figures.
                    FMyAcCusCreditNoteD.ItemLocalGrossTotal = FMyAcCusCreditNoteD.ItemGrossTotal * FMyAcCusCreditNoteD.ItemCurrencyRate
                    FMyAcCusCreditNoteD.ItemLocalDiscountAmount = FMyAcCusCreditNoteD.ItemDiscountAmount * FMyAcCusCreditNoteD.ItemCurrencyRate
                    FMyAcCusCreditNoteD.ItemLocalTotalPrice = FMyAcCusCreditNoteD.ItemTotalPrice * FMyAcCusCreditNoteD.ItemCurrencyRate
                    FMyAcCusCreditNoteD.ItemRemark1 = sItemRemark1
                    FMyAcCusCreditNoteD.ItemRemark2 = String.Empty
                    ' Matching is inactive on every line, and the match document number is left
                    ' empty.
                    FMyAcCusCreditNoteD.MatchIsActive = "N"
                    FMyAcCusCreditNoteD.MatchType = String.Empty
                    FMyAcCusCreditNoteD.MatchDocumentNo = String.Empty
                    FMyAcCusCreditNoteD.MatchItemNo = 0
                    FMyAcCusCreditNoteD.CreateBy = strLoginID
                    FMyAcCusCreditNoteD.CreateDate = dtNow
                    FMyAcCusCreditNoteD.EditBy = strLoginID
                    FMyAcCusCreditNoteD.EditDate = dtNow
                    FMyAcCusCreditNoteD.Stamp = 0

                    ' AcTaxID is the trimmed sheet TaxType, or empty when the sheet had none.
                    FMyAcCusCreditNoteD.AcTaxID = sTaxType
                    FMyAcCusCreditNoteD.ItemIsGSTInclusive = sItemIsGSTInclusive
                    FMyAcCusCreditNoteD.ItemIsCapitalGoods = "N"
                    FMyAcCusCreditNoteD.ItemGSTPercent = decItemGSTPercent
                    FMyAcCusCreditNoteD.ItemUnitPriceInput = FMyAcCusCreditNoteD.ItemUnitPrice
                    ' The WithGST unit price, gross and discount are computed from the AcTax
                    ' percent, while the WithGST total adds the sheet's tax amount. With 10
                    ' percent, 10 × 3 and a discount of 2, the gross with tax is 33.00 and the
                    ' discount with tax is 2.20, but the total with tax is 28 + 2.80. The two
                    ' sources can differ by up to the 0.01 the tax check allows.
                    FMyAcCusCreditNoteD.ItemUnitPriceWithGST = FMyAcCusCreditNoteD.ItemUnitPrice + ((FMyAcCusCreditNoteD.ItemUnitPrice * decItemGSTPercent) / 100)
                    FMyAcCusCreditNoteD.ItemUnitPriceWithoutGST = FMyAcCusCreditNoteD.ItemUnitPrice
                    FMyAcCusCreditNoteD.ItemGrossTotalWithGST = FMyAcCusCreditNoteD.ItemGrossTotal + ((FMyAcCusCreditNoteD.ItemGrossTotal * decItemGSTPercent) / 100)
                    FMyAcCusCreditNoteD.ItemGrossTotalWithoutGST = FMyAcCusCreditNoteD.ItemGrossTotal
                    FMyAcCusCreditNoteD.ItemDiscountAmountWithGST = FMyAcCusCreditNoteD.ItemDiscountAmount + ((FMyAcCusCreditNoteD.ItemDiscountAmount * decItemGSTPercent) / 100)
                    FMyAcCusCreditNoteD.ItemDiscountAmountWithoutGST = FMyAcCusCreditNoteD.ItemDiscountAmount

                    ' Like the rounded checks above, the gross minus discount, plus the tax from
                    ' the sheet, rounded to two places, must be within 0.01 of ItemTotalPrice.
                    If Math.Abs(Math.Round(FMyAcCusCreditNoteD.ItemTotalPrice + decItemGSTAmount, 2, MidpointRounding.AwayFromZero) - decLineTotalPrice) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    ' The tax-inclusive total uses the sheet's tax, so it matches the sheet's
                    ' ItemTotalPrice within the checked 0.01.
                    FMyAcCusCreditNoteD.ItemTotalPriceWithGST = FMyAcCusCreditNoteD.ItemTotalPrice + decItemGSTAmount
                    FMyAcCusCreditNoteD.ItemTotalPriceWithoutGST = FMyAcCusCreditNoteD.ItemTotalPrice
                    FMyAcCusCreditNoteD.ItemGSTAmount = decItemGSTAmount
                    FMyAcCusCreditNoteD.ItemLocalGSTAmount = decItemGSTAmount * FMyAcCusCreditNoteD.ItemCurrencyRate
                    FMyAcCusCreditNoteD.ItemLocalGrossTotalWithGST = FMyAcCusCreditNoteD.ItemGrossTotalWithGST * FMyAcCusCreditNoteD.ItemCurrencyRate
                    FMyAcCusCreditNoteD.ItemLocalGrossTotalWithoutGST = FMyAcCusCreditNoteD.ItemGrossTotalWithoutGST * FMyAcCusCreditNoteD.ItemCurrencyRate
                    FMyAcCusCreditNoteD.ItemLocalDiscountAmountWithGST = FMyAcCusCreditNoteD.ItemDiscountAmountWithGST * FMyAcCusCreditNoteD.ItemCurrencyRate
                    FMyAcCusCreditNoteD.ItemLocalDiscountAmountWithoutGST = FMyAcCusCreditNoteD.ItemDiscountAmountWithoutGST * FMyAcCusCreditNoteD.ItemCurrencyRate
                    FMyAcCusCreditNoteD.ItemLocalTotalPriceWithGST = FMyAcCusCreditNoteD.ItemTotalPriceWithGST * FMyAcCusCreditNoteD.ItemCurrencyRate
                    FMyAcCusCreditNoteD.ItemLocalTotalPriceWithoutGST = FMyAcCusCreditNoteD.ItemTotalPriceWithoutGST * FMyAcCusCreditNoteD.ItemCurrencyRate
                    ' Sales and GST output accounts, department and job come from the company
                    ' settings for every line.
                    FMyAcCusCreditNoteD.AccountNoItem = myCompanySetting.AccountNoSales
                    FMyAcCusCreditNoteD.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                    FMyAcCusCreditNoteD.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    FMyAcCusCreditNoteD.AcAccountJobID = myCompanySetting.AcAccountJobID
                    FMyAcCusCreditNoteD.AcTariffID = String.Empty
                    FMyAcCusCreditNoteD.StockBarcode = String.Empty
                    FMyAcCusCreditNoteD.ItemRemark3 = String.Empty
                    FMyAcCusCreditNoteD.AcEInvoiceItemClassificationID = sAcEInvoiceItemClassificationID
                    ' The e-invoice description is the first 300 characters of ItemRemark1; the
                    ' full remark is still stored in ItemRemark1.
                    If FMyAcCusCreditNoteD.ItemRemark1.Length <= 300 Then
                        FMyAcCusCreditNoteD.EInvoiceItemDescription = FMyAcCusCreditNoteD.ItemRemark1
                    Else
                        FMyAcCusCreditNoteD.EInvoiceItemDescription = FMyAcCusCreditNoteD.ItemRemark1.Substring(0, 300)
                    End If
                    ' The e-invoice line figures reuse the tax-exclusive amounts and the AcTax
                    ' percent; only the tax amount comes from the sheet.
                    FMyAcCusCreditNoteD.EInvoiceItemUnitPrice = FMyAcCusCreditNoteD.ItemUnitPriceWithoutGST
                    FMyAcCusCreditNoteD.AcEInvoiceItemTaxTypeID = sAcEInvoiceItemTaxTypeID
                    FMyAcCusCreditNoteD.EInvoiceItemTaxRate = FMyAcCusCreditNoteD.ItemGSTPercent
                    FMyAcCusCreditNoteD.EInvoiceItemTaxAmount = FMyAcCusCreditNoteD.ItemGSTAmount
                    FMyAcCusCreditNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    FMyAcCusCreditNoteD.EInvoiceItemAmountExemptedFromTax = 0
                    FMyAcCusCreditNoteD.EInvoiceItemSubTotal = FMyAcCusCreditNoteD.ItemGrossTotalWithoutGST
                    FMyAcCusCreditNoteD.EInvoiceItemTotalExcludingTax = FMyAcCusCreditNoteD.ItemTotalPriceWithoutGST
                    FMyAcCusCreditNoteD.EInvoiceItemQuantity = FMyAcCusCreditNoteD.ItemQuantity
                    ' AcStockUOMID is empty for every imported line, so the measurement is empty
                    ' too; the cut to five characters applies only to a longer UOM.
                    If FMyAcCusCreditNoteD.AcStockUOMID.Length <= 5 Then
                        FMyAcCusCreditNoteD.EInvoiceItemMeasurement = FMyAcCusCreditNoteD.AcStockUOMID
                    Else
                        FMyAcCusCreditNoteD.EInvoiceItemMeasurement = FMyAcCusCreditNoteD.AcStockUOMID.Substring(0, 5)
                    End If
                    ' The discount rate is 0 while the discount amount is carried over, so the
                    ' e-invoice shows the discount as an amount only.
                    FMyAcCusCreditNoteD.EInvoiceItemDiscountRate = 0
                    FMyAcCusCreditNoteD.EInvoiceItemDiscountAmount = FMyAcCusCreditNoteD.ItemDiscountAmount
                    FMyAcCusCreditNoteD.EInvoiceItemFeeChargeRate = 0
                    FMyAcCusCreditNoteD.EInvoiceItemFeeChargeAmount = 0
                    FMyAcCusCreditNoteD.EInvoiceItemProductTariffCode = String.Empty
                    FMyAcCusCreditNoteD.AcEInvoiceItemOriginCountryID = String.Empty
                    'Set AcCusCreditNoteD detail line here

                    FMyAcCusCreditNoteDList.Add(FMyAcCusCreditNoteD)
                Next

                ' The header amounts are line sums. For one line of 10 × 3 with discount 2 and tax
                ' 2.80, the gross is 30, the discount total 2 and the item total 28.
                FMyAcCusCreditNoteM.DocumentItemGrossTotal = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemGrossTotal)
                FMyAcCusCreditNoteM.DocumentItemDiscountTotal = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemDiscountAmount)
                FMyAcCusCreditNoteM.DocumentItemTotalPrice = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemTotalPrice)

                FMyAcCusCreditNoteM.DocumentDiscountType = String.Empty
                FMyAcCusCreditNoteM.DocumentDiscountAmount = 0
                ' The net amount, the final amount and both local counterparts all take the
                ' tax-inclusive sum, 30.80 in the example. No document discount or cent balance is
                ' applied.
                FMyAcCusCreditNoteM.DocumentNetAmount = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                FMyAcCusCreditNoteM.DocumentCentBalance = 0
                FMyAcCusCreditNoteM.DocumentFinalAmount = FMyAcCusCreditNoteM.DocumentNetAmount

                ' The local item total sums the lines' local totals, which equal their document
                ' totals at rate 1.
                FMyAcCusCreditNoteM.DocumentLocalItemTotalPrice = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemLocalTotalPrice)
                FMyAcCusCreditNoteM.DocumentLocalDiscountAmount = 0.0
                FMyAcCusCreditNoteM.DocumentLocalNetAmount = FMyAcCusCreditNoteM.DocumentNetAmount
                FMyAcCusCreditNoteM.DocumentLocalCentBalance = 0
                FMyAcCusCreditNoteM.DocumentLocalFinalAmount = FMyAcCusCreditNoteM.DocumentNetAmount
                ' The WithGST and WithoutGST header totals are plain sums of the matching line
                ' fields, so they inherit the percent-based and sheet-based tax mix described at
                ' the line level.
                FMyAcCusCreditNoteM.DocumentItemGrossTotalWithGST = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemGrossTotalWithGST)
                FMyAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                FMyAcCusCreditNoteM.DocumentItemDiscountAmountWithGST = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemDiscountAmountWithGST)
                FMyAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                FMyAcCusCreditNoteM.DocumentItemTotalPriceWithGST = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                FMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                FMyAcCusCreditNoteM.DocumentItemGSTAmount = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemGSTAmount)
                FMyAcCusCreditNoteM.DocumentItemLocalGSTAmount = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemLocalGSTAmount)
                FMyAcCusCreditNoteM.DocumentLocalItemGrossTotal = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemLocalGrossTotal)
                FMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                FMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                FMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                FMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = FMyAcCusCreditNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                ' The per-tax-type e-invoice totals and the exemption fields are not computed for
                ' this import and stay zero or empty.
                FMyAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                FMyAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                FMyAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                FMyAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0

                ' Continuing the example: total discount 2, tax 2.80, net 28, excluding tax 28 − 0
                ' = 28, including tax 30.80, payable 30.80.
                FMyAcCusCreditNoteM.EInvoiceTotalDiscountValue = FMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                FMyAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
                FMyAcCusCreditNoteM.EInvoiceRoundingAmount = 0
                FMyAcCusCreditNoteM.EInvoiceTotalTaxAmount = FMyAcCusCreditNoteM.DocumentItemGSTAmount
                FMyAcCusCreditNoteM.EInvoiceTotalNetAmount = FMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST
                FMyAcCusCreditNoteM.EInvoiceTotalExcludingTax = FMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST - FMyAcCusCreditNoteM.DocumentDiscountAmount
                FMyAcCusCreditNoteM.EInvoiceTotalIncludingTax = FMyAcCusCreditNoteM.EInvoiceTotalExcludingTax + FMyAcCusCreditNoteM.DocumentItemGSTAmount
                FMyAcCusCreditNoteM.EInvoiceTotalPayableAmount = FMyAcCusCreditNoteM.DocumentFinalAmount

                ' Assigned only after the header and every line have passed, so an early Exit
                ' Function leaves the caller's placeholders as they were.
                paramAcCusCreditNoteM = FMyAcCusCreditNoteM
                paramAcCusCreditNoteD = FMyAcCusCreditNoteDList
            Next

            ' Reached only when every header row and every line passed; True means the ByRef
            ' models hold the finished document.
            isPass = True

        Catch ex As Exception
            ' A date or amount that does not convert fails the document like a broken rule, so the
            ' caller sends the file to Error. Any other exception stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError receives the message in both cases. DoSyncData uses it only when
            ' isHasError is False, and then throws it.
            paramError = ex.Message
            isPass = False
        End Try

        ' Returns False after any Exit Function, with isHasError already set by the rule that
        ' failed.
        Return isPass
    End Function

    ''' <summary>
    ''' Writes one header row and its line rows into AcCusCreditNoteM and AcCusCreditNoteD through
    ''' command-builder inserts on a private connection. The buyer's name, TIN, registration number
    ''' and type, SST number, email, address, state, country and contact come from the first row of
    ''' paramAcCusCreditNoteMFromExcel, not from the model. Every other column comes from the
    ''' models. It returns False with the exception's message in paramError on any failure,
    ''' including a column name the table lacks.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramMyAcCusCreditNoteD As List(Of AcCusCreditNoteD), ByRef paramError As String, ByRef paramAcCusCreditNoteMFromExcel As DataTable) As Boolean
        Dim isPass As Boolean = False

        Try
            Dim sSQL_M, sSQL_D As String
            ' WHERE 1 = 2 returns no rows, so Fill brings back only the table's columns. NewRow
            ' then has every database column, and the command builder derives its INSERT from the
            ' same SELECT.
            sSQL_M = "SELECT * FROM AcCusCreditNoteM WHERE 1 = 2"
            sSQL_D = "SELECT * FROM AcCusCreditNoteD WHERE 1 = 2"

            ' The adapters open and close this connection themselves for Fill. It is opened
            ' before the two updates so that both run in one transaction.
            Using fMyDB As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' Both adapters share the private connection, which stays closed until the
                ' transaction below; Fill opens and closes it by itself.
                Dim daM As New SqlClient.SqlDataAdapter(sSQL_M, fMyDB)
                ' The builders need only exist. Creating a SqlCommandBuilder on an adapter makes
                ' it supply the insert command when Update runs.
                Dim cb0 As New SqlClient.SqlCommandBuilder(daM)
                Dim daD As New SqlClient.SqlDataAdapter(sSQL_D, fMyDB)
                Dim cb1 As New SqlClient.SqlCommandBuilder(daD)

                ' The empty tables receive the new rows; Update inserts every row in the Added
                ' state.
                Dim dtM As New DataTable("AcCusCreditNoteM")
                daM.Fill(dtM)

                Dim dtD As New DataTable("AcCusCreditNoteD")
                daD.Fill(dtD)

                ' Columns not assigned below keep their DataColumn default, which is DBNull unless
                ' the schema sets another.
                Dim drM As DataRow = dtM.NewRow

                ' Each assignment names a column of AcCusCreditNoteM. A name the table lacks
                ' throws an exception, which the Catch returns as the save error, and the caller
                ' then ends the run.
                drM("AcCusCreditNoteMID") = paramMyAcCusCreditNoteM.AcCusCreditNoteMID
                drM("AcCustomerID") = paramMyAcCusCreditNoteM.AcCustomerID
                drM("AcLocationID") = paramMyAcCusCreditNoteM.AcLocationID
                drM("DocumentDate") = paramMyAcCusCreditNoteM.DocumentDate
                ' A blank term or salesman falls back to CASH or NA, the same values DoCalculate
                ' always sets.
                drM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcTermID), "CASH", paramMyAcCusCreditNoteM.AcTermID)
                drM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcSalesmanID), "NA", paramMyAcCusCreditNoteM.AcSalesmanID)
                ' The document totals are copied as DoCalculate summed them, without any rounding
                ' here.
                drM("DocumentItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentItemGrossTotal
                drM("DocumentItemDiscountTotal") = paramMyAcCusCreditNoteM.DocumentItemDiscountTotal
                drM("DocumentItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentItemTotalPrice
                drM("DocumentDiscountType") = paramMyAcCusCreditNoteM.DocumentDiscountType
                drM("DocumentDiscountAmount") = paramMyAcCusCreditNoteM.DocumentDiscountAmount
                drM("DocumentNetAmount") = paramMyAcCusCreditNoteM.DocumentNetAmount
                drM("DocumentCentBalance") = paramMyAcCusCreditNoteM.DocumentCentBalance
                drM("DocumentFinalAmount") = paramMyAcCusCreditNoteM.DocumentFinalAmount
                ' The currency and rate are the fixed USD and 1 from DoCalculate.
                drM("AcCurrencyID") = paramMyAcCusCreditNoteM.AcCurrencyID
                drM("CurrencyRate") = paramMyAcCusCreditNoteM.CurrencyRate
                drM("DocumentLocalItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentLocalItemTotalPrice
                drM("DocumentLocalDiscountAmount") = paramMyAcCusCreditNoteM.DocumentLocalDiscountAmount
                drM("DocumentLocalNetAmount") = paramMyAcCusCreditNoteM.DocumentLocalNetAmount
                drM("DocumentLocalCentBalance") = paramMyAcCusCreditNoteM.DocumentLocalCentBalance
                drM("DocumentLocalFinalAmount") = paramMyAcCusCreditNoteM.DocumentLocalFinalAmount
                drM("RefDocumentNo") = paramMyAcCusCreditNoteM.RefDocumentNo
                drM("DocumentRemark") = paramMyAcCusCreditNoteM.DocumentRemark
                drM("ExtraRemark1") = paramMyAcCusCreditNoteM.ExtraRemark1
                drM("ExtraRemark2") = paramMyAcCusCreditNoteM.ExtraRemark2
                drM("ExtraRemark3") = paramMyAcCusCreditNoteM.ExtraRemark3
                drM("ExtraRemark4") = paramMyAcCusCreditNoteM.ExtraRemark4
                drM("DocumentNote") = paramMyAcCusCreditNoteM.DocumentNote
                ' IsCancel is always N for an imported note.
                drM("IsCancel") = paramMyAcCusCreditNoteM.IsCancel
                ' The comma-joined match numbers from the sheet go into this column unchanged.
                drM("DocumentYourReference") = paramMyAcCusCreditNoteM.DocumentYourReference
                drM("ShipToRemark") = paramMyAcCusCreditNoteM.ShipToRemark
                drM("ShipToShipVia") = paramMyAcCusCreditNoteM.ShipToShipVia
                ' The ship-to fields come from the CASH customer record as loaded in DoCalculate.
                drM("ShipToAddress1") = paramMyAcCusCreditNoteM.ShipToAddress1
                drM("ShipToAddress2") = paramMyAcCusCreditNoteM.ShipToAddress2
                drM("ShipToAddress3") = paramMyAcCusCreditNoteM.ShipToAddress3
                drM("ShipToAddress4") = paramMyAcCusCreditNoteM.ShipToAddress4
                drM("ShipToPhone1") = paramMyAcCusCreditNoteM.ShipToPhone1
                drM("ShipToPhone2") = paramMyAcCusCreditNoteM.ShipToPhone2
                drM("ShipToFax") = paramMyAcCusCreditNoteM.ShipToFax
                drM("ShipToContact1") = paramMyAcCusCreditNoteM.ShipToContact1
                drM("ShipToContact2") = paramMyAcCusCreditNoteM.ShipToContact2
                drM("ShipToAttention") = paramMyAcCusCreditNoteM.ShipToAttention
                ' Audit fields carry the fixed login and the single timestamp taken at the start
                ' of DoCalculate.
                drM("CreateBy") = paramMyAcCusCreditNoteM.CreateBy
                drM("CreateDate") = paramMyAcCusCreditNoteM.CreateDate
                drM("EditBy") = paramMyAcCusCreditNoteM.EditBy
                drM("EditDate") = paramMyAcCusCreditNoteM.EditDate
                drM("Stamp") = paramMyAcCusCreditNoteM.Stamp
                drM("AcCountryID") = paramMyAcCusCreditNoteM.AcCountryID
                drM("AcCompanyID") = paramMyAcCusCreditNoteM.AcCompanyID
                drM("IsEnableGST") = paramMyAcCusCreditNoteM.IsEnableGST
                drM("DocumentItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithGST
                drM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST
                drM("DocumentItemDiscountAmountWithGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithGST
                drM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST
                drM("DocumentItemTotalPriceWithGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithGST
                drM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST
                drM("DocumentItemGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemGSTAmount
                drM("DocumentItemLocalGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemLocalGSTAmount
                drM("DocumentLocalItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotal
                drM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST
                drM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                drM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                drM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                ' Ledger accounts come from the company settings through the model.
                drM("AccountNoTrade") = paramMyAcCusCreditNoteM.AccountNoTrade
                drM("AcAccountDepartmentID") = paramMyAcCusCreditNoteM.AcAccountDepartmentID
                drM("AcAccountJobID") = paramMyAcCusCreditNoteM.AcAccountJobID
                drM("AccountNoDiscount") = paramMyAcCusCreditNoteM.AccountNoDiscount
                drM("AccountNoTax") = paramMyAcCusCreditNoteM.AccountNoTax
                drM("IsRoundCent") = paramMyAcCusCreditNoteM.IsRoundCent
                drM("ExportDeclarationNumber") = paramMyAcCusCreditNoteM.ExportDeclarationNumber
                drM("IsEnableSVT") = paramMyAcCusCreditNoteM.IsEnableSVT
                drM("IsEnableSLT") = paramMyAcCusCreditNoteM.IsEnableSLT
                drM("SSTExemptionCertNumber") = paramMyAcCusCreditNoteM.SSTExemptionCertNumber
                drM("AcShippingMethodID") = paramMyAcCusCreditNoteM.AcShippingMethodID
                ' The e-invoice flag and the Open flow come from DoCalculate; the status IDs are
                ' empty strings.
                drM("IsEnableEInvoiceMYS") = paramMyAcCusCreditNoteM.IsEnableEInvoiceMYS
                drM("AcEInvoiceDocumentFlowID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentFlowID
                drM("AcEInvoiceDocumentStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentStatusID
                drM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID
                ' Each nullable date that DoCalculate left as Nothing is written as DBNull.Value,
                ' so the column is stored as NULL. DoCalculate sets every date handled this way to
                ' Nothing for a new import, so all of them end up NULL.
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    drM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    drM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    drM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    drM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    drM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    drM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    drM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    drM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    drM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    drM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    drM("EInvoiceEligibleCancelDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo
                End If
                drM("IsConsolidatedEInvoice") = paramMyAcCusCreditNoteM.IsConsolidatedEInvoice
                drM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated
                drM("EInvoiceRegName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegName_Supplier
                ' The buyer name comes from the grouped sheet row, whatever the cell held, DBNull
                ' included. The CASH customer's name that DoCalculate set on the model is not
                ' stored.
                drM("EInvoiceRegName_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegName_Buyer")
                drM("EInvoiceRegTIN_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Supplier
                drM("EInvoiceRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Supplier
                drM("EInvoiceSupplierIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceSupplierIsMalaysian
                drM("EInvoiceSupplierRegType") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegType
                drM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                drM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                drM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN
                drM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                ' The supplier SST and tourism tax numbers hold NA when the company settings leave
                ' them blank.
                drM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier
                drM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                drM("EInvoiceRegEmail_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Supplier
                drM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                drM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                drM("EInvoiceRegTIN_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegTIN_Buyer")
                drM("EInvoiceRegNumber_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegNumber_Buyer")
                ' Unlike the buyer fields around it, IsMalaysian and the four typed registration
                ' numbers come from the CASH customer record, so they describe that record rather
                ' than the sheet's buyer.
                drM("EInvoiceBuyerIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceBuyerIsMalaysian
                drM("EInvoiceBuyerRegType") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceBuyerRegType")
                drM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                drM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                drM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN
                drM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY
                drM("EInvoiceRegSSTNumber_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegSSTNumber_Buyer")
                drM("EInvoiceRegEmail_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegEmail_Buyer")
                ' The supplier address comes from the company settings through the model.
                drM("EInvoiceAddressLine0_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Supplier
                drM("EInvoiceAddressLine1_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Supplier
                drM("EInvoiceAddressLine2_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Supplier
                drM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier
                drM("EInvoiceAddressCityName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Supplier
                drM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier
                drM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier
                ' All buyer address parts, state and country come from the sheet's first row for
                ' this document.
                drM("EInvoiceAddressLine0_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine0_Buyer")
                drM("EInvoiceAddressLine1_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine1_Buyer")
                drM("EInvoiceAddressLine2_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine2_Buyer")
                drM("EInvoiceAddressPostalZone_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressPostalZone_Buyer")
                drM("EInvoiceAddressCityName_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressCityName_Buyer")
                drM("AcEInvoiceAddressStateID_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Buyer")
                drM("AcEInvoiceAddressCountryID_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Buyer")
                drM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier
                drM("EInvoiceRegContactNumber_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegContactNumber_Buyer")
                ' The version, document type and document number are the values DoCalculate set:
                ' the client's version, the fixed type and the credit note number.
                drM("EInvoiceVersion") = paramMyAcCusCreditNoteM.EInvoiceVersion
                drM("AcEInvoiceDocumentTypeID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentTypeID
                drM("EInvoiceDocumentNumber") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber
                drM("EInvoiceValidationUUID_Original") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID_Original
                drM("EInvoiceCancelReason") = paramMyAcCusCreditNoteM.EInvoiceCancelReason
                ' The e-invoice date is the sheet date, and the date-time adds the time of day at
                ' which the document was built.
                drM("EInvoiceDate") = paramMyAcCusCreditNoteM.EInvoiceDate
                drM("EInvoiceDateTime") = paramMyAcCusCreditNoteM.EInvoiceDateTime
                drM("EInvoiceIssuerDigitalSignature") = paramMyAcCusCreditNoteM.EInvoiceIssuerDigitalSignature
                drM("AcEInvoiceCurrencyID") = paramMyAcCusCreditNoteM.AcEInvoiceCurrencyID
                drM("EInvoiceCurrencyRate") = paramMyAcCusCreditNoteM.EInvoiceCurrencyRate
                drM("AcEInvoiceBillingFrequencyID") = paramMyAcCusCreditNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    drM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    drM("EInvoiceBillingPeriodStartDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    drM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    drM("EInvoiceBillingPeriodEndDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate
                End If
                ' The document tax type and the per-type totals are the fixed code and the zeros
                ' from DoCalculate.
                drM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                drM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                drM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                drM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                drM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' The e-invoice totals are the line-sum figures from DoCalculate, for example 28
                ' excluding tax and 30.80 including tax.
                drM("EInvoiceTotalExcludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalExcludingTax
                drM("EInvoiceTotalIncludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalIncludingTax
                drM("EInvoiceTotalNetAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalNetAmount
                drM("EInvoiceTotalDiscountValue") = paramMyAcCusCreditNoteM.EInvoiceTotalDiscountValue
                drM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount
                drM("EInvoiceTotalTaxAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalTaxAmount
                drM("EInvoiceTotalPayableAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalPayableAmount
                drM("EInvoiceRoundingAmount") = paramMyAcCusCreditNoteM.EInvoiceRoundingAmount
                drM("AcEInvoicePaymentModeID") = paramMyAcCusCreditNoteM.AcEInvoicePaymentModeID
                drM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber
                drM("EInvoicePaymentTerms") = paramMyAcCusCreditNoteM.EInvoicePaymentTerms
                ' The prepayment amount is 0, and its two dates go through the NULL mapping below.
                drM("EInvoicePrePaymentAmount") = paramMyAcCusCreditNoteM.EInvoicePrePaymentAmount
                If paramMyAcCusCreditNoteM.EInvoicePrePaymentDate Is Nothing Then
                    drM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    drM("EInvoicePrePaymentDate") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    drM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    drM("EInvoicePrePaymentDateTime") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime
                End If
                drM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber
                drM("EInvoiceBillReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceBillReferenceNumber
                ' The flags say no separate shipping recipient, with billing the same as shipping,
                ' so the recipient columns that follow receive empty strings.
                drM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable
                drM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping
                drM("EInvoiceShippingRecipientName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientName
                drM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0
                drM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1
                drM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2
                drM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                drM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName
                drM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                drM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                drM("EInvoiceShippingRecipientTIN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientTIN
                drM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber
                drM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                drM("EInvoiceShippingRecipientRegType") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegType
                drM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                drM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                drM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                drM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber
                drM("EInvoiceIncoterms") = paramMyAcCusCreditNoteM.EInvoiceIncoterms
                drM("EInvoiceFreeTradeAgreement") = paramMyAcCusCreditNoteM.EInvoiceFreeTradeAgreement
                drM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                drM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                drM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount
                drM("EInvoiceAdditionalFeeAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalFeeAmount
                drM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled
                drM("EInvoiceOtherChargesAmount") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesAmount
                drM("EInvoiceOtherChargesReason") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesReason
                ' The submission and validation IDs are empty strings, not NULL.
                drM("EInvoiceSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionUUID
                drM("EInvoiceValidationUUID") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID
                If paramMyAcCusCreditNoteM.EInvoiceValidationDateTime Is Nothing Then
                    drM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    drM("EInvoiceValidationDateTime") = paramMyAcCusCreditNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusCreditNoteM.EInvoiceValidationDate Is Nothing Then
                    drM("EInvoiceValidationDate") = DBNull.Value
                Else
                    drM("EInvoiceValidationDate") = paramMyAcCusCreditNoteM.EInvoiceValidationDate
                End If
                ' The validation link and the rejection fields are empty, and the rejected flag is
                ' N.
                drM("EInvoiceValidationLink") = paramMyAcCusCreditNoteM.EInvoiceValidationLink
                drM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID
                drM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                drM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                drM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                drM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                drM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    drM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    drM("EInvoiceSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate
                End If
                drM("EInvoiceSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBy
                drM("EInvoiceSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    drM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    drM("EInvoiceSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate
                End If
                drM("EInvoiceSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBy
                drM("EInvoiceSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBody
                ' The response error flag is N, with empty code and message fields.
                drM("EInvoiceSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseIsError
                drM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode
                drM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                drM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                drM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    drM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate
                End If
                drM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy
                drM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    drM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate
                End If
                drM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy
                drM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody
                drM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError
                drM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                drM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                drM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                drM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                drM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                ' The output document count is 0 for a document that has not been submitted.
                drM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                drM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                drM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                drM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                drM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                drM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                drM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                ' The output totals are 0 until a submission result exists.
                drM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                drM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                drM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                drM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    drM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    drM("EInvoiceCancelRequestDate") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate
                End If
                drM("EInvoiceCancelRequestBy") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBy
                drM("EInvoiceCancelRequestBody") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    drM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    drM("EInvoiceCancelResponseDate") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate
                End If
                drM("EInvoiceCancelResponseBy") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBy
                drM("EInvoiceCancelResponseBody") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBody
                drM("EInvoiceCancelResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseIsError
                drM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                drM("EInvoiceCancelResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorCode
                drM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage
                drM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget
                drM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails
                ' The process stamp is 0, and the process name and user are empty.
                drM("EInvoiceProcessStamp") = paramMyAcCusCreditNoteM.EInvoiceProcessStamp
                drM("EInvoiceProcessName") = paramMyAcCusCreditNoteM.EInvoiceProcessName
                drM("EInvoiceProcessBy") = paramMyAcCusCreditNoteM.EInvoiceProcessBy
                If paramMyAcCusCreditNoteM.EInvoiceProcessStartDate Is Nothing Then
                    drM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    drM("EInvoiceProcessStartDate") = paramMyAcCusCreditNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceProcessEndDate Is Nothing Then
                    drM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    drM("EInvoiceProcessEndDate") = paramMyAcCusCreditNoteM.EInvoiceProcessEndDate
                End If
                ' The log, self-service URL and match fields are all empty strings from
                ' DoCalculate.
                drM("EInvoiceProcessLog") = paramMyAcCusCreditNoteM.EInvoiceProcessLog
                drM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl
                drM("EInvoiceMatchType") = paramMyAcCusCreditNoteM.EInvoiceMatchType
                drM("EInvoiceMatchDocumentNo") = paramMyAcCusCreditNoteM.EInvoiceMatchDocumentNo
                drM("EInvoiceMatchReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceMatchReferenceNumber

                ' Adding the row puts it in the Added state, which is what makes Update issue an
                ' INSERT for it.
                dtM.Rows.Add(drM)

                ' One row per model line, in ItemNo order.
                For Each rowAcCusCreditNoteD As AcCusCreditNoteD In paramMyAcCusCreditNoteD
                    Dim drD As DataRow = dtD.NewRow

                    ' The line key is the GUID text from DoCalculate, and the parent key ties the
                    ' line to the header inserted before it.
                    drD("AcCusCreditNoteDID") = rowAcCusCreditNoteD.AcCusCreditNoteDID
                    drD("AcCusCreditNoteMID") = rowAcCusCreditNoteD.AcCusCreditNoteMID
                    ' ItemNo and ItemDisplaySeq both count from 1 in sheet order.
                    drD("ItemNo") = rowAcCusCreditNoteD.ItemNo
                    drD("ItemDisplaySeq") = rowAcCusCreditNoteD.ItemDisplaySeq
                    drD("AcCompanyID") = rowAcCusCreditNoteD.AcCompanyID

                    drD("AcStockID") = rowAcCusCreditNoteD.AcStockID
                    drD("AcStockUOMID") = rowAcCusCreditNoteD.AcStockUOMID
                    ' Price, quantity and gross are stored as computed, so the gross is the
                    ' unrounded product.
                    drD("ItemUnitPrice") = rowAcCusCreditNoteD.ItemUnitPrice
                    drD("ItemQuantity") = rowAcCusCreditNoteD.ItemQuantity
                    drD("ItemGrossTotal") = rowAcCusCreditNoteD.ItemGrossTotal

                    ' A string field that is Nothing goes in as DBNull.Value. DoCalculate gives
                    ' each of the string fields mapped this way a value or an empty string, so
                    ' imported lines store text, empty where blank.
                    drD("ItemDiscountType") = If(rowAcCusCreditNoteD.ItemDiscountType Is Nothing, DBNull.Value, rowAcCusCreditNoteD.ItemDiscountType)
                    drD("ItemDiscountAmount") = rowAcCusCreditNoteD.ItemDiscountAmount
                    drD("ItemTotalPrice") = rowAcCusCreditNoteD.ItemTotalPrice
                    drD("ItemCurrencyRate") = rowAcCusCreditNoteD.ItemCurrencyRate
                    drD("ItemLocalGrossTotal") = rowAcCusCreditNoteD.ItemLocalGrossTotal
                    drD("ItemLocalDiscountAmount") = rowAcCusCreditNoteD.ItemLocalDiscountAmount
                    drD("ItemLocalTotalPrice") = rowAcCusCreditNoteD.ItemLocalTotalPrice
                    drD("ItemRemark1") = If(rowAcCusCreditNoteD.ItemRemark1 Is Nothing, DBNull.Value, rowAcCusCreditNoteD.ItemRemark1)
                    drD("ItemRemark2") = If(rowAcCusCreditNoteD.ItemRemark2 Is Nothing, DBNull.Value, rowAcCusCreditNoteD.ItemRemark2)

                    ' MatchIsActive is always N and MatchItemNo is 0 for imported lines.
                    drD("MatchIsActive") = rowAcCusCreditNoteD.MatchIsActive
                    drD("MatchType") = If(rowAcCusCreditNoteD.MatchType Is Nothing, DBNull.Value, rowAcCusCreditNoteD.MatchType)
                    drD("MatchDocumentNo") = If(rowAcCusCreditNoteD.MatchDocumentNo Is Nothing, DBNull.Value, rowAcCusCreditNoteD.MatchDocumentNo)
                    drD("MatchItemNo") = rowAcCusCreditNoteD.MatchItemNo

                    drD("CreateBy") = If(rowAcCusCreditNoteD.CreateBy Is Nothing, DBNull.Value, rowAcCusCreditNoteD.CreateBy)
                    drD("CreateDate") = If(rowAcCusCreditNoteD.CreateDate Is Nothing, DBNull.Value, rowAcCusCreditNoteD.CreateDate)
                    drD("EditBy") = If(rowAcCusCreditNoteD.EditBy Is Nothing, DBNull.Value, rowAcCusCreditNoteD.EditBy)
                    drD("EditDate") = If(rowAcCusCreditNoteD.EditDate Is Nothing, DBNull.Value, rowAcCusCreditNoteD.EditDate)
                    drD("Stamp") = rowAcCusCreditNoteD.Stamp
                    ' AcTaxID is the trimmed sheet TaxType, or an empty string for untaxed lines.
                    drD("AcTaxID") = If(rowAcCusCreditNoteD.AcTaxID Is Nothing, DBNull.Value, rowAcCusCreditNoteD.AcTaxID)
                    drD("ItemIsGSTInclusive") = rowAcCusCreditNoteD.ItemIsGSTInclusive
                    drD("ItemIsCapitalGoods") = rowAcCusCreditNoteD.ItemIsCapitalGoods
                    ' The percent is the AcTax percent, or 0 when the line has no TaxType.
                    drD("ItemGSTPercent") = rowAcCusCreditNoteD.ItemGSTPercent
                    drD("ItemUnitPriceInput") = rowAcCusCreditNoteD.ItemUnitPriceInput
                    drD("ItemUnitPriceWithGST") = rowAcCusCreditNoteD.ItemUnitPriceWithGST
                    drD("ItemUnitPriceWithoutGST") = rowAcCusCreditNoteD.ItemUnitPriceWithoutGST
                    ' The WithGST gross and discount are computed from the percent, while the
                    ' WithGST total comes from the sheet's tax amount.
                    drD("ItemGrossTotalWithGST") = rowAcCusCreditNoteD.ItemGrossTotalWithGST
                    drD("ItemGrossTotalWithoutGST") = rowAcCusCreditNoteD.ItemGrossTotalWithoutGST
                    drD("ItemDiscountAmountWithGST") = rowAcCusCreditNoteD.ItemDiscountAmountWithGST
                    drD("ItemDiscountAmountWithoutGST") = rowAcCusCreditNoteD.ItemDiscountAmountWithoutGST
                    ' The totals with and without tax differ by exactly the sheet's ItemTaxAmount.
                    drD("ItemTotalPriceWithGST") = rowAcCusCreditNoteD.ItemTotalPriceWithGST
                    drD("ItemTotalPriceWithoutGST") = rowAcCusCreditNoteD.ItemTotalPriceWithoutGST
                    drD("ItemGSTAmount") = rowAcCusCreditNoteD.ItemGSTAmount
                    drD("ItemLocalGSTAmount") = rowAcCusCreditNoteD.ItemLocalGSTAmount
                    drD("ItemLocalGrossTotalWithGST") = rowAcCusCreditNoteD.ItemLocalGrossTotalWithGST
                    drD("ItemLocalGrossTotalWithoutGST") = rowAcCusCreditNoteD.ItemLocalGrossTotalWithoutGST
                    drD("ItemLocalDiscountAmountWithGST") = rowAcCusCreditNoteD.ItemLocalDiscountAmountWithGST
                    drD("ItemLocalDiscountAmountWithoutGST") = rowAcCusCreditNoteD.ItemLocalDiscountAmountWithoutGST
                    drD("ItemLocalTotalPriceWithGST") = rowAcCusCreditNoteD.ItemLocalTotalPriceWithGST
                    drD("ItemLocalTotalPriceWithoutGST") = rowAcCusCreditNoteD.ItemLocalTotalPriceWithoutGST

                    ' The line accounts, department and job come from the company settings through
                    ' the model.
                    drD("AccountNoItem") = rowAcCusCreditNoteD.AccountNoItem
                    drD("AccountNoGST") = rowAcCusCreditNoteD.AccountNoGST
                    drD("AcAccountDepartmentID") = rowAcCusCreditNoteD.AcAccountDepartmentID
                    drD("AcAccountJobID") = rowAcCusCreditNoteD.AcAccountJobID
                    drD("AcTariffID") = If(rowAcCusCreditNoteD.AcTariffID Is Nothing, DBNull.Value, rowAcCusCreditNoteD.AcTariffID)
                    drD("StockBarcode") = If(rowAcCusCreditNoteD.StockBarcode Is Nothing, DBNull.Value, rowAcCusCreditNoteD.StockBarcode)
                    drD("ItemRemark3") = If(rowAcCusCreditNoteD.ItemRemark3 Is Nothing, DBNull.Value, rowAcCusCreditNoteD.ItemRemark3)
                    drD("AcEInvoiceItemClassificationID") = If(rowAcCusCreditNoteD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, rowAcCusCreditNoteD.AcEInvoiceItemClassificationID)
                    ' Assigned without the Nothing check, which holds because DoCalculate derives
                    ' it from ItemRemark1, a ToString result that is never Nothing.
                    drD("EInvoiceItemDescription") = rowAcCusCreditNoteD.EInvoiceItemDescription
                    drD("EInvoiceItemUnitPrice") = rowAcCusCreditNoteD.EInvoiceItemUnitPrice
                    ' The tax type is the padded two-digit code that passed the AcTax comparison.
                    drD("AcEInvoiceItemTaxTypeID") = rowAcCusCreditNoteD.AcEInvoiceItemTaxTypeID
                    drD("EInvoiceItemTaxRate") = rowAcCusCreditNoteD.EInvoiceItemTaxRate
                    drD("EInvoiceItemTaxAmount") = rowAcCusCreditNoteD.EInvoiceItemTaxAmount
                    drD("EInvoiceItemTaxExemptionDetails") = If(rowAcCusCreditNoteD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, rowAcCusCreditNoteD.EInvoiceItemTaxExemptionDetails)
                    ' The exempted amount is 0 and the exemption details are empty for every line.
                    drD("EInvoiceItemAmountExemptedFromTax") = rowAcCusCreditNoteD.EInvoiceItemAmountExemptedFromTax
                    drD("EInvoiceItemSubTotal") = rowAcCusCreditNoteD.EInvoiceItemSubTotal
                    drD("EInvoiceItemTotalExcludingTax") = rowAcCusCreditNoteD.EInvoiceItemTotalExcludingTax
                    ' The e-invoice quantity equals ItemQuantity, and the measurement is empty
                    ' because the UOM is.
                    drD("EInvoiceItemQuantity") = rowAcCusCreditNoteD.EInvoiceItemQuantity
                    drD("EInvoiceItemMeasurement") = If(rowAcCusCreditNoteD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, rowAcCusCreditNoteD.EInvoiceItemMeasurement)
                    drD("EInvoiceItemDiscountRate") = rowAcCusCreditNoteD.EInvoiceItemDiscountRate
                    drD("EInvoiceItemDiscountAmount") = rowAcCusCreditNoteD.EInvoiceItemDiscountAmount
                    drD("EInvoiceItemFeeChargeRate") = rowAcCusCreditNoteD.EInvoiceItemFeeChargeRate
                    drD("EInvoiceItemFeeChargeAmount") = rowAcCusCreditNoteD.EInvoiceItemFeeChargeAmount
                    drD("EInvoiceItemProductTariffCode") = If(rowAcCusCreditNoteD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, rowAcCusCreditNoteD.EInvoiceItemProductTariffCode)
                    drD("AcEInvoiceItemOriginCountryID") = If(rowAcCusCreditNoteD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, rowAcCusCreditNoteD.AcEInvoiceItemOriginCountryID)

                    ' Each line row is added in the Added state and inserted by the second Update.
                    dtD.Rows.Add(drD)
                Next

                ' The header is inserted before its lines, in one transaction. If the line insert
                ' fails, the header insert is rolled back. The caller then throws and the run
                ' stops.
                fMyDB.Open()
                Using myTransaction As SqlClient.SqlTransaction = fMyDB.BeginTransaction()
                    ' Both select commands get the transaction, so the builders' insert commands
                    ' run inside it. SqlClient rejects a command that has no transaction on a
                    ' connection with a pending local transaction.
                    daM.SelectCommand.Transaction = myTransaction
                    daD.SelectCommand.Transaction = myTransaction
                    daM.Update(dtM)
                    daD.Update(dtD)
                    myTransaction.Commit()
                End Using
            End Using

            ' True only after Commit has returned, so DoSyncData posts only committed documents.
            isPass = True

        Catch ex As Exception
            ' Only the message is kept, and DoSyncData throws it as a new exception.
            paramError = ex.Message()
            isPass = False
        End Try

        Return isPass
    End Function

    ''' <summary>
    ''' Runs the stored procedure pfPostCusCreditNoteEInvoice for one credit note number on a new
    ''' connection. It returns True when the call completes without an exception; the procedure's
    ''' results and any rows it returns are not read. On failure the message goes to paramError, and
    ''' DoSyncData throws it, ending the run.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramError As String) As Boolean
        Dim isPass As Boolean = False

        Try
            ' A separate connection, so the posting runs after and apart from the save's committed
            ' transaction.
            Using fMyDB As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                fMyDB.Open()

                ' The number is passed as a parameter rather than joined into the SQL text.
                Dim sSQL As String = "EXEC pfPostCusCreditNoteEInvoice @AcCusCreditNoteMID"

                Dim cmd As New SqlClient.SqlCommand(sSQL, fMyDB)
                cmd.CommandType = CommandType.Text
                ' 600 seconds, far above the 30-second SqlCommand default, so a slow posting is
                ' not cut off early.
                cmd.CommandTimeout = 600
                ' AddWithValue infers the parameter type from the .NET string, which makes it an
                ' nvarchar parameter.
                cmd.Parameters.AddWithValue("AcCusCreditNoteMID", paramMyAcCusCreditNoteM.AcCusCreditNoteMID)
                ' ExecuteNonQuery throws on any SQL error raised by the procedure, which the Catch
                ' turns into a False result.
                cmd.ExecuteNonQuery()

                fMyDB.Close()
            End Using

            ' Reached only if the procedure ran without an SQL exception.
            isPass = True

        Catch ex As Exception
            ' Only the message is returned; the credit note stays saved but not posted.
            paramError = ex.Message()
            isPass = False
        End Try

        Return isPass
    End Function

    ''' <summary>
    ''' Fills FExpectedColumnList with the 27 column names a sheet must contain: 13 document, line
    ''' and tax columns, and 14 buyer columns read only for the header. Every column that DoSyncData
    ''' projects with ToTable, and every column DoSaveToDatabase reads from the sheet row, is in
    ''' this list, so a file that passes IsValidExcelColumns cannot fail later on a missing column.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        Dim myFieldList As List(Of String) = FExpectedColumnList
        ' Cleared first, because the list is a field that lives across runs.
        myFieldList.Clear()
        myFieldList.Add("AcCusCreditNoteMID")
        myFieldList.Add("DocumentDate")
        myFieldList.Add("ItemRemark1")
        myFieldList.Add("ItemUnitPrice")
        myFieldList.Add("ItemQuantity")
        myFieldList.Add("ItemGrossTotal")
        myFieldList.Add("ItemDiscountAmount")
        myFieldList.Add("TaxType")
        myFieldList.Add("ItemTaxAmount")
        myFieldList.Add("ItemTotalPrice")
        myFieldList.Add("MatchDocumentNo")
        myFieldList.Add("AcEInvoiceItemClassificationID")
        myFieldList.Add("AcEInvoiceItemTaxTypeID")

        ' These buyer columns are read only from the first grouped row of each document in
        ' DoSaveToDatabase.
        myFieldList.Add("EInvoiceRegName_Buyer")
        myFieldList.Add("EInvoiceRegTIN_Buyer")
        myFieldList.Add("EInvoiceRegNumber_Buyer")
        myFieldList.Add("EInvoiceBuyerRegType")
        myFieldList.Add("EInvoiceRegSSTNumber_Buyer")
        myFieldList.Add("EInvoiceRegEmail_Buyer")
        myFieldList.Add("EInvoiceAddressLine0_Buyer")
        myFieldList.Add("EInvoiceAddressLine1_Buyer")
        myFieldList.Add("EInvoiceAddressLine2_Buyer")
        myFieldList.Add("EInvoiceAddressPostalZone_Buyer")
        myFieldList.Add("EInvoiceAddressCityName_Buyer")
        myFieldList.Add("AcEInvoiceAddressStateID_Buyer")
        myFieldList.Add("AcEInvoiceAddressCountryID_Buyer")
        myFieldList.Add("EInvoiceRegContactNumber_Buyer")
    End Sub

    ''' <summary>
    ''' Checks every name in FExpectedColumnList against the first table of the sheet and adds each
    ''' missing one to paramColumnsNotFound, in list order. It returns True only when none is
    ''' missing. For example, a sheet without TaxType and MatchDocumentNo returns False with those
    ''' two names. Extra sheet columns are allowed. Any exception, such as a DataSet with no tables,
    ''' also returns False.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim isPass As Boolean = False

        Try
            Dim ccExpectedColumn As Integer = 0

            ' Every name is checked, not only up to the first gap, so one pass reports all the
            ' missing columns together.
            For Each drData As String In FExpectedColumnList
                ' IndexOf falls back to a case-insensitive match, so a sheet header "taxtype"
                ' satisfies "TaxType".
                If (dsExcelImported.Tables(0).Columns.IndexOf(drData) < 0) Then
                    ccExpectedColumn += 1
                    paramColumnsNotFound.Add(drData)
                End If
            Next

            ' Any count above zero fails the file, and that count equals the number of names added
            ' to the list.
            If (ccExpectedColumn = 0) Then
                isPass = True
            Else
                isPass = False
            End If

        Catch ex As Exception
            ' paramColumnsNotFound keeps whatever it held when the exception occurred, so the
            ' caller may report some names or none.
            isPass = False
        End Try

        Return isPass
    End Function
End Class
