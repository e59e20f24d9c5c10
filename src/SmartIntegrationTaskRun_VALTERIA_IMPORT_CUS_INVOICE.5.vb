Imports ValbeRo.EldeNix.GalsaRo.Models
Imports Newtonsoft.Json
Imports GalsaRoWebApiClientLib
Imports System.Text

''' <summary>
''' Integration task that turns invoice rows from spreadsheet files into cash-customer invoices with
''' Malaysian e-invoice fields, saves them to AcCusInvoiceM and AcCusInvoiceD, and posts each one
''' through a stored procedure.
''' </summary>
Public Class SmartIntegrationTaskRun_VALTERIA_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' This connection is replaced at the start of each DoSyncData run. It serves the company
    ''' settings, the location lookup and the AcCustomer loads. Saving and posting each open a
    ''' connection of their own.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' The location starts from the company settings. It falls back to a row of AcLocation for the
    ''' company when the setting is empty. DoCalculate copies it into a local variable of the same
    ''' name.
    ''' </summary>
    Private _AcLocationID As String = ""
    ''' <summary>
    ''' Columns that the first table of every imported file must contain. It is filled by
    ''' DoInit_ExpectedColumnList and checked by IsValidExcelColumns.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Nothing is added to the base behaviour. The trigger method is handed unchanged to the base
    ''' class, and all of this class's import work is done in DoSyncData.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Only the task ID is set here. The connection, the location and the expected column list are
    ''' all built per run inside DoSyncData, so constructing the task touches no database and no
    ''' folder.
    ''' </summary>
    Public Sub New()
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.VALTERIA_IMPORT_CUS_INVOICE
    End Sub

    ''' <summary>
    ''' One run takes every matching file in ImportPath in sorted order. Rows whose Transaction Type
    ''' is "Invoice" are grouped by Doc No., and each new document is built, saved and posted. A
    ''' file with missing columns goes to Error and the run continues. Any exception while building,
    ''' saving or posting stops the whole run: the current file stays in the import folder, and
    ''' documents saved before the error remain in the database.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base step is called first, before this method fills the column list, replaces the
        ' connection or loads the company settings.
        MyBase.DoSyncData()

        Dim SyncStartDate As DateTime
        SyncStartDate = Now
        Dim SyncStartDateString = SyncStartDate.ToString("yyyy-MM-dd HH:mm:ss.fff")

        ' Although it sits beside document counters, TotalDocument rises once per file started, in
        ' step with RecordCount, not once per invoice.
        Dim TotalDocument As Integer = 0
        Dim CurrentDocument As String = String.Empty

        ' This must run before the file loop, because IsValidExcelColumns reads this list.
        DoInit_ExpectedColumnList()

        ' The field is reassigned here without being opened, and the SymeTra query and the
        ' AcCustomer loads receive it as it is. DoSaveToDatabase and DoPostingTransaction build
        ' their own connections from the same connection string, so the save transaction never
        ' involves this object.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' This is created before the Try. An exception while loading the company settings
        ' therefore leaves DoSyncData directly, without the outer Catch setting Failed or writing
        ' SyncErrorLog. The same object goes to DoCalculate for every document, so all invoices of
        ' one run share the accounts, supplier e-invoice fields and effective-date rule read here.
        Dim myCompanySysSetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' The only member of this client read in the code shown is EInvoiceVersion, which is
        ' copied onto each header in DoCalculate. It is built from myDBConnection rather than
        ' myConnection. Like the settings object, it is created outside the Try.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        ' The company setting takes priority. The AcLocation query below is used only when this
        ' comes back empty.
        _AcLocationID = myCompanySysSetting.AcLocationID

        Dim CustomerID As String
        ' Every invoice goes to the customer with ID CASH. DoCalculate sets the same ID and term
        ' separately, so both places have to change together.
        CustomerID = "CASH"

        Try

            Dim bll As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ' RecordCount counts files started and feeds the progress text. HasFailedFile is set
            ' only when a file goes to Error for missing columns, and it decides the final status
            ' after the loop. TotalCount is the number of files found.
            Dim RecordCount As Integer = 0
            Dim HasFailedFile As Boolean = False
            Dim TotalCount As Integer = 0

            Dim FolderPath As String
            Dim FileFilter As String
            Dim ErrorFolderPath As String
            Dim ProcessFolderPath As String

            FolderPath = ImportPath
            ' FileFormatFileName is used as the GetFiles search pattern, so it may hold wildcards.
            ' When the pattern's extension has exactly three characters, such as *.xls, .NET also
            ' matches longer extensions that begin with them, so files ending in .xlsx are picked
            ' up as well.
            FileFilter = FileFormatFileName
            ' IO.Path.Combine only builds the path text. Neither the Error nor the Processed
            ' folder exists until a file first needs to be moved there.
            ErrorFolderPath = IO.Path.Combine(FolderPath, "Error")
            ProcessFolderPath = IO.Path.Combine(FolderPath, "Processed")
            ' TopDirectoryOnly keeps the Error and Processed subfolders, which sit inside
            ' FolderPath, out of the scan. Files already moved there are not read again.
            Dim importFiles As String() = IO.Directory.GetFiles(FolderPath, FileFilter, IO.SearchOption.TopDirectoryOnly)

            ' Sorting makes files run in path order, which within one folder is file name order.
            ' Numbered or dated file names are therefore imported in sequence.
            Array.Sort(importFiles)

            ' TotalCount is only reached if GetFiles succeeded. A missing or unreadable import
            ' folder makes GetFiles throw instead, and the outer Catch turns that into a Failed
            ' run with the message in SyncErrorLog.
            TotalCount = importFiles.Length
            ' The bar counts files, not documents. It moves one step as each file starts.
            pbarMaster.Properties.Maximum = TotalCount
            ' Position is reset to 0 on every run and then raised by one before each file. With
            ' four files, the bar already shows one of four while the first file is still being
            ' read.
            pbarMaster.Position = 0

            Dim IsValidExcel As Boolean = True
            ' With no files, neither the location nor the customer is checked, and the run ends as
            ' Success without reading any data.
            If TotalCount > 0 Then
                ' ErrorInfo collects only the location message. The customer check keeps its own
                ' builder, so each thrown exception carries just the one failure that was found.
                Dim ErrorInfo As New StringBuilder

                ' The query has no ORDER BY. When a company has several locations, the one used is
                ' whichever row the server returns first.
                If String.IsNullOrEmpty(_AcLocationID) Then
                    ' The query text and its parameter are bound by the name AcCompanyID through
                    ' the SetParameter call that follows. The query is run on myConnection, the
                    ' field created for this run.
                    Dim mySqlCmd As New SymeTra(
                        "SELECT AcLocationID FROM AcLocation WHERE AcCompanyID = @AcCompanyID#s")
                    mySqlCmd.SetParameter("AcCompanyID", AcCompanyID, True)

                    ' A company with no AcLocation rows returns an empty table. That leaves the ID
                    ' empty, and the empty ID is what the existence check below is given.
                    Dim mydt As DataTable = mySqlCmd.ExecuteDataTable(myConnection)
                    If mydt.Rows.Count > 0 Then
                        ' ToString turns a DBNull cell into an empty string rather than throwing.
                        ' A null AcLocationID in the first row therefore also reaches the
                        ' existence check as empty text.
                        _AcLocationID = mydt.Rows(0)("AcLocationID").ToString()
                    End If

                End If

                ' A missing location fails the whole run before any file is read or moved.
                If Not SmartIntegrationLib.IsLocationExists(_AcLocationID, myDBConnection) Then
                    ' The message is built twice with the same text: once for the live run log and
                    ' once for the exception thrown just below.
                    DoAddLog(String.Format("Location ID: {0} not found.", _AcLocationID))
                    ErrorInfo.AppendLine(String.Format("Location ID: {0} not found.", _AcLocationID))
                    ' Setting Failed here is what makes the check below throw. The outer Catch
                    ' then sets Failed again, so the final status is the same whichever path is
                    ' taken.
                    MyBase.SyncStatus = SyncStatusEnum.Failed
                    IsValidExcel = False
                End If

                ' The Throw goes to the outer Catch, which marks the run Failed and copies the
                ' message into SyncErrorLog.
                If MyBase.SyncStatus = SyncStatusEnum.Failed Then
                    Throw New Exception(ErrorInfo.ToString)
                End If

                ' A separate builder keeps the customer message apart from the location message.
                ' Since a location failure has already thrown, this builder only ever holds the
                ' customer text.
                Dim CustomerIDStr As New StringBuilder

                ' The CASH customer must exist before any file is read. Every invoice and every
                ' AcCustomer load in DoCalculate depends on it.
                If Not SmartIntegrationLib.IsExists_AcCustomerID(CustomerID, myDBConnection) Then
                    ' As with the location check, the text is logged at once and also kept for the
                    ' exception. The run log therefore shows the failure before the outer Catch
                    ' adds it to SyncErrorLog.
                    DoAddLog(String.Format("Customer ID: {0} not found.", CustomerID))
                    CustomerIDStr.AppendLine(String.Format("Customer ID: {0} not found.", CustomerID))
                    MyBase.SyncStatus = SyncStatusEnum.Failed
                    IsValidExcel = False
                End If

                If MyBase.SyncStatus = SyncStatusEnum.Failed Then
                    Throw New Exception(CustomerIDStr.ToString)
                End If

            End If

            ' IsValidExcel is only cleared alongside setting Failed, and each of those places is
            ' followed by a Throw. When this line is reached, the value is therefore always True.
            If IsValidExcel Then
                ' Each file is read, checked, turned into documents and moved before the next file
                ' is opened. An exception therefore finds every earlier file already moved to
                ' Processed or Error.
                For Each ExcelImportFile In importFiles
                    ' Status is reset at the start of each file. The final value is set once after
                    ' the loop, or by the outer Catch.
                    MyBase.SyncStatus = SyncStatusEnum.Success

                    ' Both counters rise before the file is read, so a file that later fails still
                    ' counts. For the second of five files the progress text ends in [2/5 files].
                    RecordCount = RecordCount + 1
                    TotalDocument = TotalDocument + 1

                    ' The n0 format adds the current culture's group separator, so a count of 1200
                    ' files shows as 1,200 under an English culture.
                    lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", ExcelImportFile, RecordCount.ToString("n0"), TotalCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    pbarMaster.Position = pbarMaster.Position + 1
                    ' The label and progress bar are updated on the calling thread. DoEvents lets
                    ' the form repaint between steps of the loop.
                    Application.DoEvents()

                    ' A fresh builder is made for each file, so the column list written to the log
                    ' covers only the current file.
                    Dim InvalidImportStr As New StringBuilder
                    Dim mySmartImportExcel As New SmartExcelLib
                    ' Any exception that DoImportFile lets escape, for example from a locked or
                    ' unreadable file, is not caught here. It reaches the outer Catch, stops the
                    ' run and leaves this file in the import folder.
                    mySmartImportExcel.DoImportFile(ExcelImportFile, True)
                    ' Only Tables(0) of this dataset is used, both for the column check and for
                    ' the rows.
                    Dim mySourceDataset = mySmartImportExcel.DatasetForProcessing

                    ' The column check appends missing names to this list. Because a new list is
                    ' made for each file, names from an earlier file never appear in a later
                    ' message.
                    Dim InvalidColumnNameList As New List(Of String)

                    '*******************************
                    'Checking file excel
                    If Not IsValidExcelColumns(mySourceDataset, InvalidColumnNameList) Then

                        ' The same heading goes to the per-file builder, which is written to the
                        ' run log, and to SyncErrorLog, which keeps it after the run. The vbCrLf
                        ' inside the format puts the file path and the phrase about required
                        ' columns on separate lines.
                        InvalidImportStr.AppendLine()
                        InvalidImportStr.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", ExcelImportFile, vbCrLf))
                        SyncErrorLog.AppendLine()
                        SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", ExcelImportFile, vbCrLf))

                        ' Each missing column becomes its own line under that heading. A file
                        ' lacking Doc No. and Debit Amount produces two lines, in the order of
                        ' FExpectedColumnList.
                        For Each columnItem In InvalidColumnNameList
                            InvalidImportStr.AppendLine(String.Format("{0}", columnItem))
                            SyncErrorLog.AppendLine(String.Format("{0}", columnItem))
                        Next
                        ' Only the per-file builder goes to the run log here. SyncErrorLog was
                        ' already written line by line above.
                        DoAddLog(InvalidImportStr.ToString())

                        ' The Error folder is created on first need, so a run without a bad file
                        ' never creates it.
                        If Not System.IO.Directory.Exists(ErrorFolderPath) Then
                            System.IO.Directory.CreateDirectory(ErrorFolderPath)
                        End If

                        ' Copy with overwrite, then delete, replaces any same-named file already
                        ' in the Error folder. If the delete fails, the file stays in the import
                        ' folder as well and is checked again on the next run.
                        Try
                            System.IO.File.Copy(ExcelImportFile, IO.Path.Combine(ErrorFolderPath, IO.Path.GetFileName(ExcelImportFile)), True)
                            System.IO.File.Delete(ExcelImportFile)
                        Catch ex As Exception
                            ' A failed move to Processed goes only to the run log. A failed move
                            ' to Error, by contrast, is written to SyncErrorLog and is reported
                            ' with the run's errors.
                            SyncErrorLog.AppendLine($"Failed to move file to {ErrorFolderPath}. {ex.Message}")
                        End Try

                        ' HasFailedFile stays set for the rest of the run even if later files
                        ' succeed, and it is set whether or not the move worked. Continue For
                        ' skips the rows of this file entirely, so none of its documents is
                        ' created.
                        HasFailedFile = True
                        Continue For

                    End If


                    '*******************************


                    Dim DateGroupList = (From row As DataRow In mySourceDataset.Tables(0).Rows
                                         Where row.Field(Of String)("Transaction Type") = "Invoice"
                                         Select row.Field(Of String)("Doc No.")).Distinct().ToList()


                    ' DateGroupList holds each distinct Doc No. among rows whose Transaction Type
                    ' equals "Invoice" exactly. All other rows of the sheet are ignored.
                    Dim CurrentNo As Integer = 0
                    ' MaxNo includes documents that will later be skipped as already existing. The
                    ' progress text therefore counts over every distinct Doc No. of the file,
                    ' reaching 3 of 3 even when two of the three were skipped.
                    Dim MaxNo As Integer = DateGroupList.Count

                    ' Each Doc No. is handled completely, from existence check through
                    ' calculation, save and posting, before the next one starts. A failure on the
                    ' third document leaves the first two saved and posted.
                    For Each DocumentNo In DateGroupList
                        CurrentNo = CurrentNo + 1

                        lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", DocumentNo, CurrentNo.ToString("n0"), MaxNo.ToString("n0"))
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()


                        ' The existence check on Doc No. is what makes a rerun repeatable.
                        ' Documents created by an earlier run, even one that stopped part-way
                        ' through a file, are logged and skipped rather than inserted a second
                        ' time.
                        If Not SmartIntegrationLib.IsExists_AcCusInvoiceMID(DocumentNo, myDBConnection) Then
                            DoAddLog(String.Format("Creating New Document: {0}", DocumentNo))
                            Application.DoEvents()

                            ' A new DataView is made for each document over the whole first table.
                            ' The RowFilter set below limits the view to this document's rows and
                            ' leaves the underlying table untouched.
                            Dim mySourceDataView As New DataView(mySourceDataset.Tables(0))
                            ' The same filter, on document type and number, is used for the header
                            ' view and the detail view, so both read exactly the same sheet rows.
                            Dim mySearchConfig As New SymeTra("[Transaction Type]= @DocumentType#s AND [Doc No.] = @DocumentNumber#s")
                            ' The document type value is the same literal used by the grouping
                            ' query above, so exactly the rows that produced this Doc No. are
                            ' selected.
                            mySearchConfig.SetParameter("DocumentType", "Invoice", True)
                            mySearchConfig.SetParameter("DocumentNumber", DocumentNo, True)
                            ' GenerateScript builds the filter text from the two values just set.
                            ' The same SymeTra object generates the detail view's filter, so a
                            ' change to its parameters affects both views.
                            mySourceDataView.RowFilter = mySearchConfig.GenerateScript(False)

                            Dim ColumnList As String() = {"System Log Date", "Doc No."}
                            ' ToTable(True, ...) keeps one row per distinct pair of System Log
                            ' Date and Doc No. Every line of a document must therefore carry the
                            ' same date. Two dates under one Doc No. would give two header rows,
                            ' and the loop below still stops after its first pass, so the invoice
                            ' is saved once.
                            Dim HderDt = mySourceDataView.ToTable(True, ColumnList)

                            ' Only the first header row drives the save, because of the Exit For
                            ' at the end of this block. DoCalculate, however, receives the whole
                            ' HderDt table, not just this row.
                            For Each rowHder As DataRow In HderDt.Rows
                                ' These values are read only for the log lines below. DoCalculate
                                ' reads the date and the Doc No. again from HderDt itself.
                                Dim DocumentDate As String = rowHder("System Log Date").ToString
                                ' CustomerCode is always the CASH ID fixed in DoSyncData, never a
                                ' value from the sheet. AgentCode holds the Doc No. and is logged
                                ' under the Invoice Number label.
                                Dim CustomerCode As String = CustomerID
                                Dim AgentCode As String = rowHder("Doc No.").ToString

                                DoAddLog(String.Format("Document Date: {0}", DocumentDate))
                                DoAddLog(String.Format("Customer ID : {0}", CustomerCode))
                                DoAddLog(String.Format("Invoice Number : {0}", AgentCode))

                                Application.DoEvents()

                                ' The detail view applies filter text regenerated from the same
                                ' SymeTra object. It keeps every sheet row of this document, in
                                ' the table's own order.
                                Dim mySourceDataViewDetl As New DataView(mySourceDataset.Tables(0))
                                mySourceDataViewDetl.RowFilter = mySearchConfig.GenerateScript(False)
                                Dim ColumnListDetl As String() = {"Description", "Credit Amount", "Debit Amount"}
                                ' ToTable(False, ...) keeps duplicate rows, so two identical sheet
                                ' rows become two invoice lines.
                                Dim DetlDt = mySourceDataViewDetl.ToTable(False, ColumnListDetl)

                                ' ItemNo counts lines in DetlDt order, the same order DoCalculate
                                ' uses. The numbers in the log therefore match the ItemNo values
                                ' saved on the lines.
                                Dim ItemNo As Integer = 0

                                ' This loop only writes the log and builds no invoice data. Even
                                ' so, a Debit Amount it cannot parse ends the run before
                                ' DoCalculate is reached.
                                For Each rowDetl As DataRow In DetlDt.Rows
                                    ItemNo = ItemNo + 1
                                    ' ToString turns a DBNull Description into an empty string, so
                                    ' a blank description logs as nothing after its label.
                                    Dim ItemRemark As String = rowDetl("Description").ToString
                                    Dim ItemQuantity As Decimal = 1
                                    ' This figure is only for the log; DoCalculate reads the price
                                    ' again from DetlDt. A blank or DBNull Debit Amount is logged as
                                    ' zero, matching the default in DoCalculate. Parsing follows the
                                    ' current culture, because the cell is turned into text first.
                                    Dim ItemUnitPrice As Decimal = 0
                                    If Not String.IsNullOrEmpty(rowDetl("Debit Amount").ToString) Then
                                        ' Convert.ToDecimal of text follows the current culture.
                                        ' Under an English culture the text 1,234.50 gives
                                        ' 1234.50. Text that is not a number throws
                                        ' FormatException and ends the run through the outer
                                        ' Catch.
                                        ItemUnitPrice = Convert.ToDecimal(rowDetl("Debit Amount").ToString)
                                    End If
                                    ' The discount, tax code and tax amount are fixed here because
                                    ' DoCalculate builds every line without discount or tax. The
                                    ' log therefore always shows 0.00 and an empty tax.
                                    Dim ItemDiscountAmount As Decimal = 0
                                    Dim ItemTaxCode As String = String.Empty
                                    Dim ItemTaxAmount As Decimal = 0
                                    ' With the quantity fixed at 1, the logged amount equals the
                                    ' unit price: a Debit Amount of 150.00 logs an amount of
                                    ' 150.00.
                                    Dim ItemTotalPrice As Decimal = (ItemQuantity * ItemUnitPrice)
                                    ' This classification text is only logged. DoCalculate sets
                                    ' the same text on every saved line, so the two must change
                                    ' together.
                                    Dim Classification As String = "010"


                                    DoAddLog(String.Format("   Item No: {0}", ItemNo.ToString()))
                                    DoAddLog(String.Format("   Item Remark 1 : {0}", ItemRemark))
                                    ' N0 shows the quantity without decimals, so the fixed
                                    ' quantity always logs as 1. The price lines use N2, with two
                                    ' decimals and the culture's group separator, as in 1,234.50.
                                    DoAddLog(String.Format("   Quantity : {0}", ItemQuantity.ToString("N0")))
                                    DoAddLog(String.Format("   Unit Price : {0}", ItemUnitPrice.ToString("N2")))
                                    DoAddLog(String.Format("   Discount : {0}", ItemDiscountAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Tax : {0}", ItemTaxCode))
                                    DoAddLog(String.Format("   TaxAmt : {0}", ItemTaxAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Amount : {0}", ItemTotalPrice.ToString("N2")))
                                    DoAddLog(String.Format("   Classification : {0}", Classification))

                                    Application.DoEvents()

                                Next

                                '=Calculation process 
                                Dim MyInvoiceM As New AcCusInvoiceM
                                ' These are filled through DoCalculate's ByRef parameters and then
                                ' handed to the save and the posting for this one document.
                                Dim MyInvoiceDList As New List(Of AcCusInvoiceD)
                                ' Each of the three error strings is set by its method only when
                                ' that method returns False. It then becomes the message of the
                                ' exception thrown next.
                                Dim mtoCalError As String = String.Empty

                                ' DoCalculate reports failure through its return value and
                                ' mtoCalError. Throwing here turns that into a stop of the whole
                                ' run.
                                If Not DoCalculate(HderDt, DetlDt, MyInvoiceM, MyInvoiceDList, myCompanySysSetting, myEInvoiceApiClient, mtoCalError) Then

                                    ' The new exception carries only the caught exception's text,
                                    ' so the type and stack of the original failure do not reach
                                    ' SyncErrorLog.
                                    Throw New Exception(mtoCalError)
                                End If

                                lblProgress.Text = String.Format("Saving document: {0}...", DocumentNo)

                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim mtoSaveError As String = String.Empty

                                ' Posting is given only the invoice ID, so the header and lines
                                ' must be in the database before it runs.
                                If Not DoSaveToDatabase(MyInvoiceM, MyInvoiceDList, mtoSaveError) Then
                                    ' A failed save throws before posting, so an invoice whose
                                    ' insert failed is never posted. Because the save runs in one
                                    ' transaction, none of its rows remain, and the next run finds
                                    ' no invoice with this Doc No. and builds it again.
                                    Throw New Exception(mtoSaveError)
                                End If

                                lblProgress.Text = String.Format("Posting document: {0}...", DocumentNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim mtoPostError As String = String.Empty
                                ' Posting runs after the save, on a separate connection. If it
                                ' fails, the invoice rows stay saved and unposted. The run then
                                ' stops through the outer Catch, and on the next run this document
                                ' is skipped at the existence check above.
                                If Not DoPostingTransaction(MyInvoiceM, mtoPostError) Then
                                    Throw New Exception(mtoPostError)
                                End If

                                Exit For
                            Next

                        Else
                            ' A skipped document is not compared with the sheet. Lines or amounts
                            ' that changed since the first import are not applied.
                            DoAddLog(String.Format("Record skipped due to Document already exists: {0}", DocumentNo))
                            Application.DoEvents()
                        End If

                    Next

                    ' This point is reached only after every document of the file has been handled
                    ' or skipped. The Processed folder is created on first use.
                    If Not System.IO.Directory.Exists(ProcessFolderPath) Then
                        System.IO.Directory.CreateDirectory(ProcessFolderPath)
                    End If

                    ' A failed move is only logged, and the run carries on. The file stays in the
                    ' import folder, and on the next run its documents are skipped as already
                    ' existing.
                    Try
                        ' Copy with overwrite followed by delete acts as a move that replaces any
                        ' same-named file already in Processed. Importing the same file name twice
                        ' keeps only the later copy there.
                        System.IO.File.Copy(ExcelImportFile, IO.Path.Combine(ProcessFolderPath, IO.Path.GetFileName(ExcelImportFile)), True)
                        System.IO.File.Delete(ExcelImportFile)
                    Catch ex As Exception
                        ' The message goes only to the run log, not to SyncErrorLog, and the
                        ' status is not changed. The run can therefore still end as Success.
                        DoAddLog(ex.Message)
                        Application.DoEvents()
                    End Try

                Next
            End If

            ' This text is set only when every file was reached without an exception. The error
            ' path writes its own text in the Catch below.
            lblProgress.Text = "Process completed."
            Application.DoEvents()
            ' Set after every file: Failed when a file went to the Error folder for missing
            ' columns. Those files are listed in SyncErrorLog.
            MyBase.SyncStatus = If(HasFailedFile, SyncStatusEnum.Failed, SyncStatusEnum.Success)

        Catch ex As Exception
            ' Any exception from the checks, calculation, save or post ends up here. Files not yet
            ' reached stay in the import folder for the next run.
            lblProgress.Text = "Process completed with errors."
            ' Failed is set here even when earlier files were fully imported. Their documents stay
            ' in the database and their files stay in Processed.
            MyBase.SyncStatus = SyncStatusEnum.Failed
            ' Only the exception's message is stored. For the exceptions thrown by this method
            ' itself, that is the text from the failed check, calculation, save or posting.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub


    ''' <summary>
    ''' Builds one AcCusInvoiceM and its AcCusInvoiceD list from a header table and a detail table.
    ''' Returns False with paramError set when an exception is caught. Each sheet row becomes one
    ''' line with quantity 1, priced at its Debit Amount, with no tax and no discount.
    ''' </summary>
    Private Function DoCalculate(paramCusInvoiceM As DataTable, _
                                 paramCusInvoiceD As DataTable, _
                                 ByRef paramAcCusInvoiceM As AcCusInvoiceM, _
                                 ByRef paramAcCusInvoiceD As List(Of AcCusInvoiceD), _
                                 paramCompanySetting As SmartCompanySystemSetting, _
                                 paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, _
                                 ByRef paramError As String) As Boolean

        ' The result starts False and becomes True only after every header row has been built
        ' without an exception.
        Dim mtoResult As Boolean = False
        Dim mtoActionBy As String

        Dim mtoDocumentDate As DateTime
        Dim mtoDateTimeNow As DateTime

        Try
            ' CreateBy and EditBy on the header and every line are set to this fixed user name.
            mtoActionBy = "SMART"

            ' One timestamp is shared by the audit dates of the header and all its lines.
            mtoDateTimeNow = Now

            ' When the table has several rows, each pass builds a fresh header with all the detail
            ' lines and overwrites the ByRef outputs. The values from the last row are the ones
            ' returned. An empty table leaves the outputs untouched and still returns True.
            For Each rowHder As DataRow In paramCusInvoiceM.Rows

                '/*Insert AcCusInvoiceM*/

                '//Set PK
                Dim _AcCompanyID As String = AcCompanyID
                ' The Doc No. text becomes the invoice ID unchanged, with no trimming. The saved
                ' ID is therefore the same string that the existence check in DoSyncData looked
                ' up.
                Dim _AcCusInvoiceMID As String = rowHder("Doc No.").ToString

                ' The date text must be exactly a two-digit day, an English three-letter month and
                ' a four-digit year, separated by hyphens. The invariant culture fixes the month
                ' names. Any other layout throws FormatException, which the Catch below returns as
                ' paramError, and the caller then aborts the run.
                Dim _DocumentDate As DateTime = DateTime.ParseExact(rowHder("System Log Date").ToString(), "dd-MMM-yyyy", System.Globalization.CultureInfo.InvariantCulture)

                ' This local copy shadows the field of the same name. The header gets the location
                ' resolved at the start of the run.
                Dim _AcLocationID As String = Me._AcLocationID

                ' This must match the customer checked in DoSyncData.
                Dim _AcCustomerID As String = "CASH"

                ' The header and the line list are new objects on every pass, so nothing carries
                ' over from an earlier header row or an earlier document.
                Dim myInvoiceM As New AcCusInvoiceM
                Dim myInvoiceDList As New List(Of AcCusInvoiceD)

                Dim myCompanySysSetting As SmartCompanySystemSetting
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager

                ' These are local aliases for the settings and the e-invoice client passed in by
                ' DoSyncData. Both are shared by every document of the run.
                myCompanySysSetting = paramCompanySetting
                myEInvoiceApiClient = paramEInvoiceApiClient

                Dim myCust As AcCustomer
                ' The customer record supplies the ship-to fields and the buyer e-invoice fields
                ' set below.
                myCust = New AcCustomer(_AcCustomerID, myConnection)


                '/*Insert AcCusInvoiceM*/
                myInvoiceM.AcCusInvoiceMID = _AcCusInvoiceMID
                ' The header's customer, term and salesman are fixed strings. They are read from
                ' neither the sheet nor the customer record.
                myInvoiceM.AcCustomerID = _AcCustomerID
                myInvoiceM.AcLocationID = _AcLocationID
                myInvoiceM.DocumentDate = _DocumentDate
                myInvoiceM.AcTermID = "CASH"


                myInvoiceM.AcSalesmanID = "NA"

                '/*Calculate Total in the Document Item level*/
                myInvoiceM.DocumentItemGrossTotal = 0 'Gross Total  
                ' These zero totals are overwritten once the lines are built, further down in this
                ' method.
                myInvoiceM.DocumentItemDiscountTotal = 0 'Discount Total
                myInvoiceM.DocumentItemTotalPrice = 0 'Total Price

                ' The document-level discount and the cent balance stay 0 after the lines are
                ' summed. The net and final amounts are set again further down.
                myInvoiceM.DocumentDiscountType = String.Empty
                myInvoiceM.DocumentDiscountAmount = 0
                myInvoiceM.DocumentNetAmount = 0
                myInvoiceM.DocumentCentBalance = 0
                myInvoiceM.DocumentFinalAmount = 0

                ' The currency is MYR at rate 1. Every local amount below is therefore equal to
                ' its document amount. The line rate, also 1, must stay in step with this one.
                myInvoiceM.AcCurrencyID = "MYR"
                myInvoiceM.CurrencyRate = 1.0

                myInvoiceM.DocumentLocalItemTotalPrice = 0
                myInvoiceM.DocumentLocalDiscountAmount = 0
                myInvoiceM.DocumentLocalNetAmount = 0
                myInvoiceM.DocumentLocalCentBalance = 0
                myInvoiceM.DocumentLocalFinalAmount = 0

                myInvoiceM.RefDocumentNo = String.Empty
                myInvoiceM.DocumentRemark = String.Empty
                myInvoiceM.ExtraRemark1 = String.Empty
                myInvoiceM.ExtraRemark2 = String.Empty
                myInvoiceM.ExtraRemark3 = String.Empty
                myInvoiceM.ExtraRemark4 = String.Empty
                myInvoiceM.DocumentNote = String.Empty

                ' The flags in this method use the text Y and N rather than Boolean values.
                myInvoiceM.IsCancel = "N"
                myInvoiceM.DocumentYourReference = String.Empty
                myInvoiceM.ShipToRemark = String.Empty
                myInvoiceM.ShipToShipVia = String.Empty
                ' The ship-to fields are copied from the CASH customer record, so every imported
                ' invoice carries that customer's ship-to address and contacts.
                myInvoiceM.ShipToAddress1 = myCust.ShipToAddress1
                myInvoiceM.ShipToAddress2 = myCust.ShipToAddress2
                myInvoiceM.ShipToAddress3 = myCust.ShipToAddress3
                myInvoiceM.ShipToAddress4 = myCust.ShipToAddress4
                myInvoiceM.ShipToPhone1 = myCust.ShipToPhone1
                myInvoiceM.ShipToPhone2 = myCust.ShipToPhone2
                myInvoiceM.ShipToFax = myCust.ShipToFax
                myInvoiceM.ShipToContact1 = myCust.ShipToContact1
                myInvoiceM.ShipToContact2 = myCust.ShipToContact2
                myInvoiceM.ShipToAttention = myCust.ShipToAttention

                ' The header and its lines share the user name and the single timestamp from the
                ' top of the method. CreateDate therefore equals EditDate on everything inserted
                ' for the document.
                myInvoiceM.CreateBy = mtoActionBy
                myInvoiceM.CreateDate = mtoDateTimeNow
                myInvoiceM.EditBy = mtoActionBy
                myInvoiceM.EditDate = mtoDateTimeNow
                ' Stamp starts at 0 on the header, as it does on every line.
                myInvoiceM.Stamp = 0
                myInvoiceM.AcCountryID = String.Empty
                myInvoiceM.AcCompanyID = _AcCompanyID

                ' GST is off. Each WithGST and WithoutGST pair below holds the same amount, and
                ' all tax amounts are zero.
                myInvoiceM.IsEnableGST = "N"

                myInvoiceM.DocumentItemGrossTotalWithGST = 0
                myInvoiceM.DocumentItemGrossTotalWithoutGST = 0

                myInvoiceM.DocumentItemDiscountAmountWithGST = 0
                myInvoiceM.DocumentItemDiscountAmountWithoutGST = 0

                myInvoiceM.DocumentItemTotalPriceWithGST = 0
                myInvoiceM.DocumentItemTotalPriceWithoutGST = 0

                myInvoiceM.DocumentItemGSTAmount = 0
                myInvoiceM.DocumentItemLocalGSTAmount = 0

                myInvoiceM.DocumentLocalItemGrossTotal = 0
                myInvoiceM.DocumentLocalItemGrossTotalWithGST = 0
                myInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0

                myInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0
                myInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0

                ' The trade, discount and tax accounts, the department and the job all come from
                ' the company settings loaded once per run, not from the customer.
                myInvoiceM.AccountNoTrade = myCompanySysSetting.AccountNoTradeDebtorControl
                myInvoiceM.AcAccountDepartmentID = myCompanySysSetting.AcAccountDepartmentID
                myInvoiceM.AcAccountJobID = myCompanySysSetting.AcAccountJobID

                myInvoiceM.AccountNoDiscount = myCompanySysSetting.AccountNoSalesDiscount
                myInvoiceM.AccountNoTax = myCompanySysSetting.AccountNoSalesTax
                myInvoiceM.IsDepositTransaction = "N"

                myInvoiceM.AcCusSalesOrderMID = String.Empty

                myInvoiceM.IsRoundCent = "N"

                'Export Declaration Number
                myInvoiceM.ExportDeclarationNumber = String.Empty


                'isImport
                myInvoiceM.SubCompanyIsImport = "N"
                myInvoiceM.SubCompanyActionBy = String.Empty

                ' Nothing here becomes DBNull when DoSaveToDatabase writes the header row.
                myInvoiceM.SubCompanyActionDate = Nothing

                '/*HR Module*/
                myInvoiceM.IsEnableSVT = "N"
                myInvoiceM.IsEnableSLT = "N"
                myInvoiceM.SSTExemptionCertNumber = String.Empty

                myInvoiceM.AcShippingMethodID = String.Empty

                ' E-invoice applicability is decided by the document date taken from the sheet,
                ' not by the date of the run.
                If myCompanySysSetting.IsEInvoiceMYSEffective(_DocumentDate) Then
                    myInvoiceM.IsEnableEInvoiceMYS = "Y"
                Else
                    myInvoiceM.IsEnableEInvoiceMYS = "N"
                End If

                ' A new document starts in flow Open with empty status IDs, as it has not been
                ' submitted yet.
                myInvoiceM.AcEInvoiceDocumentFlowID = "Open"
                myInvoiceM.AcEInvoiceDocumentStatusID = String.Empty
                myInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty


                'Claer value for Consolidated

                myInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing

                myInvoiceM.EInvoiceEligibleSubmitDateFrom = Nothing
                myInvoiceM.EInvoiceEligibleSubmitDateTo = Nothing
                myInvoiceM.EInvoiceEligibleScheduledSubmitDate = Nothing

                myInvoiceM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myInvoiceM.EInvoiceEligibleRequestRejectDateTo = Nothing

                myInvoiceM.EInvoiceEligibleCancelDateFrom = Nothing
                myInvoiceM.EInvoiceEligibleCancelDateTo = Nothing
                myInvoiceM.IsConsolidatedEInvoice = "N"

                myInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing

                ' Supplier fields come from the company settings and buyer fields from the CASH
                ' customer record. The same two parties therefore appear on every imported
                ' invoice.
                myInvoiceM.EInvoiceRegName_Supplier = myCompanySysSetting.EInvoiceRegName

                myInvoiceM.EInvoiceRegName_Buyer = myCust.EInvoiceRegName
                myInvoiceM.EInvoiceRegTIN_Supplier = myCompanySysSetting.EInvoiceRegTIN
                myInvoiceM.EInvoiceRegNumber_Supplier = myCompanySysSetting.EInvoiceRegNumber
                myInvoiceM.EInvoiceSupplierIsMalaysian = myCompanySysSetting.EInvoiceIsMalaysian

                myInvoiceM.EInvoiceSupplierRegType = myCompanySysSetting.EInvoiceRegType
                myInvoiceM.EInvoiceSupplierRegNumber_NRIC = myCompanySysSetting.EInvoiceRegNumber_NRIC
                myInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySysSetting.EInvoiceRegNumber_PASSPORT
                myInvoiceM.EInvoiceSupplierRegNumber_BRN = myCompanySysSetting.EInvoiceRegNumber_BRN
                myInvoiceM.EInvoiceSupplierRegNumber_ARMY = myCompanySysSetting.EInvoiceRegNumber_ARMY

                ' A blank SST number is stored as NA instead of empty. The tourism tax number and
                ' the buyer SST number below follow the same rule.
                If Not String.IsNullOrEmpty(myCompanySysSetting.EInvoiceRegSSTNumber) Then
                    myInvoiceM.EInvoiceRegSSTNumber_Supplier = myCompanySysSetting.EInvoiceRegSSTNumber
                Else
                    myInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                If Not String.IsNullOrEmpty(myCompanySysSetting.EInvoiceRegTourismTaxRegNumber) Then
                    myInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySysSetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                myInvoiceM.EInvoiceRegEmail_Supplier = myCompanySysSetting.EInvoiceRegEmail

                myInvoiceM.AcEInvoiceSupplierMSICID_Supplier = myCompanySysSetting.AcEInvoiceSupplierMSICID
                myInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySysSetting.EInvoiceRegBusinessActivityDescription

                ' A customer with no TIN gets a fixed buyer TIN string, an empty registration
                ' number and type NRIC. A customer with a TIN supplies all three of its own
                ' values.
                If String.IsNullOrEmpty(myCust.EInvoiceRegTIN) Then
                    myInvoiceM.EInvoiceRegTIN_Buyer = "EI00000000010"
                    myInvoiceM.EInvoiceRegNumber_Buyer = ""
                    myInvoiceM.EInvoiceBuyerRegType = "NRIC"
                Else
                    myInvoiceM.EInvoiceRegTIN_Buyer = myCust.EInvoiceRegTIN
                    myInvoiceM.EInvoiceRegNumber_Buyer = myCust.EInvoiceRegNumber
                    myInvoiceM.EInvoiceBuyerRegType = myCust.EInvoiceRegType
                End If

                ' These buyer fields are copied from the customer record whichever TIN branch ran
                ' above. A customer without a TIN still supplies its IsMalaysian flag and its
                ' NRIC, passport, BRN and army numbers.
                myInvoiceM.EInvoiceBuyerIsMalaysian = myCust.EInvoiceIsMalaysian
                myInvoiceM.EInvoiceBuyerRegNumber_NRIC = myCust.EInvoiceRegNumber_NRIC
                myInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = myCust.EInvoiceRegNumber_PASSPORT
                myInvoiceM.EInvoiceBuyerRegNumber_BRN = myCust.EInvoiceRegNumber_BRN
                myInvoiceM.EInvoiceBuyerRegNumber_ARMY = myCust.EInvoiceRegNumber_ARMY

                If Not String.IsNullOrEmpty(myCust.EInvoiceRegSSTNumber) Then
                    myInvoiceM.EInvoiceRegSSTNumber_Buyer = myCust.EInvoiceRegSSTNumber
                Else
                    myInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                myInvoiceM.EInvoiceRegEmail_Buyer = myCust.EInvoiceRegEmail

                ' The supplier address is read from the company settings and the buyer address
                ' from the customer, field by field, with no fallback when a field is empty.
                myInvoiceM.EInvoiceAddressLine0_Supplier = myCompanySysSetting.EInvoiceAddressLine0
                myInvoiceM.EInvoiceAddressLine1_Supplier = myCompanySysSetting.EInvoiceAddressLine1
                myInvoiceM.EInvoiceAddressLine2_Supplier = myCompanySysSetting.EInvoiceAddressLine2
                myInvoiceM.EInvoiceAddressPostalZone_Supplier = myCompanySysSetting.EInvoiceAddressPostalZone
                myInvoiceM.EInvoiceAddressCityName_Supplier = myCompanySysSetting.EInvoiceAddressCityName
                myInvoiceM.AcEInvoiceAddressStateID_Supplier = myCompanySysSetting.AcEInvoiceAddressStateID
                myInvoiceM.AcEInvoiceAddressCountryID_Supplier = myCompanySysSetting.AcEInvoiceAddressCountryID

                myInvoiceM.EInvoiceAddressLine0_Buyer = myCust.EInvoiceAddressLine0
                myInvoiceM.EInvoiceAddressLine1_Buyer = myCust.EInvoiceAddressLine1
                myInvoiceM.EInvoiceAddressLine2_Buyer = myCust.EInvoiceAddressLine2
                myInvoiceM.EInvoiceAddressPostalZone_Buyer = myCust.EInvoiceAddressPostalZone
                myInvoiceM.EInvoiceAddressCityName_Buyer = myCust.EInvoiceAddressCityName
                myInvoiceM.AcEInvoiceAddressStateID_Buyer = myCust.AcEInvoiceAddressStateID
                myInvoiceM.AcEInvoiceAddressCountryID_Buyer = myCust.AcEInvoiceAddressCountryID

                myInvoiceM.EInvoiceRegContactNumber_Supplier = myCompanySysSetting.EInvoiceRegContactNumber
                myInvoiceM.EInvoiceRegContactNumber_Buyer = myCust.EInvoiceRegContactNumber

                ' The version text comes from the e-invoice client built once per run, so all
                ' invoices of a run carry the same version.
                myInvoiceM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion

                ' Every invoice this task creates gets the same document type text.
                myInvoiceM.AcEInvoiceDocumentTypeID = "01" 'Or Invoice

                ' The e-invoice document number is the sheet's Doc No., the same value as the
                ' invoice ID.
                myInvoiceM.EInvoiceDocumentNumber = myInvoiceM.AcCusInvoiceMID

                myInvoiceM.EInvoiceValidationUUID_Original = String.Empty
                myInvoiceM.EInvoiceCancelReason = String.Empty

                ' ParseExact gives a date with a zero time of day. EInvoiceDate and DocumentDate
                ' therefore both hold midnight of the sheet's day.
                myInvoiceM.EInvoiceDate = _DocumentDate

                ' The calendar day comes from the document date and the time of day from the clock
                ' when this line runs. Re-importing the same document on another run therefore
                ' gives the same EInvoiceDate but a different EInvoiceDateTime.
                myInvoiceM.EInvoiceDateTime = New DateTime(_DocumentDate.Year, _DocumentDate.Month, _DocumentDate.Day, Now().Hour, Now().Minute, Now().Second)

                myInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty

                ' The e-invoice currency is read from the company settings, while the header
                ' currency is fixed at MYR. The two are set independently, and both rates are 1.
                myInvoiceM.AcEInvoiceCurrencyID = myCompanySysSetting.AcCurrencyID
                myInvoiceM.EInvoiceCurrencyRate = 1.0

                myInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty
                myInvoiceM.EInvoiceBillingPeriodStartDate = Nothing
                myInvoiceM.EInvoiceBillingPeriodEndDate = Nothing

                ' The document tax type must match the tax type set on each line further down.
                myInvoiceM.AcEInvoiceItemTaxTypeID_Document = "06"
                ' The tax amount and the taxable amount per tax type start at 0 and are set to 0
                ' again after the lines are summed, so they stay 0 whatever the lines hold.
                myInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0

                myInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0 'Typically equals to EInvoiceTotalExcludingTax.
                ' This Nothing is replaced by an empty string after the lines are summed, so the
                ' header is saved with an empty exemption text.
                myInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing

                myInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The e-invoice totals set to 0 in this block are placeholders. The totals
                ' excluding and including tax, the net, discount, tax and payable amounts are all
                ' recomputed from the lines further down.
                myInvoiceM.EInvoiceTotalExcludingTax = 0 'Single Line Total
                myInvoiceM.EInvoiceTotalIncludingTax = 0 'Total Excluding Tax + Total Taxes

                myInvoiceM.EInvoiceTotalNetAmount = 0
                myInvoiceM.EInvoiceTotalDiscountValue = 0
                myInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                myInvoiceM.EInvoiceTotalTaxAmount = 0
                myInvoiceM.EInvoiceTotalPayableAmount = 0

                myInvoiceM.EInvoiceRoundingAmount = 0

                myInvoiceM.AcEInvoicePaymentModeID = String.Empty
                myInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty
                myInvoiceM.EInvoicePaymentTerms = String.Empty
                myInvoiceM.EInvoicePrePaymentAmount = 0
                myInvoiceM.EInvoicePrePaymentDate = Nothing
                myInvoiceM.EInvoicePrePaymentDateTime = Nothing
                myInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing

                myInvoiceM.EInvoiceBillReferenceNumber = Nothing

                ' The shipping recipient is marked not applicable and billing is marked the same
                ' as shipping. The recipient's IsMalaysian and type fields still get the fixed
                ' defaults Y and NRIC, with every registration number empty.
                myInvoiceM.EInvoiceIsShippingRecipientApplicable = "N"
                myInvoiceM.EInvoiceIsBillingSameAsShipping = "Y"
                myInvoiceM.EInvoiceShippingRecipientName = String.Empty
                myInvoiceM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myInvoiceM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myInvoiceM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myInvoiceM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myInvoiceM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myInvoiceM.EInvoiceShippingRecipientTIN = String.Empty
                myInvoiceM.EInvoiceShippingRecipientRegNumber = String.Empty

                myInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myInvoiceM.EInvoiceShippingRecipientRegType = "NRIC"
                myInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty

                myInvoiceM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myInvoiceM.EInvoiceIncoterms = String.Empty
                myInvoiceM.EInvoiceFreeTradeAgreement = String.Empty
                myInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                myInvoiceM.EInvoiceAdditionalDiscountAmount = 0
                myInvoiceM.EInvoiceAdditionalFeeAmount = 0
                myInvoiceM.EInvoiceOtherChargesIsEnabled = "N"
                myInvoiceM.EInvoiceOtherChargesAmount = 0
                myInvoiceM.EInvoiceOtherChargesReason = String.Empty

                '/*Submission status*/
                myInvoiceM.EInvoiceSubmissionUUID = String.Empty
                myInvoiceM.EInvoiceValidationUUID = String.Empty
                myInvoiceM.EInvoiceValidationDateTime = Nothing
                myInvoiceM.EInvoiceValidationDate = Nothing

                myInvoiceM.EInvoiceValidationLink = String.Empty

                myInvoiceM.EInvoiceSubmissionDocumentUUID = String.Empty
                myInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myInvoiceM.EInvoiceSubmissionDocumentIsRejected = "N"
                myInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty


                myInvoiceM.EInvoiceSubmissionRequestDate = Nothing
                myInvoiceM.EInvoiceSubmissionRequestBy = String.Empty
                myInvoiceM.EInvoiceSubmissionRequestBody = String.Empty
                myInvoiceM.EInvoiceSubmissionResponseDate = Nothing
                myInvoiceM.EInvoiceSubmissionResponseBy = String.Empty
                myInvoiceM.EInvoiceSubmissionResponseBody = String.Empty
                myInvoiceM.EInvoiceSubmissionResponseIsError = "N"
                myInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myInvoiceM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myInvoiceM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myInvoiceM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myInvoiceM.EInvoiceSubmissionResponseErrorDetails = String.Empty

                '///*Inovice Detail Status*/
                myInvoiceM.EInvoiceGetSubmissionRequestDate = Nothing
                myInvoiceM.EInvoiceGetSubmissionRequestBy = String.Empty
                myInvoiceM.EInvoiceGetSubmissionRequestBody = String.Empty
                myInvoiceM.EInvoiceGetSubmissionResponseDate = Nothing
                myInvoiceM.EInvoiceGetSubmissionResponseBy = String.Empty
                myInvoiceM.EInvoiceGetSubmissionResponseBody = Nothing
                myInvoiceM.EInvoiceGetSubmissionResponseIsError = "N"
                myInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myInvoiceM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myInvoiceM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myInvoiceM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myInvoiceM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty

                myInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myInvoiceM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty

                myInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0

                myInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                '///*Cancel Invoice Document Status*/
                myInvoiceM.EInvoiceCancelRequestDate = Nothing
                myInvoiceM.EInvoiceCancelRequestBy = String.Empty
                myInvoiceM.EInvoiceCancelRequestBody = String.Empty
                myInvoiceM.EInvoiceCancelResponseDate = Nothing
                myInvoiceM.EInvoiceCancelResponseBy = String.Empty
                myInvoiceM.EInvoiceCancelResponseBody = String.Empty
                myInvoiceM.EInvoiceCancelResponseIsError = "N"
                myInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myInvoiceM.EInvoiceCancelResponseErrorCode = String.Empty
                myInvoiceM.EInvoiceCancelResponseErrorMessage = String.Empty
                myInvoiceM.EInvoiceCancelResponseErrorTarget = String.Empty
                myInvoiceM.EInvoiceCancelResponseErrorDetails = String.Empty

                ' The process fields start with a stamp of 0 and no start or end date.
                myInvoiceM.EInvoiceProcessStamp = 0
                myInvoiceM.EInvoiceProcessName = String.Empty
                myInvoiceM.EInvoiceProcessBy = String.Empty
                myInvoiceM.EInvoiceProcessStartDate = Nothing
                myInvoiceM.EInvoiceProcessEndDate = Nothing
                myInvoiceM.EInvoiceProcessLog = String.Empty

                myInvoiceM.EInvoiceSEPSelfServiceUrl = String.Empty

                myInvoiceM.EInvoiceMatchType = String.Empty
                myInvoiceM.EInvoiceMatchDocumentNo = String.Empty
                myInvoiceM.EInvoiceMatchReferenceNumber = String.Empty


                ' Lines are numbered from 1 in DetlDt order. The number serves as both ItemNo and
                ' ItemDisplaySeq.
                Dim RowNo As Integer = 0


                ' Each pass turns one DetlDt row into one line. An empty DetlDt would give a
                ' header with no lines and every sum 0.
                For Each rowDetl As DataRow In paramCusInvoiceD.Rows

                    'Insert into AcCusInvoiceD

                    RowNo = RowNo + 1

                    ' ToString turns a DBNull description into an empty string. That keeps the
                    ' Length check on ItemRemark1 further down from meeting Nothing.
                    Dim mtoDescription As String = rowDetl("Description").ToString
                    ' Each sheet row is one line of quantity 1. For example, a Debit Amount of
                    ' 150.00 gives a unit price, gross total and total price of 150.00.
                    Dim mtoQuantity As Decimal = 1
                    ' The price starts at 0 and is replaced only when the cell's text is not
                    ' empty.
                    Dim mtoUnitPrice As Decimal = 0
                    Dim mtoDiscountAmount As Decimal = 0

                    Dim mtoIsGSTInclusive As String = "N"


                    Dim myMatchType As Integer = 0

                    Dim mtoGSTAmount As Decimal = 0

                    ' A blank or DBNull Debit Amount leaves the unit price at 0. In the current
                    ' flow, though, the logging loop in DoSyncData would already have thrown on
                    ' such a value.
                    If Not String.IsNullOrEmpty(rowDetl("Debit Amount").ToString()) Then
                        ' Unlike the logging loop in DoSyncData, this converts the cell itself
                        ' rather than its text. A numeric cell is converted directly, and only a
                        ' text cell is parsed with the current culture.
                        mtoUnitPrice = Convert.ToDecimal(rowDetl("Debit Amount"))
                    End If


                    ' myMatchType is fixed at 0 above, so every line is written with
                    ' ItemIsGSTInclusive set to N.
                    If myMatchType = 0 Then
                        mtoIsGSTInclusive = "N"
                    Else
                        mtoIsGSTInclusive = "Y"
                    End If


                    '/*Perform calculation value for Price.*/
                    '/*Unit Price*/

                    Dim myItemNo As Integer
                    myItemNo = RowNo


                    Dim myInvoiceD As New AcCusInvoiceD

                    ' Each line gets a new GUID, so line IDs never repeat between runs.
                    myInvoiceD.AcCusInvoiceDID = System.Guid.NewGuid.ToString
                    ' The line's header ID is copied from the header built above, which ties every
                    ' line to this Doc No.
                    myInvoiceD.AcCusInvoiceMID = myInvoiceM.AcCusInvoiceMID
                    myInvoiceD.ItemNo = myItemNo
                    myInvoiceD.ItemDisplaySeq = CDec(myItemNo)
                    myInvoiceD.AcCompanyID = _AcCompanyID
                    ' No stock item or unit is linked. The empty unit is why the e-invoice
                    ' measurement further down is empty too.
                    myInvoiceD.AcStockID = ""
                    myInvoiceD.AcStockUOMID = ""

                    myInvoiceD.ItemUnitPrice = mtoUnitPrice
                    myInvoiceD.ItemQuantity = mtoQuantity
                    ' With quantity 1, the gross total equals the unit price: a unit price of
                    ' 75.50 gives a gross total of 75.50.
                    myInvoiceD.ItemGrossTotal = myInvoiceD.ItemUnitPrice * mtoQuantity


                    '/*Item Discount*/
                    myInvoiceD.ItemDiscountType = mtoDiscountAmount.ToString
                    ' The discount is 0, and the discount type set just above is that 0 turned
                    ' into text, so it is saved as the string 0.
                    myInvoiceD.ItemDiscountAmount = mtoDiscountAmount


                    '/*gst*/
                    myInvoiceD.ItemTotalPrice = myInvoiceD.ItemGrossTotal - myInvoiceD.ItemDiscountAmount
                    ' A line rate of 1 makes every local amount below equal to its document
                    ' amount. For example, a total price of 75.50 gives a local total price of
                    ' 75.50.
                    myInvoiceD.ItemCurrencyRate = 1.0

                    myInvoiceD.ItemLocalGrossTotal = myInvoiceD.ItemGrossTotal * myInvoiceD.ItemCurrencyRate
                    myInvoiceD.ItemLocalDiscountAmount = myInvoiceD.ItemDiscountAmount * myInvoiceD.ItemCurrencyRate
                    myInvoiceD.ItemLocalTotalPrice = myInvoiceD.ItemTotalPrice * myInvoiceD.ItemCurrencyRate

                    ' ItemRemark1 keeps the full description. Only the e-invoice description
                    ' further down is shortened.
                    myInvoiceD.ItemRemark1 = mtoDescription
                    myInvoiceD.ItemRemark2 = String.Empty

                    ' Matching is off, so no line refers to another document or item.
                    myInvoiceD.MatchIsActive = "N"
                    myInvoiceD.MatchType = String.Empty
                    myInvoiceD.MatchDocumentNo = String.Empty
                    myInvoiceD.MatchItemNo = 0

                    myInvoiceD.CreateBy = mtoActionBy
                    myInvoiceD.CreateDate = mtoDateTimeNow
                    myInvoiceD.EditBy = mtoActionBy
                    myInvoiceD.EditDate = mtoDateTimeNow
                    myInvoiceD.Stamp = 0

                    ' No tax ID is set, in line with the zero GST percent and the zero amounts on
                    ' the line.
                    myInvoiceD.AcTaxID = String.Empty
                    myInvoiceD.ItemIsGSTInclusive = mtoIsGSTInclusive
                    myInvoiceD.ItemIsCapitalGoods = "N"

                    myInvoiceD.ItemGSTPercent = 0
                    ' Without GST, the input price, the price with GST and the price without GST
                    ' all equal the unit price.
                    myInvoiceD.ItemUnitPriceInput = myInvoiceD.ItemUnitPrice
                    myInvoiceD.ItemUnitPriceWithGST = myInvoiceD.ItemUnitPrice
                    myInvoiceD.ItemUnitPriceWithoutGST = myInvoiceD.ItemUnitPrice

                    myInvoiceD.ItemGrossTotalWithGST = myInvoiceD.ItemGrossTotal
                    myInvoiceD.ItemGrossTotalWithoutGST = myInvoiceD.ItemGrossTotal
                    myInvoiceD.ItemDiscountAmountWithGST = myInvoiceD.ItemDiscountAmount
                    myInvoiceD.ItemDiscountAmountWithoutGST = myInvoiceD.ItemDiscountAmount
                    myInvoiceD.ItemTotalPriceWithGST = myInvoiceD.ItemTotalPrice
                    myInvoiceD.ItemTotalPriceWithoutGST = myInvoiceD.ItemTotalPrice

                    ' The GST amount is always 0 here, so the local GST amount is 0 as well.
                    myInvoiceD.ItemGSTAmount = mtoGSTAmount

                    myInvoiceD.ItemLocalGSTAmount = mtoGSTAmount * myInvoiceD.ItemCurrencyRate

                    myInvoiceD.ItemLocalGrossTotalWithGST = myInvoiceD.ItemGrossTotalWithGST * myInvoiceD.ItemCurrencyRate
                    myInvoiceD.ItemLocalGrossTotalWithoutGST = myInvoiceD.ItemGrossTotalWithoutGST * myInvoiceD.ItemCurrencyRate

                    myInvoiceD.ItemLocalDiscountAmountWithGST = myInvoiceD.ItemDiscountAmountWithGST * myInvoiceD.ItemCurrencyRate
                    myInvoiceD.ItemLocalDiscountAmountWithoutGST = myInvoiceD.ItemDiscountAmountWithoutGST * myInvoiceD.ItemCurrencyRate

                    myInvoiceD.ItemLocalTotalPriceWithGST = myInvoiceD.ItemTotalPriceWithGST * myInvoiceD.ItemCurrencyRate
                    myInvoiceD.ItemLocalTotalPriceWithoutGST = myInvoiceD.ItemTotalPriceWithoutGST * myInvoiceD.ItemCurrencyRate

                    ' The sales and GST output accounts come from the company settings. Every line
                    ' gets the same accounts.
                    myInvoiceD.AccountNoItem = myCompanySysSetting.AccountNoSales
                    ' Every line gets the same sales and GST output accounts and the same
                    ' department and job, all read from the company settings.
                    myInvoiceD.AccountNoGST = myCompanySysSetting.AccountNoGSTOutputControl

                    myInvoiceD.AcAccountDepartmentID = myCompanySysSetting.AcAccountDepartmentID
                    myInvoiceD.AcAccountJobID = myCompanySysSetting.AcAccountJobID

                    '/*Optional Info*/
                    myInvoiceD.AcDocumentChannelID = Nothing
                    ' These channel IDs are Nothing, which DoSaveToDatabase writes as DBNull.
                    myInvoiceD.AcDocumentChannelStoreID = Nothing
                    myInvoiceD.AcDocumentChannelOrderID = Nothing
                    myInvoiceD.AcDocumentChannelOrderItemID = Nothing

                    myInvoiceD.AcSalesmanID = String.Empty
                    myInvoiceD.AcSalesmanID02 = String.Empty
                    ' Both commission amounts are 0, and both salesman fields are empty strings
                    ' rather than Nothing.
                    myInvoiceD.SalesmanCommissionAmount = 0
                    myInvoiceD.SalesmanCommissionAmount02 = 0

                    myInvoiceD.AcTariffID = String.Empty
                    myInvoiceD.AcDocumentMarketplaceOrderID = String.Empty
                    myInvoiceD.AcDocumentMarketplaceChannelName = String.Empty

                    myInvoiceD.StockBarcode = String.Empty

                    myInvoiceD.ItemRemark3 = String.Empty

                    '//*eInvoice Data
                    myInvoiceD.AcEInvoiceItemClassificationID = "010"

                    ' The e-invoice description is cut to its first 300 characters, while
                    ' ItemRemark1 keeps the full text. For example, a 350-character description
                    ' loses its last 50 characters here only.
                    If myInvoiceD.ItemRemark1.Length <= 300 Then
                        myInvoiceD.EInvoiceItemDescription = (myInvoiceD.ItemRemark1)
                    Else
                        myInvoiceD.EInvoiceItemDescription = (myInvoiceD.ItemRemark1).Substring(0, 300)
                    End If

                    ' The e-invoice unit price, subtotal and total excluding tax use the
                    ' without-GST figures, which equal the plain price and totals when GST is off.
                    myInvoiceD.EInvoiceItemUnitPrice = myInvoiceD.ItemUnitPriceWithoutGST

                    ' The line tax type text must match the tax type set on the header. The tax
                    ' rate and tax amount copy the zero GST percent and the zero GST amount.
                    myInvoiceD.AcEInvoiceItemTaxTypeID = "06"
                    myInvoiceD.EInvoiceItemTaxRate = myInvoiceD.ItemGSTPercent
                    myInvoiceD.EInvoiceItemTaxAmount = myInvoiceD.ItemGSTAmount

                    myInvoiceD.EInvoiceItemTaxExemptionDetails = String.Empty
                    ' No amount is exempt from tax, and the exemption text is empty rather than
                    ' Nothing.
                    myInvoiceD.EInvoiceItemAmountExemptedFromTax = 0

                    myInvoiceD.EInvoiceItemSubTotal = myInvoiceD.ItemGrossTotalWithoutGST

                    myInvoiceD.EInvoiceItemTotalExcludingTax = myInvoiceD.ItemTotalPriceWithoutGST

                    ' CDec converts the quantity of 1 into the e-invoice quantity of 1.
                    myInvoiceD.EInvoiceItemQuantity = CDec(myInvoiceD.ItemQuantity)

                    ' The unit of measure is cut to 5 characters. With no stock item it is empty
                    ' here, so the measurement is empty too.
                    If myInvoiceD.AcStockUOMID.Length <= 5 Then
                        ' With an empty unit this branch is taken, since an empty string has
                        ' length 0.
                        myInvoiceD.EInvoiceItemMeasurement = myInvoiceD.AcStockUOMID
                    Else
                        myInvoiceD.EInvoiceItemMeasurement = myInvoiceD.AcStockUOMID.Substring(0, 5)
                    End If

                    ' The discount and fee rates and amounts are 0 because the line carries
                    ' neither a discount nor a fee.
                    myInvoiceD.EInvoiceItemDiscountRate = 0
                    myInvoiceD.EInvoiceItemDiscountAmount = myInvoiceD.ItemDiscountAmount

                    myInvoiceD.EInvoiceItemFeeChargeRate = 0
                    myInvoiceD.EInvoiceItemFeeChargeAmount = 0

                    myInvoiceD.EInvoiceItemProductTariffCode = String.Empty
                    myInvoiceD.AcEInvoiceItemOriginCountryID = String.Empty
                    myInvoiceD.AcINCardPointExemptID = String.Empty

                    ' Lines are added in DetlDt order. The header sums below read this list, so
                    ' they must run after the loop has finished.
                    myInvoiceDList.Add(myInvoiceD)

                Next


                ' Header totals are the sums of the lines. For example, lines of 100.00 and 50.00
                ' give a gross total, total price and net amount of 150.00 each.
                myInvoiceM.DocumentItemGrossTotal = myInvoiceDList.Sum(Function(x) x.ItemGrossTotal)
                ' The discount total adds line discounts that are all 0, so it is 0.
                myInvoiceM.DocumentItemDiscountTotal = myInvoiceDList.Sum(Function(x) x.ItemDiscountAmount)
                ' The total price adds the line totals. Lines of 100.00 and 50.00 give 150.00.
                myInvoiceM.DocumentItemTotalPrice = myInvoiceDList.Sum(Function(x) x.ItemTotalPrice)

                myInvoiceM.DocumentDiscountType = String.Empty
                myInvoiceM.DocumentDiscountAmount = 0

                ' The net amount sums the with-GST totals, which equal the plain totals when GST
                ' is off. Lines of 100.00 and 50.00 give 150.00.
                myInvoiceM.DocumentNetAmount = myInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                myInvoiceM.DocumentCentBalance = 0
                ' The final amount equals the net amount, since there is no cent rounding and the
                ' cent balance is 0.
                myInvoiceM.DocumentFinalAmount = myInvoiceM.DocumentNetAmount

                ' The local item total price sums the lines' local totals, which equal their
                ' totals at rate 1.
                myInvoiceM.DocumentLocalItemTotalPrice = myInvoiceDList.Sum(Function(x) x.ItemLocalTotalPrice)
                myInvoiceM.DocumentLocalDiscountAmount = 0
                ' The local amounts equal the document amounts because the rate is 1. For example,
                ' a net amount of 150.00 gives local net and final amounts of 150.00.
                myInvoiceM.DocumentLocalNetAmount = myInvoiceM.DocumentNetAmount
                myInvoiceM.DocumentLocalCentBalance = 0
                myInvoiceM.DocumentLocalFinalAmount = myInvoiceM.DocumentNetAmount


                '/*Calculate Total in the Detail level.*/

                '/*NonGST Only*/
                myInvoiceM.DocumentItemGrossTotalWithGST = myInvoiceDList.Sum(Function(x) x.ItemGrossTotalWithGST)
                ' Each with-GST and without-GST sum here adds line figures that are equal, so the
                ' two header values match. Lines of 100.00 and 50.00 give 150.00 in both.
                myInvoiceM.DocumentItemGrossTotalWithoutGST = myInvoiceDList.Sum(Function(x) x.ItemGrossTotalWithoutGST)

                myInvoiceM.DocumentItemDiscountAmountWithGST = myInvoiceDList.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myInvoiceM.DocumentItemDiscountAmountWithoutGST = myInvoiceDList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)


                myInvoiceM.DocumentItemTotalPriceWithGST = myInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                myInvoiceM.DocumentItemTotalPriceWithoutGST = myInvoiceDList.Sum(Function(x) x.ItemTotalPriceWithoutGST)

                ' Both GST sums add line amounts of 0, so the header's GST amount and local GST
                ' amount are 0.
                myInvoiceM.DocumentItemGSTAmount = myInvoiceDList.Sum(Function(x) x.ItemGSTAmount)
                myInvoiceM.DocumentItemLocalGSTAmount = myInvoiceDList.Sum(Function(x) x.ItemLocalGSTAmount)

                '/*if enable GST*/
                myInvoiceM.DocumentLocalItemGrossTotal = myInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotal)
                ' The local gross totals sum each line's local gross figure. At rate 1, lines of
                ' 100.00 and 50.00 give 150.00 for the plain, with-GST and without-GST values
                ' alike.
                myInvoiceM.DocumentLocalItemGrossTotalWithGST = myInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myInvoiceM.DocumentLocalItemGrossTotalWithoutGST = myInvoiceDList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)

                myInvoiceM.DocumentLocalItemDiscountTotalWithGST = myInvoiceDList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = myInvoiceDList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)


                ' These are reset to 0 and empty after the line sums. The tax per type, the
                ' taxable amount and the exemption fields therefore stay at these values
                ' regardless of the lines.
                myInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myInvoiceM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The e-invoice discount is the sum of the lines' local discounts without GST,
                ' which is 0 here.
                myInvoiceM.EInvoiceTotalDiscountValue = myInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                ' The fee charge and rounding amounts are fixed at 0, so they add nothing to the
                ' e-invoice totals below.
                myInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                myInvoiceM.EInvoiceRoundingAmount = 0

                ' The e-invoice tax is the summed GST, which is 0 here. The net amount is the
                ' total price without GST: 150.00 for lines of 100.00 and 50.00.
                myInvoiceM.EInvoiceTotalTaxAmount = myInvoiceM.DocumentItemGSTAmount
                myInvoiceM.EInvoiceTotalNetAmount = myInvoiceM.DocumentItemTotalPriceWithoutGST
                ' Total excluding tax is the total price without GST minus the document discount.
                ' Total including tax adds the GST total. For example, 150.00 − 0 = 150.00, then
                ' 150.00 + 0 = 150.00.
                myInvoiceM.EInvoiceTotalExcludingTax = myInvoiceM.DocumentItemTotalPriceWithoutGST - myInvoiceM.DocumentDiscountAmount
                myInvoiceM.EInvoiceTotalIncludingTax = myInvoiceM.EInvoiceTotalExcludingTax + myInvoiceM.DocumentItemGSTAmount

                ' The payable amount equals the document final amount, 150.00 in the same example.
                myInvoiceM.EInvoiceTotalPayableAmount = myInvoiceM.DocumentFinalAmount

                '//*Assign to Globo Variable
                paramAcCusInvoiceM = myInvoiceM
                ' The ByRef outputs are replaced on each header row. When the loop ends they hold
                ' the last row's header and its line list.
                paramAcCusInvoiceD = myInvoiceDList

            Next

            ' True is set only once every header row has been built without an exception.
            mtoResult = True

        Catch ex As Exception
            ' Only the message text is returned. The caller wraps it in a new exception, so the
            ' original exception type is lost.
            paramError = ex.Message
            mtoResult = False
        End Try

        Return mtoResult
    End Function


    ''' <summary>
    ''' Inserts one header row and its lines through adapters whose INSERT commands are generated by
    ''' SqlCommandBuilder. Returns False with paramError on any exception, including a duplicate
    ''' key.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusInvoiceM As AcCusInvoiceM,
                                      ByRef paramMyAcCusInvoiceD As List(Of AcCusInvoiceD),
                                      ByRef paramError As String) As Boolean


        ' The result stays False unless the commit below is reached.
        Dim mtoResult As Boolean = False

        Try

            Dim _sql_AcCusInvoiceM As String
            Dim _sql_AcCusInvoiceD As String

            Dim _AcCusInvoiceM As DataTable
            Dim _AcCusInvoiceD As DataTable

            ' WHERE 1 = 2 returns no rows but the full column schema of the table. NewRow then has
            ' every column, and Update sends only INSERTs for the added rows.
            _sql_AcCusInvoiceM = "SELECT * FROM AcCusInvoiceM WHERE 1 = 2"
            ' The detail table is read the same way, giving an empty table with the full
            ' AcCusInvoiceD schema.
            _sql_AcCusInvoiceD = "SELECT * FROM AcCusInvoiceD WHERE 1 = 2"

            ' This method uses its own connection rather than myConnection. Fill opens a closed
            ' connection and closes it again; it is opened explicitly for the Updates, which share
            ' one transaction.
            Using myDBConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                ' Each table has its own adapter and command builder on the same connection, so
                ' each builder produces an INSERT for its own table's columns.
                Dim _cmd_AcCusInvoiceM As New SqlClient.SqlDataAdapter(_sql_AcCusInvoiceM, myDBConn)
                ' The command builder generates the INSERT from the SELECT's column list, so the
                ' row must use the same column names as the table.
                Dim _cb_AcCusInvoiceM As New SqlClient.SqlCommandBuilder(_cmd_AcCusInvoiceM)

                Dim _cmd_AcCusInvoiceD As New SqlClient.SqlDataAdapter(_sql_AcCusInvoiceD, myDBConn)
                Dim _cb_AcCusInvoiceD As New SqlClient.SqlCommandBuilder(_cmd_AcCusInvoiceD)

                ' Filling with the empty query loads only the schema. Both tables start with the
                ' real column names and types and no rows.
                _AcCusInvoiceM = New DataTable("AcCusInvoiceM")
                _cmd_AcCusInvoiceM.Fill(_AcCusInvoiceM)
                _AcCusInvoiceD = New DataTable("AcCusInvoiceD")
                _cmd_AcCusInvoiceD.Fill(_AcCusInvoiceD)

                Dim myRow_AcCusInvoiceM As DataRow

                ' NewRow gives a row with the table's schema that is not yet part of the table.
                ' Any column not assigned below stays DBNull, because Fill does not bring column
                ' defaults from the server.
                myRow_AcCusInvoiceM = _AcCusInvoiceM.NewRow()
                myRow_AcCusInvoiceM("AcCusInvoiceMID") = paramMyAcCusInvoiceM.AcCusInvoiceMID 'Mandatory - required by Line DELETE Command
                myRow_AcCusInvoiceM("AcCustomerID") = paramMyAcCusInvoiceM.AcCustomerID 'Mandatory - required by Line DELETE Command
                myRow_AcCusInvoiceM("AcLocationID") = paramMyAcCusInvoiceM.AcLocationID
                myRow_AcCusInvoiceM("DocumentDate") = paramMyAcCusInvoiceM.DocumentDate
                myRow_AcCusInvoiceM("AcTermID") = paramMyAcCusInvoiceM.AcTermID
                myRow_AcCusInvoiceM("AcSalesmanID") = paramMyAcCusInvoiceM.AcSalesmanID

                myRow_AcCusInvoiceM("DocumentItemGrossTotal") = paramMyAcCusInvoiceM.DocumentItemGrossTotal
                myRow_AcCusInvoiceM("DocumentItemDiscountTotal") = paramMyAcCusInvoiceM.DocumentItemDiscountTotal
                myRow_AcCusInvoiceM("DocumentItemTotalPrice") = paramMyAcCusInvoiceM.DocumentItemTotalPrice

                myRow_AcCusInvoiceM("DocumentDiscountType") = paramMyAcCusInvoiceM.DocumentDiscountType
                myRow_AcCusInvoiceM("DocumentDiscountAmount") = paramMyAcCusInvoiceM.DocumentDiscountAmount

                myRow_AcCusInvoiceM("DocumentNetAmount") = paramMyAcCusInvoiceM.DocumentNetAmount
                myRow_AcCusInvoiceM("DocumentCentBalance") = paramMyAcCusInvoiceM.DocumentCentBalance
                myRow_AcCusInvoiceM("DocumentFinalAmount") = paramMyAcCusInvoiceM.DocumentFinalAmount

                myRow_AcCusInvoiceM("AcCurrencyID") = paramMyAcCusInvoiceM.AcCurrencyID
                myRow_AcCusInvoiceM("CurrencyRate") = paramMyAcCusInvoiceM.CurrencyRate

                myRow_AcCusInvoiceM("DocumentLocalItemTotalPrice") = paramMyAcCusInvoiceM.DocumentLocalItemTotalPrice
                myRow_AcCusInvoiceM("DocumentLocalDiscountAmount") = paramMyAcCusInvoiceM.DocumentLocalDiscountAmount

                myRow_AcCusInvoiceM("DocumentLocalNetAmount") = paramMyAcCusInvoiceM.DocumentLocalNetAmount

                myRow_AcCusInvoiceM("DocumentLocalCentBalance") = paramMyAcCusInvoiceM.DocumentLocalCentBalance
                myRow_AcCusInvoiceM("DocumentLocalFinalAmount") = paramMyAcCusInvoiceM.DocumentLocalFinalAmount

                myRow_AcCusInvoiceM("RefDocumentNo") = paramMyAcCusInvoiceM.RefDocumentNo
                myRow_AcCusInvoiceM("DocumentRemark") = paramMyAcCusInvoiceM.DocumentRemark

                myRow_AcCusInvoiceM("ExtraRemark1") = paramMyAcCusInvoiceM.ExtraRemark1
                myRow_AcCusInvoiceM("ExtraRemark2") = paramMyAcCusInvoiceM.ExtraRemark2
                myRow_AcCusInvoiceM("ExtraRemark3") = paramMyAcCusInvoiceM.ExtraRemark3
                myRow_AcCusInvoiceM("ExtraRemark4") = paramMyAcCusInvoiceM.ExtraRemark4

                myRow_AcCusInvoiceM("DocumentNote") = paramMyAcCusInvoiceM.DocumentNote
                myRow_AcCusInvoiceM("IsCancel") = paramMyAcCusInvoiceM.IsCancel
                myRow_AcCusInvoiceM("DocumentYourReference") = paramMyAcCusInvoiceM.DocumentYourReference
                myRow_AcCusInvoiceM("ShipToRemark") = paramMyAcCusInvoiceM.ShipToRemark
                myRow_AcCusInvoiceM("ShipToShipVia") = paramMyAcCusInvoiceM.ShipToShipVia

                myRow_AcCusInvoiceM("ShipToAddress1") = paramMyAcCusInvoiceM.ShipToAddress1
                myRow_AcCusInvoiceM("ShipToAddress2") = paramMyAcCusInvoiceM.ShipToAddress2
                myRow_AcCusInvoiceM("ShipToAddress3") = paramMyAcCusInvoiceM.ShipToAddress3
                myRow_AcCusInvoiceM("ShipToAddress4") = paramMyAcCusInvoiceM.ShipToAddress4
                myRow_AcCusInvoiceM("ShipToPhone1") = paramMyAcCusInvoiceM.ShipToPhone1
                myRow_AcCusInvoiceM("ShipToPhone2") = paramMyAcCusInvoiceM.ShipToPhone2
                myRow_AcCusInvoiceM("ShipToFax") = paramMyAcCusInvoiceM.ShipToFax

                myRow_AcCusInvoiceM("ShipToContact1") = paramMyAcCusInvoiceM.ShipToContact1
                myRow_AcCusInvoiceM("ShipToContact2") = paramMyAcCusInvoiceM.ShipToContact2
                myRow_AcCusInvoiceM("ShipToAttention") = paramMyAcCusInvoiceM.ShipToAttention
                myRow_AcCusInvoiceM("CreateBy") = paramMyAcCusInvoiceM.CreateBy
                myRow_AcCusInvoiceM("CreateDate") = paramMyAcCusInvoiceM.CreateDate
                myRow_AcCusInvoiceM("EditBy") = paramMyAcCusInvoiceM.EditBy
                myRow_AcCusInvoiceM("EditDate") = paramMyAcCusInvoiceM.EditDate
                myRow_AcCusInvoiceM("Stamp") = paramMyAcCusInvoiceM.Stamp
                myRow_AcCusInvoiceM("AcCountryID") = paramMyAcCusInvoiceM.AcCountryID

                myRow_AcCusInvoiceM("AcCompanyID") = paramMyAcCusInvoiceM.AcCompanyID
                myRow_AcCusInvoiceM("IsEnableGST") = paramMyAcCusInvoiceM.IsEnableGST

                myRow_AcCusInvoiceM("DocumentItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithGST
                myRow_AcCusInvoiceM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithoutGST

                myRow_AcCusInvoiceM("DocumentItemDiscountAmountWithGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithGST
                myRow_AcCusInvoiceM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST

                myRow_AcCusInvoiceM("DocumentItemTotalPriceWithGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithGST
                myRow_AcCusInvoiceM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                myRow_AcCusInvoiceM("DocumentItemGSTAmount") = paramMyAcCusInvoiceM.DocumentItemGSTAmount
                myRow_AcCusInvoiceM("DocumentItemLocalGSTAmount") = paramMyAcCusInvoiceM.DocumentItemLocalGSTAmount

                myRow_AcCusInvoiceM("DocumentLocalItemGrossTotal") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotal
                myRow_AcCusInvoiceM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST
                myRow_AcCusInvoiceM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST

                myRow_AcCusInvoiceM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST
                myRow_AcCusInvoiceM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST

                myRow_AcCusInvoiceM("AccountNoTrade") = paramMyAcCusInvoiceM.AccountNoTrade
                myRow_AcCusInvoiceM("AcAccountDepartmentID") = paramMyAcCusInvoiceM.AcAccountDepartmentID
                myRow_AcCusInvoiceM("AcAccountJobID") = paramMyAcCusInvoiceM.AcAccountJobID

                myRow_AcCusInvoiceM("AccountNoDiscount") = paramMyAcCusInvoiceM.AccountNoDiscount
                myRow_AcCusInvoiceM("AccountNoTax") = paramMyAcCusInvoiceM.AccountNoTax

                myRow_AcCusInvoiceM("IsDepositTransaction") = paramMyAcCusInvoiceM.IsDepositTransaction
                myRow_AcCusInvoiceM("AcCusSalesOrderMID") = paramMyAcCusInvoiceM.AcCusSalesOrderMID

                myRow_AcCusInvoiceM("IsRoundCent") = paramMyAcCusInvoiceM.IsRoundCent

                myRow_AcCusInvoiceM("ExportDeclarationNumber") = paramMyAcCusInvoiceM.ExportDeclarationNumber

                myRow_AcCusInvoiceM("SubCompanyIsImport") = paramMyAcCusInvoiceM.SubCompanyIsImport
                myRow_AcCusInvoiceM("SubCompanyActionBy") = paramMyAcCusInvoiceM.SubCompanyActionBy

                ' A DataRow refuses Nothing for a value-type column such as a date. So each unset
                ' nullable date is written as DBNull, and any new date field added to this row
                ' needs the same If/Else.
                If paramMyAcCusInvoiceM.SubCompanyActionDate Is Nothing Then
                    myRow_AcCusInvoiceM("SubCompanyActionDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("SubCompanyActionDate") = paramMyAcCusInvoiceM.SubCompanyActionDate
                End If

                myRow_AcCusInvoiceM("IsEnableSVT") = paramMyAcCusInvoiceM.IsEnableSVT
                myRow_AcCusInvoiceM("IsEnableSLT") = paramMyAcCusInvoiceM.IsEnableSLT
                myRow_AcCusInvoiceM("SSTExemptionCertNumber") = paramMyAcCusInvoiceM.SSTExemptionCertNumber
                myRow_AcCusInvoiceM("AcShippingMethodID") = paramMyAcCusInvoiceM.AcShippingMethodID

                myRow_AcCusInvoiceM("IsEnableEInvoiceMYS") = paramMyAcCusInvoiceM.IsEnableEInvoiceMYS
                myRow_AcCusInvoiceM("AcEInvoiceDocumentFlowID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentFlowID
                myRow_AcCusInvoiceM("AcEInvoiceDocumentStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentStatusID
                myRow_AcCusInvoiceM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID

                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    myRow_AcCusInvoiceM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    myRow_AcCusInvoiceM("ConsolidatedEInvoiceEligibleSubmitDateTo") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    myRow_AcCusInvoiceM("ConsolidatedEInvoiceScheduledSubmitDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceEligibleSubmitDateFrom") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceEligibleSubmitDateTo") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceEligibleScheduledSubmitDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceEligibleRequestRejectDateFrom") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceEligibleRequestRejectDateTo") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If


                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceEligibleCancelDateFrom") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceEligibleCancelDateTo") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceEligibleCancelDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo
                End If

                myRow_AcCusInvoiceM("IsConsolidatedEInvoice") = paramMyAcCusInvoiceM.IsConsolidatedEInvoice
                myRow_AcCusInvoiceM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated
                myRow_AcCusInvoiceM("EInvoiceRegName_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegName_Supplier
                myRow_AcCusInvoiceM("EInvoiceRegName_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegName_Buyer
                myRow_AcCusInvoiceM("EInvoiceRegTIN_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Supplier
                myRow_AcCusInvoiceM("EInvoiceRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Supplier
                myRow_AcCusInvoiceM("EInvoiceSupplierIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceSupplierIsMalaysian
                myRow_AcCusInvoiceM("EInvoiceSupplierRegType") = paramMyAcCusInvoiceM.EInvoiceSupplierRegType
                myRow_AcCusInvoiceM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC
                myRow_AcCusInvoiceM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                myRow_AcCusInvoiceM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN
                myRow_AcCusInvoiceM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY
                myRow_AcCusInvoiceM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier
                myRow_AcCusInvoiceM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                myRow_AcCusInvoiceM("EInvoiceRegEmail_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Supplier

                myRow_AcCusInvoiceM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                myRow_AcCusInvoiceM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier

                myRow_AcCusInvoiceM("EInvoiceRegTIN_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Buyer
                myRow_AcCusInvoiceM("EInvoiceRegNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Buyer
                myRow_AcCusInvoiceM("EInvoiceBuyerIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceBuyerIsMalaysian
                myRow_AcCusInvoiceM("EInvoiceBuyerRegType") = paramMyAcCusInvoiceM.EInvoiceBuyerRegType
                myRow_AcCusInvoiceM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC
                myRow_AcCusInvoiceM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                myRow_AcCusInvoiceM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN
                myRow_AcCusInvoiceM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY
                myRow_AcCusInvoiceM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer
                myRow_AcCusInvoiceM("EInvoiceRegEmail_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Buyer

                myRow_AcCusInvoiceM("EInvoiceAddressLine0_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Supplier
                myRow_AcCusInvoiceM("EInvoiceAddressLine1_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Supplier
                myRow_AcCusInvoiceM("EInvoiceAddressLine2_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Supplier
                myRow_AcCusInvoiceM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier
                myRow_AcCusInvoiceM("EInvoiceAddressCityName_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Supplier
                myRow_AcCusInvoiceM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier
                myRow_AcCusInvoiceM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier

                myRow_AcCusInvoiceM("EInvoiceAddressLine0_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Buyer
                myRow_AcCusInvoiceM("EInvoiceAddressLine1_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Buyer
                myRow_AcCusInvoiceM("EInvoiceAddressLine2_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Buyer
                myRow_AcCusInvoiceM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer
                myRow_AcCusInvoiceM("EInvoiceAddressCityName_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Buyer
                myRow_AcCusInvoiceM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer
                myRow_AcCusInvoiceM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer
                myRow_AcCusInvoiceM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Supplier
                myRow_AcCusInvoiceM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Buyer

                myRow_AcCusInvoiceM("EInvoiceVersion") = paramMyAcCusInvoiceM.EInvoiceVersion

                myRow_AcCusInvoiceM("AcEInvoiceDocumentTypeID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentTypeID
                myRow_AcCusInvoiceM("EInvoiceDocumentNumber") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber
                myRow_AcCusInvoiceM("EInvoiceValidationUUID_Original") = paramMyAcCusInvoiceM.EInvoiceValidationUUID_Original
                myRow_AcCusInvoiceM("EInvoiceCancelReason") = paramMyAcCusInvoiceM.EInvoiceCancelReason
                ' EInvoiceDate and EInvoiceDateTime are written directly, without the Nothing
                ' check used for the optional dates, because DoCalculate always sets both.
                myRow_AcCusInvoiceM("EInvoiceDate") = paramMyAcCusInvoiceM.EInvoiceDate
                myRow_AcCusInvoiceM("EInvoiceDateTime") = paramMyAcCusInvoiceM.EInvoiceDateTime

                myRow_AcCusInvoiceM("EInvoiceIssuerDigitalSignature") = paramMyAcCusInvoiceM.EInvoiceIssuerDigitalSignature
                myRow_AcCusInvoiceM("AcEInvoiceCurrencyID") = paramMyAcCusInvoiceM.AcEInvoiceCurrencyID
                myRow_AcCusInvoiceM("EInvoiceCurrencyRate") = paramMyAcCusInvoiceM.EInvoiceCurrencyRate

                myRow_AcCusInvoiceM("AcEInvoiceBillingFrequencyID") = paramMyAcCusInvoiceM.AcEInvoiceBillingFrequencyID

                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceBillingPeriodStartDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceBillingPeriodStartDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate
                End If

                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceBillingPeriodEndDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceBillingPeriodEndDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate
                End If

                myRow_AcCusInvoiceM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document
                myRow_AcCusInvoiceM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                myRow_AcCusInvoiceM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                myRow_AcCusInvoiceM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails
                myRow_AcCusInvoiceM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                myRow_AcCusInvoiceM("EInvoiceTotalExcludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalExcludingTax
                myRow_AcCusInvoiceM("EInvoiceTotalIncludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalIncludingTax

                myRow_AcCusInvoiceM("EInvoiceTotalNetAmount") = paramMyAcCusInvoiceM.EInvoiceTotalNetAmount
                myRow_AcCusInvoiceM("EInvoiceTotalDiscountValue") = paramMyAcCusInvoiceM.EInvoiceTotalDiscountValue
                myRow_AcCusInvoiceM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusInvoiceM.EInvoiceTotalFeeChargeAmount
                myRow_AcCusInvoiceM("EInvoiceTotalTaxAmount") = paramMyAcCusInvoiceM.EInvoiceTotalTaxAmount
                myRow_AcCusInvoiceM("EInvoiceTotalPayableAmount") = paramMyAcCusInvoiceM.EInvoiceTotalPayableAmount
                myRow_AcCusInvoiceM("EInvoiceRoundingAmount") = paramMyAcCusInvoiceM.EInvoiceRoundingAmount

                myRow_AcCusInvoiceM("AcEInvoicePaymentModeID") = paramMyAcCusInvoiceM.AcEInvoicePaymentModeID
                myRow_AcCusInvoiceM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusInvoiceM.EInvoiceSupplierBankAccountNumber
                myRow_AcCusInvoiceM("EInvoicePaymentTerms") = paramMyAcCusInvoiceM.EInvoicePaymentTerms
                myRow_AcCusInvoiceM("EInvoicePrePaymentAmount") = paramMyAcCusInvoiceM.EInvoicePrePaymentAmount

                If paramMyAcCusInvoiceM.EInvoicePrePaymentDate Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoicePrePaymentDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoicePrePaymentDate") = paramMyAcCusInvoiceM.EInvoicePrePaymentDate
                End If

                If paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoicePrePaymentDateTime") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoicePrePaymentDateTime") = paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime
                End If

                myRow_AcCusInvoiceM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusInvoiceM.EInvoicePrePaymentReferenceNumber

                myRow_AcCusInvoiceM("EInvoiceBillReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceBillReferenceNumber

                myRow_AcCusInvoiceM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable
                myRow_AcCusInvoiceM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusInvoiceM.EInvoiceIsBillingSameAsShipping
                myRow_AcCusInvoiceM("EInvoiceShippingRecipientName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientName
                myRow_AcCusInvoiceM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0
                myRow_AcCusInvoiceM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1
                myRow_AcCusInvoiceM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2
                myRow_AcCusInvoiceM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                myRow_AcCusInvoiceM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName
                myRow_AcCusInvoiceM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                myRow_AcCusInvoiceM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                myRow_AcCusInvoiceM("EInvoiceShippingRecipientTIN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientTIN
                myRow_AcCusInvoiceM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber

                myRow_AcCusInvoiceM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian
                myRow_AcCusInvoiceM("EInvoiceShippingRecipientRegType") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegType
                myRow_AcCusInvoiceM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                myRow_AcCusInvoiceM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                myRow_AcCusInvoiceM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                myRow_AcCusInvoiceM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY

                myRow_AcCusInvoiceM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber
                myRow_AcCusInvoiceM("EInvoiceIncoterms") = paramMyAcCusInvoiceM.EInvoiceIncoterms
                myRow_AcCusInvoiceM("EInvoiceFreeTradeAgreement") = paramMyAcCusInvoiceM.EInvoiceFreeTradeAgreement
                myRow_AcCusInvoiceM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                myRow_AcCusInvoiceM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                myRow_AcCusInvoiceM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalDiscountAmount
                myRow_AcCusInvoiceM("EInvoiceAdditionalFeeAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalFeeAmount
                myRow_AcCusInvoiceM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusInvoiceM.EInvoiceOtherChargesIsEnabled
                myRow_AcCusInvoiceM("EInvoiceOtherChargesAmount") = paramMyAcCusInvoiceM.EInvoiceOtherChargesAmount
                myRow_AcCusInvoiceM("EInvoiceOtherChargesReason") = paramMyAcCusInvoiceM.EInvoiceOtherChargesReason

                '/*Submission Status*/
                myRow_AcCusInvoiceM("EInvoiceSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionUUID
                myRow_AcCusInvoiceM("EInvoiceValidationUUID") = paramMyAcCusInvoiceM.EInvoiceValidationUUID
                If paramMyAcCusInvoiceM.EInvoiceValidationDateTime Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceValidationDateTime") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceValidationDateTime") = paramMyAcCusInvoiceM.EInvoiceValidationDateTime
                End If

                If paramMyAcCusInvoiceM.EInvoiceValidationDate Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceValidationDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceValidationDate") = paramMyAcCusInvoiceM.EInvoiceValidationDate
                End If

                myRow_AcCusInvoiceM("EInvoiceValidationLink") = paramMyAcCusInvoiceM.EInvoiceValidationLink

                myRow_AcCusInvoiceM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentUUID
                myRow_AcCusInvoiceM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                myRow_AcCusInvoiceM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected
                myRow_AcCusInvoiceM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                myRow_AcCusInvoiceM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                myRow_AcCusInvoiceM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                myRow_AcCusInvoiceM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails

                If paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceSubmissionRequestDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate
                End If

                myRow_AcCusInvoiceM("EInvoiceSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBy
                myRow_AcCusInvoiceM("EInvoiceSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBody

                If paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceSubmissionResponseDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate
                End If

                myRow_AcCusInvoiceM("EInvoiceSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBy
                myRow_AcCusInvoiceM("EInvoiceSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBody
                myRow_AcCusInvoiceM("EInvoiceSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseIsError
                myRow_AcCusInvoiceM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                myRow_AcCusInvoiceM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode
                myRow_AcCusInvoiceM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage
                myRow_AcCusInvoiceM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget
                myRow_AcCusInvoiceM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionRequestDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate
                End If

                myRow_AcCusInvoiceM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBy
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBody

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionResponseDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate
                End If

                myRow_AcCusInvoiceM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBy
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBody
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails

                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDateTimeReceived") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If

                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus

                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If

                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal

                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputCancelDateTime") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If

                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                myRow_AcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                If paramMyAcCusInvoiceM.EInvoiceCancelRequestDate Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceCancelRequestDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceCancelRequestDate") = paramMyAcCusInvoiceM.EInvoiceCancelRequestDate
                End If

                myRow_AcCusInvoiceM("EInvoiceCancelRequestBy") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBy
                myRow_AcCusInvoiceM("EInvoiceCancelRequestBody") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBody

                If paramMyAcCusInvoiceM.EInvoiceCancelResponseDate Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceCancelResponseDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceCancelResponseDate") = paramMyAcCusInvoiceM.EInvoiceCancelResponseDate
                End If

                myRow_AcCusInvoiceM("EInvoiceCancelResponseBy") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBy
                myRow_AcCusInvoiceM("EInvoiceCancelResponseBody") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBody
                myRow_AcCusInvoiceM("EInvoiceCancelResponseIsError") = paramMyAcCusInvoiceM.EInvoiceCancelResponseIsError
                myRow_AcCusInvoiceM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                myRow_AcCusInvoiceM("EInvoiceCancelResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorCode
                myRow_AcCusInvoiceM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorMessage
                myRow_AcCusInvoiceM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorTarget
                myRow_AcCusInvoiceM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorDetails

                myRow_AcCusInvoiceM("EInvoiceProcessStamp") = paramMyAcCusInvoiceM.EInvoiceProcessStamp
                myRow_AcCusInvoiceM("EInvoiceProcessName") = paramMyAcCusInvoiceM.EInvoiceProcessName
                myRow_AcCusInvoiceM("EInvoiceProcessBy") = paramMyAcCusInvoiceM.EInvoiceProcessBy
                If paramMyAcCusInvoiceM.EInvoiceProcessStartDate Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceProcessStartDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceProcessStartDate") = paramMyAcCusInvoiceM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceProcessEndDate Is Nothing Then
                    myRow_AcCusInvoiceM("EInvoiceProcessEndDate") = System.DBNull.Value
                Else
                    myRow_AcCusInvoiceM("EInvoiceProcessEndDate") = paramMyAcCusInvoiceM.EInvoiceProcessEndDate
                End If
                myRow_AcCusInvoiceM("EInvoiceProcessLog") = paramMyAcCusInvoiceM.EInvoiceProcessLog

                myRow_AcCusInvoiceM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusInvoiceM.EInvoiceSEPSelfServiceUrl

                myRow_AcCusInvoiceM("EInvoiceMatchType") = paramMyAcCusInvoiceM.EInvoiceMatchType
                myRow_AcCusInvoiceM("EInvoiceMatchDocumentNo") = paramMyAcCusInvoiceM.EInvoiceMatchDocumentNo
                myRow_AcCusInvoiceM("EInvoiceMatchReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceMatchReferenceNumber

                ' Rows.Add puts the row into the Added state, which is what makes Update send it
                ' as an INSERT. A row not added to the table would not be saved.
                _AcCusInvoiceM.Rows.Add(myRow_AcCusInvoiceM)

                'Insert into AcCusInvoiceD
                For Each myRowDetail As AcCusInvoiceD In paramMyAcCusInvoiceD



                    Dim myRow_AcCusInvoiceD As DataRow

                    ' One row is made per line object, in list order, so the lines are inserted in
                    ' the order DoCalculate built them.
                    myRow_AcCusInvoiceD = _AcCusInvoiceD.NewRow()
                    ' The GUID made in DoCalculate is the line key. The header ID ties the line to
                    ' the header row added above.
                    myRow_AcCusInvoiceD("AcCusInvoiceDID") = myRowDetail.AcCusInvoiceDID
                    myRow_AcCusInvoiceD("AcCusInvoiceMID") = myRowDetail.AcCusInvoiceMID
                    myRow_AcCusInvoiceD("ItemNo") = myRowDetail.ItemNo
                    myRow_AcCusInvoiceD("ItemDisplaySeq") = myRowDetail.ItemDisplaySeq
                    myRow_AcCusInvoiceD("AcCompanyID") = myRowDetail.AcCompanyID
                    myRow_AcCusInvoiceD("AcStockID") = myRowDetail.AcStockID
                    myRow_AcCusInvoiceD("AcStockUOMID") = myRowDetail.AcStockUOMID
                    myRow_AcCusInvoiceD("ItemUnitPrice") = myRowDetail.ItemUnitPrice
                    myRow_AcCusInvoiceD("ItemQuantity") = myRowDetail.ItemQuantity
                    myRow_AcCusInvoiceD("ItemGrossTotal") = myRowDetail.ItemGrossTotal
                    ' Detail strings that are Nothing are written as DBNull, which leaves those
                    ' columns NULL in the database.
                    myRow_AcCusInvoiceD("ItemDiscountType") = If(myRowDetail.ItemDiscountType Is Nothing, System.DBNull.Value, myRowDetail.ItemDiscountType)
                    myRow_AcCusInvoiceD("ItemDiscountAmount") = myRowDetail.ItemDiscountAmount
                    myRow_AcCusInvoiceD("ItemTotalPrice") = myRowDetail.ItemTotalPrice
                    myRow_AcCusInvoiceD("ItemCurrencyRate") = myRowDetail.ItemCurrencyRate
                    myRow_AcCusInvoiceD("ItemLocalGrossTotal") = myRowDetail.ItemLocalGrossTotal
                    myRow_AcCusInvoiceD("ItemLocalDiscountAmount") = myRowDetail.ItemLocalDiscountAmount
                    myRow_AcCusInvoiceD("ItemLocalTotalPrice") = myRowDetail.ItemLocalTotalPrice
                    myRow_AcCusInvoiceD("ItemRemark1") = If(myRowDetail.ItemRemark1 Is Nothing, System.DBNull.Value, myRowDetail.ItemRemark1)
                    myRow_AcCusInvoiceD("ItemRemark2") = If(myRowDetail.ItemRemark2 Is Nothing, System.DBNull.Value, myRowDetail.ItemRemark2)
                    myRow_AcCusInvoiceD("MatchIsActive") = myRowDetail.MatchIsActive
                    myRow_AcCusInvoiceD("MatchType") = If(myRowDetail.MatchType Is Nothing, System.DBNull.Value, myRowDetail.MatchType)
                    myRow_AcCusInvoiceD("MatchDocumentNo") = If(myRowDetail.MatchDocumentNo Is Nothing, System.DBNull.Value, myRowDetail.MatchDocumentNo)
                    myRow_AcCusInvoiceD("MatchItemNo") = myRowDetail.MatchItemNo
                    myRow_AcCusInvoiceD("CreateBy") = If(myRowDetail.CreateBy Is Nothing, System.DBNull.Value, myRowDetail.CreateBy)
                    ' The audit dates get the same Nothing-to-DBNull treatment as the strings.
                    ' DoCalculate always sets them, so in practice the timestamp is written.
                    myRow_AcCusInvoiceD("CreateDate") = If(myRowDetail.CreateDate Is Nothing, System.DBNull.Value, myRowDetail.CreateDate)
                    myRow_AcCusInvoiceD("EditBy") = If(myRowDetail.EditBy Is Nothing, System.DBNull.Value, myRowDetail.EditBy)
                    myRow_AcCusInvoiceD("EditDate") = If(myRowDetail.EditDate Is Nothing, System.DBNull.Value, myRowDetail.EditDate)
                    myRow_AcCusInvoiceD("Stamp") = myRowDetail.Stamp
                    myRow_AcCusInvoiceD("AcTaxID") = If(myRowDetail.AcTaxID Is Nothing, System.DBNull.Value, myRowDetail.AcTaxID)
                    myRow_AcCusInvoiceD("ItemIsGSTInclusive") = myRowDetail.ItemIsGSTInclusive
                    myRow_AcCusInvoiceD("ItemIsCapitalGoods") = myRowDetail.ItemIsCapitalGoods
                    myRow_AcCusInvoiceD("ItemGSTPercent") = myRowDetail.ItemGSTPercent
                    myRow_AcCusInvoiceD("ItemUnitPriceInput") = myRowDetail.ItemUnitPriceInput
                    myRow_AcCusInvoiceD("ItemUnitPriceWithGST") = myRowDetail.ItemUnitPriceWithGST
                    myRow_AcCusInvoiceD("ItemUnitPriceWithoutGST") = myRowDetail.ItemUnitPriceWithoutGST
                    myRow_AcCusInvoiceD("ItemGrossTotalWithGST") = myRowDetail.ItemGrossTotalWithGST
                    myRow_AcCusInvoiceD("ItemGrossTotalWithoutGST") = myRowDetail.ItemGrossTotalWithoutGST
                    myRow_AcCusInvoiceD("ItemDiscountAmountWithGST") = myRowDetail.ItemDiscountAmountWithGST
                    myRow_AcCusInvoiceD("ItemDiscountAmountWithoutGST") = myRowDetail.ItemDiscountAmountWithoutGST
                    myRow_AcCusInvoiceD("ItemTotalPriceWithGST") = myRowDetail.ItemTotalPriceWithGST
                    myRow_AcCusInvoiceD("ItemTotalPriceWithoutGST") = myRowDetail.ItemTotalPriceWithoutGST
                    myRow_AcCusInvoiceD("ItemGSTAmount") = myRowDetail.ItemGSTAmount
                    myRow_AcCusInvoiceD("ItemLocalGSTAmount") = myRowDetail.ItemLocalGSTAmount
                    myRow_AcCusInvoiceD("ItemLocalGrossTotalWithGST") = myRowDetail.ItemLocalGrossTotalWithGST
                    myRow_AcCusInvoiceD("ItemLocalGrossTotalWithoutGST") = myRowDetail.ItemLocalGrossTotalWithoutGST
                    myRow_AcCusInvoiceD("ItemLocalDiscountAmountWithGST") = myRowDetail.ItemLocalDiscountAmountWithGST
                    myRow_AcCusInvoiceD("ItemLocalDiscountAmountWithoutGST") = myRowDetail.ItemLocalDiscountAmountWithoutGST
                    myRow_AcCusInvoiceD("ItemLocalTotalPriceWithGST") = myRowDetail.ItemLocalTotalPriceWithGST
                    myRow_AcCusInvoiceD("ItemLocalTotalPriceWithoutGST") = myRowDetail.ItemLocalTotalPriceWithoutGST
                    myRow_AcCusInvoiceD("AccountNoItem") = myRowDetail.AccountNoItem
                    myRow_AcCusInvoiceD("AccountNoGST") = myRowDetail.AccountNoGST
                    myRow_AcCusInvoiceD("AcAccountDepartmentID") = myRowDetail.AcAccountDepartmentID
                    myRow_AcCusInvoiceD("AcAccountJobID") = myRowDetail.AcAccountJobID
                    myRow_AcCusInvoiceD("AcDocumentChannelID") = If(myRowDetail.AcDocumentChannelID Is Nothing, System.DBNull.Value, myRowDetail.AcDocumentChannelID)
                    myRow_AcCusInvoiceD("AcDocumentChannelStoreID") = If(myRowDetail.AcDocumentChannelStoreID Is Nothing, System.DBNull.Value, myRowDetail.AcDocumentChannelStoreID)
                    myRow_AcCusInvoiceD("AcDocumentChannelOrderID") = If(myRowDetail.AcDocumentChannelOrderID Is Nothing, System.DBNull.Value, myRowDetail.AcDocumentChannelOrderID)
                    myRow_AcCusInvoiceD("AcDocumentChannelOrderItemID") = If(myRowDetail.AcDocumentChannelOrderItemID Is Nothing, System.DBNull.Value, myRowDetail.AcDocumentChannelOrderItemID)
                    ' A line without its own salesman takes the header's salesman. A line with an
                    ' empty string keeps the empty string, which is what DoCalculate sets.
                    myRow_AcCusInvoiceD("AcSalesmanID") = If(myRowDetail.AcSalesmanID Is Nothing, paramMyAcCusInvoiceM.AcSalesmanID, myRowDetail.AcSalesmanID)


                    myRow_AcCusInvoiceD("AcSalesmanID02") = If(myRowDetail.AcSalesmanID02 Is Nothing, System.DBNull.Value, myRowDetail.AcSalesmanID02)
                    myRow_AcCusInvoiceD("SalesmanCommissionAmount") = myRowDetail.SalesmanCommissionAmount
                    myRow_AcCusInvoiceD("SalesmanCommissionAmount02") = myRowDetail.SalesmanCommissionAmount02
                    myRow_AcCusInvoiceD("AcTariffID") = If(myRowDetail.AcTariffID Is Nothing, System.DBNull.Value, myRowDetail.AcTariffID)
                    myRow_AcCusInvoiceD("AcDocumentMarketplaceOrderID") = If(myRowDetail.AcDocumentMarketplaceOrderID Is Nothing, System.DBNull.Value, myRowDetail.AcDocumentMarketplaceOrderID)
                    myRow_AcCusInvoiceD("AcDocumentMarketplaceChannelName") = If(myRowDetail.AcDocumentMarketplaceChannelName Is Nothing, System.DBNull.Value, myRowDetail.AcDocumentMarketplaceChannelName)
                    myRow_AcCusInvoiceD("StockBarcode") = If(myRowDetail.StockBarcode Is Nothing, System.DBNull.Value, myRowDetail.StockBarcode)
                    myRow_AcCusInvoiceD("ItemRemark3") = If(myRowDetail.ItemRemark3 Is Nothing, System.DBNull.Value, myRowDetail.ItemRemark3)
                    myRow_AcCusInvoiceD("AcEInvoiceItemClassificationID") = If(myRowDetail.AcEInvoiceItemClassificationID Is Nothing, System.DBNull.Value, myRowDetail.AcEInvoiceItemClassificationID)
                    ' The e-invoice description is written without a Nothing check, because
                    ' DoCalculate always sets it from ItemRemark1.
                    myRow_AcCusInvoiceD("EInvoiceItemDescription") = myRowDetail.EInvoiceItemDescription '/*Only available for eInvoice - newly added field*/

                    ' CDec converts the price to Decimal before it goes into the row, as the total
                    ' excluding tax is converted further down.
                    myRow_AcCusInvoiceD("EInvoiceItemUnitPrice") = CDec(myRowDetail.EInvoiceItemUnitPrice)

                    myRow_AcCusInvoiceD("AcEInvoiceItemTaxTypeID") = myRowDetail.AcEInvoiceItemTaxTypeID
                    myRow_AcCusInvoiceD("EInvoiceItemTaxRate") = myRowDetail.EInvoiceItemTaxRate
                    myRow_AcCusInvoiceD("EInvoiceItemTaxAmount") = myRowDetail.EInvoiceItemTaxAmount
                    myRow_AcCusInvoiceD("EInvoiceItemTaxExemptionDetails") = If(myRowDetail.EInvoiceItemTaxExemptionDetails Is Nothing, System.DBNull.Value, myRowDetail.EInvoiceItemTaxExemptionDetails)
                    myRow_AcCusInvoiceD("EInvoiceItemAmountExemptedFromTax") = myRowDetail.EInvoiceItemAmountExemptedFromTax
                    myRow_AcCusInvoiceD("EInvoiceItemSubTotal") = myRowDetail.EInvoiceItemSubTotal
                    myRow_AcCusInvoiceD("EInvoiceItemTotalExcludingTax") = CDec(myRowDetail.EInvoiceItemTotalExcludingTax)
                    myRow_AcCusInvoiceD("EInvoiceItemQuantity") = myRowDetail.EInvoiceItemQuantity

                    myRow_AcCusInvoiceD("EInvoiceItemMeasurement") = If(myRowDetail.EInvoiceItemMeasurement Is Nothing, System.DBNull.Value, myRowDetail.EInvoiceItemMeasurement)
                    myRow_AcCusInvoiceD("EInvoiceItemDiscountRate") = myRowDetail.EInvoiceItemDiscountRate
                    myRow_AcCusInvoiceD("EInvoiceItemDiscountAmount") = myRowDetail.EInvoiceItemDiscountAmount
                    myRow_AcCusInvoiceD("EInvoiceItemFeeChargeRate") = myRowDetail.EInvoiceItemFeeChargeRate
                    myRow_AcCusInvoiceD("EInvoiceItemFeeChargeAmount") = myRowDetail.EInvoiceItemFeeChargeAmount
                    myRow_AcCusInvoiceD("EInvoiceItemProductTariffCode") = If(myRowDetail.EInvoiceItemProductTariffCode Is Nothing, System.DBNull.Value, myRowDetail.EInvoiceItemProductTariffCode)
                    myRow_AcCusInvoiceD("AcEInvoiceItemOriginCountryID") = If(myRowDetail.AcEInvoiceItemOriginCountryID Is Nothing, System.DBNull.Value, myRowDetail.AcEInvoiceItemOriginCountryID)
                    myRow_AcCusInvoiceD("AcINCardPointExemptID") = If(myRowDetail.AcINCardPointExemptID Is Nothing, System.DBNull.Value, myRowDetail.AcINCardPointExemptID)

                    ' Each detail row is added in the Added state, so the detail Update below
                    ' inserts every one of them.
                    _AcCusInvoiceD.Rows.Add(myRow_AcCusInvoiceD)


                Next

                ' The header row is written before the lines, through two Update calls in one
                ' shared transaction. If the line insert fails, the header row is not kept either.
                _cmd_AcCusInvoiceM.InsertCommand = _cb_AcCusInvoiceM.GetInsertCommand()
                ' The INSERT commands are taken from the builders before Update. That lets their
                ' Transaction property be set, which SqlClient requires for every command run on a
                ' connection that has an open local transaction.
                _cmd_AcCusInvoiceD.InsertCommand = _cb_AcCusInvoiceD.GetInsertCommand()
                ' The connection is opened here, after Fill has closed it again, so both Updates
                ' run on one open connection inside the transaction.
                myDBConn.Open()
                ' Leaving this Using without reaching Commit disposes the transaction, and
                ' disposing an uncommitted transaction rolls back whatever was inserted in it.
                Using myTrans As SqlClient.SqlTransaction = myDBConn.BeginTransaction()
                    _cmd_AcCusInvoiceM.InsertCommand.Transaction = myTrans
                    _cmd_AcCusInvoiceD.InsertCommand.Transaction = myTrans
                    ' The header is inserted first, so its row already exists within the
                    ' transaction when the line rows are inserted.
                    _cmd_AcCusInvoiceM.Update(_AcCusInvoiceM)
                    _cmd_AcCusInvoiceD.Update(_AcCusInvoiceD)
                    ' Only after this commit do the rows become visible to the separate posting
                    ' connection.
                    myTrans.Commit()
                End Using
            End Using

            ' True is set only after the commit and the end of both Using blocks.
            mtoResult = True

        Catch ex As Exception
            ' A duplicate invoice ID, a column name that the table lacks, or a value the column
            ' type refuses all end up here as the exception's message.
            paramError = ex.Message
            mtoResult = False
        End Try

        Return mtoResult

    End Function

    ''' <summary>
    ''' Runs the posting stored procedure for one saved invoice ID. Returns False with paramError on
    ''' any exception.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusInvoiceM As AcCusInvoiceM,
                                          ByRef paramError As String) As Boolean

        ' The result stays False unless the procedure call completes.
        Dim mtoResult As Boolean = False

        Try

            Dim mCmd As SqlClient.SqlCommand

            ' The connection is separate from the save's, so posting runs outside the save
            ' transaction and only after that transaction has committed.
            Using myDBConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                myDBConn.Open()

                ' The timeout of 600 seconds, that is 10 minutes, replaces the 30-second default,
                ' giving a long posting time to finish.
                mCmd = New SqlClient.SqlCommand("EXEC pfPostCusInvoiceEInvoice @AcCusInvoiceMID", myDBConn) With {
                    .CommandType = CommandType.Text,
                    .CommandTimeout = 600
                }

                ' AddWithValue infers the parameter type from the .NET string value.
                mCmd.Parameters.AddWithValue("AcCusInvoiceMID", paramMyAcCusInvoiceM.AcCusInvoiceMID)

                ' The row count returned is ignored. Only an exception, such as an error raised by
                ' the procedure or the timeout being reached, makes this method return False.
                mCmd.ExecuteNonQuery()

                ' The Using closes the connection anyway. This call runs only on success, and an
                ' exception skips it and relies on the Using.
                myDBConn.Close()
            End Using

            ' True means the procedure ran without raising an exception. Its result rows or
            ' messages are not read.
            mtoResult = True

        Catch ex As Exception
            ' As in the other helpers, only the message is passed back, and the caller turns it
            ' into the exception that stops the run.
            paramError = ex.Message
            mtoResult = False
        End Try

        Return mtoResult
    End Function

    ''' <summary>
    ''' These are the six column names every imported sheet's first table must contain. The
    ''' spelling and punctuation must match the sheet headers.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Clear runs first because DoSyncData calls this method at the start of every run.
            ' Without it, each name would repeat once per run, and the missing-column message
            ' could list the same column several times.
            .Clear()
            ' The order of these Add calls is the order in which missing columns are listed in the
            ' Error message.
            .Add("System Log Date")
            .Add("Doc No.")
            .Add("Transaction Type")
            .Add("Description")
            .Add("Credit Amount")
            .Add("Debit Amount")

        End With
    End Sub

    ''' <summary>
    ''' Adds every expected column missing from the first table to paramColumnsNotFound, and returns
    ''' True only when none is missing. If the dataset has no table, the exception is caught and the
    ''' method returns False with an empty list, so the Error message names no columns.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet,
                                         ByRef paramColumnsNotFound As List(Of String)) As Boolean

        ' The result stays False unless the count of missing names ends at 0.
        Dim mtoResult As Boolean = False

        Try
            Dim mtoNotFoundCount As Integer

            mtoNotFoundCount = 0

            ' Every expected name is checked, not just up to the first missing one, so the message
            ' lists them all.
            For Each columnItem In FExpectedColumnList
                ' IndexOf returns a negative number when the column is absent from the first
                ' table.
                If dsExcelImported.Tables(0).Columns.IndexOf(columnItem) < 0 Then
                    mtoNotFoundCount = mtoNotFoundCount + 1
                    ' Names are appended to the caller's list without clearing it first, which is
                    ' why DoSyncData passes a new list for each file.
                    paramColumnsNotFound.Add(columnItem)
                End If
            Next

            ' The result depends only on the count. With six expected names, any count from 1 to 6
            ' gives False.
            If mtoNotFoundCount = 0 Then
                mtoResult = True
            Else
                mtoResult = False
            End If
        Catch ex As Exception
            ' A dataset that is Nothing also lands here, through the null reference on first
            ' access, and leaves the same empty list as a dataset without tables.
            mtoResult = False
        End Try

        Return mtoResult
    End Function

End Class
