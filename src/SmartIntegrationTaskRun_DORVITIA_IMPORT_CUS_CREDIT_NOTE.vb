Imports System.Data.SqlClient
Imports System.Text
Imports System.IO
Imports ValbeRo.EldeNix.DynaMod.Models

''' <summary>
''' Reads credit-note rows from spreadsheet files in the task's import folder and turns each new
''' document number into one saved and posted AcCusCreditNoteM with its AcCusCreditNoteD lines.
''' DoSyncData runs the whole pass and moves the files. For each document it calls DoCalculate, then
''' DoSaveToDatabase, then DoPostingTransaction, and the run stops when one of them fails for any
''' reason other than a date or amount that does not convert. Header names come from
''' DoInit_ExpectedColumnList, and IsValidExcelColumns checks them before any row is read. The class
''' fields hold per-run state that DoSyncData and DoCalculate share.
''' </summary>
Public Class SmartIntegrationTaskRun_DORVITIA_IMPORT_CUS_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase
    ''' <summary>
    ''' Passes the trigger method straight to the base implementation and adds nothing before or
    ''' after it, so nothing in this class behaves differently for different trigger methods.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' MyBase.New runs first and AcIntegrationTaskMID is assigned after it. Once construction ends,
    ''' the instance therefore holds the enum value for this import task, whatever the base
    ''' constructor set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.DORVITIA_IMPORT_CUS_CREDIT_NOTE
    End Sub

    ''' <summary>
    ''' Replaced with a new connection at the start of each run.
    ''' </summary>
    Private myConnection As New SqlConnection

    ''' <summary>
    ''' Header names the sheet must contain. DoInit_ExpectedColumnList fills the list at the start
    ''' of each DoSyncData run, and IsValidExcelColumns reads it and reports missing names in the
    ''' order they were added.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Set by DoCalculate when a date or amount of the document does not convert.
    ''' </summary>
    Private isHasError As Boolean = False

    ''' <summary>
    ''' Runs one import pass over every file that matches the pattern. For each file the order is
    ''' fixed: import and trim, header check, location check, customer check, adding salesmen and
    ''' terms, then for each document the existence check, the one-date check, calculate, save and
    ''' post. A file goes to Error when its headers fail and stays in the import folder when a
    ''' location or customer is missing. Otherwise it is copied to Processed and then deleted,
    ''' unless a document was skipped. The final status comes from print_error, or from the outer
    ''' Catch when an exception escapes.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' Base processing runs before any folder is scanned. ImportPath, FileFormatFileName,
        ' myDBConnection and AcCompanyID are read from inherited members only after this call.
        MyBase.DoSyncData()
        Dim myLogDateTimeFormat = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim myCount As Integer = 0

        Dim show_error As String = String.Empty

        ' This must run before IsValidExcelColumns. With an empty list, every file would pass the
        ' column check.
        DoInit_ExpectedColumnList()

        ' The field is replaced on every run and is used later by DoCalculate to load AcCustomer.
        ' It must therefore be set before any document is calculated.
        Me.myConnection = New SqlConnection(Me.myDBConnection.DBConnectionString())

        ' Company settings and the e-invoice client are created once per run and shared by every
        ' document in every file.
        Dim myCompanySetting As New SmartCompanySystemSetting(Me.AcCompanyID, Me.myConnection)
        ' The company settings and this client are both built before the Try below. An exception
        ' from either constructor is therefore not caught by that Try, and no file is touched.
        ' DoCalculate later reads supplier details and accounts from the settings object for every
        ' note.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)

        ' One Try covers the whole file loop. Besides calculate, save and post failures, it also
        ' catches Directory.GetFiles throwing when the import folder is missing. That ends the run
        ' as Failed, with the exception message in SyncErrorLog.
        Try
            ' Several paths below set print_error and nothing inside the loop clears it. One
            ' problem in any file therefore makes the run end as Failed, even if every later file
            ' succeeds.
            Dim print_error = False
            ' Reused as the loop variable of both the location loop and the customer loop below.
            Dim myDR As DataRow
            ' Reused as the loop variable over the single header row of each document.
            Dim myDR1 As DataRow
            Dim myProcess As New SmartIntegrationManager(Me.myDBConnection.DBConnectionString)
            Dim myProcessCount As Integer = 0
            ' The 1-based position of the current file, used only in the progress label.
            ' myProcessCount is the total shown after the slash.
            Dim myFileCount As Integer = 0

            Dim myLibExcel As SmartExcelLib

            ' ImportPath is the folder that is scanned. FileFormatFileName is the search pattern
            ' passed to Directory.GetFiles; a pattern such as *.xlsx would match every file with
            ' that extension directly in the folder.
            Dim myImportToPath = Me.ImportPath
            Dim myFilter As String = Me.FileFormatFileName

            ' Error and Processed are subfolders of the import folder. The scan below uses
            ' TopDirectoryOnly, so files already moved into either subfolder are not read again by
            ' later runs.
            Dim myErrorPath As String = Path.Combine(myImportToPath, "Error")
            Dim myProcessedPath As String = Path.Combine(myImportToPath, "Processed")

            'Get file from directory using FileFormatFileName
            Dim arrFiles As String() = Directory.GetFiles(myImportToPath, myFilter, SearchOption.TopDirectoryOnly)

            ' Sort files in ascending order
            Array.Sort(arrFiles)

            ' The bar's maximum is the number of files, and it moves one step per file, not per
            ' document. With zero files the loop does not run, print_error stays False, and the
            ' run ends as Success.
            myProcessCount = arrFiles.Length
            Me.pbarMaster.Properties.Maximum = myProcessCount
            Me.pbarMaster.Position = 0

            ' Files are handled one after another in sorted order. Each Continue For in this loop
            ' jumps to the next file and skips the move to Processed at the end. Where a rejected
            ' file ends up therefore depends on which check rejected it.
            For Each myFile As String In arrFiles
                ' Status is reset at the start of each file. Otherwise a Failed status from the
                ' previous file's location or customer check would make this file skip at the
                ' first status test.
                Me.SyncStatus = SyncStatusEnum.Success
                ' Starts False for every file. Only the duplicate-date path and the convert-error
                ' path set it. It alone decides whether the source file is deleted after the copy
                ' to Processed.
                Dim isSkipFile As Boolean = False
                myFileCount += 1
                myCount += 1

                ' The label shows the full path and both counters formatted with n0, for example
                ' "Processing file: <path> [3/12 files]". The same text is written to the log.
                Me.lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", myFile, myFileCount.ToString("n0"), myProcessCount.ToString("n0"))
                Me.DoAddLog(Me.lblProgress.Text)
                ' The position advances before the file is read, so the bar already counts a file
                ' while it is being processed.
                Me.pbarMaster.Position += 1
                ' Lets the form repaint the label and progress bar while this loop holds the
                ' thread.
                Application.DoEvents()

                ' A new builder for each file keeps one file's missing-column message out of the
                ' next file's log entry. It is used only when the header check fails.
                Dim myCreditNoteMErrorLog As New StringBuilder

                ' ************
                ' Importing
                ' ************
                myLibExcel = New SmartExcelLib
                ' The parsed sheet is read back through DatasetForProcessing. Only Tables(0) is
                ' used below.
                myLibExcel.DoImportFile(myFile, True)

                ' A new SmartExcelLib is created for each file just above, so this dataset belongs
                ' to the current file. The If below handles a dataset that is Nothing or has no
                ' tables.
                Dim myDocHeaderDataSet = myLibExcel.DatasetForProcessing

                ' With no dataset or no tables, trimming is skipped. IsValidExcelColumns then
                ' fails inside its Try and returns False with an empty list. Such a file goes to
                ' Error with no column names listed.
                If myDocHeaderDataSet IsNot Nothing AndAlso myDocHeaderDataSet.Tables.Count > 0 Then

                    ' Only the first table is trimmed and read later; any further tables in the
                    ' dataset are ignored. The trim writes into this table, so every view and LINQ
                    ' query on Tables(0) below sees the trimmed text.
                    Dim myHeaderTable As DataTable = myDocHeaderDataSet.Tables(0)

                    ' ****************************************************
                    ' Removed all spaces (LTrim and RTrim) - Begin
                    ' ****************************************************
                    Dim myColumnNames = New String() {
                        "Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark", "Location ID",
                        "Document Number Original", "Stock ID", "Item Remark 1", "UOM ID", "Classification"}

                    ' Trimming runs before the lookups and the grouping by Document Number. That
                    ' way " A100" and "A100" count as the same value. Only the listed text columns
                    ' are trimmed, and DBNull cells are left as they are.
                    For Each myDRTemp As DataRow In myHeaderTable.Rows
                        ' Thirteen text columns are trimmed. Document Date, SEQ, Quantity, Unit
                        ' Price, Discount, Tax, TaxInclusive, TaxAmt and Amount are not in the
                        ' list and keep the values the importer produced.
                        For Each myColnameTemp In myColumnNames
                            ' A listed column that is absent is skipped here. The column check
                            ' that follows rejects the file anyway.
                            If myHeaderTable.Columns.Contains(myColnameTemp) Then
                                ' DBNull cells are skipped, so they stay DBNull instead of being
                                ' turned into empty strings by ToString.
                                If Not IsDBNull(myDRTemp.Item(myColnameTemp)) Then
                                    ' ToString followed by Trim removes leading and trailing white
                                    ' space, so " CN001 " becomes "CN001". A cell that holds only
                                    ' spaces becomes an empty string, not DBNull, and is later
                                    ' treated like any other empty text.
                                    myDRTemp.Item(myColnameTemp) = myDRTemp.Item(myColnameTemp).ToString.Trim
                                End If
                            End If
                        Next
                    Next
                    ' ****************************************************
                    ' Removed all spaces (LTrim and RTrim) - End
                    ' ****************************************************

                End If

                ' *********************************************************************
                ' Checking if Imported File contains the required Column Names
                ' *********************************************************************
                Dim myColumnsNotFound As New List(Of String)
                ' The column check runs before any row is read. A file missing any expected header
                ' goes to Error, and none of its rows are used.
                If Not IsValidExcelColumns(myDocHeaderDataSet, myColumnsNotFound) Then
                    ' Required field(s) not found in Excel
                    myCreditNoteMErrorLog.AppendLine()
                    ' The header line is followed by one missing column name per line. The same
                    ' text goes to the file log and to SyncErrorLog.
                    myCreditNoteMErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", myFile, vbCrLf))
                    Me.SyncErrorLog.AppendLine()
                    Me.SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", myFile, vbCrLf))
                    For Each str As String In myColumnsNotFound
                        myCreditNoteMErrorLog.AppendLine(String.Format("{0}", str))
                        Me.SyncErrorLog.AppendLine(String.Format("{0}", str))
                    Next

                    ' The whole message, header line and missing names together, goes to the task
                    ' log in one call, after the same lines were added to SyncErrorLog.
                    Me.DoAddLog(myCreditNoteMErrorLog.ToString)

                    ' The Error folder is created on demand under the import path.
                    If Not Directory.Exists(myErrorPath) Then
                        Directory.CreateDirectory(myErrorPath)
                    End If

                    Try
                        ' The file is moved by copying with overwrite and then deleting. If the
                        ' copy throws, the delete is not reached and the file stays in the import
                        ' folder for the next run. If only the delete throws, the file exists in
                        ' both places.
                        File.Copy(myFile, Path.Combine(myErrorPath, Path.GetFileName(myFile)), True)
                        File.Delete(myFile)
                    Catch ex As Exception
                        ' A failed copy or delete is recorded in SyncErrorLog only, not in the
                        ' task log, and the run goes on. print_error is still set below, so the
                        ' run ends as Failed.
                        Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myErrorPath, ex.Message))
                    End Try

                    ' Continue skips all checks and saving for this file. It has already been
                    ' moved to Error.
                    print_error = True
                    ' Jumps to the next file. The location, customer and document steps and the
                    ' move to Processed are all skipped for this file.
                    Continue For

                End If


                ' *****************************
                ' Check if Location Not Exists
                ' *****************************
                Dim myDVTemp1 = New DataView(myDocHeaderDataSet.Tables(0))
                ' ToTable with distinct set to True returns each Location ID once, so each
                ' location is looked up once per file. An empty cell is looked up as an empty
                ' string.
                Dim myColumnsLocationTempView = New String() {"Location ID"}
                Dim myLocationTempTable As DataTable = myDVTemp1.ToTable(True, myColumnsLocationTempView)
                Dim myErrorLogLocationNotFound As New StringBuilder
                ' Each distinct location is checked once with IsLocationExists, using this task's
                ' connection settings. Only SyncStatus carries the outcome of the whole loop.
                For Each myDR In myLocationTempTable.Rows
                    Dim myLocationId As String = myDR("Location ID").ToString()

                    If Not SmartIntegrationLib.IsLocationExists(myLocationId, Me.myDBConnection) Then
                        Me.DoAddLog(String.Format("Location ID: {0} not found.", myLocationId))
                        ' Missing locations are gathered in a builder for this file. They are
                        ' appended to SyncErrorLog only after the loop, and only if at least one
                        ' location failed.
                        myErrorLogLocationNotFound.AppendLine(String.Format("Location ID: {0} not found.", myLocationId))
                        ' The loop does not stop at the first miss. Every missing location is
                        ' logged before the file is skipped.
                        Me.SyncStatus = SyncStatusEnum.Failed
                    Else
                    End If
                Next

                ' A failed location check skips the file before anything is saved. The file is
                ' neither moved to Error nor to Processed, so it stays in the import folder and is
                ' read again next run. print_error makes the run end as Failed.
                If Me.SyncStatus = SyncStatusEnum.Failed Then
                    print_error = True
                    Me.SyncErrorLog.Append(myErrorLogLocationNotFound.ToString)
                    ' Only this file is abandoned, and the loop moves on to the next file.
                    ' Customers, salesmen and terms are not touched for it.
                    Continue For
                End If

                ' *******************************
                ' Check if Customer Not Exists
                ' *******************************
                Dim myDVTemp2 = New DataView(myDocHeaderDataSet.Tables(0))
                Dim myColumnsCustomerTempView = New String() {"Customer ID"}
                ' Distinct customers, so each Customer ID is looked up once per file.
                Dim myCustomerTempTable As DataTable = myDVTemp2.ToTable(True, myColumnsCustomerTempView)
                ' Collects missing customers for this file only. Customers are checked only when
                ' every location passed, because a location failure leaves the file through
                ' Continue For above.
                Dim myErrorLogCustomerNotFound As New StringBuilder
                For Each myDR In myCustomerTempTable.Rows
                    ' A blank Customer ID is checked as an empty string, the same way blank
                    ' locations are.
                    Dim myCustomerId As String = myDR("Customer ID").ToString()

                    If Not SmartIntegrationLib.IsExists_AcCustomerID(myCustomerId, Me.myDBConnection) Then
                        Me.DoAddLog(String.Format("Customer ID: {0} not found.", myCustomerId))
                        myErrorLogCustomerNotFound.AppendLine(String.Format("Customer ID: {0} not found.", myCustomerId))
                        Me.SyncStatus = SyncStatusEnum.Failed
                    Else
                    End If
                Next

                ' Same rule as for locations: nothing from this file is saved, and the file stays
                ' in the import folder for the next run.
                If Me.SyncStatus = SyncStatusEnum.Failed Then
                    print_error = True
                    Me.SyncErrorLog.Append(myErrorLogCustomerNotFound.ToString)
                    ' Only this file is abandoned. No salesman, term or document from it is added.
                    Continue For
                End If

                ' *******************************
                ' Adding SalesmanID if not exists
                ' *******************************
                Dim mySalesmans = myDocHeaderDataSet.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row.Field(Of String)("Salesman ID")).Distinct().ToList()
                ' Salesmen are added only after both checks pass, so a file rejected by the
                ' location or customer check adds nothing. Field(Of String) returns Nothing for a
                ' DBNull cell, and Distinct keeps one such Nothing, which goes to DoAddSalesmans
                ' with the rest; how it is treated is up to that method.
                SmartIntegrationLib.DoAddSalesmans(mySalesmans, Me.myDBConnection)

                ' *******************************
                ' Adding TermID if not exists
                ' *******************************
                Dim myTerms = myDocHeaderDataSet.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row.Field(Of String)("TERMS")).Distinct().ToList()
                ' Terms are gathered the same way. These adds are separate calls made before any
                ' document is saved, so they remain even if a later document of this file fails or
                ' is skipped.
                SmartIntegrationLib.DoAddTerms(myTerms, Me.myDBConnection)

                ' *******************************
                ' Obtaining Distinct List of Document Number from Excel Datasource
                ' *******************************
                Dim myExcelDocIDList As List(Of String) = myDocHeaderDataSet.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row.Field(Of String)("Document Number")).Distinct().ToList()

                ' Rows that share a Document Number become one document because of Distinct above.
                ' The count and the total only feed the progress label.
                Dim myDocCount As Integer = 0
                Dim myDocTotal As Integer = myExcelDocIDList.Count
                ' A document is saved only if it does not exist yet, has a single Document Date
                ' and calculates without error. A skipped document moves on to the next one, while
                ' an exception leaves this loop and the file loop together.
                For Each myDocID As String In myExcelDocIDList
                    myDocCount += 1
                    Me.lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", myDocID, myDocCount.ToString("n0"), myDocTotal.ToString("n0"))
                    ' The progress line for each document also goes to the log, so the log shows
                    ' the position within the file, for example "Processing document: CN001 [2/5
                    ' documents]".
                    Me.DoAddLog(Me.lblProgress.Text)
                    Application.DoEvents()

                    ' *******************************
                    ' Document does not exists
                    ' *******************************
                    If Not SmartIntegrationLib.IsExists_AcCusCreditNoteMID(myDocID, Me.myDBConnection) Then

                        ' The flag is fixed at True, so the "Creating New Document" line is always
                        ' logged for a new document.
                        Dim show_log_detail As Boolean = True

                        ' Create New
                        If show_log_detail Then
                            Me.DoAddLog(String.Format("Creating New Document: {0}", myDocID))
                            Application.DoEvents()
                        End If

                        ' **********************************
                        ' Prepare MasterTable
                        ' **********************************
                        Dim myDV = New DataView(myDocHeaderDataSet.Tables(0))
                        ' This filter text is reused for the detail view below. Header and line
                        ' rows are therefore selected by the same document number.
                        Dim myCommand As New SymeTra("[Document Number] = @DocumentNumber#s")
                        ' myDocID is bound to the DocumentNumber placeholder of the filter text,
                        ' and GenerateScript(False) produces the text assigned to RowFilter.
                        myCommand.SetParameter("DocumentNumber", myDocID, True)
                        ' The filter runs over Tables(0), which already holds trimmed values, so a
                        ' number padded with spaces in the sheet still matches its trimmed form.
                        myDV.RowFilter = myCommand.GenerateScript(False)

                        ' DoCalculate reads nine of these ten header columns; CompanyName is
                        ' carried along but not read there. A column listed here but absent from
                        ' the sheet would make ToTable throw, and the header check rules that out
                        ' beforehand.
                        Dim myColumnsView = New String() {
                            "Document Date", "Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark", "Location ID", "Document Number Original"}
                        ' ToTable with distinct set to False keeps one row per line item, with the
                        ' header columns repeated on each.
                        Dim myImportedTable As DataTable = myDV.ToTable(False, myColumnsView)

                        ' *******************************
                        ' Checking for Duplicated DocumentNumber (and Date) within Excel
                        ' *******************************
                        ' Use LINQ to group and handle duplicates
                        myImportedTable = myImportedTable.AsEnumerable() _
                            .GroupBy(Function(row) New With {Key .DocumentDate = row("Document Date"), Key .DocumentNumber = row("Document Number")}) _
                            .Select(Function(grp) grp.First()) _
                            .CopyToDataTable()

                        ' More than one header row means the same document number appears with
                        ' more than one Document Date. Such a document is logged and skipped, with
                        ' no partial save. It also sets print_error, which affects the final
                        ' status, and isSkipFile, which keeps only this file in the import folder.
                        If myImportedTable.Rows.Count > 1 Then
                            ' A duplicate is written to the task log only. Unlike a calculate
                            ' error, it adds nothing to SyncErrorLog, so the run's error log does
                            ' not name it.
                            Me.DoAddLog("----------------------------------------------------------------------------------------------------")
                            Me.DoAddLog(String.Format("Record skipped due to Duplicate Document Number within the Excel: {0}", myDocID))
                            Me.DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                            Application.DoEvents()

                            print_error = True
                            isSkipFile = True
                        Else
                            ' After the duplicate check exactly one header row remains, so this
                            ' loop runs once per document.
                            For Each myDR1 In myImportedTable.Rows
                                ' These values are read only for the log lines below. DoCalculate
                                ' reads the same cells again from myImportedTable, so changing
                                ' them here would not change what is saved.
                                Dim myDocDateString = myDR1("Document Date").ToString
                                Dim myCustomerID = myDR1("Customer ID").ToString
                                Dim mySalesmanID = myDR1("Salesman ID").ToString
                                Dim myAcTermID = myDR1("TERMS").ToString
                                Dim myDocumentReference = myDR1("Document Reference").ToString
                                Dim myDocumentRemark = myDR1("Document Remark").ToString
                                Dim myDocumentNumberOriginal = myDR1("Document Number Original").ToString
                                Me.DoAddLog(String.Format("Document Date: {0}", myDocDateString))
                                Me.DoAddLog(String.Format("Customer ID : {0}", myCustomerID))
                                Me.DoAddLog(String.Format("Salesman ID : {0}", mySalesmanID))
                                Me.DoAddLog(String.Format("AcTerm ID : {0}", myAcTermID))
                                Me.DoAddLog(String.Format("Document Reference : {0}", myDocumentReference))
                                Me.DoAddLog(String.Format("Document Remark : {0}", myDocumentRemark))
                                Me.DoAddLog(String.Format("Document Number Original : {0}", myDocumentNumberOriginal))
                                Application.DoEvents()

                                ' **********************************
                                ' Prepare DetailTable
                                ' **********************************
                                Dim myDV1 = New DataView(myDocHeaderDataSet.Tables(0))
                                ' All line rows of this document, in sheet order. Their order
                                ' becomes ItemNo in DoCalculate.
                                myDV1.RowFilter = myCommand.GenerateScript(False)

                                ' DoCalculate reads all of these columns again except Amount and
                                ' Document Number Original. The filter text is the same as for the
                                ' header view, so the lines are exactly the rows whose Document
                                ' Number equals myDocID.
                                Dim myColumnsView1 = New String() {
                                    "Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification", "Document Number Original"}
                                ' Distinct is False, so two identical line rows stay two rows and
                                ' become two saved lines, each with its own ItemNo.
                                Dim myImportedTable1 As DataTable = myDV1.ToTable(False, myColumnsView1)

                                ' Counts lines from 1 for the log, the same numbering DoCalculate
                                ' later stores as ItemNo.
                                Dim myItemNo = 0
                                ' This loop only writes the lines to the log. DoCalculate parses
                                ' the same cells again for the values that are saved. A
                                ' non-numeric cell throws here first and ends the run.
                                For Each myDR2 As DataRow In myImportedTable1.Rows
                                    myItemNo += 1
                                    Dim myAcStockID As String = myDR2("Stock ID").ToString()
                                    Dim myUOMID As String = myDR2("UOM ID").ToString()
                                    Dim myItemRemark As String = myDR2("Item Remark 1").ToString()

                                    Dim myQuantity As Decimal = 0.0
                                    Dim myUnitPrice As Decimal = 0.0
                                    Dim myDiscountAmount As Decimal = 0.0
                                    ' Tax is logged as text only. It does not change any amount
                                    ' computed here or in DoCalculate.
                                    Dim myTaxID As String = myDR2("Tax").ToString()
                                    Dim myTaxAmount As Decimal = 0.0
                                    Dim myTotalPrice As Decimal = 0.0
                                    Dim myClassification As String = myDR2("Classification").ToString()

                                    Dim myTaxExclusive As Integer = 0
                                    ' An empty cell (DBNull.ToString gives an empty string) leaves
                                    ' the default of 0. A cell that does not convert logs its
                                    ' message here, and DoCalculate fails the document on it.
                                    Try
                                    ' All six conversions share one Try, so the first bad cell
                                    ' stops the rest. For example, if TaxAmt cannot be converted,
                                    ' Quantity, Unit Price, Discount and Amount are never read and
                                    ' are logged as 0, even when their cells are valid.
                                    If Not String.IsNullOrEmpty(myDR2("TaxInclusive").ToString) Then
                                        myTaxExclusive = Convert.ToInt32(myDR2("TaxInclusive"))
                                    End If

                                    If Not String.IsNullOrEmpty(myDR2("TaxAmt").ToString) Then
                                        myTaxAmount = Convert.ToDecimal(myDR2("TaxAmt"))
                                    End If

                                    If Not String.IsNullOrEmpty(myDR2("Quantity").ToString) Then
                                        myQuantity = Convert.ToDecimal(myDR2("Quantity"))
                                    End If

                                    If Not String.IsNullOrEmpty(myDR2("Unit Price").ToString) Then
                                        myUnitPrice = Convert.ToDecimal(myDR2("Unit Price"))
                                    End If

                                    If Not String.IsNullOrEmpty(myDR2("Discount").ToString) Then
                                        myDiscountAmount = Convert.ToDecimal(myDR2("Discount"))
                                    End If

                                    If Not String.IsNullOrEmpty(myDR2("Amount").ToString) Then
                                        myTotalPrice = Convert.ToDecimal(myDR2("Amount"))
                                    End If
                                    Catch exLog As Exception
                                        ' Only the exception message is logged. Neither
                                        ' SyncErrorLog nor print_error changes here; what happens
                                        ' to the document is decided when DoCalculate parses the
                                        ' same cells.
                                        Me.DoAddLog(exLog.Message)
                                    End Try
                                    Me.DoAddLog(String.Format("   Item No: {0}", myItemNo.ToString))
                                    Me.DoAddLog(String.Format("   Stock ID: {0}", myAcStockID))
                                    Me.DoAddLog(String.Format("   UOM ID: {0}", myUOMID))
                                    Me.DoAddLog(String.Format("   Item Remark 1 : {0}", myItemRemark))
                                    ' N0 rounds only the logged text. For example, a quantity of
                                    ' 1.25 shows as "1" while 1.25 is saved.
                                    Me.DoAddLog(String.Format("   Quantity : {0}", myQuantity.ToString("N0")))
                                    ' N2 shows two decimals with the current culture's separators,
                                    ' so 12.5 is logged as 12.50. Like N0 above, it changes only
                                    ' the log text.
                                    Me.DoAddLog(String.Format("   Unit Price : {0}", myUnitPrice.ToString("N2")))
                                    Me.DoAddLog(String.Format("   Discount : {0}", myDiscountAmount.ToString("N2")))
                                    Me.DoAddLog(String.Format("   Tax : {0}", myTaxID))
                                    Me.DoAddLog(String.Format("   TaxAmt : {0}", myTaxAmount.ToString("N2")))
                                    ' Amount appears only in this log and is not compared with the
                                    ' line total DoCalculate computes from unit price, quantity
                                    ' and discount. When the sheet's Amount differs, the computed
                                    ' total is what gets saved.
                                    Me.DoAddLog(String.Format("   Amount : {0}", myTotalPrice.ToString("N2")))
                                    Me.DoAddLog(String.Format("   Classification : {0}", myClassification))
                                    Application.DoEvents()

                                Next

                                ' *********************
                                ' Calculate
                                ' *********************
                                Dim myAcCreditNoteM As New AcCusCreditNoteM
                                ' These are placeholders only. On success, DoCalculate replaces
                                ' both through its ByRef parameters with the objects it built.
                                Dim myAcCreditNoteDList As New List(Of AcCusCreditNoteD)
                                ' Stays empty on success. On failure, DoCalculate puts the
                                ' exception message here.
                                Dim myCalculateError As String = String.Empty

                                ' Any other failure in calculate, save or post is turned into an
                                ' exception that reaches the outer Catch. That Catch stops the
                                ' remaining documents and all later files in this run. The current
                                ' file is not moved, so it is read again next run. Documents of
                                ' that file saved before the failure remain, and the existence
                                ' check skips them next time.
                                If Me.DoCalculate(myImportedTable, myImportedTable1, myAcCreditNoteM, myAcCreditNoteDList,
                                                  myCompanySetting, myEInvoiceApiClient, myCalculateError) = False Then
                                    ' A date or amount that does not convert skips only this
                                    ' document, as a duplicate document number does, and goes to
                                    ' the error log; the run goes on with the next document.
                                    If Not Me.isHasError Then Throw New Exception(myCalculateError)
                                    ' Cleared right after the test above, so the flag from this
                                    ' document does not turn a later, unrelated failure into a
                                    ' skip.
                                    Me.isHasError = False
                                    Me.DoAddLog(myCalculateError)
                                    ' The document number prefix ties the message to its document,
                                    ' for example "CN001: " followed by the exception text.
                                    Me.SyncErrorLog.AppendLine(String.Format("{0}: {1}", myDocID, myCalculateError))
                                    print_error = True
                                    isSkipFile = True
                                    ' This Continue For belongs to the innermost For Each, the one
                                    ' over the single header row. That loop then ends, save and
                                    ' post are skipped for this document, and control returns to
                                    ' the next document number.
                                    Continue For
                                End If

                                ' **************************
                                ' Save
                                ' **************************
                                Me.lblProgress.Text = String.Format("Saving document: {0}...", myDocID)
                                Me.DoAddLog(Me.lblProgress.Text)
                                Application.DoEvents()

                                ' Filled with the exception message only when the save fails.
                                Dim mySaveError As String = String.Empty
                                ' The save opens its own connection. The shared myConnection field
                                ' is not used for inserting.
                                If Me.DoSaveToDatabase(myAcCreditNoteM, myAcCreditNoteDList, mySaveError, myImportedTable) = False Then
                                    ' The save's own exception text becomes the message that the
                                    ' outer Catch appends to SyncErrorLog.
                                    Throw New Exception(mySaveError)
                                End If

                                ' *************************
                                ' Posting
                                ' *************************
                                Me.lblProgress.Text = String.Format("Posting document: {0}...", myDocID)
                                Me.DoAddLog(Me.lblProgress.Text)
                                Application.DoEvents()

                                ' Filled with the exception message only when posting fails.
                                Dim myPostingError As String = String.Empty
                                ' Posting runs only after the save has succeeded, because the
                                ' procedure works on the saved AcCusCreditNoteMID. If posting
                                ' throws, the saved note stays in the table. Later runs skip that
                                ' document number as already existing, so this task does not post
                                ' it again.
                                If Me.DoPostingTransaction(myAcCreditNoteM, myPostingError) = False Then
                                    Throw New Exception(myPostingError)
                                End If

                            Next
                        End If
                    Else
                        ' Skip
                        Me.DoAddLog(String.Format("Record skipped due to Document already exists: {0}", myDocID))
                        Application.DoEvents()

                    End If

                Next

                ' Move import file to Processed
                If Not Directory.Exists(myProcessedPath) Then
                    ' Processed is created on demand, the same way Error is.
                    Directory.CreateDirectory(myProcessedPath)
                End If

                ' Reached only when the header, location and customer checks all passed. Single
                ' documents of the file may still have been skipped or may have existed already.
                Try
                    ' Overwrite is on, so a same-named file already in Processed is replaced.
                    File.Copy(myFile, Path.Combine(myProcessedPath, Path.GetFileName(myFile)), True)
                    ' When a document in this file was skipped, the file is copied to Processed
                    ' but also left in the import folder, so the next run reads it again.
                    ' Documents already saved from it are then skipped by the existence check.
                    If Not isSkipFile Then
                        File.Delete(myFile)
                    End If

                Catch ex As Exception
                    ' A failed move to Processed goes to both the task log and SyncErrorLog and
                    ' fails the run. A failed move to Error is written only to SyncErrorLog.
                    Me.DoAddLog(ex.Message)
                    Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myProcessedPath, ex.Message))
                    ' This status is reset at the start of the next file, so print_error, set just
                    ' below, is what keeps the run Failed.
                    Me.SyncStatus = SyncStatusEnum.Failed
                    print_error = True
                    Application.DoEvents()
                End Try

            Next

            ' On reaching this point, the final status comes from print_error alone. It is set by
            ' a duplicate document, by a file that fails its column, location or customer check
            ' and by a failed move to Processed.
            If Not print_error Then
                Me.lblProgress.Text = "Process completed."
                Application.DoEvents()

                Me.SyncStatus = SyncStatusEnum.Success

            Else
                Me.lblProgress.Text = "Process completed with errors."
                ' Failed here also covers skipped duplicates and convert errors, even when every
                ' other document of every file was saved.
                Me.SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()

            End If

        Catch ex As Exception

            ' Reached on any exception not handled inside the loop, such as a calculate, save or
            ' post failure or a bad cell value. The message goes to SyncErrorLog and the run ends
            ' as Failed.
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncStatus = SyncStatusEnum.Failed
            ' Only the exception message is kept. Its type and stack trace are not written
            ' anywhere in this class.
            Me.SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()

        End Try
    End Sub

    ''' <summary>
    ''' Builds one AcCusCreditNoteM and its detail list from the header rows and line rows of a
    ''' single document. The ByRef outputs are assigned at the end of each header row, so with
    ''' several header rows the last one wins; the caller passes exactly one. Any exception is
    ''' caught and returned as False with its message in paramError.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusCreditNoteM As DataTable, ByVal paramCusCreditNoteD As DataTable, ByRef paramAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramAcCusCreditNoteD As List(Of AcCusCreditNoteD),
                                ByVal paramCompanySetting As SmartCompanySystemSetting, ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                 ByRef paramError As String) As Boolean
        ' Stays False unless the whole header loop finishes, so an exception on any header or line
        ' row makes the method return False.
        Dim bol_result As Boolean = False

        ' The header loop and the line loop share this one Try. A bad cell in any single line
        ' therefore fails the whole document, not just that line.
        Try

            ' Written as CreateBy and EditBy on master and detail rows.
            Dim AppicationName As String = "SMART"
            ' Taken once, so the master and all its lines carry the same CreateDate and EditDate.
            Dim The_NowDate As DateTime = Now
            ' The caller passes exactly one row. With zero rows the loop does not run, the ByRef
            ' outputs keep what the caller passed in, and the method still returns True.
            For Each MasterRow As DataRow In paramCusCreditNoteM.Rows

                ' ***************************
                ' Prepare Variables
                ' ***************************
                Dim LoginCompanyID As String = Me.AcCompanyID
                Dim myDocumentNumber As String = MasterRow.Item("Document Number").ToString
                ' ParseExact accepts only text in the exact pattern yyyy-MM-dd HH:mm:ss.fff with
                ' invariant culture. The importer must therefore deliver the Document Date cell as
                ' that string. Any other form, including a culture-formatted DateTime, throws
                ' FormatException. DoCalculate then returns False, and the caller skips the
                ' document.
                Dim myDocumentDate As Date = Date.ParseExact(MasterRow.Item("Document Date").ToString, "yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture)
                ' Header fields are taken as text. A DBNull cell becomes an empty string, never
                ' Nothing.
                Dim myLocationID As String = MasterRow.Item("Location ID").ToString
                Dim myCustomerID As String = MasterRow.Item("Customer ID").ToString
                Dim mySalesmanID As String = MasterRow.Item("Salesman ID").ToString
                Dim myAcTermID As String = MasterRow.Item("TERMS").ToString
                Dim myDocumentReference As String = MasterRow.Item("Document Reference").ToString
                Dim myDocumentRemark As String = MasterRow.Item("Document Remark").ToString
                Dim myDocumentNumberOriginal As String = MasterRow.Item("Document Number Original").ToString

                ' Create Instance Variables
                Dim myAcCreditNoteM As New AcCusCreditNoteM
                ' Built new for each header row. Only the last one built reaches the caller
                ' through the ByRef outputs.
                Dim myAcCreditNoteDList As New List(Of AcCusCreditNoteD)

                Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' Loaded through the shared myConnection field. Customer existence was already
                ' checked in DoSyncData before any document of the file was built.
                Dim myCustomer As New AcCustomer(myCustomerID, myConnection)

                ' Preparing Master
                myAcCreditNoteM.AcCusCreditNoteMID = myDocumentNumber
                ' Customer and location IDs are stored as text, exactly as trimmed in DoSyncData.
                ' Both were checked to exist before this method runs.
                myAcCreditNoteM.AcCustomerID = myCustomerID
                myAcCreditNoteM.AcLocationID = myLocationID
                ' Only the date part is stored, and the time in the Document Date cell is dropped.
                myAcCreditNoteM.DocumentDate = myDocumentDate.Date
                ' Term and salesman may be empty strings here. DoSaveToDatabase replaces empty
                ' values with defaults when it writes the row, so these fields on the object can
                ' differ from what is saved.
                myAcCreditNoteM.AcTermID = myAcTermID
                myAcCreditNoteM.AcSalesmanID = mySalesmanID
                ' Totals start at zero here and are overwritten from the detail sums after the
                ' line loop.
                myAcCreditNoteM.DocumentItemGrossTotal = 0
                myAcCreditNoteM.DocumentItemDiscountTotal = 0
                myAcCreditNoteM.DocumentItemTotalPrice = 0
                myAcCreditNoteM.DocumentDiscountType = String.Empty
                myAcCreditNoteM.DocumentDiscountAmount = 0
                myAcCreditNoteM.DocumentNetAmount = 0
                myAcCreditNoteM.DocumentCentBalance = 0
                myAcCreditNoteM.DocumentFinalAmount = 0
                ' Currency is fixed with rate 1, so every local amount below equals the document
                ' amount.
                myAcCreditNoteM.AcCurrencyID = "MYR"
                myAcCreditNoteM.CurrencyRate = 1
                myAcCreditNoteM.DocumentLocalItemTotalPrice = 0
                myAcCreditNoteM.DocumentLocalDiscountAmount = 0
                myAcCreditNoteM.DocumentLocalNetAmount = 0
                myAcCreditNoteM.DocumentLocalCentBalance = 0
                myAcCreditNoteM.DocumentLocalFinalAmount = 0
                myAcCreditNoteM.RefDocumentNo = myDocumentReference
                myAcCreditNoteM.DocumentRemark = myDocumentRemark
                myAcCreditNoteM.ExtraRemark1 = String.Empty
                myAcCreditNoteM.ExtraRemark2 = String.Empty
                myAcCreditNoteM.ExtraRemark3 = String.Empty
                myAcCreditNoteM.ExtraRemark4 = String.Empty
                myAcCreditNoteM.DocumentNote = String.Empty
                myAcCreditNoteM.IsCancel = "N"
                myAcCreditNoteM.DocumentYourReference = String.Empty
                myAcCreditNoteM.ShipToRemark = String.Empty
                myAcCreditNoteM.ShipToShipVia = String.Empty
                ' Ship-to details come from the customer record loaded above, not from the sheet.
                ' The sheet's CompanyName column plays no part in the saved note.
                myAcCreditNoteM.ShipToAddress1 = myCustomer.ShipToAddress1
                myAcCreditNoteM.ShipToAddress2 = myCustomer.ShipToAddress2
                myAcCreditNoteM.ShipToAddress3 = myCustomer.ShipToAddress3
                myAcCreditNoteM.ShipToAddress4 = myCustomer.ShipToAddress4
                myAcCreditNoteM.ShipToPhone1 = myCustomer.ShipToPhone1
                myAcCreditNoteM.ShipToPhone2 = myCustomer.ShipToPhone2
                myAcCreditNoteM.ShipToFax = myCustomer.ShipToFax
                myAcCreditNoteM.ShipToContact1 = myCustomer.ShipToContact1
                myAcCreditNoteM.ShipToContact2 = myCustomer.ShipToContact2
                myAcCreditNoteM.ShipToAttention = myCustomer.ShipToAttention
                myAcCreditNoteM.CreateBy = AppicationName
                myAcCreditNoteM.CreateDate = The_NowDate
                myAcCreditNoteM.EditBy = AppicationName
                myAcCreditNoteM.EditDate = The_NowDate
                myAcCreditNoteM.Stamp = 0  ' This field will be auto-update upon SAVE.
                myAcCreditNoteM.AcCountryID = String.Empty
                myAcCreditNoteM.AcCompanyID = LoginCompanyID
                ' GST is off on the master, consistent with every line being saved with
                ' ItemGSTPercent 0.
                myAcCreditNoteM.IsEnableGST = "N"
                myAcCreditNoteM.DocumentItemGrossTotalWithGST = 0
                myAcCreditNoteM.DocumentItemGrossTotalWithoutGST = 0
                myAcCreditNoteM.DocumentItemDiscountAmountWithGST = 0
                myAcCreditNoteM.DocumentItemDiscountAmountWithoutGST = 0
                myAcCreditNoteM.DocumentItemTotalPriceWithGST = 0
                myAcCreditNoteM.DocumentItemTotalPriceWithoutGST = 0
                myAcCreditNoteM.DocumentItemGSTAmount = 0
                myAcCreditNoteM.DocumentItemLocalGSTAmount = 0
                myAcCreditNoteM.DocumentLocalItemGrossTotal = 0
                myAcCreditNoteM.DocumentLocalItemGrossTotalWithGST = 0
                myAcCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
                myAcCreditNoteM.DocumentLocalItemDiscountTotalWithGST = 0
                myAcCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' Posting accounts, department and job come from company settings, never from the
                ' spreadsheet.
                myAcCreditNoteM.AccountNoTrade = myCompanySetting.AccountNoTradeDebtorControl
                ' Department and job come from the same settings and are copied again onto every
                ' line, so the master and its lines always share them.
                myAcCreditNoteM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                myAcCreditNoteM.AcAccountJobID = myCompanySetting.AcAccountJobID
                myAcCreditNoteM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                ' The tax account here is the company's sales tax account. Each line's GST account
                ' is set separately from AccountNoGSTOutputControl.
                myAcCreditNoteM.AccountNoTax = myCompanySetting.AccountNoSalesTax
                ' Cent rounding is off, and DocumentCentBalance stays 0 after the line totals are
                ' summed.
                myAcCreditNoteM.IsRoundCent = "N"
                myAcCreditNoteM.ExportDeclarationNumber = String.Empty
                myAcCreditNoteM.IsEnableSVT = "N"
                myAcCreditNoteM.IsEnableSLT = "N"
                myAcCreditNoteM.SSTExemptionCertNumber = String.Empty
                myAcCreditNoteM.AcShippingMethodID = String.Empty

                ' The e-invoice flag depends on the document date, not on the import date.
                If myCompanySetting.IsEInvoiceMYSEffective(myDocumentDate.Date) Then
                    ' Only the date part is passed to the settings check, so the time in the
                    ' Document Date cell never changes the flag.
                    myAcCreditNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcCreditNoteM.IsEnableEInvoiceMYS = "N"
                End If

                ' The flow ID is set to "Ready to Submit" whether or not the e-invoice flag is
                ' "Y".
                myAcCreditNoteM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                ' Status and overall status start as empty strings for every imported note.
                myAcCreditNoteM.AcEInvoiceDocumentStatusID = String.Empty
                myAcCreditNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty

                ' Each date set to Nothing in this block is saved as NULL, because
                ' DoSaveToDatabase tests each of them with Is Nothing and writes DBNull.Value.
                myAcCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myAcCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myAcCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myAcCreditNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                myAcCreditNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                myAcCreditNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                myAcCreditNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myAcCreditNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                myAcCreditNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                myAcCreditNoteM.EInvoiceEligibleCancelDateTo = Nothing

                myAcCreditNoteM.IsConsolidatedEInvoice = "N"
                myAcCreditNoteM.EInvoiceDocumentNumber_Consolidated = Nothing

                ' From here the supplier fields come from company settings and the buyer fields
                ' from the customer record. The buyer details on the note are therefore whatever
                ' that record holds at calculation time.
                myAcCreditNoteM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                myAcCreditNoteM.EInvoiceRegName_Buyer = myCustomer.EInvoiceRegName
                myAcCreditNoteM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                myAcCreditNoteM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                myAcCreditNoteM.EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myAcCreditNoteM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                myAcCreditNoteM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                myAcCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                myAcCreditNoteM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                myAcCreditNoteM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
                ' An empty SST number is stored as "NA" rather than left blank. The tourism tax
                ' number and the buyer SST number follow the same rule.
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                    myAcCreditNoteM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    myAcCreditNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    myAcCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myAcCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                myAcCreditNoteM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                myAcCreditNoteM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                myAcCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                myAcCreditNoteM.EInvoiceRegTIN_Buyer = myCustomer.EInvoiceRegTIN
                myAcCreditNoteM.EInvoiceRegNumber_Buyer = myCustomer.EInvoiceRegNumber
                myAcCreditNoteM.EInvoiceBuyerIsMalaysian = myCustomer.EInvoiceIsMalaysian
                myAcCreditNoteM.EInvoiceBuyerRegType = myCustomer.EInvoiceRegType
                myAcCreditNoteM.EInvoiceBuyerRegNumber_NRIC = myCustomer.EInvoiceRegNumber_NRIC
                myAcCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT = myCustomer.EInvoiceRegNumber_PASSPORT
                myAcCreditNoteM.EInvoiceBuyerRegNumber_BRN = myCustomer.EInvoiceRegNumber_BRN
                myAcCreditNoteM.EInvoiceBuyerRegNumber_ARMY = myCustomer.EInvoiceRegNumber_ARMY
                If Not String.IsNullOrEmpty(myCustomer.EInvoiceRegSSTNumber) Then
                    myAcCreditNoteM.EInvoiceRegSSTNumber_Buyer = myCustomer.EInvoiceRegSSTNumber
                Else
                    myAcCreditNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                myAcCreditNoteM.EInvoiceRegEmail_Buyer = myCustomer.EInvoiceRegEmail
                myAcCreditNoteM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                myAcCreditNoteM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                myAcCreditNoteM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                myAcCreditNoteM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                myAcCreditNoteM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                myAcCreditNoteM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                myAcCreditNoteM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID

                myAcCreditNoteM.EInvoiceAddressLine0_Buyer = myCustomer.EInvoiceAddressLine0
                myAcCreditNoteM.EInvoiceAddressLine1_Buyer = myCustomer.EInvoiceAddressLine1
                myAcCreditNoteM.EInvoiceAddressLine2_Buyer = myCustomer.EInvoiceAddressLine2
                myAcCreditNoteM.EInvoiceAddressPostalZone_Buyer = myCustomer.EInvoiceAddressPostalZone
                myAcCreditNoteM.EInvoiceAddressCityName_Buyer = myCustomer.EInvoiceAddressCityName
                myAcCreditNoteM.AcEInvoiceAddressStateID_Buyer = myCustomer.AcEInvoiceAddressStateID
                myAcCreditNoteM.AcEInvoiceAddressCountryID_Buyer = myCustomer.AcEInvoiceAddressCountryID

                myAcCreditNoteM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                myAcCreditNoteM.EInvoiceRegContactNumber_Buyer = myCustomer.EInvoiceRegContactNumber
                ' The e-invoice version is whatever the run's API client reports, the same for
                ' every note in the run.
                myAcCreditNoteM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                ' The document type ID is the fixed text "02" for every note this class builds.
                myAcCreditNoteM.AcEInvoiceDocumentTypeID = "02"
                ' The e-invoice document number is the same as AcCusCreditNoteMID.
                myAcCreditNoteM.EInvoiceDocumentNumber = myAcCreditNoteM.AcCusCreditNoteMID
                myAcCreditNoteM.EInvoiceValidationUUID_Original = String.Empty
                myAcCreditNoteM.EInvoiceCancelReason = String.Empty
                ' EInvoiceDate is date-only, like DocumentDate, while EInvoiceDateTime below adds
                ' a clock time.
                myAcCreditNoteM.EInvoiceDate = myDocumentDate.Date
                ' The date comes from the document and the time of day from the clock at
                ' calculation. For example, a note dated on any day and calculated at 14:05:09
                ' gets that day at 14:05:09.
                myAcCreditNoteM.EInvoiceDateTime = New Date(myDocumentDate.Year, myDocumentDate.Month, myDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)

                myAcCreditNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency comes from company settings, separately from the fixed
                ' AcCurrencyID above. Both the document rate and this rate are 1.
                myAcCreditNoteM.AcEInvoiceCurrencyID = myCompanySetting.AcCurrencyID

                myAcCreditNoteM.EInvoiceCurrencyRate = 1
                myAcCreditNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                myAcCreditNoteM.EInvoiceBillingPeriodStartDate = Nothing
                myAcCreditNoteM.EInvoiceBillingPeriodEndDate = Nothing

                myAcCreditNoteM.AcEInvoiceItemTaxTypeID_Document = "06"  ' By default 06=Not Applicable

                ' These e-invoice totals start at 0. The tax-type amounts, exemption, discount,
                ' fee, rounding, net, tax, excluding, including and payable figures are all
                ' assigned again after the line loop.
                myAcCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcCreditNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myAcCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                myAcCreditNoteM.EInvoiceTotalExcludingTax = 0
                myAcCreditNoteM.EInvoiceTotalIncludingTax = 0
                myAcCreditNoteM.EInvoiceTotalNetAmount = 0
                myAcCreditNoteM.EInvoiceTotalDiscountValue = 0
                myAcCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
                myAcCreditNoteM.EInvoiceTotalTaxAmount = 0
                myAcCreditNoteM.EInvoiceTotalPayableAmount = 0
                myAcCreditNoteM.EInvoiceRoundingAmount = 0
                myAcCreditNoteM.AcEInvoicePaymentModeID = String.Empty
                myAcCreditNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                myAcCreditNoteM.EInvoicePaymentTerms = String.Empty
                myAcCreditNoteM.EInvoicePrePaymentAmount = 0
                myAcCreditNoteM.EInvoicePrePaymentDate = Nothing
                myAcCreditNoteM.EInvoicePrePaymentDateTime = Nothing
                myAcCreditNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                myAcCreditNoteM.EInvoiceBillReferenceNumber = Nothing
                ' No separate shipping recipient is recorded. The flag is "N", billing is marked
                ' the same as shipping, and the recipient name and address fields below stay
                ' empty.
                myAcCreditNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                myAcCreditNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                myAcCreditNoteM.EInvoiceShippingRecipientName = String.Empty
                myAcCreditNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myAcCreditNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myAcCreditNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myAcCreditNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myAcCreditNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myAcCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myAcCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myAcCreditNoteM.EInvoiceShippingRecipientTIN = String.Empty
                myAcCreditNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                ' The recipient defaults "Y" and "BRN" are stored even though the recipient flag
                ' above is "N".
                myAcCreditNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myAcCreditNoteM.EInvoiceShippingRecipientRegType = "BRN"
                myAcCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myAcCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myAcCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myAcCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                myAcCreditNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcCreditNoteM.EInvoiceIncoterms = String.Empty
                myAcCreditNoteM.EInvoiceFreeTradeAgreement = String.Empty
                myAcCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                myAcCreditNoteM.EInvoiceAdditionalDiscountAmount = 0
                myAcCreditNoteM.EInvoiceAdditionalFeeAmount = 0
                myAcCreditNoteM.EInvoiceOtherChargesIsEnabled = "N"
                myAcCreditNoteM.EInvoiceOtherChargesAmount = 0
                myAcCreditNoteM.EInvoiceOtherChargesReason = String.Empty
                ' From here on, the submission, validation, get-submission, cancel and process
                ' fields all start empty, 0 or Nothing, with their error flags set to "N". No
                ' method in this class fills them later.
                myAcCreditNoteM.EInvoiceSubmissionUUID = String.Empty
                myAcCreditNoteM.EInvoiceValidationUUID = String.Empty
                myAcCreditNoteM.EInvoiceValidationDateTime = Nothing
                myAcCreditNoteM.EInvoiceValidationDate = Nothing
                myAcCreditNoteM.EInvoiceValidationLink = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                myAcCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionRequestDate = Nothing

                ' This is for Request Submission by API
                myAcCreditNoteM.EInvoiceSubmissionRequestBy = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionRequestBody = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionResponseDate = Nothing
                myAcCreditNoteM.EInvoiceSubmissionResponseBy = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionResponseBody = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionResponseIsError = "N"
                myAcCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myAcCreditNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty

                ' For Calling Get Submission API
                myAcCreditNoteM.EInvoiceGetSubmissionRequestDate = Nothing

                ' This is for Final Status Process
                myAcCreditNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                myAcCreditNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                ' Unlike the neighbouring body fields, which start as empty strings, this one
                ' starts as Nothing.
                myAcCreditNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                myAcCreditNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                myAcCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty

                myAcCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myAcCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myAcCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myAcCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                myAcCreditNoteM.EInvoiceCancelRequestDate = Nothing
                myAcCreditNoteM.EInvoiceCancelRequestBy = String.Empty
                myAcCreditNoteM.EInvoiceCancelRequestBody = String.Empty
                myAcCreditNoteM.EInvoiceCancelResponseDate = Nothing
                myAcCreditNoteM.EInvoiceCancelResponseBy = String.Empty
                myAcCreditNoteM.EInvoiceCancelResponseBody = String.Empty
                myAcCreditNoteM.EInvoiceCancelResponseIsError = "N"
                myAcCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myAcCreditNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                myAcCreditNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                myAcCreditNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                myAcCreditNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
                myAcCreditNoteM.EInvoiceProcessStamp = 0
                myAcCreditNoteM.EInvoiceProcessName = String.Empty
                myAcCreditNoteM.EInvoiceProcessBy = String.Empty
                myAcCreditNoteM.EInvoiceProcessStartDate = Nothing
                myAcCreditNoteM.EInvoiceProcessEndDate = Nothing
                myAcCreditNoteM.EInvoiceProcessLog = String.Empty
                myAcCreditNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                myAcCreditNoteM.EInvoiceMatchType = String.Empty
                myAcCreditNoteM.EInvoiceMatchDocumentNo = String.Empty
                myAcCreditNoteM.EInvoiceMatchReferenceNumber = String.Empty

                ' Preparing Detail
                Dim myItemCount As Integer = 0
                ' ItemNo and ItemDisplaySeq count from 1 in the order of the rows in
                ' paramCusCreditNoteD.
                For Each DetailRow As DataRow In paramCusCreditNoteD.Rows

                    myItemCount = myItemCount + 1

                    ' ToString turns DBNull into an empty string, so Stock ID, UOM ID and Item
                    ' Remark 1 are never Nothing. The Length checks on ItemRemark1 and
                    ' AcStockUOMID further down rely on that.
                    Dim myAcStockID As String = DetailRow.Item("Stock ID").ToString()
                    Dim myAcStockUOMID As String = DetailRow.Item("UOM ID").ToString()
                    Dim myItemRemark As String = DetailRow.Item("Item Remark 1").ToString()
                    Dim myItemQuantity As Decimal = 0
                    Dim myItemUnitPrice As Decimal = 0

                    Dim myAcDiscountID As String = DetailRow.Item("Discount").ToString()
                    Dim myDiscountAmount As Decimal = 0

                    Dim myIsTaxExclusive As String = "N"
                    Dim myAcClassificationID As String = DetailRow.Item("Classification").ToString()
                    ' This first value is replaced by the check below, so the fallback account is
                    ' used only when the company setting is empty.
                    Dim myAccountNoSales As String = myCompanySetting.AccountNoSales
                    Dim myAcTaxID As String = DetailRow.Item("Tax").ToString()
                    Dim myIsTaxInclusive As Integer = 0
                    Dim myTaxAmount As Decimal = 0

                    ' Convert.ToDecimal reads a text cell with the current culture. A cell it
                    ' cannot parse throws FormatException, and a value outside the Decimal range
                    ' throws OverflowException. The Catch below flags both as convert errors, so
                    ' only this document is skipped.
                    If Not String.IsNullOrEmpty(DetailRow.Item("Quantity").ToString) Then
                        myItemQuantity = Convert.ToDecimal(DetailRow.Item("Quantity"))
                    End If

                    If Not String.IsNullOrEmpty(DetailRow.Item("Unit Price").ToString) Then
                        myItemUnitPrice = Convert.ToDecimal(DetailRow.Item("Unit Price"))
                    End If

                    If Not String.IsNullOrEmpty(DetailRow.Item("Discount").ToString) Then
                        myDiscountAmount = Convert.ToDecimal(DetailRow.Item("Discount"))
                    End If

                    ' When the cell holds a number, Convert.ToInt32 rounds it to the nearest
                    ' integer, with halves going to the even one. So 0.4 and 0.5 both give 0 and
                    ' therefore "N", while 1.5 gives 2 and "Y". Text such as "1.5" throws
                    ' FormatException instead.
                    If Not String.IsNullOrEmpty(DetailRow.Item("TaxInclusive").ToString) Then
                        myIsTaxInclusive = Convert.ToInt32(DetailRow.Item("TaxInclusive"))
                    End If

                    ' Any nonzero TaxInclusive value gives "Y" and zero or an empty cell gives
                    ' "N". This flag is stored in ItemIsGSTInclusive.
                    If myIsTaxInclusive = 0 Then
                        myIsTaxExclusive = "N"
                    Else
                        myIsTaxExclusive = "Y"
                    End If

                    ' TaxAmt is taken as given. ItemGSTPercent stays 0, so no rate is applied or
                    ' checked against this amount.
                    If Not String.IsNullOrEmpty(DetailRow.Item("TaxAmt").ToString) Then
                        myTaxAmount = Convert.ToDecimal(DetailRow.Item("TaxAmt"))
                    End If

                    ' An empty Classification cell falls back to the fixed code "022".
                    If Not String.IsNullOrEmpty(DetailRow.Item("Classification").ToString) Then
                        myAcClassificationID = DetailRow.Item("Classification").ToString()
                    Else
                        myAcClassificationID = "022"
                    End If
                    ' If the company has no sales account set, lines post to the fixed account
                    ' "50030".
                    If Not String.IsNullOrEmpty(myCompanySetting.AccountNoSales) Then
                        myAccountNoSales = myCompanySetting.AccountNoSales
                    Else
                        myAccountNoSales = "50030"
                    End If

                    ' Create Instance Variables
                    Dim myAcCreditNoteD As New AcCusCreditNoteD
                    ' Each line gets a fresh GUID key, unrelated to any value in the sheet.
                    myAcCreditNoteD.AcCusCreditNoteDID = Guid.NewGuid().ToString()
                    ' Each line carries the master's key. DoSaveToDatabase writes it as the detail
                    ' row's AcCusCreditNoteMID, which joins the lines to their note.
                    myAcCreditNoteD.AcCusCreditNoteMID = myAcCreditNoteM.AcCusCreditNoteMID
                    myAcCreditNoteD.ItemNo = myItemCount
                    ' ItemDisplaySeq holds the same count as a Decimal, so the third line gets 3
                    ' in both ItemNo and ItemDisplaySeq.
                    myAcCreditNoteD.ItemDisplaySeq = New Decimal(myItemCount)
                    myAcCreditNoteD.AcCompanyID = LoginCompanyID
                    myAcCreditNoteD.AcStockID = myAcStockID
                    myAcCreditNoteD.AcStockUOMID = myAcStockUOMID
                    myAcCreditNoteD.ItemUnitPrice = myItemUnitPrice
                    ' Quantity and unit price are stored as converted, with no rounding, so a
                    ' quantity of 2.5 is kept as 2.5.
                    myAcCreditNoteD.ItemQuantity = myItemQuantity
                    ' Gross is unit price times quantity, and the Discount column is an amount
                    ' taken off that gross, not a rate. Example: 3 × 12.50 = 37.50, and a discount
                    ' of 2.50 gives an item total of 35.00.
                    myAcCreditNoteD.ItemGrossTotal = myItemUnitPrice * myItemQuantity
                    ' ItemDiscountType holds the discount amount as text, produced by
                    ' Decimal.ToString.
                    myAcCreditNoteD.ItemDiscountType = myDiscountAmount.ToString()
                    myAcCreditNoteD.ItemDiscountAmount = myDiscountAmount
                    ' The discount is subtracted as it stands. For example, a gross of 10.00 with
                    ' a discount of 12.00 gives an item total of -2.00.
                    myAcCreditNoteD.ItemTotalPrice = myAcCreditNoteD.ItemGrossTotal - myAcCreditNoteD.ItemDiscountAmount
                    ' Rate 1 makes every local item amount equal to the item amount.
                    myAcCreditNoteD.ItemCurrencyRate = 1
                    myAcCreditNoteD.ItemLocalGrossTotal = myAcCreditNoteD.ItemGrossTotal * myAcCreditNoteD.ItemCurrencyRate
                    myAcCreditNoteD.ItemLocalDiscountAmount = myAcCreditNoteD.ItemDiscountAmount * myAcCreditNoteD.ItemCurrencyRate
                    myAcCreditNoteD.ItemLocalTotalPrice = myAcCreditNoteD.ItemTotalPrice * myAcCreditNoteD.ItemCurrencyRate
                    ' Item Remark 1 is stored here in full. Only the e-invoice description copy
                    ' further down is cut to 300 characters.
                    myAcCreditNoteD.ItemRemark1 = myItemRemark
                    myAcCreditNoteD.ItemRemark2 = String.Empty
                    ' Lines are saved unmatched: MatchIsActive is "N", match type and document
                    ' number are empty, and MatchItemNo is 0.
                    myAcCreditNoteD.MatchIsActive = "N"
                    myAcCreditNoteD.MatchType = String.Empty
                    myAcCreditNoteD.MatchDocumentNo = String.Empty
                    myAcCreditNoteD.MatchItemNo = 0
                    myAcCreditNoteD.CreateBy = AppicationName
                    myAcCreditNoteD.CreateDate = The_NowDate
                    myAcCreditNoteD.EditBy = AppicationName
                    myAcCreditNoteD.EditDate = The_NowDate
                    myAcCreditNoteD.Stamp = 0  ' This field will be auto-update upon SAVE.
                    ' The Tax column is not carried over. Every line is saved with an empty tax
                    ' ID, whatever the sheet holds.
                    myAcCreditNoteD.AcTaxID = String.Empty
                    myAcCreditNoteD.ItemIsGSTInclusive = myIsTaxExclusive
                    myAcCreditNoteD.ItemIsCapitalGoods = "N"
                    myAcCreditNoteD.ItemGSTPercent = 0
                    ' With-GST and without-GST figures are both copied from the plain price and
                    ' totals, except the total with GST, which adds TaxAmt; the TaxInclusive flag
                    ' does not change them. Example: a line total of 35.00 with TaxAmt 2.80
                    ' stores 37.80 with GST, 35.00 without GST and 2.80 as ItemGSTAmount.
                    myAcCreditNoteD.ItemUnitPriceInput = myAcCreditNoteD.ItemUnitPrice
                    myAcCreditNoteD.ItemUnitPriceWithGST = myAcCreditNoteD.ItemUnitPrice
                    myAcCreditNoteD.ItemUnitPriceWithoutGST = myAcCreditNoteD.ItemUnitPrice
                    myAcCreditNoteD.ItemGrossTotalWithGST = myAcCreditNoteD.ItemGrossTotal
                    myAcCreditNoteD.ItemGrossTotalWithoutGST = myAcCreditNoteD.ItemGrossTotal
                    myAcCreditNoteD.ItemDiscountAmountWithGST = myAcCreditNoteD.ItemDiscountAmount
                    myAcCreditNoteD.ItemDiscountAmountWithoutGST = myAcCreditNoteD.ItemDiscountAmount
                    myAcCreditNoteD.ItemTotalPriceWithGST = myAcCreditNoteD.ItemTotalPrice + myTaxAmount
                    myAcCreditNoteD.ItemTotalPriceWithoutGST = myAcCreditNoteD.ItemTotalPrice
                    myAcCreditNoteD.ItemGSTAmount = myTaxAmount
                    ' ItemLocalGSTAmount equals the TaxAmt because the item currency rate is 1.
                    myAcCreditNoteD.ItemLocalGSTAmount = myTaxAmount * myAcCreditNoteD.ItemCurrencyRate
                    myAcCreditNoteD.ItemLocalGrossTotalWithGST = myAcCreditNoteD.ItemGrossTotalWithGST * myAcCreditNoteD.ItemCurrencyRate
                    myAcCreditNoteD.ItemLocalGrossTotalWithoutGST = myAcCreditNoteD.ItemGrossTotalWithoutGST * myAcCreditNoteD.ItemCurrencyRate
                    myAcCreditNoteD.ItemLocalDiscountAmountWithGST = myAcCreditNoteD.ItemDiscountAmountWithGST * myAcCreditNoteD.ItemCurrencyRate
                    myAcCreditNoteD.ItemLocalDiscountAmountWithoutGST = myAcCreditNoteD.ItemDiscountAmountWithoutGST * myAcCreditNoteD.ItemCurrencyRate
                    myAcCreditNoteD.ItemLocalTotalPriceWithGST = myAcCreditNoteD.ItemTotalPriceWithGST * myAcCreditNoteD.ItemCurrencyRate
                    myAcCreditNoteD.ItemLocalTotalPriceWithoutGST = myAcCreditNoteD.ItemTotalPriceWithoutGST * myAcCreditNoteD.ItemCurrencyRate
                    myAcCreditNoteD.AccountNoItem = myAccountNoSales
                    ' Each line's GST account is the company's GST output control account, set
                    ' even though the GST percent below is 0.
                    myAcCreditNoteD.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                    myAcCreditNoteD.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    myAcCreditNoteD.AcAccountJobID = myCompanySetting.AcAccountJobID
                    myAcCreditNoteD.AcTariffID = String.Empty
                    ' The barcode is the stock ID and UOM joined by an underscore, for example
                    ' "A100_PCS".
                    myAcCreditNoteD.StockBarcode = myAcStockID & "_" & myAcStockUOMID
                    myAcCreditNoteD.ItemRemark3 = String.Empty

                    ' **************************
                    ' e-Invoice Related Process
                    ' **************************
                    myAcCreditNoteD.AcEInvoiceItemClassificationID = myAcClassificationID

                    ' The description is capped at 300 characters. ItemRemark1 comes from
                    ' ToString, so it is never Nothing here.
                    If myAcCreditNoteD.ItemRemark1.Length <= 300 Then
                        myAcCreditNoteD.EInvoiceItemDescription = myAcCreditNoteD.ItemRemark1
                    Else
                        ' Substring(0, 300) keeps characters 0 to 299, so a 350-character remark
                        ' loses its last 50 characters in the description.
                        myAcCreditNoteD.EInvoiceItemDescription = myAcCreditNoteD.ItemRemark1.Substring(0, 300)
                    End If
                    ' The e-invoice unit price is the plain unit price, because the with-GST and
                    ' without-GST prices are both copies of it.
                    myAcCreditNoteD.EInvoiceItemUnitPrice = myAcCreditNoteD.ItemUnitPriceWithoutGST
                    myAcCreditNoteD.AcEInvoiceItemTaxTypeID = "06"  ' By default 06=Not Applicable
                    ' The rate comes from ItemGSTPercent and is therefore 0, while the amount is
                    ' the sheet's TaxAmt, so a line can carry a tax amount with a rate of 0. The
                    ' tax type is fixed at "06" on every line.
                    myAcCreditNoteD.EInvoiceItemTaxRate = myAcCreditNoteD.ItemGSTPercent
                    myAcCreditNoteD.EInvoiceItemTaxAmount = myAcCreditNoteD.ItemGSTAmount
                    myAcCreditNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    myAcCreditNoteD.EInvoiceItemAmountExemptedFromTax = 0
                    ' SubTotal is the gross before discount, and TotalExcludingTax is the total
                    ' after it. With 3 × 12.50 and a discount of 2.50, they are 37.50 and 35.00.
                    myAcCreditNoteD.EInvoiceItemSubTotal = myAcCreditNoteD.ItemGrossTotalWithoutGST
                    myAcCreditNoteD.EInvoiceItemTotalExcludingTax = myAcCreditNoteD.ItemTotalPriceWithoutGST
                    myAcCreditNoteD.EInvoiceItemQuantity = myAcCreditNoteD.ItemQuantity

                    ' Measurement keeps at most the first five characters of the UOM, for example
                    ' "CARTON" becomes "CARTO".
                    If myAcCreditNoteD.AcStockUOMID.Length <= 5 Then
                        myAcCreditNoteD.EInvoiceItemMeasurement = myAcCreditNoteD.AcStockUOMID
                    Else
                        myAcCreditNoteD.EInvoiceItemMeasurement = myAcCreditNoteD.AcStockUOMID.Substring(0, 5)
                    End If

                    ' The discount goes to the e-invoice as an amount with a rate of 0, matching
                    ' the Discount column being an amount rather than a percentage.
                    myAcCreditNoteD.EInvoiceItemDiscountRate = 0

                    myAcCreditNoteD.EInvoiceItemDiscountAmount = myAcCreditNoteD.ItemDiscountAmount

                    myAcCreditNoteD.EInvoiceItemFeeChargeRate = 0
                    myAcCreditNoteD.EInvoiceItemFeeChargeAmount = 0
                    myAcCreditNoteD.EInvoiceItemProductTariffCode = String.Empty
                    myAcCreditNoteD.AcEInvoiceItemOriginCountryID = String.Empty


                    myAcCreditNoteDList.Add(myAcCreditNoteD)

                Next

                ' *****************************************
                ' Calculate Master Total amounts from Detail
                ' *****************************************
                myAcCreditNoteM.DocumentItemGrossTotal = myAcCreditNoteDList.Sum(Function(x) x.ItemGrossTotal)
                ' Each master total is a plain Sum over the lines, with no rounding step. Sum over
                ' an empty list gives 0.
                myAcCreditNoteM.DocumentItemDiscountTotal = myAcCreditNoteDList.Sum(Function(x) x.ItemDiscountAmount)
                myAcCreditNoteM.DocumentItemTotalPrice = myAcCreditNoteDList.Sum(Function(x) x.ItemTotalPrice)
                myAcCreditNoteM.DocumentDiscountType = String.Empty
                myAcCreditNoteM.DocumentDiscountAmount = 0
                ' Net amount is the sum of ItemTotalPriceWithGST, which is ItemTotalPrice plus
                ' the line's TaxAmt. Example: lines of 35.00 with TaxAmt 2.80 and 15.00 with
                ' TaxAmt 1.20 give a net amount of 54.00 and DocumentItemGSTAmount of 4.00.
                myAcCreditNoteM.DocumentNetAmount = myAcCreditNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                ' The cent balance stays 0, so no rounding amount is added between the net amount
                ' and the final amount.
                myAcCreditNoteM.DocumentCentBalance = 0
                myAcCreditNoteM.DocumentFinalAmount = myAcCreditNoteM.DocumentNetAmount
                myAcCreditNoteM.DocumentLocalItemTotalPrice = myAcCreditNoteDList.Sum(Function(x) x.ItemLocalTotalPrice)
                ' The document has no discount of its own, so the local discount amount is 0 as
                ' well.
                myAcCreditNoteM.DocumentLocalDiscountAmount = 0
                ' Local master amounts copy the document amounts because the rate is 1.
                myAcCreditNoteM.DocumentLocalNetAmount = myAcCreditNoteM.DocumentNetAmount
                myAcCreditNoteM.DocumentLocalCentBalance = 0
                myAcCreditNoteM.DocumentLocalFinalAmount = myAcCreditNoteM.DocumentNetAmount
                ' The with-GST gross and discount sums equal the without-GST ones, because each
                ' line copies the same value into both. Only the total price with GST differs, by
                ' the summed TaxAmt.
                myAcCreditNoteM.DocumentItemGrossTotalWithGST = myAcCreditNoteDList.Sum(Function(x) x.ItemGrossTotalWithGST)
                myAcCreditNoteM.DocumentItemGrossTotalWithoutGST = myAcCreditNoteDList.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myAcCreditNoteM.DocumentItemDiscountAmountWithGST = myAcCreditNoteDList.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myAcCreditNoteM.DocumentItemDiscountAmountWithoutGST = myAcCreditNoteDList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myAcCreditNoteM.DocumentItemTotalPriceWithGST = myAcCreditNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcCreditNoteM.DocumentItemTotalPriceWithoutGST = myAcCreditNoteDList.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                myAcCreditNoteM.DocumentItemGSTAmount = myAcCreditNoteDList.Sum(Function(x) x.ItemGSTAmount)
                myAcCreditNoteM.DocumentItemLocalGSTAmount = myAcCreditNoteDList.Sum(Function(x) x.ItemLocalGSTAmount)
                myAcCreditNoteM.DocumentLocalItemGrossTotal = myAcCreditNoteDList.Sum(Function(x) x.ItemLocalGrossTotal)
                myAcCreditNoteM.DocumentLocalItemGrossTotalWithGST = myAcCreditNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myAcCreditNoteM.DocumentLocalItemGrossTotalWithoutGST = myAcCreditNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myAcCreditNoteM.DocumentLocalItemDiscountTotalWithGST = myAcCreditNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myAcCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST = myAcCreditNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                ' *****************************************
                ' e-Invoice Related Process
                ' *****************************************
                myAcCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ' Set to an empty string here, replacing the Nothing given with the other
                ' e-invoice defaults, so an empty string is what gets saved.
                myAcCreditNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcCreditNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' The total discount is the sum of line discounts. There is no document-level
                ' discount, since DocumentDiscountAmount is 0.
                myAcCreditNoteM.EInvoiceTotalDiscountValue = myAcCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                myAcCreditNoteM.EInvoiceTotalFeeChargeAmount = 0
                myAcCreditNoteM.EInvoiceRoundingAmount = 0
                ' The e-invoice net amount excludes tax. It is the sum of line totals after
                ' discount, which is 50.00 for the example lines above.
                myAcCreditNoteM.EInvoiceTotalNetAmount = myAcCreditNoteM.DocumentItemTotalPriceWithoutGST   ' Changed on 7-Sep-2023 To calculate At Master Level
                ' The e-invoice tax total is the summed TaxAmt of the lines, 4.00 in the same
                ' example.
                myAcCreditNoteM.EInvoiceTotalTaxAmount = myAcCreditNoteM.DocumentItemGSTAmount ' Changed on 7-Sep-2023 To calculate At Master Level
                ' DocumentDiscountAmount is set to 0 above, so this equals
                ' DocumentItemTotalPriceWithoutGST.
                myAcCreditNoteM.EInvoiceTotalExcludingTax = myAcCreditNoteM.DocumentItemTotalPriceWithoutGST - myAcCreditNoteM.DocumentDiscountAmount  ' Changed on 7-Sep-2023 To calculate At Master Level
                ' Continuing the example, excluding tax is 50.00 and including tax is 50.00 + 4.00
                ' = 54.00.
                myAcCreditNoteM.EInvoiceTotalIncludingTax = myAcCreditNoteM.EInvoiceTotalExcludingTax + myAcCreditNoteM.DocumentItemGSTAmount  ' Changed on 7-Sep-2023 To calculate At Master Level
                ' Payable equals DocumentFinalAmount, which equals DocumentNetAmount.
                myAcCreditNoteM.EInvoiceTotalPayableAmount = myAcCreditNoteM.DocumentFinalAmount

                ' **************************
                ' Assigning for Output
                ' **************************
                paramAcCusCreditNoteM = myAcCreditNoteM
                paramAcCusCreditNoteD = myAcCreditNoteDList

            Next  ' Next Master

            ' Reached only when every header and line row has been converted and built without an
            ' exception.
            bol_result = True

        Catch ex As Exception
            ' A date or amount that does not convert fails only this document; any other
            ' exception stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                ' This flag is the only signal that tells a convert error apart from any other
                ' failure. DoSyncData reads it after a False result and clears it.
                Me.isHasError = True
            End If
            ' The message is the exception's own text, with no document number added. DoSyncData
            ' adds the number when it logs a convert error.
            paramError = ex.Message

            bol_result = False
        End Try


        Return bol_result
    End Function
    ''' <summary>
    ''' Inserts one master row and its detail rows through SqlCommandBuilder on a new connection,
    ''' in one transaction. Any exception is returned as False with its message in paramError.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramMyAcCusCreditNoteD As List(Of AcCusCreditNoteD), ByRef paramError As String, ByRef paramAcCusCreditNoteMFromExcel As DataTable) As Boolean
        ' Set True only after the Using block ends normally, which is after Commit has returned.
        ' Any exception while filling, building rows, updating or committing leaves it False.
        Dim myresult As Boolean = False
        ' WHERE 1 = 2 returns no rows but the full column schema, so Fill yields empty tables
        ' whose columns match the database. Every column name assigned below must exist there, or
        ' the assignment throws.
        Dim strSql_AcCusCreditNoteM As String = "SELECT * FROM AcCusCreditNoteM WHERE 1 = 2"
        Dim strSql_AcCusCreditNoteD As String = "SELECT * FROM AcCusCreditNoteD WHERE 1 = 2"

        Try
            ' This local myConnection hides the class field of the same name inside the Using
            ' block. The save therefore never touches the connection DoCalculate used to load the
            ' customer.
            Using myConnection As New SqlConnection(Me.myDBConnection.DBConnectionString())

                Dim myCMDBuilder_AcCusCreditNoteM As SqlDataAdapter
                Dim myCMDBuilder_AcCusCreditNoteD As SqlDataAdapter

                myCMDBuilder_AcCusCreditNoteM = New SqlDataAdapter(strSql_AcCusCreditNoteM, myConnection)
                ' The builder derives the INSERT command from this single-table SELECT when Update
                ' is called.
                Dim AcCusCreditNoteMBuilder = New SqlCommandBuilder(myCMDBuilder_AcCusCreditNoteM)

                myCMDBuilder_AcCusCreditNoteD = New SqlDataAdapter(strSql_AcCusCreditNoteD, myConnection)
                Dim AcCusCreditNoteDBuilder = New SqlCommandBuilder(myCMDBuilder_AcCusCreditNoteD)

                ' The DataTable names are labels only. The adapters take the target tables from
                ' their SELECT text.
                Dim dtAcCusCreditNoteM As New DataTable("AcCusCreditNoteM")
                ' Fill opens and closes the connection itself. It is opened before the two updates
                ' so that both run in one transaction.
                myCMDBuilder_AcCusCreditNoteM.Fill(dtAcCusCreditNoteM)

                Dim dtAcCusCreditNoteD As New DataTable("AcCusCreditNoteD")
                ' Filled with the detail schema only, so the rows added below are the only rows
                ' this table holds and the only ones Update inserts.
                myCMDBuilder_AcCusCreditNoteD.Fill(dtAcCusCreditNoteD)

                ' ADD MASTER
                Dim drmasterRows As DataRow

                ' NewRow gives a row with the table's columns and default values. A column not
                ' assigned below keeps its DataColumn default in the insert.
                drmasterRows = dtAcCusCreditNoteM.NewRow()
                drmasterRows("AcCusCreditNoteMID") = paramMyAcCusCreditNoteM.AcCusCreditNoteMID
                drmasterRows("AcCustomerID") = paramMyAcCusCreditNoteM.AcCustomerID
                drmasterRows("AcLocationID") = paramMyAcCusCreditNoteM.AcLocationID
                ' DocumentDate holds the date-only value set in DoCalculate.
                drmasterRows("DocumentDate") = paramMyAcCusCreditNoteM.DocumentDate
                ' An empty term is saved as "CASH" and an empty salesman as "NA".
                drmasterRows("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcTermID), "CASH", paramMyAcCusCreditNoteM.AcTermID)
                drmasterRows("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcSalesmanID), "NA", paramMyAcCusCreditNoteM.AcSalesmanID)
                drmasterRows("DocumentItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentItemGrossTotal
                drmasterRows("DocumentItemDiscountTotal") = paramMyAcCusCreditNoteM.DocumentItemDiscountTotal
                drmasterRows("DocumentItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentItemTotalPrice
                drmasterRows("DocumentDiscountType") = paramMyAcCusCreditNoteM.DocumentDiscountType
                drmasterRows("DocumentDiscountAmount") = paramMyAcCusCreditNoteM.DocumentDiscountAmount
                drmasterRows("DocumentNetAmount") = paramMyAcCusCreditNoteM.DocumentNetAmount
                drmasterRows("DocumentCentBalance") = paramMyAcCusCreditNoteM.DocumentCentBalance
                drmasterRows("DocumentFinalAmount") = paramMyAcCusCreditNoteM.DocumentFinalAmount
                drmasterRows("AcCurrencyID") = paramMyAcCusCreditNoteM.AcCurrencyID
                drmasterRows("CurrencyRate") = paramMyAcCusCreditNoteM.CurrencyRate
                drmasterRows("DocumentLocalItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentLocalItemTotalPrice
                drmasterRows("DocumentLocalDiscountAmount") = paramMyAcCusCreditNoteM.DocumentLocalDiscountAmount
                drmasterRows("DocumentLocalNetAmount") = paramMyAcCusCreditNoteM.DocumentLocalNetAmount
                drmasterRows("DocumentLocalCentBalance") = paramMyAcCusCreditNoteM.DocumentLocalCentBalance
                drmasterRows("DocumentLocalFinalAmount") = paramMyAcCusCreditNoteM.DocumentLocalFinalAmount
                drmasterRows("RefDocumentNo") = paramMyAcCusCreditNoteM.RefDocumentNo
                drmasterRows("DocumentRemark") = paramMyAcCusCreditNoteM.DocumentRemark
                drmasterRows("ExtraRemark1") = paramMyAcCusCreditNoteM.ExtraRemark1
                drmasterRows("ExtraRemark2") = paramMyAcCusCreditNoteM.ExtraRemark2
                drmasterRows("ExtraRemark3") = paramMyAcCusCreditNoteM.ExtraRemark3
                drmasterRows("ExtraRemark4") = paramMyAcCusCreditNoteM.ExtraRemark4
                drmasterRows("DocumentNote") = paramMyAcCusCreditNoteM.DocumentNote
                drmasterRows("IsCancel") = paramMyAcCusCreditNoteM.IsCancel
                drmasterRows("DocumentYourReference") = paramMyAcCusCreditNoteM.DocumentYourReference
                drmasterRows("ShipToRemark") = paramMyAcCusCreditNoteM.ShipToRemark
                drmasterRows("ShipToShipVia") = paramMyAcCusCreditNoteM.ShipToShipVia
                drmasterRows("ShipToAddress1") = paramMyAcCusCreditNoteM.ShipToAddress1
                drmasterRows("ShipToAddress2") = paramMyAcCusCreditNoteM.ShipToAddress2
                drmasterRows("ShipToAddress3") = paramMyAcCusCreditNoteM.ShipToAddress3
                drmasterRows("ShipToAddress4") = paramMyAcCusCreditNoteM.ShipToAddress4
                drmasterRows("ShipToPhone1") = paramMyAcCusCreditNoteM.ShipToPhone1
                drmasterRows("ShipToPhone2") = paramMyAcCusCreditNoteM.ShipToPhone2
                drmasterRows("ShipToFax") = paramMyAcCusCreditNoteM.ShipToFax
                drmasterRows("ShipToContact1") = paramMyAcCusCreditNoteM.ShipToContact1
                drmasterRows("ShipToContact2") = paramMyAcCusCreditNoteM.ShipToContact2
                drmasterRows("ShipToAttention") = paramMyAcCusCreditNoteM.ShipToAttention
                drmasterRows("CreateBy") = paramMyAcCusCreditNoteM.CreateBy
                drmasterRows("CreateDate") = paramMyAcCusCreditNoteM.CreateDate
                drmasterRows("EditBy") = paramMyAcCusCreditNoteM.EditBy
                drmasterRows("EditDate") = paramMyAcCusCreditNoteM.EditDate
                drmasterRows("Stamp") = paramMyAcCusCreditNoteM.Stamp
                drmasterRows("AcCountryID") = paramMyAcCusCreditNoteM.AcCountryID
                drmasterRows("AcCompanyID") = paramMyAcCusCreditNoteM.AcCompanyID
                drmasterRows("IsEnableGST") = paramMyAcCusCreditNoteM.IsEnableGST
                drmasterRows("DocumentItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithGST
                drmasterRows("DocumentItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST
                drmasterRows("DocumentItemDiscountAmountWithGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithGST
                drmasterRows("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST
                drmasterRows("DocumentItemTotalPriceWithGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithGST
                drmasterRows("DocumentItemTotalPriceWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST
                drmasterRows("DocumentItemGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemGSTAmount
                drmasterRows("DocumentItemLocalGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemLocalGSTAmount
                drmasterRows("DocumentLocalItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotal
                drmasterRows("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST
                drmasterRows("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                drmasterRows("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                drmasterRows("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                drmasterRows("AccountNoTrade") = paramMyAcCusCreditNoteM.AccountNoTrade
                drmasterRows("AcAccountDepartmentID") = paramMyAcCusCreditNoteM.AcAccountDepartmentID
                drmasterRows("AcAccountJobID") = paramMyAcCusCreditNoteM.AcAccountJobID
                drmasterRows("AccountNoDiscount") = paramMyAcCusCreditNoteM.AccountNoDiscount
                drmasterRows("AccountNoTax") = paramMyAcCusCreditNoteM.AccountNoTax
                drmasterRows("IsRoundCent") = paramMyAcCusCreditNoteM.IsRoundCent
                drmasterRows("ExportDeclarationNumber") = paramMyAcCusCreditNoteM.ExportDeclarationNumber
                drmasterRows("IsEnableSVT") = paramMyAcCusCreditNoteM.IsEnableSVT
                drmasterRows("IsEnableSLT") = paramMyAcCusCreditNoteM.IsEnableSLT
                drmasterRows("SSTExemptionCertNumber") = paramMyAcCusCreditNoteM.SSTExemptionCertNumber
                drmasterRows("AcShippingMethodID") = paramMyAcCusCreditNoteM.AcShippingMethodID
                drmasterRows("IsEnableEInvoiceMYS") = paramMyAcCusCreditNoteM.IsEnableEInvoiceMYS
                drmasterRows("AcEInvoiceDocumentFlowID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentFlowID
                drmasterRows("AcEInvoiceDocumentStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentStatusID
                drmasterRows("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID
                ' An unset date is written as DBNull, so the column is stored as NULL.
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drmasterRows("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    ' DoCalculate sets this date and the others in this group to Nothing, so for
                    ' imported notes the Else branch is not taken and the column is written as
                    ' NULL.
                    drmasterRows("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    drmasterRows("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drmasterRows("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    drmasterRows("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    drmasterRows("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drmasterRows("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drmasterRows("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    drmasterRows("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drmasterRows("EInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    drmasterRows("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    drmasterRows("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    drmasterRows("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    drmasterRows("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    drmasterRows("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    drmasterRows("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    drmasterRows("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    drmasterRows("EInvoiceEligibleCancelDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    drmasterRows("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    drmasterRows("EInvoiceEligibleCancelDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo
                End If
                drmasterRows("IsConsolidatedEInvoice") = paramMyAcCusCreditNoteM.IsConsolidatedEInvoice
                drmasterRows("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated
                drmasterRows("EInvoiceRegName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegName_Supplier
                drmasterRows("EInvoiceRegName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegName_Buyer
                drmasterRows("EInvoiceRegTIN_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Supplier
                drmasterRows("EInvoiceRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Supplier
                drmasterRows("EInvoiceSupplierIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceSupplierIsMalaysian
                drmasterRows("EInvoiceSupplierRegType") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegType
                drmasterRows("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                drmasterRows("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                drmasterRows("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN
                drmasterRows("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                drmasterRows("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier
                drmasterRows("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                drmasterRows("EInvoiceRegEmail_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Supplier
                drmasterRows("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                drmasterRows("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                drmasterRows("EInvoiceRegTIN_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Buyer
                drmasterRows("EInvoiceRegNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Buyer
                drmasterRows("EInvoiceBuyerIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceBuyerIsMalaysian
                drmasterRows("EInvoiceBuyerRegType") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegType
                drmasterRows("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                drmasterRows("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                drmasterRows("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN
                drmasterRows("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY
                drmasterRows("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Buyer
                drmasterRows("EInvoiceRegEmail_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Buyer
                drmasterRows("EInvoiceAddressLine0_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Supplier
                drmasterRows("EInvoiceAddressLine1_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Supplier
                drmasterRows("EInvoiceAddressLine2_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Supplier
                drmasterRows("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier
                drmasterRows("EInvoiceAddressCityName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Supplier
                drmasterRows("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier
                drmasterRows("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier
                drmasterRows("EInvoiceAddressLine0_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Buyer
                drmasterRows("EInvoiceAddressLine1_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Buyer
                drmasterRows("EInvoiceAddressLine2_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Buyer
                drmasterRows("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Buyer
                drmasterRows("EInvoiceAddressCityName_Buyer") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Buyer
                drmasterRows("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Buyer
                drmasterRows("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Buyer
                drmasterRows("EInvoiceRegContactNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier
                drmasterRows("EInvoiceRegContactNumber_Buyer") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Buyer
                drmasterRows("EInvoiceVersion") = paramMyAcCusCreditNoteM.EInvoiceVersion
                drmasterRows("AcEInvoiceDocumentTypeID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentTypeID
                drmasterRows("EInvoiceDocumentNumber") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber
                drmasterRows("EInvoiceValidationUUID_Original") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID_Original
                drmasterRows("EInvoiceCancelReason") = paramMyAcCusCreditNoteM.EInvoiceCancelReason
                drmasterRows("EInvoiceDate") = paramMyAcCusCreditNoteM.EInvoiceDate
                drmasterRows("EInvoiceDateTime") = paramMyAcCusCreditNoteM.EInvoiceDateTime
                drmasterRows("EInvoiceIssuerDigitalSignature") = paramMyAcCusCreditNoteM.EInvoiceIssuerDigitalSignature
                drmasterRows("AcEInvoiceCurrencyID") = paramMyAcCusCreditNoteM.AcEInvoiceCurrencyID
                drmasterRows("EInvoiceCurrencyRate") = paramMyAcCusCreditNoteM.EInvoiceCurrencyRate
                drmasterRows("AcEInvoiceBillingFrequencyID") = paramMyAcCusCreditNoteM.AcEInvoiceBillingFrequencyID
                If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    drmasterRows("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    drmasterRows("EInvoiceBillingPeriodStartDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    drmasterRows("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    drmasterRows("EInvoiceBillingPeriodEndDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate
                End If
                drmasterRows("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                drmasterRows("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                drmasterRows("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                drmasterRows("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                drmasterRows("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                drmasterRows("EInvoiceTotalExcludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalExcludingTax
                drmasterRows("EInvoiceTotalIncludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalIncludingTax
                drmasterRows("EInvoiceTotalNetAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalNetAmount
                drmasterRows("EInvoiceTotalDiscountValue") = paramMyAcCusCreditNoteM.EInvoiceTotalDiscountValue
                drmasterRows("EInvoiceTotalFeeChargeAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount
                drmasterRows("EInvoiceTotalTaxAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalTaxAmount
                drmasterRows("EInvoiceTotalPayableAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalPayableAmount
                drmasterRows("EInvoiceRoundingAmount") = paramMyAcCusCreditNoteM.EInvoiceRoundingAmount
                drmasterRows("AcEInvoicePaymentModeID") = paramMyAcCusCreditNoteM.AcEInvoicePaymentModeID
                drmasterRows("EInvoiceSupplierBankAccountNumber") = paramMyAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber
                drmasterRows("EInvoicePaymentTerms") = paramMyAcCusCreditNoteM.EInvoicePaymentTerms
                drmasterRows("EInvoicePrePaymentAmount") = paramMyAcCusCreditNoteM.EInvoicePrePaymentAmount
                If paramMyAcCusCreditNoteM.EInvoicePrePaymentDate Is Nothing Then
                    drmasterRows("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    drmasterRows("EInvoicePrePaymentDate") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    drmasterRows("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    drmasterRows("EInvoicePrePaymentDateTime") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime
                End If
                drmasterRows("EInvoicePrePaymentReferenceNumber") = paramMyAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber
                drmasterRows("EInvoiceBillReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceBillReferenceNumber
                drmasterRows("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable
                drmasterRows("EInvoiceIsBillingSameAsShipping") = paramMyAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping
                drmasterRows("EInvoiceShippingRecipientName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientName
                drmasterRows("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0
                drmasterRows("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1
                drmasterRows("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2
                drmasterRows("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                drmasterRows("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName
                drmasterRows("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                drmasterRows("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                drmasterRows("EInvoiceShippingRecipientTIN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientTIN
                drmasterRows("EInvoiceShippingRecipientRegNumber") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber
                drmasterRows("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                drmasterRows("EInvoiceShippingRecipientRegType") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegType
                drmasterRows("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                drmasterRows("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drmasterRows("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                drmasterRows("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                drmasterRows("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber
                drmasterRows("EInvoiceIncoterms") = paramMyAcCusCreditNoteM.EInvoiceIncoterms
                drmasterRows("EInvoiceFreeTradeAgreement") = paramMyAcCusCreditNoteM.EInvoiceFreeTradeAgreement
                drmasterRows("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                drmasterRows("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                drmasterRows("EInvoiceAdditionalDiscountAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount
                drmasterRows("EInvoiceAdditionalFeeAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalFeeAmount
                drmasterRows("EInvoiceOtherChargesIsEnabled") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled
                drmasterRows("EInvoiceOtherChargesAmount") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesAmount
                drmasterRows("EInvoiceOtherChargesReason") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesReason
                drmasterRows("EInvoiceSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionUUID
                drmasterRows("EInvoiceValidationUUID") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID
                If paramMyAcCusCreditNoteM.EInvoiceValidationDateTime Is Nothing Then
                    drmasterRows("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    drmasterRows("EInvoiceValidationDateTime") = paramMyAcCusCreditNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusCreditNoteM.EInvoiceValidationDate Is Nothing Then
                    drmasterRows("EInvoiceValidationDate") = DBNull.Value
                Else
                    drmasterRows("EInvoiceValidationDate") = paramMyAcCusCreditNoteM.EInvoiceValidationDate
                End If
                drmasterRows("EInvoiceValidationLink") = paramMyAcCusCreditNoteM.EInvoiceValidationLink
                drmasterRows("EInvoiceSubmissionDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID
                drmasterRows("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                drmasterRows("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                drmasterRows("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                drmasterRows("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drmasterRows("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                drmasterRows("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    drmasterRows("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    drmasterRows("EInvoiceSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate
                End If
                drmasterRows("EInvoiceSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBy
                drmasterRows("EInvoiceSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    drmasterRows("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    drmasterRows("EInvoiceSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate
                End If
                drmasterRows("EInvoiceSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBy
                drmasterRows("EInvoiceSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBody
                drmasterRows("EInvoiceSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseIsError
                drmasterRows("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                drmasterRows("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode
                drmasterRows("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                drmasterRows("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                drmasterRows("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    drmasterRows("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    drmasterRows("EInvoiceGetSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate
                End If
                drmasterRows("EInvoiceGetSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy
                drmasterRows("EInvoiceGetSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    drmasterRows("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    drmasterRows("EInvoiceGetSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate
                End If
                drmasterRows("EInvoiceGetSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy
                drmasterRows("EInvoiceGetSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody
                drmasterRows("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError
                drmasterRows("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drmasterRows("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                drmasterRows("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                drmasterRows("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                drmasterRows("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                drmasterRows("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                drmasterRows("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    drmasterRows("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    drmasterRows("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                drmasterRows("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                drmasterRows("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                drmasterRows("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drmasterRows("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                drmasterRows("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                drmasterRows("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                drmasterRows("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drmasterRows("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drmasterRows("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drmasterRows("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drmasterRows("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    drmasterRows("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    drmasterRows("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    drmasterRows("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    drmasterRows("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    drmasterRows("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    drmasterRows("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                drmasterRows("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drmasterRows("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drmasterRows("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drmasterRows("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                drmasterRows("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    drmasterRows("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    drmasterRows("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    drmasterRows("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    drmasterRows("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                drmasterRows("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                drmasterRows("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    drmasterRows("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    drmasterRows("EInvoiceCancelRequestDate") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate
                End If
                drmasterRows("EInvoiceCancelRequestBy") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBy
                drmasterRows("EInvoiceCancelRequestBody") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBody
                If paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    drmasterRows("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    drmasterRows("EInvoiceCancelResponseDate") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate
                End If
                drmasterRows("EInvoiceCancelResponseBy") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBy
                drmasterRows("EInvoiceCancelResponseBody") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBody
                drmasterRows("EInvoiceCancelResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseIsError
                drmasterRows("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                drmasterRows("EInvoiceCancelResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorCode
                drmasterRows("EInvoiceCancelResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage
                drmasterRows("EInvoiceCancelResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget
                drmasterRows("EInvoiceCancelResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails
                drmasterRows("EInvoiceProcessStamp") = paramMyAcCusCreditNoteM.EInvoiceProcessStamp
                drmasterRows("EInvoiceProcessName") = paramMyAcCusCreditNoteM.EInvoiceProcessName
                drmasterRows("EInvoiceProcessBy") = paramMyAcCusCreditNoteM.EInvoiceProcessBy
                If paramMyAcCusCreditNoteM.EInvoiceProcessStartDate Is Nothing Then
                    drmasterRows("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    drmasterRows("EInvoiceProcessStartDate") = paramMyAcCusCreditNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusCreditNoteM.EInvoiceProcessEndDate Is Nothing Then
                    drmasterRows("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    drmasterRows("EInvoiceProcessEndDate") = paramMyAcCusCreditNoteM.EInvoiceProcessEndDate
                End If
                drmasterRows("EInvoiceProcessLog") = paramMyAcCusCreditNoteM.EInvoiceProcessLog
                drmasterRows("EInvoiceSEPSelfServiceUrl") = paramMyAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl
                drmasterRows("EInvoiceMatchType") = paramMyAcCusCreditNoteM.EInvoiceMatchType
                drmasterRows("EInvoiceMatchDocumentNo") = paramMyAcCusCreditNoteM.EInvoiceMatchDocumentNo
                drmasterRows("EInvoiceMatchReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceMatchReferenceNumber

                ' Rows.Add puts the row in the Added state, which is what makes Update issue an
                ' INSERT for it rather than an UPDATE.
                dtAcCusCreditNoteM.Rows.Add(drmasterRows)

                ' ADD DETAIL
                Dim drdetailRows As DataRow

                ' One detail row per line, in list order. An empty list leaves the detail table
                ' empty, and its Update then inserts nothing.
                For Each myRec As AcCusCreditNoteD In paramMyAcCusCreditNoteD
                    drdetailRows = dtAcCusCreditNoteD.NewRow()
                    ' The GUID made in DoCalculate is the detail key, so every save produces new
                    ' detail keys, even for the same sheet row.
                    drdetailRows("AcCusCreditNoteDID") = myRec.AcCusCreditNoteDID
                    drdetailRows("AcCusCreditNoteMID") = myRec.AcCusCreditNoteMID
                    drdetailRows("ItemNo") = myRec.ItemNo
                    drdetailRows("ItemDisplaySeq") = myRec.ItemDisplaySeq
                    drdetailRows("AcCompanyID") = myRec.AcCompanyID
                    drdetailRows("AcStockID") = myRec.AcStockID
                    drdetailRows("AcStockUOMID") = myRec.AcStockUOMID
                    drdetailRows("ItemUnitPrice") = myRec.ItemUnitPrice
                    drdetailRows("ItemQuantity") = myRec.ItemQuantity
                    drdetailRows("ItemGrossTotal") = myRec.ItemGrossTotal
                    ' The If(... Is Nothing, DBNull.Value, ...) pattern maps Nothing to NULL for
                    ' detail columns that may be unset.
                    drdetailRows("ItemDiscountType") = If(myRec.ItemDiscountType Is Nothing, DBNull.Value, myRec.ItemDiscountType)
                    drdetailRows("ItemDiscountAmount") = myRec.ItemDiscountAmount
                    drdetailRows("ItemTotalPrice") = myRec.ItemTotalPrice
                    drdetailRows("ItemCurrencyRate") = myRec.ItemCurrencyRate
                    drdetailRows("ItemLocalGrossTotal") = myRec.ItemLocalGrossTotal
                    drdetailRows("ItemLocalDiscountAmount") = myRec.ItemLocalDiscountAmount
                    drdetailRows("ItemLocalTotalPrice") = myRec.ItemLocalTotalPrice
                    drdetailRows("ItemRemark1") = If(myRec.ItemRemark1 Is Nothing, DBNull.Value, myRec.ItemRemark1)
                    drdetailRows("ItemRemark2") = If(myRec.ItemRemark2 Is Nothing, DBNull.Value, myRec.ItemRemark2)
                    drdetailRows("MatchIsActive") = myRec.MatchIsActive
                    drdetailRows("MatchType") = If(myRec.MatchType Is Nothing, DBNull.Value, myRec.MatchType)
                    drdetailRows("MatchDocumentNo") = If(myRec.MatchDocumentNo Is Nothing, DBNull.Value, myRec.MatchDocumentNo)
                    drdetailRows("MatchItemNo") = myRec.MatchItemNo
                    drdetailRows("CreateBy") = If(myRec.CreateBy Is Nothing, DBNull.Value, myRec.CreateBy)
                    drdetailRows("CreateDate") = If(myRec.CreateDate Is Nothing, DBNull.Value, myRec.CreateDate)
                    drdetailRows("EditBy") = If(myRec.EditBy Is Nothing, DBNull.Value, myRec.EditBy)
                    drdetailRows("EditDate") = If(myRec.EditDate Is Nothing, DBNull.Value, myRec.EditDate)
                    drdetailRows("Stamp") = myRec.Stamp
                    drdetailRows("AcTaxID") = If(myRec.AcTaxID Is Nothing, DBNull.Value, myRec.AcTaxID)
                    drdetailRows("ItemIsGSTInclusive") = myRec.ItemIsGSTInclusive
                    drdetailRows("ItemIsCapitalGoods") = myRec.ItemIsCapitalGoods
                    drdetailRows("ItemGSTPercent") = myRec.ItemGSTPercent
                    drdetailRows("ItemUnitPriceInput") = myRec.ItemUnitPriceInput
                    drdetailRows("ItemUnitPriceWithGST") = myRec.ItemUnitPriceWithGST
                    drdetailRows("ItemUnitPriceWithoutGST") = myRec.ItemUnitPriceWithoutGST
                    drdetailRows("ItemGrossTotalWithGST") = myRec.ItemGrossTotalWithGST
                    drdetailRows("ItemGrossTotalWithoutGST") = myRec.ItemGrossTotalWithoutGST
                    drdetailRows("ItemDiscountAmountWithGST") = myRec.ItemDiscountAmountWithGST
                    drdetailRows("ItemDiscountAmountWithoutGST") = myRec.ItemDiscountAmountWithoutGST
                    drdetailRows("ItemTotalPriceWithGST") = myRec.ItemTotalPriceWithGST
                    drdetailRows("ItemTotalPriceWithoutGST") = myRec.ItemTotalPriceWithoutGST
                    drdetailRows("ItemGSTAmount") = myRec.ItemGSTAmount
                    drdetailRows("ItemLocalGSTAmount") = myRec.ItemLocalGSTAmount
                    drdetailRows("ItemLocalGrossTotalWithGST") = myRec.ItemLocalGrossTotalWithGST
                    drdetailRows("ItemLocalGrossTotalWithoutGST") = myRec.ItemLocalGrossTotalWithoutGST
                    drdetailRows("ItemLocalDiscountAmountWithGST") = myRec.ItemLocalDiscountAmountWithGST
                    drdetailRows("ItemLocalDiscountAmountWithoutGST") = myRec.ItemLocalDiscountAmountWithoutGST
                    drdetailRows("ItemLocalTotalPriceWithGST") = myRec.ItemLocalTotalPriceWithGST
                    drdetailRows("ItemLocalTotalPriceWithoutGST") = myRec.ItemLocalTotalPriceWithoutGST
                    drdetailRows("AccountNoItem") = myRec.AccountNoItem
                    drdetailRows("AccountNoGST") = myRec.AccountNoGST
                    drdetailRows("AcAccountDepartmentID") = myRec.AcAccountDepartmentID
                    drdetailRows("AcAccountJobID") = myRec.AcAccountJobID
                    drdetailRows("AcTariffID") = If(myRec.AcTariffID Is Nothing, DBNull.Value, myRec.AcTariffID)
                    drdetailRows("StockBarcode") = If(myRec.StockBarcode Is Nothing, DBNull.Value, myRec.StockBarcode)
                    drdetailRows("ItemRemark3") = If(myRec.ItemRemark3 Is Nothing, DBNull.Value, myRec.ItemRemark3)
                    drdetailRows("AcEInvoiceItemClassificationID") = If(myRec.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myRec.AcEInvoiceItemClassificationID)
                    ' The description has no Nothing check. DoCalculate always sets it from
                    ' ItemRemark1, which is never Nothing.
                    drdetailRows("EInvoiceItemDescription") = myRec.EInvoiceItemDescription
                    drdetailRows("EInvoiceItemUnitPrice") = myRec.EInvoiceItemUnitPrice
                    drdetailRows("AcEInvoiceItemTaxTypeID") = myRec.AcEInvoiceItemTaxTypeID
                    drdetailRows("EInvoiceItemTaxRate") = myRec.EInvoiceItemTaxRate
                    drdetailRows("EInvoiceItemTaxAmount") = myRec.EInvoiceItemTaxAmount
                    drdetailRows("EInvoiceItemTaxExemptionDetails") = If(myRec.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myRec.EInvoiceItemTaxExemptionDetails)
                    drdetailRows("EInvoiceItemAmountExemptedFromTax") = myRec.EInvoiceItemAmountExemptedFromTax
                    drdetailRows("EInvoiceItemSubTotal") = myRec.EInvoiceItemSubTotal
                    drdetailRows("EInvoiceItemTotalExcludingTax") = myRec.EInvoiceItemTotalExcludingTax
                    drdetailRows("EInvoiceItemQuantity") = myRec.EInvoiceItemQuantity
                    drdetailRows("EInvoiceItemMeasurement") = If(myRec.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myRec.EInvoiceItemMeasurement)
                    drdetailRows("EInvoiceItemDiscountRate") = myRec.EInvoiceItemDiscountRate
                    drdetailRows("EInvoiceItemDiscountAmount") = myRec.EInvoiceItemDiscountAmount
                    drdetailRows("EInvoiceItemFeeChargeRate") = myRec.EInvoiceItemFeeChargeRate
                    drdetailRows("EInvoiceItemFeeChargeAmount") = myRec.EInvoiceItemFeeChargeAmount
                    drdetailRows("EInvoiceItemProductTariffCode") = If(myRec.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myRec.EInvoiceItemProductTariffCode)
                    drdetailRows("AcEInvoiceItemOriginCountryID") = If(myRec.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myRec.AcEInvoiceItemOriginCountryID)

                    dtAcCusCreditNoteD.Rows.Add(drdetailRows)

                Next

                ' The master is written before its details, because the details carry its
                ' AcCusCreditNoteMID. Both run in one transaction, so if the detail insert fails
                ' the master insert is rolled back.
                myConnection.Open()
                Using myTransaction As SqlTransaction = myConnection.BeginTransaction()
                    ' Both select commands are given the transaction in which the two updates
                    ' below run.
                    myCMDBuilder_AcCusCreditNoteM.SelectCommand.Transaction = myTransaction
                    myCMDBuilder_AcCusCreditNoteD.SelectCommand.Transaction = myTransaction
                    myCMDBuilder_AcCusCreditNoteM.Update(dtAcCusCreditNoteM)
                    myCMDBuilder_AcCusCreditNoteD.Update(dtAcCusCreditNoteD)
                    ' Commit runs only after both updates return. An exception before it leaves
                    ' the inner Using, which disposes the uncommitted transaction and rolls both
                    ' inserts back.
                    myTransaction.Commit()
                End Using

            End Using

            myresult = True


        Catch ex As Exception
            paramError = ex.Message
            myresult = False

        End Try

        Return (myresult)
    End Function

    ''' <summary>
    ''' Runs pfPostCusCreditNoteEInvoice for one saved credit note on its own connection. Any
    ''' exception is returned as False with its message in paramError.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramError As String) As Boolean
        ' Starts False. Only a completed ExecuteNonQuery sets it True.
        Dim bol_result As Boolean = False

        Try
            ' This connection is separate from the save's, so posting runs outside the save's
            ' transaction and only after that transaction has committed.
            Using myCon As New SqlConnection(Me.myDBConnection.DBConnectionString)
                Dim myCmd As SqlCommand

                myCon.Open()

                ' The EXEC text names the procedure and passes the note's key through the
                ' @AcCusCreditNoteMID parameter. What the procedure posts is defined in the
                ' database, not here.
                myCmd = New SqlCommand("EXEC pfPostCusCreditNoteEInvoice @AcCusCreditNoteMID", myCon)
                myCmd.CommandType = CommandType.Text
                ' 600 seconds allows the procedure up to ten minutes, instead of the 30-second
                ' SqlCommand default.
                myCmd.CommandTimeout = 600

                ' AddWithValue takes the parameter type from the .NET value. Here that is a
                ' string, sent as NVarChar.
                myCmd.Parameters.AddWithValue("AcCusCreditNoteMID", paramMyAcCusCreditNoteM.AcCusCreditNoteMID)
                ' The affected-row count is ignored. Only an exception, caught below, counts as a
                ' posting failure.
                myCmd.ExecuteNonQuery()

                ' Close is called explicitly, although leaving the Using block would close the
                ' connection as well.
                myCon.Close()
            End Using

            bol_result = True

        Catch ex As Exception
            paramError = ex.Message

            bol_result = False
        End Try

        Return bol_result

    End Function

    ''' <summary>
    ''' Headers every imported sheet must contain. "SEQ" is required here although nothing in this
    ''' class reads its value.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()

        ' Names are appended to the field, and nothing here clears it first, so the list keeps any
        ' entries it already held.
        With Me.FExpectedColumnList
            ' The order of these Add calls is the order in which missing headers are reported in
            ' SyncErrorLog and in the log.
            .Add("Document Date")
            .Add("Document Number")
            .Add("Customer ID")
            .Add("CompanyName")
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Number Original")
            .Add("Document Remark")
            .Add("SEQ")
            .Add("Stock ID")
            .Add("Item Remark 1")
            .Add("Quantity")
            .Add("UOM ID")
            .Add("Unit Price")
            .Add("Discount")
            .Add("Tax")
            .Add("TaxInclusive")
            .Add("TaxAmt")
            .Add("Amount")
            .Add("Location ID")
            .Add("Classification")
        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every expected header is found. Missing names are added to
    ''' paramColumnsNotFound in list order. Extra columns are allowed. A null dataset or a dataset
    ''' without tables throws inside the Try, and the function returns False with nothing added.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim bol_result As Boolean = False

        Try
            Dim myFoundErr As Integer = 0
            For Each item As String In Me.FExpectedColumnList
                ' IndexOf returns -1 for an absent column, so any negative result counts as
                ' missing.
                If Not dsExcelImported.Tables(0).Columns.IndexOf(item) >= 0 Then
                    myFoundErr += 1
                    paramColumnsNotFound.Add(item)
                End If
            Next

            If myFoundErr = 0 Then
                bol_result = True
            Else
                bol_result = False
            End If

        Catch ex As Exception
            bol_result = False
        End Try

        Return bol_result
    End Function

End Class
