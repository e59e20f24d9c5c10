Imports System.IO
Imports ValbeRo.EldeNix.DynaMod.Models

''' <summary>
''' Import task for supplier credit notes read from spreadsheet files in ImportPath. Each file's
''' columns are checked and the rows are split into documents by AcSupCreditNoteMID. Each new
''' document is validated, saved as a header with lines, and posted. The file then goes to the
''' Processed or Error subfolder.
''' </summary>
Public Class SmartIntegrationTaskRun_BRAVATEC_IMPORT_SUP_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase


    ''' <summary>
    ''' Replaced at the start of each run. It is used by the company settings, the supplier object,
    ''' and the currency and tax lookups. Saving and posting open their own connections.
    ''' </summary>
    Dim myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Holds the names the sheet must contain. It is cleared and refilled at the start of each
    ''' DoSyncData call, so running the same task object several times never collects duplicate
    ''' names. IsValidExcelColumns reads it for every file of the run. Each of its 29 names is read
    ''' somewhere later: into the header table, into the line table, or into both.
    ''' </summary>
    Dim FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Set by DoCalculate, together with ErrorMsg, when a sheet value fails a check. DoSyncData
    ''' reads and clears both after each document.
    ''' </summary>
    Dim isHasError As Boolean = False
    ''' <summary>
    ''' Holds the text of the most recent failed check. It is either one of the fixed messages
    ''' DoCalculate writes, such as "Tax Type not found in DB, Import failed.", or the message of a
    ''' date or number conversion exception. DoSyncData writes it to the log and adds it to
    ''' SyncErrorLog with the document number in front, for example "CN001: Currency Code not found
    ''' in DB, Import failed."
    ''' </summary>
    Dim ErrorMsg As String = ""

    ''' <summary>
    ''' File-level outcome. It becomes True once any document in the current file fails a check and
    ''' is cleared after the file is moved.
    ''' </summary>
    Dim isMoveToError As Boolean = False
    ''' <summary>
    ''' Adds nothing of its own and passes the trigger method straight to the base class; the import
    ''' work of this task lives in the DoSyncData override below.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' The task identifier is set when the object is constructed, before any run starts. Per-run
    ''' state, such as the connection, the column list and the error flags, is set up inside
    ''' DoSyncData instead, so one instance can be run again and again.
    ''' </summary>
    Sub New()
        MyBase.AcIntegrationTaskMID = IntegrationTaskEnum.BRAVATEC_IMPORT_SUP_CREDIT_NOTE
    End Sub

    ''' <summary>
    ''' Processes every matching file in the import folder. A wrong column layout or a failed sheet
    ''' check moves that file to Error, and processing continues with the next file. A calculation,
    ''' save or posting exception ends the run.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base class's part of the sync runs first, and the folder scan starts only after it
        ' returns. This call is outside the Try further down, as are the column list, connection,
        ' settings and e-invoice client set-up that follow, so an exception from any of them is
        ' not handled by this method.
        MyBase.DoSyncData()

        ' State left over from a previous run is cleared, so it cannot send the first file to
        ' Error.
        isHasError = False
        ErrorMsg = ""

        isMoveToError = False

        Dim AcDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim ProductStartTime As DateTime
        Dim ProductEndTime As DateTime

        Dim i As Integer = 0

        Dim sSql As String = String.Empty
        Dim StartTime As DateTime
        Dim EndTime As DateTime

        ' Fills the list used by IsValidExcelColumns. It must run before the first file is
        ' checked.
        DoInit_ExpectedColumnList()

        ' The connection is built from the same connection string that DoSaveToDatabase and
        ' DoPostingTransaction use for their own connections, so lookups, saves and posting all
        ' reach the same database. It is created before the settings object because that object
        ' receives this instance.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' Settings are loaded once per run and shared by every document. Location, ledger accounts
        ' and the company's e-invoice identity all come from here.
        Dim mySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Created once and passed into DoCalculate for every document. DoCalculate reads only its
        ' EInvoiceVersion and copies it onto each header, so every document imported in one run
        ' carries the same version.
        Dim EInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' One Try covers the whole folder scan. Any exception below abandons the file loop at the
        ' point where it is raised, including the exceptions thrown on purpose for calculation,
        ' save and posting failures. Files after that point are not read or moved in this run.
        Try
            ' Run-level failure flag. It starts False and is only ever set to True inside the file
            ' loop, never back to False. A single bad file or document therefore makes the run end
            ' as Failed, even when every other file imports.
            Dim isSkip As Boolean = False

            Dim myIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ' Progress counters. FileCounter is the 1-based position of the current file, and
            ' TotalCounter is the number of files found. With "n0" formatting they appear as, for
            ' example, "[3/12 files]", and large counts get the current culture's group
            ' separators.
            Dim FileCounter As Integer = 0
            Dim TotalCounter As Integer = 0

            ' The folder is read once, so the file list and both subfolder paths are built from
            ' the same folder for the whole run.
            Dim sImportPath As String = ImportPath


            ' Passed to Directory.GetFiles as a search pattern, so the wildcards * and ? in it
            ' match file names there; a plain name without wildcards matches only that one file.
            Dim sFileFormat As String = FileFormatFileName

            ' Both folders live inside the import folder and are created only when first needed.
            Dim sImportPathError As String = System.IO.Path.Combine(sImportPath, "Error")
            Dim sImportPathProcessed As String = System.IO.Path.Combine(sImportPath, "Processed")

            ' Only files directly in the import folder that match FileFormatFileName are read, so
            ' files already moved to Error or Processed are not picked up again.
            Dim myFiles = System.IO.Directory.GetFiles(sImportPath, sFileFormat, System.IO.SearchOption.TopDirectoryOnly)
            ' Files are processed in the sorted order of their full path text.
            Array.Sort(myFiles)

            ' An empty folder gives 0. The loop then does not run, isSkip stays False, and the run
            ' ends in the Success branch below with nothing imported.
            TotalCounter = myFiles.Length


            ' One progress step per file; document progress appears only in the label.
            pbarMaster.Properties.Maximum = TotalCounter
            ' The bar is advanced before each file is read, so it reaches Maximum when the last
            ' file starts, not when that file finishes.
            pbarMaster.Position = 0

            ' Each pass handles one file, from reading it to moving it. isSkipFile and
            ' isMoveToError describe only this file and are False again when the next pass starts,
            ' while isSkip keeps its value across all files of the run.
            For Each sFile In myFiles
                ' Reset for each file, but the status set after the loop replaces it.
                Me.SyncStatus = SyncStatusEnum.Success
                ' Becomes True only when a document is skipped because its rows carry more than
                ' one DocumentDate. It decides, after the document loop, whether the file is
                ' deleted from the import folder once it has been copied to Processed.
                Dim isSkipFile As Boolean = False
                FileCounter += 1
                i += 1

                ' The label holds the full path returned by GetFiles, and the same text goes to
                ' the log. Every later log line can therefore be traced to the file being
                ' processed at that moment.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", sFile, FileCounter.ToString("n0"), TotalCounter.ToString("n0"))
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                ' DoEvents lets the form repaint and respond while the import runs on the UI
                ' thread.
                Application.DoEvents()

                ' Holds the column report for this file only. The report is logged in one DoAddLog
                ' call, while the same lines go to SyncErrorLog one at a time.
                Dim insertDetailBuilder = New System.Text.StringBuilder()
                Dim myExcelImport As New SmartExcelLib

                ' The sheet is read through SmartExcelLib before any check is made. If reading
                ' throws, the outer Catch ends the run, and this file stays in the import folder
                ' to be read again by the next run.
                myExcelImport.DoImportFile(sFile, True)

                Dim myDs As DataSet
                myDs = myExcelImport.DatasetForProcessing

                ' A new list for each file, so one file's missing columns never appear in the next
                ' file's report.
                Dim myErrorCols As New List(Of String)

                ' Only the first table returned by SmartExcelLib is checked and imported.
                If IsValidExcelColumns(myDs, myErrorCols) = False Then
                    insertDetailBuilder.AppendLine()
                    ' The logged report is a blank line, then "Invalid File Format: <path>", a
                    ' line break and "Columns must exists for:", then one missing column name per
                    ' line, in the order of FExpectedColumnList.
                    insertDetailBuilder.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sFile, vbCrLf))
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sFile, vbCrLf))

                    For Each sColName In myErrorCols
                        insertDetailBuilder.AppendLine(String.Format("{0}", sColName))
                        SyncErrorLog.AppendLine(String.Format("{0}", sColName))
                    Next

                    ' Written after the loop so that the whole report appears as one log entry
                    ' instead of one entry per column.
                    DoAddLog(insertDetailBuilder.ToString)

                    ' The Error folder is created on demand under the import folder.
                    If Directory.Exists(sImportPathError) = False Then
                        Directory.CreateDirectory(sImportPathError)
                    End If

                    Try
                        ' The file is copied and then deleted rather than moved with File.Move, so
                        ' that an existing file of the same name in Error is overwritten. If the
                        ' delete fails after the copy, the file exists in both places and the
                        ' failure appears only in SyncErrorLog.
                        File.Copy(sFile, Path.Combine(sImportPathError, Path.GetFileName(sFile)), True)
                        File.Delete(sFile)
                    Catch ex As Exception
                        ' A failed copy or delete is recorded here without stopping the run. The
                        ' file still counts as skipped, and the loop goes on to the next file.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", sImportPathError, ex.Message))
                    End Try

                    ' A file with missing columns is not processed for any document; processing
                    ' moves on to the next file.
                    isSkip = True
                    ' Continue For jumps past the document loop and past the move at the end of
                    ' this pass, so a file already sent to Error is not also copied to Processed
                    ' or to Error again.
                    Continue For
                End If

                ' One entry per distinct AcSupCreditNoteMID in the sheet; a single file can hold
                ' several credit notes, each spread over several rows. Field(Of String) returns
                ' Nothing for a DBNull cell, so rows without a number collapse into one Nothing
                ' key.
                Dim insKeysDocumentList As List(Of String) = (From row As DataRow In myDs.Tables(0).Rows
                                                              Select row.Field(Of String)("AcSupCreditNoteMID")).Distinct.ToList()

                ' tmpTotal counts distinct document numbers, not rows. For example, a sheet of 10
                ' rows holding 3 credit notes shows "[1/3 documents]" for the first note, because
                ' rows that share a number count once.
                Dim tmpCount As Integer = 0
                Dim tmpTotal As Integer = insKeysDocumentList.Count

                ' Each document number is handled on its own and ends in one of four ways: skipped
                ' as already existing, skipped for mixed dates, failed on a sheet check, or saved
                ' and posted. Only the mixed-date skip and the failed check change where the file
                ' goes afterwards.
                For Each insKeys In insKeysDocumentList

                    tmpCount += 1
                    ' The label shows the document number. For rows with an empty number the key
                    ' is Nothing, which String.Format prints as an empty string.
                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", insKeys, tmpCount.ToString("n0"), tmpTotal.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()


                    ' A document number reported as existing is logged and skipped. The file still
                    ' goes to Processed unless another document in it failed a check.
                    If SmartIntegrationLib.IsExists_AcSupCreditNoteMID(insKeys, Me.myDBConnection) = False Then
                        ' Reached only when the lookup reports the number as new. Nothing has been
                        ' filtered, validated or logged for this document before this point.
                        DoAddLog(String.Format("Creating New Document: {0}", insKeys))
                        Application.DoEvents()

                        ' The filter selects every row of this document number. The same command
                        ' is reused for the line rows below, so the header and lines come from the
                        ' same set of rows.
                        Dim myFilter As New DataView(myDs.Tables(0))
                        Dim myFilterCmd As SymeTra
                        ' The same command object builds the filter text twice: here for the
                        ' header rows, and later for the line rows. The document number is set
                        ' once as its parameter.
                        myFilterCmd = New SymeTra("[AcSupCreditNoteMID] = @DocumentNumber#s")
                        myFilterCmd.SetParameter("DocumentNumber", insKeys, True)
                        ' The generated text is a DataView filter expression evaluated against the
                        ' in-memory sheet rows, not a database query. Rows with other document
                        ' numbers are hidden from both tables built with it.
                        myFilter.RowFilter = myFilterCmd.GenerateScript(False)

                        ' Every column named here must be in FExpectedColumnList. ToTable throws
                        ' for a missing column, and the earlier column check is what guarantees
                        ' these exist.
                        Dim ColList As String() = {"AcSupCreditNoteMID",
                                                   "DocumentDate",
                                                   "TaxType",
                                                   "AcEInvoiceItemClassificationID",
                                                   "AcEInvoiceItemTaxTypeID",
                                                   "EInvoiceRegName_Supplier",
                                                   "EInvoiceRegTIN_Supplier",
                                                   "EInvoiceRegNumber_Supplier",
                                                   "EInvoiceSupplierRegType",
                                                   "EInvoiceRegSSTNumber_Supplier",
                                                   "EInvoiceRegEmail_Supplier",
                                                   "EInvoiceAddressLine0_Supplier",
                                                   "EInvoiceAddressLine1_Supplier",
                                                   "EInvoiceAddressLine2_Supplier",
                                                   "EInvoiceAddressPostalZone_Supplier",
                                                   "EInvoiceAddressCityName_Supplier",
                                                   "AcEInvoiceAddressStateID_Supplier",
                                                   "AcEInvoiceAddressCountryID_Supplier",
                                                   "EInvoiceRegContactNumber_Supplier",
                                                   "CurrencyCode",
                                                   "CurrencyRate",
                                                   "MatchDocumentNo"}

                        ' Passing False to ToTable keeps every filtered row, even exact
                        ' duplicates; rows are collapsed only by the grouping that follows. The
                        ' new table holds just the listed columns, in ColList order.
                        Dim myTable As DataTable = myFilter.ToTable(False, ColList)

                        ' Lines are grouped by document number and date, and the first
                        ' row of each group is kept. All lines of a consistent document collapse
                        ' into one group. The count goes above one only when lines of the same
                        ' document differ in DocumentDate.
                        Dim distinctTable As DataTable = myTable.AsEnumerable() _
                            .GroupBy(Function(row) New With {
                                Key .AcSupCreditNoteMID = row("AcSupCreditNoteMID"),
                                Key .DocumentDate = row("DocumentDate")
                            }) _
                            .Select(Function(grp) grp.First()) _
                            .CopyToDataTable()

                        ' Example: a document whose two lines carry different dates gives two
                        ' groups, so the whole document is skipped. TaxType is a line field.
                        ' CurrencyCode, CurrencyRate, MatchDocumentNo and the supplier columns are
                        ' not part of the key. If lines disagree on them, the first line's values
                        ' are used without a warning.
                        If distinctTable.Rows.Count > 1 Then
                            ' The dashed rules frame the skip message so it stands apart from the
                            ' per-document lines in the log.
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            ' The message speaks of a duplicate number. The case that actually
                            ' reaches it is a single number whose rows carry two or more different
                            ' DocumentDate cell values. Rows that differ only in other columns
                            ' never reach this branch.
                            DoAddLog(String.Format("Record skipped due to Duplicate AcSupCreditNoteMID within the Excel: {0}", insKeys))
                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                            Application.DoEvents()
                            ' isSkip is declared once per run, outside the file loop. Setting it
                            ' here affects the final status of the run; isSkipFile keeps only this
                            ' file in the import folder.
                            isSkip = True
                            isSkipFile = True
                            ' Continue For resumes the document loop. The other credit notes in
                            ' this file are still checked, saved and posted, even though this one
                            ' is left out.
                            Continue For
                        Else

                        ' At this point distinctTable holds exactly one row: more than one row
                        ' took the skip branch above, and CopyToDataTable throws on an empty
                        ' sequence. The loop body therefore runs once per document.
                        For Each currentRowSupCreditNoteM As DataRow In distinctTable.Rows
                            ' The raw cell text is kept only for the log. DoCalculate parses the
                            ' same cell with ParseExact, so a date that logs without trouble here
                            ' can still fail the document there.
                            Dim DocumentDate As String = currentRowSupCreditNoteM("DocumentDate").ToString

                            ' These fixed values are only logged here. DoCalculate sets the
                            ' supplier and term itself, so both places must change together to
                            ' keep the log accurate.
                            Dim AcSupplierID As String = "SUPPLIER"
                            Dim AcTermID As String = "CASH"
                            Dim DocumentReference As String = String.Empty
                            ' Reference and remark are always logged empty. DoCalculate likewise
                            ' stores an empty DocumentRemark on every imported header.
                            Dim DocumentRemark As String = String.Empty

                            DoAddLog(String.Format("Document Date: {0}", DocumentDate))
                            DoAddLog(String.Format("Supplier ID : {0}", AcSupplierID))
                            DoAddLog(String.Format("AcTerm ID : {0}", AcTermID))
                            DoAddLog(String.Format("Document Reference : {0}", DocumentReference))
                            DoAddLog(String.Format("Document Remark : {0}", DocumentRemark))
                            Application.DoEvents()

                            ' A second view over the same sheet table with the same filter text.
                            ' The lines passed to DoCalculate are therefore exactly the rows of
                            ' this document and no others.
                            Dim myFilterSupCreditNoteD As New DataView(myDs.Tables(0))
                            myFilterSupCreditNoteD.RowFilter = myFilterCmd.GenerateScript(False)

                            ' These names must also all be validated columns, or ToTable throws.
                            Dim ColListSupCreditNoteD As String() = {"ItemRemark1",
                                                                     "ItemQuantity",
                                                                     "ItemUnitPrice",
                                                                     "ItemDiscountAmount",
                                                                     "TaxType",
                                                                     "ItemTaxAmount",
                                                                     "AcEInvoiceItemClassificationID",
                                                                     "MatchDocumentNo",
                                                                     "AcEInvoiceItemTaxTypeID",
                                                                     "ItemGrossTotal",
                                                                     "ItemTotalPrice"}

                            ' There is one line-table row per sheet row of the document,
                            ' duplicates included, so two identical sheet rows become two credit
                            ' note lines.
                            Dim myTableSupCreditNoteD As DataTable = myFilterSupCreditNoteD.ToTable(False, ColListSupCreditNoteD)


                            ' Counts lines for the log only. DoCalculate numbers the saved lines
                            ' with its own counter, which also starts at 1 and follows the same
                            ' row order.
                            Dim ItemNo As Integer = 0

                            ' This loop only writes the lines to the log; DoCalculate reads the
                            ' same cells again. A non-numeric amount makes Convert.ToDecimal below
                            ' throw; its message is logged, and DoCalculate fails the document on
                            ' the same value.
                            For Each currentRowSupCreditNoteD As DataRow In myTableSupCreditNoteD.Rows
                                ItemNo += 1

                                ' Stock and unit of measure are never read from the sheet, so the
                                ' log always shows them empty.
                                Dim AcStockID As String = String.Empty
                                Dim AcStockUOMID As String = String.Empty
                                Dim ItemRemark1 As String = currentRowSupCreditNoteD("ItemRemark1").ToString()

                                Dim ItemQuantity As Decimal = 0
                                Dim ItemUnitPrice As Decimal = 0
                                Dim ItemDiscountAmount As Decimal = 0
                                ' Logged as the raw cell text. DoCalculate trims this value before
                                ' it stores it as the line's tax code.
                                Dim TaxType As String = currentRowSupCreditNoteD("TaxType").ToString()
                                Dim ItemTaxAmount As Decimal = 0
                                Dim AcEInvoiceItemClassificationID As String = currentRowSupCreditNoteD("AcEInvoiceItemClassificationID").ToString()

                                ' An empty cell counts as 0 and is not an error.
                                Try
                                If Not String.IsNullOrEmpty(currentRowSupCreditNoteD("ItemTaxAmount").ToString()) Then
                                    ' The four conversions share one Try and run in this order.
                                    ' When the tax cell fails, quantity, unit price and discount
                                    ' are therefore logged as 0 even if their own cells are valid.
                                    ' For a text cell, Convert.ToDecimal parses with the current
                                    ' culture.
                                    ItemTaxAmount = Convert.ToDecimal(currentRowSupCreditNoteD("ItemTaxAmount"))
                                End If

                                If Not String.IsNullOrEmpty(currentRowSupCreditNoteD("ItemQuantity").ToString()) Then
                                    ItemQuantity = Convert.ToDecimal(currentRowSupCreditNoteD("ItemQuantity"))
                                End If

                                If Not String.IsNullOrEmpty(currentRowSupCreditNoteD("ItemUnitPrice").ToString()) Then
                                    ItemUnitPrice = Convert.ToDecimal(currentRowSupCreditNoteD("ItemUnitPrice"))
                                End If

                                If Not String.IsNullOrEmpty(currentRowSupCreditNoteD("ItemDiscountAmount").ToString()) Then
                                    ItemDiscountAmount = Convert.ToDecimal(currentRowSupCreditNoteD("ItemDiscountAmount"))
                                End If
                                Catch exLog As Exception
                                    ' Only the exception message is logged. The line is still
                                    ' written to the log with whatever values converted before the
                                    ' failure.
                                    DoAddLog(exLog.Message)
                                End Try

                                DoAddLog(String.Format("   Item No: {0}", ItemNo.ToString))
                                DoAddLog(String.Format("   Stock ID: {0}", AcStockID))
                                DoAddLog(String.Format("   UOM ID: {0}", AcStockUOMID))
                                DoAddLog(String.Format("   Item Remark 1 : {0}", ItemRemark1))
                                ' The log shows quantity with no decimals, so 1.5 appears as 2;
                                ' the stored quantity keeps its fraction.
                                DoAddLog(String.Format("   Quantity : {0}", ItemQuantity.ToString("N0")))
                                ' N2 shows two decimal places with the culture's separators; for
                                ' example, 1234.5 shows as 1,234.50 under a culture that groups
                                ' with commas. The value DoCalculate reads from the cell is not
                                ' affected.
                                DoAddLog(String.Format("   Unit Price : {0}", ItemUnitPrice.ToString("N2")))
                                DoAddLog(String.Format("   Discount : {0}", ItemDiscountAmount.ToString("N2")))
                                DoAddLog(String.Format("   Tax : {0}", TaxType))
                                DoAddLog(String.Format("   TaxAmt : {0}", ItemTaxAmount.ToString("N2")))
                                DoAddLog(String.Format("   Classification : {0}", AcEInvoiceItemClassificationID))
                                Application.DoEvents()
                            Next

                            ' Fresh objects for each document. DoCalculate receives them ByRef and
                            ' replaces them with its own results only when it has built the whole
                            ' document.
                            Dim mySupCreditNoteM As New AcSupCreditNoteM
                            Dim mySupCreditNoteD As New List(Of AcSupCreditNoteD)

                            Dim isSuccess As Boolean = False
                            ' A new empty string for each document, so a later Throw never carries
                            ' a message left over from an earlier document.
                            Dim ErrorMessage = String.Empty
                            'Do Calculation
                            isSuccess = DoCalculate(distinctTable, myTableSupCreditNoteD, mySupCreditNoteM, mySupCreditNoteD, mySetting, EInvoiceApiClient, ErrorMessage)

                            ' This check has to come before the isSuccess test. A failed sheet
                            ' check inside DoCalculate leaves Success False and paramError empty.
                            ' Testing isSuccess first would throw an exception with an empty
                            ' message and end the whole run, instead of just sending this file to
                            ' the Error folder.
                            If Me.isHasError = True Then
                                DoAddLog("----------------------------------------------------------------------------------------------------")
                                DoAddLog(ErrorMsg)
                                ' SyncErrorLog gets one entry per failed document, in the form
                                ' "number: message", while the log shows the bare message between
                                ' dashed rules.
                                SyncErrorLog.AppendLine(String.Format("{0}: {1}", insKeys, ErrorMsg))
                                isSkip = True
                                DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                                ' Cleared so the next document starts clean, while isMoveToError
                                ' keeps the file-level result until the file is moved.
                                Me.isHasError = False
                                Me.ErrorMsg = ""

                                Me.isMoveToError = True
                                ' Exit For leaves only the loop over distinctTable. The outer loop
                                ' moves on to the next document number in the same file, so later
                                ' documents in it can still be saved and posted. The file as a
                                ' whole is still moved to the Error folder afterwards.
                                Exit For
                            End If

                            If isSuccess = False Then
                                ' Exceptions caught inside DoCalculate end up here, such as a
                                ' failed lookup query (a DocumentDate not in dd/MM/yyyy form or a
                                ' non-numeric amount took the isHasError path). This exception reaches the outer Catch of DoSyncData,
                                ' which stops the run. The remaining documents and files are not
                                ' processed, and this file stays in the import folder.
                                Throw New Exception(ErrorMessage)
                            End If

                            ' Reached only when DoCalculate returned True with no sheet error. The
                            ' header and every line have then been built, and each line passed its
                            ' tax-code and amount checks.
                            lblProgress.Text = String.Format("Saving document: {0}...", insKeys)
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            ' Filled only when the save fails; it then becomes the message of the
                            ' exception thrown below.
                            Dim SaveError As String = String.Empty
                            'Do Saving
                            If DoSaveToDatabase(mySupCreditNoteM, mySupCreditNoteD, SaveError, distinctTable) = False Then
                                ' A save failure takes the same path as a calculation failure. It
                                ' ends the run through the outer Catch and leaves the source file
                                ' where it is.
                                Throw New Exception(SaveError)
                            End If


                            ' Posting is tried only after a successful save. It uses the document
                            ' number that was just inserted as the header key.
                            lblProgress.Text = String.Format("Posting document: {0}...", insKeys)
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            ' Filled only when posting fails; the exception that ends the run then
                            ' carries it.
                            Dim PostingError As String = String.Empty
                            If DoPostingTransaction(mySupCreditNoteM, PostingError) = False Then
                                ' The document is saved before it is posted, so a posting failure
                                ' leaves the saved rows in the database while the run stops here.
                                Throw New Exception(PostingError)
                            End If
                        Next
                        End If
                    Else
                        ' The existence check comes before any filtering or calculation, so the
                        ' rows of an existing number are never validated. A file whose documents
                        ' all exist still goes to Processed.
                        DoAddLog(String.Format("Record skipped due to Document already exists: {0}", insKeys))
                        Application.DoEvents()
                        Continue For
                    End If
                Next


                ' isMoveToError is set when any document in this file failed a sheet check. The
                ' whole file then goes to Error, including documents in it that were saved and
                ' posted before or after the failing one.
                If Me.isMoveToError = True Then
                    If Directory.Exists(sImportPathError) = False Then
                        Directory.CreateDirectory(sImportPathError)
                    End If
                    Try
                        ' Same copy-then-delete as for a bad column layout: an existing file of
                        ' the same name in Error is replaced.
                        File.Copy(sFile, Path.Combine(sImportPathError, Path.GetFileName(sFile)), True)
                        File.Delete(sFile)
                    Catch ex As Exception
                        ' A failed move is recorded but changes nothing else. isSkip is already
                        ' True from the failing document, so the run ends as Failed either way.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", sImportPathError, ex.Message))
                    End Try
                    ' Cleared here because this is the only branch where the flag can be True.
                    Me.isMoveToError = False
                Else
                    ' Reached when no document in the file failed a sheet check. Each document was
                    ' then saved and posted, already existed, or was skipped for mixed dates.
                    If Directory.Exists(sImportPathProcessed) = False Then
                        Directory.CreateDirectory(sImportPathProcessed)
                    End If
                    Try
                        ' Overwriting with True replaces an earlier copy of the same name. A file
                        ' kept in the import folder because of a skipped document is copied to
                        ' Processed again each time a later run gets this far with it.
                        File.Copy(sFile, Path.Combine(sImportPathProcessed, Path.GetFileName(sFile)), True)
                        ' When a document in this file was skipped, the file is copied to
                        ' Processed but also left in the import folder, so the next run reads it
                        ' again.
                        If isSkipFile = False Then
                            File.Delete(sFile)
                        End If
                    Catch ex As Exception
                        ' A failed copy or delete here goes to DoAddLog and to SyncErrorLog, and
                        ' fails the run.
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", sImportPathProcessed, ex.Message))
                        Me.SyncStatus = SyncStatusEnum.Failed
                        isSkip = True
                        Application.DoEvents()
                    End Try
                End If
            Next

            ' A file with missing columns, a duplicate document, a document that failed a sheet
            ' check or a failed move to Processed makes the run Failed here.
            If isSkip = False Then
                ' Reached only when no file had missing columns, no document was skipped for mixed
                ' dates or failed a check, and no move to Processed failed. Documents skipped as
                ' already existing do not count against the run.
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                Me.SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                Me.SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Reached for any save, post or calculation failure, a file that cannot be read, or a
            ' missing import folder. The current file and all files after it are left untouched.
            lblProgress.Text = "Process completed with errors."
            Me.SyncStatus = SyncStatusEnum.Failed
            ' Unlike the sheet-check path, the raw exception message is logged here without the
            ' document number. SyncErrorLog shows only the ErrorMessage, SaveError or PostingError
            ' text, or the message of whatever exception reached this point.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub





    ''' <summary>
    ''' Builds the credit note header and lines from one document's rows and returns True on
    ''' success, with the results in the ByRef parameters. A failed sheet check sets isHasError and
    ''' ErrorMsg and returns False with paramError empty. Any exception returns False with its
    ''' message in paramError.
    ''' </summary>
    Private Function DoCalculate(ByVal paramSupCreditNoteM As DataTable,
                                 ByVal paramSupCreditNoteD As DataTable,
                                 ByRef paramAcSupCreditNoteM As AcSupCreditNoteM,
                                 ByRef paramAcSupCreditNoteD As List(Of AcSupCreditNoteD),
                                 ByVal paramCompanySetting As SmartCompanySystemSetting,
                                 ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                 ByRef paramError As String) As Boolean

        ' Becomes True only after the loop over header rows ends normally. It is copied into the
        ' return value at the end, a step the Exit Function paths skip.
        Dim Success As Boolean = False
        Dim mySetting As SmartCompanySystemSetting = paramCompanySetting
        Try
            ' Every header and line built in this call is stamped with this fixed user as both
            ' creator and editor.
            Dim CurrentUserID As String = "SMART"
            ' Taken once before the loop, so the header and all of its lines share the same create
            ' and edit time. The e-invoice time of day further down reads the clock again instead.
            Dim CurrentDateTime As DateTime = Now
            ' Each header row builds a whole document and reads every row of paramSupCreditNoteD
            ' as its lines; the line table is not filtered by the header row.
            For Each currentRowSupCreditNoteM As DataRow In paramSupCreditNoteM.Rows
                ' A local copy of the class's company ID under the same name. The header and every
                ' line below read this local.
                Dim AcCompanyID As String = Me.AcCompanyID
                ' ToString turns a DBNull cell into an empty string, so a blank number gives an
                ' empty ID rather than an exception.
                Dim AcSupCreditNoteMID As String = currentRowSupCreditNoteM("AcSupCreditNoteMID").ToString
                ' DocumentDate must be a two-digit day, two-digit month and four-digit year
                ' separated by slashes, parsed with the invariant culture. Any other text,
                ' including a value with a time part, throws FormatException. The Catch below
                ' fails the document, and the caller sends the file to Error.
                Dim DocumentDate As Date = Date.ParseExact(currentRowSupCreditNoteM("DocumentDate").ToString, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                ' The header location comes from company settings. Each line later copies the same
                ' setting, so all lines share the header's location.
                Dim AcLocationID As String = mySetting.AcLocationID
                Dim AcSupplierID As String = "SUPPLIER"
                Dim AcTermID As String = "CASH"
                ' The header reference comes from the first row of the document, while each line
                ' keeps its own MatchDocumentNo cell.
                Dim MatchDocumentNo As String = currentRowSupCreditNoteM("MatchDocumentNo").ToString
                Dim DocumentReference As String = String.Empty
                ' Taken as the raw cell text. The lookup below uses this same text, and the same
                ' text is stored as the header currency and as the e-invoice currency.
                Dim AcCurrencyID As String = currentRowSupCreditNoteM("CurrencyCode").ToString
                ' CurrencyRate is converted from the cell text by an implicit string-to-Decimal
                ' conversion. An empty or non-numeric rate throws, and the document fails through
                ' the Catch below.
                Dim CurrencyRate As Decimal = currentRowSupCreditNoteM("CurrencyRate").ToString
                ' The supplier's own credit note number is stored as the imported document number
                ' itself.
                Dim SupplierCreditNoteNumber As String = AcSupCreditNoteMID

                ' CurrencyCode is among the columns copied into the header table, so for tables
                ' built by DoSyncData this test always passes. What decides whether a lookup
                ' happens is the empty-cell test that follows.
                If currentRowSupCreditNoteM.Table.Columns.IndexOf("CurrencyCode") >= 0 Then
                    ' An empty CurrencyCode is not looked up and is saved as an empty currency ID.
                    ' A non-empty code must exist in AcCurrency.
                    If currentRowSupCreditNoteM("CurrencyCode").ToString <> String.Empty Then
                        Dim myTable As New DataTable
                        ' Only whether a row comes back matters. The returned AcCurrencyID is not
                        ' read, and the header keeps the sheet's text.
                        Dim SQL_Command As New SymeTra("SELECT AcCurrencyID FROM AcCurrency WHERE AcCurrencyID=@AcCurrencyID#s")
                        SQL_Command.SetParameter("AcCurrencyID", currentRowSupCreditNoteM("CurrencyCode").ToString, True)
                        Dim sSQL As String = SQL_Command.GenerateScript(False)
                        ' SqlDataAdapter.Fill opens the shared connection if it is closed and
                        ' closes it again afterwards, so no Open call is needed.
                        Using da As New SqlClient.SqlDataAdapter(sSQL, myConnection)
                            da.Fill(myTable)
                            Application.DoEvents()
                        End Using
                        ' Exit Function returns the implicit False, leaves paramError untouched,
                        ' and reports the failure only through isHasError and ErrorMsg.
                        If myTable.Rows.Count = 0 Then
                            isHasError = True
                            ErrorMsg = "Currency Code not found in DB, Import failed."
                            Exit Function
                        End If
                    End If
                End If


                ' Results are built into fresh objects and handed back only at the end. A failure
                ' part way through leaves the caller's objects as they were.
                Dim mySupCreditNoteM As New AcSupCreditNoteM
                ' Lines are collected here and summed into the header totals only after every line
                ' has passed its checks.
                Dim mySupCreditNoteDList As New List(Of AcSupCreditNoteD)

                ' A local alias of the client passed in; only its EInvoiceVersion is read while
                ' the header is built.
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient


                'Get AcSupplier Data
                Dim mySupplier As New AcSupplier(AcSupplierID, myConnection)

                ' The sheet's document number is used unchanged as the header key. The same value
                ' becomes each line's AcSupCreditNoteMID, the e-invoice document number and the
                ' posting parameter.
                mySupCreditNoteM.AcSupCreditNoteMID = AcSupCreditNoteMID
                ' Every imported credit note is booked to the fixed supplier ID "SUPPLIER";
                ' nothing in the sheet selects a supplier.
                mySupCreditNoteM.AcSupplierID = AcSupplierID
                mySupCreditNoteM.AcLocationID = AcLocationID
                ' ParseExact with a date-only format gives midnight, so DocumentDate,
                ' GSTDocumentDate and EInvoiceDate carry no time part.
                mySupCreditNoteM.DocumentDate = DocumentDate

                ' Set to "CASH" here. DoSaveToDatabase would also fall back to "CASH" for an empty
                ' term.
                mySupCreditNoteM.AcTermID = AcTermID

                mySupCreditNoteM.SupplierCreditNoteNumber = SupplierCreditNoteNumber

                ' These header totals are placeholders. The sums after the line loop overwrite
                ' each of them, and when a line check fails the whole object is discarded before
                ' that point.
                mySupCreditNoteM.DocumentItemGrossTotal = 0
                mySupCreditNoteM.DocumentItemDiscountTotal = 0
                mySupCreditNoteM.DocumentItemTaxTotal = 0
                mySupCreditNoteM.DocumentItemTotalPrice = 0

                ' No document-level discount is taken from the sheet. The type stays empty and the
                ' amount 0, and both are set the same way again after the line loop.
                mySupCreditNoteM.DocumentDiscountType = String.Empty
                mySupCreditNoteM.DocumentDiscountAmount = 0

                mySupCreditNoteM.DocumentNetAmount = 0
                mySupCreditNoteM.DocumentCentBalance = 0
                mySupCreditNoteM.DocumentFinalAmount = 0

                ' Currency and rate are stored exactly as read from the sheet; no rate is looked
                ' up from the database.
                mySupCreditNoteM.AcCurrencyID = AcCurrencyID
                mySupCreditNoteM.CurrencyRate = CurrencyRate

                ' Local totals also start at 0, and after the line loop they are replaced by sums
                ' of the lines' local amounts.
                mySupCreditNoteM.DocumentLocalItemTaxTotal = 0
                mySupCreditNoteM.DocumentLocalItemTotalPrice = 0
                mySupCreditNoteM.DocumentLocalDiscountAmount = 0
                mySupCreditNoteM.DocumentLocalNetAmount = 0
                mySupCreditNoteM.DocumentLocalCentBalance = 0
                mySupCreditNoteM.DocumentLocalFinalAmount = 0

                ' Applied and unapplied amounts stay 0 in the saved row.
                mySupCreditNoteM.DocumentItemAppliedAmount = 0
                mySupCreditNoteM.DocumentUnappliedAmount = 0

                ' The header reference is the first row's MatchDocumentNo. A document whose lines
                ' name different matched documents keeps only the first one here.
                mySupCreditNoteM.RefDocumentNo = MatchDocumentNo

                ' DocumentReference is always empty, so every imported header has an empty remark.
                mySupCreditNoteM.DocumentRemark = DocumentReference
                mySupCreditNoteM.ExtraRemark1 = String.Empty
                mySupCreditNoteM.ExtraRemark2 = String.Empty
                mySupCreditNoteM.ExtraRemark3 = String.Empty
                mySupCreditNoteM.ExtraRemark4 = String.Empty

                mySupCreditNoteM.DocumentNote = String.Empty
                ' A new record starts as not cancelled, with Stamp 0.
                mySupCreditNoteM.IsCancel = "N"

                mySupCreditNoteM.CreateBy = CurrentUserID
                mySupCreditNoteM.CreateDate = CurrentDateTime
                mySupCreditNoteM.EditBy = CurrentUserID
                mySupCreditNoteM.EditDate = CurrentDateTime
                mySupCreditNoteM.Stamp = 0

                ' No import declaration number is recorded for imported credit notes.
                mySupCreditNoteM.ImportDeclarationNumber = String.Empty

                mySupCreditNoteM.AcCompanyID = AcCompanyID

                ' GST is switched off on the header, yet the line tax percent from AcTax still
                ' drives the with-GST line values and their header sums below.
                mySupCreditNoteM.IsEnableGST = "N"

                ' All with-GST and without-GST totals, and the local gross and discount totals,
                ' start at 0. Sums of the lines replace them after the loop.
                mySupCreditNoteM.DocumentItemGrossTotalWithGST = 0
                mySupCreditNoteM.DocumentItemGrossTotalWithoutGST = 0
                mySupCreditNoteM.DocumentItemDiscountAmountWithGST = 0
                mySupCreditNoteM.DocumentItemDiscountAmountWithoutGST = 0
                mySupCreditNoteM.DocumentItemTotalPriceWithGST = 0
                mySupCreditNoteM.DocumentItemTotalPriceWithoutGST = 0

                mySupCreditNoteM.DocumentItemGSTAmount = 0
                mySupCreditNoteM.DocumentItemLocalGSTAmount = 0

                mySupCreditNoteM.DocumentLocalItemGrossTotal = 0
                mySupCreditNoteM.DocumentLocalItemGrossTotalWithGST = 0
                mySupCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
                mySupCreditNoteM.DocumentLocalItemDiscountTotalWithGST = 0
                mySupCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0

                ' Ledger accounts, department and job all come from company settings; nothing in
                ' the sheet selects them.
                mySupCreditNoteM.AccountNoTrade = mySetting.AccountNoTradeCreditorControl

                ' Department and job come from settings here and are copied again onto every line,
                ' so header and lines always agree.
                mySupCreditNoteM.AcAccountDepartmentID = mySetting.AcAccountDepartmentID
                mySupCreditNoteM.AcAccountJobID = mySetting.AcAccountJobID

                mySupCreditNoteM.AccountNoDiscount = mySetting.AccountNoSalesDiscount
                mySupCreditNoteM.AccountNoTax = mySetting.AccountNoSalesTax
                mySupCreditNoteM.DocumentItemGSTAdjustmentAmount = 0
                mySupCreditNoteM.DocumentItemLocalGSTAdjustmentAmount = 0
                mySupCreditNoteM.DocumentItemGSTSystemAmount = 0
                mySupCreditNoteM.DocumentItemLocalGSTSystemAmount = 0

                ' The document-discount tax code is the purchase standard rate from settings.
                ' Every discount-GST amount next to it is 0, because imported documents have no
                ' document discount.
                mySupCreditNoteM.AcTaxIDDocumentDiscount = mySetting.AcTaxIDPurchaseStandardRate
                mySupCreditNoteM.DocumentDiscountIsGSTInclusive = "Y"
                mySupCreditNoteM.DocumentDiscountGSTPercent = 0
                mySupCreditNoteM.DocumentDiscountGSTAmount = 0
                mySupCreditNoteM.DocumentLocalDiscountGSTAmount = 0
                mySupCreditNoteM.DocumentDiscountAmountWithGST = 0
                mySupCreditNoteM.DocumentDiscountAmountWithoutGST = 0
                mySupCreditNoteM.DocumentLocalDiscountAmountWithGST = 0
                mySupCreditNoteM.DocumentLocalDiscountAmountWithoutGST = 0

                mySupCreditNoteM.DocumentTotalGSTAmount = 0
                mySupCreditNoteM.DocumentTotalLocalGSTAmount = 0

                ' GSTDocumentDate repeats the document date, and deferred GST is always off.
                mySupCreditNoteM.AccountNoGSTForDiscount = mySetting.AccountNoGSTInputControl
                mySupCreditNoteM.IsDeferredGST = "N"
                mySupCreditNoteM.GSTDocumentDate = DocumentDate

                ' There is no exchange gain or loss on import. These stay 0 and are set to 0 again
                ' after the line loop.
                mySupCreditNoteM.DocumentItemCurrencyAppliedAmount = 0
                mySupCreditNoteM.DocumentUnappliedCurrencyAmount = 0
                mySupCreditNoteM.DocumentItemExchangeGainAmount = 0
                mySupCreditNoteM.DocumentItemExchangeLossAmount = 0
                mySupCreditNoteM.DocumentItemExchangeGainLossAmount = 0


                ' A fixed purchase group, "SYSTEM", is used for every imported document.
                mySupCreditNoteM.AcPurchaseGroupMID = "SYSTEM"
                mySupCreditNoteM.AccountNoTradeBadDebt = mySetting.AccountNoTradeCreditorBadDebtControl

                ' No SST exemption certificate is recorded. The SVT and SLT flags on the header
                ' are off even when a line's tax code maps to SLT or SVT.
                mySupCreditNoteM.SSTExemptionCertNumber = String.Empty
                mySupCreditNoteM.IsEnableSVT = "N"
                mySupCreditNoteM.IsEnableSLT = "N"

                ' Whether e-invoicing applies is decided for each document from its DocumentDate,
                ' not from the time of the run.
                If mySetting.IsEInvoiceMYSEffective(DocumentDate) Then
                    mySupCreditNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    mySupCreditNoteM.IsEnableEInvoiceMYS = "N"
                End If
                ' New documents start in the "Open" flow with no status. Submission, validation
                ' and cancellation fields are left empty or Nothing.
                mySupCreditNoteM.AcEInvoiceDocumentFlowID = "Open"
                ' Status and overall status are empty strings, not Nothing, so they are saved as
                ' empty text rather than NULL.
                mySupCreditNoteM.AcEInvoiceDocumentStatusID = String.Empty
                mySupCreditNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty

                ' These schedule dates are left as Nothing, which DoSaveToDatabase writes as
                ' DBNull, so the columns start out NULL.
                mySupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                mySupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                mySupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing

                mySupCreditNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                mySupCreditNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                mySupCreditNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                mySupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                mySupCreditNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                mySupCreditNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                mySupCreditNoteM.EInvoiceEligibleCancelDateTo = Nothing

                ' Imported documents are never marked as consolidated e-invoices.
                mySupCreditNoteM.IsConsolidatedEInvoice = "N"
                mySupCreditNoteM.EInvoiceDocumentNumber_Consolidated = Nothing
                ' Both party names start from the company's own registration. At save time the
                ' supplier name is taken from the sheet instead, so only the buyer name keeps this
                ' settings value in the database.
                mySupCreditNoteM.EInvoiceRegName_Supplier = mySetting.EInvoiceRegName
                mySupCreditNoteM.EInvoiceRegName_Buyer = mySetting.EInvoiceRegName
                mySupCreditNoteM.EInvoiceRegTIN_Supplier = mySetting.EInvoiceRegTIN
                mySupCreditNoteM.EInvoiceRegNumber_Supplier = mySetting.EInvoiceRegNumber
                ' On the supplier side, IsMalaysian, the NRIC, PASSPORT, BRN and ARMY numbers, the
                ' tourism tax number, the MSIC code and the business activity description reach
                ' the database from settings. The supplier fields that have sheet columns are
                ' replaced from the sheet when saving.
                mySupCreditNoteM.EInvoiceSupplierIsMalaysian = mySetting.EInvoiceIsMalaysian
                mySupCreditNoteM.EInvoiceSupplierRegType = mySetting.EInvoiceRegType
                mySupCreditNoteM.EInvoiceSupplierRegNumber_NRIC = mySetting.EInvoiceRegNumber_NRIC
                mySupCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT = mySetting.EInvoiceRegNumber_PASSPORT
                mySupCreditNoteM.EInvoiceSupplierRegNumber_BRN = mySetting.EInvoiceRegNumber_BRN
                mySupCreditNoteM.EInvoiceSupplierRegNumber_ARMY = mySetting.EInvoiceRegNumber_ARMY
                ' A blank SST number in settings becomes the literal "NA" rather than staying
                ' empty. The tourism tax number and the buyer SST number follow the same rule. The
                ' supplier SST column is replaced from the sheet when saving.
                If Not String.IsNullOrEmpty(mySetting.EInvoiceRegSSTNumber) Then
                    mySupCreditNoteM.EInvoiceRegSSTNumber_Supplier = mySetting.EInvoiceRegSSTNumber
                Else
                    mySupCreditNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(mySetting.EInvoiceRegTourismTaxRegNumber) Then
                    mySupCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = mySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    mySupCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                mySupCreditNoteM.EInvoiceRegEmail_Supplier = mySetting.EInvoiceRegEmail
                mySupCreditNoteM.AcEInvoiceSupplierMSICID_Supplier = mySetting.AcEInvoiceSupplierMSICID
                mySupCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier = mySetting.EInvoiceRegBusinessActivityDescription
                ' The buyer is the importing company itself. Every buyer field below repeats the
                ' company registration, contact and address from settings, and none of them is
                ' replaced at save time.
                mySupCreditNoteM.EInvoiceRegTIN_Buyer = mySetting.EInvoiceRegTIN
                mySupCreditNoteM.EInvoiceRegNumber_Buyer = mySetting.EInvoiceRegNumber
                mySupCreditNoteM.EInvoiceBuyerIsMalaysian = mySetting.EInvoiceIsMalaysian
                mySupCreditNoteM.EInvoiceBuyerRegType = mySetting.EInvoiceRegType
                mySupCreditNoteM.EInvoiceBuyerRegNumber_NRIC = mySetting.EInvoiceRegNumber_NRIC
                mySupCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT = mySetting.EInvoiceRegNumber_PASSPORT
                mySupCreditNoteM.EInvoiceBuyerRegNumber_BRN = mySetting.EInvoiceRegNumber_BRN
                mySupCreditNoteM.EInvoiceBuyerRegNumber_ARMY = mySetting.EInvoiceRegNumber_ARMY
                If Not String.IsNullOrEmpty(mySetting.EInvoiceRegSSTNumber) Then
                    mySupCreditNoteM.EInvoiceRegSSTNumber_Buyer = mySetting.EInvoiceRegSSTNumber
                Else
                    mySupCreditNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                mySupCreditNoteM.EInvoiceRegEmail_Buyer = mySetting.EInvoiceRegEmail
                ' The supplier address lines, postal zone, city, state and country set here from
                ' settings are all replaced by the sheet's supplier columns at save time.
                mySupCreditNoteM.EInvoiceAddressLine0_Supplier = mySetting.EInvoiceAddressLine0
                mySupCreditNoteM.EInvoiceAddressLine1_Supplier = mySetting.EInvoiceAddressLine1
                mySupCreditNoteM.EInvoiceAddressLine2_Supplier = mySetting.EInvoiceAddressLine2
                mySupCreditNoteM.EInvoiceAddressPostalZone_Supplier = mySetting.EInvoiceAddressPostalZone
                mySupCreditNoteM.EInvoiceAddressCityName_Supplier = mySetting.EInvoiceAddressCityName
                mySupCreditNoteM.AcEInvoiceAddressStateID_Supplier = mySetting.AcEInvoiceAddressStateID
                mySupCreditNoteM.AcEInvoiceAddressCountryID_Supplier = mySetting.AcEInvoiceAddressCountryID
                mySupCreditNoteM.EInvoiceAddressLine0_Buyer = mySetting.EInvoiceAddressLine0
                mySupCreditNoteM.EInvoiceAddressLine1_Buyer = mySetting.EInvoiceAddressLine1
                mySupCreditNoteM.EInvoiceAddressLine2_Buyer = mySetting.EInvoiceAddressLine2
                mySupCreditNoteM.EInvoiceAddressPostalZone_Buyer = mySetting.EInvoiceAddressPostalZone
                mySupCreditNoteM.EInvoiceAddressCityName_Buyer = mySetting.EInvoiceAddressCityName
                mySupCreditNoteM.AcEInvoiceAddressStateID_Buyer = mySetting.AcEInvoiceAddressStateID
                mySupCreditNoteM.AcEInvoiceAddressCountryID_Buyer = mySetting.AcEInvoiceAddressCountryID
                ' The contact number follows the same split: the supplier number is replaced from
                ' the sheet on save, and the buyer number keeps the settings value.
                mySupCreditNoteM.EInvoiceRegContactNumber_Supplier = mySetting.EInvoiceRegContactNumber
                mySupCreditNoteM.EInvoiceRegContactNumber_Buyer = mySetting.EInvoiceRegContactNumber
                ' The e-invoice version comes from the API client object created once per run, so
                ' every document in a run carries the same version.
                mySupCreditNoteM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                mySupCreditNoteM.AcEInvoiceDocumentTypeID = "12" 'Credit note
                ' The e-invoice document number is the imported credit note number itself.
                mySupCreditNoteM.EInvoiceDocumentNumber = mySupCreditNoteM.AcSupCreditNoteMID
                ' The original document's validation UUID is left empty even when MatchDocumentNo
                ' names a matched document; no lookup of that document happens here.
                mySupCreditNoteM.EInvoiceValidationUUID_Original = String.Empty
                mySupCreditNoteM.EInvoiceCancelReason = String.Empty
                ' The e-invoice date is the document date as parsed from the sheet, at midnight.
                mySupCreditNoteM.EInvoiceDate = DocumentDate

                ' The e-invoice timestamp combines the document's date with the current time of
                ' day. Example: a document dated the 5th, imported at 14:30:15 on a later day,
                ' gets the 5th at 14:30:15.
                mySupCreditNoteM.EInvoiceDateTime = New DateTime(DocumentDate.Year,
                                                                        DocumentDate.Month,
                                                                        DocumentDate.Day,
                                                                        Now.Hour,
                                                                        Now.Minute,
                                                                        Now.Second)
                ' No digital signature is produced while importing.
                mySupCreditNoteM.EInvoiceIssuerDigitalSignature = String.Empty

                ' The e-invoice currency and rate copy the document's own currency and rate.
                mySupCreditNoteM.AcEInvoiceCurrencyID = AcCurrencyID
                mySupCreditNoteM.EInvoiceCurrencyRate = CurrencyRate

                ' No billing frequency or billing period applies. The two period dates are Nothing
                ' and are saved as NULL.
                mySupCreditNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                mySupCreditNoteM.EInvoiceBillingPeriodStartDate = Nothing
                mySupCreditNoteM.EInvoiceBillingPeriodEndDate = Nothing

                ' The document-level e-invoice tax type is fixed at "06", whatever the line tax
                ' types are, and the per-tax-type amounts beside it stay 0.
                mySupCreditNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
                mySupCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                mySupCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0

                ' The fee and rounding amounts stay 0. The discount, tax, net, excluding,
                ' including and payable totals are recomputed from the lines after the loop.
                mySupCreditNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                mySupCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                mySupCreditNoteM.EInvoiceTotalExcludingTax = 0
                mySupCreditNoteM.EInvoiceTotalIncludingTax = 0
                mySupCreditNoteM.EInvoiceTotalNetAmount = 0
                mySupCreditNoteM.EInvoiceTotalDiscountValue = 0
                mySupCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
                mySupCreditNoteM.EInvoiceTotalTaxAmount = 0
                mySupCreditNoteM.EInvoiceTotalPayableAmount = 0
                mySupCreditNoteM.EInvoiceRoundingAmount = 0

                ' No payment mode, bank account, payment terms or prepayment is recorded. The
                ' Nothing dates among them are saved as NULL.
                mySupCreditNoteM.AcEInvoicePaymentModeID = String.Empty
                mySupCreditNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                mySupCreditNoteM.EInvoicePaymentTerms = String.Empty
                mySupCreditNoteM.EInvoicePrePaymentAmount = 0
                mySupCreditNoteM.EInvoicePrePaymentDate = Nothing
                mySupCreditNoteM.EInvoicePrePaymentDateTime = Nothing
                mySupCreditNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                mySupCreditNoteM.EInvoiceBillReferenceNumber = Nothing

                ' Shipping is marked not applicable and billing as the same as shipping. The
                ' recipient fields are empty apart from the fixed "Y" and "BRN" defaults.
                mySupCreditNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                mySupCreditNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                mySupCreditNoteM.EInvoiceShippingRecipientName = String.Empty
                mySupCreditNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                mySupCreditNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                mySupCreditNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                mySupCreditNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                mySupCreditNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                mySupCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                mySupCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                mySupCreditNoteM.EInvoiceShippingRecipientTIN = String.Empty
                mySupCreditNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                mySupCreditNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                mySupCreditNoteM.EInvoiceShippingRecipientRegType = "BRN"
                mySupCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                mySupCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                mySupCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                mySupCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                mySupCreditNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                mySupCreditNoteM.EInvoiceIncoterms = String.Empty
                mySupCreditNoteM.EInvoiceFreeTradeAgreement = String.Empty
                mySupCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                mySupCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty

                ' No additional discount, fee or other charges are recorded on imported documents.
                mySupCreditNoteM.EInvoiceAdditionalDiscountAmount = 0
                mySupCreditNoteM.EInvoiceAdditionalFeeAmount = 0
                mySupCreditNoteM.EInvoiceOtherChargesIsEnabled = "N"
                mySupCreditNoteM.EInvoiceOtherChargesAmount = 0
                mySupCreditNoteM.EInvoiceOtherChargesReason = String.Empty

                ' A new document has no submission history. Submission, validation and rejection
                ' fields start empty or "N", and the Nothing dates become NULL on save.
                mySupCreditNoteM.EInvoiceSubmissionUUID = String.Empty
                mySupCreditNoteM.EInvoiceValidationUUID = String.Empty
                mySupCreditNoteM.EInvoiceValidationDateTime = Nothing
                mySupCreditNoteM.EInvoiceValidationDate = Nothing
                mySupCreditNoteM.EInvoiceValidationLink = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                mySupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty

                ' The request and response records for the submit call start empty; the error flag
                ' is "N" and its error fields are empty strings.
                mySupCreditNoteM.EInvoiceSubmissionRequestDate = Nothing
                mySupCreditNoteM.EInvoiceSubmissionRequestBy = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionRequestBody = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionResponseDate = Nothing
                mySupCreditNoteM.EInvoiceSubmissionResponseBy = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionResponseBody = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionResponseIsError = "N"
                mySupCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                mySupCreditNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty

                ' The status-poll record also starts blank. Its response body is Nothing rather
                ' than an empty string, and its document count is 0.
                mySupCreditNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                mySupCreditNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                mySupCreditNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                mySupCreditNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                mySupCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                mySupCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty

                ' All per-document results of the status poll start blank, with Nothing dates and
                ' 0 amounts.
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                mySupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                mySupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                ' No cancellation has been requested for a new document, so the cancel request and
                ' response fields start blank with the error flag "N".
                mySupCreditNoteM.EInvoiceCancelRequestDate = Nothing
                mySupCreditNoteM.EInvoiceCancelRequestBy = String.Empty
                mySupCreditNoteM.EInvoiceCancelRequestBody = String.Empty
                mySupCreditNoteM.EInvoiceCancelResponseDate = Nothing
                mySupCreditNoteM.EInvoiceCancelResponseBy = String.Empty
                mySupCreditNoteM.EInvoiceCancelResponseBody = String.Empty
                mySupCreditNoteM.EInvoiceCancelResponseIsError = "N"
                mySupCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                mySupCreditNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                mySupCreditNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                mySupCreditNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                mySupCreditNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
                ' Processing bookkeeping starts at stamp 0, with no process name, user, dates or
                ' log.
                mySupCreditNoteM.EInvoiceProcessStamp = 0
                mySupCreditNoteM.EInvoiceProcessName = String.Empty
                mySupCreditNoteM.EInvoiceProcessBy = String.Empty
                mySupCreditNoteM.EInvoiceProcessStartDate = Nothing
                mySupCreditNoteM.EInvoiceProcessEndDate = Nothing
                mySupCreditNoteM.EInvoiceProcessLog = String.Empty
                mySupCreditNoteM.EInvoiceSEPSelfServiceUrl = String.Empty

                ' No e-invoice match is recorded on the header, even when the sheet gives a
                ' MatchDocumentNo.
                mySupCreditNoteM.EInvoiceMatchType = String.Empty
                mySupCreditNoteM.EInvoiceMatchDocumentNo = String.Empty
                mySupCreditNoteM.EInvoiceMatchReferenceNumber = String.Empty

                ' Advance cost is not used on import. The header values become the sums of the
                ' lines' zero amounts after the loop.
                mySupCreditNoteM.DocumentItemAdvanceCostAmount = 0
                mySupCreditNoteM.DocumentItemLocalAdvanceCostAmount = 0
                mySupCreditNoteM.AdvanceCostCalculationMethod = String.Empty

                ' Item numbers restart at 1 for each document and follow the row order of the
                ' sheet. ItemNo and ItemDisplaySeq are always equal.
                Dim myItemNo As Integer = 0

                ' Lines are checked and built one at a time. The first line that fails a check
                ' leaves the whole function through Exit Function, so a document is built with all
                ' of its lines or not at all.
                For Each currentRowSupCreditNoteD As DataRow In paramSupCreditNoteD.Rows
                    myItemNo += 1

                    ' Stock and unit of measure stay empty for every imported line.
                    Dim AcStockID As String = String.Empty
                    Dim AcStockUOMID As String = String.Empty
                    ' A DBNull remark becomes an empty string through ToString. ItemRemark1 is
                    ' therefore never Nothing, and the length test on it below cannot meet a null.
                    Dim ItemRemark1 As String = currentRowSupCreditNoteD("ItemRemark1").ToString()

                    Dim ItemQuantity As Decimal = 0
                    Dim ItemUnitPrice As Decimal = 0
                    Dim ItemGrossTotal As Decimal = 0
                    Dim ItemDiscountType As String = String.Empty
                    Dim ItemDiscountAmount As Decimal = 0
                    Dim ItemTaxInput As String = "N"
                    ' Unlike the e-invoice tax type, the classification code is not padded, so a
                    ' cell read as 4 is stored as "4".
                    Dim AcEInvoiceItemClassificationID As String = currentRowSupCreditNoteD("AcEInvoiceItemClassificationID").ToString()
                    ' Padded to two characters because a numeric cell can lose its leading zero:
                    ' "6" becomes "06" and "1" becomes "01". A value of two or more characters is
                    ' left unchanged, and an empty cell becomes "00".
                    Dim AcEInvoiceItemTaxTypeID As String = currentRowSupCreditNoteD("AcEInvoiceItemTaxTypeID").ToString().PadLeft(2, "0")

                    ' TaxPercent stays 0 unless a tax code is found below, and with 0 every
                    ' with-GST value on the line equals its net value.
                    Dim ItemTaxPercent As Decimal = 0
                    Dim TaxType As String = currentRowSupCreditNoteD("TaxType").ToString()
                    Dim ItemTaxType As Integer = 0

                    Dim ItemTaxAmount As Decimal = 0

                    ' Each line keeps its own match reference, which can differ from the header's
                    ' RefDocumentNo taken from the first row.
                    Dim ItemMatchDocumentNo As String = currentRowSupCreditNoteD("MatchDocumentNo").ToString()

                    ' The TaxType column always exists here because it comes from the validated
                    ' columns. The branch that matters is whether the cell is empty.
                    If currentRowSupCreditNoteD.Table.Columns.IndexOf("TaxType") >= 0 Then
                        If currentRowSupCreditNoteD("TaxType").ToString <> String.Empty Then
                            Dim myTable As New DataTable
                            Dim SQL_Command As New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            SQL_Command.SetParameter("AcTaxID", currentRowSupCreditNoteD("TaxType").ToString, True)
                            Dim sSQL As String = SQL_Command.GenerateScript(False)
                            Using da As New SqlClient.SqlDataAdapter(sSQL, myConnection)
                                da.Fill(myTable)
                                Application.DoEvents()
                            End Using

                            ' An unknown tax code fails the document the same way as an unknown
                            ' currency: False is returned, paramError stays empty, and isHasError
                            ' carries the result.
                            If myTable.Rows.Count = 0 Then
                                isHasError = True
                                ErrorMsg = "Tax Type not found in DB, Import failed."
                                Exit Function
                            End If

                            ' The trimmed code is stored as AcTaxID, while the lookup above used
                            ' the untrimmed cell. When the cell is empty this line is not reached,
                            ' and AcTaxID is stored as an empty string.
                            TaxType = currentRowSupCreditNoteD("TaxType").ToString.Trim
                            ' TaxPercent is converted implicitly to Decimal. A NULL in AcTax
                            ' cannot convert, and the resulting InvalidCastException is caught
                            ' below as a sheet error, so the file goes to Error.
                            ItemTaxPercent = myTable.Rows(0)("TaxPercent")
                            ' The query maps an AcTax row whose TaxType is SLT to "01", SVT to
                            ' "02", and anything else to "UNKNOWN". Only "01" and "02" are
                            ' compared with the sheet's AcEInvoiceItemTaxTypeID. A tax code that
                            ' maps to "UNKNOWN" accepts any e-invoice tax type. Example: a code
                            ' whose AcTax row says SVT requires "02" in the sheet, and "2" also
                            ' passes because of the padding above.
                            If (myTable.Rows(0)("TaxType") = "01" Or myTable.Rows(0)("TaxType") = "02") AndAlso myTable.Rows(0)("TaxType") <> AcEInvoiceItemTaxTypeID Then
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If
                        Else
                            ' A line with no tax code must carry e-invoice tax type "06", the same
                            ' code the header uses for AcEInvoiceItemTaxTypeID_Document. "6" is
                            ' accepted because of the padding.
                            If AcEInvoiceItemTaxTypeID <> "06" Then
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If
                        End If
                    End If

                    'AcStockID - ignore

                    If Not String.IsNullOrEmpty(currentRowSupCreditNoteD("ItemQuantity").ToString()) Then
                        ' Quantity, unit price and discount convert in this order. A non-numeric
                        ' cell throws at the first bad value, and the Catch below handles it as a
                        ' sheet error for the document.
                        ItemQuantity = Convert.ToDecimal(currentRowSupCreditNoteD("ItemQuantity"))
                    End If

                    If Not String.IsNullOrEmpty(currentRowSupCreditNoteD("ItemUnitPrice").ToString()) Then
                        ItemUnitPrice = Convert.ToDecimal(currentRowSupCreditNoteD("ItemUnitPrice"))
                    End If

                    If Not String.IsNullOrEmpty(currentRowSupCreditNoteD("ItemDiscountAmount").ToString()) Then
                        ItemDiscountAmount = Convert.ToDecimal(currentRowSupCreditNoteD("ItemDiscountAmount"))
                    End If


                    ' ItemTaxType is set to 0 when declared and is not changed, so this branch
                    ' always sets ItemTaxInput to "N". That value is later copied to
                    ' ItemIsGSTInclusive on every imported line.
                    If ItemTaxType = 0 Then
                        ItemTaxInput = "N"
                    Else
                        ItemTaxInput = "Y"
                    End If

                    ' The tax amount is read from the sheet and never computed here; the rate
                    ' check below only compares it with the AcTax rate.
                    If Not String.IsNullOrEmpty(currentRowSupCreditNoteD("ItemTaxAmount").ToString()) Then
                        ItemTaxAmount = Convert.ToDecimal(currentRowSupCreditNoteD("ItemTaxAmount"))
                    End If

                    ' The sheet's gross total is used only for the check below; the stored gross
                    ' is recomputed from price and quantity.
                    Dim ItemGrossTotalinExcel As Decimal = 0

                    If Not String.IsNullOrEmpty(currentRowSupCreditNoteD("ItemGrossTotal").ToString()) Then
                        ItemGrossTotalinExcel = Convert.ToDecimal(currentRowSupCreditNoteD("ItemGrossTotal"))
                    End If


                    ' Gross check. Unit price times quantity, rounded half away from zero to 2
                    ' places, must be within 0.01 of the sheet's ItemGrossTotal; a difference of
                    ' exactly 0.01 still passes. Example: 3.333 × 3 = 9.999, which rounds to
                    ' 10.00, so 9.99 and 10.01 pass and 9.98 fails. An empty ItemGrossTotal is
                    ' read as 0.
                    If Math.Abs(Math.Round(ItemUnitPrice * ItemQuantity, 2, MidpointRounding.AwayFromZero) - ItemGrossTotalinExcel) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                        Exit Function
                    End If

                    ' Like the gross total, the sheet's total price is only compared and never
                    ' stored; the stored line total is recomputed.
                    Dim ItemTotalPriceinExcel As Decimal = 0

                    If Not String.IsNullOrEmpty(currentRowSupCreditNoteD("ItemTotalPrice").ToString()) Then
                        ItemTotalPriceinExcel = Convert.ToDecimal(currentRowSupCreditNoteD("ItemTotalPrice"))
                    End If

                    ' Total check. Price × quantity − discount + tax, rounded to 2 places, must be
                    ' within 0.01 of ItemTotalPrice. Example: 100 × 2 − 20 + 10.80 = 190.80. The
                    ' three checks run in this order, so the first one that fails decides the
                    ' message.
                    If Math.Abs(Math.Round(((ItemUnitPrice * ItemQuantity) - ItemDiscountAmount) + ItemTaxAmount, 2, MidpointRounding.AwayFromZero) - ItemTotalPriceinExcel) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    ' Tax check against the rate from AcTax. (price × quantity − discount) ×
                    ' TaxPercent / 100, rounded to 2 places, must be within 0.01 of ItemTaxAmount.
                    ' Example: 180 at 6 percent gives 10.80. With no tax code TaxPercent stays 0,
                    ' so any ItemTaxAmount more than 0.01 away from zero fails.
                    If Math.Abs(Math.Round((((ItemUnitPrice * ItemQuantity) - ItemDiscountAmount) * ItemTaxPercent) / 100, 2, MidpointRounding.AwayFromZero) - ItemTaxAmount) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                        Exit Function
                    End If


                    ' The line object is created only after the tax-code checks and all three
                    ' amount checks have passed for this row.
                    Dim mySupCreditNoteD As New AcSupCreditNoteD
                    ' Each line gets a new GUID as its key, so detail keys never repeat across
                    ' imports.
                    mySupCreditNoteD.AcSupCreditNoteDID = Guid.NewGuid.ToString
                    ' Links the line to its header through the sheet's document number.
                    mySupCreditNoteD.AcSupCreditNoteMID = mySupCreditNoteM.AcSupCreditNoteMID
                    mySupCreditNoteD.ItemNo = myItemNo
                    mySupCreditNoteD.ItemDisplaySeq = myItemNo
                    ' Uses the local company ID set at the top of the header loop.
                    mySupCreditNoteD.AcCompanyID = AcCompanyID
                    mySupCreditNoteD.AcStockID = AcStockID
                    mySupCreditNoteD.AcStockUOMID = AcStockUOMID

                    ' Unit price and quantity are stored as converted, with no rounding.
                    mySupCreditNoteD.ItemUnitPrice = ItemUnitPrice

                    mySupCreditNoteD.ItemQuantity = ItemQuantity
                    ' Stored unrounded, unlike the values compared above: 3.333 × 3 is stored as
                    ' 9.999. The local and with-tax values and the header sums below carry that
                    ' precision.
                    mySupCreditNoteD.ItemGrossTotal = ItemUnitPrice * ItemQuantity
                    mySupCreditNoteD.ItemDiscountType = CStr(ItemDiscountAmount).ToString()
                    ' The discount is an amount, not a rate; EInvoiceItemDiscountRate is set to 0
                    ' further down.
                    mySupCreditNoteD.ItemDiscountAmount = ItemDiscountAmount
                    ' The object's ItemTaxInput is set empty, while the local ItemTaxInput ("N")
                    ' goes to ItemIsGSTInclusive below. The two are saved to different columns.
                    mySupCreditNoteD.ItemTaxInput = String.Empty
                    ' The line's tax amount is the sheet value that passed the rate check, not an
                    ' amount recomputed from the rate.
                    mySupCreditNoteD.ItemTaxAmount = ItemTaxAmount

                    ' ItemTotalPrice here excludes tax: it is gross minus discount. For example,
                    ' 100 × 2 − 20 = 180, while the sheet's ItemTotalPrice for the same line is
                    ' 190.80 including tax.
                    mySupCreditNoteD.ItemTotalPrice = mySupCreditNoteD.ItemGrossTotal - mySupCreditNoteD.ItemDiscountAmount

                    ' Every line uses the header's CurrencyRate, taken from the document's first
                    ' row, not a rate of its own.
                    mySupCreditNoteD.ItemCurrencyRate = CurrencyRate
                    ' Local amounts are the document amounts times the sheet's CurrencyRate.
                    ' Example: a gross of 180 at rate 4.5 gives 810 locally.
                    mySupCreditNoteD.ItemLocalGrossTotal = mySupCreditNoteD.ItemGrossTotal * mySupCreditNoteD.ItemCurrencyRate
                    ' Example at rate 4.5: a discount of 20 gives 90, tax of 10.80 gives 48.60,
                    ' and a total of 180 gives 810 locally.
                    mySupCreditNoteD.ItemLocalDiscountAmount = mySupCreditNoteD.ItemDiscountAmount * mySupCreditNoteD.ItemCurrencyRate
                    mySupCreditNoteD.ItemLocalTaxAmount = mySupCreditNoteD.ItemTaxAmount * mySupCreditNoteD.ItemCurrencyRate
                    mySupCreditNoteD.ItemLocalTotalPrice = mySupCreditNoteD.ItemTotalPrice * mySupCreditNoteD.ItemCurrencyRate

                    ' The full remark is stored here; only the e-invoice description further down
                    ' is cut to 300 characters.
                    mySupCreditNoteD.ItemRemark1 = ItemRemark1
                    mySupCreditNoteD.ItemRemark2 = String.Empty
                    ' The line carries the sheet's MatchDocumentNo, but it is marked inactive for
                    ' matching, with no match type and item number 0.
                    mySupCreditNoteD.MatchIsActive = "N"
                    mySupCreditNoteD.MatchType = String.Empty
                    mySupCreditNoteD.MatchDocumentNo = ItemMatchDocumentNo
                    mySupCreditNoteD.MatchItemNo = 0
                    mySupCreditNoteD.SupplierSKU = String.Empty
                    mySupCreditNoteD.CreateBy = CurrentUserID
                    mySupCreditNoteD.CreateDate = CurrentDateTime
                    mySupCreditNoteD.EditBy = CurrentUserID
                    mySupCreditNoteD.EditDate = CurrentDateTime
                    mySupCreditNoteD.Stamp = 0
                    mySupCreditNoteD.AcLocationID = mySetting.AcLocationID

                    mySupCreditNoteD.AcTaxID = TaxType
                    mySupCreditNoteD.ItemIsGSTInclusive = ItemTaxInput
                    ' Imported lines are never marked as capital goods.
                    mySupCreditNoteD.ItemIsCapitalGoods = "N"
                    ' The AcTax percentage is stored as a whole percent, for example 6 for six
                    ' percent, which is what the divisions by 100 below assume.
                    mySupCreditNoteD.ItemGSTPercent = ItemTaxPercent
                    ' The entered price, the with-GST price and the without-GST price all derive
                    ' from the same sheet unit price.
                    mySupCreditNoteD.ItemUnitPriceInput = mySupCreditNoteD.ItemUnitPrice
                    ' The with-tax variants add TaxPercent on top of the net figure. Example: unit
                    ' price 10 at 6 percent gives 10.60, and a gross of 200 gives 212.
                    mySupCreditNoteD.ItemUnitPriceWithGST = mySupCreditNoteD.ItemUnitPrice + ((mySupCreditNoteD.ItemUnitPrice * ItemTaxPercent) / 100)
                    mySupCreditNoteD.ItemUnitPriceWithoutGST = mySupCreditNoteD.ItemUnitPrice
                    ' Gross with GST uses the stored, unrounded gross. For example, 9.999 at 6
                    ' percent gives 9.999 + 0.59994 = 10.59894.
                    mySupCreditNoteD.ItemGrossTotalWithGST = mySupCreditNoteD.ItemGrossTotal + ((mySupCreditNoteD.ItemGrossTotal * ItemTaxPercent) / 100)
                    mySupCreditNoteD.ItemGrossTotalWithoutGST = mySupCreditNoteD.ItemGrossTotal
                    ' The discount with GST applies the same rate to the discount; for example, 20
                    ' at 6 percent gives 21.20.
                    mySupCreditNoteD.ItemDiscountAmountWithGST = mySupCreditNoteD.ItemDiscountAmount + ((mySupCreditNoteD.ItemDiscountAmount * ItemTaxPercent) / 100)
                    mySupCreditNoteD.ItemDiscountAmountWithoutGST = mySupCreditNoteD.ItemDiscountAmount

                    ' Compares the line's stored ItemTotalPrice plus the sheet tax, rounded to 2
                    ' places, with the sheet's ItemTotalPrice, using the same 0.01 tolerance. For
                    ' example, 180 + 10.80 = 190.80 matches 190.80. It works from the same values
                    ' as the earlier total check and reports the same message.
                    If Math.Abs(Math.Round(mySupCreditNoteD.ItemTotalPrice + ItemTaxAmount, 2, MidpointRounding.AwayFromZero) - ItemTotalPriceinExcel) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    ' ItemTotalPrice excludes tax, so this is gross − discount + the sheet's tax.
                    ' Example: 180 + 10.80 = 190.80.
                    mySupCreditNoteD.ItemTotalPriceWithGST = mySupCreditNoteD.ItemTotalPrice + ItemTaxAmount

                    ' The without-GST total equals ItemTotalPrice, gross minus discount, so the
                    ' saved line keeps both the tax-exclusive and the tax-inclusive total.
                    mySupCreditNoteD.ItemTotalPriceWithoutGST = mySupCreditNoteD.ItemTotalPrice
                    mySupCreditNoteD.ItemGSTAmount = ItemTaxAmount
                    ' Local tax is the sheet tax times the rate; for example, 10.80 at 4.5 gives
                    ' 48.60, the same value as ItemLocalTaxAmount.
                    mySupCreditNoteD.ItemLocalGSTAmount = ItemTaxAmount * mySupCreditNoteD.ItemCurrencyRate
                    mySupCreditNoteD.ItemLocalGrossTotalWithGST = mySupCreditNoteD.ItemGrossTotalWithGST * mySupCreditNoteD.ItemCurrencyRate
                    mySupCreditNoteD.ItemLocalGrossTotalWithoutGST = mySupCreditNoteD.ItemGrossTotalWithoutGST * mySupCreditNoteD.ItemCurrencyRate
                    mySupCreditNoteD.ItemLocalDiscountAmountWithGST = mySupCreditNoteD.ItemDiscountAmountWithGST * mySupCreditNoteD.ItemCurrencyRate
                    mySupCreditNoteD.ItemLocalDiscountAmountWithoutGST = mySupCreditNoteD.ItemDiscountAmountWithoutGST * mySupCreditNoteD.ItemCurrencyRate
                    ' Local total with tax: 190.80 at rate 4.5 gives 858.60. The header's
                    ' DocumentLocalNetAmount is the sum of these values.
                    mySupCreditNoteD.ItemLocalTotalPriceWithGST = mySupCreditNoteD.ItemTotalPriceWithGST * mySupCreditNoteD.ItemCurrencyRate
                    mySupCreditNoteD.ItemLocalTotalPriceWithoutGST = mySupCreditNoteD.ItemTotalPriceWithoutGST * mySupCreditNoteD.ItemCurrencyRate

                    ' The item, GST, deferred GST, department and job accounts all come from
                    ' settings; no account is taken from the sheet.
                    mySupCreditNoteD.AccountNoItem = mySetting.AccountNoSales

                    mySupCreditNoteD.AccountNoGST = mySetting.AccountNoGSTOutputControl
                    mySupCreditNoteD.AcAccountDepartmentID = mySetting.AcAccountDepartmentID
                    mySupCreditNoteD.AcAccountJobID = mySetting.AcAccountJobID
                    ' GST adjustment and system amounts stay 0 on every line, so their header sums
                    ' are 0 too.
                    mySupCreditNoteD.ItemGSTAdjustmentAmount = 0
                    mySupCreditNoteD.ItemGSTSystemAmount = 0
                    mySupCreditNoteD.ItemLocalGSTAdjustmentAmount = 0
                    mySupCreditNoteD.ItemLocalGSTSystemAmount = 0
                    mySupCreditNoteD.AccountNoDeferredGST = mySetting.AccountNoDeferredGSTInput
                    ' No tariff, barcode or third remark is recorded on imported lines.
                    mySupCreditNoteD.AcTariffID = String.Empty
                    mySupCreditNoteD.StockBarcode = String.Empty
                    mySupCreditNoteD.ItemRemark3 = String.Empty

                    mySupCreditNoteD.AcEInvoiceItemClassificationID = AcEInvoiceItemClassificationID

                    ' The e-invoice description is capped at 300 characters; a longer ItemRemark1
                    ' keeps its first 300 here and is still stored in full as ItemRemark1.
                    If mySupCreditNoteD.ItemRemark1.Length <= 300 Then
                        mySupCreditNoteD.EInvoiceItemDescription = mySupCreditNoteD.ItemRemark1
                    Else
                        mySupCreditNoteD.EInvoiceItemDescription = mySupCreditNoteD.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price is the price without tax, so it equals the sheet's
                    ' unit price.
                    mySupCreditNoteD.EInvoiceItemUnitPrice = mySupCreditNoteD.ItemUnitPriceWithoutGST
                    ' The padded two-character e-invoice tax type that passed the checks above is
                    ' the one stored on the line.
                    mySupCreditNoteD.AcEInvoiceItemTaxTypeID = AcEInvoiceItemTaxTypeID
                    ' The e-invoice tax rate repeats ItemGSTPercent, for example 6, and the
                    ' e-invoice tax amount repeats the sheet's ItemTaxAmount.
                    mySupCreditNoteD.EInvoiceItemTaxRate = mySupCreditNoteD.ItemGSTPercent
                    mySupCreditNoteD.EInvoiceItemTaxAmount = mySupCreditNoteD.ItemGSTAmount
                    mySupCreditNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    mySupCreditNoteD.EInvoiceItemAmountExemptedFromTax = 0
                    ' The subtotal is the gross before discount, and the total excluding tax is
                    ' after discount: 200 and 180 in the example line.
                    mySupCreditNoteD.EInvoiceItemSubTotal = mySupCreditNoteD.ItemGrossTotalWithoutGST
                    mySupCreditNoteD.EInvoiceItemTotalExcludingTax = mySupCreditNoteD.ItemTotalPriceWithoutGST
                    ' The e-invoice quantity is the unrounded sheet quantity, unlike the N0 value
                    ' shown in the import log.
                    mySupCreditNoteD.EInvoiceItemQuantity = mySupCreditNoteD.ItemQuantity
                    ' The measurement is capped at 5 characters, so "PIECES" would become "PIECE".
                    ' AcStockUOMID is set to an empty string above, so imported lines store an
                    ' empty measurement.
                    If mySupCreditNoteD.AcStockUOMID.Length <= 5 Then
                        mySupCreditNoteD.EInvoiceItemMeasurement = mySupCreditNoteD.AcStockUOMID
                    Else
                        mySupCreditNoteD.EInvoiceItemMeasurement = mySupCreditNoteD.AcStockUOMID.Substring(0, 5)
                    End If
                    ' The discount rate is 0 and the discount amount is the sheet's amount, so the
                    ' e-invoice reports the discount only as an amount.
                    mySupCreditNoteD.EInvoiceItemDiscountRate = 0
                    mySupCreditNoteD.EInvoiceItemDiscountAmount = mySupCreditNoteD.ItemDiscountAmount
                    mySupCreditNoteD.EInvoiceItemFeeChargeRate = 0
                    mySupCreditNoteD.EInvoiceItemFeeChargeAmount = 0
                    mySupCreditNoteD.EInvoiceItemProductTariffCode = String.Empty
                    mySupCreditNoteD.AcEInvoiceItemOriginCountryID = String.Empty

                    mySupCreditNoteD.ItemAdvanceCostAmount = 0
                    mySupCreditNoteD.ItemLocalAdvanceCostAmount = 0

                    'Add to detaillist.
                    mySupCreditNoteDList.Add(mySupCreditNoteD)

                Next

                'Summary Value
                mySupCreditNoteM.DocumentItemGrossTotal = mySupCreditNoteDList.Sum(Function(x) x.ItemGrossTotal)
                ' Header totals are plain sums of the line objects built above.
                mySupCreditNoteM.DocumentItemDiscountTotal = mySupCreditNoteDList.Sum(Function(x) x.ItemDiscountAmount)
                ' The tax total is the sum of the sheet tax amounts; lines with tax of 10.80 and
                ' 3.00 give 13.80.
                mySupCreditNoteM.DocumentItemTaxTotal = mySupCreditNoteDList.Sum(Function(x) x.ItemTaxAmount)
                ' The item total excludes tax. For lines of 180 and 50 it is 230, against a net
                ' amount of 243.80 computed below.
                mySupCreditNoteM.DocumentItemTotalPrice = mySupCreditNoteDList.Sum(Function(x) x.ItemTotalPrice)
                mySupCreditNoteM.DocumentDiscountType = String.Empty
                mySupCreditNoteM.DocumentDiscountAmount = 0

                'Compute the Net in "Final Item Total" detail
                mySupCreditNoteM.DocumentNetAmount = mySupCreditNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST)

                mySupCreditNoteM.DocumentCentBalance = 0
                ' Net and final amounts are the sums of each line's total including tax. Example:
                ' lines of 190.80 and 53.00 give 243.80. There is no document discount or cent
                ' rounding, so both cent balances stay 0.
                mySupCreditNoteM.DocumentFinalAmount = mySupCreditNoteM.DocumentNetAmount
                ' Local sums follow the same pattern. Each line is already multiplied by the
                ' shared rate, so the local tax total is the tax total times CurrencyRate; for
                ' example, 13.80 at 4.5 gives 62.10.
                mySupCreditNoteM.DocumentLocalItemTaxTotal = mySupCreditNoteDList.Sum(Function(x) x.ItemLocalTaxAmount)
                mySupCreditNoteM.DocumentLocalItemTotalPrice = mySupCreditNoteDList.Sum(Function(x) x.ItemLocalTotalPrice)
                mySupCreditNoteM.DocumentLocalDiscountAmount = 0
                mySupCreditNoteM.DocumentLocalNetAmount = mySupCreditNoteDList.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                mySupCreditNoteM.DocumentLocalCentBalance = 0
                ' With no cent rounding, the local final amount equals the local net amount.
                mySupCreditNoteM.DocumentLocalFinalAmount = mySupCreditNoteM.DocumentLocalNetAmount
                mySupCreditNoteM.DocumentItemAppliedAmount = mySupCreditNoteM.DocumentItemAppliedAmount
                mySupCreditNoteM.DocumentUnappliedAmount = mySupCreditNoteM.DocumentUnappliedAmount

                ' The with-GST and without-GST header totals are straight sums of the matching
                ' line fields; none is recomputed from a header-level percent.
                mySupCreditNoteM.DocumentItemGrossTotalWithGST = mySupCreditNoteDList.Sum(Function(x) x.ItemGrossTotalWithGST)
                mySupCreditNoteM.DocumentItemGrossTotalWithoutGST = mySupCreditNoteDList.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                mySupCreditNoteM.DocumentItemDiscountAmountWithGST = mySupCreditNoteDList.Sum(Function(x) x.ItemDiscountAmountWithGST)
                mySupCreditNoteM.DocumentItemDiscountAmountWithoutGST = mySupCreditNoteDList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                mySupCreditNoteM.DocumentItemTotalPriceWithGST = mySupCreditNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                mySupCreditNoteM.DocumentItemTotalPriceWithoutGST = mySupCreditNoteDList.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' DocumentItemGSTAmount sums the sheet tax of each line, and it later becomes
                ' EInvoiceTotalTaxAmount and part of EInvoiceTotalIncludingTax.
                mySupCreditNoteM.DocumentItemGSTAmount = mySupCreditNoteDList.Sum(Function(x) x.ItemGSTAmount)
                mySupCreditNoteM.DocumentItemLocalGSTAmount = mySupCreditNoteDList.Sum(Function(x) x.ItemLocalGSTAmount)

                mySupCreditNoteM.DocumentLocalItemGrossTotal = mySupCreditNoteDList.Sum(Function(x) x.ItemLocalGrossTotal)
                mySupCreditNoteM.DocumentLocalItemGrossTotalWithGST = mySupCreditNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                mySupCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = mySupCreditNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                mySupCreditNoteM.DocumentLocalItemDiscountTotalWithGST = mySupCreditNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                mySupCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = mySupCreditNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                ' These sums are 0, because every line set its adjustment and system amounts to 0.
                mySupCreditNoteM.DocumentItemGSTAdjustmentAmount = mySupCreditNoteDList.Sum(Function(x) x.ItemGSTAdjustmentAmount)
                mySupCreditNoteM.DocumentItemLocalGSTAdjustmentAmount = mySupCreditNoteDList.Sum(Function(x) x.ItemLocalGSTAdjustmentAmount)
                mySupCreditNoteM.DocumentItemGSTSystemAmount = mySupCreditNoteDList.Sum(Function(x) x.ItemGSTSystemAmount)
                mySupCreditNoteM.DocumentItemLocalGSTSystemAmount = mySupCreditNoteDList.Sum(Function(x) x.ItemLocalGSTSystemAmount)


                ' The document-discount GST fields are set to 0 again here. DocumentTotalGSTAmount
                ' also stays 0 even though the lines carry tax; the line tax totals are held in
                ' DocumentItemGSTAmount and DocumentItemTaxTotal.
                mySupCreditNoteM.DocumentDiscountGSTPercent = 0
                mySupCreditNoteM.DocumentDiscountGSTAmount = 0
                mySupCreditNoteM.DocumentLocalDiscountGSTAmount = 0
                mySupCreditNoteM.DocumentDiscountAmountWithGST = 0
                mySupCreditNoteM.DocumentDiscountAmountWithoutGST = 0
                mySupCreditNoteM.DocumentLocalDiscountAmountWithGST = 0
                mySupCreditNoteM.DocumentLocalDiscountAmountWithoutGST = 0

                mySupCreditNoteM.DocumentTotalGSTAmount = 0
                mySupCreditNoteM.DocumentTotalLocalGSTAmount = 0

                ' Exchange amounts are set to 0 again after the loop, matching the values set
                ' before it.
                mySupCreditNoteM.DocumentItemCurrencyAppliedAmount = 0
                mySupCreditNoteM.DocumentUnappliedCurrencyAmount = 0
                mySupCreditNoteM.DocumentItemExchangeGainAmount = 0
                mySupCreditNoteM.DocumentItemExchangeLossAmount = 0
                mySupCreditNoteM.DocumentItemExchangeGainLossAmount = 0

                'e-Invoice value
                'Compute the "Tax Amount" from e-Invoice detail item
                mySupCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                ' The per-tax-type e-invoice amounts stay 0 here; they are not computed from the
                ' lines' tax types.
                mySupCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ' The exemption details change from Nothing, as set before the loop, to an empty
                ' string, so the saved column holds empty text rather than NULL.
                mySupCreditNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                mySupCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0


                ' The e-invoice discount value is the sum of line discounts without tax; for the
                ' example line it is 20.
                mySupCreditNoteM.EInvoiceTotalDiscountValue = mySupCreditNoteM.DocumentItemDiscountAmountWithoutGST
                mySupCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
                mySupCreditNoteM.EInvoiceRoundingAmount = 0
                ' The e-invoice tax total is the sum of the line tax amounts taken from the sheet.
                mySupCreditNoteM.EInvoiceTotalTaxAmount = mySupCreditNoteM.DocumentItemGSTAmount
                ' The net amount is the sum of tax-exclusive line totals, 230 in the example.
                mySupCreditNoteM.EInvoiceTotalNetAmount = mySupCreditNoteM.DocumentItemTotalPriceWithoutGST
                ' DocumentDiscountAmount is 0, so the total excluding tax equals the net total.
                ' For the example above: 180 + 50 = 230 excluding tax, and 230 + 10.80 + 3.00 =
                ' 243.80 including tax, which matches EInvoiceTotalPayableAmount.
                mySupCreditNoteM.EInvoiceTotalExcludingTax = mySupCreditNoteM.DocumentItemTotalPriceWithoutGST - mySupCreditNoteM.DocumentDiscountAmount
                mySupCreditNoteM.EInvoiceTotalIncludingTax = mySupCreditNoteM.EInvoiceTotalExcludingTax + mySupCreditNoteM.DocumentItemGSTAmount
                ' The payable amount is DocumentFinalAmount, the sum of line totals including tax.
                mySupCreditNoteM.EInvoiceTotalPayableAmount = mySupCreditNoteM.DocumentFinalAmount


                mySupCreditNoteM.DocumentItemAdvanceCostAmount = mySupCreditNoteDList.Sum(Function(x) x.ItemAdvanceCostAmount)
                mySupCreditNoteM.DocumentItemLocalAdvanceCostAmount = mySupCreditNoteDList.Sum(Function(x) x.ItemLocalAdvanceCostAmount)

                ' Only the last header row's results come back through the ByRef parameters. The
                ' caller always passes a single-row table, because documents with more than one
                ' group are skipped before this is called.
                paramAcSupCreditNoteM = mySupCreditNoteM
                paramAcSupCreditNoteD = mySupCreditNoteDList

            Next

            ' If paramSupCreditNoteM has no rows, the loop body never runs, and True is returned
            ' with the caller's objects unchanged.
            Success = True
        Catch ex As Exception
            ' Any exception becomes a False result with its message. A date or amount that does
            ' not convert fails the document like a failed sheet check, so the caller sends the
            ' file to Error. For any other exception, such as a database error, isHasError stays
            ' False, so the caller treats it as fatal to the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                ' Only conversion failures are turned into sheet errors, and ErrorMsg then holds
                ' the raw exception message, such as the FormatException text for a bad date.
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError is set for every exception, including conversion failures. The caller
            ' tests isHasError first, so for those failures the message is handled only as a sheet
            ' error.
            paramError = ex.Message
            Success = False
        End Try

        DoCalculate = Success
    End Function


    ''' <summary>
    ''' Inserts one header row and its lines through adapters over empty result sets. Returns False
    ''' with the error text in paramError if anything throws. Supplier e-invoice columns are read
    ''' from paramAcSupCreditNoteMFromExcel, which must have at least one row.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcSupCreditNoteM As AcSupCreditNoteM,
                                      ByRef paramMyAcSupCreditNoteD As List(Of AcSupCreditNoteD),
                                      ByRef paramError As String, ByRef paramAcSupCreditNoteMFromExcel As DataTable) As Boolean
        ' Stays False unless both inserts have been committed.
        Dim Success As Boolean = False

        Try

            ' WHERE 1 = 2 returns no rows but gives the adapter the table's full column schema.
            ' SqlCommandBuilder needs that schema to generate the INSERT command. Every column
            ' assigned below must exist in the table, or the assignment throws.
            Dim strSQLAcSupCreditNoteM As String = "SELECT * FROM AcSupCreditNoteM WHERE 1 = 2"
            Dim strSQLAcSupCreditNoteD As String = "SELECT * FROM AcSupCreditNoteD WHERE 1 = 2"

            ' This local connection has the same name as the class field and hides it. The save
            ' does not use the connection shared with the lookups.
            Using myConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                ' Both adapters and their command builders share the local connection. The
                ' builders generate INSERT commands from the schema of the empty result sets.
                Dim MyAdapterAcSupCreditNoteM As New SqlClient.SqlDataAdapter(strSQLAcSupCreditNoteM, myConnection)
                Dim myCommandBuilderAcSupCreditNoteM As New SqlClient.SqlCommandBuilder(MyAdapterAcSupCreditNoteM)


                Dim MyAdapterAcSupCreditNoteD As New SqlClient.SqlDataAdapter(strSQLAcSupCreditNoteD, myConnection)
                Dim myCommandBuilderAcSupCreditNoteD As New SqlClient.SqlCommandBuilder(MyAdapterAcSupCreditNoteD)

                ' The tables are named after the database tables, and each one receives its column
                ' schema from Fill below.
                Dim MyTableSupCreditNoteM As New DataTable("AcSupCreditNoteM")
                Dim MyTableSupCreditNoteD As New DataTable("AcSupCreditNoteD")

                ' Fill opens the closed local connection for these schema queries and closes it
                ' again. That is why the connection is opened explicitly later, before the
                ' transaction starts.
                MyAdapterAcSupCreditNoteM.Fill(MyTableSupCreditNoteM)
                MyAdapterAcSupCreditNoteD.Fill(MyTableSupCreditNoteD)

                Dim myNewRowSupCreditNoteM As DataRow
                ' NewRow creates a detached row with the table's columns; it becomes an insert
                ' only after Rows.Add further down.
                myNewRowSupCreditNoteM = MyTableSupCreditNoteM.NewRow()

                ' The header key is the sheet's document number; the transaction is rolled back if
                ' inserting it fails.
                myNewRowSupCreditNoteM("AcSupCreditNoteMID") = paramMyAcSupCreditNoteM.AcSupCreditNoteMID
                myNewRowSupCreditNoteM("AcSupplierID") = paramMyAcSupCreditNoteM.AcSupplierID
                myNewRowSupCreditNoteM("AcLocationID") = paramMyAcSupCreditNoteM.AcLocationID
                myNewRowSupCreditNoteM("DocumentDate") = paramMyAcSupCreditNoteM.DocumentDate

                ' An empty AcTermID is saved as "CASH".
                myNewRowSupCreditNoteM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcSupCreditNoteM.AcTermID), "CASH", paramMyAcSupCreditNoteM.AcTermID)

                myNewRowSupCreditNoteM("SupplierCreditNoteNumber") = paramMyAcSupCreditNoteM.SupplierCreditNoteNumber

                ' The amounts are copied as DoCalculate computed them; no rounding is applied
                ' here.
                myNewRowSupCreditNoteM("DocumentItemGrossTotal") = paramMyAcSupCreditNoteM.DocumentItemGrossTotal
                myNewRowSupCreditNoteM("DocumentItemDiscountTotal") = paramMyAcSupCreditNoteM.DocumentItemDiscountTotal
                myNewRowSupCreditNoteM("DocumentItemTaxTotal") = paramMyAcSupCreditNoteM.DocumentItemTaxTotal
                myNewRowSupCreditNoteM("DocumentItemTotalPrice") = paramMyAcSupCreditNoteM.DocumentItemTotalPrice

                myNewRowSupCreditNoteM("DocumentDiscountType") = paramMyAcSupCreditNoteM.DocumentDiscountType
                myNewRowSupCreditNoteM("DocumentDiscountAmount") = paramMyAcSupCreditNoteM.DocumentDiscountAmount

                myNewRowSupCreditNoteM("DocumentNetAmount") = paramMyAcSupCreditNoteM.DocumentNetAmount
                myNewRowSupCreditNoteM("DocumentCentBalance") = paramMyAcSupCreditNoteM.DocumentCentBalance
                myNewRowSupCreditNoteM("DocumentFinalAmount") = paramMyAcSupCreditNoteM.DocumentFinalAmount

                myNewRowSupCreditNoteM("AcCurrencyID") = paramMyAcSupCreditNoteM.AcCurrencyID
                myNewRowSupCreditNoteM("CurrencyRate") = paramMyAcSupCreditNoteM.CurrencyRate

                myNewRowSupCreditNoteM("DocumentLocalItemTaxTotal") = paramMyAcSupCreditNoteM.DocumentLocalItemTaxTotal
                myNewRowSupCreditNoteM("DocumentLocalItemTotalPrice") = paramMyAcSupCreditNoteM.DocumentLocalItemTotalPrice
                myNewRowSupCreditNoteM("DocumentLocalDiscountAmount") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmount
                myNewRowSupCreditNoteM("DocumentLocalNetAmount") = paramMyAcSupCreditNoteM.DocumentLocalNetAmount
                myNewRowSupCreditNoteM("DocumentLocalCentBalance") = paramMyAcSupCreditNoteM.DocumentLocalCentBalance
                myNewRowSupCreditNoteM("DocumentLocalFinalAmount") = paramMyAcSupCreditNoteM.DocumentLocalFinalAmount

                myNewRowSupCreditNoteM("DocumentItemAppliedAmount") = paramMyAcSupCreditNoteM.DocumentItemAppliedAmount
                myNewRowSupCreditNoteM("DocumentUnappliedAmount") = paramMyAcSupCreditNoteM.DocumentUnappliedAmount

                myNewRowSupCreditNoteM("RefDocumentNo") = paramMyAcSupCreditNoteM.RefDocumentNo

                myNewRowSupCreditNoteM("DocumentRemark") = paramMyAcSupCreditNoteM.DocumentRemark
                myNewRowSupCreditNoteM("ExtraRemark1") = paramMyAcSupCreditNoteM.ExtraRemark1
                myNewRowSupCreditNoteM("ExtraRemark2") = paramMyAcSupCreditNoteM.ExtraRemark2
                myNewRowSupCreditNoteM("ExtraRemark3") = paramMyAcSupCreditNoteM.ExtraRemark3
                myNewRowSupCreditNoteM("ExtraRemark4") = paramMyAcSupCreditNoteM.ExtraRemark4

                myNewRowSupCreditNoteM("DocumentNote") = paramMyAcSupCreditNoteM.DocumentNote
                myNewRowSupCreditNoteM("IsCancel") = paramMyAcSupCreditNoteM.IsCancel

                myNewRowSupCreditNoteM("CreateBy") = paramMyAcSupCreditNoteM.CreateBy
                myNewRowSupCreditNoteM("CreateDate") = paramMyAcSupCreditNoteM.CreateDate
                myNewRowSupCreditNoteM("EditBy") = paramMyAcSupCreditNoteM.EditBy
                myNewRowSupCreditNoteM("EditDate") = paramMyAcSupCreditNoteM.EditDate
                myNewRowSupCreditNoteM("Stamp") = paramMyAcSupCreditNoteM.Stamp

                myNewRowSupCreditNoteM("ImportDeclarationNumber") = paramMyAcSupCreditNoteM.ImportDeclarationNumber

                myNewRowSupCreditNoteM("AcCompanyID") = paramMyAcSupCreditNoteM.AcCompanyID

                myNewRowSupCreditNoteM("IsEnableGST") = paramMyAcSupCreditNoteM.IsEnableGST

                myNewRowSupCreditNoteM("DocumentItemGrossTotalWithGST") = paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithGST
                myNewRowSupCreditNoteM("DocumentItemGrossTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemGrossTotalWithoutGST
                myNewRowSupCreditNoteM("DocumentItemDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithGST
                myNewRowSupCreditNoteM("DocumentItemDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemDiscountAmountWithoutGST
                myNewRowSupCreditNoteM("DocumentItemTotalPriceWithGST") = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithGST
                myNewRowSupCreditNoteM("DocumentItemTotalPriceWithoutGST") = paramMyAcSupCreditNoteM.DocumentItemTotalPriceWithoutGST
                myNewRowSupCreditNoteM("DocumentItemGSTAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTAmount
                myNewRowSupCreditNoteM("DocumentItemLocalGSTAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTAmount
                myNewRowSupCreditNoteM("DocumentLocalItemGrossTotal") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotal
                myNewRowSupCreditNoteM("DocumentLocalItemGrossTotalWithGST") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithGST
                myNewRowSupCreditNoteM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                myNewRowSupCreditNoteM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                myNewRowSupCreditNoteM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST

                myNewRowSupCreditNoteM("AccountNoTrade") = paramMyAcSupCreditNoteM.AccountNoTrade

                myNewRowSupCreditNoteM("AcAccountDepartmentID") = paramMyAcSupCreditNoteM.AcAccountDepartmentID
                myNewRowSupCreditNoteM("AcAccountJobID") = paramMyAcSupCreditNoteM.AcAccountJobID

                myNewRowSupCreditNoteM("AccountNoDiscount") = paramMyAcSupCreditNoteM.AccountNoDiscount
                myNewRowSupCreditNoteM("AccountNoTax") = paramMyAcSupCreditNoteM.AccountNoTax
                myNewRowSupCreditNoteM("DocumentItemGSTAdjustmentAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTAdjustmentAmount
                myNewRowSupCreditNoteM("DocumentItemLocalGSTAdjustmentAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTAdjustmentAmount
                myNewRowSupCreditNoteM("DocumentItemGSTSystemAmount") = paramMyAcSupCreditNoteM.DocumentItemGSTSystemAmount
                myNewRowSupCreditNoteM("DocumentItemLocalGSTSystemAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalGSTSystemAmount

                myNewRowSupCreditNoteM("AcTaxIDDocumentDiscount") = paramMyAcSupCreditNoteM.AcTaxIDDocumentDiscount
                myNewRowSupCreditNoteM("DocumentDiscountIsGSTInclusive") = paramMyAcSupCreditNoteM.DocumentDiscountIsGSTInclusive
                myNewRowSupCreditNoteM("DocumentDiscountGSTPercent") = paramMyAcSupCreditNoteM.DocumentDiscountGSTPercent
                myNewRowSupCreditNoteM("DocumentDiscountGSTAmount") = paramMyAcSupCreditNoteM.DocumentDiscountGSTAmount
                myNewRowSupCreditNoteM("DocumentLocalDiscountGSTAmount") = paramMyAcSupCreditNoteM.DocumentLocalDiscountGSTAmount
                myNewRowSupCreditNoteM("DocumentDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentDiscountAmountWithGST
                myNewRowSupCreditNoteM("DocumentDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentDiscountAmountWithoutGST
                myNewRowSupCreditNoteM("DocumentLocalDiscountAmountWithGST") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithGST
                myNewRowSupCreditNoteM("DocumentLocalDiscountAmountWithoutGST") = paramMyAcSupCreditNoteM.DocumentLocalDiscountAmountWithoutGST

                myNewRowSupCreditNoteM("DocumentTotalGSTAmount") = paramMyAcSupCreditNoteM.DocumentTotalGSTAmount
                myNewRowSupCreditNoteM("DocumentTotalLocalGSTAmount") = paramMyAcSupCreditNoteM.DocumentTotalLocalGSTAmount

                myNewRowSupCreditNoteM("AccountNoGSTForDiscount") = paramMyAcSupCreditNoteM.AccountNoGSTForDiscount
                myNewRowSupCreditNoteM("IsDeferredGST") = paramMyAcSupCreditNoteM.IsDeferredGST
                myNewRowSupCreditNoteM("GSTDocumentDate") = paramMyAcSupCreditNoteM.GSTDocumentDate

                myNewRowSupCreditNoteM("DocumentItemCurrencyAppliedAmount") = paramMyAcSupCreditNoteM.DocumentItemCurrencyAppliedAmount
                myNewRowSupCreditNoteM("DocumentUnappliedCurrencyAmount") = paramMyAcSupCreditNoteM.DocumentUnappliedCurrencyAmount
                myNewRowSupCreditNoteM("DocumentItemExchangeGainAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeGainAmount
                myNewRowSupCreditNoteM("DocumentItemExchangeLossAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeLossAmount
                myNewRowSupCreditNoteM("DocumentItemExchangeGainLossAmount") = paramMyAcSupCreditNoteM.DocumentItemExchangeGainLossAmount

                myNewRowSupCreditNoteM("AcPurchaseGroupMID") = paramMyAcSupCreditNoteM.AcPurchaseGroupMID
                myNewRowSupCreditNoteM("AccountNoTradeBadDebt") = paramMyAcSupCreditNoteM.AccountNoTradeBadDebt

                myNewRowSupCreditNoteM("SSTExemptionCertNumber") = paramMyAcSupCreditNoteM.SSTExemptionCertNumber
                myNewRowSupCreditNoteM("IsEnableSVT") = paramMyAcSupCreditNoteM.IsEnableSVT
                myNewRowSupCreditNoteM("IsEnableSLT") = paramMyAcSupCreditNoteM.IsEnableSLT

                ' The e-invoice flag, flow and status values set in DoCalculate are saved
                ' unchanged.
                myNewRowSupCreditNoteM("IsEnableEInvoiceMYS") = paramMyAcSupCreditNoteM.IsEnableEInvoiceMYS
                myNewRowSupCreditNoteM("AcEInvoiceDocumentFlowID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentFlowID
                myNewRowSupCreditNoteM("AcEInvoiceDocumentStatusID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentStatusID
                myNewRowSupCreditNoteM("AcEInvoiceDocumentOverallStatusID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentOverallStatusID

                ' An optional date that is Nothing is written as DBNull.Value, so the column is
                ' stored as SQL NULL.
                If paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    ' The same test-and-assign pattern repeats for every optional header date
                    ' column below.
                    myNewRowSupCreditNoteM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    myNewRowSupCreditNoteM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    myNewRowSupCreditNoteM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcSupCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceEligibleSubmitDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceEligibleSubmitDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcSupCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceEligibleCancelDateFrom") = paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceEligibleCancelDateTo") = paramMyAcSupCreditNoteM.EInvoiceEligibleCancelDateTo
                End If

                myNewRowSupCreditNoteM("IsConsolidatedEInvoice") = paramMyAcSupCreditNoteM.IsConsolidatedEInvoice
                myNewRowSupCreditNoteM("EInvoiceDocumentNumber_Consolidated") = paramMyAcSupCreditNoteM.EInvoiceDocumentNumber_Consolidated
                ' The supplier name, TIN, registration number and type, SST number, email, address
                ' lines, postal zone, city, state, country and contact number come from the first
                ' Excel row of the document. They do not come from the object built in
                ' DoCalculate, which filled them from company settings. Changing those supplier
                ' values on the object has no effect on what is stored in these columns. A DBNull
                ' cell is stored as NULL.
                myNewRowSupCreditNoteM("EInvoiceRegName_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceRegName_Supplier")
                ' The buyer name keeps the company name from settings, while the supplier name
                ' beside it comes from the sheet.
                myNewRowSupCreditNoteM("EInvoiceRegName_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegName_Buyer
                myNewRowSupCreditNoteM("EInvoiceRegTIN_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceRegTIN_Supplier")
                myNewRowSupCreditNoteM("EInvoiceRegNumber_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceRegNumber_Supplier")
                ' IsMalaysian and the four registration numbers by type have no sheet columns.
                ' They keep the company settings values, even though the supplier name, TIN,
                ' registration number and registration type around them come from the sheet.
                myNewRowSupCreditNoteM("EInvoiceSupplierIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceSupplierIsMalaysian
                myNewRowSupCreditNoteM("EInvoiceSupplierRegType") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceSupplierRegType")
                myNewRowSupCreditNoteM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                myNewRowSupCreditNoteM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                myNewRowSupCreditNoteM("EInvoiceSupplierRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_BRN
                myNewRowSupCreditNoteM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                ' The sheet's SST value replaces the "NA" fallback from DoCalculate, so the column
                ' holds whatever the cell holds, including an empty value.
                myNewRowSupCreditNoteM("EInvoiceRegSSTNumber_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceRegSSTNumber_Supplier")
                ' The tourism tax number has no sheet column and keeps DoCalculate's value, which
                ' is "NA" when settings have none.
                myNewRowSupCreditNoteM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                myNewRowSupCreditNoteM("EInvoiceRegEmail_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceRegEmail_Supplier")
                ' The MSIC code and business activity description also keep the company settings
                ' values.
                myNewRowSupCreditNoteM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcSupCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                myNewRowSupCreditNoteM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcSupCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                myNewRowSupCreditNoteM("EInvoiceRegTIN_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegTIN_Buyer
                myNewRowSupCreditNoteM("EInvoiceRegNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegNumber_Buyer
                myNewRowSupCreditNoteM("EInvoiceBuyerIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceBuyerIsMalaysian
                myNewRowSupCreditNoteM("EInvoiceBuyerRegType") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegType
                myNewRowSupCreditNoteM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                myNewRowSupCreditNoteM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                myNewRowSupCreditNoteM("EInvoiceBuyerRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_BRN
                myNewRowSupCreditNoteM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceBuyerRegNumber_ARMY
                myNewRowSupCreditNoteM("EInvoiceRegSSTNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegSSTNumber_Buyer
                myNewRowSupCreditNoteM("EInvoiceRegEmail_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegEmail_Buyer
                ' All seven supplier address columns are read from the same first Excel row of the
                ' document.
                myNewRowSupCreditNoteM("EInvoiceAddressLine0_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine0_Supplier")
                myNewRowSupCreditNoteM("EInvoiceAddressLine1_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine1_Supplier")
                myNewRowSupCreditNoteM("EInvoiceAddressLine2_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine2_Supplier")
                myNewRowSupCreditNoteM("EInvoiceAddressPostalZone_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceAddressPostalZone_Supplier")
                myNewRowSupCreditNoteM("EInvoiceAddressCityName_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceAddressCityName_Supplier")
                myNewRowSupCreditNoteM("AcEInvoiceAddressStateID_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Supplier")
                myNewRowSupCreditNoteM("AcEInvoiceAddressCountryID_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Supplier")
                ' The buyer address keeps the settings values set in DoCalculate.
                myNewRowSupCreditNoteM("EInvoiceAddressLine0_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine0_Buyer
                myNewRowSupCreditNoteM("EInvoiceAddressLine1_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine1_Buyer
                myNewRowSupCreditNoteM("EInvoiceAddressLine2_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressLine2_Buyer
                myNewRowSupCreditNoteM("EInvoiceAddressPostalZone_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressPostalZone_Buyer
                myNewRowSupCreditNoteM("EInvoiceAddressCityName_Buyer") = paramMyAcSupCreditNoteM.EInvoiceAddressCityName_Buyer
                myNewRowSupCreditNoteM("AcEInvoiceAddressStateID_Buyer") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_Buyer
                myNewRowSupCreditNoteM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_Buyer
                ' The supplier contact number comes from the sheet, and the buyer contact number
                ' from settings.
                myNewRowSupCreditNoteM("EInvoiceRegContactNumber_Supplier") = paramAcSupCreditNoteMFromExcel.Rows(0)("EInvoiceRegContactNumber_Supplier")
                myNewRowSupCreditNoteM("EInvoiceRegContactNumber_Buyer") = paramMyAcSupCreditNoteM.EInvoiceRegContactNumber_Buyer
                myNewRowSupCreditNoteM("EInvoiceVersion") = paramMyAcSupCreditNoteM.EInvoiceVersion
                myNewRowSupCreditNoteM("AcEInvoiceDocumentTypeID") = paramMyAcSupCreditNoteM.AcEInvoiceDocumentTypeID
                myNewRowSupCreditNoteM("EInvoiceDocumentNumber") = paramMyAcSupCreditNoteM.EInvoiceDocumentNumber
                myNewRowSupCreditNoteM("EInvoiceValidationUUID_Original") = paramMyAcSupCreditNoteM.EInvoiceValidationUUID_Original
                myNewRowSupCreditNoteM("EInvoiceCancelReason") = paramMyAcSupCreditNoteM.EInvoiceCancelReason
                myNewRowSupCreditNoteM("EInvoiceDate") = paramMyAcSupCreditNoteM.EInvoiceDate
                ' The timestamp built in DoCalculate from the document date and the import time of
                ' day is saved as it is.
                myNewRowSupCreditNoteM("EInvoiceDateTime") = paramMyAcSupCreditNoteM.EInvoiceDateTime
                myNewRowSupCreditNoteM("EInvoiceIssuerDigitalSignature") = paramMyAcSupCreditNoteM.EInvoiceIssuerDigitalSignature
                myNewRowSupCreditNoteM("AcEInvoiceCurrencyID") = paramMyAcSupCreditNoteM.AcEInvoiceCurrencyID
                myNewRowSupCreditNoteM("EInvoiceCurrencyRate") = paramMyAcSupCreditNoteM.EInvoiceCurrencyRate
                myNewRowSupCreditNoteM("AcEInvoiceBillingFrequencyID") = paramMyAcSupCreditNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcSupCreditNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceBillingPeriodStartDate") = paramMyAcSupCreditNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcSupCreditNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceBillingPeriodEndDate") = paramMyAcSupCreditNoteM.EInvoiceBillingPeriodEndDate
                End If
                myNewRowSupCreditNoteM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcSupCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                myNewRowSupCreditNoteM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcSupCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                myNewRowSupCreditNoteM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcSupCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                myNewRowSupCreditNoteM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcSupCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                myNewRowSupCreditNoteM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcSupCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' The totals saved here are the ones recomputed after the line loop, not the zeros
                ' set before it.
                myNewRowSupCreditNoteM("EInvoiceTotalExcludingTax") = paramMyAcSupCreditNoteM.EInvoiceTotalExcludingTax
                myNewRowSupCreditNoteM("EInvoiceTotalIncludingTax") = paramMyAcSupCreditNoteM.EInvoiceTotalIncludingTax
                myNewRowSupCreditNoteM("EInvoiceTotalNetAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalNetAmount
                myNewRowSupCreditNoteM("EInvoiceTotalDiscountValue") = paramMyAcSupCreditNoteM.EInvoiceTotalDiscountValue
                myNewRowSupCreditNoteM("EInvoiceTotalFeeChargeAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalFeeChargeAmount
                myNewRowSupCreditNoteM("EInvoiceTotalTaxAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalTaxAmount
                myNewRowSupCreditNoteM("EInvoiceTotalPayableAmount") = paramMyAcSupCreditNoteM.EInvoiceTotalPayableAmount
                myNewRowSupCreditNoteM("EInvoiceRoundingAmount") = paramMyAcSupCreditNoteM.EInvoiceRoundingAmount
                myNewRowSupCreditNoteM("AcEInvoicePaymentModeID") = paramMyAcSupCreditNoteM.AcEInvoicePaymentModeID
                myNewRowSupCreditNoteM("EInvoiceSupplierBankAccountNumber") = paramMyAcSupCreditNoteM.EInvoiceSupplierBankAccountNumber
                myNewRowSupCreditNoteM("EInvoicePaymentTerms") = paramMyAcSupCreditNoteM.EInvoicePaymentTerms
                myNewRowSupCreditNoteM("EInvoicePrePaymentAmount") = paramMyAcSupCreditNoteM.EInvoicePrePaymentAmount
                If paramMyAcSupCreditNoteM.EInvoicePrePaymentDate Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoicePrePaymentDate") = paramMyAcSupCreditNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcSupCreditNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoicePrePaymentDateTime") = paramMyAcSupCreditNoteM.EInvoicePrePaymentDateTime
                End If
                myNewRowSupCreditNoteM("EInvoicePrePaymentReferenceNumber") = paramMyAcSupCreditNoteM.EInvoicePrePaymentReferenceNumber
                myNewRowSupCreditNoteM("EInvoiceBillReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceBillReferenceNumber
                myNewRowSupCreditNoteM("EInvoiceIsShippingRecipientApplicable") = paramMyAcSupCreditNoteM.EInvoiceIsShippingRecipientApplicable
                myNewRowSupCreditNoteM("EInvoiceIsBillingSameAsShipping") = paramMyAcSupCreditNoteM.EInvoiceIsBillingSameAsShipping
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientName") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientName
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientAddressLine0") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine0
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientAddressLine1") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine1
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientAddressLine2") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressLine2
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientAddressCityName") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientAddressCityName
                myNewRowSupCreditNoteM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcSupCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                myNewRowSupCreditNoteM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcSupCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientTIN") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientTIN
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientRegNumber") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientRegType") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegType
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                myNewRowSupCreditNoteM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcSupCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                myNewRowSupCreditNoteM("EInvoiceCustomsFormReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceCustomsFormReferenceNumber
                myNewRowSupCreditNoteM("EInvoiceIncoterms") = paramMyAcSupCreditNoteM.EInvoiceIncoterms
                myNewRowSupCreditNoteM("EInvoiceFreeTradeAgreement") = paramMyAcSupCreditNoteM.EInvoiceFreeTradeAgreement
                myNewRowSupCreditNoteM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcSupCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                myNewRowSupCreditNoteM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                myNewRowSupCreditNoteM("EInvoiceAdditionalDiscountAmount") = paramMyAcSupCreditNoteM.EInvoiceAdditionalDiscountAmount
                myNewRowSupCreditNoteM("EInvoiceAdditionalFeeAmount") = paramMyAcSupCreditNoteM.EInvoiceAdditionalFeeAmount
                myNewRowSupCreditNoteM("EInvoiceOtherChargesIsEnabled") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesIsEnabled
                myNewRowSupCreditNoteM("EInvoiceOtherChargesAmount") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesAmount
                myNewRowSupCreditNoteM("EInvoiceOtherChargesReason") = paramMyAcSupCreditNoteM.EInvoiceOtherChargesReason
                ' Submission and validation identifiers are saved as the empty strings DoCalculate
                ' set.
                myNewRowSupCreditNoteM("EInvoiceSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceSubmissionUUID
                myNewRowSupCreditNoteM("EInvoiceValidationUUID") = paramMyAcSupCreditNoteM.EInvoiceValidationUUID
                If paramMyAcSupCreditNoteM.EInvoiceValidationDateTime Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceValidationDateTime") = paramMyAcSupCreditNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcSupCreditNoteM.EInvoiceValidationDate Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceValidationDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceValidationDate") = paramMyAcSupCreditNoteM.EInvoiceValidationDate
                End If
                myNewRowSupCreditNoteM("EInvoiceValidationLink") = paramMyAcSupCreditNoteM.EInvoiceValidationLink
                myNewRowSupCreditNoteM("EInvoiceSubmissionDocumentUUID") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentUUID
                myNewRowSupCreditNoteM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                myNewRowSupCreditNoteM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                myNewRowSupCreditNoteM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                myNewRowSupCreditNoteM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                myNewRowSupCreditNoteM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                myNewRowSupCreditNoteM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceSubmissionRequestDate") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestDate
                End If
                myNewRowSupCreditNoteM("EInvoiceSubmissionRequestBy") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBy
                myNewRowSupCreditNoteM("EInvoiceSubmissionRequestBody") = paramMyAcSupCreditNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceSubmissionResponseDate") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseDate
                End If
                myNewRowSupCreditNoteM("EInvoiceSubmissionResponseBy") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBy
                myNewRowSupCreditNoteM("EInvoiceSubmissionResponseBody") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseBody
                myNewRowSupCreditNoteM("EInvoiceSubmissionResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseIsError
                myNewRowSupCreditNoteM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                myNewRowSupCreditNoteM("EInvoiceSubmissionResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorCode
                myNewRowSupCreditNoteM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                myNewRowSupCreditNoteM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                myNewRowSupCreditNoteM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionRequestDate") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestDate
                End If
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionRequestBy") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBy
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionRequestBody") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionResponseDate") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseDate
                End If
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionResponseBy") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBy
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionResponseBody") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseBody
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseIsError
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                myNewRowSupCreditNoteM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcSupCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcSupCreditNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceCancelRequestDate") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestDate
                End If
                myNewRowSupCreditNoteM("EInvoiceCancelRequestBy") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestBy
                myNewRowSupCreditNoteM("EInvoiceCancelRequestBody") = paramMyAcSupCreditNoteM.EInvoiceCancelRequestBody
                If paramMyAcSupCreditNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceCancelResponseDate") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseDate
                End If
                myNewRowSupCreditNoteM("EInvoiceCancelResponseBy") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseBy
                myNewRowSupCreditNoteM("EInvoiceCancelResponseBody") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseBody
                myNewRowSupCreditNoteM("EInvoiceCancelResponseIsError") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseIsError
                myNewRowSupCreditNoteM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                myNewRowSupCreditNoteM("EInvoiceCancelResponseErrorCode") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorCode
                myNewRowSupCreditNoteM("EInvoiceCancelResponseErrorMessage") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorMessage
                myNewRowSupCreditNoteM("EInvoiceCancelResponseErrorTarget") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorTarget
                myNewRowSupCreditNoteM("EInvoiceCancelResponseErrorDetails") = paramMyAcSupCreditNoteM.EInvoiceCancelResponseErrorDetails
                ' The process stamp is saved as 0 for a new document.
                myNewRowSupCreditNoteM("EInvoiceProcessStamp") = paramMyAcSupCreditNoteM.EInvoiceProcessStamp
                myNewRowSupCreditNoteM("EInvoiceProcessName") = paramMyAcSupCreditNoteM.EInvoiceProcessName
                myNewRowSupCreditNoteM("EInvoiceProcessBy") = paramMyAcSupCreditNoteM.EInvoiceProcessBy
                If paramMyAcSupCreditNoteM.EInvoiceProcessStartDate Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceProcessStartDate") = paramMyAcSupCreditNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcSupCreditNoteM.EInvoiceProcessEndDate Is Nothing Then
                    myNewRowSupCreditNoteM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    myNewRowSupCreditNoteM("EInvoiceProcessEndDate") = paramMyAcSupCreditNoteM.EInvoiceProcessEndDate
                End If
                myNewRowSupCreditNoteM("EInvoiceProcessLog") = paramMyAcSupCreditNoteM.EInvoiceProcessLog
                myNewRowSupCreditNoteM("EInvoiceSEPSelfServiceUrl") = paramMyAcSupCreditNoteM.EInvoiceSEPSelfServiceUrl
                myNewRowSupCreditNoteM("EInvoiceMatchType") = paramMyAcSupCreditNoteM.EInvoiceMatchType
                myNewRowSupCreditNoteM("EInvoiceMatchDocumentNo") = paramMyAcSupCreditNoteM.EInvoiceMatchDocumentNo
                myNewRowSupCreditNoteM("EInvoiceMatchReferenceNumber") = paramMyAcSupCreditNoteM.EInvoiceMatchReferenceNumber

                ' Advance cost amounts are saved as 0 and the method as an empty string.
                myNewRowSupCreditNoteM("DocumentItemAdvanceCostAmount") = paramMyAcSupCreditNoteM.DocumentItemAdvanceCostAmount
                myNewRowSupCreditNoteM("DocumentItemLocalAdvanceCostAmount") = paramMyAcSupCreditNoteM.DocumentItemLocalAdvanceCostAmount
                myNewRowSupCreditNoteM("AdvanceCostCalculationMethod") = paramMyAcSupCreditNoteM.AdvanceCostCalculationMethod

                ' Rows.Add marks the row as Added, which makes Update below run the generated
                ' INSERT for it.
                MyTableSupCreditNoteM.Rows.Add(myNewRowSupCreditNoteM)

                ' One detail row is added per line object, in list order.
                For Each myDetail In paramMyAcSupCreditNoteD
                    Dim myNewRowSupCreditNoteD As DataRow
                    myNewRowSupCreditNoteD = MyTableSupCreditNoteD.NewRow()

                    ' The GUID string created in DoCalculate is the detail key, and the header key
                    ' next to it links each line back to its document.
                    myNewRowSupCreditNoteD("AcSupCreditNoteDID") = myDetail.AcSupCreditNoteDID
                    myNewRowSupCreditNoteD("AcSupCreditNoteMID") = myDetail.AcSupCreditNoteMID
                    ' Item number and display sequence are both the 1-based position assigned in
                    ' DoCalculate.
                    myNewRowSupCreditNoteD("ItemNo") = myDetail.ItemNo
                    myNewRowSupCreditNoteD("ItemDisplaySeq") = myDetail.ItemDisplaySeq
                    myNewRowSupCreditNoteD("AcCompanyID") = myDetail.AcCompanyID
                    myNewRowSupCreditNoteD("AcStockID") = myDetail.AcStockID
                    myNewRowSupCreditNoteD("AcStockUOMID") = myDetail.AcStockUOMID
                    myNewRowSupCreditNoteD("ItemUnitPrice") = myDetail.ItemUnitPrice
                    myNewRowSupCreditNoteD("ItemQuantity") = myDetail.ItemQuantity
                    myNewRowSupCreditNoteD("ItemGrossTotal") = myDetail.ItemGrossTotal
                    myNewRowSupCreditNoteD("ItemDiscountType") = If(myDetail.ItemDiscountType Is Nothing, DBNull.Value, myDetail.ItemDiscountType)
                    myNewRowSupCreditNoteD("ItemDiscountAmount") = myDetail.ItemDiscountAmount
                    ' The object's ItemTaxInput is empty text and is saved as an empty string; the
                    ' "N" flag goes to ItemIsGSTInclusive instead.
                    myNewRowSupCreditNoteD("ItemTaxInput") = myDetail.ItemTaxInput
                    myNewRowSupCreditNoteD("ItemTaxAmount") = myDetail.ItemTaxAmount
                    myNewRowSupCreditNoteD("ItemTotalPrice") = myDetail.ItemTotalPrice
                    ' Every line row carries the header's currency rate.
                    myNewRowSupCreditNoteD("ItemCurrencyRate") = myDetail.ItemCurrencyRate
                    myNewRowSupCreditNoteD("ItemLocalGrossTotal") = myDetail.ItemLocalGrossTotal
                    myNewRowSupCreditNoteD("ItemLocalDiscountAmount") = myDetail.ItemLocalDiscountAmount
                    myNewRowSupCreditNoteD("ItemLocalTaxAmount") = myDetail.ItemLocalTaxAmount
                    myNewRowSupCreditNoteD("ItemLocalTotalPrice") = myDetail.ItemLocalTotalPrice
                    ' Optional text columns on the lines use the same Nothing-to-DBNull mapping.
                    myNewRowSupCreditNoteD("ItemRemark1") = If(myDetail.ItemRemark1 Is Nothing, DBNull.Value, myDetail.ItemRemark1)
                    ' ItemRemark2 is empty text, not Nothing, so it is saved as an empty string
                    ' rather than NULL.
                    myNewRowSupCreditNoteD("ItemRemark2") = If(myDetail.ItemRemark2 Is Nothing, DBNull.Value, myDetail.ItemRemark2)
                    ' MatchIsActive is "N" for every imported line.
                    myNewRowSupCreditNoteD("MatchIsActive") = myDetail.MatchIsActive
                    myNewRowSupCreditNoteD("MatchType") = If(myDetail.MatchType Is Nothing, DBNull.Value, myDetail.MatchType)
                    myNewRowSupCreditNoteD("MatchDocumentNo") = If(myDetail.MatchDocumentNo Is Nothing, DBNull.Value, myDetail.MatchDocumentNo)
                    myNewRowSupCreditNoteD("MatchItemNo") = myDetail.MatchItemNo
                    myNewRowSupCreditNoteD("SupplierSKU") = myDetail.SupplierSKU
                    myNewRowSupCreditNoteD("CreateBy") = If(myDetail.CreateBy Is Nothing, DBNull.Value, myDetail.CreateBy)
                    myNewRowSupCreditNoteD("CreateDate") = If(myDetail.CreateDate Is Nothing, DBNull.Value, myDetail.CreateDate)
                    myNewRowSupCreditNoteD("EditBy") = If(myDetail.EditBy Is Nothing, DBNull.Value, myDetail.EditBy)
                    myNewRowSupCreditNoteD("EditDate") = If(myDetail.EditDate Is Nothing, DBNull.Value, myDetail.EditDate)
                    myNewRowSupCreditNoteD("Stamp") = myDetail.Stamp

                    myNewRowSupCreditNoteD("AcLocationID") = myDetail.AcLocationID
                    myNewRowSupCreditNoteD("AcTaxID") = If(myDetail.AcTaxID Is Nothing, DBNull.Value, myDetail.AcTaxID)
                    myNewRowSupCreditNoteD("ItemIsGSTInclusive") = myDetail.ItemIsGSTInclusive
                    myNewRowSupCreditNoteD("ItemIsCapitalGoods") = myDetail.ItemIsCapitalGoods
                    ' The percent saved here is the AcTax rate used for the tax check in
                    ' DoCalculate, or 0 for a line without a tax code.
                    myNewRowSupCreditNoteD("ItemGSTPercent") = myDetail.ItemGSTPercent
                    myNewRowSupCreditNoteD("ItemUnitPriceInput") = myDetail.ItemUnitPriceInput
                    myNewRowSupCreditNoteD("ItemUnitPriceWithGST") = myDetail.ItemUnitPriceWithGST
                    myNewRowSupCreditNoteD("ItemUnitPriceWithoutGST") = myDetail.ItemUnitPriceWithoutGST
                    myNewRowSupCreditNoteD("ItemGrossTotalWithGST") = myDetail.ItemGrossTotalWithGST
                    myNewRowSupCreditNoteD("ItemGrossTotalWithoutGST") = myDetail.ItemGrossTotalWithoutGST
                    myNewRowSupCreditNoteD("ItemDiscountAmountWithGST") = myDetail.ItemDiscountAmountWithGST
                    myNewRowSupCreditNoteD("ItemDiscountAmountWithoutGST") = myDetail.ItemDiscountAmountWithoutGST
                    myNewRowSupCreditNoteD("ItemTotalPriceWithGST") = myDetail.ItemTotalPriceWithGST
                    myNewRowSupCreditNoteD("ItemTotalPriceWithoutGST") = myDetail.ItemTotalPriceWithoutGST
                    myNewRowSupCreditNoteD("ItemGSTAmount") = myDetail.ItemGSTAmount
                    myNewRowSupCreditNoteD("ItemLocalGSTAmount") = myDetail.ItemLocalGSTAmount
                    myNewRowSupCreditNoteD("ItemLocalGrossTotalWithGST") = myDetail.ItemLocalGrossTotalWithGST
                    myNewRowSupCreditNoteD("ItemLocalGrossTotalWithoutGST") = myDetail.ItemLocalGrossTotalWithoutGST
                    myNewRowSupCreditNoteD("ItemLocalDiscountAmountWithGST") = myDetail.ItemLocalDiscountAmountWithGST
                    myNewRowSupCreditNoteD("ItemLocalDiscountAmountWithoutGST") = myDetail.ItemLocalDiscountAmountWithoutGST
                    myNewRowSupCreditNoteD("ItemLocalTotalPriceWithGST") = myDetail.ItemLocalTotalPriceWithGST
                    myNewRowSupCreditNoteD("ItemLocalTotalPriceWithoutGST") = myDetail.ItemLocalTotalPriceWithoutGST
                    myNewRowSupCreditNoteD("AccountNoItem") = myDetail.AccountNoItem
                    myNewRowSupCreditNoteD("AccountNoGST") = myDetail.AccountNoGST
                    myNewRowSupCreditNoteD("AcAccountDepartmentID") = myDetail.AcAccountDepartmentID
                    myNewRowSupCreditNoteD("AcAccountJobID") = myDetail.AcAccountJobID
                    myNewRowSupCreditNoteD("ItemGSTAdjustmentAmount") = myDetail.ItemGSTAdjustmentAmount
                    myNewRowSupCreditNoteD("ItemGSTSystemAmount") = myDetail.ItemGSTSystemAmount
                    myNewRowSupCreditNoteD("ItemLocalGSTAdjustmentAmount") = myDetail.ItemLocalGSTAdjustmentAmount
                    myNewRowSupCreditNoteD("ItemLocalGSTSystemAmount") = myDetail.ItemLocalGSTSystemAmount
                    myNewRowSupCreditNoteD("AccountNoDeferredGST") = myDetail.AccountNoDeferredGST
                    myNewRowSupCreditNoteD("AcTariffID") = If(myDetail.AcTariffID Is Nothing, DBNull.Value, myDetail.AcTariffID)
                    myNewRowSupCreditNoteD("StockBarcode") = If(myDetail.StockBarcode Is Nothing, DBNull.Value, myDetail.StockBarcode)
                    myNewRowSupCreditNoteD("ItemRemark3") = If(myDetail.ItemRemark3 Is Nothing, DBNull.Value, myDetail.ItemRemark3)
                    myNewRowSupCreditNoteD("AcEInvoiceItemClassificationID") = If(myDetail.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myDetail.AcEInvoiceItemClassificationID)
                    ' The description is at most 300 characters, because DoCalculate cut it to
                    ' that length.
                    myNewRowSupCreditNoteD("EInvoiceItemDescription") = myDetail.EInvoiceItemDescription
                    myNewRowSupCreditNoteD("EInvoiceItemUnitPrice") = myDetail.EInvoiceItemUnitPrice
                    myNewRowSupCreditNoteD("AcEInvoiceItemTaxTypeID") = myDetail.AcEInvoiceItemTaxTypeID
                    myNewRowSupCreditNoteD("EInvoiceItemTaxRate") = myDetail.EInvoiceItemTaxRate
                    myNewRowSupCreditNoteD("EInvoiceItemTaxAmount") = myDetail.EInvoiceItemTaxAmount

                    myNewRowSupCreditNoteD("EInvoiceItemTaxExemptionDetails") = If(myDetail.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myDetail.EInvoiceItemTaxExemptionDetails)

                    myNewRowSupCreditNoteD("EInvoiceItemAmountExemptedFromTax") = myDetail.EInvoiceItemAmountExemptedFromTax
                    myNewRowSupCreditNoteD("EInvoiceItemSubTotal") = myDetail.EInvoiceItemSubTotal
                    myNewRowSupCreditNoteD("EInvoiceItemTotalExcludingTax") = myDetail.EInvoiceItemTotalExcludingTax
                    myNewRowSupCreditNoteD("EInvoiceItemQuantity") = myDetail.EInvoiceItemQuantity
                    myNewRowSupCreditNoteD("EInvoiceItemMeasurement") = If(myDetail.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myDetail.EInvoiceItemMeasurement)

                    myNewRowSupCreditNoteD("EInvoiceItemDiscountRate") = myDetail.EInvoiceItemDiscountRate
                    myNewRowSupCreditNoteD("EInvoiceItemDiscountAmount") = myDetail.EInvoiceItemDiscountAmount
                    myNewRowSupCreditNoteD("EInvoiceItemFeeChargeRate") = myDetail.EInvoiceItemFeeChargeRate
                    myNewRowSupCreditNoteD("EInvoiceItemFeeChargeAmount") = myDetail.EInvoiceItemFeeChargeAmount
                    myNewRowSupCreditNoteD("EInvoiceItemProductTariffCode") = If(myDetail.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myDetail.EInvoiceItemProductTariffCode)
                    myNewRowSupCreditNoteD("AcEInvoiceItemOriginCountryID") = If(myDetail.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myDetail.AcEInvoiceItemOriginCountryID)
                    myNewRowSupCreditNoteD("ItemAdvanceCostAmount") = myDetail.ItemAdvanceCostAmount
                    myNewRowSupCreditNoteD("ItemLocalAdvanceCostAmount") = myDetail.ItemLocalAdvanceCostAmount

                    ' Rows are added in list order, which is item number order.
                    MyTableSupCreditNoteD.Rows.Add(myNewRowSupCreditNoteD)
                Next

                ' The header is written before its lines. If the header insert throws, for example
                ' on a document number that already exists, no lines are written and the message
                ' comes back in paramError.
                myConnection.Open()
                ' A single transaction covers the header and all of its lines, so either the whole
                ' document is inserted or none of it is.
                Dim myTransaction As SqlClient.SqlTransaction = myConnection.BeginTransaction()
                Try
                    ' The select commands also get the transaction, because a command run on a
                    ' connection with a pending local transaction must be enlisted in it.
                    MyAdapterAcSupCreditNoteM.SelectCommand.Transaction = myTransaction
                    MyAdapterAcSupCreditNoteD.SelectCommand.Transaction = myTransaction
                    ' The insert commands are generated after the transaction starts, and each one
                    ' is enlisted in it.
                    MyAdapterAcSupCreditNoteM.InsertCommand = myCommandBuilderAcSupCreditNoteM.GetInsertCommand()
                    MyAdapterAcSupCreditNoteM.InsertCommand.Transaction = myTransaction
                    MyAdapterAcSupCreditNoteD.InsertCommand = myCommandBuilderAcSupCreditNoteD.GetInsertCommand()
                    MyAdapterAcSupCreditNoteD.InsertCommand.Transaction = myTransaction
                    ' The header is inserted first and the lines second, inside the same
                    ' transaction.
                    MyAdapterAcSupCreditNoteM.Update(MyTableSupCreditNoteM)
                    MyAdapterAcSupCreditNoteD.Update(MyTableSupCreditNoteD)
                    ' Commit makes both inserts permanent, and it is reached only after both
                    ' Update calls succeeded.
                    myTransaction.Commit()
                Catch
                    ' Rollback undoes the header insert when a later step fails, and Throw passes
                    ' the original exception on to the outer Catch, where its message becomes
                    ' paramError.
                    myTransaction.Rollback()
                    Throw
                End Try
            End Using

            ' Reached only after a commit.
            Success = True

        Catch ex As Exception
            ' The message comes from the step that failed, such as a key violation on the header
            ' insert. The caller wraps it in a new exception that ends the run.
            paramError = ex.Message
            Success = False
        End Try

        DoSaveToDatabase = Success
    End Function


    ''' <summary>
    ''' Posts a saved credit note by running pfPostSupCreditNoteEInvoice. It must be called only
    ''' after DoSaveToDatabase has succeeded for the same number. Returns False with the message on
    ''' any exception.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcSupCreditNoteM As AcSupCreditNoteM, ByRef paramError As String) As Boolean
        ' Stays False unless the procedure call completes without an exception.
        Dim Success As Boolean = False

        Try

            ' A separate connection is used rather than the class field. Posting is therefore
            ' independent of the lookup connection and of the save's transaction, which has
            ' already committed.
            Using myConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                myConnection.Open()

                ' Posting runs a stored procedure for one document number on its own connection.
                ' It runs after the save has been sent, so the procedure can read the rows just
                ' inserted.
                Dim myCommand As New SqlClient.SqlCommand("EXEC pfPostSupCreditNoteEInvoice @AcSupCreditNoteMID", myConnection)

                ' The command is plain text that runs EXEC, and the document number is passed as a
                ' parameter rather than joined into the text.
                myCommand.CommandType = CommandType.Text
                ' Ten minutes instead of the 30-second default, to allow for a long-running
                ' posting procedure.
                myCommand.CommandTimeout = 600

                ' AddWithValue takes its type from the .NET String, so the parameter is sent as
                ' nvarchar.
                myCommand.Parameters.AddWithValue("AcSupCreditNoteMID", paramMyAcSupCreditNoteM.AcSupCreditNoteMID)

                ' The returned row count is not checked; only an exception marks posting as
                ' failed. The result therefore depends on the procedure raising an error when it
                ' cannot post.
                myCommand.ExecuteNonQuery()

                ' Close is explicit here, and the Using block disposes the connection in any case,
                ' including when ExecuteNonQuery throws.
                myConnection.Close()
            End Using

            Success = True

        Catch ex As Exception
            ' The message, for example a SQL error raised inside the procedure, is returned for
            ' the caller to throw.
            paramError = ex.Message
            Success = False
        End Try

        DoPostingTransaction = Success
    End Function

    ''' <summary>
    ''' Required column names for the sheet. The order here is the order in which missing columns
    ''' are reported.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' Called once at the start of each run, before any file is checked.
        With FExpectedColumnList
            ' Clearing first means that refilling on every run leaves exactly the names listed
            ' below.
            .Clear()
            ' These are the header fields: document number, date, currency code and rate.
            .Add("AcSupCreditNoteMID")
            .Add("DocumentDate")
            .Add("CurrencyCode")
            .Add("CurrencyRate")
            ' The line amount and text columns follow. ItemGrossTotal and ItemTotalPrice are only
            ' compared with computed values and are never stored.
            .Add("ItemRemark1")
            .Add("ItemUnitPrice")
            .Add("ItemQuantity")
            .Add("ItemGrossTotal")
            .Add("ItemDiscountAmount")
            ' TaxType, MatchDocumentNo, the classification and the e-invoice tax type are each
            ' read into both the header table and the line table.
            .Add("TaxType")
            .Add("ItemTaxAmount")
            .Add("ItemTotalPrice")
            .Add("MatchDocumentNo")
            .Add("AcEInvoiceItemClassificationID")
            .Add("AcEInvoiceItemTaxTypeID")
            ' The 14 supplier e-invoice columns from here to the end are copied into the header
            ' table. For each document they are saved straight from the sheet's first row.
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
        End With
    End Sub

    ''' <summary>
    ''' Checks that the first table holds every expected column and collects the missing names. Any
    ''' exception, such as a data set with no tables, returns False. In that case the list may be
    ''' empty, so the logged message names no columns.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        ' The default is False, so any path that does not reach the count result reports a bad
        ' layout.
        Dim isValidColumns As Boolean = False

        Try
            ' Counts missing names; zero means every expected column is present.
            Dim NotFound As Integer = 0

            ' Columns present in the sheet but not in the list are ignored; only missing names
            ' fail the check.
            For Each xColName As String In FExpectedColumnList
                ' Names are added to the caller's list, so the list must be passed in empty.
                If dsExcelImported.Tables(0).Columns.IndexOf(xColName) < 0 Then
                    NotFound += 1
                    paramColumnsNotFound.Add(xColName)
                End If
            Next

            ' Example: a sheet without CurrencyRate and TaxType gives NotFound = 2 and returns
            ' False, and the caller reports the two names in list order.
            If NotFound = 0 Then
                isValidColumns = True
            Else
                isValidColumns = False
            End If

        Catch ex As Exception
            ' When the data set has no first table, Tables(0) throws. The caller then moves the
            ' file to Error exactly as it does for a missing column.
            isValidColumns = False
        End Try

        IsValidExcelColumns = isValidColumns
    End Function

End Class
