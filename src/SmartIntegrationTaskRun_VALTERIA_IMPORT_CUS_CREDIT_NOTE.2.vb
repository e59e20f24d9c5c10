Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports ValbeRo.EldeNix.DynaMod.Models
Imports SmartAccLibrary.SmartAcc.IO
''' <summary>
''' Imports credit notes from spreadsheets in ImportPath for the fixed customer "CASH". A file goes
''' to "Processed" or "Error" under the same folder. A document number already in AcCusCreditNoteM
''' is skipped, so the same file can be imported again without creating duplicates.
''' </summary>
Public Class SmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Connection object for this run. DoSyncData replaces it with a new instance at the start of
    ''' each run. It is then handed to the company setting and the location query, and DoCalculate
    ''' uses it for its customer lookups. Saving and posting do not use it; they open their own
    ''' connections.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Filled by DoSyncData, either from the company setting or from the AcLocation table.
    ''' DoCalculate reads it for every note header, so it must be resolved before the first document
    ''' is built.
    ''' </summary>
    Private _AcLocationID As String = ""
    ''' <summary>
    ''' DoInit_ExpectedColumnList fills this list and IsValidExcelColumns reads it. It holds the
    ''' header names a file needs before any row is read.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Header texts must match the spreadsheet headers after surrounding spaces are trimmed,
    ''' because the rows are read by these names.
    ''' </summary>
    Private colNameDocDate As String = "System Log Date"
    ''' <summary>
    ''' Spreadsheet rows that share this value form one credit note. The value becomes the header
    ''' ID, the e-invoice document number and the parent key on each line.
    ''' </summary>
    Private colNameDocNumber As String = "Doc No."
    ''' <summary>
    ''' Read only by the classification rule. The fee head text itself is not stored on the note or
    ''' its lines.
    ''' </summary>
    Private colNameFeeType As String = "Fee Head Name"
    ''' <summary>
    ''' Stored as DocumentYourReference when a matching invoice exists, and as "NA" when none is
    ''' found.
    ''' </summary>
    Private colNameDocRefNum As String = "Invoice Number"
    ''' <summary>
    ''' Becomes ItemRemark1 on each line and, cut to 300 characters, the e-invoice item description.
    ''' </summary>
    Private colNameDocItemRemark As String = "Description"
    ''' <summary>
    ''' Each row's value becomes the unit price of a line with quantity 1. An empty cell gives a
    ''' zero-priced line.
    ''' </summary>
    Private colNameDocItemCreditAmount As String = "Credit Amount"

    ''' <summary>
    ''' Adds nothing to the base behaviour. The import work itself is in DoSyncData below.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' Visual Basic requires the base constructor call to be the first statement, so the task
        ' ID is assigned after it.
        MyBase.New
        ' This ID ties the class to its integration task entry.
        AcIntegrationTaskMID = IntegrationTaskEnum.VALTERIA_IMPORT_CUS_CREDIT_NOTE
    End Sub

    ''' <summary>
    ''' Runs one import pass. It checks the location and the default customer, then works through
    ''' each matching file. For each file it reads the first sheet, checks the headers, and for each
    ''' new document number it builds, saves and posts one credit note, then moves the file. The
    ''' caller sees the outcome only through SyncStatus and SyncErrorLog.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base implementation runs first, before the column list, connection and settings for
        ' this run are prepared.
        MyBase.DoSyncData()

        Dim strLogDateTime As String = DateAndTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim tmpTransferCount As Integer = 0
        Dim strLastProcessDoc As String = String.Empty

        ' Only this ID is checked for existence before files are processed. DoCalculate uses its
        ' own "CASH" literal.
        Dim strDefaultCustID As String = "CASH"

        '================================================================
        DoInit_ExpectedColumnList()

        ' Built from the task's connection string, so each run starts with a fresh connection
        ' object and does not reuse the one from an earlier run.
        myConnection = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        ' Created once per run and shared by all notes in it. It supplies the location, the
        ' accounts, department and job, and the supplier e-invoice fields.
        Dim MyCompanySetting As New SmartCompanySystemSetting(Me.AcCompanyID, myConnection)
        ' Created once per run and passed unchanged into DoCalculate for every document.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)
        ' The company setting's location is preferred. The AcLocation table is queried only when
        ' that setting is empty.
        _AcLocationID = MyCompanySetting.AcLocationID

        ' Every step below runs inside this Try. An exception from a library call, a parse or a
        ' thrown message therefore ends the whole run rather than only the current file.
        Try
            Dim mySmartIntegrationManager As New SmartIntegrationManager(Me.myDBConnection.DBConnectionString)

            Dim intFileCounter As Integer = 0
            ' Set only when a file is rejected for missing headers. Later files are still
            ' processed, but the flag turns the final status to Failed.
            Dim blnHasFailedFile As Boolean = False
            Dim intFileTotal As Integer = 0

            ' If this folder does not exist, GetFiles throws. The outer catch then marks the run
            ' Failed with that message.
            Dim SourceFolder As String = Me.ImportPath
            ' Used as the GetFiles search pattern, so it may contain the wildcards that method
            ' accepts.
            Dim strFileFormat As String = Me.FileFormatFileName
            ' Combine only builds the path. The folder is created just before the first file is
            ' moved into it.
            Dim DestFolderErr As String = System.IO.Path.Combine(SourceFolder, "Error")
            ' Built the same way as the error folder and created only when a file first needs to
            ' go there.
            Dim DestFolder As String = System.IO.Path.Combine(SourceFolder, "Processed")

            ' Only the top folder is searched, so files already moved into "Processed" or "Error"
            ' below it are not picked up again.
            Dim strFiles() As String = System.IO.Directory.GetFiles(SourceFolder, strFileFormat, System.IO.SearchOption.TopDirectoryOnly)
            ' Files are processed in name order as sorted by the current culture.
            Array.Sort(strFiles)

            ' The file list is captured once, so files added to the folder during the run wait
            ' until the next run.
            intFileTotal = strFiles.Length
            ' The progress bar counts files, so its maximum is 0 when the folder has no matching
            ' files.
            pbarMaster.Properties.Maximum = intFileTotal
            ' Starts at zero and rises by one just before each file is handled. With 3 files it
            ' reads 1, 2 and then 3 as each file begins.
            pbarMaster.Position = 0

            ' Left True unless a check fails. A failed check also throws at once, so the file loop
            ' is reached only with this still True.
            Dim tmpDoProcess As Boolean = True

            ' Location and customer checks run only when at least one file is present. With no
            ' files the run ends as Success without touching the database.
            If intFileTotal > 0 Then
                ' Holds at most the single location message, which becomes the exception text.
                Dim sbLocationError As New System.Text.StringBuilder

                If String.IsNullOrEmpty(_AcLocationID) Then
                    ' No ORDER BY is given, so when the company has several locations, which one
                    ' is taken is not fixed.
                    Dim cmdLocation As New SymeTra("SELECT AcLocationID FROM AcLocation WHERE AcCompanyID = @AcCompanyID#s")
                    cmdLocation.SetParameter("AcCompanyID", Me.AcCompanyID, True)
                    Dim dtLocation As DataTable = cmdLocation.ExecuteDataTable(myConnection)
                    ' An empty result leaves the ID empty, and the existence check that follows
                    ' then fails the run.
                    If dtLocation.Rows.Count > 0 Then
                        ' Only the first returned row is used.
                        _AcLocationID = dtLocation.Rows(0)("AcLocationID").ToString
                    End If
                End If

                ' An empty or unknown location stops the whole run before any file is read.
                If Not SmartIntegrationLib.IsLocationExists(_AcLocationID, Me.myDBConnection) Then
                    ' The same text is written to the visible log and into the exception message,
                    ' so it appears in both places.
                    DoAddLog(String.Format("Location ID: {0} not found.", _AcLocationID))
                    sbLocationError.AppendLine(String.Format("Location ID: {0} not found.", _AcLocationID))
                    ' Setting Failed here triggers the throw right after this block.
                    SyncStatus = SyncStatusEnum.Failed
                    tmpDoProcess = False
                End If

                ' The throw carries the message to the outer catch, which marks the run Failed and
                ' appends it to SyncErrorLog.
                If SyncStatus = SyncStatusEnum.Failed Then
                    Throw New Exception(sbLocationError.ToString)
                End If

                ' Holds at most the single customer message. It is kept separate from the location
                ' builder so each throw carries only its own text.
                Dim sbCustomerError As New System.Text.StringBuilder

                ' All notes use this customer, so it must exist before any file is processed.
                If Not SmartIntegrationLib.IsExists_AcCustomerID(strDefaultCustID, Me.myDBConnection) Then
                    ' The message names the default customer ID that was looked up.
                    DoAddLog(String.Format("Customer ID: {0} not found.", strDefaultCustID))
                    sbCustomerError.AppendLine(String.Format("Customer ID: {0} not found.", strDefaultCustID))
                    SyncStatus = SyncStatusEnum.Failed
                    tmpDoProcess = False
                End If

                ' Reached only when the location check passed, because a location failure has
                ' already thrown.
                If SyncStatus = SyncStatusEnum.Failed Then
                    Throw New Exception(sbCustomerError.ToString)
                End If
            End If

            ' A second guard: both failure paths above already throw before this point.
            If tmpDoProcess Then
                ' Each pass handles one file from start to finish: read, header check, documents,
                ' then the move to Processed or Error.
                For Each strFile As String In strFiles
                    ' Status is reset to Success for each file, and the outer catch overrides it
                    ' with Failed when the run stops.
                    SyncStatus = SyncStatusEnum.Success
                    ' Used only for the progress text. The first file shows as 1.
                    intFileCounter += 1
                    tmpTransferCount += 1

                    ' Counts use the "n0" format, so with a culture that groups by comma, file
                    ' 1234 of 2000 shows as [1,234/2,000 files].
                    lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", strFile, intFileCounter.ToString("n0"), intFileTotal.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    ' Raised before the file's work starts, so the bar counts the file now in
                    ' progress, not only the finished ones.
                    pbarMaster.Position += 1
                    ' DoEvents lets the form repaint the label and progress bar during the long
                    ' loop on the UI thread.
                    Application.DoEvents()

                    ' Built fresh for each file, so the log entry for a rejected file holds only
                    ' that file's missing headers.
                    Dim sbFileError As New System.Text.StringBuilder

                    ' A new reader for each file, so nothing imported from one file carries over
                    ' to the next.
                    Dim myExcelLib As New SmartExcelLib
                    ' If the read throws, control goes straight to the outer catch and the file
                    ' stays in the source folder.
                    myExcelLib.DoImportFile(strFile, True)
                    ' Only the first table of the imported DataSet is read.
                    Dim dsExcelImported As DataSet = myExcelLib.DatasetForProcessing

                    ' Headers are trimmed before validation, so " Doc No. " still matches the
                    ' expected name.
                    For Each pColumn As DataColumn In dsExcelImported.Tables(0).Columns
                        ' Renaming changes the names rows are looked up by. It therefore has to
                        ' happen before validation, filtering and ToTable, which all use the
                        ' trimmed names.
                        pColumn.ColumnName = pColumn.ColumnName.Trim
                    Next

                    ' A new list for each file. IsValidExcelColumns adds each missing header name
                    ' to it.
                    Dim lstColumnsNotFound As New List(Of String)
                    ' Missing columns are written both to the file log and to SyncErrorLog, one
                    ' name per line.
                    If Not IsValidExcelColumns(dsExcelImported, lstColumnsNotFound) Then
                        ' The blank line separates this block from earlier log text. vbCrLf puts
                        ' the file name and the "Columns must exists for:" heading on separate
                        ' lines.
                        sbFileError.AppendLine()
                        sbFileError.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", strFile, vbCrLf))
                        ' The same heading goes into SyncErrorLog, so the caller sees which file
                        ' was rejected even though the run continues.
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", strFile, vbCrLf))

                        ' Missing names are written in the order of the expected list, one per
                        ' line, under the heading.
                        For Each strColumnName As String In lstColumnsNotFound
                            sbFileError.AppendLine(String.Format("{0}", strColumnName))
                            SyncErrorLog.AppendLine(String.Format("{0}", strColumnName))
                        Next

                        ' Written to the visible log once, as a single block, after every missing
                        ' name has been added.
                        DoAddLog(sbFileError.ToString)

                        ' Created only on demand, so a run with no rejected file creates no Error
                        ' folder.
                        If Not System.IO.Directory.Exists(DestFolderErr) Then
                            System.IO.Directory.CreateDirectory(DestFolderErr)
                        End If

                        Try
                            ' Copy with overwrite followed by Delete acts as a move that replaces
                            ' a file of the same name already in the target folder.
                            System.IO.File.Copy(strFile, System.IO.Path.Combine(DestFolderErr, System.IO.Path.GetFileName(strFile)), True)
                            ' Delete runs only after the copy succeeds. If the copy fails, the
                            ' source file stays where it was.
                            System.IO.File.Delete(strFile)
                        Catch ex As Exception
                            ' A failed move is recorded in SyncErrorLog but does not stop the run.
                            ' The file stays in the source folder and is read again on the next
                            ' run.
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", DestFolderErr, ex.Message))
                        End Try
                        ' Lets the remaining files be processed while still forcing a Failed
                        ' status at the end.
                        blnHasFailedFile = True
                        ' Skips all document work for this file and moves on to the next one.
                        Continue For
                    End If

                    ' Field(Of String) needs a text or empty column. Duplicates are removed so
                    ' each document number is handled once per file.
                    Dim lstDocNumber As List(Of String) = (From row As DataRow In dsExcelImported.Tables(0).Rows
                                                           Select row.Field(Of String)(colNameDocNumber)).Distinct.ToList

                    ' Counts documents within this file only and is used only for the progress
                    ' label.
                    Dim intDocCounter As Integer = 0
                    ' With 12 distinct numbers in a sheet, the third document shows as [3/12
                    ' documents].
                    Dim intDocTotal As Integer = lstDocNumber.Count

                    ' Each distinct number creates at most one credit note, because the inner
                    ' master loop leaves after the first save and post.
                    For Each strDocNumber As String In lstDocNumber
                        intDocCounter += 1

                        ' The label shows the document number being processed along with its
                        ' position in the file.
                        lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", strDocNumber, intDocCounter.ToString("n0"), intDocTotal.ToString("n0"))
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        ' The existence check is the only guard against duplicates. A note that
                        ' was saved but whose posting then failed already exists, so a later run
                        ' skips it and does not post it again.
                        If Not SmartIntegrationLib.IsExists_AcCusCreditNoteMID(strDocNumber, Me.myDBConnection) Then
                            ' Logged only for numbers not yet in AcCusCreditNoteM. Existing ones
                            ' take the skip branch and log there.
                            DoAddLog(String.Format("Creating New Document: {0}", strDocNumber))
                            Application.DoEvents()

                            ' The master and detail views both filter the same sheet by document
                            ' number, using the same filter text.
                            Dim dvMaster As New DataView(dsExcelImported.Tables(0))
                            ' The command object here is used only to build filter text. The
                            ' document number is bound as a parameter and then rendered into the
                            ' RowFilter string by GenerateScript.
                            Dim cmdFilter As New SymeTra(String.Format("[{0}] = @DocumentNumber#s", colNameDocNumber))
                            ' This is the same number that was just checked for existence, so the
                            ' filtered rows are the ones that make up the new note.
                            cmdFilter.SetParameter("DocumentNumber", strDocNumber, True)
                            ' The column name is bracketed because "Doc No." contains a space and
                            ' a dot, which a DataView filter cannot take unbracketed.
                            dvMaster.RowFilter = cmdFilter.GenerateScript(False)

                            ' These three columns are the header-level values. Fee head,
                            ' description and credit amount are read separately, per line.
                            Dim strMasterColumns() As String = {colNameDocDate, colNameDocNumber, colNameDocRefNum}
                            ' ToTable with distinct = True keeps one row per distinct combination
                            ' of date, number and invoice number. If the rows of one document
                            ' disagree on date or invoice number, the loop still stops after its
                            ' first pass, so the note is saved once. That pass hands the whole
                            ' dtMaster and the whole dtDetail to DoCalculate.
                            Dim dtMaster As DataTable = dvMaster.ToTable(True, strMasterColumns)

                            ' Each master row's values are logged here. DoCalculate reads the same
                            ' values again from dtMaster on its own.
                            For Each pRowM As DataRow In dtMaster.Rows
                                ' The date is logged as the raw cell text. Only DoCalculate parses
                                ' it into a DateTime.
                                Dim strDocumentDate As String = pRowM(colNameDocDate).ToString
                                ' The logged customer is the default that was checked for
                                ' existence at the start of the run.
                                Dim strCustomerID As String = strDefaultCustID
                                Dim strDocumentNumber As String = pRowM(colNameDocNumber).ToString
                                ' The logged reference is the spreadsheet value. DoCalculate may
                                ' replace it with "NA" before saving.
                                Dim strDocumentRefNumber As String = pRowM(colNameDocRefNum).ToString

                                DoAddLog(String.Format("Document Date: {0}", strDocumentDate))
                                DoAddLog(String.Format("Customer ID : {0}", strCustomerID))
                                DoAddLog(String.Format("Credit Note(CN) Number : {0}", strDocumentNumber))
                                DoAddLog(String.Format("Ref. Document Number : {0}", strDocumentRefNumber))
                                Application.DoEvents()

                                ' A second view on the same sheet with the same filter, so the
                                ' detail rows are exactly the rows of this document.
                                Dim dvDetail As New DataView(dsExcelImported.Tables(0))
                                ' GenerateScript is called again, giving the same filter
                                ' expression that was applied to the master view.
                                dvDetail.RowFilter = cmdFilter.GenerateScript(False)

                                ' Only these three columns reach the lines. Date, number and
                                ' invoice come from the header.
                                Dim strDetailColumns() As String = {colNameFeeType, colNameDocItemRemark, colNameDocItemCreditAmount}
                                ' With distinct = False, identical spreadsheet rows stay as
                                ' separate lines of the note.
                                Dim dtDetail As DataTable = dvDetail.ToTable(False, strDetailColumns)

                                ' Log item numbers start at 1 and follow dtDetail order, which
                                ' matches the ItemNo that DoCalculate assigns.
                                Dim intItemNo As Integer = 0
                                ' This loop only writes to the log. DoCalculate computes the same
                                ' values again from dtDetail, so any change to the price or
                                ' classification rules must be made in both places.
                                For Each pRowD As DataRow In dtDetail.Rows
                                    intItemNo += 1

                                    ' A blank cell reads as an empty string, because ToString on
                                    ' DBNull gives empty text.
                                    Dim strItemRemark As String = pRowD(colNameDocItemRemark).ToString
                                    ' Quantity is fixed at 1, so a line's amount equals its credit
                                    ' amount. For 150.00, the log shows Quantity 1, Unit Price
                                    ' 150.00 and Amount 150.00.
                                    Dim decQuantity As Decimal = 1
                                    Dim decUnitPrice As Decimal = 0
                                    ' The credit-amount text is converted with the current
                                    ' culture. An empty cell gives 0, and non-numeric text throws
                                    ' outside DoCalculate, which ends the run.
                                    If Not String.IsNullOrEmpty(pRowD(colNameDocItemCreditAmount).ToString) Then
                                        ' The same value is converted again inside DoCalculate, so
                                        ' a bad cell fails here first, before any note is built.
                                        decUnitPrice = Convert.ToDecimal(pRowD(colNameDocItemCreditAmount).ToString)
                                    End If
                                    ' Discount, tax code and tax amount are shown as zero or empty
                                    ' because the saved lines carry none of them.
                                    Dim decDiscount As Decimal = 0
                                    Dim strTax As String = String.Empty
                                    Dim decTaxAmount As Decimal = 0
                                    ' Quantity 1 times the unit price, so Amount always equals
                                    ' Unit Price in this log.
                                    Dim decAmount As Decimal = decQuantity * decUnitPrice
                                    ' The fee head is trimmed and lower-cased before comparison,
                                    ' so " Tuition Fee " gets "010". Every other fee head,
                                    ' including an empty one, gets "022". The same rule is
                                    ' repeated for the saved line.
                                    Dim strClassification As String = CStr(IIf(pRowD(colNameFeeType).ToString.Trim.ToLower.Equals("tuition fee"), "010", "022"))

                                    ' The "N0" and "N2" formats show quantity as a whole number
                                    ' and money with two decimals, so 1 shows as 1 and 150 as
                                    ' 150.00.
                                    DoAddLog(String.Format("   Item No: {0}", intItemNo.ToString))
                                    DoAddLog(String.Format("   Item Remark 1 : {0}", strItemRemark))
                                    ' Quantity is printed with no decimal places, since it is
                                    ' fixed at 1.
                                    DoAddLog(String.Format("   Quantity : {0}", decQuantity.ToString("N0")))
                                    DoAddLog(String.Format("   Unit Price : {0}", decUnitPrice.ToString("N2")))
                                    DoAddLog(String.Format("   Discount : {0}", decDiscount.ToString("N2")))
                                    DoAddLog(String.Format("   Tax : {0}", strTax))
                                    DoAddLog(String.Format("   TaxAmt : {0}", decTaxAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Amount : {0}", decAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Classification : {0}", strClassification))
                                    Application.DoEvents()
                                Next

                                ' An empty holder. On success, DoCalculate replaces it through
                                ' ByRef with the built header.
                                Dim myAcCusCreditNoteM As New SmartAcc.DynaMod.Models.AcCusCreditNoteM
                                ' An empty holder. On success, DoCalculate replaces it through
                                ' ByRef with the built lines.
                                Dim myAcCusCreditNoteD As New List(Of SmartAcc.DynaMod.Models.AcCusCreditNoteD)

                                ' Filled by DoCalculate only when it returns False. The throw
                                ' below then carries the text to the outer catch.
                                Dim strCalculateError As String = String.Empty
                                If Not DoCalculate(dtMaster, dtDetail, myAcCusCreditNoteM, myAcCusCreditNoteD, MyCompanySetting, myEInvoiceApiClient, strCalculateError) Then
                                    ' A throw here, at save or at posting leaves the try block.
                                    ' The remaining documents and files are abandoned, and the
                                    ' current file stays in the source folder. Notes already saved
                                    ' from this file stay in the database and are skipped on the
                                    ' next run.
                                    Throw New Exception(strCalculateError)
                                End If

                                ' The label changes from document progress to the save step for
                                ' the same number.
                                lblProgress.Text = String.Format("Saving document: {0}...", strDocNumber)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                ' Filled only when the save fails. It then becomes the exception
                                ' message.
                                Dim strSaveError As String = String.Empty
                                ' Save and posting use separate connections, and posting runs only
                                ' after the save has returned. A posting failure leaves an
                                ' unposted note that the existence check will skip on later runs.
                                If Not DoSaveToDatabase(myAcCusCreditNoteM, myAcCusCreditNoteD, strSaveError) Then
                                    Throw New Exception(strSaveError)
                                End If

                                ' Shown only after the header and lines are committed.
                                lblProgress.Text = String.Format("Posting document: {0}...", strDocNumber)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim strPostError As String = String.Empty
                                ' The posting procedure receives the header just saved, identified
                                ' by its ID.
                                If Not DoPostingTransaction(myAcCusCreditNoteM, strPostError) Then
                                    Throw New Exception(strPostError)
                                End If
                                ' Leaves the master loop once the note is saved and posted,
                                ' whatever rows dtMaster still holds.
                                Exit For
                            Next
                        Else
                            ' A skipped document still counts in the progress total, and the file
                            ' is later moved to Processed as usual.
                            DoAddLog(String.Format("Record skipped due to Document already exists: {0}", strDocNumber))
                            Application.DoEvents()
                        End If
                    Next

                    ' A file reaches "Processed" even when every document in it was skipped as
                    ' already existing.
                    If Not System.IO.Directory.Exists(DestFolder) Then
                        ' Created on demand, the first time a file finishes its documents.
                        System.IO.Directory.CreateDirectory(DestFolder)
                    End If

                    Try
                        ' If the copy or delete fails, the error is only logged and the status
                        ' stays unchanged. A file left in the source folder is read again next
                        ' run, where its existing documents are skipped.
                        System.IO.File.Copy(strFile, System.IO.Path.Combine(DestFolder, System.IO.Path.GetFileName(strFile)), True)
                        ' Delete runs only after the copy succeeds, so a failed copy leaves the
                        ' source file in place.
                        System.IO.File.Delete(strFile)
                    Catch ex As Exception
                        ' Written only to the visible log, not to SyncErrorLog, unlike a failed
                        ' move into the Error folder.
                        DoAddLog(ex.Message)
                        Application.DoEvents()
                    End Try
                Next
            End If

            ' Shown only when the Try block completes. The catch sets its own text.
            lblProgress.Text = "Process completed."
            Application.DoEvents()
            ' Reached only when no exception escaped, so any error in the loop skips this and
            ' leaves the status Failed. A file rejected for missing columns also fails the run.
            SyncStatus = If(blnHasFailedFile, SyncStatusEnum.Failed, SyncStatusEnum.Success)

        Catch ex As Exception
            ' Every message thrown above ends up here as a single line in SyncErrorLog.
            lblProgress.Text = "Process completed with errors."
            ' Set to Failed whatever status the current file had reached before the exception.
            SyncStatus = SyncStatusEnum.Failed
            ' Only the message text is kept. The exception type and stack are not written to
            ' SyncErrorLog.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub


    ''' <summary>
    ''' Builds a credit-note header and its lines in memory. The only database reads are the invoice
    ''' and customer lookups. Every row of paramCusCreditNoteM is processed, but the ByRef outputs
    ''' are overwritten on each pass, so with several rows only the note from the last row comes
    ''' back. Every row of paramCusCreditNoteD goes into the note whatever master row is being
    ''' built. Any exception is caught, and the method returns False with paramError set instead of
    ''' throwing.
    ''' </summary>
    Private Function DoCalculate(paramCusCreditNoteM As DataTable, paramCusCreditNoteD As DataTable, ByRef paramAcCusCreditNoteM As SmartAcc.DynaMod.Models.AcCusCreditNoteM, ByRef paramAcCusCreditNoteD As List(Of SmartAcc.DynaMod.Models.AcCusCreditNoteD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Stays False until every master row has been built without an exception.
        Dim tmpResult As Boolean = False

        Try
            ' Every header and line is stamped with this fixed user for both create and edit.
            Dim strUserID As String = "SMART"
            ' One timestamp for the whole call, so the header and all its lines get identical
            ' create and edit times.
            Dim dtmNow As DateTime = Now

            ' In practice this table comes from the filtered master view in DoSyncData, so its
            ' rows all share one document number.
            For Each pRowM As DataRow In paramCusCreditNoteM.Rows

                Dim strAcCompanyID As String = Me.AcCompanyID
                ' Read with ToString, so a blank cell gives an empty ID rather than Nothing.
                Dim strDocumentNumber As String = pRowM(colNameDocNumber).ToString
                Dim strDocumentDateString As String = pRowM(colNameDocDate).ToString
                ' This is the spreadsheet value before the invoice check below can replace it with
                ' "NA".
                Dim strDocumentRefNumber As String = pRowM(colNameDocRefNum).ToString

                ' The date text must match "d-MMM-yyyy" with English month names, for example
                ' "5-Mar-2024" or "15-Mar-2024". Any other layout throws FormatException, and the
                ' whole run stops through the throw in DoSyncData.
                Dim dteDocumentDate As DateTime = DateTime.ParseExact(strDocumentDateString, "d-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture)

                ' Copied from the field that DoSyncData resolved and checked before any file was
                ' read.
                Dim strAcLocationID As String = _AcLocationID
                ' Customer and term are fixed to "CASH" here and do not read strDefaultCustID.
                ' DoSyncData checks only that variable for existence, so a change to the default
                ' customer must be made in both places.
                Dim strAcCustomerID As String = "CASH"
                ' The term is fixed to "CASH" for every note, separate from the customer ID
                ' although the value is the same.
                Dim strAcTermID As String = "CASH"

                ' If the referenced invoice number is not found in the invoices, "NA" is stored as
                ' the reference instead of the spreadsheet value.
                If Not SmartIntegrationLib.IsExists_AcCusInvoiceMID(strDocumentRefNumber, Me.myDBConnection) Then
                    strDocumentRefNumber = "NA"
                End If

                ' Declared for each master row, so each pass builds its own header object.
                Dim paramMyAcCusCreditNoteM As SmartAcc.DynaMod.Models.AcCusCreditNoteM

                Dim paramMyAcCusCreditNoteD As List(Of SmartAcc.DynaMod.Models.AcCusCreditNoteD)

                ' A new header for each row, filled field by field in the With block below.
                paramMyAcCusCreditNoteM = New SmartAcc.DynaMod.Models.AcCusCreditNoteM
                paramMyAcCusCreditNoteD = New List(Of SmartAcc.DynaMod.Models.AcCusCreditNoteD)

                ' A local name for the same company setting object that was passed in. Nothing is
                ' copied.
                Dim MyCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' The customer record is loaded for every note. It supplies the ship-to fields and
                ' all buyer e-invoice fields.
                Dim MyCusMaster As New SmartAcc.DynaMod.Models.AcCustomer(strAcCustomerID, myConnection)

                ' The With block sets every header field. The totals are first set as zeros and
                ' are overwritten after the lines are built.
                With paramMyAcCusCreditNoteM
                    'Master
                    .AcCusCreditNoteMID = strDocumentNumber
                    ' Fixed to "CASH", the same customer whose record is loaded above for the
                    ' ship-to and buyer fields.
                    .AcCustomerID = strAcCustomerID
                    ' The same location is used for every note in the run.
                    .AcLocationID = strAcLocationID
                    .DocumentDate = dteDocumentDate
                    ' Fixed to "CASH", matching the term set above.
                    .AcTermID = strAcTermID


                    ' No salesman comes from the sheet, so "NA" is stored for every note.
                    .AcSalesmanID = "NA"

                    ' Placeholder totals, replaced by the sums computed after the lines are built.
                    .DocumentItemGrossTotal = 0
                    .DocumentItemDiscountTotal = 0
                    ' A placeholder that the totals section replaces with the sum of the line
                    ' total prices.
                    .DocumentItemTotalPrice = 0

                    ' There is no document-level discount. Type and amount stay empty and zero,
                    ' and the totals section sets them the same way again.
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0

                    ' A placeholder that the totals section replaces with the summed line totals
                    ' including GST.
                    .DocumentNetAmount = 0
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = 0

                    ' The currency is fixed to MYR at rate 1, so the local amounts set after the
                    ' lines are copies of the document amounts.
                    .AcCurrencyID = "MYR"
                    .CurrencyRate = 1
                    .DocumentLocalItemTotalPrice = 0
                    .DocumentLocalDiscountAmount = 0
                    .DocumentLocalNetAmount = 0
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = 0

                    ' Nothing is applied against the note at creation. The totals section sets the
                    ' unapplied amount to the full net amount.
                    .DocumentItemAppliedAmount = 0
                    .DocumentUnappliedAmount = 0
                    ' Stays empty. The invoice reference goes into DocumentYourReference instead.
                    .RefDocumentNo = String.Empty

                    ' No remarks or notes are taken from the sheet for the header.
                    .DocumentRemark = String.Empty
                    .ExtraRemark1 = String.Empty
                    .ExtraRemark2 = String.Empty
                    .ExtraRemark3 = String.Empty
                    .ExtraRemark4 = String.Empty
                    .DocumentNote = String.Empty
                    ' Every imported note starts as not cancelled.
                    .IsCancel = "N"
                    ' Holds the spreadsheet invoice number, or "NA" when no such invoice was
                    ' found.
                    .DocumentYourReference = strDocumentRefNumber

                    ' Ship-to remark and ship-via are left empty. The address, phone, contact and
                    ' attention fields below come from the customer record.
                    .ShipToRemark = String.Empty
                    .ShipToShipVia = String.Empty
                    ' Copied from the "CASH" customer, so every note shares the same ship-to
                    ' details.
                    .ShipToAddress1 = MyCusMaster.ShipToAddress1
                    .ShipToAddress2 = MyCusMaster.ShipToAddress2
                    .ShipToAddress3 = MyCusMaster.ShipToAddress3
                    .ShipToAddress4 = MyCusMaster.ShipToAddress4
                    .ShipToPhone1 = MyCusMaster.ShipToPhone1
                    .ShipToPhone2 = MyCusMaster.ShipToPhone2
                    .ShipToFax = MyCusMaster.ShipToFax
                    .ShipToContact1 = MyCusMaster.ShipToContact1
                    .ShipToContact2 = MyCusMaster.ShipToContact2
                    .ShipToAttention = MyCusMaster.ShipToAttention

                    ' Create and edit both use the fixed user and one timestamp, so a new note
                    ' shows no separate edit.
                    .CreateBy = strUserID
                    .CreateDate = dtmNow
                    .EditBy = strUserID
                    .EditDate = dtmNow
                    ' New headers start with stamp 0.
                    .Stamp = 0
                    ' The header country is left empty.
                    .AcCountryID = String.Empty
                    ' The company comes from the task, not from the sheet.
                    .AcCompanyID = strAcCompanyID

                    ' GST is off for every imported note. This is why each GST-split total set
                    ' below ends up equal to its plain total.
                    .IsEnableGST = "N"
                    .DocumentItemGrossTotalWithGST = 0
                    .DocumentItemGrossTotalWithoutGST = 0
                    .DocumentItemDiscountAmountWithGST = 0
                    .DocumentItemDiscountAmountWithoutGST = 0
                    .DocumentItemTotalPriceWithGST = 0
                    .DocumentItemTotalPriceWithoutGST = 0
                    .DocumentItemGSTAmount = 0
                    .DocumentItemLocalGSTAmount = 0
                    .DocumentLocalItemGrossTotal = 0
                    .DocumentLocalItemGrossTotalWithGST = 0
                    .DocumentLocalItemGrossTotalWithoutGST = 0
                    .DocumentLocalItemDiscountTotalWithGST = 0
                    .DocumentLocalItemDiscountTotalWithoutGST = 0

                    ' The trade, discount and tax accounts and the department and job come from
                    ' company settings, not from the spreadsheet.
                    .AccountNoTrade = MyCompanySetting.AccountNoTradeDebtorControl
                    ' Department and job on the header come from the same setting that the lines
                    ' use.
                    .AcAccountDepartmentID = MyCompanySetting.AcAccountDepartmentID
                    .AcAccountJobID = MyCompanySetting.AcAccountJobID
                    .AccountNoDiscount = MyCompanySetting.AccountNoSalesDiscount
                    .AccountNoTax = MyCompanySetting.AccountNoSalesTax
                    ' With rounding off, the cent balance stays 0 in the totals section.
                    .IsRoundCent = "N"


                    ' Export, service-tax, sales-tax and shipping fields are set to "N" or empty
                    ' for every note.
                    .ExportDeclarationNumber = String.Empty
                    ' Set to "N" alongside the sales-tax flag below.
                    .IsEnableSVT = "N"
                    .IsEnableSLT = "N"
                    .SSTExemptionCertNumber = String.Empty
                    .AcShippingMethodID = String.Empty

                    ' 2024-09-20
                    If MyCompanySetting.IsEInvoiceMYSEffective(dteDocumentDate) Then
                        ' The e-invoice flag depends on the document date, not the run date, so
                        ' older documents can be imported with it off.
                        .IsEnableEInvoiceMYS = "Y"
                    Else
                        ' When the company setting reports the document date as not effective, the
                        ' note is saved with the flag "N".
                        .IsEnableEInvoiceMYS = "N"
                    End If

                    ' The note starts in flow "Open" with all submission, validation and cancel
                    ' fields empty or zero. Nothing in this class submits the e-invoice.
                    .AcEInvoiceDocumentFlowID = "Open"
                    ' Status fields start empty because nothing has been submitted yet.
                    .AcEInvoiceDocumentStatusID = String.Empty
                    .AcEInvoiceDocumentOverallStatusID = String.Empty

                    ' All eligibility and schedule dates start as Nothing. DoSaveToDatabase writes
                    ' each of them as SQL NULL.
                    .ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                    .ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                    .ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                    .EInvoiceEligibleSubmitDateFrom = Nothing
                    .EInvoiceEligibleSubmitDateTo = Nothing
                    .EInvoiceEligibleScheduledSubmitDate = Nothing
                    .EInvoiceEligibleRequestRejectDateFrom = Nothing
                    .EInvoiceEligibleRequestRejectDateTo = Nothing
                    .EInvoiceEligibleCancelDateFrom = Nothing
                    .EInvoiceEligibleCancelDateTo = Nothing

                    ' Each imported note is individual, not consolidated, so the consolidated
                    ' document number stays Nothing.
                    .IsConsolidatedEInvoice = "N"
                    ' Assigned as Nothing here and passed straight into the header row when saved.
                    .EInvoiceDocumentNumber_Consolidated = Nothing

                    ' The supplier name comes from the company setting and the buyer name from the
                    ' customer record.
                    .EInvoiceRegName_Supplier = MyCompanySetting.EInvoiceRegName
                    ' Taken from the "CASH" customer record loaded above.
                    .EInvoiceRegName_Buyer = MyCusMaster.EInvoiceRegName

                    ' The supplier TIN and registration number come from company settings.
                    .EInvoiceRegTIN_Supplier = MyCompanySetting.EInvoiceRegTIN
                    .EInvoiceRegNumber_Supplier = MyCompanySetting.EInvoiceRegNumber

                    ' All supplier identity fields below come from the company setting, one
                    ' property per field.
                    .EInvoiceSupplierIsMalaysian = MyCompanySetting.EInvoiceIsMalaysian
                    .EInvoiceSupplierRegType = MyCompanySetting.EInvoiceRegType
                    .EInvoiceSupplierRegNumber_NRIC = MyCompanySetting.EInvoiceRegNumber_NRIC
                    .EInvoiceSupplierRegNumber_PASSPORT = MyCompanySetting.EInvoiceRegNumber_PASSPORT
                    .EInvoiceSupplierRegNumber_BRN = MyCompanySetting.EInvoiceRegNumber_BRN
                    .EInvoiceSupplierRegNumber_ARMY = MyCompanySetting.EInvoiceRegNumber_ARMY

                    ' An empty SST or tourism-tax number is stored as "NA", never as an empty
                    ' string.
                    If Not String.IsNullOrEmpty(MyCompanySetting.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Supplier = MyCompanySetting.EInvoiceRegSSTNumber
                    Else
                        .EInvoiceRegSSTNumber_Supplier = "NA"
                    End If

                    If Not String.IsNullOrEmpty(MyCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                        .EInvoiceRegTourismTaxRegNumber_Supplier = MyCompanySetting.EInvoiceRegTourismTaxRegNumber
                    Else
                        .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    End If

                    ' The supplier email is copied as stored, with no "NA" substitute when it is
                    ' empty.
                    .EInvoiceRegEmail_Supplier = MyCompanySetting.EInvoiceRegEmail

                    ' The supplier MSIC code and activity description are copied from the company
                    ' setting.
                    .AcEInvoiceSupplierMSICID_Supplier = MyCompanySetting.AcEInvoiceSupplierMSICID

                    .EInvoiceRegBusinessActivityDescription_Supplier = MyCompanySetting.EInvoiceRegBusinessActivityDescription

                    ' When the customer has no TIN, a fixed TIN, an empty registration number and
                    ' type "NRIC" are used. Otherwise all three come from the customer record.
                    If String.IsNullOrEmpty(MyCusMaster.EInvoiceRegTIN) Then
                        ' This same fixed TIN is used for every note whose customer has no TIN of
                        ' its own.
                        .EInvoiceRegTIN_Buyer = "EI00000000010"
                        .EInvoiceRegNumber_Buyer = ""
                        .EInvoiceBuyerRegType = "NRIC"
                    Else
                        .EInvoiceRegTIN_Buyer = MyCusMaster.EInvoiceRegTIN
                        .EInvoiceRegNumber_Buyer = MyCusMaster.EInvoiceRegNumber
                        .EInvoiceBuyerRegType = MyCusMaster.EInvoiceRegType
                    End If

                    ' These buyer identity fields are copied from the customer even when the
                    ' fixed-TIN branch above was taken.
                    .EInvoiceBuyerIsMalaysian = MyCusMaster.EInvoiceIsMalaysian
                    .EInvoiceBuyerRegNumber_NRIC = MyCusMaster.EInvoiceRegNumber_NRIC
                    .EInvoiceBuyerRegNumber_PASSPORT = MyCusMaster.EInvoiceRegNumber_PASSPORT
                    .EInvoiceBuyerRegNumber_BRN = MyCusMaster.EInvoiceRegNumber_BRN
                    .EInvoiceBuyerRegNumber_ARMY = MyCusMaster.EInvoiceRegNumber_ARMY

                    If Not String.IsNullOrEmpty(MyCusMaster.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Buyer = MyCusMaster.EInvoiceRegSSTNumber
                    Else
                        ' An empty buyer SST number is stored as "NA", the same rule used for the
                        ' supplier.
                        .EInvoiceRegSSTNumber_Buyer = "NA"
                    End If

                    .EInvoiceRegEmail_Buyer = MyCusMaster.EInvoiceRegEmail

                    ' Supplier address lines, postcode, city, state and country come from the
                    ' company setting.
                    .EInvoiceAddressLine0_Supplier = MyCompanySetting.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Supplier = MyCompanySetting.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Supplier = MyCompanySetting.EInvoiceAddressLine2

                    .EInvoiceAddressPostalZone_Supplier = MyCompanySetting.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Supplier = MyCompanySetting.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Supplier = MyCompanySetting.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Supplier = MyCompanySetting.AcEInvoiceAddressCountryID

                    ' Buyer address lines, postcode, city, state and country come from the
                    ' customer record.
                    .EInvoiceAddressLine0_Buyer = MyCusMaster.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Buyer = MyCusMaster.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Buyer = MyCusMaster.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Buyer = MyCusMaster.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Buyer = MyCusMaster.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Buyer = MyCusMaster.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Buyer = MyCusMaster.AcEInvoiceAddressCountryID

                    ' Contact numbers follow the same split: supplier from settings, buyer from
                    ' the customer.
                    .EInvoiceRegContactNumber_Supplier = MyCompanySetting.EInvoiceRegContactNumber
                    .EInvoiceRegContactNumber_Buyer = MyCusMaster.EInvoiceRegContactNumber

                    ' This is the only value this class reads from the e-invoice API client.
                    .EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion


                    ' The document type, and the item tax type "06" set below, are fixed values
                    ' applied to every note from this import.
                    .AcEInvoiceDocumentTypeID = "02"

                    ' The e-invoice document number is the credit-note number itself.
                    .EInvoiceDocumentNumber = .AcCusCreditNoteMID
                    ' Empty because this note references no earlier validated e-invoice.
                    .EInvoiceValidationUUID_Original = String.Empty

                    .EInvoiceCancelReason = String.Empty

                    ' ParseExact on "d-MMM-yyyy" gives midnight, so this value carries the
                    ' document date with no time of day.
                    .EInvoiceDate = dteDocumentDate
                    ' Combines the document date with the current time of day. A document dated
                    ' 5-Mar-2024 imported at 14:07:33 gets 2024-03-05 14:07:33.
                    .EInvoiceDateTime = New DateTime(dteDocumentDate.Year, dteDocumentDate.Month, dteDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                    ' No signature is produced during import.
                    .EInvoiceIssuerDigitalSignature = String.Empty
                    ' The e-invoice currency comes from the company setting, while the note itself
                    ' is fixed to MYR at rate 1.
                    .AcEInvoiceCurrencyID = MyCompanySetting.AcCurrencyID
                    ' Fixed at 1, as for the note's own currency rate.
                    .EInvoiceCurrencyRate = 1

                    ' No billing frequency or billing period is set. Both period dates are saved
                    ' as NULL.
                    .AcEInvoiceBillingFrequencyID = String.Empty
                    .EInvoiceBillingPeriodStartDate = Nothing
                    .EInvoiceBillingPeriodEndDate = Nothing


                    'Hardcode to 06
                    .AcEInvoiceItemTaxTypeID_Document = "06"
                    ' Reset to 0 again in the totals section, so these are not changed by the
                    ' lines.
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    ' Replaced by an empty string in the totals section, so this Nothing is never
                    ' saved.
                    .EInvoiceDocumentTaxExemptionDetails = Nothing
                    .EInvoiceDocumentAmountExemptedFromTax = 0

                    ' Placeholders. The totals section recomputes the net, excluding, including,
                    ' discount, tax and payable amounts from the lines.
                    .EInvoiceTotalExcludingTax = 0
                    .EInvoiceTotalIncludingTax = 0
                    .EInvoiceTotalNetAmount = 0
                    .EInvoiceTotalDiscountValue = 0
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceTotalTaxAmount = 0
                    ' A placeholder that is later set to DocumentFinalAmount.
                    .EInvoiceTotalPayableAmount = 0
                    .EInvoiceRoundingAmount = 0


                    ' No payment mode, bank account, terms or prepayment details are set. The
                    ' prepayment dates are saved as NULL.
                    .AcEInvoicePaymentModeID = String.Empty
                    .EInvoiceSupplierBankAccountNumber = String.Empty
                    .EInvoicePaymentTerms = String.Empty
                    .EInvoicePrePaymentAmount = 0
                    .EInvoicePrePaymentDate = Nothing
                    .EInvoicePrePaymentDateTime = Nothing
                    .EInvoicePrePaymentReferenceNumber = Nothing

                    ' Assigned as Nothing and passed straight into the header row when saved.
                    .EInvoiceBillReferenceNumber = Nothing

                    ' Shipping recipient details are marked not applicable, and all the recipient
                    ' fields below stay empty.
                    .EInvoiceIsShippingRecipientApplicable = "N"
                    ' Set to "Y", alongside the shipping recipient flag "N".
                    .EInvoiceIsBillingSameAsShipping = "Y"
                    .EInvoiceShippingRecipientName = String.Empty
                    .EInvoiceShippingRecipientAddressLine0 = String.Empty
                    .EInvoiceShippingRecipientAddressLine1 = String.Empty
                    .EInvoiceShippingRecipientAddressLine2 = String.Empty
                    .EInvoiceShippingRecipientAddressPostalZone = String.Empty
                    .EInvoiceShippingRecipientAddressCityName = String.Empty
                    .AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                    .AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                    .EInvoiceShippingRecipientTIN = String.Empty
                    .EInvoiceShippingRecipientRegNumber = String.Empty

                    ' Defaults used even though no shipping recipient is given.
                    .EInvoiceShippingRecipientIsMalaysian = "Y"
                    .EInvoiceShippingRecipientRegType = "NRIC"
                    .EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                    .EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                    .EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                    .EInvoiceShippingRecipientRegNumber_ARMY = String.Empty


                    ' Customs, incoterms, trade agreement and exporter fields are empty.
                    ' Additional discount and fee amounts are 0.
                    .EInvoiceCustomsFormReferenceNumber = String.Empty
                    .EInvoiceIncoterms = String.Empty
                    .EInvoiceFreeTradeAgreement = String.Empty
                    .EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                    .EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                    .EInvoiceAdditionalDiscountAmount = 0
                    .EInvoiceAdditionalFeeAmount = 0

                    ' Other charges are off, with zero amount and no reason.
                    .EInvoiceOtherChargesIsEnabled = "N"
                    .EInvoiceOtherChargesAmount = 0
                    .EInvoiceOtherChargesReason = String.Empty

                    ' Submission and validation fields start blank. Their Nothing dates become SQL
                    ' NULL when saved.
                    .EInvoiceSubmissionUUID = String.Empty
                    .EInvoiceValidationUUID = String.Empty
                    .EInvoiceValidationDateTime = Nothing
                    .EInvoiceValidationDate = Nothing
                    .EInvoiceValidationLink = String.Empty
                    .EInvoiceSubmissionDocumentUUID = String.Empty

                    .EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                    .EInvoiceSubmissionDocumentIsRejected = "N"
                    .EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                    .EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                    .EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                    .EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty

                    .EInvoiceSubmissionRequestDate = Nothing
                    .EInvoiceSubmissionRequestBy = String.Empty
                    .EInvoiceSubmissionRequestBody = String.Empty
                    .EInvoiceSubmissionResponseDate = Nothing
                    .EInvoiceSubmissionResponseBy = String.Empty
                    .EInvoiceSubmissionResponseBody = String.Empty
                    .EInvoiceSubmissionResponseIsError = "N"
                    .EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                    .EInvoiceSubmissionResponseErrorCode = String.Empty
                    .EInvoiceSubmissionResponseErrorMessage = String.Empty
                    .EInvoiceSubmissionResponseErrorTarget = String.Empty
                    .EInvoiceSubmissionResponseErrorDetails = String.Empty

                    ' Fields for reading back submission results start empty or zero until a later
                    ' process fills them.
                    .EInvoiceGetSubmissionRequestDate = Nothing
                    .EInvoiceGetSubmissionRequestBy = String.Empty
                    .EInvoiceGetSubmissionRequestBody = String.Empty
                    .EInvoiceGetSubmissionResponseDate = Nothing
                    .EInvoiceGetSubmissionResponseBy = String.Empty
                    .EInvoiceGetSubmissionResponseBody = Nothing
                    .EInvoiceGetSubmissionResponseIsError = "N"
                    .EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                    .EInvoiceGetSubmissionResponseErrorCode = String.Empty
                    .EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                    .EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                    .EInvoiceGetSubmissionResponseErrorDetails = String.Empty

                    ' Submission output fields start empty, with a document count of 0 and no
                    ' received date.
                    .EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentCount = 0
                    .EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                    .EInvoiceGetSubmissionOutputOverallStatus = String.Empty

                    .EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty

                    ' The output date fields are Nothing, so they are saved as NULL.
                    .EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                    .EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                    .EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                    .EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                    .EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                    .EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                    .EInvoiceGetSubmissionOutputDocumentTotal = 0

                    .EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                    .EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                    .EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                    .EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                    .EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                    ' Cancel request and response fields start blank, with the error flag "N".
                    .EInvoiceCancelRequestDate = Nothing
                    .EInvoiceCancelRequestBy = String.Empty
                    .EInvoiceCancelRequestBody = String.Empty
                    .EInvoiceCancelResponseDate = Nothing
                    .EInvoiceCancelResponseBy = String.Empty
                    .EInvoiceCancelResponseBody = String.Empty
                    .EInvoiceCancelResponseIsError = "N"
                    .EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                    .EInvoiceCancelResponseErrorCode = String.Empty
                    .EInvoiceCancelResponseErrorMessage = String.Empty
                    .EInvoiceCancelResponseErrorTarget = String.Empty
                    .EInvoiceCancelResponseErrorDetails = String.Empty

                    ' Processing markers start at 0 or empty, with no start or end date.
                    .EInvoiceProcessStamp = 0
                    .EInvoiceProcessName = String.Empty
                    .EInvoiceProcessBy = String.Empty
                    .EInvoiceProcessStartDate = Nothing
                    .EInvoiceProcessEndDate = Nothing
                    .EInvoiceProcessLog = String.Empty
                    ' No self-service address is stored at import.
                    .EInvoiceSEPSelfServiceUrl = String.Empty

                    ' No e-invoice match is recorded on the header.
                    .EInvoiceMatchType = String.Empty
                    .EInvoiceMatchDocumentNo = String.Empty
                    .EInvoiceMatchReferenceNumber = String.Empty


                    ' 2024-09-20
                    Dim intItemNo As Integer = 0
                    ' One line per row of paramCusCreditNoteD, numbered from 1 in sheet order. The
                    ' same number is used for the display sequence.
                    For Each pRowD As DataRow In paramCusCreditNoteD.Rows

                        ' Numbering restarts at 1 for each master row, because the counter is
                        ' declared inside it.
                        intItemNo = intItemNo + 1
                        ' Read with ToString, so an empty description cell gives an empty remark,
                        ' not Nothing.
                        Dim pItemName As String = pRowD(colNameDocItemRemark).ToString
                        ' Quantity is fixed at 1 for every line.
                        Dim pQuantity As Decimal = 1
                        Dim pPrice As Decimal = 0
                        Dim pDiscount As Decimal = 0
                        Dim pUnitPriceInput As Decimal = 0
                        ' Every line is marked as not GST-inclusive.
                        Dim pIsGSTInclusive As String = "N"
                        Dim pIsCapitalGoodsInteger As Integer = 0
                        Dim pIsCapitalGoods As String = "N"
                        Dim pGSTAmount As Decimal = 0

                        ' Stays 0 when the cell is empty, which gives a zero-priced line.
                        Dim pCreditAmount As Decimal = 0


                        ' An empty credit amount gives a zero-priced line rather than an error.
                        ' Convert.ToDecimal works on the raw cell value here, while the log loop
                        ' converts its text.
                        If Not String.IsNullOrEmpty(pRowD(colNameDocItemCreditAmount).ToString) Then
                            pCreditAmount = Convert.ToDecimal(pRowD(colNameDocItemCreditAmount))
                        End If


                        ' pIsCapitalGoodsInteger is never changed from 0, so every line is stored
                        ' as not capital goods.
                        If pIsCapitalGoodsInteger = 0 Then
                            ' With the flag fixed at 0, this branch is the one taken.
                            pIsCapitalGoods = "N"
                        Else
                            pIsCapitalGoods = "Y"
                        End If


                        ' One new line object for each spreadsheet row of the document.
                        Dim myMatch As New AcCusCreditNoteD

                        With myMatch
                            ' A new GUID per line means line IDs differ on every import of the
                            ' same data.
                            .AcCusCreditNoteDID = System.Guid.NewGuid.ToString
                            ' Each line carries the header ID, which links it to its header when
                            ' both are saved.
                            .AcCusCreditNoteMID = paramMyAcCusCreditNoteM.AcCusCreditNoteMID
                            .ItemNo = intItemNo
                            ' The display order equals the item number, so lines show in sheet
                            ' order.
                            .ItemDisplaySeq = intItemNo
                            ' The company comes from the task, the same as on the header.
                            .AcCompanyID = strAcCompanyID

                            ' No stock item or unit is involved. Each line is a free-text amount.
                            .AcStockID = ""
                            .AcStockUOMID = ""

                            ' Each spreadsheet row becomes one line with quantity 1, and its
                            ' credit amount becomes the unit price. For example, a credit amount
                            ' of 150.00 gives unit price 150.00, gross total 150.00 and total
                            ' price 150.00.
                            .ItemUnitPrice = pCreditAmount
                            ' Quantity 1 from the variable above.
                            .ItemQuantity = pQuantity
                            ' With quantity 1, the gross total equals the credit amount: 150.00
                            ' times 1 gives 150.00.
                            .ItemGrossTotal = .ItemUnitPrice * .ItemQuantity

                            ' The discount is 0, so the discount type is stored as the text "0"
                            ' and the total price equals the gross total.
                            .ItemDiscountType = pDiscount.ToString
                            .ItemDiscountAmount = pDiscount

                            ' The discount is 0, so 150.00 minus 0 gives a total price of 150.00.
                            .ItemTotalPrice = .ItemGrossTotal - .ItemDiscountAmount

                            ' The rate is 1, so every local amount equals its document-currency
                            ' amount.
                            .ItemCurrencyRate = 1
                            ' Each local amount is the document amount times rate 1.
                            .ItemLocalGrossTotal = .ItemGrossTotal * .ItemCurrencyRate
                            .ItemLocalDiscountAmount = .ItemDiscountAmount * .ItemCurrencyRate
                            .ItemLocalTotalPrice = .ItemTotalPrice * .ItemCurrencyRate

                            ' The spreadsheet description, kept in full. Only the e-invoice copy
                            ' below is cut to 300 characters.
                            .ItemRemark1 = pItemName
                            ' The second remark is left empty.
                            .ItemRemark2 = String.Empty

                            ' No match to another document is recorded on these lines.
                            .MatchIsActive = "N"
                            .MatchType = String.Empty
                            .MatchDocumentNo = String.Empty
                            .MatchItemNo = 0

                            ' Create and edit user and time are the values shared with the header.
                            .CreateBy = strUserID
                            .CreateDate = dtmNow
                            .EditBy = strUserID
                            .EditDate = dtmNow
                            ' New lines start with stamp 0.
                            .Stamp = 0

                            ' 2024-09-20
                            .AcTaxID = String.Empty

                            ' "N" from the variable above, the same for every line.
                            .ItemIsGSTInclusive = pIsGSTInclusive
                            .ItemIsCapitalGoods = pIsCapitalGoods

                            ' The GST rate is 0, so every with-GST and without-GST figure equals
                            ' the plain figure, and the GST amount is 0.
                            .ItemGSTPercent = 0
                            ' The input price is the credit amount itself.
                            .ItemUnitPriceInput = .ItemUnitPrice
                            .ItemUnitPriceWithGST = .ItemUnitPrice
                            .ItemUnitPriceWithoutGST = .ItemUnitPrice
                            .ItemGrossTotalWithGST = .ItemGrossTotal
                            .ItemGrossTotalWithoutGST = .ItemGrossTotal
                            .ItemDiscountAmountWithGST = .ItemDiscountAmount
                            .ItemDiscountAmountWithoutGST = .ItemDiscountAmount
                            .ItemTotalPriceWithGST = .ItemTotalPrice
                            .ItemTotalPriceWithoutGST = .ItemTotalPrice

                            ' 0 from the variable above, since no GST is charged.
                            .ItemGSTAmount = pGSTAmount

                            ' 0 times rate 1 gives a local GST amount of 0.
                            .ItemLocalGSTAmount = .ItemGSTAmount * .ItemCurrencyRate
                            .ItemLocalGrossTotalWithGST = .ItemGrossTotalWithGST * .ItemCurrencyRate
                            .ItemLocalGrossTotalWithoutGST = .ItemGrossTotalWithoutGST * .ItemCurrencyRate
                            .ItemLocalDiscountAmountWithGST = .ItemDiscountAmountWithGST * .ItemCurrencyRate
                            .ItemLocalDiscountAmountWithoutGST = .ItemDiscountAmountWithoutGST * .ItemCurrencyRate
                            .ItemLocalTotalPriceWithGST = .ItemTotalPriceWithGST * .ItemCurrencyRate
                            .ItemLocalTotalPriceWithoutGST = .ItemTotalPriceWithoutGST * .ItemCurrencyRate

                            ' Every line posts to the company's sales account, and the GST account
                            ' is filled even though the GST amount is 0.
                            .AccountNoItem = MyCompanySetting.AccountNoSales
                            .AccountNoGST = MyCompanySetting.AccountNoGSTOutputControl

                            ' The same company setting object as MyCompanySetting, so the line's
                            ' department and job match the header's.
                            .AcAccountDepartmentID = paramCompanySetting.AcAccountDepartmentID
                            .AcAccountJobID = paramCompanySetting.AcAccountJobID

                            ' No tariff, barcode or third remark is set.
                            .AcTariffID = String.Empty
                            .StockBarcode = String.Empty
                            .ItemRemark3 = String.Empty

                            ' WMSHostHeaderNo is Nothing and is saved as NULL. WMSHostDetailNo is
                            ' 0.
                            .WMSHostHeaderNo = Nothing
                            .WMSHostDetailNo = 0

                            ' Uses the same fee-head rule as the log above. Only the exact text
                            ' "tuition fee", after trimming and lower-casing, selects "010".
                            Dim strEInvoiceClassificationCode As String = CStr(IIf(pRowD(colNameFeeType).ToString.Trim.ToLower.Equals("tuition fee"), "010", "022"))

                            ' The code comes from the fee-head rule, so it is "010" or "022".
                            .AcEInvoiceItemClassificationID = strEInvoiceClassificationCode

                            ' 2024-09-20
                            If .ItemRemark1.Length <= 300 Then
                                ' The e-invoice description keeps at most 300 characters. For
                                ' example, a 350-character remark keeps its first 300, while
                                ' ItemRemark1 keeps the full text.
                                .EInvoiceItemDescription = .ItemRemark1
                            Else
                                ' Substring(0, 300) keeps characters 0 through 299, which is
                                ' exactly 300 characters.
                                .EInvoiceItemDescription = .ItemRemark1.Substring(0, 300)
                            End If

                            ' Equal to the unit price, since GST is 0.
                            .EInvoiceItemUnitPrice = .ItemUnitPriceWithoutGST

                            'Hardcode to 06
                            .AcEInvoiceItemTaxTypeID = "06"

                            ' The tax rate and amount are the line's GST percent and amount, both
                            ' 0.
                            .EInvoiceItemTaxRate = .ItemGSTPercent
                            .EInvoiceItemTaxAmount = .ItemGSTAmount
                            ' No exemption details and no exempted amount on any line.
                            .EInvoiceItemTaxExemptionDetails = String.Empty
                            .EInvoiceItemAmountExemptedFromTax = 0          'Hardcode to 0 (Because not setup in Web Client)
                            ' The subtotal is the gross total and the excluding-tax figure is the
                            ' total price. Both equal the credit amount here.
                            .EInvoiceItemSubTotal = .ItemGrossTotalWithoutGST
                            .EInvoiceItemTotalExcludingTax = .ItemTotalPriceWithoutGST
                            ' Quantity 1, copied from the line.
                            .EInvoiceItemQuantity = .ItemQuantity

                            ' The e-invoice measurement keeps at most 5 characters. AcStockUOMID
                            ' is empty on these lines, so the measurement is empty.
                            If .AcStockUOMID.Length <= 5 Then
                                ' AcStockUOMID is empty, so this branch is taken and the
                                ' measurement is empty.
                                .EInvoiceItemMeasurement = .AcStockUOMID
                            Else
                                .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                            End If

                            ' The discount rate is 0 and the discount amount is the line's
                            ' discount, also 0.
                            .EInvoiceItemDiscountRate = 0
                            ' Copied from the line discount, which is 0.
                            .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                            .EInvoiceItemFeeChargeRate = 0                  'Hardcode to 0 (Because not setup in Web Client)
                            .EInvoiceItemFeeChargeAmount = 0                'Hardcode to 0 (Because not setup in Web Client)
                            .EInvoiceItemProductTariffCode = String.Empty
                            ' No tariff code or origin country is given.
                            .AcEInvoiceItemOriginCountryID = String.Empty

                        End With


                        ' Lines are added in sheet order, so ItemNo rises through the list.
                        paramMyAcCusCreditNoteD.Add(myMatch)
                    Next

                    'Totalling
                    .DocumentItemGrossTotal = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemGrossTotal)
                    ' Document totals are summed from the lines after they are all built. The
                    ' zeros set earlier are only placeholders.
                    .DocumentItemDiscountTotal = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmount)
                    ' Lines of 150.00 and 50.00 give a total price of 200.00.
                    .DocumentItemTotalPrice = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPrice)

                    .DocumentDiscountType = String.Empty
                    ' Still no document-level discount.
                    .DocumentDiscountAmount = 0
                    ' For lines of 150.00 and 50.00, the net, final, local net and unapplied
                    ' amounts are all 200.00, and the e-invoice payable amount is also 200.00.
                    .DocumentNetAmount = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    ' 0 because cent rounding is off for these notes.
                    .DocumentCentBalance = 0
                    ' The final amount equals the net amount when there is no cent balance.
                    .DocumentFinalAmount = .DocumentNetAmount

                    ' Summed from the local line totals, which equal the document totals at rate
                    ' 1.
                    .DocumentLocalItemTotalPrice = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemLocalTotalPrice)
                    .DocumentLocalDiscountAmount = 0
                    ' The local net and final amounts copy the document net amount, since the rate
                    ' is 1.
                    .DocumentLocalNetAmount = .DocumentNetAmount
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = .DocumentNetAmount


                    ' Nothing is applied yet, so the unapplied amount is the whole net amount.
                    .DocumentItemAppliedAmount = 0
                    .DocumentUnappliedAmount = .DocumentNetAmount

                    ' With GST at 0, each with-GST and without-GST total is the same plain sum.
                    .DocumentItemGrossTotalWithGST = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithGST)
                    .DocumentItemGrossTotalWithoutGST = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemGrossTotalWithoutGST)

                    .DocumentItemDiscountAmountWithGST = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    .DocumentItemDiscountAmountWithoutGST = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)

                    .DocumentItemTotalPriceWithGST = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentItemTotalPriceWithoutGST = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemTotalPriceWithoutGST)

                    ' The sum of zero GST amounts, so it is 0.
                    .DocumentItemGSTAmount = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemGSTAmount)
                    .DocumentItemLocalGSTAmount = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGSTAmount)

                    ' Local gross and discount totals are summed from the local line fields.
                    .DocumentLocalItemGrossTotal = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotal)
                    .DocumentLocalItemGrossTotalWithGST = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    .DocumentLocalItemGrossTotalWithoutGST = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)

                    .DocumentLocalItemDiscountTotalWithGST = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    .DocumentLocalItemDiscountTotalWithoutGST = paramMyAcCusCreditNoteD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                    ' Tax per type and taxable amount per type stay 0.
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    ' This assignment overrides the Nothing set earlier, so the saved value is an
                    ' empty string.
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    ' The exempted amount stays 0.
                    .EInvoiceDocumentAmountExemptedFromTax = 0

                    ' Taken from the local discount totals, which are 0 while lines carry no
                    ' discount.
                    .EInvoiceTotalDiscountValue = .DocumentLocalItemDiscountTotalWithoutGST

                    ' Fee charge and rounding stay 0.
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceRoundingAmount = 0
                    ' Equal to the summed line GST, which is 0.
                    .EInvoiceTotalTaxAmount = .DocumentItemGSTAmount
                    ' The line total without GST, for example 200.00.
                    .EInvoiceTotalNetAmount = .DocumentItemTotalPriceWithoutGST
                    ' The document discount is always 0 here, so excluding-tax equals the line
                    ' total without GST. Including-tax adds the GST total, which is also 0, so
                    ' 200.00 stays 200.00.
                    .EInvoiceTotalExcludingTax = .DocumentItemTotalPriceWithoutGST - .DocumentDiscountAmount
                    .EInvoiceTotalIncludingTax = .EInvoiceTotalExcludingTax + .DocumentItemGSTAmount

                    ' Equal to DocumentFinalAmount, so 200.00 for lines of 150.00 and 50.00.
                    .EInvoiceTotalPayableAmount = .DocumentFinalAmount
                End With

                ' The outputs are overwritten on each pass of the master loop, so the caller
                ' receives the note built from the last master row.
                paramAcCusCreditNoteM = paramMyAcCusCreditNoteM
                ' Replaces the caller's list with the lines built for this row.
                paramAcCusCreditNoteD = paramMyAcCusCreditNoteD
            Next
            ' Also reached when the master table has no rows. In that case the outputs keep the
            ' empty objects the caller passed in, and True is returned.
            tmpResult = True

        Catch ex As Exception
            ' Only the message is returned. The ByRef outputs may already hold a note from an
            ' earlier row.
            paramError = ex.Message
            tmpResult = False
        End Try

        ' True only when no exception occurred in any master row.
        Return tmpResult
    End Function
    ''' <summary>
    ''' Writes one header row and all its lines into AcCusCreditNoteM and AcCusCreditNoteD. It uses
    ''' INSERT commands from SqlCommandBuilder inside one transaction. Any exception becomes a False
    ''' return with its message in paramError.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusCreditNoteM As SmartAcc.DynaMod.Models.AcCusCreditNoteM, ByRef paramMyAcCusCreditNoteD As List(Of SmartAcc.DynaMod.Models.AcCusCreditNoteD), ByRef paramError As String) As Boolean
        ' Stays False unless the commit completes.
        Dim tmpResult As Boolean = False
        Try
            ' "WHERE 1 = 2" returns no rows but gives Fill the full table schema.
            ' SqlCommandBuilder needs that schema to generate the INSERT commands used by Update.
            Dim MasterSelectCommand As String = "SELECT * FROM AcCusCreditNoteM WHERE 1 = 2"
            ' The same empty query as for the header, but against the detail table.
            Dim DetailSelectCommand As String = "SELECT * FROM AcCusCreditNoteD WHERE 1 = 2"

            ' 2024.10.15 Refine Using for memory cleanup
            Using pMySqlConnection As New SqlConnection(Me.myDBConnection.DBConnectionString)

                ' The adapters open and close the connection themselves around Fill. It is opened
                ' explicitly for the Updates, which share one transaction.
                Dim _daM As New SqlDataAdapter(MasterSelectCommand, pMySqlConnection)
                ' The builder is asked only for its INSERT command, which is taken after the rows
                ' are added.
                Dim _cmbM As SqlCommandBuilder = New SqlCommandBuilder(_daM)

                ' A second adapter for the lines, on the same connection as the header.
                Dim _daD As New SqlDataAdapter(DetailSelectCommand, pMySqlConnection)
                Dim _cmbD As SqlCommandBuilder = New SqlCommandBuilder(_daD)

                ' The table name is only a label. Rows are matched to columns by name.
                Dim _dtM As New DataTable("AcCusCreditNoteM")
                ' Fills only the schema, since the query returns no rows. The table starts empty.
                _daM.Fill(_dtM)

                Dim _dtD As New DataTable("AcCusCreditNoteD")
                _daD.Fill(_dtD)

                Dim drM As DataRow

                ' NewRow gives a detached row with the schema's columns. It joins the table only
                ' at Rows.Add.
                drM = _dtM.NewRow

                ' Each assignment in this block copies one header property into the column of the
                ' same name.
                With paramMyAcCusCreditNoteM
                    ' The spreadsheet document number becomes the row key that the detail rows
                    ' point to.
                    drM("AcCusCreditNoteMID") = .AcCusCreditNoteMID
                    drM("AcCustomerID") = .AcCustomerID
                    drM("AcLocationID") = .AcLocationID
                    ' The parsed date at midnight.
                    drM("DocumentDate") = .DocumentDate
                    drM("AcTermID") = .AcTermID
                    drM("AcSalesmanID") = .AcSalesmanID
                    drM("DocumentItemGrossTotal") = .DocumentItemGrossTotal
                    drM("DocumentItemDiscountTotal") = .DocumentItemDiscountTotal
                    drM("DocumentItemTotalPrice") = .DocumentItemTotalPrice
                    drM("DocumentDiscountType") = .DocumentDiscountType
                    drM("DocumentDiscountAmount") = .DocumentDiscountAmount
                    drM("DocumentNetAmount") = .DocumentNetAmount
                    drM("DocumentCentBalance") = .DocumentCentBalance
                    drM("DocumentFinalAmount") = .DocumentFinalAmount
                    drM("AcCurrencyID") = .AcCurrencyID
                    drM("CurrencyRate") = .CurrencyRate
                    drM("DocumentLocalItemTotalPrice") = .DocumentLocalItemTotalPrice
                    drM("DocumentLocalDiscountAmount") = .DocumentLocalDiscountAmount
                    drM("DocumentLocalNetAmount") = .DocumentLocalNetAmount
                    drM("DocumentLocalCentBalance") = .DocumentLocalCentBalance
                    drM("DocumentLocalFinalAmount") = .DocumentLocalFinalAmount
                    drM("DocumentItemAppliedAmount") = .DocumentItemAppliedAmount
                    drM("DocumentUnappliedAmount") = .DocumentUnappliedAmount
                    drM("RefDocumentNo") = .RefDocumentNo
                    drM("DocumentRemark") = .DocumentRemark
                    drM("ExtraRemark1") = .ExtraRemark1
                    drM("ExtraRemark2") = .ExtraRemark2
                    drM("ExtraRemark3") = .ExtraRemark3
                    drM("ExtraRemark4") = .ExtraRemark4
                    drM("DocumentNote") = .DocumentNote
                    drM("IsCancel") = .IsCancel
                    ' The invoice number, or "NA" when no invoice was found.
                    drM("DocumentYourReference") = .DocumentYourReference
                    drM("ShipToRemark") = .ShipToRemark
                    drM("ShipToShipVia") = .ShipToShipVia
                    drM("ShipToAddress1") = .ShipToAddress1
                    drM("ShipToAddress2") = .ShipToAddress2
                    drM("ShipToAddress3") = .ShipToAddress3
                    drM("ShipToAddress4") = .ShipToAddress4
                    drM("ShipToPhone1") = .ShipToPhone1
                    drM("ShipToPhone2") = .ShipToPhone2
                    drM("ShipToFax") = .ShipToFax
                    drM("ShipToContact1") = .ShipToContact1
                    drM("ShipToContact2") = .ShipToContact2
                    drM("ShipToAttention") = .ShipToAttention
                    drM("CreateBy") = .CreateBy
                    drM("CreateDate") = .CreateDate
                    drM("EditBy") = .EditBy
                    drM("EditDate") = .EditDate
                    ' 0, as set in DoCalculate.
                    drM("Stamp") = .Stamp
                    drM("AcCountryID") = .AcCountryID
                    drM("AcCompanyID") = .AcCompanyID
                    drM("IsEnableGST") = .IsEnableGST
                    drM("DocumentItemGrossTotalWithGST") = .DocumentItemGrossTotalWithGST
                    drM("DocumentItemGrossTotalWithoutGST") = .DocumentItemGrossTotalWithoutGST
                    drM("DocumentItemDiscountAmountWithGST") = .DocumentItemDiscountAmountWithGST
                    drM("DocumentItemDiscountAmountWithoutGST") = .DocumentItemDiscountAmountWithoutGST
                    drM("DocumentItemTotalPriceWithGST") = .DocumentItemTotalPriceWithGST
                    drM("DocumentItemTotalPriceWithoutGST") = .DocumentItemTotalPriceWithoutGST
                    drM("DocumentItemGSTAmount") = .DocumentItemGSTAmount
                    drM("DocumentItemLocalGSTAmount") = .DocumentItemLocalGSTAmount
                    drM("DocumentLocalItemGrossTotal") = .DocumentLocalItemGrossTotal
                    drM("DocumentLocalItemGrossTotalWithGST") = .DocumentLocalItemGrossTotalWithGST
                    drM("DocumentLocalItemGrossTotalWithoutGST") = .DocumentLocalItemGrossTotalWithoutGST
                    drM("DocumentLocalItemDiscountTotalWithGST") = .DocumentLocalItemDiscountTotalWithGST
                    drM("DocumentLocalItemDiscountTotalWithoutGST") = .DocumentLocalItemDiscountTotalWithoutGST
                    ' Account numbers come from company settings, as set in DoCalculate.
                    drM("AccountNoTrade") = .AccountNoTrade
                    drM("AcAccountDepartmentID") = .AcAccountDepartmentID
                    drM("AcAccountJobID") = .AcAccountJobID
                    drM("AccountNoDiscount") = .AccountNoDiscount
                    drM("AccountNoTax") = .AccountNoTax
                    drM("IsRoundCent") = .IsRoundCent
                    drM("ExportDeclarationNumber") = .ExportDeclarationNumber
                    drM("IsEnableSVT") = .IsEnableSVT
                    drM("IsEnableSLT") = .IsEnableSLT
                    drM("SSTExemptionCertNumber") = .SSTExemptionCertNumber
                    drM("AcShippingMethodID") = .AcShippingMethodID
                    ' "Y" or "N", depending on the document date.
                    drM("IsEnableEInvoiceMYS") = .IsEnableEInvoiceMYS
                    drM("AcEInvoiceDocumentFlowID") = .AcEInvoiceDocumentFlowID
                    drM("AcEInvoiceDocumentStatusID") = .AcEInvoiceDocumentStatusID
                    drM("AcEInvoiceDocumentOverallStatusID") = .AcEInvoiceDocumentOverallStatusID

                    ' A DataRow stores SQL NULL only as DBNull.Value, so each nullable date is
                    ' translated before assignment.
                    If .ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                        drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                    Else
                        drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = .ConsolidatedEInvoiceEligibleSubmitDateFrom
                    End If

                    If .ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                        drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                    Else
                        drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = .ConsolidatedEInvoiceEligibleSubmitDateTo
                    End If

                    If .ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                        drM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                    Else
                        drM("ConsolidatedEInvoiceScheduledSubmitDate") = .ConsolidatedEInvoiceScheduledSubmitDate
                    End If

                    If .EInvoiceEligibleSubmitDateFrom Is Nothing Then
                        drM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                    Else
                        drM("EInvoiceEligibleSubmitDateFrom") = .EInvoiceEligibleSubmitDateFrom
                    End If

                    If .EInvoiceEligibleSubmitDateTo Is Nothing Then
                        drM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                    Else
                        drM("EInvoiceEligibleSubmitDateTo") = .EInvoiceEligibleSubmitDateTo
                    End If

                    If .EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                        drM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                    Else
                        drM("EInvoiceEligibleScheduledSubmitDate") = .EInvoiceEligibleScheduledSubmitDate
                    End If

                    If .EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                        drM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                    Else
                        drM("EInvoiceEligibleRequestRejectDateFrom") = .EInvoiceEligibleRequestRejectDateFrom
                    End If

                    If .EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                        drM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                    Else
                        drM("EInvoiceEligibleRequestRejectDateTo") = .EInvoiceEligibleRequestRejectDateTo
                    End If

                    If .EInvoiceEligibleCancelDateFrom Is Nothing Then
                        drM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                    Else
                        drM("EInvoiceEligibleCancelDateFrom") = .EInvoiceEligibleCancelDateFrom
                    End If

                    If .EInvoiceEligibleCancelDateTo Is Nothing Then
                        drM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                    Else
                        drM("EInvoiceEligibleCancelDateTo") = .EInvoiceEligibleCancelDateTo
                    End If

                    ' "N" for every imported note.
                    drM("IsConsolidatedEInvoice") = .IsConsolidatedEInvoice
                    drM("EInvoiceDocumentNumber_Consolidated") = .EInvoiceDocumentNumber_Consolidated
                    drM("EInvoiceRegName_Supplier") = .EInvoiceRegName_Supplier
                    drM("EInvoiceRegName_Buyer") = .EInvoiceRegName_Buyer
                    drM("EInvoiceRegTIN_Supplier") = .EInvoiceRegTIN_Supplier
                    drM("EInvoiceRegNumber_Supplier") = .EInvoiceRegNumber_Supplier
                    drM("EInvoiceSupplierIsMalaysian") = .EInvoiceSupplierIsMalaysian
                    drM("EInvoiceSupplierRegType") = .EInvoiceSupplierRegType
                    drM("EInvoiceSupplierRegNumber_NRIC") = .EInvoiceSupplierRegNumber_NRIC
                    drM("EInvoiceSupplierRegNumber_PASSPORT") = .EInvoiceSupplierRegNumber_PASSPORT
                    drM("EInvoiceSupplierRegNumber_BRN") = .EInvoiceSupplierRegNumber_BRN
                    drM("EInvoiceSupplierRegNumber_ARMY") = .EInvoiceSupplierRegNumber_ARMY
                    ' Never empty, because DoCalculate substitutes "NA".
                    drM("EInvoiceRegSSTNumber_Supplier") = .EInvoiceRegSSTNumber_Supplier
                    drM("EInvoiceRegTourismTaxRegNumber_Supplier") = .EInvoiceRegTourismTaxRegNumber_Supplier
                    drM("EInvoiceRegEmail_Supplier") = .EInvoiceRegEmail_Supplier
                    drM("AcEInvoiceSupplierMSICID_Supplier") = .AcEInvoiceSupplierMSICID_Supplier
                    drM("EInvoiceRegBusinessActivityDescription_Supplier") = .EInvoiceRegBusinessActivityDescription_Supplier
                    ' Either the customer's TIN or the fixed TIN used when the customer has none.
                    drM("EInvoiceRegTIN_Buyer") = .EInvoiceRegTIN_Buyer
                    drM("EInvoiceRegNumber_Buyer") = .EInvoiceRegNumber_Buyer
                    drM("EInvoiceBuyerIsMalaysian") = .EInvoiceBuyerIsMalaysian
                    drM("EInvoiceBuyerRegType") = .EInvoiceBuyerRegType
                    drM("EInvoiceBuyerRegNumber_NRIC") = .EInvoiceBuyerRegNumber_NRIC
                    drM("EInvoiceBuyerRegNumber_PASSPORT") = .EInvoiceBuyerRegNumber_PASSPORT
                    drM("EInvoiceBuyerRegNumber_BRN") = .EInvoiceBuyerRegNumber_BRN
                    drM("EInvoiceBuyerRegNumber_ARMY") = .EInvoiceBuyerRegNumber_ARMY
                    drM("EInvoiceRegSSTNumber_Buyer") = .EInvoiceRegSSTNumber_Buyer
                    drM("EInvoiceRegEmail_Buyer") = .EInvoiceRegEmail_Buyer
                    drM("EInvoiceAddressLine0_Supplier") = .EInvoiceAddressLine0_Supplier
                    drM("EInvoiceAddressLine1_Supplier") = .EInvoiceAddressLine1_Supplier
                    drM("EInvoiceAddressLine2_Supplier") = .EInvoiceAddressLine2_Supplier
                    drM("EInvoiceAddressPostalZone_Supplier") = .EInvoiceAddressPostalZone_Supplier
                    drM("EInvoiceAddressCityName_Supplier") = .EInvoiceAddressCityName_Supplier
                    drM("AcEInvoiceAddressStateID_Supplier") = .AcEInvoiceAddressStateID_Supplier
                    drM("AcEInvoiceAddressCountryID_Supplier") = .AcEInvoiceAddressCountryID_Supplier
                    drM("EInvoiceAddressLine0_Buyer") = .EInvoiceAddressLine0_Buyer
                    drM("EInvoiceAddressLine1_Buyer") = .EInvoiceAddressLine1_Buyer
                    drM("EInvoiceAddressLine2_Buyer") = .EInvoiceAddressLine2_Buyer
                    drM("EInvoiceAddressPostalZone_Buyer") = .EInvoiceAddressPostalZone_Buyer
                    drM("EInvoiceAddressCityName_Buyer") = .EInvoiceAddressCityName_Buyer
                    drM("AcEInvoiceAddressStateID_Buyer") = .AcEInvoiceAddressStateID_Buyer
                    drM("AcEInvoiceAddressCountryID_Buyer") = .AcEInvoiceAddressCountryID_Buyer
                    drM("EInvoiceRegContactNumber_Supplier") = .EInvoiceRegContactNumber_Supplier
                    drM("EInvoiceRegContactNumber_Buyer") = .EInvoiceRegContactNumber_Buyer
                    ' The version read from the API client.
                    drM("EInvoiceVersion") = .EInvoiceVersion
                    drM("AcEInvoiceDocumentTypeID") = .AcEInvoiceDocumentTypeID
                    ' The same value as the header ID.
                    drM("EInvoiceDocumentNumber") = .EInvoiceDocumentNumber
                    drM("EInvoiceValidationUUID_Original") = .EInvoiceValidationUUID_Original
                    drM("EInvoiceCancelReason") = .EInvoiceCancelReason
                    ' EInvoiceDate carries midnight and EInvoiceDateTime carries the import's time
                    ' of day, as built in DoCalculate.
                    drM("EInvoiceDate") = .EInvoiceDate
                    drM("EInvoiceDateTime") = .EInvoiceDateTime
                    drM("EInvoiceIssuerDigitalSignature") = .EInvoiceIssuerDigitalSignature
                    drM("AcEInvoiceCurrencyID") = .AcEInvoiceCurrencyID
                    drM("EInvoiceCurrencyRate") = .EInvoiceCurrencyRate
                    drM("AcEInvoiceBillingFrequencyID") = .AcEInvoiceBillingFrequencyID

                    ' Both billing dates were set to Nothing in DoCalculate, so both are saved as
                    ' NULL.
                    If .EInvoiceBillingPeriodStartDate Is Nothing Then
                        drM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                    Else
                        drM("EInvoiceBillingPeriodStartDate") = .EInvoiceBillingPeriodStartDate
                    End If

                    If .EInvoiceBillingPeriodEndDate Is Nothing Then
                        drM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                    Else
                        drM("EInvoiceBillingPeriodEndDate") = .EInvoiceBillingPeriodEndDate
                    End If

                    drM("AcEInvoiceItemTaxTypeID_Document") = .AcEInvoiceItemTaxTypeID_Document
                    drM("EInvoiceDocumentTaxAmountPerTaxType") = .EInvoiceDocumentTaxAmountPerTaxType
                    drM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = .EInvoiceDocumentTotalTaxableAmountPerTaxType
                    ' An empty string, since DoCalculate replaced the earlier Nothing.
                    drM("EInvoiceDocumentTaxExemptionDetails") = .EInvoiceDocumentTaxExemptionDetails
                    drM("EInvoiceDocumentAmountExemptedFromTax") = .EInvoiceDocumentAmountExemptedFromTax
                    drM("EInvoiceTotalExcludingTax") = .EInvoiceTotalExcludingTax
                    drM("EInvoiceTotalIncludingTax") = .EInvoiceTotalIncludingTax
                    drM("EInvoiceTotalNetAmount") = .EInvoiceTotalNetAmount
                    drM("EInvoiceTotalDiscountValue") = .EInvoiceTotalDiscountValue
                    drM("EInvoiceTotalFeeChargeAmount") = .EInvoiceTotalFeeChargeAmount
                    drM("EInvoiceTotalTaxAmount") = .EInvoiceTotalTaxAmount
                    ' Equal to the document final amount.
                    drM("EInvoiceTotalPayableAmount") = .EInvoiceTotalPayableAmount
                    drM("EInvoiceRoundingAmount") = .EInvoiceRoundingAmount
                    drM("AcEInvoicePaymentModeID") = .AcEInvoicePaymentModeID
                    drM("EInvoiceSupplierBankAccountNumber") = .EInvoiceSupplierBankAccountNumber
                    drM("EInvoicePaymentTerms") = .EInvoicePaymentTerms
                    ' 0, with the prepayment dates below saved as NULL.
                    drM("EInvoicePrePaymentAmount") = .EInvoicePrePaymentAmount

                    ' Nothing in DoCalculate, so it is saved as NULL.
                    If .EInvoicePrePaymentDate Is Nothing Then
                        drM("EInvoicePrePaymentDate") = DBNull.Value
                    Else
                        drM("EInvoicePrePaymentDate") = .EInvoicePrePaymentDate
                    End If

                    If .EInvoicePrePaymentDateTime Is Nothing Then
                        drM("EInvoicePrePaymentDateTime") = DBNull.Value
                    Else
                        drM("EInvoicePrePaymentDateTime") = .EInvoicePrePaymentDateTime
                    End If

                    ' Assigned directly, without the DBNull check used for the date fields.
                    drM("EInvoicePrePaymentReferenceNumber") = .EInvoicePrePaymentReferenceNumber
                    drM("EInvoiceBillReferenceNumber") = .EInvoiceBillReferenceNumber
                    ' "N" and "Y" flags, as set in DoCalculate.
                    drM("EInvoiceIsShippingRecipientApplicable") = .EInvoiceIsShippingRecipientApplicable
                    drM("EInvoiceIsBillingSameAsShipping") = .EInvoiceIsBillingSameAsShipping
                    drM("EInvoiceShippingRecipientName") = .EInvoiceShippingRecipientName
                    drM("EInvoiceShippingRecipientAddressLine0") = .EInvoiceShippingRecipientAddressLine0
                    drM("EInvoiceShippingRecipientAddressLine1") = .EInvoiceShippingRecipientAddressLine1
                    drM("EInvoiceShippingRecipientAddressLine2") = .EInvoiceShippingRecipientAddressLine2
                    drM("EInvoiceShippingRecipientAddressPostalZone") = .EInvoiceShippingRecipientAddressPostalZone
                    drM("EInvoiceShippingRecipientAddressCityName") = .EInvoiceShippingRecipientAddressCityName
                    drM("AcEInvoiceAddressStateID_ShippingRecipient") = .AcEInvoiceAddressStateID_ShippingRecipient
                    drM("AcEInvoiceAddressCountryID_ShippingRecipient") = .AcEInvoiceAddressCountryID_ShippingRecipient
                    drM("EInvoiceShippingRecipientTIN") = .EInvoiceShippingRecipientTIN
                    drM("EInvoiceShippingRecipientRegNumber") = .EInvoiceShippingRecipientRegNumber
                    drM("EInvoiceShippingRecipientIsMalaysian") = .EInvoiceShippingRecipientIsMalaysian
                    drM("EInvoiceShippingRecipientRegType") = .EInvoiceShippingRecipientRegType
                    drM("EInvoiceShippingRecipientRegNumber_NRIC") = .EInvoiceShippingRecipientRegNumber_NRIC
                    drM("EInvoiceShippingRecipientRegNumber_PASSPORT") = .EInvoiceShippingRecipientRegNumber_PASSPORT
                    drM("EInvoiceShippingRecipientRegNumber_BRN") = .EInvoiceShippingRecipientRegNumber_BRN
                    drM("EInvoiceShippingRecipientRegNumber_ARMY") = .EInvoiceShippingRecipientRegNumber_ARMY
                    drM("EInvoiceCustomsFormReferenceNumber") = .EInvoiceCustomsFormReferenceNumber
                    drM("EInvoiceIncoterms") = .EInvoiceIncoterms
                    drM("EInvoiceFreeTradeAgreement") = .EInvoiceFreeTradeAgreement
                    drM("EInvoiceAuthorisationNumberForCertifiedExporter") = .EInvoiceAuthorisationNumberForCertifiedExporter
                    drM("EInvoiceCustomsFormNo2ReferenceNumber") = .EInvoiceCustomsFormNo2ReferenceNumber
                    drM("EInvoiceAdditionalDiscountAmount") = .EInvoiceAdditionalDiscountAmount
                    drM("EInvoiceAdditionalFeeAmount") = .EInvoiceAdditionalFeeAmount
                    drM("EInvoiceOtherChargesIsEnabled") = .EInvoiceOtherChargesIsEnabled
                    drM("EInvoiceOtherChargesAmount") = .EInvoiceOtherChargesAmount
                    drM("EInvoiceOtherChargesReason") = .EInvoiceOtherChargesReason
                    ' The empty submission and validation IDs are saved as empty strings, not
                    ' NULL.
                    drM("EInvoiceSubmissionUUID") = .EInvoiceSubmissionUUID
                    drM("EInvoiceValidationUUID") = .EInvoiceValidationUUID

                    ' Nothing at import, so both validation dates are saved as NULL.
                    If .EInvoiceValidationDateTime Is Nothing Then
                        drM("EInvoiceValidationDateTime") = DBNull.Value
                    Else
                        drM("EInvoiceValidationDateTime") = .EInvoiceValidationDateTime
                    End If

                    If .EInvoiceValidationDate Is Nothing Then
                        drM("EInvoiceValidationDate") = DBNull.Value
                    Else
                        drM("EInvoiceValidationDate") = .EInvoiceValidationDate
                    End If

                    ' The link is saved as an empty string.
                    drM("EInvoiceValidationLink") = .EInvoiceValidationLink
                    drM("EInvoiceSubmissionDocumentUUID") = .EInvoiceSubmissionDocumentUUID
                    drM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = .EInvoiceSubmissionDocumentInvoiceCodeNumber
                    drM("EInvoiceSubmissionDocumentIsRejected") = .EInvoiceSubmissionDocumentIsRejected
                    drM("EInvoiceSubmissionDocumentRejectedErrorCode") = .EInvoiceSubmissionDocumentRejectedErrorCode
                    drM("EInvoiceSubmissionDocumentRejectedErrorMessage") = .EInvoiceSubmissionDocumentRejectedErrorMessage
                    drM("EInvoiceSubmissionDocumentRejectedErrorTarget") = .EInvoiceSubmissionDocumentRejectedErrorTarget
                    drM("EInvoiceSubmissionDocumentRejectedErrorDetails") = .EInvoiceSubmissionDocumentRejectedErrorDetails

                    ' Nothing at import, so it is saved as NULL.
                    If .EInvoiceSubmissionRequestDate Is Nothing Then
                        drM("EInvoiceSubmissionRequestDate") = DBNull.Value
                    Else
                        drM("EInvoiceSubmissionRequestDate") = .EInvoiceSubmissionRequestDate
                    End If

                    drM("EInvoiceSubmissionRequestBy") = .EInvoiceSubmissionRequestBy
                    drM("EInvoiceSubmissionRequestBody") = .EInvoiceSubmissionRequestBody

                    If .EInvoiceSubmissionResponseDate Is Nothing Then
                        drM("EInvoiceSubmissionResponseDate") = DBNull.Value
                    Else
                        drM("EInvoiceSubmissionResponseDate") = .EInvoiceSubmissionResponseDate
                    End If

                    drM("EInvoiceSubmissionResponseBy") = .EInvoiceSubmissionResponseBy
                    drM("EInvoiceSubmissionResponseBody") = .EInvoiceSubmissionResponseBody
                    ' "N" for the submission response error flag.
                    drM("EInvoiceSubmissionResponseIsError") = .EInvoiceSubmissionResponseIsError
                    drM("EInvoiceSubmissionResponseErrorHttpStatusCode") = .EInvoiceSubmissionResponseErrorHttpStatusCode
                    drM("EInvoiceSubmissionResponseErrorCode") = .EInvoiceSubmissionResponseErrorCode
                    drM("EInvoiceSubmissionResponseErrorMessage") = .EInvoiceSubmissionResponseErrorMessage
                    drM("EInvoiceSubmissionResponseErrorTarget") = .EInvoiceSubmissionResponseErrorTarget
                    drM("EInvoiceSubmissionResponseErrorDetails") = .EInvoiceSubmissionResponseErrorDetails

                    ' Nothing at import, so it is saved as NULL.
                    If .EInvoiceGetSubmissionRequestDate Is Nothing Then
                        drM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                    Else
                        drM("EInvoiceGetSubmissionRequestDate") = .EInvoiceGetSubmissionRequestDate
                    End If

                    drM("EInvoiceGetSubmissionRequestBy") = .EInvoiceGetSubmissionRequestBy
                    drM("EInvoiceGetSubmissionRequestBody") = .EInvoiceGetSubmissionRequestBody

                    If .EInvoiceGetSubmissionResponseDate Is Nothing Then
                        drM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                    Else
                        drM("EInvoiceGetSubmissionResponseDate") = .EInvoiceGetSubmissionResponseDate
                    End If

                    drM("EInvoiceGetSubmissionResponseBy") = .EInvoiceGetSubmissionResponseBy
                    drM("EInvoiceGetSubmissionResponseBody") = .EInvoiceGetSubmissionResponseBody
                    drM("EInvoiceGetSubmissionResponseIsError") = .EInvoiceGetSubmissionResponseIsError
                    drM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = .EInvoiceGetSubmissionResponseErrorHttpStatusCode
                    drM("EInvoiceGetSubmissionResponseErrorCode") = .EInvoiceGetSubmissionResponseErrorCode
                    drM("EInvoiceGetSubmissionResponseErrorMessage") = .EInvoiceGetSubmissionResponseErrorMessage
                    drM("EInvoiceGetSubmissionResponseErrorTarget") = .EInvoiceGetSubmissionResponseErrorTarget
                    drM("EInvoiceGetSubmissionResponseErrorDetails") = .EInvoiceGetSubmissionResponseErrorDetails
                    drM("EInvoiceGetSubmissionOutputSubmissionUUID") = .EInvoiceGetSubmissionOutputSubmissionUUID
                    ' 0 documents at import.
                    drM("EInvoiceGetSubmissionOutputDocumentCount") = .EInvoiceGetSubmissionOutputDocumentCount

                    ' Nothing at import, so it is saved as NULL.
                    If .EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                        drM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                    Else
                        drM("EInvoiceGetSubmissionOutputDateTimeReceived") = .EInvoiceGetSubmissionOutputDateTimeReceived
                    End If

                    ' An empty overall status.
                    drM("EInvoiceGetSubmissionOutputOverallStatus") = .EInvoiceGetSubmissionOutputOverallStatus
                    drM("EInvoiceGetSubmissionOutputDocumentUUID") = .EInvoiceGetSubmissionOutputDocumentUUID
                    drM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = .EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                    drM("EInvoiceGetSubmissionOutputDocumentLongID") = .EInvoiceGetSubmissionOutputDocumentLongID
                    drM("EInvoiceGetSubmissionOutputDocumentInternalID") = .EInvoiceGetSubmissionOutputDocumentInternalID
                    drM("EInvoiceGetSubmissionOutputDocumentTypeName") = .EInvoiceGetSubmissionOutputDocumentTypeName
                    drM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = .EInvoiceGetSubmissionOutputDocumentTypeVersionName
                    drM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = .EInvoiceGetSubmissionOutputDocumentIssuerTIN
                    drM("EInvoiceGetSubmissionOutputDocumentIssuerName") = .EInvoiceGetSubmissionOutputDocumentIssuerName
                    drM("EInvoiceGetSubmissionOutputDocumentReceiverID") = .EInvoiceGetSubmissionOutputDocumentReceiverID
                    drM("EInvoiceGetSubmissionOutputDocumentReceiverName") = .EInvoiceGetSubmissionOutputDocumentReceiverName

                    If .EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                        drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                    Else
                        drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = .EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                    End If

                    If .EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                        drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                    Else
                        drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = .EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                    End If

                    If .EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                        drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                    Else
                        drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = .EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                    End If

                    ' The submission output totals are all 0.
                    drM("EInvoiceGetSubmissionOutputDocumentTotalSales") = .EInvoiceGetSubmissionOutputDocumentTotalSales
                    drM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = .EInvoiceGetSubmissionOutputDocumentTotalDiscount
                    drM("EInvoiceGetSubmissionOutputDocumentNetAmount") = .EInvoiceGetSubmissionOutputDocumentNetAmount
                    drM("EInvoiceGetSubmissionOutputDocumentTotal") = .EInvoiceGetSubmissionOutputDocumentTotal
                    drM("EInvoiceGetSubmissionOutputDocumentStatus") = .EInvoiceGetSubmissionOutputDocumentStatus

                    If .EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                        drM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                    Else
                        drM("EInvoiceGetSubmissionOutputCancelDateTime") = .EInvoiceGetSubmissionOutputCancelDateTime
                    End If

                    If .EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                        drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                    Else
                        drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = .EInvoiceGetSubmissionOutputRejectRequestDateTime
                    End If

                    drM("EInvoiceGetSubmissionOutputDocumentStatusReason") = .EInvoiceGetSubmissionOutputDocumentStatusReason
                    drM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = .EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                    ' The cancel request and response dates are Nothing, so both are saved as
                    ' NULL.
                    If .EInvoiceCancelRequestDate Is Nothing Then
                        drM("EInvoiceCancelRequestDate") = DBNull.Value
                    Else
                        drM("EInvoiceCancelRequestDate") = .EInvoiceCancelRequestDate
                    End If

                    drM("EInvoiceCancelRequestBy") = .EInvoiceCancelRequestBy
                    drM("EInvoiceCancelRequestBody") = .EInvoiceCancelRequestBody

                    If .EInvoiceCancelResponseDate Is Nothing Then
                        drM("EInvoiceCancelResponseDate") = DBNull.Value
                    Else
                        drM("EInvoiceCancelResponseDate") = .EInvoiceCancelResponseDate
                    End If

                    drM("EInvoiceCancelResponseBy") = .EInvoiceCancelResponseBy
                    drM("EInvoiceCancelResponseBody") = .EInvoiceCancelResponseBody
                    drM("EInvoiceCancelResponseIsError") = .EInvoiceCancelResponseIsError
                    drM("EInvoiceCancelResponseErrorHttpStatusCode") = .EInvoiceCancelResponseErrorHttpStatusCode
                    drM("EInvoiceCancelResponseErrorCode") = .EInvoiceCancelResponseErrorCode
                    drM("EInvoiceCancelResponseErrorMessage") = .EInvoiceCancelResponseErrorMessage
                    drM("EInvoiceCancelResponseErrorTarget") = .EInvoiceCancelResponseErrorTarget
                    drM("EInvoiceCancelResponseErrorDetails") = .EInvoiceCancelResponseErrorDetails
                    ' The process stamp is 0, and the name and user are empty.
                    drM("EInvoiceProcessStamp") = .EInvoiceProcessStamp
                    drM("EInvoiceProcessName") = .EInvoiceProcessName
                    drM("EInvoiceProcessBy") = .EInvoiceProcessBy

                    ' Both process dates are Nothing, so both are saved as NULL.
                    If .EInvoiceProcessStartDate Is Nothing Then
                        drM("EInvoiceProcessStartDate") = DBNull.Value
                    Else
                        drM("EInvoiceProcessStartDate") = .EInvoiceProcessStartDate
                    End If

                    If .EInvoiceProcessEndDate Is Nothing Then
                        drM("EInvoiceProcessEndDate") = DBNull.Value
                    Else
                        drM("EInvoiceProcessEndDate") = .EInvoiceProcessEndDate
                    End If

                    ' An empty process log and self-service address.
                    drM("EInvoiceProcessLog") = .EInvoiceProcessLog
                    drM("EInvoiceSEPSelfServiceUrl") = .EInvoiceSEPSelfServiceUrl
                    drM("EInvoiceMatchType") = .EInvoiceMatchType
                    drM("EInvoiceMatchDocumentNo") = .EInvoiceMatchDocumentNo
                    ' The last header column. The row is added to the table just below.
                    drM("EInvoiceMatchReferenceNumber") = .EInvoiceMatchReferenceNumber
                End With

                ' Every column name used above must exist in AcCusCreditNoteM. A missing one
                ' throws ArgumentException, which turns into a False return with the message in
                ' paramError.
                _dtM.Rows.Add(drM)

                ' New AcCusCreditNoteD

                Dim drD As DataRow

                ' One detail row per line object, in list order.
                For Each pItem As SmartAcc.DynaMod.Models.AcCusCreditNoteD In paramMyAcCusCreditNoteD
                    ' A new detached row for each line, built from the detail schema.
                    drD = _dtD.NewRow

                    With pItem
                        ' The GUID created in DoCalculate becomes this row's ID.
                        drD("AcCusCreditNoteDID") = .AcCusCreditNoteDID
                        drD("AcCusCreditNoteMID") = .AcCusCreditNoteMID
                        ' Item number and display sequence both start at 1.
                        drD("ItemNo") = .ItemNo
                        drD("ItemDisplaySeq") = .ItemDisplaySeq
                        drD("AcCompanyID") = .AcCompanyID
                        drD("AcStockID") = .AcStockID
                        drD("AcStockUOMID") = .AcStockUOMID
                        ' The unit price equals the credit amount and the quantity is 1.
                        drD("ItemUnitPrice") = .ItemUnitPrice
                        drD("ItemQuantity") = .ItemQuantity
                        drD("ItemGrossTotal") = .ItemGrossTotal
                        ' If with DBNull.Value and a string returns Object, so either can be
                        ' assigned to the column.
                        drD("ItemDiscountType") = If(.ItemDiscountType Is Nothing, DBNull.Value, .ItemDiscountType)
                        ' The discount amount is 0 on every line.
                        drD("ItemDiscountAmount") = .ItemDiscountAmount
                        drD("ItemTotalPrice") = .ItemTotalPrice
                        drD("ItemCurrencyRate") = .ItemCurrencyRate
                        drD("ItemLocalGrossTotal") = .ItemLocalGrossTotal
                        drD("ItemLocalDiscountAmount") = .ItemLocalDiscountAmount
                        drD("ItemLocalTotalPrice") = .ItemLocalTotalPrice
                        ' Never Nothing here, because DoCalculate read it with ToString, so a
                        ' blank description is saved as an empty string.
                        drD("ItemRemark1") = If(.ItemRemark1 Is Nothing, DBNull.Value, .ItemRemark1)
                        drD("ItemRemark2") = If(.ItemRemark2 Is Nothing, DBNull.Value, .ItemRemark2)
                        ' "N", with the match type and number empty.
                        drD("MatchIsActive") = .MatchIsActive
                        drD("MatchType") = If(.MatchType Is Nothing, DBNull.Value, .MatchType)
                        drD("MatchDocumentNo") = If(.MatchDocumentNo Is Nothing, DBNull.Value, .MatchDocumentNo)
                        drD("MatchItemNo") = .MatchItemNo
                        drD("CreateBy") = If(.CreateBy Is Nothing, DBNull.Value, .CreateBy)

                        ' The line model allows Nothing for CreateDate. DoCalculate sets it, so
                        ' the else branch is taken.
                        If .CreateDate Is Nothing Then
                            drD("CreateDate") = DBNull.Value
                        Else
                            drD("CreateDate") = .CreateDate
                        End If

                        drD("EditBy") = If(.EditBy Is Nothing, DBNull.Value, .EditBy)

                        ' Set by DoCalculate, so the else branch is taken.
                        If .EditDate Is Nothing Then
                            drD("EditDate") = DBNull.Value
                        Else
                            drD("EditDate") = .EditDate
                        End If

                        ' 0 for new lines.
                        drD("Stamp") = .Stamp
                        ' An empty string rather than Nothing, so it is saved as an empty string,
                        ' not NULL.
                        drD("AcTaxID") = If(.AcTaxID Is Nothing, DBNull.Value, .AcTaxID)
                        ' "N" for both GST-inclusive and capital goods.
                        drD("ItemIsGSTInclusive") = .ItemIsGSTInclusive
                        drD("ItemIsCapitalGoods") = .ItemIsCapitalGoods
                        drD("ItemGSTPercent") = .ItemGSTPercent
                        drD("ItemUnitPriceInput") = .ItemUnitPriceInput
                        drD("ItemUnitPriceWithGST") = .ItemUnitPriceWithGST
                        drD("ItemUnitPriceWithoutGST") = .ItemUnitPriceWithoutGST
                        drD("ItemGrossTotalWithGST") = .ItemGrossTotalWithGST
                        drD("ItemGrossTotalWithoutGST") = .ItemGrossTotalWithoutGST
                        drD("ItemDiscountAmountWithGST") = .ItemDiscountAmountWithGST
                        drD("ItemDiscountAmountWithoutGST") = .ItemDiscountAmountWithoutGST
                        drD("ItemTotalPriceWithGST") = .ItemTotalPriceWithGST
                        drD("ItemTotalPriceWithoutGST") = .ItemTotalPriceWithoutGST
                        drD("ItemGSTAmount") = .ItemGSTAmount
                        drD("ItemLocalGSTAmount") = .ItemLocalGSTAmount
                        drD("ItemLocalGrossTotalWithGST") = .ItemLocalGrossTotalWithGST
                        drD("ItemLocalGrossTotalWithoutGST") = .ItemLocalGrossTotalWithoutGST
                        drD("ItemLocalDiscountAmountWithGST") = .ItemLocalDiscountAmountWithGST
                        drD("ItemLocalDiscountAmountWithoutGST") = .ItemLocalDiscountAmountWithoutGST
                        drD("ItemLocalTotalPriceWithGST") = .ItemLocalTotalPriceWithGST
                        drD("ItemLocalTotalPriceWithoutGST") = .ItemLocalTotalPriceWithoutGST
                        ' The sales account and GST control account from company settings.
                        drD("AccountNoItem") = .AccountNoItem
                        drD("AccountNoGST") = .AccountNoGST
                        drD("AcAccountDepartmentID") = .AcAccountDepartmentID
                        drD("AcAccountJobID") = .AcAccountJobID
                        drD("AcTariffID") = If(.AcTariffID Is Nothing, DBNull.Value, .AcTariffID)
                        ' Nothing in DoCalculate, so this column is saved as NULL.
                        drD("WMSHostHeaderNo") = If(.WMSHostHeaderNo Is Nothing, DBNull.Value, .WMSHostHeaderNo)
                        drD("WMSHostDetailNo") = .WMSHostDetailNo
                        drD("StockBarcode") = If(.StockBarcode Is Nothing, DBNull.Value, .StockBarcode)
                        drD("ItemRemark3") = If(.ItemRemark3 Is Nothing, DBNull.Value, .ItemRemark3)
                        ' Always "010" or "022", so it is never NULL.
                        drD("AcEInvoiceItemClassificationID") = If(.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, .AcEInvoiceItemClassificationID)
                        ' At most 300 characters, as cut in DoCalculate.
                        drD("EInvoiceItemDescription") = .EInvoiceItemDescription
                        drD("EInvoiceItemUnitPrice") = .EInvoiceItemUnitPrice
                        ' Fixed to "06" for every line.
                        drD("AcEInvoiceItemTaxTypeID") = .AcEInvoiceItemTaxTypeID
                        drD("EInvoiceItemTaxRate") = .EInvoiceItemTaxRate
                        drD("EInvoiceItemTaxAmount") = .EInvoiceItemTaxAmount
                        drD("EInvoiceItemTaxExemptionDetails") = If(.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, .EInvoiceItemTaxExemptionDetails)
                        drD("EInvoiceItemAmountExemptedFromTax") = .EInvoiceItemAmountExemptedFromTax
                        drD("EInvoiceItemSubTotal") = .EInvoiceItemSubTotal
                        drD("EInvoiceItemTotalExcludingTax") = .EInvoiceItemTotalExcludingTax
                        drD("EInvoiceItemQuantity") = .EInvoiceItemQuantity
                        ' An empty string, since the line has no unit.
                        drD("EInvoiceItemMeasurement") = If(.EInvoiceItemMeasurement Is Nothing, DBNull.Value, .EInvoiceItemMeasurement)
                        drD("EInvoiceItemDiscountRate") = .EInvoiceItemDiscountRate
                        drD("EInvoiceItemDiscountAmount") = .EInvoiceItemDiscountAmount
                        drD("EInvoiceItemFeeChargeRate") = .EInvoiceItemFeeChargeRate
                        drD("EInvoiceItemFeeChargeAmount") = .EInvoiceItemFeeChargeAmount
                        drD("EInvoiceItemProductTariffCode") = If(.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, .EInvoiceItemProductTariffCode)
                        drD("AcEInvoiceItemOriginCountryID") = If(.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, .AcEInvoiceItemOriginCountryID)

                    End With

                    ' Adding the row marks it as new, which is what Update inserts.
                    _dtD.Rows.Add(drD)
                Next

                ' The header is inserted before the lines. Both Updates share one transaction, so
                ' if the line insert throws, the header row is not kept in AcCusCreditNoteM.
                _daM.InsertCommand = _cmbM.GetInsertCommand()
                ' Both commands are generated before the connection is opened for the transaction.
                _daD.InsertCommand = _cmbD.GetInsertCommand()
                ' Opened here so the transaction below can be bound to it.
                pMySqlConnection.Open()
                ' Leaving this Using block without Commit disposes the transaction, which rolls
                ' back any rows already inserted.
                Using myTrans As SqlTransaction = pMySqlConnection.BeginTransaction()
                    ' SqlClient requires a command on a connection with a pending transaction to
                    ' have that transaction assigned, or execution throws.
                    _daM.InsertCommand.Transaction = myTrans
                    _daD.InsertCommand.Transaction = myTrans
                    ' Inserts each row in the Added state. _dtM holds exactly one.
                    _daM.Update(_dtM)
                    ' One INSERT per line, in list order.
                    _daD.Update(_dtD)
                    ' Both inserts become permanent together here.
                    myTrans.Commit()
                End Using

            End Using
            ' Reached only after the commit and after the connection has been disposed.
            tmpResult = True

        Catch ex As Exception
            ' Only the message is returned to DoSyncData, which throws it as the run's error.
            paramError = ex.Message
            tmpResult = False
        End Try

        ' True only when both inserts were committed.
        Return tmpResult
    End Function

    ''' <summary>
    ''' Runs the posting stored procedure for one saved note on a fresh connection. Any exception
    ''' becomes a False return with its message in paramError.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusCreditNoteM As SmartAcc.DynaMod.Models.AcCusCreditNoteM, ByRef paramError As String) As Boolean
        ' Stays False unless the procedure call returns.
        Dim tmpResult As Boolean = False

        Try

            ' Posting uses its own connection and runs only for a note that DoSaveToDatabase has
            ' already written.
            Using pMySqlConnection As New SqlConnection(Me.myDBConnection.DBConnectionString)
                ' Opened explicitly, since ExecuteNonQuery needs an open connection.
                pMySqlConnection.Open()

                ' The statement names the procedure and passes the note ID as its first argument.
                Dim SqlString As String = "EXEC pfPostCusCreditNoteEInvoice @AcCusCreditNoteMID"

                ' The command is bound to this call's own connection, not to the one used for the
                ' save.
                Dim SqlCmd As New SqlCommand(SqlString, pMySqlConnection)
                ' Text rather than StoredProcedure, because the command string is a full EXEC
                ' statement.
                SqlCmd.CommandType = CommandType.Text
                ' 600 seconds allows the posting procedure up to ten minutes before SqlClient
                ' raises a timeout.
                SqlCmd.CommandTimeout = 600
                ' The only input to the procedure is the credit-note number, so the saved header
                ' must exist before this call.
                SqlCmd.Parameters.AddWithValue("AcCusCreditNoteMID", paramMyAcCusCreditNoteM.AcCusCreditNoteMID)
                ' No result is read. Success means only that the procedure returned without
                ' raising an error.
                SqlCmd.ExecuteNonQuery()

                ' The Using block would also close the connection on exit.
                pMySqlConnection.Close()
            End Using

            ' Set only after ExecuteNonQuery has returned.
            tmpResult = True

        Catch ex As Exception
            ' Only the message is kept. DoSyncData then throws it as the run's error.
            paramError = ex.Message
            tmpResult = False
        End Try

        ' True only when the procedure call completed.
        Return tmpResult
    End Function

    ''' <summary>
    ''' These six headers are the full set every file must carry, and IsValidExcelColumns checks
    ''' each of them.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' The order here is the order in which missing names are reported.
        With FExpectedColumnList
            ' Clearing first lets each run call this without listing any name twice.
            .Clear()
            ' Date, number and fee head come first, then invoice, description and credit amount.
            .Add(colNameDocDate)
            .Add(colNameDocNumber)
            .Add(colNameFeeType)
            .Add(colNameDocRefNum)
            .Add(colNameDocItemRemark)
            ' Six names in total, all matching the header fields above.
            .Add(colNameDocItemCreditAmount)
        End With
    End Sub

    ''' <summary>
    ''' Reports each expected header that is missing from the first table into paramColumnsNotFound.
    ''' Returns True only when none are missing.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean

        ' Stays False unless the loop finds no missing name.
        Dim tmpIsValid As Boolean = False
        ' Counts missing headers. Any count above zero makes the file invalid.
        Dim counter As Integer

        ' A DataSet with no tables throws on Tables(0), lands in the catch below, and the file is
        ' reported invalid.
        Try

            ' Starts at zero for each call.
            counter = 0

            'Validate Excel Header
            For Each pColumnName As String In FExpectedColumnList
                ' IndexOf returns -1 when no column of that name exists, and each such name is
                ' collected.
                If dsExcelImported.Tables(0).Columns.IndexOf(pColumnName) < 0 Then
                    ' Each missing header adds one. Two missing headers give a count of 2.
                    counter = counter + 1
                    ' Added to the caller's list, which DoSyncData writes to the log and to
                    ' SyncErrorLog.
                    paramColumnsNotFound.Add(pColumnName)
                End If
            Next

            ' Valid only when none of the six headers is missing.
            If counter = 0 Then
                tmpIsValid = True
            Else
                tmpIsValid = False
            End If
        Catch ex As Exception
            ' Any exception makes the file invalid, and paramColumnsNotFound may then hold only
            ' the names checked before the failure.
            tmpIsValid = False
        End Try

        ' True only when all expected headers were found in the first table.
        Return tmpIsValid
    End Function
End Class
