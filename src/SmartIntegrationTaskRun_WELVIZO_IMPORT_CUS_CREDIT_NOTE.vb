' Imports customer credit notes from CSV files in the import folder into AcCusCreditNoteM and
' AcCusCreditNoteD, then posts each new note through a stored procedure. DoSyncData takes the
' files in sorted order and checks headers, branch codes and customer codes, applying ARMS
' mappings to customers. It then sends each CN Number not yet stored through DoCalculate,
' DoSaveToDatabase and DoPostingTransaction, in that order. Fields carry state between steps:
' colNameBranch_ID may switch to "Branch Code" for one file, FIsInputError marks conversion
' failures, and myConnection must be set before DoCalculate loads customers. Handled files move to
' Processed, or to Error after a header or input failure.
Imports ValbeRo.EldeNix.DynaMod.Models
Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' The import folder, file pattern, company, database connection, sync status, error log, task log
''' and progress controls all come through SmartIntegrationTaskBase. This class adds its own task ID
''' in the constructor and the whole credit-note import in DoSyncData, with private helpers for
''' building, saving, posting and header validation.
''' </summary>
Public Class SmartIntegrationTaskRun_WELVIZO_IMPORT_CUS_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ' Define a SqlConnection object to hold the connection
    Private myConnection As New SqlConnection

    ''' <summary>
    ''' Adds nothing to the base run. The import work specific to this task sits in the DoSyncData
    ''' override, so a change to how a run starts belongs in the base class rather than here.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

#Region "Fields"

    ''' <summary>
    ''' Column headers a file must carry. DoInit_ExpectedColumnList fills it at the start of each
    ''' DoSyncData, and IsValidExcelColumns reads it once per file. It is an instance field, so
    ''' whatever it holds stays with the task object between runs.
    ''' </summary>
    Dim FExpectedColumnList As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Set by DoCalculate when its failure is a date or amount that does not convert.
    ''' </summary>
    Dim FIsInputError As Boolean = False
    ''' <summary>
    ''' The only header name that changes at run time. IsValidExcelColumns resets it for each file
    ''' and may switch it to the alternative branch header, and every later read for the same file
    ''' uses whichever name that file carries. This covers the branch lookup, the header table and
    ''' DoCalculate.
    ''' </summary>
    Dim colNameBranch_ID As String = "Branch ID"
    ''' <summary>
    ''' DoCalculate parses this cell with the exact pattern yyyy-MM-dd under the invariant culture.
    ''' A cell in any other layout fails the note as an input error rather than ending the run.
    ''' </summary>
    Dim colNameInvoice_Date As String = "Invoice Date"
    ''' <summary>
    ''' Groups rows into notes. Each distinct value becomes one credit note whose AcCusCreditNoteMID
    ''' and e-invoice document number are this text. Whether that number already exists in the
    ''' database decides if the note is built at all.
    ''' </summary>
    Dim colNameCN_Number As String = "CN Number"
    ''' <summary>
    ''' Holds either an existing AcCustomerID or a code that the customer check in DoSyncData
    ''' rewrites in place to its mapped ID. The rewrite happens before any note is grouped or built.
    ''' </summary>
    Dim colNameInvoice_Customer_ID As String = "Invoice Customer ID"
    ''' <summary>
    ''' These five header amount columns are required by validation and take part in picking the
    ''' header row. They are never converted to numbers, so a blank or non-numeric cell in them does
    ''' not fail a note.
    ''' </summary>
    Dim colNameInvoice_Amount As String = "Invoice Amount"
    Dim colNameInvoice_Discount As String = "Invoice Discount"
    Dim colNameInvoice_Amount_after_Discount As String = "Invoice Amount after Discount"
    Dim colNameInvoice_Round_Cent As String = "Invoice Round Cent"
    Dim colNameInvoice_Amount_After_Round_Cent As String = "Invoice Amount After Round Cent"
    ''' <summary>
    ''' The code is split by length. More than eight characters gives a stock ID made of all but the
    ''' last four characters, plus a batch made of the last four. Eight or fewer is used whole in
    ''' DoCalculate with no batch.
    ''' </summary>
    Dim colNameItem_ARMS_Code As String = "Item ARMS Code"
    ''' <summary>
    ''' Read only for the progress log in DoSyncData. DoCalculate does not store it on any line.
    ''' </summary>
    Dim colNameItem_MCode As String = "Item MCode"
    ''' <summary>
    ''' Becomes ItemRemark1 in full. Cut to 300 characters, it also becomes the e-invoice item
    ''' description.
    ''' </summary>
    Dim colNameItem_Description As String = "Item Description"
    ''' <summary>
    ''' A blank cell gives quantity 0. Any other text must convert to Decimal, or the note fails as
    ''' an input error.
    ''' </summary>
    Dim colNameItem_Quantity As String = "Item Quantity"
    ''' <summary>
    ''' Becomes ItemUnitPrice and, through the without-GST price, the e-invoice unit price. It is
    ''' not multiplied by quantity anywhere.
    ''' </summary>
    Dim colNameSales_Item_Price As String = "Sales Item Price"
    ''' <summary>
    ''' Treated as an amount, not a percentage. It is subtracted from the line total: a total of
    ''' 100.00 with discount 5.00 gives ItemTotalPrice 95.00.
    ''' </summary>
    Dim colNameSales_Item_Discount As String = "Sales Item Discount"
    ''' <summary>
    ''' Taken as the line gross total as it stands. Quantity times price is not recomputed, so this
    ''' cell, less the discount, is what every note total is built from.
    ''' </summary>
    Dim colNameSales_Item_Total As String = "Sales Item Total"
    ''' <summary>
    ''' Stored on the header as DocumentYourReference and logged as the referenced invoice. It is
    ''' also one of the header columns used when picking the note's single header row.
    ''' </summary>
    Dim colNameInvoice_Number As String = "Invoice Number"

#End Region

    ''' <summary>
    ''' Only sets the task ID. All other state comes from field initializers and from the setup at
    ''' the start of DoSyncData.
    ''' </summary>
    Public Sub New()

        ' Tentukan Task ID yang sesuai dengan nilai pada table IntegrationTask
        AcIntegrationTaskMID = IntegrationTaskEnum.WELVIZO_IMPORT_CUS_CREDIT_NOTE

    End Sub

    ''' <summary>
    ''' Runs one import pass over every matching file. For each file the order is: load, header
    ''' check, branch check, customer check with mapping, then one build-save-post cycle per new CN
    ''' Number, then moving the file. Check failures and note input failures are recorded in
    ''' SyncStatus and SyncErrorLog, and processing carries on with the next file. Any exception
    ''' raised while building, saving or posting leaves the loop through the outer Catch. That marks
    ''' the run Failed and leaves the current file, and the files after it, in the import folder.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim currentDateTime As String
        currentDateTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim ProcessRecordCount As Integer = 0

        'update ExpectedColumn List
        DoInit_ExpectedColumnList()

        ' Replaced on every run. The company setting on the next line is given this connection,
        ' and DoCalculate builds AcCustomer objects through this field. It must therefore be set
        ' before either of them is used.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        ' Read once per run and shared by every note. It supplies the account numbers, department,
        ' job, supplier e-invoice registration and address, and the e-invoice effective check.
        Dim mySetting As SmartCompanySystemSetting = New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Created once per run. DoCalculate only reads its EInvoiceVersion onto each note header.
        Dim EInvoiceApiClient As SmartEInvoiceRestApiClientManager = New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try

            Dim myIntegrationManager As SmartIntegrationManager = New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ' FileRecordCount is the 1-based position of the file being processed. It is shown
            ' against FileTotalCount in the progress text, for example [3/10 files].
            Dim FileRecordCount As Integer = 0
            Dim FileTotalCount As Integer = 0

            With Me
                'Get all file path
                Dim FilePathName As String = .ImportPath
                ' Used as the search pattern of Directory.GetFiles, so a wildcard pattern such as
                ' *.csv selects every matching file at once.
                Dim FileName As String = .FileFormatFileName

                ' Both folders sit under the import folder itself. Each is created only when a
                ' file is first moved into it.
                Dim myErrorPath As String = Path.Combine(FilePathName, "Error")
                Dim myProcessedPath As String = Path.Combine(FilePathName, "Processed")

                ' Only the top directory is searched. Files already moved into the Error or
                ' Processed subfolders are therefore never picked up again.
                Dim fileEntries As String() = Directory.GetFiles(FilePathName, FileName, SearchOption.TopDirectoryOnly)

                'sorting file name ascending
                Array.Sort(fileEntries)

                ' Sets the bar range so each file advances it by one. With no matching files the
                ' loop body never runs and the run reaches the completion text with nothing
                ' imported.
                FileTotalCount = fileEntries.Length

                pbarMaster.Properties.Maximum = FileTotalCount
                pbarMaster.Position = 0

                ' Carries failures across files. SyncStatus is reset to Success for every file, so
                ' a failed file's status is copied here when the next file starts, before that
                ' reset. The last file's failure is still in SyncStatus at the end. Files with
                ' missing headers set this flag directly.
                Dim HasFailedFile As Boolean = False
                For Each FilePath In fileEntries
                    ' Reads the outcome of the previous file before the reset below. On the first
                    ' file it reads whatever SyncStatus held before the loop.
                    If SyncStatus = SyncStatusEnum.Failed Then HasFailedFile = True

                    ' Each file starts as Success. The checks and note handling below only ever
                    ' change it to Failed, never back.
                    SyncStatus = SyncStatusEnum.Success

                    FileRecordCount += 1
                    ProcessRecordCount += 1

                    ' The same text goes to the label and to the task log, so every later log
                    ' entry can be tied to the file it belongs to.
                    lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", FilePath, FileRecordCount.ToString("n0"), FileTotalCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    pbarMaster.Position += 1
                    ' Lets the window repaint and react while the import runs on the same thread.
                    ' Each DoEvents call further down serves the same purpose.
                    Application.DoEvents()

                    ' Collects this file's missing-header lines separately from SyncErrorLog, so
                    ' they can be written to the task log as one entry.
                    Dim FileErrorLog As New System.Text.StringBuilder

                    'Load csv to DataTable
                    Dim oSmartCsvLib = New SmartCSVLib
                    ' A Nothing result skips every check and note, and the code falls through to
                    ' the move at the end of the loop. There SyncStatus is still Success, so the
                    ' file goes to Processed.
                    Dim table1 As DataTable = oSmartCsvLib.LoadCsvToDataTable(FilePath)

                    If table1 IsNot Nothing Then
                        ' Wrapped in a DataSet because IsValidExcelColumns takes one and reads
                        ' only its Tables(0).
                        Dim ds As New DataSet
                        ds.Tables.Add(table1)

                        'Check for validity of import file. It must return all columns as stipulated in the FexpectedColumnList
                        Dim fieldNotExists As New List(Of String)

                        ' On return, fieldNotExists holds each missing header once per entry in
                        ' the expected list. For a file that has neither branch column, it holds
                        ' "Branch ID".
                        If IsValidExcelColumns(ds, fieldNotExists) = False Then
                            FileErrorLog.AppendLine()
                            ' The path and the heading line form one entry. The loop below adds
                            ' one line per missing header, and the same text goes into both logs.
                            FileErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", FilePath, vbCrLf))

                            SyncErrorLog.AppendLine()
                            SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", FilePath, vbCrLf))
                            For Each oField As String In fieldNotExists
                                FileErrorLog.AppendLine(String.Format("{0}", oField))

                                SyncErrorLog.AppendLine(String.Format("{0}", oField))
                            Next

                            DoAddLog(FileErrorLog.ToString)

                            'Move this file to Error Folder
                            If Directory.Exists(myErrorPath) = False Then
                                Directory.CreateDirectory(myErrorPath)
                            End If

                            Try
                                ' Copy with overwrite, then Delete, acts as a move that replaces
                                ' any same-named file already in Error. If Delete fails, the copy
                                ' stays in Error and the original stays in the import folder.
                                File.Copy(FilePath, Path.Combine(myErrorPath, Path.GetFileName(FilePath)), True)
                                File.Delete(FilePath)
                            Catch ex As Exception
                                ' A failed move is only recorded in the error log; the run goes on
                                ' to the next file.
                                SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myErrorPath, ex.Message))
                            End Try

                            ' Set directly because this path never sets SyncStatus to Failed. The
                            ' check at the start of the next file would therefore not see this
                            ' failure.
                            HasFailedFile = True
                            Continue For
                        End If

                        'CHECK BRANCH CODE
                        ' Create a DataView with the data from the first DataTable in the validating DataSet
                        Dim dvCheckBranchID As DataView = New DataView(ds.Tables(0))

                        ' Specify which columns to select
                        Dim colNamesCheckBranchID() As String = {colNameBranch_ID}

                        ' Create a new DataTable with only the selected columns
                        Dim dtCheckBranchID As DataTable = dvCheckBranchID.ToTable(True, colNamesCheckBranchID)

                        Dim ErrorLogBranchID As New System.Text.StringBuilder
                        ' Runs over distinct branch values only, because ToTable is called with
                        ' distinct True. Each branch is looked up once however many rows use it:
                        ' 200 rows across 3 branches give 3 lookups.
                        For Each row As DataRow In dtCheckBranchID.Rows
                            ' Read through colNameBranch_ID, so a file validated under the
                            ' alternative branch header is checked on that column.
                            Dim CheckAcLocationID = row(colNameBranch_ID).ToString

                            ' Every unknown branch is logged, and the loop does not stop at the
                            ' first one. A single run therefore reports all bad branch codes in
                            ' the file.
                            If SmartIntegrationLib.IsLocationExists(CheckAcLocationID, Me.myDBConnection) = False Then
                                DoAddLog(String.Format("(Branch ID) Location ID: {0} not found.", CheckAcLocationID))
                                ErrorLogBranchID.AppendLine(String.Format("(Branch ID) Location ID: {0} not found.", CheckAcLocationID))
                                SyncErrorLog.AppendLine(String.Format("(Branch ID) Location ID: {0} not found.", CheckAcLocationID))
                                Me.SyncStatus = SyncStatusEnum.Failed
                            End If
                        Next

                        ' Skips the notes and the file move for this file. Its Failed status is
                        ' picked up into HasFailedFile when the next file starts, or stays in
                        ' SyncStatus if this was the last file.
                        If Me.SyncStatus = SyncStatusEnum.Failed Then
                            Continue For
                        End If


                        'CHECK CUSTOMER ID TO ARMS MAPPING
                        ' Create a DataView with the data from the first DataTable in the validating DataSet
                        Dim dvCheckCustomerID As DataView = New DataView(ds.Tables(0))

                        ' Specify which columns to select
                        Dim colNamesCheckCustomerID() As String = {"Invoice Customer ID"}

                        ' Create a new DataTable with only the selected columns
                        Dim dtCheckCustomerID As DataTable = dvCheckCustomerID.ToTable(True, colNamesCheckCustomerID)

                        Dim ErrorLogCustomerID As New System.Text.StringBuilder
                        ' One pass per distinct customer code. A code that is already an
                        ' AcCustomerID is kept. Otherwise the ARMS mapping is tried, and when it
                        ' returns an ID, every row carrying the old code is rewritten to it.
                        ' DoCalculate therefore only ever sees customer IDs that passed this step.
                        For Each row As DataRow In dtCheckCustomerID.Rows
                            ' Uses the literal header text rather than colNameInvoice_Customer_ID.
                            ' Both hold the same name, so a change to one must be made to the
                            ' other.
                            Dim CheckCustomerID As String = row("Invoice Customer ID").ToString

                            If SmartIntegrationLib.IsExists_AcCustomerID(CheckCustomerID, Me.myDBConnection) = False Then

                                ' Logged as progress, not as an error. Only a mapping that comes
                                ' back empty reaches SyncErrorLog below.
                                DoAddLog(String.Format("Try to get Customer ID for ARMS Customer: {0} not found.", CheckCustomerID))
                                ErrorLogCustomerID.AppendLine(String.Format("Try to get Customer ID for ARMS Customer: {0} not found.", CheckCustomerID))

                                Dim ArmsCustomerID As String

                                ArmsCustomerID = SmartIntegrationLib.GetArmsMappingCustomerID(CheckCustomerID, Me.myDBConnection)
                                ' An empty or Nothing mapping fails the file. The loop still goes
                                ' on to report the remaining codes before the file is given up.
                                If String.IsNullOrEmpty(ArmsCustomerID) Then
                                    DoAddLog(String.Format("Invoice Customer ID: {0} not found.", CheckCustomerID))
                                    ErrorLogCustomerID.AppendLine(String.Format("Invoice Customer ID: {0} not found.", CheckCustomerID))
                                    SyncErrorLog.AppendLine(String.Format("Invoice Customer ID: {0} not found.", CheckCustomerID))
                                    Me.SyncStatus = SyncStatusEnum.Failed
                                Else

                                    ' Rewrites rows in ds.Tables(0) itself, not in
                                    ' dtCheckCustomerID, which is a separate copy made by ToTable.
                                    ' Changing cell values does not disturb this enumeration,
                                    ' because no rows are added or removed. A blank code reads as
                                    ' Nothing through Field(Of String) and never matches.
                                    For Each row1 As DataRow In ds.Tables(0).AsEnumerable.Where(Function(r) r.Field(Of String)("Invoice Customer ID") = CheckCustomerID)
                                        row1("Invoice Customer ID") = ArmsCustomerID
                                    Next

                                End If
                            End If
                        Next

                        ' Same rule as the branch check: a file with any unmapped customer builds
                        ' no notes and is not moved.
                        If Me.SyncStatus = SyncStatusEnum.Failed Then
                            Continue For
                        End If

                        'Group by CN Number
                        Dim FileCNNumberCount As Integer = 0
                        Dim FileCNNumberTotalCount As Integer = 0
                        Dim DocumentNo As String
                        ' Distinct CN Number values. Rows of one note need not be adjacent in the
                        ' file, because each note later filters the whole table by its own number.
                        Dim ListOfCreditNoteNo As List(Of String) = (From row As DataRow In ds.Tables(0).Rows Select row.Field(Of String)(colNameCN_Number)).Distinct.ToList

                        FileCNNumberCount = 0
                        ' The total is used only for the [n/m documents] progress text.
                        FileCNNumberTotalCount = ListOfCreditNoteNo.Count

                        Dim ErrorLogOnGroupCN As New System.Text.StringBuilder

                        ' Each note is handled to completion, through build, save and post, before
                        ' the next one starts. Notes already saved stay saved if a later note
                        ' throws.
                        For Each DocumentNo In ListOfCreditNoteNo

                            FileCNNumberCount += 1

                            lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", DocumentNo, FileCNNumberCount.ToString("n0"), FileCNNumberTotalCount.ToString("n0"))
                            DoAddLog(lblProgress.Text)

                            Application.DoEvents()

                            ' Check if transaction already exists
                            If Not SmartIntegrationLib.IsExists_AcCusCreditNoteMID(DocumentNo, Me.myDBConnection) Then

                                ' Reached only for numbers not yet in AcCusCreditNoteM. Running
                                ' the same file again skips the notes stored earlier and builds
                                ' only the rest.
                                DoAddLog(String.Format("Creating New Document: {0}", DocumentNo))
                                Application.DoEvents()

                                ' Create a DataView with the data from the first DataTable in the validating DataSet
                                Dim dv As DataView = New DataView(ds.Tables(0))

                                ' Specify the filter expression to select a row
                                Dim filterExpr As String = "[" & colNameCN_Number & "] = @DocumentNo#s"
                                ' One filter command serves both the header view and the detail
                                ' view, so both select exactly the rows of this CN Number. The
                                ' value goes in as a SymeTra parameter rather than being
                                ' pasted into the filter text.
                                Dim myFilterCommand As New SymeTra(filterExpr)
                                myFilterCommand.SetParameter("DocumentNo", DocumentNo, True)

                                dv.RowFilter = myFilterCommand.GenerateScript(False)

                                ' The header columns include colNameBranch_ID, as switched during
                                ' validation, and the referenced Invoice Number.
                                Dim colMasterNames() As String = {colNameBranch_ID, colNameCN_Number, colNameInvoice_Date, colNameInvoice_Customer_ID, colNameInvoice_Amount, colNameInvoice_Discount, colNameInvoice_Amount_after_Discount, colNameInvoice_Round_Cent, colNameInvoice_Amount_After_Round_Cent, colNameInvoice_Number}
                                ' Distinct over the header columns. If every row of this CN Number
                                ' repeats the same header values, one row comes back. Rows that
                                ' differ in any of these columns give extra rows; only the first
                                ' is kept, so the loop below builds, saves and posts the note once.
                                ' The CSV amount columns here only take part in this grouping;
                                ' saved totals are summed from the lines.
                                Dim dtCusCreditNoteM As DataTable = dv.ToTable(True, colMasterNames)
                                ' Keeps row 0, the first distinct combination in view order. A
                                ' note whose rows carry two different Invoice Number values yields
                                ' two distinct rows here, and only the first of those values
                                ' reaches DoCalculate.
                                While dtCusCreditNoteM.Rows.Count > 1
                                    dtCusCreditNoteM.Rows.RemoveAt(dtCusCreditNoteM.Rows.Count - 1)
                                End While

                                ' Runs once because of the trim above. An Exit For inside leaves
                                ' only this loop, so the document loop still goes on to the next
                                ' CN Number.
                                For Each MyWELVIZOImportCusCreditNoteMRow As DataRow In dtCusCreditNoteM.Rows
                                    ' These four values are only logged here. DoCalculate reads
                                    ' them again from the same row.
                                    Dim DocumentDate As String = MyWELVIZOImportCusCreditNoteMRow(colNameInvoice_Date).ToString
                                    Dim AcCustomerId As String = MyWELVIZOImportCusCreditNoteMRow(colNameInvoice_Customer_ID).ToString
                                    Dim CusCreditNoteMID As String = MyWELVIZOImportCusCreditNoteMRow(colNameCN_Number).ToString
                                    Dim RefInvoiceNumber As String = MyWELVIZOImportCusCreditNoteMRow(colNameInvoice_Number).ToString

                                    DoAddLog(String.Format("Document Date: {0}", DocumentDate))
                                    DoAddLog(String.Format("Customer ID : {0}", AcCustomerId))
                                    DoAddLog(String.Format("Credit Note Number : {0}", CusCreditNoteMID))
                                    DoAddLog(String.Format("Ref. Invoice Number : {0}", RefInvoiceNumber))

                                    Application.DoEvents()

                                    'FILTERING DtHeader
                                    Dim dvDetails As DataView = New DataView(ds.Tables(0))
                                    dvDetails.RowFilter = myFilterCommand.GenerateScript(False)

                                    Dim colDetailsNames() As String = {colNameItem_ARMS_Code, colNameItem_MCode, colNameItem_Description, colNameItem_Quantity, colNameSales_Item_Price, colNameSales_Item_Discount, colNameSales_Item_Total}
                                    ' Distinct False keeps every row, so two identical lines in
                                    ' the CSV stay two credit-note lines. Row order follows the
                                    ' view and becomes the ItemNo order in DoCalculate.
                                    Dim dtCusCreditNoteD As DataTable = dvDetails.ToTable(False, colDetailsNames)

                                    Dim DetailNo As Integer = 0
                                    ' Logs each line as the file states it. Nothing computed in
                                    ' this loop is passed on to DoCalculate, which reads the
                                    ' detail table again.
                                    For Each MyWELVIZOImportCusCreditNoteDRow As DataRow In dtCusCreditNoteD.Rows
                                        DetailNo += 1
                                        Dim FullItemCode = MyWELVIZOImportCusCreditNoteDRow(colNameItem_ARMS_Code).ToString
                                        Dim MCode As String = MyWELVIZOImportCusCreditNoteDRow(colNameItem_MCode).ToString

                                        Dim ArmCode As String
                                        Dim Extension As String
                                        Dim AcStockID As String

                                        Dim ItemQty As Decimal = 0
                                        Dim ItemUnitPrice As Decimal = 0
                                        Dim DiscAmt As Decimal = 0
                                        Dim AmtBefTax As Decimal = 0

                                        ArmCode = String.Empty
                                        Extension = String.Empty
                                        ' A four-character suffix is split off only for codes
                                        ' longer than eight characters. For shorter codes ArmCode
                                        ' stays empty here, while DoCalculate uses the whole code.
                                        If FullItemCode.Length > 8 Then
                                            Extension = Strings.Right(FullItemCode, 4)
                                            ArmCode = Strings.Left(FullItemCode, FullItemCode.Length - 4)
                                        End If
                                        AcStockID = ArmCode

                                        Dim MyStockDataTable As DataTable = SmartIntegrationLib.GetStockInfo(AcCompanyID, AcStockID, myDBConnection, Nothing)

                                        Try
                                        ' A single Try covers all four conversions. After the
                                        ' first bad cell, the remaining values stay at 0 in the
                                        ' log lines below.
                                        If Not String.IsNullOrEmpty(MyWELVIZOImportCusCreditNoteDRow(colNameItem_Quantity).ToString) Then
                                            ' Empty cells stay 0. Convert.ToDecimal parses with
                                            ' the current culture and throws on non-numeric text;
                                            ' the message is logged and DoCalculate fails the note.
                                            ItemQty = Convert.ToDecimal(MyWELVIZOImportCusCreditNoteDRow(colNameItem_Quantity))
                                        End If

                                        If Not String.IsNullOrEmpty(MyWELVIZOImportCusCreditNoteDRow(colNameSales_Item_Price).ToString) Then
                                            ItemUnitPrice = Convert.ToDecimal(MyWELVIZOImportCusCreditNoteDRow(colNameSales_Item_Price))
                                        End If

                                        If Not String.IsNullOrEmpty(MyWELVIZOImportCusCreditNoteDRow(colNameSales_Item_Discount).ToString) Then
                                            DiscAmt = Convert.ToDecimal(MyWELVIZOImportCusCreditNoteDRow(colNameSales_Item_Discount))
                                        End If

                                        If Not String.IsNullOrEmpty(MyWELVIZOImportCusCreditNoteDRow(colNameSales_Item_Total).ToString) Then
                                            AmtBefTax = Convert.ToDecimal(MyWELVIZOImportCusCreditNoteDRow(colNameSales_Item_Total))
                                        End If
                                        Catch exLog As Exception
                                            DoAddLog(exLog.Message)
                                        End Try

                                        DoAddLog(String.Format("   Item No: {0}", DetailNo.ToString))
                                        DoAddLog(String.Format("   Stock ID: {0}", FullItemCode))
                                        DoAddLog(String.Format("   Item Remark 1 : {0}", MCode))
                                        ' N0 shows the quantity without decimals, so a fractional
                                        ' quantity appears rounded in the log. The stored quantity
                                        ' keeps its fraction.
                                        DoAddLog(String.Format("   Quantity : {0}", ItemQty.ToString("N0")))
                                        DoAddLog(String.Format("   Unit Price : {0}", ItemUnitPrice.ToString("N2")))
                                        DoAddLog(String.Format("   Discount : {0}", DiscAmt.ToString("N2")))
                                        DoAddLog(String.Format("   Amount : {0}", AmtBefTax.ToString("N2")))

                                        Application.DoEvents()

                                    Next

                                    'START CONVERTING DATA TO SMARTACCOUNT
                                    Dim myNewCusCreditNote As New AcCusCreditNoteM
                                    Dim myNewCusCreditNoteDetails As New List(Of AcCusCreditNoteD)
                                    Dim myErrorMsg As String = String.Empty

                                    ' dtCusCreditNoteM holds this one header row.
                                    If DoCalculate(dtCusCreditNoteM, dtCusCreditNoteD, myNewCusCreditNote, myNewCusCreditNoteDetails, mySetting, EInvoiceApiClient, myErrorMsg) = False Then
                                        ' A date or amount that does not convert only fails this
                                        ' note: the file goes to Error and the run ends as Failed.
                                        If FIsInputError Then
                                            ' Input errors are recorded against the CN Number in
                                            ' both the task log and the sync error log.
                                            DoAddLog(String.Format("{0}: {1}", DocumentNo, myErrorMsg))
                                            SyncErrorLog.AppendLine(String.Format("{0}: {1}", DocumentNo, myErrorMsg))
                                            ' Setting Failed sends the file to Error at the end of
                                            ' this file's loop. The flag is also copied into
                                            ' HasFailedFile when the next file starts. Later CN
                                            ' Numbers in the same file are still built, saved and
                                            ' posted.
                                            SyncStatus = SyncStatusEnum.Failed
                                            Exit For
                                        End If
                                        ' Any other False result is carried out as an exception,
                                        ' ending the run in the outer Catch. Nothing for this note
                                        ' has been saved yet.
                                        Throw New Exception(myErrorMsg)
                                    End If
                                    'END CONVERTING DATA TO SMARTACCOUNT

                                    'START SAVING TRANSACTION
                                    lblProgress.Text = String.Format("Saving document: {0}...", DocumentNo)
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim myParamError As String = String.Empty
                                    ' A failed insert is rethrown, so the run ends through the
                                    ' outer Catch. The transaction inside DoSaveToDatabase was
                                    ' never committed, so none of this note's rows are kept.
                                    If DoSaveToDatabase(myNewCusCreditNote, myNewCusCreditNoteDetails, myParamError) = False Then
                                        Throw New Exception(myParamError)
                                    End If
                                    'END SAVING TRANSACTION

                                    'START POSTING TRANSACTION
                                    lblProgress.Text = String.Format("Posting document: {0}...", DocumentNo)
                                    DoAddLog(lblProgress.Text)
                                    Application.DoEvents()

                                    Dim myPostingError As String = String.Empty
                                    ' Posting runs only after the save has committed, and on a
                                    ' separate connection. A posting failure therefore ends the
                                    ' run but leaves the saved header and lines in place.
                                    If DoPostingTransaction(myNewCusCreditNote, myPostingError) = False Then
                                        Throw New Exception(myPostingError)
                                    End If
                                    'END POSTING TRANSACTION

                                Next
                            Else
                                ' An existing note is not compared with the file or updated; only
                                ' its number is checked.
                                DoAddLog(String.Format("Record skipped due to Document already exists: {0}", DocumentNo))
                                Application.DoEvents()
                            End If
                        Next

                        If ErrorLogOnGroupCN.Length > 0 Then
                            DoAddLog(ErrorLogOnGroupCN.ToString)
                        End If

                    End If

                    'Move this file to Processed Folder when record successfully inserted
                    ' A file with a note that failed on a date or amount goes to Error.
                    Dim myTargetPath As String = If(SyncStatus = SyncStatusEnum.Failed, myErrorPath, myProcessedPath)
                    If Directory.Exists(myTargetPath) = False Then
                        Directory.CreateDirectory(myTargetPath)
                    End If

                    Try
                        ' Same move as for header errors: overwrite in the target folder, then
                        ' delete the source. A failure here is only logged, and the next file
                        ' still runs.
                        File.Copy(FilePath, Path.Combine(myTargetPath, Path.GetFileName(FilePath)), True)
                        File.Delete(FilePath)
                    Catch ex As Exception
                        DoAddLog(ex.Message)
                        Application.DoEvents()
                    End Try

                Next

                lblProgress.Text = "Process completed."
                Application.DoEvents()
                ' Set once the loop finishes. A file that failed its column, branch or customer check,
                ' or a date or amount, marks the run Failed; the last file's failure is still in
                ' SyncStatus.
                If HasFailedFile Then SyncStatus = SyncStatusEnum.Failed
            End With

        Catch ex As Exception
            ' Reached from a Throw for a note, or from any other exception, for example
            ' Directory.GetFiles on an import folder that does not exist. The message becomes the
            ' last entry in SyncErrorLog.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Turns one note's header table and line table into an AcCusCreditNoteM and its list of
    ''' AcCusCreditNoteD, returned through the ByRef parameters. Fields not taken from the CSV, the
    ''' customer, the stock record or the company setting get fixed values. The header totals are
    ''' summed from the lines once all of them are built. On success it returns True; on any
    ''' exception it returns False, with the message in paramError and FIsInputError set. Nothing is
    ''' written to the database here.
    ''' </summary>
    Private Function DoCalculate(paramCusCreditNoteM As DataTable, paramCusCreditNoteD As DataTable, ByRef paramAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramAcCusCreditNoteD As List(Of AcCusCreditNoteD), ByVal paramCompanySetting As SmartCompanySystemSetting, ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Only the Catch leaves this False, so every False return passes through the line that
        ' sets FIsInputError. The caller therefore never reads a value left over from an earlier
        ' note.
        Dim MyReturn As Boolean = False

        Dim MyCreatedBy As String = "SMART"
        ' Taken once, so the header and all its lines carry the same create and edit time.
        Dim MyCreatedDate As DateTime = Now

        Try

            ' The caller passes exactly one row. With more rows, each pass would overwrite the
            ' ByRef outputs and the last row would win.
            For Each MyCusCreditNoteMRow As DataRow In paramCusCreditNoteM.Rows
                Dim MyAcCompanyID As String = AcCompanyID
                Dim MyAcCusCreditNoteMID As String = MyCusCreditNoteMRow(colNameCN_Number).ToString
                ' Only yyyy-MM-dd is accepted. A cell with a time part or other separators throws
                ' FormatException, which the Catch treats as an input error.
                Dim MyDocumentDate As Date = Date.ParseExact(MyCusCreditNoteMRow(colNameInvoice_Date).ToString, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                Dim MyAcLocationID As String = MyCusCreditNoteMRow(colNameBranch_ID).ToString
                Dim MyAcCustomerID As String = MyCusCreditNoteMRow(colNameInvoice_Customer_ID).ToString
                ' Salesman and term are fixed for every imported note, whatever the customer's own
                ' defaults are.
                Dim MyAcSalesmanID As String = "NA"
                Dim MyAcTermID As String = "CASH"
                Dim MyRefDocumentNo As String = String.Empty
                Dim MyDocumentRemark As String = String.Empty
                ' The CSV Invoice Number goes to DocumentYourReference, while RefDocumentNo stays
                ' empty.
                Dim MyDocumentYourReference As String = MyCusCreditNoteMRow(colNameInvoice_Number).ToString

                Dim myNewCusCreditNoteM As New AcCusCreditNoteM()
                Dim myNewCusCreditNoteDList As New List(Of AcCusCreditNoteD)

                Dim MyCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim MyEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' Loads the customer through the myConnection field set by DoSyncData. Its ship-to
                ' and e-invoice buyer fields are copied onto the note below.
                Dim myCustomer As New AcCustomer(MyAcCustomerID, Me.myConnection)

                myNewCusCreditNoteM.AcCusCreditNoteMID = MyAcCusCreditNoteMID
                myNewCusCreditNoteM.AcCustomerID = MyAcCustomerID
                myNewCusCreditNoteM.AcLocationID = MyAcLocationID
                myNewCusCreditNoteM.DocumentDate = MyDocumentDate
                myNewCusCreditNoteM.AcTermID = MyAcTermID
                myNewCusCreditNoteM.AcSalesmanID = MyAcSalesmanID
                ' Totals start at zero and are overwritten after the line loop. These assignments
                ' only give the object defined values until then.
                myNewCusCreditNoteM.DocumentItemGrossTotal = 0
                myNewCusCreditNoteM.DocumentItemDiscountTotal = 0
                myNewCusCreditNoteM.DocumentItemTotalPrice = 0
                myNewCusCreditNoteM.DocumentDiscountType = String.Empty
                myNewCusCreditNoteM.DocumentDiscountAmount = 0
                myNewCusCreditNoteM.DocumentNetAmount = 0
                myNewCusCreditNoteM.DocumentCentBalance = 0
                myNewCusCreditNoteM.DocumentFinalAmount = 0
                ' Currency and rate are fixed, and each line also uses rate 1. Every local amount
                ' computed below therefore equals its document amount.
                myNewCusCreditNoteM.AcCurrencyID = "MYR"
                myNewCusCreditNoteM.CurrencyRate = 1
                myNewCusCreditNoteM.DocumentLocalItemTotalPrice = 0
                myNewCusCreditNoteM.DocumentLocalDiscountAmount = 0
                myNewCusCreditNoteM.DocumentLocalNetAmount = 0
                myNewCusCreditNoteM.DocumentLocalCentBalance = 0
                myNewCusCreditNoteM.DocumentLocalFinalAmount = 0
                myNewCusCreditNoteM.RefDocumentNo = MyRefDocumentNo
                myNewCusCreditNoteM.DocumentRemark = MyDocumentRemark
                myNewCusCreditNoteM.ExtraRemark1 = String.Empty
                myNewCusCreditNoteM.ExtraRemark2 = String.Empty
                myNewCusCreditNoteM.ExtraRemark3 = String.Empty
                myNewCusCreditNoteM.ExtraRemark4 = String.Empty
                myNewCusCreditNoteM.DocumentNote = String.Empty
                myNewCusCreditNoteM.IsCancel = "N"
                myNewCusCreditNoteM.DocumentYourReference = MyDocumentYourReference
                myNewCusCreditNoteM.ShipToRemark = String.Empty
                myNewCusCreditNoteM.ShipToShipVia = String.Empty
                myNewCusCreditNoteM.ShipToAddress1 = myCustomer.ShipToAddress1
                myNewCusCreditNoteM.ShipToAddress2 = myCustomer.ShipToAddress2
                myNewCusCreditNoteM.ShipToAddress3 = myCustomer.ShipToAddress3
                myNewCusCreditNoteM.ShipToAddress4 = myCustomer.ShipToAddress4
                myNewCusCreditNoteM.ShipToPhone1 = myCustomer.ShipToPhone1
                myNewCusCreditNoteM.ShipToPhone2 = myCustomer.ShipToPhone2
                myNewCusCreditNoteM.ShipToFax = myCustomer.ShipToFax
                myNewCusCreditNoteM.ShipToContact1 = myCustomer.ShipToContact1
                myNewCusCreditNoteM.ShipToContact2 = myCustomer.ShipToContact2
                myNewCusCreditNoteM.ShipToAttention = myCustomer.ShipToAttention
                ' CreateBy and EditBy are the fixed user SMART, on the header and on every line.
                myNewCusCreditNoteM.CreateBy = MyCreatedBy
                myNewCusCreditNoteM.CreateDate = MyCreatedDate
                myNewCusCreditNoteM.EditBy = MyCreatedBy
                myNewCusCreditNoteM.EditDate = MyCreatedDate
                myNewCusCreditNoteM.Stamp = 0
                myNewCusCreditNoteM.AcCountryID = String.Empty
                myNewCusCreditNoteM.AcCompanyID = MyAcCompanyID

                'GST DATA
                myNewCusCreditNoteM.IsEnableGST = "N"
                ' GST is off for these notes. Each line copies its plain amounts into both the
                ' with-GST and without-GST fields, so the summed GST totals later equal the plain
                ' totals and the tax amounts sum to zero.
                myNewCusCreditNoteM.DocumentItemGrossTotalWithGST = 0
                myNewCusCreditNoteM.DocumentItemGrossTotalWithoutGST = 0
                myNewCusCreditNoteM.DocumentItemDiscountAmountWithGST = 0
                myNewCusCreditNoteM.DocumentItemDiscountAmountWithoutGST = 0
                myNewCusCreditNoteM.DocumentItemTotalPriceWithGST = 0
                myNewCusCreditNoteM.DocumentItemTotalPriceWithoutGST = 0
                myNewCusCreditNoteM.DocumentItemGSTAmount = 0
                myNewCusCreditNoteM.DocumentItemLocalGSTAmount = 0
                myNewCusCreditNoteM.DocumentLocalItemGrossTotal = 0
                myNewCusCreditNoteM.DocumentLocalItemGrossTotalWithGST = 0
                myNewCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
                myNewCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST = 0
                myNewCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0

                ' Posting accounts come from the company setting: the debtor control account as
                ' the trade account, plus department, job, discount and tax accounts.
                myNewCusCreditNoteM.AccountNoTrade = MyCompanySetting.AccountNoTradeDebtorControl
                myNewCusCreditNoteM.AcAccountDepartmentID = MyCompanySetting.AcAccountDepartmentID
                myNewCusCreditNoteM.AcAccountJobID = MyCompanySetting.AcAccountJobID
                myNewCusCreditNoteM.AccountNoDiscount = MyCompanySetting.AccountNoSalesDiscount
                myNewCusCreditNoteM.AccountNoTax = MyCompanySetting.AccountNoSalesTax
                myNewCusCreditNoteM.IsRoundCent = "N"

                'Added 2021-07-26
                myNewCusCreditNoteM.ExportDeclarationNumber = String.Empty
                myNewCusCreditNoteM.IsEnableSVT = "N"
                myNewCusCreditNoteM.IsEnableSLT = "N"
                myNewCusCreditNoteM.SSTExemptionCertNumber = String.Empty
                myNewCusCreditNoteM.AcShippingMethodID = String.Empty

                ' The flag is Y or N according to what IsEInvoiceMYSEffective returns for this
                ' note's document date. Two notes in one file can get different flags when their
                ' dates differ.
                If MyCompanySetting.IsEInvoiceMYSEffective(MyDocumentDate) Then
                    myNewCusCreditNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    myNewCusCreditNoteM.IsEnableEInvoiceMYS = "N"
                End If

                ' The note starts in flow Open with empty statuses. Nothing in this class submits
                ' it to the e-invoice service.
                myNewCusCreditNoteM.AcEInvoiceDocumentFlowID = "Open"
                myNewCusCreditNoteM.AcEInvoiceDocumentStatusID = String.Empty
                myNewCusCreditNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty
                ' Every eligibility and schedule date starts as Nothing, and DoSaveToDatabase
                ' writes each of them as NULL.
                myNewCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myNewCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myNewCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myNewCusCreditNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                myNewCusCreditNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                myNewCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                myNewCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myNewCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                myNewCusCreditNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                myNewCusCreditNoteM.EInvoiceEligibleCancelDateTo = Nothing
                myNewCusCreditNoteM.IsConsolidatedEInvoice = "N"
                myNewCusCreditNoteM.EInvoiceDocumentNumber_Consolidated = Nothing

                '2. EInvoice Supplier Registration
                myNewCusCreditNoteM.EInvoiceRegName_Supplier = MyCompanySetting.EInvoiceRegName
                ' Supplier fields come from the company setting and buyer fields from the customer
                ' loaded above. A blank customer field is copied as it stands.
                myNewCusCreditNoteM.EInvoiceRegName_Buyer = myCustomer.EInvoiceRegName
                myNewCusCreditNoteM.EInvoiceRegTIN_Supplier = MyCompanySetting.EInvoiceRegTIN
                myNewCusCreditNoteM.EInvoiceRegNumber_Supplier = MyCompanySetting.EInvoiceRegNumber
                myNewCusCreditNoteM.EInvoiceSupplierIsMalaysian = MyCompanySetting.EInvoiceIsMalaysian
                myNewCusCreditNoteM.EInvoiceSupplierRegType = MyCompanySetting.EInvoiceRegType
                myNewCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC = MyCompanySetting.EInvoiceRegNumber_NRIC
                myNewCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT = MyCompanySetting.EInvoiceRegNumber_PASSPORT
                myNewCusCreditNoteM.EInvoiceSupplierRegNumber_BRN = MyCompanySetting.EInvoiceRegNumber_BRN
                myNewCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY = MyCompanySetting.EInvoiceRegNumber_ARMY

                ' A missing supplier SST or tourism tax number is stored as NA rather than left
                ' blank. The buyer SST number below follows the same rule.
                If Not String.IsNullOrEmpty(MyCompanySetting.EInvoiceRegSSTNumber) Then
                    myNewCusCreditNoteM.EInvoiceRegSSTNumber_Supplier = MyCompanySetting.EInvoiceRegSSTNumber
                Else
                    myNewCusCreditNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                If Not String.IsNullOrEmpty(MyCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    myNewCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = MyCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myNewCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                myNewCusCreditNoteM.EInvoiceRegEmail_Supplier = MyCompanySetting.EInvoiceRegEmail
                myNewCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier = MyCompanySetting.AcEInvoiceSupplierMSICID
                myNewCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier = MyCompanySetting.EInvoiceRegBusinessActivityDescription

                '3. EInvoice Buyer Registration
                myNewCusCreditNoteM.EInvoiceRegTIN_Buyer = myCustomer.EInvoiceRegTIN
                myNewCusCreditNoteM.EInvoiceRegNumber_Buyer = myCustomer.EInvoiceRegNumber
                myNewCusCreditNoteM.EInvoiceBuyerIsMalaysian = myCustomer.EInvoiceIsMalaysian
                myNewCusCreditNoteM.EInvoiceBuyerRegType = myCustomer.EInvoiceRegType
                myNewCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC = myCustomer.EInvoiceRegNumber_NRIC
                myNewCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT = myCustomer.EInvoiceRegNumber_PASSPORT
                myNewCusCreditNoteM.EInvoiceBuyerRegNumber_BRN = myCustomer.EInvoiceRegNumber_BRN
                myNewCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY = myCustomer.EInvoiceRegNumber_ARMY

                If Not String.IsNullOrEmpty(myCustomer.EInvoiceRegSSTNumber) Then
                    myNewCusCreditNoteM.EInvoiceRegSSTNumber_Buyer = myCustomer.EInvoiceRegSSTNumber
                Else
                    myNewCusCreditNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                myNewCusCreditNoteM.EInvoiceRegEmail_Buyer = myCustomer.EInvoiceRegEmail

                '4. EInvoice Address
                myNewCusCreditNoteM.EInvoiceAddressLine0_Supplier = MyCompanySetting.EInvoiceAddressLine0
                ' Supplier address lines, postal zone, city, state and country come from the
                ' company setting. The matching buyer fields come from the customer.
                myNewCusCreditNoteM.EInvoiceAddressLine1_Supplier = MyCompanySetting.EInvoiceAddressLine1
                myNewCusCreditNoteM.EInvoiceAddressLine2_Supplier = MyCompanySetting.EInvoiceAddressLine2
                myNewCusCreditNoteM.EInvoiceAddressPostalZone_Supplier = MyCompanySetting.EInvoiceAddressPostalZone
                myNewCusCreditNoteM.EInvoiceAddressCityName_Supplier = MyCompanySetting.EInvoiceAddressCityName
                myNewCusCreditNoteM.AcEInvoiceAddressStateID_Supplier = MyCompanySetting.AcEInvoiceAddressStateID
                myNewCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier = MyCompanySetting.AcEInvoiceAddressCountryID

                myNewCusCreditNoteM.EInvoiceAddressLine0_Buyer = myCustomer.EInvoiceAddressLine0
                myNewCusCreditNoteM.EInvoiceAddressLine1_Buyer = myCustomer.EInvoiceAddressLine1
                myNewCusCreditNoteM.EInvoiceAddressLine2_Buyer = myCustomer.EInvoiceAddressLine2
                myNewCusCreditNoteM.EInvoiceAddressPostalZone_Buyer = myCustomer.EInvoiceAddressPostalZone
                myNewCusCreditNoteM.EInvoiceAddressCityName_Buyer = myCustomer.EInvoiceAddressCityName
                myNewCusCreditNoteM.AcEInvoiceAddressStateID_Buyer = myCustomer.AcEInvoiceAddressStateID
                myNewCusCreditNoteM.AcEInvoiceAddressCountryID_Buyer = myCustomer.AcEInvoiceAddressCountryID

                '5. EInvoice Contact Number
                myNewCusCreditNoteM.EInvoiceRegContactNumber_Supplier = MyCompanySetting.EInvoiceRegContactNumber
                myNewCusCreditNoteM.EInvoiceRegContactNumber_Buyer = myCustomer.EInvoiceRegContactNumber

                '6. EInvoice Documents (MAIN PART)
                myNewCusCreditNoteM.EInvoiceVersion = MyEInvoiceApiClient.EInvoiceVersion
                ' The document type code, and the document tax type code set later in this block,
                ' are fixed for every note. The e-invoice document number is the CN Number.
                myNewCusCreditNoteM.AcEInvoiceDocumentTypeID = "02"
                myNewCusCreditNoteM.EInvoiceDocumentNumber = myNewCusCreditNoteM.AcCusCreditNoteMID
                myNewCusCreditNoteM.EInvoiceValidationUUID_Original = String.Empty
                myNewCusCreditNoteM.EInvoiceCancelReason = String.Empty
                myNewCusCreditNoteM.EInvoiceDate = MyDocumentDate
                ' Combines the document date from the file with the current clock time. Only the
                ' date part comes from the CSV.
                myNewCusCreditNoteM.EInvoiceDateTime = New Date(MyDocumentDate.Year, MyDocumentDate.Month, MyDocumentDate.Day, Now.Hour, Now.Minute, Now.Second) '2024-04-16 20:24:10Z
                myNewCusCreditNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency comes from the company setting, while AcCurrencyID above
                ' is fixed. Both use rate 1.
                myNewCusCreditNoteM.AcEInvoiceCurrencyID = MyCompanySetting.AcCurrencyID
                myNewCusCreditNoteM.EInvoiceCurrencyRate = 1
                myNewCusCreditNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                myNewCusCreditNoteM.EInvoiceBillingPeriodStartDate = Nothing
                myNewCusCreditNoteM.EInvoiceBillingPeriodEndDate = Nothing
                myNewCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
                myNewCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myNewCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myNewCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myNewCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The e-invoice totals are zeroed here and recomputed from the line sums after the
                ' loop.
                myNewCusCreditNoteM.EInvoiceTotalExcludingTax = 0
                myNewCusCreditNoteM.EInvoiceTotalIncludingTax = 0
                myNewCusCreditNoteM.EInvoiceTotalNetAmount = 0
                myNewCusCreditNoteM.EInvoiceTotalDiscountValue = 0
                myNewCusCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
                myNewCusCreditNoteM.EInvoiceTotalTaxAmount = 0
                myNewCusCreditNoteM.EInvoiceTotalPayableAmount = 0 '(if received payment amount)
                myNewCusCreditNoteM.EInvoiceRoundingAmount = 0
                myNewCusCreditNoteM.AcEInvoicePaymentModeID = String.Empty
                myNewCusCreditNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                myNewCusCreditNoteM.EInvoicePaymentTerms = String.Empty
                myNewCusCreditNoteM.EInvoicePrePaymentAmount = 0
                myNewCusCreditNoteM.EInvoicePrePaymentDate = Nothing
                myNewCusCreditNoteM.EInvoicePrePaymentDateTime = Nothing
                myNewCusCreditNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                myNewCusCreditNoteM.EInvoiceBillReferenceNumber = Nothing

                '7. EInvoice Logistics / Shipping
                myNewCusCreditNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                ' Billing is marked the same as shipping and no separate shipping recipient is
                ' given. All recipient fields are blank apart from the fixed flags.
                myNewCusCreditNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                myNewCusCreditNoteM.EInvoiceShippingRecipientName = String.Empty
                myNewCusCreditNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myNewCusCreditNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myNewCusCreditNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myNewCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myNewCusCreditNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myNewCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myNewCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myNewCusCreditNoteM.EInvoiceShippingRecipientTIN = String.Empty
                myNewCusCreditNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                myNewCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myNewCusCreditNoteM.EInvoiceShippingRecipientRegType = "BRN"
                myNewCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myNewCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myNewCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myNewCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty

                '8. EInvoice Customs Form 1, 2 & 3
                myNewCusCreditNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty 'Free Text and must be the same with Customs Form 2 Reference Number
                myNewCusCreditNoteM.EInvoiceIncoterms = String.Empty 'Free Text
                myNewCusCreditNoteM.EInvoiceFreeTradeAgreement = String.Empty 'Lookup Code - FTA
                myNewCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty 'Free Text
                myNewCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty 'Same with Customs Form 1 Reference Number

                myNewCusCreditNoteM.EInvoiceAdditionalDiscountAmount = 0
                myNewCusCreditNoteM.EInvoiceAdditionalFeeAmount = 0
                myNewCusCreditNoteM.EInvoiceOtherChargesIsEnabled = "N"
                myNewCusCreditNoteM.EInvoiceOtherChargesAmount = 0
                myNewCusCreditNoteM.EInvoiceOtherChargesReason = String.Empty

                '3. EInvoice Submission Summary
                myNewCusCreditNoteM.EInvoiceSubmissionUUID = String.Empty
                ' The submission, get-submission and cancel fields all start empty, with each
                ' IsError flag set to N and each date set to Nothing.
                myNewCusCreditNoteM.EInvoiceValidationUUID = String.Empty
                myNewCusCreditNoteM.EInvoiceValidationDateTime = Nothing
                myNewCusCreditNoteM.EInvoiceValidationDate = Nothing
                myNewCusCreditNoteM.EInvoiceValidationLink = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                myNewCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionRequestDate = Nothing
                myNewCusCreditNoteM.EInvoiceSubmissionRequestBy = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionRequestBody = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionResponseDate = Nothing
                myNewCusCreditNoteM.EInvoiceSubmissionResponseBy = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionResponseBody = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionResponseIsError = "N"
                myNewCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myNewCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty

                '3.1 Get Submission
                myNewCusCreditNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                myNewCusCreditNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                myNewCusCreditNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                myNewCusCreditNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                myNewCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                ' Counts and totals returned from the service start at 0.
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myNewCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty

                '3.2 Cancel Submission
                myNewCusCreditNoteM.EInvoiceCancelRequestDate = Nothing
                myNewCusCreditNoteM.EInvoiceCancelRequestBy = String.Empty
                myNewCusCreditNoteM.EInvoiceCancelRequestBody = String.Empty
                myNewCusCreditNoteM.EInvoiceCancelResponseDate = Nothing
                myNewCusCreditNoteM.EInvoiceCancelResponseBy = String.Empty
                myNewCusCreditNoteM.EInvoiceCancelResponseBody = String.Empty
                myNewCusCreditNoteM.EInvoiceCancelResponseIsError = "N"
                myNewCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myNewCusCreditNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                myNewCusCreditNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                myNewCusCreditNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                myNewCusCreditNoteM.EInvoiceCancelResponseErrorDetails = String.Empty

                '4. EInvoice Process Log
                myNewCusCreditNoteM.EInvoiceProcessStamp = 0
                myNewCusCreditNoteM.EInvoiceProcessName = String.Empty
                myNewCusCreditNoteM.EInvoiceProcessBy = String.Empty
                myNewCusCreditNoteM.EInvoiceProcessStartDate = Nothing
                myNewCusCreditNoteM.EInvoiceProcessEndDate = Nothing
                myNewCusCreditNoteM.EInvoiceProcessLog = String.Empty
                myNewCusCreditNoteM.EInvoiceSEPSelfServiceUrl = String.Empty

                myNewCusCreditNoteM.EInvoiceMatchType = String.Empty
                myNewCusCreditNoteM.EInvoiceMatchDocumentNo = String.Empty
                myNewCusCreditNoteM.EInvoiceMatchReferenceNumber = String.Empty

                ' Line numbers run 1, 2, 3 in the row order of the detail table, and serve as both
                ' ItemNo and ItemDisplaySeq.
                Dim MyCusCreditNoteDItemNo As Integer = 0
                For Each MyCusCreditNoteDRow As DataRow In paramCusCreditNoteD.Rows
                    MyCusCreditNoteDItemNo += 1

                    Dim FullItemCode = MyCusCreditNoteDRow(colNameItem_ARMS_Code).ToString

                    ' The whole code is used when it has eight characters or fewer. The preview in
                    ' DoSyncData handles short codes differently.
                    Dim ArmCode As String = FullItemCode
                    Dim AcStockUOMID As String = String.Empty
                    Dim ItemStockDesc As String = MyCusCreditNoteDRow(colNameItem_Description).ToString

                    Dim ItemQty As Decimal = 0
                    Dim ItemUnitPrice As Decimal = 0
                    Dim DiscountPercent As String = MyCusCreditNoteDRow(colNameSales_Item_Discount).ToString
                    Dim DiscAmt As Decimal = 0
                    Dim AmtBefTax As Decimal = 0
                    Dim HasTax As String = "N"
                    Dim Acc As String = String.Empty

                    Dim iTaxRate As Integer = 0

                    ' myTaxAmount stays 0, so every line's GST amounts are 0 and the note's tax
                    ' totals sum to 0.
                    Dim myTaxAmount As Decimal = 0

                    Dim AcStockID As String = ArmCode
                    Dim AcStockBatchID As String = Nothing

                    ' A 12-character code ABCDEFGH1234 gives AcStockID ABCDEFGH and AcStockBatchID
                    ' 1234. A 9-character code keeps its first five characters as the stock ID.
                    If ArmCode.Length > 8 Then
                        AcStockBatchID = Strings.Right(ArmCode, 4)
                        AcStockID = Strings.Left(ArmCode, ArmCode.Length - 4)
                    End If

                    ' These are the same conversions as the preview in DoSyncData. Here, though, a
                    ' failure goes to the Catch and fails the whole note.
                    If Not String.IsNullOrEmpty(MyCusCreditNoteDRow(colNameItem_Quantity).ToString) Then
                        ItemQty = Convert.ToDecimal(MyCusCreditNoteDRow(colNameItem_Quantity))
                    End If

                    If Not String.IsNullOrEmpty(MyCusCreditNoteDRow(colNameSales_Item_Price).ToString) Then
                        ItemUnitPrice = Convert.ToDecimal(MyCusCreditNoteDRow(colNameSales_Item_Price))
                    End If

                    If Not String.IsNullOrEmpty(MyCusCreditNoteDRow(colNameSales_Item_Discount).ToString) Then
                        DiscAmt = Convert.ToDecimal(MyCusCreditNoteDRow(colNameSales_Item_Discount))
                    End If

                    If Not String.IsNullOrEmpty(MyCusCreditNoteDRow(colNameSales_Item_Total).ToString) Then
                        AmtBefTax = Convert.ToDecimal(MyCusCreditNoteDRow(colNameSales_Item_Total))
                    End If

                    ' With iTaxRate at 0, HasTax comes out N, and that value becomes
                    ' ItemIsGSTInclusive.
                    If iTaxRate = 0 Then
                        HasTax = "N"
                    Else
                        HasTax = "Y"
                    End If

                    ' Looked up with the batch part when there is one. The first returned row
                    ' supplies the UOM and, below, the sales account, barcode and e-invoice codes.
                    Dim MyStockDataTable As DataTable = SmartIntegrationLib.GetStockInfo(MyAcCompanyID, AcStockID, Me.myDBConnection, AcStockBatchID)

                    Dim drStock As DataRow = Nothing
                    ' No table, or a table with no rows, leaves drStock Nothing and AcStockUOMID
                    ' empty. The line is still built, with company defaults further down.
                    If MyStockDataTable IsNot Nothing Then
                        If MyStockDataTable.Rows.Count > 0 Then
                            drStock = MyStockDataTable.Rows(0)
                            AcStockUOMID = drStock("AcStockUOMID").ToString
                        End If
                    End If

                    Dim myNewCusCreditNoteD As New AcCusCreditNoteD()
                    ' Line keys are new GUID strings, independent of the CSV content.
                    myNewCusCreditNoteD.AcCusCreditNoteDID = System.Guid.NewGuid.ToString
                    myNewCusCreditNoteD.AcCusCreditNoteMID = myNewCusCreditNoteM.AcCusCreditNoteMID
                    myNewCusCreditNoteD.ItemNo = MyCusCreditNoteDItemNo
                    myNewCusCreditNoteD.ItemDisplaySeq = MyCusCreditNoteDItemNo
                    myNewCusCreditNoteD.AcCompanyID = MyAcCompanyID
                    myNewCusCreditNoteD.AcStockID = AcStockID
                    myNewCusCreditNoteD.AcStockUOMID = AcStockUOMID
                    myNewCusCreditNoteD.ItemUnitPrice = ItemUnitPrice
                    myNewCusCreditNoteD.ItemQuantity = ItemQty
                    ' The gross total is the CSV line total, not quantity times price. Quantity 2,
                    ' price 10.00 and total 18.00 store 18.00.
                    myNewCusCreditNoteD.ItemGrossTotal = AmtBefTax
                    myNewCusCreditNoteD.ItemDiscountType = DiscAmt.ToString
                    myNewCusCreditNoteD.ItemDiscountAmount = DiscAmt
                    ' The net line amount is gross minus discount: 18.00 - 3.00 = 15.00.
                    myNewCusCreditNoteD.ItemTotalPrice = myNewCusCreditNoteD.ItemGrossTotal - myNewCusCreditNoteD.ItemDiscountAmount
                    myNewCusCreditNoteD.ItemCurrencyRate = 1
                    ' Local amounts are multiplied by ItemCurrencyRate, which is 1, so they equal
                    ' the document amounts.
                    myNewCusCreditNoteD.ItemLocalGrossTotal = myNewCusCreditNoteD.ItemGrossTotal * myNewCusCreditNoteD.ItemCurrencyRate
                    myNewCusCreditNoteD.ItemLocalDiscountAmount = myNewCusCreditNoteD.ItemDiscountAmount * myNewCusCreditNoteD.ItemCurrencyRate
                    myNewCusCreditNoteD.ItemLocalTotalPrice = myNewCusCreditNoteD.ItemTotalPrice * myNewCusCreditNoteD.ItemCurrencyRate
                    myNewCusCreditNoteD.ItemRemark1 = ItemStockDesc
                    myNewCusCreditNoteD.ItemRemark2 = String.Empty
                    myNewCusCreditNoteD.MatchIsActive = "N"
                    myNewCusCreditNoteD.MatchType = String.Empty
                    myNewCusCreditNoteD.MatchDocumentNo = String.Empty
                    myNewCusCreditNoteD.MatchItemNo = 0
                    myNewCusCreditNoteD.CreateBy = MyCreatedBy
                    myNewCusCreditNoteD.CreateDate = MyCreatedDate
                    myNewCusCreditNoteD.EditBy = MyCreatedBy
                    myNewCusCreditNoteD.EditDate = MyCreatedDate
                    myNewCusCreditNoteD.Stamp = 0
                    myNewCusCreditNoteD.AcTaxID = String.Empty
                    myNewCusCreditNoteD.ItemIsGSTInclusive = HasTax
                    myNewCusCreditNoteD.ItemIsCapitalGoods = "N"
                    myNewCusCreditNoteD.ItemGSTPercent = 0
                    ' With GST off, the input price, the with-GST and without-GST prices and the
                    ' matching totals all copy the same plain values.
                    myNewCusCreditNoteD.ItemUnitPriceInput = myNewCusCreditNoteD.ItemUnitPrice
                    myNewCusCreditNoteD.ItemUnitPriceWithGST = myNewCusCreditNoteD.ItemUnitPrice
                    myNewCusCreditNoteD.ItemUnitPriceWithoutGST = myNewCusCreditNoteD.ItemUnitPrice
                    myNewCusCreditNoteD.ItemGrossTotalWithGST = myNewCusCreditNoteD.ItemGrossTotal
                    myNewCusCreditNoteD.ItemGrossTotalWithoutGST = myNewCusCreditNoteD.ItemGrossTotal
                    myNewCusCreditNoteD.ItemDiscountAmountWithGST = myNewCusCreditNoteD.ItemDiscountAmount
                    myNewCusCreditNoteD.ItemDiscountAmountWithoutGST = myNewCusCreditNoteD.ItemDiscountAmount
                    myNewCusCreditNoteD.ItemTotalPriceWithGST = myNewCusCreditNoteD.ItemTotalPrice
                    myNewCusCreditNoteD.ItemTotalPriceWithoutGST = myNewCusCreditNoteD.ItemTotalPrice
                    myNewCusCreditNoteD.ItemGSTAmount = myTaxAmount
                    myNewCusCreditNoteD.ItemLocalGSTAmount = myTaxAmount * myNewCusCreditNoteD.ItemCurrencyRate
                    myNewCusCreditNoteD.ItemLocalGrossTotalWithGST = myNewCusCreditNoteD.ItemGrossTotalWithGST * myNewCusCreditNoteD.ItemCurrencyRate
                    myNewCusCreditNoteD.ItemLocalGrossTotalWithoutGST = myNewCusCreditNoteD.ItemGrossTotalWithoutGST * myNewCusCreditNoteD.ItemCurrencyRate
                    myNewCusCreditNoteD.ItemLocalDiscountAmountWithGST = myNewCusCreditNoteD.ItemDiscountAmountWithGST * myNewCusCreditNoteD.ItemCurrencyRate
                    myNewCusCreditNoteD.ItemLocalDiscountAmountWithoutGST = myNewCusCreditNoteD.ItemDiscountAmountWithoutGST * myNewCusCreditNoteD.ItemCurrencyRate
                    myNewCusCreditNoteD.ItemLocalTotalPriceWithGST = myNewCusCreditNoteD.ItemTotalPriceWithGST * myNewCusCreditNoteD.ItemCurrencyRate
                    myNewCusCreditNoteD.ItemLocalTotalPriceWithoutGST = myNewCusCreditNoteD.ItemTotalPriceWithoutGST * myNewCusCreditNoteD.ItemCurrencyRate
                    ' The GST account, department and job come from the company setting for every
                    ' line.
                    myNewCusCreditNoteD.AccountNoGST = MyCompanySetting.AccountNoGSTOutputControl
                    myNewCusCreditNoteD.AcAccountDepartmentID = MyCompanySetting.AcAccountDepartmentID
                    myNewCusCreditNoteD.AcAccountJobID = MyCompanySetting.AcAccountJobID
                    myNewCusCreditNoteD.AcTariffID = String.Empty
                    myNewCusCreditNoteD.ItemRemark3 = String.Empty

                    ' When a stock record is found, its own sales account is used unless it is
                    ' blank, in which case the company sales account is used. The barcode and the
                    ' e-invoice classification and tax type come from the stock row.
                    If drStock IsNot Nothing Then
                        If drStock("AccountNoSales").ToString = String.Empty Then
                            myNewCusCreditNoteD.AccountNoItem = MyCompanySetting.AccountNoSales
                        Else
                            myNewCusCreditNoteD.AccountNoItem = drStock("AccountNoSales").ToString
                        End If
                        myNewCusCreditNoteD.StockBarcode = drStock("StockBarcode").ToString
                        myNewCusCreditNoteD.AcEInvoiceItemClassificationID = drStock("AcEInvoiceItemClassificationID").ToString
                        myNewCusCreditNoteD.AcEInvoiceItemTaxTypeID = drStock("AcEInvoiceItemTaxTypeID").ToString
                    Else
                        ' When no stock record is found, the line gets the company sales account,
                        ' no barcode, and fixed classification and tax type codes.
                        myNewCusCreditNoteD.AccountNoItem = MyCompanySetting.AccountNoSales
                        myNewCusCreditNoteD.StockBarcode = String.Empty
                        myNewCusCreditNoteD.AcEInvoiceItemClassificationID = "022"
                        myNewCusCreditNoteD.AcEInvoiceItemTaxTypeID = "06"
                    End If

                    'ADDED 27 OCT 2021
                    '17. EInvoice Item
                    If myNewCusCreditNoteD.ItemRemark1.Length <= 300 Then
                        ' Descriptions longer than 300 characters are cut to their first 300 for
                        ' the e-invoice, while ItemRemark1 keeps the full text.
                        myNewCusCreditNoteD.EInvoiceItemDescription = myNewCusCreditNoteD.ItemRemark1
                    Else
                        myNewCusCreditNoteD.EInvoiceItemDescription = myNewCusCreditNoteD.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price, subtotal and total excluding tax come from the
                    ' without-GST values, which equal the plain ones here.
                    myNewCusCreditNoteD.EInvoiceItemUnitPrice = myNewCusCreditNoteD.ItemUnitPriceWithoutGST
                    myNewCusCreditNoteD.EInvoiceItemTaxRate = myNewCusCreditNoteD.ItemGSTPercent
                    myNewCusCreditNoteD.EInvoiceItemTaxAmount = myNewCusCreditNoteD.ItemGSTAmount
                    myNewCusCreditNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    myNewCusCreditNoteD.EInvoiceItemAmountExemptedFromTax = 0

                    myNewCusCreditNoteD.EInvoiceItemSubTotal = myNewCusCreditNoteD.ItemGrossTotalWithoutGST
                    myNewCusCreditNoteD.EInvoiceItemTotalExcludingTax = myNewCusCreditNoteD.ItemTotalPriceWithoutGST
                    myNewCusCreditNoteD.EInvoiceItemQuantity = myNewCusCreditNoteD.ItemQuantity

                    ' UOM codes longer than five characters are cut to five for the e-invoice
                    ' measurement, so CARTON becomes CARTO. An empty UOM gives an empty
                    ' measurement.
                    If myNewCusCreditNoteD.AcStockUOMID.Length <= 5 Then
                        myNewCusCreditNoteD.EInvoiceItemMeasurement = myNewCusCreditNoteD.AcStockUOMID
                    Else
                        myNewCusCreditNoteD.EInvoiceItemMeasurement = myNewCusCreditNoteD.AcStockUOMID.Substring(0, 5)
                    End If

                    ' The discount goes to the e-invoice line as an amount, with rate 0.
                    myNewCusCreditNoteD.EInvoiceItemDiscountRate = 0
                    myNewCusCreditNoteD.EInvoiceItemDiscountAmount = myNewCusCreditNoteD.ItemDiscountAmount
                    myNewCusCreditNoteD.EInvoiceItemFeeChargeRate = 0
                    myNewCusCreditNoteD.EInvoiceItemFeeChargeAmount = 0
                    myNewCusCreditNoteD.EInvoiceItemProductTariffCode = String.Empty
                    myNewCusCreditNoteD.AcEInvoiceItemOriginCountryID = String.Empty

                    myNewCusCreditNoteDList.Add(myNewCusCreditNoteD)
                Next

                ' Header totals are sums over the lines just built. Lines of 95.00 and 40.00 give
                ' DocumentItemTotalPrice 135.00, and the same DocumentNetAmount and
                ' DocumentFinalAmount, since there is no document discount or rounding. With no
                ' lines, every sum is 0.
                myNewCusCreditNoteM.DocumentItemGrossTotal = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemGrossTotal)
                myNewCusCreditNoteM.DocumentItemDiscountTotal = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemDiscountAmount)
                myNewCusCreditNoteM.DocumentItemTotalPrice = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemTotalPrice)
                myNewCusCreditNoteM.DocumentDiscountType = String.Empty
                myNewCusCreditNoteM.DocumentDiscountAmount = 0
                myNewCusCreditNoteM.DocumentNetAmount = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemTotalPriceWithGST)
                myNewCusCreditNoteM.DocumentCentBalance = 0
                myNewCusCreditNoteM.DocumentFinalAmount = myNewCusCreditNoteM.DocumentNetAmount
                'Currency Data Reset
                myNewCusCreditNoteM.DocumentLocalItemTotalPrice = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemLocalTotalPrice)
                myNewCusCreditNoteM.DocumentLocalDiscountAmount = 0
                myNewCusCreditNoteM.DocumentLocalNetAmount = myNewCusCreditNoteM.DocumentNetAmount
                myNewCusCreditNoteM.DocumentLocalCentBalance = 0
                myNewCusCreditNoteM.DocumentLocalFinalAmount = myNewCusCreditNoteM.DocumentNetAmount
                'GST DATA
                myNewCusCreditNoteM.DocumentItemGrossTotalWithGST = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemGrossTotalWithGST)
                myNewCusCreditNoteM.DocumentItemGrossTotalWithoutGST = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemGrossTotalWithoutGST)
                myNewCusCreditNoteM.DocumentItemDiscountAmountWithGST = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemDiscountAmountWithGST)
                myNewCusCreditNoteM.DocumentItemDiscountAmountWithoutGST = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemDiscountAmountWithoutGST)
                myNewCusCreditNoteM.DocumentItemTotalPriceWithGST = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemTotalPriceWithGST)
                myNewCusCreditNoteM.DocumentItemTotalPriceWithoutGST = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemTotalPriceWithoutGST)
                myNewCusCreditNoteM.DocumentItemGSTAmount = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemGSTAmount)
                myNewCusCreditNoteM.DocumentItemLocalGSTAmount = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemLocalGSTAmount)
                myNewCusCreditNoteM.DocumentLocalItemGrossTotal = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemLocalGrossTotal)
                myNewCusCreditNoteM.DocumentLocalItemGrossTotalWithGST = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemLocalGrossTotalWithGST)
                myNewCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemLocalGrossTotalWithoutGST)
                myNewCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemLocalDiscountAmountWithGST)
                myNewCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = myNewCusCreditNoteDList.Sum(Function(x As AcCusCreditNoteD) x.ItemLocalDiscountAmountWithoutGST)

                myNewCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myNewCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myNewCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myNewCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The e-invoice discount total is the local without-GST discount sum, which equals
                ' the document discount sum at rate 1.
                myNewCusCreditNoteM.EInvoiceTotalDiscountValue = myNewCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                myNewCusCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
                myNewCusCreditNoteM.EInvoiceRoundingAmount = 0
                myNewCusCreditNoteM.EInvoiceTotalTaxAmount = myNewCusCreditNoteM.DocumentItemGSTAmount
                myNewCusCreditNoteM.EInvoiceTotalNetAmount = myNewCusCreditNoteM.DocumentItemTotalPriceWithoutGST
                ' With DocumentDiscountAmount and GST both 0, the totals excluding tax and
                ' including tax, and the payable amount, all come to the line total. The lines
                ' above would give 135.00 for each.
                myNewCusCreditNoteM.EInvoiceTotalExcludingTax = myNewCusCreditNoteM.DocumentItemTotalPriceWithoutGST - myNewCusCreditNoteM.DocumentDiscountAmount
                myNewCusCreditNoteM.EInvoiceTotalIncludingTax = myNewCusCreditNoteM.EInvoiceTotalExcludingTax + myNewCusCreditNoteM.DocumentItemGSTAmount
                myNewCusCreditNoteM.EInvoiceTotalPayableAmount = myNewCusCreditNoteM.DocumentFinalAmount

                ' The outputs are assigned only after the note is complete. On an exception, the
                ' caller's objects are left as they were passed in.
                paramAcCusCreditNoteM = myNewCusCreditNoteM
                paramAcCusCreditNoteD = myNewCusCreditNoteDList
            Next

            MyReturn = True

        Catch ex As Exception
            ' A date or amount that does not convert fails only the note; the caller stops the
            ' run for any other exception.
            FIsInputError = TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            paramError = ex.Message
            MyReturn = False
        End Try

        Return MyReturn

    End Function

    ''' <summary>
    ''' Inserts one note header and its lines in a single transaction, copying each model property
    ''' to the column of the same name. Returns True once committed. Any exception, such as a column
    ''' name the table lacks or a database constraint failure, returns False with the message, and
    ''' DoSyncData then throws it.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramMyAcCusCreditNoteD As List(Of AcCusCreditNoteD), ByRef paramError As String) As Boolean
        Dim myResult As Boolean = False
        Try
            Dim SQL1 As String
            ' WHERE 1 = 2 matches no rows, so Fill returns an empty table that carries the real
            ' column schema. SqlCommandBuilder derives its INSERT from this SELECT.
            SQL1 = "SELECT * FROM AcCusCreditNoteM WHERE 1 = 2"

            Dim SQL2 As String
            SQL2 = "SELECT * FROM AcCusCreditNoteD WHERE 1 = 2"

            ' Fill opens and closes this connection itself; it is opened here for the Updates,
            ' which share one transaction.
            Using MyConnection2 As New SqlClient.SqlConnection(MyBase.myDBConnection.DBConnectionString)
                Dim MyCommand2 As SqlClient.SqlDataAdapter
                MyCommand2 = New SqlClient.SqlDataAdapter(SQL1, MyConnection2)
                ' The builder produces the INSERT for AcCusCreditNoteM. MyDA3 below does the same
                ' for the line table.
                Dim MyDA2 As New SqlClient.SqlCommandBuilder(MyCommand2)

                Dim MyCommand3 As SqlClient.SqlDataAdapter
                MyCommand3 = New SqlClient.SqlDataAdapter(SQL2, MyConnection2)
                Dim MyDA3 As New SqlClient.SqlCommandBuilder(MyCommand3)

                Dim myAcCusCreditNoteM As New DataTable("AcCusCreditNoteM")
                MyCommand2.Fill(myAcCusCreditNoteM)

                Dim myAcCusCreditNoteD As New DataTable("AcCusCreditNoteD")
                MyCommand3.Fill(myAcCusCreditNoteD)

                ' A new row from the filled schema. Every column set below must exist in the
                ' table, or the setter throws and the save fails.
                Dim rowAcCusCreditNoteM As DataRow = myAcCusCreditNoteM.NewRow
                rowAcCusCreditNoteM("AcCusCreditNoteMID") = paramMyAcCusCreditNoteM.AcCusCreditNoteMID
                rowAcCusCreditNoteM("AcCustomerID") = paramMyAcCusCreditNoteM.AcCustomerID
                rowAcCusCreditNoteM("AcLocationID") = paramMyAcCusCreditNoteM.AcLocationID
                rowAcCusCreditNoteM("DocumentDate") = paramMyAcCusCreditNoteM.DocumentDate
                ' A blank term or salesman falls back to CASH or NA. Notes from DoCalculate
                ' already carry those values.
                rowAcCusCreditNoteM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcTermID), "CASH", paramMyAcCusCreditNoteM.AcTermID)
                rowAcCusCreditNoteM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcSalesmanID), "NA", paramMyAcCusCreditNoteM.AcSalesmanID)
                rowAcCusCreditNoteM("DocumentItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentItemGrossTotal
                rowAcCusCreditNoteM("DocumentItemDiscountTotal") = paramMyAcCusCreditNoteM.DocumentItemDiscountTotal
                rowAcCusCreditNoteM("DocumentItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentItemTotalPrice
                rowAcCusCreditNoteM("DocumentDiscountType") = paramMyAcCusCreditNoteM.DocumentDiscountType
                rowAcCusCreditNoteM("DocumentDiscountAmount") = paramMyAcCusCreditNoteM.DocumentDiscountAmount
                rowAcCusCreditNoteM("DocumentNetAmount") = paramMyAcCusCreditNoteM.DocumentNetAmount
                rowAcCusCreditNoteM("DocumentCentBalance") = paramMyAcCusCreditNoteM.DocumentCentBalance
                rowAcCusCreditNoteM("DocumentFinalAmount") = paramMyAcCusCreditNoteM.DocumentFinalAmount
                rowAcCusCreditNoteM("AcCurrencyID") = paramMyAcCusCreditNoteM.AcCurrencyID
                rowAcCusCreditNoteM("CurrencyRate") = paramMyAcCusCreditNoteM.CurrencyRate
                rowAcCusCreditNoteM("DocumentLocalItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentLocalItemTotalPrice
                rowAcCusCreditNoteM("DocumentLocalDiscountAmount") = paramMyAcCusCreditNoteM.DocumentLocalDiscountAmount
                rowAcCusCreditNoteM("DocumentLocalNetAmount") = paramMyAcCusCreditNoteM.DocumentLocalNetAmount
                rowAcCusCreditNoteM("DocumentLocalCentBalance") = paramMyAcCusCreditNoteM.DocumentLocalCentBalance
                rowAcCusCreditNoteM("DocumentLocalFinalAmount") = paramMyAcCusCreditNoteM.DocumentLocalFinalAmount
                rowAcCusCreditNoteM("RefDocumentNo") = paramMyAcCusCreditNoteM.RefDocumentNo
                rowAcCusCreditNoteM("DocumentRemark") = paramMyAcCusCreditNoteM.DocumentRemark
                rowAcCusCreditNoteM("ExtraRemark1") = paramMyAcCusCreditNoteM.ExtraRemark1
                rowAcCusCreditNoteM("ExtraRemark2") = paramMyAcCusCreditNoteM.ExtraRemark2
                rowAcCusCreditNoteM("ExtraRemark3") = paramMyAcCusCreditNoteM.ExtraRemark3
                rowAcCusCreditNoteM("ExtraRemark4") = paramMyAcCusCreditNoteM.ExtraRemark4
                rowAcCusCreditNoteM("DocumentNote") = paramMyAcCusCreditNoteM.DocumentNote
                rowAcCusCreditNoteM("IsCancel") = paramMyAcCusCreditNoteM.IsCancel
                rowAcCusCreditNoteM("DocumentYourReference") = paramMyAcCusCreditNoteM.DocumentYourReference
                rowAcCusCreditNoteM("ShipToRemark") = paramMyAcCusCreditNoteM.ShipToRemark
                rowAcCusCreditNoteM("ShipToShipVia") = paramMyAcCusCreditNoteM.ShipToShipVia
                rowAcCusCreditNoteM("ShipToAddress1") = paramMyAcCusCreditNoteM.ShipToAddress1
                rowAcCusCreditNoteM("ShipToAddress2") = paramMyAcCusCreditNoteM.ShipToAddress2
                rowAcCusCreditNoteM("ShipToAddress3") = paramMyAcCusCreditNoteM.ShipToAddress3
                rowAcCusCreditNoteM("ShipToAddress4") = paramMyAcCusCreditNoteM.ShipToAddress4
                rowAcCusCreditNoteM("ShipToPhone1") = paramMyAcCusCreditNoteM.ShipToPhone1
                rowAcCusCreditNoteM("ShipToPhone2") = paramMyAcCusCreditNoteM.ShipToPhone2
                rowAcCusCreditNoteM("ShipToFax") = paramMyAcCusCreditNoteM.ShipToFax
                rowAcCusCreditNoteM("ShipToContact1") = paramMyAcCusCreditNoteM.ShipToContact1
                rowAcCusCreditNoteM("ShipToContact2") = paramMyAcCusCreditNoteM.ShipToContact2
                rowAcCusCreditNoteM("ShipToAttention") = paramMyAcCusCreditNoteM.ShipToAttention
                rowAcCusCreditNoteM("CreateBy") = paramMyAcCusCreditNoteM.CreateBy
                rowAcCusCreditNoteM("CreateDate") = paramMyAcCusCreditNoteM.CreateDate
                rowAcCusCreditNoteM("EditBy") = paramMyAcCusCreditNoteM.EditBy
                rowAcCusCreditNoteM("EditDate") = paramMyAcCusCreditNoteM.EditDate
                rowAcCusCreditNoteM("Stamp") = paramMyAcCusCreditNoteM.Stamp
                rowAcCusCreditNoteM("AcCountryID") = paramMyAcCusCreditNoteM.AcCountryID
                rowAcCusCreditNoteM("AcCompanyID") = paramMyAcCusCreditNoteM.AcCompanyID
                rowAcCusCreditNoteM("IsEnableGST") = paramMyAcCusCreditNoteM.IsEnableGST
                rowAcCusCreditNoteM("DocumentItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithGST
                rowAcCusCreditNoteM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST
                rowAcCusCreditNoteM("DocumentItemDiscountAmountWithGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithGST
                rowAcCusCreditNoteM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST
                rowAcCusCreditNoteM("DocumentItemTotalPriceWithGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithGST
                rowAcCusCreditNoteM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST
                rowAcCusCreditNoteM("DocumentItemGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemGSTAmount
                rowAcCusCreditNoteM("DocumentItemLocalGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemLocalGSTAmount
                rowAcCusCreditNoteM("DocumentLocalItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotal
                rowAcCusCreditNoteM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST
                rowAcCusCreditNoteM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                rowAcCusCreditNoteM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                rowAcCusCreditNoteM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                rowAcCusCreditNoteM("AccountNoTrade") = paramMyAcCusCreditNoteM.AccountNoTrade
                rowAcCusCreditNoteM("AcAccountDepartmentID") = paramMyAcCusCreditNoteM.AcAccountDepartmentID
                rowAcCusCreditNoteM("AcAccountJobID") = paramMyAcCusCreditNoteM.AcAccountJobID
                rowAcCusCreditNoteM("AccountNoDiscount") = paramMyAcCusCreditNoteM.AccountNoDiscount
                rowAcCusCreditNoteM("AccountNoTax") = paramMyAcCusCreditNoteM.AccountNoTax
                rowAcCusCreditNoteM("IsRoundCent") = paramMyAcCusCreditNoteM.IsRoundCent
                rowAcCusCreditNoteM("ExportDeclarationNumber") = paramMyAcCusCreditNoteM.ExportDeclarationNumber
                rowAcCusCreditNoteM("IsEnableSVT") = paramMyAcCusCreditNoteM.IsEnableSVT
                rowAcCusCreditNoteM("IsEnableSLT") = paramMyAcCusCreditNoteM.IsEnableSLT
                rowAcCusCreditNoteM("SSTExemptionCertNumber") = paramMyAcCusCreditNoteM.SSTExemptionCertNumber
                rowAcCusCreditNoteM("AcShippingMethodID") = paramMyAcCusCreditNoteM.AcShippingMethodID
                rowAcCusCreditNoteM("IsEnableEInvoiceMYS") = paramMyAcCusCreditNoteM.IsEnableEInvoiceMYS
                rowAcCusCreditNoteM("AcEInvoiceDocumentFlowID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentFlowID
                rowAcCusCreditNoteM("AcEInvoiceDocumentStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentStatusID
                rowAcCusCreditNoteM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID
                ' Optional dates that are Nothing are written as DBNull.Value, so the column gets
                ' NULL. The same pattern repeats for every nullable date below.
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    rowAcCusCreditNoteM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    rowAcCusCreditNoteM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    rowAcCusCreditNoteM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceEligibleCancelDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo
                End If
                rowAcCusCreditNoteM("IsConsolidatedEInvoice") = paramMyAcCusCreditNoteM.IsConsolidatedEInvoice
                rowAcCusCreditNoteM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated
                rowAcCusCreditNoteM("EInvoiceRegName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegName_Supplier
                rowAcCusCreditNoteM("EInvoiceRegName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegName_Buyer
                rowAcCusCreditNoteM("EInvoiceRegTIN_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Supplier
                rowAcCusCreditNoteM("EInvoiceRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Supplier
                rowAcCusCreditNoteM("EInvoiceSupplierIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceSupplierIsMalaysian
                rowAcCusCreditNoteM("EInvoiceSupplierRegType") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegType
                rowAcCusCreditNoteM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                rowAcCusCreditNoteM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                rowAcCusCreditNoteM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN
                rowAcCusCreditNoteM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                rowAcCusCreditNoteM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier
                rowAcCusCreditNoteM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                rowAcCusCreditNoteM("EInvoiceRegEmail_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Supplier
                rowAcCusCreditNoteM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                rowAcCusCreditNoteM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                rowAcCusCreditNoteM("EInvoiceRegTIN_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Buyer
                rowAcCusCreditNoteM("EInvoiceRegNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Buyer
                rowAcCusCreditNoteM("EInvoiceBuyerIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceBuyerIsMalaysian
                rowAcCusCreditNoteM("EInvoiceBuyerRegType") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegType
                rowAcCusCreditNoteM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                rowAcCusCreditNoteM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                rowAcCusCreditNoteM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN
                rowAcCusCreditNoteM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY
                rowAcCusCreditNoteM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer
                rowAcCusCreditNoteM("EInvoiceRegEmail_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Buyer
                rowAcCusCreditNoteM("EInvoiceAddressLine0_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Supplier
                rowAcCusCreditNoteM("EInvoiceAddressLine1_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Supplier
                rowAcCusCreditNoteM("EInvoiceAddressLine2_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Supplier
                rowAcCusCreditNoteM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier
                rowAcCusCreditNoteM("EInvoiceAddressCityName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Supplier
                rowAcCusCreditNoteM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier
                rowAcCusCreditNoteM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier
                rowAcCusCreditNoteM("EInvoiceAddressLine0_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Buyer
                rowAcCusCreditNoteM("EInvoiceAddressLine1_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Buyer
                rowAcCusCreditNoteM("EInvoiceAddressLine2_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Buyer
                rowAcCusCreditNoteM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Buyer
                rowAcCusCreditNoteM("EInvoiceAddressCityName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Buyer
                rowAcCusCreditNoteM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Buyer
                rowAcCusCreditNoteM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Buyer
                rowAcCusCreditNoteM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier
                rowAcCusCreditNoteM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Buyer
                rowAcCusCreditNoteM("EInvoiceVersion") = paramMyAcCusCreditNoteM.EInvoiceVersion
                rowAcCusCreditNoteM("AcEInvoiceDocumentTypeID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentTypeID
                rowAcCusCreditNoteM("EInvoiceDocumentNumber") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber
                rowAcCusCreditNoteM("EInvoiceValidationUUID_Original") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID_Original
                rowAcCusCreditNoteM("EInvoiceCancelReason") = paramMyAcCusCreditNoteM.EInvoiceCancelReason
                rowAcCusCreditNoteM("EInvoiceDate") = paramMyAcCusCreditNoteM.EInvoiceDate
                rowAcCusCreditNoteM("EInvoiceDateTime") = paramMyAcCusCreditNoteM.EInvoiceDateTime
                rowAcCusCreditNoteM("EInvoiceIssuerDigitalSignature") = paramMyAcCusCreditNoteM.EInvoiceIssuerDigitalSignature
                rowAcCusCreditNoteM("AcEInvoiceCurrencyID") = paramMyAcCusCreditNoteM.AcEInvoiceCurrencyID
                rowAcCusCreditNoteM("EInvoiceCurrencyRate") = paramMyAcCusCreditNoteM.EInvoiceCurrencyRate
                rowAcCusCreditNoteM("AcEInvoiceBillingFrequencyID") = paramMyAcCusCreditNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceBillingPeriodStartDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceBillingPeriodEndDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate
                End If
                rowAcCusCreditNoteM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                rowAcCusCreditNoteM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                rowAcCusCreditNoteM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                rowAcCusCreditNoteM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                rowAcCusCreditNoteM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                rowAcCusCreditNoteM("EInvoiceTotalExcludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalExcludingTax
                rowAcCusCreditNoteM("EInvoiceTotalIncludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalIncludingTax
                rowAcCusCreditNoteM("EInvoiceTotalNetAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalNetAmount
                rowAcCusCreditNoteM("EInvoiceTotalDiscountValue") = paramMyAcCusCreditNoteM.EInvoiceTotalDiscountValue
                rowAcCusCreditNoteM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount
                rowAcCusCreditNoteM("EInvoiceTotalTaxAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalTaxAmount
                rowAcCusCreditNoteM("EInvoiceTotalPayableAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalPayableAmount
                rowAcCusCreditNoteM("EInvoiceRoundingAmount") = paramMyAcCusCreditNoteM.EInvoiceRoundingAmount
                rowAcCusCreditNoteM("AcEInvoicePaymentModeID") = paramMyAcCusCreditNoteM.AcEInvoicePaymentModeID
                rowAcCusCreditNoteM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber
                rowAcCusCreditNoteM("EInvoicePaymentTerms") = paramMyAcCusCreditNoteM.EInvoicePaymentTerms
                rowAcCusCreditNoteM("EInvoicePrePaymentAmount") = paramMyAcCusCreditNoteM.EInvoicePrePaymentAmount
                If paramMyAcCusCreditNoteM.EInvoicePrePaymentDate Is Nothing Then
                    rowAcCusCreditNoteM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoicePrePaymentDate") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    rowAcCusCreditNoteM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoicePrePaymentDateTime") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime
                End If
                rowAcCusCreditNoteM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber
                rowAcCusCreditNoteM("EInvoiceBillReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceBillReferenceNumber
                rowAcCusCreditNoteM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable
                rowAcCusCreditNoteM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping
                rowAcCusCreditNoteM("EInvoiceShippingRecipientName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientName
                rowAcCusCreditNoteM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0
                rowAcCusCreditNoteM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1
                rowAcCusCreditNoteM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2
                rowAcCusCreditNoteM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                rowAcCusCreditNoteM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName
                rowAcCusCreditNoteM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                rowAcCusCreditNoteM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                rowAcCusCreditNoteM("EInvoiceShippingRecipientTIN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientTIN
                rowAcCusCreditNoteM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber
                rowAcCusCreditNoteM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                rowAcCusCreditNoteM("EInvoiceShippingRecipientRegType") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegType
                rowAcCusCreditNoteM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                rowAcCusCreditNoteM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                rowAcCusCreditNoteM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                rowAcCusCreditNoteM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                rowAcCusCreditNoteM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber
                rowAcCusCreditNoteM("EInvoiceIncoterms") = paramMyAcCusCreditNoteM.EInvoiceIncoterms
                rowAcCusCreditNoteM("EInvoiceFreeTradeAgreement") = paramMyAcCusCreditNoteM.EInvoiceFreeTradeAgreement
                rowAcCusCreditNoteM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                rowAcCusCreditNoteM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                rowAcCusCreditNoteM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount
                rowAcCusCreditNoteM("EInvoiceAdditionalFeeAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalFeeAmount
                rowAcCusCreditNoteM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled
                rowAcCusCreditNoteM("EInvoiceOtherChargesAmount") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesAmount
                rowAcCusCreditNoteM("EInvoiceOtherChargesReason") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesReason
                rowAcCusCreditNoteM("EInvoiceSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionUUID
                rowAcCusCreditNoteM("EInvoiceValidationUUID") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID
                If paramMyAcCusCreditNoteM.EInvoiceValidationDateTime Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceValidationDateTime") = paramMyAcCusCreditNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusCreditNoteM.EInvoiceValidationDate Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceValidationDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceValidationDate") = paramMyAcCusCreditNoteM.EInvoiceValidationDate
                End If
                rowAcCusCreditNoteM("EInvoiceValidationLink") = paramMyAcCusCreditNoteM.EInvoiceValidationLink
                rowAcCusCreditNoteM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID
                rowAcCusCreditNoteM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                rowAcCusCreditNoteM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                rowAcCusCreditNoteM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                rowAcCusCreditNoteM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                rowAcCusCreditNoteM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                rowAcCusCreditNoteM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate
                End If
                rowAcCusCreditNoteM("EInvoiceSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBy
                rowAcCusCreditNoteM("EInvoiceSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate
                End If
                rowAcCusCreditNoteM("EInvoiceSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBy
                rowAcCusCreditNoteM("EInvoiceSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBody
                rowAcCusCreditNoteM("EInvoiceSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseIsError
                rowAcCusCreditNoteM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                rowAcCusCreditNoteM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode
                rowAcCusCreditNoteM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                rowAcCusCreditNoteM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                rowAcCusCreditNoteM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate
                End If
                rowAcCusCreditNoteM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy
                rowAcCusCreditNoteM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate
                End If
                rowAcCusCreditNoteM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy
                rowAcCusCreditNoteM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody
                rowAcCusCreditNoteM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError
                rowAcCusCreditNoteM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                rowAcCusCreditNoteM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                rowAcCusCreditNoteM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                rowAcCusCreditNoteM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                rowAcCusCreditNoteM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                rowAcCusCreditNoteM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceCancelRequestDate") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate
                End If
                rowAcCusCreditNoteM("EInvoiceCancelRequestBy") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBy
                rowAcCusCreditNoteM("EInvoiceCancelRequestBody") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceCancelResponseDate") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate
                End If
                rowAcCusCreditNoteM("EInvoiceCancelResponseBy") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBy
                rowAcCusCreditNoteM("EInvoiceCancelResponseBody") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBody
                rowAcCusCreditNoteM("EInvoiceCancelResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseIsError
                rowAcCusCreditNoteM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                rowAcCusCreditNoteM("EInvoiceCancelResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorCode
                rowAcCusCreditNoteM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage
                rowAcCusCreditNoteM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget
                rowAcCusCreditNoteM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails
                rowAcCusCreditNoteM("EInvoiceProcessStamp") = paramMyAcCusCreditNoteM.EInvoiceProcessStamp
                rowAcCusCreditNoteM("EInvoiceProcessName") = paramMyAcCusCreditNoteM.EInvoiceProcessName
                rowAcCusCreditNoteM("EInvoiceProcessBy") = paramMyAcCusCreditNoteM.EInvoiceProcessBy
                If paramMyAcCusCreditNoteM.EInvoiceProcessStartDate Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceProcessStartDate") = paramMyAcCusCreditNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceProcessEndDate Is Nothing Then
                    rowAcCusCreditNoteM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    rowAcCusCreditNoteM("EInvoiceProcessEndDate") = paramMyAcCusCreditNoteM.EInvoiceProcessEndDate
                End If
                rowAcCusCreditNoteM("EInvoiceProcessLog") = paramMyAcCusCreditNoteM.EInvoiceProcessLog
                rowAcCusCreditNoteM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl
                rowAcCusCreditNoteM("EInvoiceMatchType") = paramMyAcCusCreditNoteM.EInvoiceMatchType
                rowAcCusCreditNoteM("EInvoiceMatchDocumentNo") = paramMyAcCusCreditNoteM.EInvoiceMatchDocumentNo
                rowAcCusCreditNoteM("EInvoiceMatchReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceMatchReferenceNumber
                ' Update inserts rows in the Added state, and this table holds just this one
                ' header row.
                myAcCusCreditNoteM.Rows.Add(rowAcCusCreditNoteM)

                ' Each model line becomes one Added row. String fields that are Nothing are stored
                ' as DBNull.Value.
                For Each myCusCreditNoteD As AcCusCreditNoteD In paramMyAcCusCreditNoteD
                    Dim newDetailRow As DataRow = myAcCusCreditNoteD.NewRow
                    newDetailRow("AcCusCreditNoteDID") = myCusCreditNoteD.AcCusCreditNoteDID
                    newDetailRow("AcCusCreditNoteMID") = myCusCreditNoteD.AcCusCreditNoteMID
                    newDetailRow("ItemNo") = myCusCreditNoteD.ItemNo
                    newDetailRow("ItemDisplaySeq") = myCusCreditNoteD.ItemDisplaySeq
                    newDetailRow("AcCompanyID") = myCusCreditNoteD.AcCompanyID
                    newDetailRow("AcStockID") = myCusCreditNoteD.AcStockID
                    newDetailRow("AcStockUOMID") = myCusCreditNoteD.AcStockUOMID
                    newDetailRow("ItemUnitPrice") = myCusCreditNoteD.ItemUnitPrice
                    newDetailRow("ItemQuantity") = myCusCreditNoteD.ItemQuantity
                    newDetailRow("ItemGrossTotal") = myCusCreditNoteD.ItemGrossTotal
                    newDetailRow("ItemDiscountType") = If(myCusCreditNoteD.ItemDiscountType Is Nothing, DBNull.Value, myCusCreditNoteD.ItemDiscountType)
                    newDetailRow("ItemDiscountAmount") = myCusCreditNoteD.ItemDiscountAmount
                    newDetailRow("ItemTotalPrice") = myCusCreditNoteD.ItemTotalPrice
                    newDetailRow("ItemCurrencyRate") = myCusCreditNoteD.ItemCurrencyRate
                    newDetailRow("ItemLocalGrossTotal") = myCusCreditNoteD.ItemLocalGrossTotal
                    newDetailRow("ItemLocalDiscountAmount") = myCusCreditNoteD.ItemLocalDiscountAmount
                    newDetailRow("ItemLocalTotalPrice") = myCusCreditNoteD.ItemLocalTotalPrice
                    newDetailRow("ItemRemark1") = If(myCusCreditNoteD.ItemRemark1 Is Nothing, DBNull.Value, myCusCreditNoteD.ItemRemark1)
                    newDetailRow("ItemRemark2") = If(myCusCreditNoteD.ItemRemark2 Is Nothing, DBNull.Value, myCusCreditNoteD.ItemRemark2)
                    newDetailRow("MatchIsActive") = myCusCreditNoteD.MatchIsActive
                    newDetailRow("MatchType") = If(myCusCreditNoteD.MatchType Is Nothing, DBNull.Value, myCusCreditNoteD.MatchType)
                    newDetailRow("MatchDocumentNo") = If(myCusCreditNoteD.MatchDocumentNo Is Nothing, DBNull.Value, myCusCreditNoteD.MatchDocumentNo)
                    newDetailRow("MatchItemNo") = myCusCreditNoteD.MatchItemNo
                    newDetailRow("CreateBy") = If(myCusCreditNoteD.CreateBy Is Nothing, DBNull.Value, myCusCreditNoteD.CreateBy)
                    newDetailRow("CreateDate") = If(myCusCreditNoteD.CreateDate Is Nothing, DBNull.Value, myCusCreditNoteD.CreateDate)
                    newDetailRow("EditBy") = If(myCusCreditNoteD.EditBy Is Nothing, DBNull.Value, myCusCreditNoteD.EditBy)
                    newDetailRow("EditDate") = If(myCusCreditNoteD.EditDate Is Nothing, DBNull.Value, myCusCreditNoteD.EditDate)
                    newDetailRow("Stamp") = myCusCreditNoteD.Stamp
                    newDetailRow("AcTaxID") = If(myCusCreditNoteD.AcTaxID Is Nothing, DBNull.Value, myCusCreditNoteD.AcTaxID)
                    newDetailRow("ItemIsGSTInclusive") = myCusCreditNoteD.ItemIsGSTInclusive
                    newDetailRow("ItemIsCapitalGoods") = myCusCreditNoteD.ItemIsCapitalGoods
                    newDetailRow("ItemGSTPercent") = myCusCreditNoteD.ItemGSTPercent
                    newDetailRow("ItemUnitPriceInput") = myCusCreditNoteD.ItemUnitPriceInput
                    newDetailRow("ItemUnitPriceWithGST") = myCusCreditNoteD.ItemUnitPriceWithGST
                    newDetailRow("ItemUnitPriceWithoutGST") = myCusCreditNoteD.ItemUnitPriceWithoutGST
                    newDetailRow("ItemGrossTotalWithGST") = myCusCreditNoteD.ItemGrossTotalWithGST
                    newDetailRow("ItemGrossTotalWithoutGST") = myCusCreditNoteD.ItemGrossTotalWithoutGST
                    newDetailRow("ItemDiscountAmountWithGST") = myCusCreditNoteD.ItemDiscountAmountWithGST
                    newDetailRow("ItemDiscountAmountWithoutGST") = myCusCreditNoteD.ItemDiscountAmountWithoutGST
                    newDetailRow("ItemTotalPriceWithGST") = myCusCreditNoteD.ItemTotalPriceWithGST
                    newDetailRow("ItemTotalPriceWithoutGST") = myCusCreditNoteD.ItemTotalPriceWithoutGST
                    newDetailRow("ItemGSTAmount") = myCusCreditNoteD.ItemGSTAmount
                    newDetailRow("ItemLocalGSTAmount") = myCusCreditNoteD.ItemLocalGSTAmount
                    newDetailRow("ItemLocalGrossTotalWithGST") = myCusCreditNoteD.ItemLocalGrossTotalWithGST
                    newDetailRow("ItemLocalGrossTotalWithoutGST") = myCusCreditNoteD.ItemLocalGrossTotalWithoutGST
                    newDetailRow("ItemLocalDiscountAmountWithGST") = myCusCreditNoteD.ItemLocalDiscountAmountWithGST
                    newDetailRow("ItemLocalDiscountAmountWithoutGST") = myCusCreditNoteD.ItemLocalDiscountAmountWithoutGST
                    newDetailRow("ItemLocalTotalPriceWithGST") = myCusCreditNoteD.ItemLocalTotalPriceWithGST
                    newDetailRow("ItemLocalTotalPriceWithoutGST") = myCusCreditNoteD.ItemLocalTotalPriceWithoutGST
                    newDetailRow("AccountNoItem") = myCusCreditNoteD.AccountNoItem
                    newDetailRow("AccountNoGST") = myCusCreditNoteD.AccountNoGST
                    newDetailRow("AcAccountDepartmentID") = myCusCreditNoteD.AcAccountDepartmentID
                    newDetailRow("AcAccountJobID") = myCusCreditNoteD.AcAccountJobID
                    newDetailRow("AcTariffID") = If(myCusCreditNoteD.AcTariffID Is Nothing, DBNull.Value, myCusCreditNoteD.AcTariffID)
                    newDetailRow("StockBarcode") = If(myCusCreditNoteD.StockBarcode Is Nothing, DBNull.Value, myCusCreditNoteD.StockBarcode)
                    newDetailRow("ItemRemark3") = If(myCusCreditNoteD.ItemRemark3 Is Nothing, DBNull.Value, myCusCreditNoteD.ItemRemark3)
                    newDetailRow("AcEInvoiceItemClassificationID") = If(myCusCreditNoteD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myCusCreditNoteD.AcEInvoiceItemClassificationID)
                    newDetailRow("EInvoiceItemDescription") = myCusCreditNoteD.EInvoiceItemDescription
                    newDetailRow("EInvoiceItemUnitPrice") = myCusCreditNoteD.EInvoiceItemUnitPrice
                    newDetailRow("AcEInvoiceItemTaxTypeID") = myCusCreditNoteD.AcEInvoiceItemTaxTypeID
                    newDetailRow("EInvoiceItemTaxRate") = myCusCreditNoteD.EInvoiceItemTaxRate
                    newDetailRow("EInvoiceItemTaxAmount") = myCusCreditNoteD.EInvoiceItemTaxAmount
                    newDetailRow("EInvoiceItemTaxExemptionDetails") = If(myCusCreditNoteD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myCusCreditNoteD.EInvoiceItemTaxExemptionDetails)
                    newDetailRow("EInvoiceItemAmountExemptedFromTax") = myCusCreditNoteD.EInvoiceItemAmountExemptedFromTax
                    newDetailRow("EInvoiceItemSubTotal") = myCusCreditNoteD.EInvoiceItemSubTotal
                    newDetailRow("EInvoiceItemTotalExcludingTax") = myCusCreditNoteD.EInvoiceItemTotalExcludingTax
                    newDetailRow("EInvoiceItemQuantity") = myCusCreditNoteD.EInvoiceItemQuantity
                    newDetailRow("EInvoiceItemMeasurement") = If(myCusCreditNoteD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myCusCreditNoteD.EInvoiceItemMeasurement)
                    newDetailRow("EInvoiceItemDiscountRate") = myCusCreditNoteD.EInvoiceItemDiscountRate
                    newDetailRow("EInvoiceItemDiscountAmount") = myCusCreditNoteD.EInvoiceItemDiscountAmount
                    newDetailRow("EInvoiceItemFeeChargeRate") = myCusCreditNoteD.EInvoiceItemFeeChargeRate
                    newDetailRow("EInvoiceItemFeeChargeAmount") = myCusCreditNoteD.EInvoiceItemFeeChargeAmount
                    newDetailRow("EInvoiceItemProductTariffCode") = If(myCusCreditNoteD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myCusCreditNoteD.EInvoiceItemProductTariffCode)
                    newDetailRow("AcEInvoiceItemOriginCountryID") = If(myCusCreditNoteD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myCusCreditNoteD.AcEInvoiceItemOriginCountryID)
                    myAcCusCreditNoteD.Rows.Add(newDetailRow)
                Next

                ' The header goes first, then the details, in one enclosing transaction, so if the
                ' detail insert fails, the header row is not stored either.
                MyCommand2.InsertCommand = MyDA2.GetInsertCommand()
                ' The commands are taken from the builders so their Transaction can be set.
                ' SqlClient refuses to run a command on a connection with a pending local
                ' transaction unless the command is enlisted in it.
                MyCommand3.InsertCommand = MyDA3.GetInsertCommand()
                ' Opened explicitly so both Updates run on one open connection inside one
                ' transaction. Update leaves an already open connection open.
                MyConnection2.Open()
                Using myTrans As SqlClient.SqlTransaction = MyConnection2.BeginTransaction()
                    MyCommand2.InsertCommand.Transaction = myTrans
                    MyCommand3.InsertCommand.Transaction = myTrans
                    MyCommand2.Update(myAcCusCreditNoteM)
                    MyCommand3.Update(myAcCusCreditNoteD)
                    ' If either Update throws, Commit is skipped, and disposing the uncommitted
                    ' transaction rolls it back.
                    myTrans.Commit()
                End Using

            End Using


            myResult = True
        Catch ex As Exception
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Posts a saved note by running pfPostCusCreditNoteEInvoice with its AcCusCreditNoteMID on a
    ''' fresh connection. Returns True when the call completes. Any SQL error or timeout returns
    ''' False with the message, which DoSyncData rethrows. What posting changes is decided inside
    ''' the procedure.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramError As String) As Boolean
        Dim myResult As Boolean = False

        Try
            Using DbCon As New SqlClient.SqlConnection(MyBase.myDBConnection.DBConnectionString)


                DbCon.Open()

                ' Create a command object with a stored procedure and parameters
                Dim command As New SqlClient.SqlCommand("EXEC pfPostCusCreditNoteEInvoice @AcCusCreditNoteMID", DbCon)
                ' The EXEC text names the procedure and passes the parameter positionally, so
                ' CommandType stays Text.
                command.CommandType = CommandType.Text
                command.CommandTimeout = 600 ' 600 = 10 minutes

                ' Add parameters to the command object
                command.Parameters.AddWithValue("AcCusCreditNoteMID", paramMyAcCusCreditNoteM.AcCusCreditNoteMID)

                ' Execute the command and get the result
                command.ExecuteNonQuery()

                ' Close the connection object

                DbCon.Close()

            End Using

            myResult = True
        Catch ex As Exception
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Names are appended to whatever the list already holds, and nothing here clears it, so each
    ''' DoSyncData call adds all sixteen again. colNameBranch_ID is set back to "Branch ID" first.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()

        ' Restores the default before the name is added, so the list asks for "Branch ID" even
        ' after a previous file switched the field to "Branch Code".
        colNameBranch_ID = "Branch ID"
        With FExpectedColumnList
            ' These are the headers the row-reading code in DoSyncData and DoCalculate relies on
            ' once a file passes validation.
            .Add(colNameBranch_ID)
            .Add(colNameInvoice_Date)
            .Add(colNameInvoice_Number)
            .Add(colNameInvoice_Customer_ID)
            .Add(colNameInvoice_Amount)
            .Add(colNameInvoice_Discount)
            .Add(colNameInvoice_Amount_after_Discount)
            .Add(colNameInvoice_Round_Cent)
            .Add(colNameInvoice_Amount_After_Round_Cent)
            .Add(colNameItem_ARMS_Code)
            .Add(colNameItem_MCode)
            .Add(colNameItem_Description)
            .Add(colNameItem_Quantity)
            .Add(colNameSales_Item_Price)
            .Add(colNameSales_Item_Discount)
            .Add(colNameSales_Item_Total)
        End With

    End Sub

    ''' <summary>
    ''' Checks that Tables(0) of the DataSet has each header in FExpectedColumnList, adding each
    ''' missing one to paramColumnsNotFound. Returns True only when none is missing. An exception,
    ''' for example from a DataSet with no tables, returns False and may leave the list empty. It
    ''' also decides which branch header colNameBranch_ID names for the current file.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim myResult As Boolean = False

        Try

            Dim iError As Integer = 0
            ' Each file starts from the default branch column name.
            colNameBranch_ID = "Branch ID"

            For Each s As String In FExpectedColumnList

                Dim i As Integer
                ' IndexOf returns -1 for a header the table does not have. A file whose header row
                ' lacks Item MCode adds Item MCode to the list.
                i = dsExcelImported.Tables(0).Columns.IndexOf(s)

                If i < 0 Then
                    ' When "Branch ID" is missing, colNameBranch_ID is switched to "Branch Code"
                    ' before that column is even looked for, until the next file is checked. Every
                    ' read of colNameBranch_ID for this file then uses "Branch Code". That covers
                    ' the branch check, the header table and DoCalculate.
                    If s = "Branch ID" Then
                        colNameBranch_ID = "Branch Code"
                        ' When "Branch Code" is present, the branch requirement is met and nothing
                        ' is reported. With neither column, "Branch ID" is reported.
                        If dsExcelImported.Tables(0).Columns.IndexOf(colNameBranch_ID) <> -1 Then
                            Continue For
                        End If
                    End If
                    iError += 1
                    paramColumnsNotFound.Add(s)
                End If
            Next

            If iError = 0 Then
                myResult = True
            Else
                myResult = False
            End If

        Catch ex As Exception
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Looks up PaymentType for one payment code on its own connection. No matching row gives an
    ''' empty result, and several rows give the last row's value. Any error gives an empty result as
    ''' well, including a DBNull PaymentType that cannot become a String.
    ''' </summary>
    Private Function GetPaymentType(ByVal paramAcPaymentCode As String, ByVal paramAcDbConnection As AcDBConnection) As String

        Dim myReturnValue As String = String.Empty
        Using myNewConnection As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                myNewConnection.Open()

                Dim myCommand As New SymeTra("SELECT PaymentType FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                ' The code is passed as a parameter of the SymeTra command, not pasted into the
                ' SQL text.
                myCommand.SetParameter("AcPaymentCode", paramAcPaymentCode, True)

                Dim myDataTable As DataTable = myCommand.ExecuteDataTable(myNewConnection)

                For Each myDataRow As DataRow In myDataTable.Rows
                    myReturnValue = myDataRow("PaymentType")
                Next

                myNewConnection.Close()

            Catch ex As Exception
                myReturnValue = String.Empty
            End Try
        End Using

        Return myReturnValue
    End Function

    ''' <summary>
    ''' Loads one AcPayment by code. No row returns a new AcPayment whose fields were never filled,
    ''' while an error returns Nothing, so a caller must handle both. Each column is read with
    ''' ToString, so NULL columns come back empty.
    ''' </summary>
    Private Function GetAcPayment(ByVal paramAcPaymentCode As String, ByVal paramAcDbConnection As AcDBConnection) As AcPayment

        Dim myReturnValue As New AcPayment
        Using myNewConnection As New SqlClient.SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                myNewConnection.Open()

                Dim myCommand As New SymeTra("SELECT AcPaymentCode, AcPaymentDesc, PaymentType, IsExcludeEInvoiceAmount FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                myCommand.SetParameter("AcPaymentCode", paramAcPaymentCode, True)

                Dim myDataTable As DataTable = myCommand.ExecuteDataTable(myNewConnection)

                For Each myDataRow As DataRow In myDataTable.Rows
                    myReturnValue.AcPaymentCode = myDataRow("AcPaymentCode").ToString
                    myReturnValue.AcPaymentDesc = myDataRow("AcPaymentDesc").ToString
                    myReturnValue.PaymentType = myDataRow("PaymentType").ToString
                    myReturnValue.IsExcludeEInvoiceAmount = myDataRow("IsExcludeEInvoiceAmount").ToString
                Next

                myNewConnection.Close()

            Catch ex As Exception
                myReturnValue = Nothing
            End Try
        End Using

        Return myReturnValue
    End Function
End Class
