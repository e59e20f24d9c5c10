Imports System.Data.SqlClient

''' <summary>
''' The CA_IMPORT_CUS_INVOICE integration task. It imports customer invoices from
''' password-protected Excel files, checks their references, saves each invoice with its lines
''' and e-invoice details, posts it, and removes the file.
''' </summary>
Public Class SmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Replaced at the start of each DoSyncData. DoCalculate reads customers through it.
    ''' </summary>
    Dim myConnection As New SqlConnection

    ''' <summary>
    ''' Holds the header names that the first sheet must carry. DoInit_ExpectedColumnList refills it
    ''' at the start of each run, and IsValidExcelColumns checks every file against it. A name added
    ''' to that list becomes a hard requirement for every file in the folder.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Set by DoCalculate when its failure is a date or amount that does not convert.
    ''' </summary>
    Private FIsInputError As Boolean = False

    ''' <summary>
    ''' Adds nothing of its own: the trigger method is handed unchanged to the base class, which
    ''' decides what happens next.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' The base constructor runs first, and only then is the task id below assigned.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' Tells the base class which integration task this instance runs.
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.CA_IMPORT_CUS_INVOICE

    End Sub

    ''' <summary>
    ''' For each matching file, in order: open the workbook and check its columns, then run
    ''' three validation stages (location, customer, stock with UOM). Next, add salesmen and
    ''' terms, then build, save and post one invoice per new document number, and finally delete
    ''' the file unless something was skipped.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base class's own step runs before the column list, connection and settings objects
        ' of this run are created below.
        MyBase.DoSyncData()

        Dim currentDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim RecordCount As Integer = 0
        Dim LastRunProcessStatus As String = String.Empty

        ' Rebuilds the required column list. It must run before the file loop, because
        ' IsValidExcelColumns reads the list for each file.
        DoInit_ExpectedColumnList()

        ' A new connection for each run. AcCustomer and SmartCompanySystemSetting read through
        ' it, while saving and posting open their own connections.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        ' Created once per run and shared by every document in every file. Both read through
        ' the connection set just above.
        Dim myCompanySetting As New SmartCompanySystemSetting(Me.AcCompanyID, myConnection)
        ' Its EInvoiceVersion is copied into every header built in this run.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, myDBConnection)

        'yapf:disable
        Try
            ' Run-wide failure flag. It is only ever set to True, so one bad file or document
            ' makes the whole run end as Failed. A run where the first file fails its customer
            ' check and the second imports cleanly still ends Failed.
            Dim bSkip As Boolean = False
            Dim myIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            '//##########################################################################################################################
            Dim cntFileProcessing As Integer = 0
            ' cntTotalFiles and cntFileProcessing drive only the progress bar and the label text.
            ' No import decision depends on them.
            Dim cntTotalFiles As Integer = 0
            '//##########################################################################################################################
            Dim FileSearchString As String = Me.FileFormatFileName
            ' Only the top folder is searched, with names matched against FileFormatFileName.
            Dim arrAllFiles() As String = IO.Directory.GetFiles(Me.ImportPath, FileSearchString, IO.SearchOption.TopDirectoryOnly)
            ' Array.Sort with the default string comparer orders the full paths by the current
            ' culture, and that order is the import order.
            Array.Sort(arrAllFiles)
            '//##########################################################################################################################
            cntTotalFiles = arrAllFiles.Length
            '//------------------------------------------------------------------------------------------------------------------------------
            Me.pbarMaster.Properties.Maximum = cntTotalFiles
            ' The bar gains one step as each file starts, so after the last file it stands at
            ' Maximum whatever happened to each file. With no matching files, Maximum is 0 and the
            ' loop body never runs.
            Me.pbarMaster.Position = 0
            '//##########################################################################################################################

            For Each iFile As String In arrAllFiles

                '//------------------------------------------------------------------------------------------------------------------------------
                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
                '//------------------------------------------------------------------------------------------------------------------------------
                Dim bFileSkip As Boolean = False
                ' Counts every file started, including ones later skipped. The third file shows
                ' 3/5 even when the first two failed.
                cntFileProcessing += 1
                RecordCount += 1
                '//##########################################################################################################################

                Me.lblProgress.Text = $"Processing file: {iFile} [{cntFileProcessing.ToString("n0")}/{cntTotalFiles.ToString("n0")} files]"

                ' The label text doubles as the log entry, so each file's part of the log starts
                ' with its full path.
                Me.DoAddLog(Me.lblProgress.Text)

                '//--------------------------------------------------------------------------------------------------------
                Me.pbarMaster.Position += 1
                ''//--------------------------------------------------------------------------------------------------------
                Application.DoEvents()
                '//##########################################################################################################
                Dim ErrorString As New Text.StringBuilder
                ' A new reader for each file, so no data from the previous workbook can carry into
                ' this one's data set.
                Dim myExcelImport As New SmartExcelLib
                Dim excelPassword As String = ""
                ' The password comes from the file itself, not from settings, so each file in
                ' the folder can have a different one.
                excelPassword = GetExcelFileProperties(iFile)
                '//###########################################################################################################################
                myExcelImport.DoImportFileEncrypted(iFile, True, excelPassword)
                '//###########################################################################################################################

                Dim myDataSet As DataSet = myExcelImport.DatasetForProcessing

                '// Column Validation
                Dim columnsNotFound As New List(Of String)
                ' Each missing column name is written, one per line under the file name, to
                ' both the run log and SyncErrorLog.
                If IsValidExcelColumns(myDataSet, columnsNotFound) = False Then
                    ' The blank line first sets this block apart from earlier entries, in both the
                    ' run log and SyncErrorLog.
                    ErrorString.AppendLine()
                    ErrorString.AppendLine($"Invalid File Format: {iFile}{vbCrLf}Columns must exists for:")
                    Me.SyncErrorLog.AppendLine()
                    Me.SyncErrorLog.AppendLine($"Invalid File Format: {iFile}{vbCrLf}Columns must exists for:")
                    For Each strColumnName In columnsNotFound
                        ErrorString.AppendLine($"{strColumnName}")
                        Me.SyncErrorLog.AppendLine($"{strColumnName}")
                    Next
                    ' ErrorString is declared inside the file loop, so this log entry carries only
                    ' this file's missing columns.
                    DoAddLog(ErrorString.ToString)
                    ' Continue For jumps past the SyncStatus check at the bottom of the loop, so
                    ' bSkip alone records this failure. The file is kept, because File.Delete sits
                    ' only on the success path.
                    bSkip = True
                    Continue For
                End If

                '////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
                Dim dvForValidation As New DataView(myDataSet.Tables(0))
                ' ToTable(True, ...) keeps each distinct location once, so a location repeated
                ' on many rows is looked up only once. Only the first table of the data set is
                ' read, here and everywhere below.
                Dim ValidationTable As DataTable = dvForValidation.ToTable(True, "Location ID")
                '//##########################################################################################################
                Dim strBuilderLocationIDChecking As New Text.StringBuilder
                ' SyncStatus was reset to Success at the start of this file, so the checks
                ' here and below see only this file's failures.
                For Each row As DataRow In ValidationTable.Rows
                    ' ToString turns a DBNull cell into an empty string, so an empty location cell
                    ' is looked up as an empty ID rather than throwing.
                    Dim checkingValue = row("Location ID").ToString
                    ' A missing location marks this file Failed. The customer and stock
                    ' checks, the salesman and term inserts and all saving are then skipped.
                    ' File.Delete sits inside the innermost check, so the file stays in the
                    ' folder for the next run.
                    If SmartIntegrationLib.IsLocationExists(checkingValue, myDBConnection) = False Then
                        ' The loop keeps going after a miss, so every unknown location in the file
                        ' is reported in one run, not just the first.
                        DoAddLog($"Location ID: {checkingValue} not found.")
                        strBuilderLocationIDChecking.AppendLine($"Location ID: {checkingValue} not found.")
                        Me.SyncErrorLog.AppendLine($"Location ID: {checkingValue} not found.")
                        ' Failed here stops the later stages for this file. Through the check
                        ' after the nested stages, it also sets bSkip for the run.
                        Me.SyncStatus = SyncStatusEnum.Failed
                    End If
                Next
                '//-------------------------------------------------------------------------------------------------------------------------------------------------------
                '//##########################################################################################################
                If SyncStatus <> SyncStatusEnum.Failed Then

                    ' A fresh view over the same unfiltered first table. The distinct-location
                    ' table above is not reused.
                    Dim dvForValidation1 As New DataView(myDataSet.Tables(0))
                    ' Reached only when every location exists. Each distinct customer is
                    ' looked up once.
                    Dim ValidationTable1 As DataTable = dvForValidation1.ToTable(True, "Customer ID")
                    '//##########################################################################################################
                    Dim strBuilderAcCustomerChecking As New Text.StringBuilder
                    For Each row As DataRow In ValidationTable1.Rows
                        Dim checkingValue = row("Customer ID").ToString
                        ' Only the ID and the connection are passed here. The stock check further
                        ' down is the one that also passes AcCompanyID.
                        If SmartIntegrationLib.IsExists_AcCustomerID(checkingValue, myDBConnection) = False Then
                            ' As with locations, every unknown customer in the file is listed
                            ' before the file is given up.
                            DoAddLog($"Customer ID: {checkingValue} not found.")
                            strBuilderAcCustomerChecking.AppendLine($"Customer ID: {checkingValue} not found.")
                            Me.SyncErrorLog.AppendLine($"Customer ID: {checkingValue} not found.")
                            Me.SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next

                    ' Runs only when locations and customers both passed. A file with a bad
                    ' location therefore never reports its stock problems; those appear on a later
                    ' run, once the location exists.
                    If SyncStatus <> SyncStatusEnum.Failed Then
                        Dim dvForValidationD As New DataView(myDataSet.Tables(0))
                        ' Stock and UOM are checked as a pair, once per distinct pair. Rows
                        ' (A, PCS), (A, PCS) and (A, BOX) give two lookups.
                        Dim ValidationTableD As DataTable = dvForValidationD.ToTable(True, "Stock ID", "UOM ID")
                        '//##########################################################################################################
                        Dim strBuilderAcStockChecking As New Text.StringBuilder
                        For Each row As DataRow In ValidationTableD.Rows
                            ' Both values come through ToString, so an empty cell in either column
                            ' is checked as an empty ID.
                            Dim _AcStockID As String = row("Stock ID").ToString
                            Dim _UomId As String = row("UOM ID").ToString

                            If SmartIntegrationLib.IsExists_StockID_UomID(Me.AcCompanyID, _AcStockID, _UomId, myDBConnection) = False Then
                                ' The log names the pair, because a known stock with an unknown
                                ' UOM fails just as an unknown stock does.
                                DoAddLog($"Stock ID: {_AcStockID}; UOM ID: {_UomId} not found.")
                                strBuilderAcStockChecking.AppendLine($"Stock ID: {_AcStockID}; UOM ID: {_UomId} not found.")
                                Me.SyncErrorLog.AppendLine($"Stock ID: {_AcStockID}; UOM ID: {_UomId} not found.")
                                Me.SyncStatus = SyncStatusEnum.Failed
                            End If
                        Next
                        '//-------------------------------------------------------------------------------------------------------------------------------------------------------

                        If SyncStatus <> SyncStatusEnum.Failed Then

                            ' Runs once per file, only after all three checks pass and before
                            ' any invoice is built, so the salesman and term codes used in the
                            ' headers are added first. Field(Of String) yields Nothing for an
                            ' empty cell, and Distinct keeps a single Nothing in the list.
                            SmartIntegrationLib.DoAddSalesmans((From row As DataRow In myDataSet.Tables(0).Rows Select row.Field(Of String)("Salesman ID")).Distinct.ToList(), myDBConnection)
                            ' Terms follow the same rule as salesmen. Every distinct TERMS value
                            ' in the sheet is passed, including values on rows of documents that
                            ' are later skipped as existing or duplicated.
                            SmartIntegrationLib.DoAddTerms((From row As DataRow In myDataSet.Tables(0).Rows Select row.Field(Of String)("TERMS")).Distinct.ToList(), myDBConnection)

                            '//----------------------------------------------------------
                            Dim cntProgress As Integer = 0
                            Dim cntTotalProgress As Integer = 0

                            '//----------------------------------------------------------

                            Dim newDocumentNumber As List(Of String) = (From row As DataRow In myDataSet.Tables(0).Rows Select row.Field(Of String)("Document Number")).Distinct.ToList()

                            ' Distinct keeps first-appearance order, so documents are built in
                            ' the order their numbers first appear in the sheet. The count is
                            ' only used for the progress text.
                            cntProgress = 0
                            cntTotalProgress = newDocumentNumber.Count
                            '////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////

                            For Each _DocumentNumbers In newDocumentNumber
                                ' cntProgress is set back to 0 before this loop for each file, so
                                ' the document counter restarts at 1 for each workbook.
                                cntProgress += 1
                                ' The label shows the document number and its position among the
                                ' file's distinct numbers, for example 2/7.
                                Me.lblProgress.Text = $"Processing document: {_DocumentNumbers} [{cntProgress.ToString("n0")}/{cntTotalProgress.ToString("n0")} documents]"

                                ' Logged before the existence check, so documents that are skipped
                                ' also appear in the log with their counter.
                                Me.DoAddLog(Me.lblProgress.Text)

                                ' DoEvents pumps pending window messages so the label and log
                                ' repaint between the slow steps.
                                Application.DoEvents()
                                ' An invoice number that already exists is skipped untouched.
                                ' This skip does not set bFileSkip, so a file whose documents were
                                ' all saved earlier is still deleted at the end. Running the
                                ' same file again therefore adds nothing for numbers already
                                ' saved.
                                If SmartIntegrationLib.IsExists_AcCusInvoiceMID(_DocumentNumbers, myDBConnection) = False Then

                                    ' Reached only for a number that is not yet in the database.
                                    ' This log line marks where the document's details begin.
                                    Me.DoAddLog($"Creating New Document: {_DocumentNumbers}")
                                    Application.DoEvents()
                                    '//////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
                                    Dim dvHeader As New DataView(myDataSet.Tables(0))
                                    ' The filter text is built through SymeTra with the
                                    ' number as a parameter. The same command is reused for
                                    ' the line view, so header and lines always select the
                                    ' same rows.
                                    Dim myCommand As New SymeTra("[Document Number] = @DocumentNumber#s")

                                    ' The parameter name matches the @DocumentNumber placeholder
                                    ' in the filter text above. The value is the number exactly as
                                    ' read from the sheet.
                                    myCommand.SetParameter("DocumentNumber", _DocumentNumbers, True)
                                    ' RowFilter applies only to this view; the table in
                                    ' myDataSet is left unfiltered for the next document.
                                    dvHeader.RowFilter = myCommand.GenerateScript(False)
                                    '//#############################################################################################

                                    Dim showViewColumns() As String = {
                                                                        "Document Date"                 ,
                                                                        "Document Number"               ,
                                                                        "Customer ID"                   ,
                                                                        "CompanyName"                   ,
                                                                        "Salesman ID"                   ,
                                                                        "TERMS"                         ,
                                                                        "Document Reference"            ,
                                                                        "Document Remark"               ,
                                                                        "Location ID"                   ,
                                                                        "EInvoiceRegName_Buyer"         ,
                                                                        "EInvoiceRegTIN_Buyer"          ,
                                                                        "EInvoiceRegNumber_Buyer"       ,
                                                                        "EInvoiceBuyerRegType"          ,
                                                                        "EInvoiceAddressLine0_Buyer"    ,
                                                                        "EInvoiceAddressLine1_Buyer"    ,
                                                                        "EInvoiceAddressLine2_Buyer"    ,
                                                                        "EInvoiceAddressCityName_Buyer" ,
                                                                        "AcEInvoiceAddressStateID_Buyer",
                                                                        "AcEInvoiceAddressCountryID_Buyer",
                                                                        "EInvoiceRegContactNumber_Buyer",
                                                                        "EInvoiceRegEmail_Buyer"
                                                                    }

                                    ' ToTable(False, ...) keeps every sheet row of this
                                    ' document, each cut down to the header and buyer columns.
                                    Dim pi_Header As DataTable = dvHeader.ToTable(False, showViewColumns)

                                    '//----------------------------------------------------------
                                    pi_Header = pi_Header.AsEnumerable().
                                               GroupBy(Function(row) New With {
                                                    Key .DocumentDate = row("Document Date"),
                                                    Key .DocumentNumber = row("Document Number"),
                                                    Key .CustomerID = row("Customer ID"),
                                                    Key .CompanyName = row("CompanyName"),
                                                    Key .SalesmanID = row("Salesman ID"),
                                                    Key .Terms = row("TERMS"),
                                                    Key .DocumentReference = row("Document Reference"),
                                                    Key .DocumentRemark = row("Document Remark"),
                                                    Key .LocationID = row("Location ID")
                                               }).
                                               Select(Function(grp) grp.First()).
                                               CopyToDataTable()


                                    '//-------------------------------------------------------------
                                    If pi_Header.Rows.Count > 1 Then
                                        ' Reached when the header table keeps more than one
                                        ' row for this number. The document is not built or
                                        ' saved. bSkip and bFileSkip are set so the file is kept and the run
                                        ' finishes as Failed. The other document numbers in
                                        ' the same file are still processed.
                                        Me.DoAddLog("----------------------------------------------------------------------------------------------------")
                                        ' The grouping key has nine header fields. Rows of one
                                        ' number that differ in, say, Document Remark or Salesman
                                        ' ID count as two headers and land here.
                                        Me.DoAddLog($"Record skipped due to Duplicate Document Number within the Excel: {_DocumentNumbers}")
                                        Me.DoAddLog($"----------------------------------------------------------------------------------------------------{vbCrLf}")
                                        Application.DoEvents()
                                        ' bSkip is declared once for the whole run, not per
                                        ' file, and makes the run end as Failed. bFileSkip
                                        ' keeps only this file in the folder.
                                        bSkip = True
                                        bFileSkip = True
                                    Else
                                        ' pi_Header now holds a single row. The buyer columns are
                                        ' not in the grouping key, so rows that differ only in
                                        ' buyer details collapse to the first such row. That row's
                                        ' buyer values are what DoSaveToDatabase later reads. Two
                                        ' INV1 rows with equal header fields but different
                                        ' quantities give one header row here.
                                        For Each row As DataRow In pi_Header.Rows
                                            ' ToString gives an empty string for an empty cell, so
                                            ' these logged values never throw. DoCalculate reads
                                            ' the same fields again from pi_Header.
                                            Dim strDocumentDate As String = row("Document Date").ToString
                                            Dim strCustomerID As String = row("Customer ID").ToString
                                            Dim strSalesmanID As String = row("Salesman ID").ToString
                                            Dim strTERMS As String = row("TERMS").ToString
                                            Dim strDocumentReference As String = row("Document Reference").ToString
                                            Dim strDocumentRemark As String = row("Document Remark").ToString

                                            Me.DoAddLog($"Document Date: {strDocumentDate}")
                                            Me.DoAddLog($"Customer ID : {strCustomerID}")
                                            Me.DoAddLog($"Salesman ID : {strSalesmanID}")
                                            Me.DoAddLog($"AcTerm ID : {strTERMS}")
                                            Me.DoAddLog($"Document Reference : {strDocumentReference}")
                                            Me.DoAddLog($"Document Remark : {strDocumentRemark}")

                                            Application.DoEvents()

                                            '//***************************************************************************************************
                                            Dim dvLine As New DataView(myDataSet.Tables(0))
                                            ' Same filter as the header, so the lines are every
                                            ' sheet row carrying this document number, in sheet
                                            ' order.
                                            dvLine.RowFilter = myCommand.GenerateScript(False)
                                            ' Only line-level columns are kept here. Header fields
                                            ' are left out, because every line of one document
                                            ' shares them.
                                            Dim showViewD() As String = {
                                                                            "Stock ID"          ,
                                                                            "Item Remark 1"     ,
                                                                            "Quantity"          ,
                                                                            "UOM ID"            ,
                                                                            "Unit Price"        ,
                                                                            "Discount"          ,
                                                                            "Tax"               ,
                                                                            "TaxInclusive"      ,
                                                                            "TaxAmt"            ,
                                                                            "Amount"            ,
                                                                            "Classification"
                                                                        }

                                            ' ToTable(False, ...) keeps duplicates, so two
                                            ' identical sheet rows become two invoice lines.
                                            Dim pi_Merge_Sub As DataTable = dvLine.ToTable(False, showViewD)

                                            ' Restarts at 0 for each document, so logged item
                                            ' numbers run 1, 2, 3 within each invoice. That is the
                                            ' same numbering DoCalculate gives ItemNo.
                                            Dim subCount As Integer = 0
                                            ' This loop only parses values and logs them;
                                            ' DoCalculate reads the same columns again from
                                            ' pi_Merge_Sub. Non-numeric text in TaxInclusive,
                                            ' TaxAmt, Quantity, Unit Price, Discount or Amount
                                            ' makes Convert throw here, before anything is
                                            ' saved; the message is logged and DoCalculate
                                            ' fails the document on the same value below.
                                            Try
                                            For Each rowSub As DataRow In pi_Merge_Sub.Rows
                                                subCount = subCount + 1

                                                Dim _AcStockID As String
                                                Dim _UomId As String
                                                Dim _ItemRemark1 As String

                                                ' Each number defaults to 0 and stays 0 when its
                                                ' cell is empty, so a line with no Discount cell
                                                ' logs 0.00.
                                                Dim itemUnitPrice As Decimal = 0.0
                                                Dim qty As Decimal = 0.0
                                                Dim discount As Decimal = 0.0
                                                Dim taxDiscount As Decimal = 0.0
                                                Dim strTax As String = 0.0
                                                Dim intTaxInclusive As Integer = 0
                                                Dim strTaxInclusive As String = "N"
                                                Dim decTaxAmt As Decimal = 0.0
                                                Dim decTotalAmount As Decimal = 0.0
                                                Dim strClassification As String = ""

                                                ' Text columns are read with ToString, so empty
                                                ' cells log as blanks instead of throwing.
                                                _AcStockID = rowSub("Stock ID").ToString
                                                _UomId = rowSub("UOM ID").ToString
                                                _ItemRemark1 = rowSub("Item Remark 1").ToString
                                                strTax = rowSub("Tax").ToString
                                                strClassification = rowSub("Classification").ToString

                                                ' An empty cell is DBNull, and its ToString is an
                                                ' empty string, so the value keeps its default of 0.
                                                If String.IsNullOrEmpty(rowSub("TaxInclusive").ToString()) = False Then
                                                    intTaxInclusive = Convert.ToInt32(rowSub("TaxInclusive"))
                                                End If

                                                If String.IsNullOrEmpty(rowSub("TaxAmt").ToString()) = False Then
                                                    decTaxAmt = Convert.ToDecimal(rowSub("TaxAmt"))
                                                End If

                                                If String.IsNullOrEmpty(rowSub("Quantity").ToString()) = False Then
                                                    qty = Convert.ToDecimal(rowSub("Quantity"))
                                                End If

                                                If String.IsNullOrEmpty(rowSub("Unit Price").ToString()) = False Then
                                                    itemUnitPrice = Convert.ToDecimal(rowSub("Unit Price"))
                                                End If

                                                If String.IsNullOrEmpty(rowSub("Discount").ToString()) = False Then
                                                    discount = Convert.ToDecimal(rowSub("Discount"))
                                                End If

                                                If String.IsNullOrEmpty(rowSub("Amount").ToString()) = False Then
                                                    ' The sheet's Amount is only logged. DoCalculate
                                                    ' derives the line total from price, quantity and
                                                    ' discount.
                                                    decTotalAmount = Convert.ToDecimal(rowSub("Amount"))
                                                End If


                                                ' The leading spaces indent the line details under
                                                ' the document's header entries in the log.
                                                DoAddLog($"   Item No: {subCount.ToString}")
                                                DoAddLog($"   Stock ID: {_AcStockID}")
                                                DoAddLog($"   UOM ID: {_UomId}")
                                                DoAddLog($"   Item Remark 1 : {_ItemRemark1}")
                                                ' N0 rounds only the logged text. A quantity of 2.4
                                                ' logs as "2", while 2.4 is what gets stored.
                                                DoAddLog($"   Quantity : {qty.ToString("N0")}")
                                                ' N2 shows two decimals, so a price of 12.345 logs
                                                ' as 12.35. The rounding is for display only; the
                                                ' full value is what DoCalculate stores.
                                                DoAddLog($"   Unit Price : {itemUnitPrice.ToString("N2")}")
                                                DoAddLog($"   Discount : {discount.ToString("N2")}")
                                                DoAddLog($"   Tax : {strTax}")
                                                DoAddLog($"   TaxAmt : {decTaxAmt.ToString("N2")}")
                                                DoAddLog($"   Amount : {decTotalAmount.ToString("N2")}")
                                                DoAddLog($"   Classification : {strClassification}")
                                                '//////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////

                                                Application.DoEvents()
                                            Next
                                            Catch exLog As Exception
                                                ' The first bad value ends the loop, so later lines
                                                ' of this document are not logged at all. Only the
                                                ' exception's message is recorded.
                                                DoAddLog(exLog.Message)
                                                Application.DoEvents()
                                            End Try
                                            '//***************************************************************************************************

                                            Dim myAcCusInvoiceM As New SmartAcc.DynaMod.Models.AcCusInvoiceM
                                            ' Empty placeholders. DoCalculate replaces both
                                            ' through its ByRef parameters when it succeeds, and
                                            ' leaves them as they are when it fails.
                                            Dim myAcCusInvoiceD As New List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD)
                                            Dim strError As String = String.Empty
                                            ' A failure from DoCalculate, DoSaveToDatabase or
                                            ' DoPostingTransaction is rethrown here. The outer
                                            ' Catch then ends the whole run: the current file
                                            ' and every later file stay unprocessed and are not
                                            ' deleted. A date or amount that does not convert
                                            ' only fails this document, as a duplicate does: the
                                            ' file is kept and the run ends as Failed.
                                            If DoCalculate(pi_Header, pi_Merge_Sub, myAcCusInvoiceM, myAcCusInvoiceD, myCompanySetting, myEInvoiceApiClient, strError) = False Then
                                                ' FIsInputError was assigned by the failing call
                                                ' just above, so it describes this document's
                                                ' failure only.
                                                If FIsInputError Then
                                                    Me.DoAddLog($"{_DocumentNumbers}: {strError}")
                                                    Me.SyncErrorLog.AppendLine($"{_DocumentNumbers}: {strError}")
                                                    bSkip = True
                                                    bFileSkip = True
                                                    ' Continue For continues the innermost loop, the one
                                                    ' over pi_Header's rows. With its single row, that
                                                    ' loop ends, and control moves on to the next
                                                    ' document number without saving this one.
                                                    Continue For
                                                End If
                                                ' Any other failure is rethrown, so the outer
                                                ' handler ends the run before this document is saved
                                                ' or posted. A stock query that returns no row is
                                                ' one such failure.
                                                Throw New Exception(strError)
                                            End If

                                            ' From here the document is fully built. A failure in
                                            ' the save or the posting below ends the whole run.
                                            Me.lblProgress.Text = $"Saving document: {_DocumentNumbers}..."

                                            Me.DoAddLog(Me.lblProgress.Text)

                                            ' DoEvents here lets the label show the saving text
                                            ' before the database work holds the thread.
                                            Application.DoEvents()

                                            Dim newError As String = String.Empty
                                            ' pi_Header goes along so that the save can take the
                                            ' buyer's e-invoice details from the sheet row when
                                            ' the sheet supplies a buyer TIN.
                                            If Me.DoSaveToDatabase(myAcCusInvoiceM, myAcCusInvoiceD, newError, pi_Header) = False Then
                                                Throw New Exception(newError)
                                            End If

                                            '//----------------------------------------------------------------------------------------------------
                                            Me.lblProgress.Text = $"Posting document: {_DocumentNumbers}..."

                                            Me.DoAddLog(Me.lblProgress.Text)

                                            ' As before the save, the posting text is painted
                                            ' before a call that may run for up to ten minutes.
                                            Application.DoEvents()

                                            Dim newPostingError As String = String.Empty
                                            ' Posting runs after the save, on its own connection
                                            ' and outside any transaction with it. If posting
                                            ' throws, the saved invoice stays in place and the
                                            ' outer handler ends the run. A later run that finds
                                            ' this number already existing skips it, posting
                                            ' included.
                                            If DoPostingTransaction(myAcCusInvoiceM, newPostingError) = False Then
                                                ' newPostingError holds the message the posting call
                                                ' reported. The outer handler writes it to
                                                ' SyncErrorLog as the run's error.
                                                Throw New Exception(newPostingError)
                                            End If

                                        Next
                                    End If
                                    '//////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////
                                Else
                                    ' Unlike a duplicate within the sheet, this skip sets neither
                                    ' bSkip nor bFileSkip. It changes neither the final status nor
                                    ' whether the file is deleted.
                                    Me.DoAddLog($"Record skipped due to Document already exists: {_DocumentNumbers}")
                                    Application.DoEvents()
                                End If
                            Next
                            '//////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////////

                            '//------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                            Try
                                ' bFileSkip is set only by a duplicate number inside the sheet or
                                ' by an input error in DoCalculate.
                                If Not bFileSkip Then
                                    ' Reached only after every document in the file was saved
                                    ' and posted, or skipped as existing. A failed delete is
                                    ' only logged and the run continues. The file is then read
                                    ' again next run, and its saved documents are skipped as
                                    ' existing.
                                    IO.File.Delete(iFile)
                                End If
                            Catch ex As Exception
                                ' The delete error goes to the run log only. It sets neither flag
                                ' and never reaches SyncErrorLog.
                                DoAddLog(ex.Message)
                                Application.DoEvents()
                            End Try
                        End If
                    End If
                End If

                ' The three reference checks mark SyncStatus instead of bSkip, so this step turns
                ' a failed check into a run-wide failure.
                If Me.SyncStatus = SyncStatusEnum.Failed Then
                    bSkip = True
                End If

            Next

            ' The final status comes only from bSkip, which a file that failed its column,
            ' location, customer or stock check has also set.
            If bSkip = False Then
                ' An empty folder also ends here. With no files the loop never runs, and the run
                ' is reported as Success.
                Me.lblProgress.Text = "Process completed."

                Application.DoEvents()

                ' Set explicitly, so the final status does not depend on what the per-file resets
                ' inside the loop left behind.
                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
            Else
                Me.lblProgress.Text = "Process completed with errors."

                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed

                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Reached from a rethrown DoCalculate, save or posting error, or from anything else
            ' that throws in the loop, such as Directory.GetFiles on a missing ImportPath. No
            ' later file is read after this.
            Me.lblProgress.Text = "Process completed with errors."

            Me.SyncStatus = SyncStatusEnum.Failed

            ' Only the message is kept, in SyncErrorLog. This handler writes nothing through
            ' DoAddLog.
            Me.SyncErrorLog.AppendLine(ex.Message)

            Application.DoEvents()
        End Try
        'yapf:enable


    End Sub

    ''' <summary>
    ''' Builds an invoice header and its lines from the header rows and the document's sheet
    ''' rows. The outputs are assigned once per header row, so with several rows only the last
    ''' row's result survives; the caller passes a one-row table. On any exception, it returns
    ''' False with the message in paramError, and the outputs keep whatever the caller passed
    ''' in.
    ''' </summary>
    Private Function DoCalculate(paramCusInvoiceM As DataTable, paramCusInvoiceD As DataTable, ByRef paramAcCusInvoiceM As SmartAcc.DynaMod.Models.AcCusInvoiceM, ByRef paramAcCusInvoiceD As List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Stays False unless every header row and all its lines are built without an exception.
        Dim blnResult As Boolean = False
        Try
            ' The header and every line use this user and this single captured time for
            ' created and edited stamps, so all rows of a document carry the same timestamp.
            Dim userId As String = "SMART"
            Dim dtNow As Date = Now()
            '==================================================================================
            For Each oRow As DataRow In paramCusInvoiceM.Rows
                '==================================================================================
                Dim _AcCompanyID As String = AcCompanyID
                ' The sheet's Document Number becomes the invoice key, the e-invoice document
                ' number and the parent key of every line.
                Dim _AcCusInvoiceMID As String = oRow("Document Number").ToString
                ' The cell's text must be exactly yyyy-MM-dd. If the cell holds a DateTime,
                ' its ToString uses the current culture and includes a time, which ParseExact
                ' rejects, and the document fails.
                Dim _DocumentDate As Date = Date.ParseExact(oRow("Document Date").ToString, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
                ' Location, customer, salesman and terms are copied as read. DoSyncData has
                ' already checked that the location and customer exist, and it has added the
                ' salesman and the terms.
                Dim _AcLocationID As String = oRow("Location ID").ToString
                Dim pi_AcCustomerID As String = oRow("Customer ID").ToString
                Dim pi_AcSalesmanID As String = oRow("Salesman ID").ToString
                ' TERMS becomes AcTermID. DoSyncData has already passed the distinct values to
                ' DoAddTerms.
                Dim pi_AcTermID As String = oRow("TERMS").ToString
                Dim pi_DocumentReference As String = oRow("Document Reference").ToString
                Dim pi_DocumentRemark As String = oRow("Document Remark").ToString
                '==================================================================================
                Dim myAcCusInvoiceM As New SmartAcc.DynaMod.Models.AcCusInvoiceM
                Dim myAcCusInvoiceD As New List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD)
                ' Local names for the settings and API client objects that DoSyncData created once
                ' for the run.
                Dim CompanySetting As SmartCompanySystemSetting = paramCompanySetting
                Dim EInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                '//---------------------------------------------------------------------------------
                Dim myAcCustomer As New SmartAcc.DynaMod.Models.AcCustomer(pi_AcCustomerID, myConnection)


                ' Header

                myAcCusInvoiceM.AcCusInvoiceMID = _AcCusInvoiceMID
                myAcCusInvoiceM.AcCustomerID = pi_AcCustomerID
                myAcCusInvoiceM.AcLocationID = _AcLocationID
                ' The document date is the parsed value, with no time part.
                myAcCusInvoiceM.DocumentDate = _DocumentDate
                myAcCusInvoiceM.AcTermID = pi_AcTermID
                myAcCusInvoiceM.AcSalesmanID = pi_AcSalesmanID
                ' These totals start at zero and are replaced by sums over the lines once the
                ' line loop finishes.
                myAcCusInvoiceM.DocumentItemGrossTotal = 0
                myAcCusInvoiceM.DocumentItemDiscountTotal = 0
                myAcCusInvoiceM.DocumentItemTotalPrice = 0
                myAcCusInvoiceM.DocumentDiscountType = String.Empty
                myAcCusInvoiceM.DocumentDiscountAmount = 0
                myAcCusInvoiceM.DocumentNetAmount = 0
                myAcCusInvoiceM.DocumentCentBalance = 0
                myAcCusInvoiceM.DocumentFinalAmount = 0
                ' The document currency is fixed with a rate of 1, so every Local amount on
                ' the header and lines equals the matching document amount.
                myAcCusInvoiceM.AcCurrencyID = "MYR"
                myAcCusInvoiceM.CurrencyRate = 1
                myAcCusInvoiceM.DocumentLocalItemTotalPrice = 0
                myAcCusInvoiceM.DocumentLocalDiscountAmount = 0
                myAcCusInvoiceM.DocumentLocalNetAmount = 0
                myAcCusInvoiceM.DocumentLocalCentBalance = 0
                myAcCusInvoiceM.DocumentLocalFinalAmount = 0
                ' RefDocumentNo takes the sheet's Document Reference, while DocumentYourReference
                ' is left empty.
                myAcCusInvoiceM.RefDocumentNo = pi_DocumentReference

                myAcCusInvoiceM.DocumentRemark = pi_DocumentRemark
                myAcCusInvoiceM.ExtraRemark1 = String.Empty
                myAcCusInvoiceM.ExtraRemark2 = String.Empty
                myAcCusInvoiceM.ExtraRemark3 = String.Empty
                myAcCusInvoiceM.ExtraRemark4 = String.Empty
                myAcCusInvoiceM.DocumentNote = String.Empty
                ' A new imported invoice is never marked as cancelled.
                myAcCusInvoiceM.IsCancel = "N"
                myAcCusInvoiceM.DocumentYourReference = String.Empty
                myAcCusInvoiceM.ShipToRemark = String.Empty
                myAcCusInvoiceM.ShipToShipVia = String.Empty
                ' Ship-to details come only from the customer record. The sheet has no ship-to
                ' columns.
                myAcCusInvoiceM.ShipToAddress1 = myAcCustomer.ShipToAddress1
                myAcCusInvoiceM.ShipToAddress2 = myAcCustomer.ShipToAddress2
                myAcCusInvoiceM.ShipToAddress3 = myAcCustomer.ShipToAddress3
                myAcCusInvoiceM.ShipToAddress4 = myAcCustomer.ShipToAddress4
                myAcCusInvoiceM.ShipToPhone1 = myAcCustomer.ShipToPhone1
                myAcCusInvoiceM.ShipToPhone2 = myAcCustomer.ShipToPhone2
                myAcCusInvoiceM.ShipToFax = myAcCustomer.ShipToFax
                myAcCusInvoiceM.ShipToContact1 = myAcCustomer.ShipToContact1
                myAcCusInvoiceM.ShipToContact2 = myAcCustomer.ShipToContact2
                myAcCusInvoiceM.ShipToAttention = myAcCustomer.ShipToAttention
                ' CreateBy and EditBy both hold the fixed user, and both dates hold dtNow, so the
                ' created and edited stamps match on a new invoice.
                myAcCusInvoiceM.CreateBy = userId
                myAcCusInvoiceM.CreateDate = dtNow
                myAcCusInvoiceM.EditBy = userId
                myAcCusInvoiceM.EditDate = dtNow
                ' Stamp starts at 0 on the header, as it does on every line.
                myAcCusInvoiceM.Stamp = 0
                myAcCusInvoiceM.AcCountryID = String.Empty
                ' The header company is the task's AcCompanyID, the same value passed to the stock
                ' lookups.
                myAcCusInvoiceM.AcCompanyID = _AcCompanyID

                ' GST is off for imported invoices. The WithGST totals further down are still
                ' filled from the line sums.
                myAcCusInvoiceM.IsEnableGST = "N"
                myAcCusInvoiceM.DocumentItemGrossTotalWithGST = 0
                myAcCusInvoiceM.DocumentItemGrossTotalWithoutGST = 0
                myAcCusInvoiceM.DocumentItemDiscountAmountWithGST = 0
                myAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST = 0
                myAcCusInvoiceM.DocumentItemTotalPriceWithGST = 0
                myAcCusInvoiceM.DocumentItemTotalPriceWithoutGST = 0
                myAcCusInvoiceM.DocumentItemGSTAmount = 0
                myAcCusInvoiceM.DocumentItemLocalGSTAmount = 0
                myAcCusInvoiceM.DocumentLocalItemGrossTotal = 0
                myAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST = 0
                myAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0
                myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0
                myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0

                ' The header posting accounts, department and job all come from company settings,
                ' not from the customer or the sheet.
                myAcCusInvoiceM.AccountNoTrade = CompanySetting.AccountNoTradeDebtorControl
                myAcCusInvoiceM.AcAccountDepartmentID = CompanySetting.AcAccountDepartmentID
                myAcCusInvoiceM.AcAccountJobID = CompanySetting.AcAccountJobID
                myAcCusInvoiceM.AccountNoDiscount = CompanySetting.AccountNoSalesDiscount
                myAcCusInvoiceM.AccountNoTax = CompanySetting.AccountNoSalesTax

                myAcCusInvoiceM.IsDepositTransaction = "N"
                myAcCusInvoiceM.AcCusSalesOrderMID = String.Empty
                ' IsRoundCent is N and DocumentCentBalance stays 0, so the final amount is never
                ' adjusted for cents.
                myAcCusInvoiceM.IsRoundCent = "N"

                myAcCusInvoiceM.ExportDeclarationNumber = String.Empty

                myAcCusInvoiceM.SubCompanyIsImport = "N"
                myAcCusInvoiceM.SubCompanyActionBy = String.Empty
                ' Left as Nothing, which DoSaveToDatabase writes as DBNull.
                myAcCusInvoiceM.SubCompanyActionDate = Nothing

                myAcCusInvoiceM.IsEnableSVT = "N"
                myAcCusInvoiceM.IsEnableSLT = "N"
                myAcCusInvoiceM.SSTExemptionCertNumber = String.Empty

                myAcCusInvoiceM.AcShippingMethodID = String.Empty

                ' Decided per document date by the company setting, so documents with
                ' different dates in one file can get different flags.
                If CompanySetting.IsEInvoiceMYSEffective(_DocumentDate) = True Then
                    myAcCusInvoiceM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcCusInvoiceM.IsEnableEInvoiceMYS = "N"
                End If
                ' A new document starts in the "Ready to Submit" flow, with every submission,
                ' validation, cancel and process field below left empty or zero.
                myAcCusInvoiceM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                myAcCusInvoiceM.AcEInvoiceDocumentStatusID = String.Empty
                myAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty
                myAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom = Nothing
                myAcCusInvoiceM.EInvoiceEligibleSubmitDateTo = Nothing
                myAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate = Nothing
                myAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo = Nothing
                myAcCusInvoiceM.EInvoiceEligibleCancelDateFrom = Nothing
                myAcCusInvoiceM.EInvoiceEligibleCancelDateTo = Nothing
                myAcCusInvoiceM.IsConsolidatedEInvoice = "N"
                myAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing

                ' Supplier fields come from company settings and buyer fields from the customer
                ' record. When the sheet gives a buyer TIN, DoSaveToDatabase replaces several of
                ' these buyer fields with sheet values.
                myAcCusInvoiceM.EInvoiceRegName_Supplier = CompanySetting.EInvoiceRegName
                myAcCusInvoiceM.EInvoiceRegName_Buyer = myAcCustomer.EInvoiceRegName
                myAcCusInvoiceM.EInvoiceRegTIN_Supplier = CompanySetting.EInvoiceRegTIN
                myAcCusInvoiceM.EInvoiceRegNumber_Supplier = CompanySetting.EInvoiceRegNumber
                myAcCusInvoiceM.EInvoiceSupplierIsMalaysian = CompanySetting.EInvoiceIsMalaysian
                myAcCusInvoiceM.EInvoiceSupplierRegType = CompanySetting.EInvoiceRegType
                myAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC = CompanySetting.EInvoiceRegNumber_NRIC
                myAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = CompanySetting.EInvoiceRegNumber_PASSPORT
                myAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN = CompanySetting.EInvoiceRegNumber_BRN
                myAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY = CompanySetting.EInvoiceRegNumber_ARMY

                ' An empty SST or tourism tax number is stored as "NA" rather than left blank.
                ' The buyer SST number further down follows the same rule.
                If String.IsNullOrEmpty(CompanySetting.EInvoiceRegSSTNumber) = False Then
                    myAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier = CompanySetting.EInvoiceRegSSTNumber
                Else
                    myAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                If String.IsNullOrEmpty(CompanySetting.EInvoiceRegTourismTaxRegNumber) = False Then
                    myAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = CompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                myAcCusInvoiceM.EInvoiceRegEmail_Supplier = CompanySetting.EInvoiceRegEmail
                myAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier = CompanySetting.AcEInvoiceSupplierMSICID
                myAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = CompanySetting.EInvoiceRegBusinessActivityDescription
                ' The buyer TIN read here is the one saved when the sheet's EInvoiceRegTIN_Buyer
                ' cell is empty.
                myAcCusInvoiceM.EInvoiceRegTIN_Buyer = myAcCustomer.EInvoiceRegTIN
                myAcCusInvoiceM.EInvoiceRegNumber_Buyer = myAcCustomer.EInvoiceRegNumber
                ' IsMalaysian and the NRIC, passport, BRN and army numbers always come from the
                ' customer. No sheet column overrides them.
                myAcCusInvoiceM.EInvoiceBuyerIsMalaysian = myAcCustomer.EInvoiceIsMalaysian
                myAcCusInvoiceM.EInvoiceBuyerRegType = myAcCustomer.EInvoiceRegType
                myAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC = myAcCustomer.EInvoiceRegNumber_NRIC
                myAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = myAcCustomer.EInvoiceRegNumber_PASSPORT
                myAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN = myAcCustomer.EInvoiceRegNumber_BRN
                myAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY = myAcCustomer.EInvoiceRegNumber_ARMY

                If String.IsNullOrEmpty(myAcCustomer.EInvoiceRegSSTNumber) = False Then
                    myAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer = myAcCustomer.EInvoiceRegSSTNumber
                Else
                    myAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                ' The customer's email is used unless the sheet supplies a buyer TIN. In that case
                ' the sheet's email replaces it at save time, even when that email cell is empty.
                myAcCusInvoiceM.EInvoiceRegEmail_Buyer = myAcCustomer.EInvoiceRegEmail
                ' The supplier address, including its postal zone, comes from company settings.
                myAcCusInvoiceM.EInvoiceAddressLine0_Supplier = CompanySetting.EInvoiceAddressLine0
                myAcCusInvoiceM.EInvoiceAddressLine1_Supplier = CompanySetting.EInvoiceAddressLine1
                myAcCusInvoiceM.EInvoiceAddressLine2_Supplier = CompanySetting.EInvoiceAddressLine2
                myAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier = CompanySetting.EInvoiceAddressPostalZone
                myAcCusInvoiceM.EInvoiceAddressCityName_Supplier = CompanySetting.EInvoiceAddressCityName
                myAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier = CompanySetting.AcEInvoiceAddressStateID
                myAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier = CompanySetting.AcEInvoiceAddressCountryID
                myAcCusInvoiceM.EInvoiceAddressLine0_Buyer = myAcCustomer.EInvoiceAddressLine0
                myAcCusInvoiceM.EInvoiceAddressLine1_Buyer = myAcCustomer.EInvoiceAddressLine1
                myAcCusInvoiceM.EInvoiceAddressLine2_Buyer = myAcCustomer.EInvoiceAddressLine2
                ' The buyer postal zone has no sheet column. It keeps the customer's value even
                ' when the other buyer address fields are taken from the sheet.
                myAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer = myAcCustomer.EInvoiceAddressPostalZone
                myAcCusInvoiceM.EInvoiceAddressCityName_Buyer = myAcCustomer.EInvoiceAddressCityName
                myAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer = myAcCustomer.AcEInvoiceAddressStateID
                myAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer = myAcCustomer.AcEInvoiceAddressCountryID
                myAcCusInvoiceM.EInvoiceRegContactNumber_Supplier = CompanySetting.EInvoiceRegContactNumber
                myAcCusInvoiceM.EInvoiceRegContactNumber_Buyer = myAcCustomer.EInvoiceRegContactNumber
                ' Copied from the API client created once per run, so every invoice in the run
                ' carries the same version.
                myAcCusInvoiceM.EInvoiceVersion = EInvoiceApiClient.EInvoiceVersion
                ' A fixed document type code, the same for every imported invoice.
                myAcCusInvoiceM.AcEInvoiceDocumentTypeID = "01"
                ' The e-invoice document number is the invoice number itself.
                myAcCusInvoiceM.EInvoiceDocumentNumber = myAcCusInvoiceM.AcCusInvoiceMID
                myAcCusInvoiceM.EInvoiceValidationUUID_Original = String.Empty
                myAcCusInvoiceM.EInvoiceCancelReason = String.Empty
                ' EInvoiceDate keeps midnight of the document date. Only EInvoiceDateTime below
                ' gets a time of day.
                myAcCusInvoiceM.EInvoiceDate = _DocumentDate
                ' The date part comes from the document and the time of day from the clock. A
                ' document built at 14:05:09 gets its document date at 14:05:09.
                myAcCusInvoiceM.EInvoiceDateTime = New Date(_DocumentDate.Year, _DocumentDate.Month, _DocumentDate.Day, Now().Hour, Now().Minute, Now().Second)
                myAcCusInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency comes from company settings, separately from
                ' AcCurrencyID above; its rate stays 1.
                myAcCusInvoiceM.AcEInvoiceCurrencyID = CompanySetting.AcCurrencyID
                myAcCusInvoiceM.EInvoiceCurrencyRate = 1

                ' No billing period is recorded: the frequency is empty and both period dates stay
                ' Nothing, which the save writes as DBNull.
                myAcCusInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty
                myAcCusInvoiceM.EInvoiceBillingPeriodStartDate = Nothing
                myAcCusInvoiceM.EInvoiceBillingPeriodEndDate = Nothing
                ' A fixed tax type code for the whole document. Each line takes its own tax type
                ' from its stock record.
                myAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document = "06"
                myAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ' Nothing here, but replaced with an empty string after the line sums, so the
                ' value saved is an empty string.
                myAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0

                ' Placeholders only. After the line loop every one of these totals is assigned
                ' again: fee charge and rounding to 0, and the rest from the line sums.
                myAcCusInvoiceM.EInvoiceTotalExcludingTax = 0
                myAcCusInvoiceM.EInvoiceTotalIncludingTax = 0
                myAcCusInvoiceM.EInvoiceTotalNetAmount = 0
                myAcCusInvoiceM.EInvoiceTotalDiscountValue = 0
                myAcCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                myAcCusInvoiceM.EInvoiceTotalTaxAmount = 0
                myAcCusInvoiceM.EInvoiceTotalPayableAmount = 0
                myAcCusInvoiceM.EInvoiceRoundingAmount = 0
                ' No payment mode, bank account, payment terms or prepayment details are recorded.
                ' The sheet's TERMS goes to AcTermID, not to EInvoicePaymentTerms.
                myAcCusInvoiceM.AcEInvoicePaymentModeID = String.Empty
                myAcCusInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty
                myAcCusInvoiceM.EInvoicePaymentTerms = String.Empty
                myAcCusInvoiceM.EInvoicePrePaymentAmount = 0
                myAcCusInvoiceM.EInvoicePrePaymentDate = Nothing
                myAcCusInvoiceM.EInvoicePrePaymentDateTime = Nothing
                myAcCusInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing
                myAcCusInvoiceM.EInvoiceBillReferenceNumber = Nothing

                ' Billing is marked as the shipping address, so the shipping recipient fields
                ' below stay empty apart from the fixed Malaysian and BRN defaults.
                myAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable = "N"
                myAcCusInvoiceM.EInvoiceIsBillingSameAsShipping = "Y"

                myAcCusInvoiceM.EInvoiceShippingRecipientName = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientTIN = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myAcCusInvoiceM.EInvoiceShippingRecipientRegType = "BRN"
                myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                myAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcCusInvoiceM.EInvoiceIncoterms = String.Empty
                myAcCusInvoiceM.EInvoiceFreeTradeAgreement = String.Empty
                myAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                ' No additional discount, fee or other charge is set at document level, so the
                ' document totals come from the lines alone.
                myAcCusInvoiceM.EInvoiceAdditionalDiscountAmount = 0
                myAcCusInvoiceM.EInvoiceAdditionalFeeAmount = 0
                myAcCusInvoiceM.EInvoiceOtherChargesIsEnabled = "N"
                myAcCusInvoiceM.EInvoiceOtherChargesAmount = 0
                myAcCusInvoiceM.EInvoiceOtherChargesReason = String.Empty

                ' e-Invoice
                myAcCusInvoiceM.EInvoiceSubmissionUUID = String.Empty

                ' Validation, submission, status-query and cancel fields all start empty, N or
                ' Nothing. Nothing in this method contacts the e-invoice service.
                myAcCusInvoiceM.EInvoiceValidationUUID = String.Empty
                myAcCusInvoiceM.EInvoiceValidationDateTime = Nothing
                myAcCusInvoiceM.EInvoiceValidationDate = Nothing
                myAcCusInvoiceM.EInvoiceValidationLink = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionDocumentUUID = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                ' Every IsRejected and IsError flag starts as N rather than empty.
                myAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected = "N"
                myAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionRequestDate = Nothing
                myAcCusInvoiceM.EInvoiceSubmissionRequestBy = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionRequestBody = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseDate = Nothing
                myAcCusInvoiceM.EInvoiceSubmissionResponseBy = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseBody = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseIsError = "N"
                myAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionRequestDate = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionRequestBy = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionRequestBody = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseDate = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseBy = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseBody = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError = "N"
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                myAcCusInvoiceM.EInvoiceCancelRequestDate = Nothing
                myAcCusInvoiceM.EInvoiceCancelRequestBy = String.Empty
                myAcCusInvoiceM.EInvoiceCancelRequestBody = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseDate = Nothing
                myAcCusInvoiceM.EInvoiceCancelResponseBy = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseBody = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseIsError = "N"
                myAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseErrorCode = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseErrorMessage = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseErrorTarget = String.Empty
                myAcCusInvoiceM.EInvoiceCancelResponseErrorDetails = String.Empty
                myAcCusInvoiceM.EInvoiceProcessStamp = 0
                myAcCusInvoiceM.EInvoiceProcessName = String.Empty
                myAcCusInvoiceM.EInvoiceProcessBy = String.Empty
                myAcCusInvoiceM.EInvoiceProcessStartDate = Nothing
                myAcCusInvoiceM.EInvoiceProcessEndDate = Nothing
                myAcCusInvoiceM.EInvoiceProcessLog = String.Empty
                myAcCusInvoiceM.EInvoiceSEPSelfServiceUrl = String.Empty

                ' No match to another document is recorded. The lines are likewise built with
                ' MatchIsActive N.
                myAcCusInvoiceM.EInvoiceMatchType = String.Empty
                myAcCusInvoiceM.EInvoiceMatchDocumentNo = String.Empty
                myAcCusInvoiceM.EInvoiceMatchReferenceNumber = String.Empty

                ' itemNo counts lines within this header row only. It starts at 0 and becomes 1 on
                ' the first line.
                Dim itemNo As Integer = 0
                ' Lines are numbered from 1 in sheet order, and ItemDisplaySeq always equals
                ' ItemNo.
                For Each pi_Items As DataRow In paramCusInvoiceD.Rows
                    itemNo = itemNo + 1

                    ' Lines always take the header's company, which is the task's AcCompanyID.
                    Dim _AcCompanyID_Item As String = _AcCompanyID
                    Dim _AcStockID As String
                    Dim _UomId As String
                    Dim _ItemRemark1 As String

                    ' The defaults of 0 apply when a cell is empty. A line with no Unit Price is
                    ' built with price 0 and totals of 0 rather than failing.
                    Dim itemUnitPrice As Decimal = 0.0
                    Dim qty As Decimal = 0.0
                    Dim discount As Decimal = 0.0
                    Dim taxDiscount As Decimal = 0.0
                    Dim strTax As String = 0.0
                    Dim intTaxInclusive As Integer = 0
                    Dim strTaxInclusive As String = "N"
                    Dim decTaxAmt As Decimal = 0.0
                    Dim decTotalAmount As Decimal = 0.0

                    ' Stock and UOM were validated as a pair in DoSyncData; here they are copied
                    ' as read.
                    _AcStockID = pi_Items("Stock ID").ToString
                    _UomId = pi_Items("UOM ID").ToString
                    _ItemRemark1 = pi_Items("Item Remark 1").ToString
                    strTax = pi_Items("Discount").ToString
                    strTax = pi_Items("Tax").ToString

                    If String.IsNullOrEmpty(pi_Items("Quantity").ToString()) = False Then
                        ' Convert.ToDecimal accepts a numeric cell, or numeric text in the current
                        ' culture. Anything else throws, and this document fails as an input
                        ' error.
                        qty = Convert.ToDecimal(pi_Items("Quantity"))
                    End If

                    If String.IsNullOrEmpty(pi_Items("Unit Price").ToString()) = False Then
                        itemUnitPrice = Convert.ToDecimal(pi_Items("Unit Price"))
                    End If

                    ' Discount converts the same way as Quantity. An empty cell means no discount.
                    If String.IsNullOrEmpty(pi_Items("Discount").ToString()) = False Then
                        discount = Convert.ToDecimal(pi_Items("Discount"))
                    End If

                    If String.IsNullOrEmpty(pi_Items("TaxInclusive").ToString()) = False Then
                        ' A numeric cell is rounded to the nearest whole number, with halves going
                        ' to even, before the Y/N choice. So 0.4 gives N and 0.6 gives Y;
                        ' whole-number text converts as written.
                        intTaxInclusive = Convert.ToInt32(pi_Items("TaxInclusive"))
                    End If

                    ' An empty cell or 0 gives "N", and any other whole number gives "Y". Text
                    ' such as "Y" makes Convert.ToInt32 throw, and the document fails.
                    If intTaxInclusive = 0 Then
                        strTaxInclusive = "N"
                    Else
                        strTaxInclusive = "Y"
                    End If

                    ' TaxAmt is stored only as the line's tax amount; it is never added to any
                    ' price or total field of the line.
                    If String.IsNullOrEmpty(pi_Items("TaxAmt").ToString()) = False Then
                        decTaxAmt = Convert.ToDecimal(pi_Items("TaxAmt"))
                    End If

                    ' Queried once per line, with the header's company, the line's stock and its
                    ' UOM. A stock repeated on several lines is read once for each line.
                    Dim DtStockInfo As DataTable = SmartIntegrationLib.GetStockInfo(_AcCompanyID_Item, _AcStockID, _UomId, myDBConnection)
                    ' Stays Nothing when the lookup returns Nothing, and the first DrStockInfo
                    ' column read below then throws. That failure is not an input error, so
                    ' DoSyncData stops the run.
                    Dim DrStockInfo As DataRow = Nothing
                    If Not DtStockInfo Is Nothing Then
                        ' Rows(0) needs at least one stock row. An empty table throws, and
                        ' DoCalculate returns False with that message.
                        DrStockInfo = DtStockInfo.Rows(0)
                    End If

                    ' Detail
                    Dim _myAcCusInvoiceD As New SmartAcc.DynaMod.Models.AcCusInvoiceD
                    ' Each line gets a fresh GUID as its key, independent of ItemNo.
                    _myAcCusInvoiceD.AcCusInvoiceDID = Guid.NewGuid.ToString
                    ' The line's parent key is the header's invoice number.
                    _myAcCusInvoiceD.AcCusInvoiceMID = myAcCusInvoiceM.AcCusInvoiceMID
                    _myAcCusInvoiceD.ItemNo = itemNo
                    _myAcCusInvoiceD.ItemDisplaySeq = itemNo
                    _myAcCusInvoiceD.AcCompanyID = _AcCompanyID_Item
                    _myAcCusInvoiceD.AcStockID = _AcStockID
                    ' The full UOM code is stored. Only the e-invoice measurement further down is
                    ' shortened.
                    _myAcCusInvoiceD.AcStockUOMID = _UomId

                    ' Unit price and quantity are stored exactly as converted, with no rounding
                    ' here.
                    _myAcCusInvoiceD.ItemUnitPrice = itemUnitPrice
                    _myAcCusInvoiceD.ItemQuantity = qty
                    ' Gross is price times quantity. The discount is a money amount subtracted
                    ' from gross, not a percent: price 12.50, quantity 4 and discount 5 give
                    ' gross 50.00 and total 45.00.
                    _myAcCusInvoiceD.ItemGrossTotal = itemUnitPrice * qty
                    ' ItemDiscountType receives the discount amount's text, so a discount of 5 is
                    ' stored as "5". The header's DocumentDiscountType stays empty.
                    _myAcCusInvoiceD.ItemDiscountType = discount.ToString
                    _myAcCusInvoiceD.ItemDiscountAmount = discount
                    ' Nothing limits the discount. Price 10, quantity 1 and discount 15 give a
                    ' line total of -5.
                    _myAcCusInvoiceD.ItemTotalPrice = _myAcCusInvoiceD.ItemGrossTotal - _myAcCusInvoiceD.ItemDiscountAmount

                    ' With a rate of 1, the three Local amounts below equal their document
                    ' amounts.
                    _myAcCusInvoiceD.ItemCurrencyRate = 1
                    _myAcCusInvoiceD.ItemLocalGrossTotal = _myAcCusInvoiceD.ItemGrossTotal * _myAcCusInvoiceD.ItemCurrencyRate
                    _myAcCusInvoiceD.ItemLocalDiscountAmount = _myAcCusInvoiceD.ItemDiscountAmount * _myAcCusInvoiceD.ItemCurrencyRate
                    _myAcCusInvoiceD.ItemLocalTotalPrice = _myAcCusInvoiceD.ItemTotalPrice * _myAcCusInvoiceD.ItemCurrencyRate
                    _myAcCusInvoiceD.ItemRemark1 = _ItemRemark1
                    ' Only ItemRemark1 comes from the sheet. ItemRemark2 and ItemRemark3 stay
                    ' empty.
                    _myAcCusInvoiceD.ItemRemark2 = String.Empty

                    ' Lines are not matched to any other document: inactive, with no type, no
                    ' document and item number 0.
                    _myAcCusInvoiceD.MatchIsActive = "N"
                    _myAcCusInvoiceD.MatchType = String.Empty
                    _myAcCusInvoiceD.MatchDocumentNo = String.Empty
                    _myAcCusInvoiceD.MatchItemNo = 0

                    ' Uses the same user and dtNow as the header, so the header and its lines
                    ' carry identical stamps.
                    _myAcCusInvoiceD.CreateBy = userId
                    _myAcCusInvoiceD.CreateDate = dtNow
                    _myAcCusInvoiceD.EditBy = userId
                    _myAcCusInvoiceD.EditDate = dtNow
                    _myAcCusInvoiceD.Stamp = 0

                    ' No tax code is set on the line; the tax amount is carried by ItemGSTAmount
                    ' instead.
                    _myAcCusInvoiceD.AcTaxID = String.Empty

                    ' The Y/N value derived from TaxInclusive. The header's net amount uses it to
                    ' decide whether TaxAmt is added.
                    _myAcCusInvoiceD.ItemIsGSTInclusive = strTaxInclusive
                    _myAcCusInvoiceD.ItemIsCapitalGoods = "N"
                    ' The GST percent is 0, and every WithGST/WithoutGST pair below copies the
                    ' same net value. In the example above, ItemTotalPriceWithGST is 45.00
                    ' whatever TaxAmt holds.
                    _myAcCusInvoiceD.ItemGSTPercent = 0
                    ' ItemUnitPriceInput records the price as entered, which is the same as
                    ' ItemUnitPrice here.
                    _myAcCusInvoiceD.ItemUnitPriceInput = _myAcCusInvoiceD.ItemUnitPrice
                    _myAcCusInvoiceD.ItemUnitPriceWithGST = _myAcCusInvoiceD.ItemUnitPrice
                    _myAcCusInvoiceD.ItemUnitPriceWithoutGST = _myAcCusInvoiceD.ItemUnitPrice
                    _myAcCusInvoiceD.ItemGrossTotalWithGST = _myAcCusInvoiceD.ItemGrossTotal
                    _myAcCusInvoiceD.ItemGrossTotalWithoutGST = _myAcCusInvoiceD.ItemGrossTotal
                    _myAcCusInvoiceD.ItemDiscountAmountWithGST = _myAcCusInvoiceD.ItemDiscountAmount
                    _myAcCusInvoiceD.ItemDiscountAmountWithoutGST = _myAcCusInvoiceD.ItemDiscountAmount
                    _myAcCusInvoiceD.ItemTotalPriceWithGST = _myAcCusInvoiceD.ItemTotalPrice
                    _myAcCusInvoiceD.ItemTotalPriceWithoutGST = _myAcCusInvoiceD.ItemTotalPrice
                    ' TaxAmt goes here unchanged. It feeds DocumentItemGSTAmount,
                    ' EInvoiceItemTaxAmount and the e-invoice tax totals.
                    _myAcCusInvoiceD.ItemGSTAmount = decTaxAmt
                    _myAcCusInvoiceD.ItemLocalGSTAmount = decTaxAmt * _myAcCusInvoiceD.ItemCurrencyRate
                    _myAcCusInvoiceD.ItemLocalGrossTotalWithGST = _myAcCusInvoiceD.ItemGrossTotalWithGST * _myAcCusInvoiceD.ItemCurrencyRate
                    _myAcCusInvoiceD.ItemLocalGrossTotalWithoutGST = _myAcCusInvoiceD.ItemGrossTotalWithoutGST * _myAcCusInvoiceD.ItemCurrencyRate
                    _myAcCusInvoiceD.ItemLocalDiscountAmountWithGST = _myAcCusInvoiceD.ItemDiscountAmountWithGST * _myAcCusInvoiceD.ItemCurrencyRate
                    _myAcCusInvoiceD.ItemLocalDiscountAmountWithoutGST = _myAcCusInvoiceD.ItemDiscountAmountWithoutGST * _myAcCusInvoiceD.ItemCurrencyRate
                    _myAcCusInvoiceD.ItemLocalTotalPriceWithGST = _myAcCusInvoiceD.ItemTotalPriceWithGST * _myAcCusInvoiceD.ItemCurrencyRate
                    _myAcCusInvoiceD.ItemLocalTotalPriceWithoutGST = _myAcCusInvoiceD.ItemTotalPriceWithoutGST * _myAcCusInvoiceD.ItemCurrencyRate

                    ' An empty or DBNull sales account on the stock record falls back to the
                    ' company's default sales account.
                    If DrStockInfo("AccountNoSales").ToString = String.Empty Then
                        _myAcCusInvoiceD.AccountNoItem = CompanySetting.AccountNoSales
                    Else
                        _myAcCusInvoiceD.AccountNoItem = DrStockInfo("AccountNoSales").ToString
                    End If

                    ' The GST output account, department and job come from company settings for
                    ' every line, whatever the stock.
                    _myAcCusInvoiceD.AccountNoGST = CompanySetting.AccountNoGSTOutputControl
                    _myAcCusInvoiceD.AcAccountDepartmentID = CompanySetting.AcAccountDepartmentID
                    _myAcCusInvoiceD.AcAccountJobID = CompanySetting.AcAccountJobID

                    ' Channel and marketplace fields are left unset. The channel ids are Nothing,
                    ' which the save writes as DBNull; the marketplace fields are empty strings.
                    _myAcCusInvoiceD.AcDocumentChannelID = Nothing
                    _myAcCusInvoiceD.AcDocumentChannelStoreID = Nothing
                    _myAcCusInvoiceD.AcDocumentChannelOrderID = Nothing
                    _myAcCusInvoiceD.AcDocumentChannelOrderItemID = Nothing
                    ' The line salesman stays empty and the commissions stay 0. The header's
                    ' salesman is not copied down here.
                    _myAcCusInvoiceD.AcSalesmanID = String.Empty
                    _myAcCusInvoiceD.AcSalesmanID02 = String.Empty
                    _myAcCusInvoiceD.SalesmanCommissionAmount = 0
                    _myAcCusInvoiceD.SalesmanCommissionAmount02 = 0
                    _myAcCusInvoiceD.AcTariffID = String.Empty
                    _myAcCusInvoiceD.AcDocumentMarketplaceOrderID = String.Empty
                    _myAcCusInvoiceD.AcDocumentMarketplaceChannelName = String.Empty
                    ' The barcode comes from the stock record. A DBNull value becomes an empty
                    ' string through ToString.
                    _myAcCusInvoiceD.StockBarcode = DrStockInfo("StockBarcode").ToString
                    _myAcCusInvoiceD.ItemRemark3 = String.Empty
                    ' The classification and tax type come from the stock record. The sheet's
                    ' Classification column is only logged.
                    _myAcCusInvoiceD.AcEInvoiceItemClassificationID = DrStockInfo("AcEInvoiceItemClassificationID").ToString

                    ' The e-invoice description is capped at 300 characters; ItemRemark1
                    ' itself keeps the full text. ItemRemark1 comes from ToString, so it is
                    ' never Nothing here.
                    If _myAcCusInvoiceD.ItemRemark1.Length <= 300 Then
                        ' A remark of 350 characters keeps its first 300 as the description; a
                        ' remark of 300 or fewer is used whole.
                        _myAcCusInvoiceD.EInvoiceItemDescription = _myAcCusInvoiceD.ItemRemark1
                    Else
                        _myAcCusInvoiceD.EInvoiceItemDescription = _myAcCusInvoiceD.ItemRemark1.Substring(0, 300)
                    End If

                    ' With GST off, the without-GST unit price equals the unit price, so the
                    ' e-invoice price is the sheet's Unit Price.
                    _myAcCusInvoiceD.EInvoiceItemUnitPrice = _myAcCusInvoiceD.ItemUnitPriceWithoutGST

                    ' Each line's tax type comes from its stock record, separately from the
                    ' document-level code set on the header.
                    _myAcCusInvoiceD.AcEInvoiceItemTaxTypeID = DrStockInfo("AcEInvoiceItemTaxTypeID").ToString
                    ' The rate is always 0, because ItemGSTPercent is 0, even when TaxAmt is not
                    ' zero.
                    _myAcCusInvoiceD.EInvoiceItemTaxRate = _myAcCusInvoiceD.ItemGSTPercent
                    _myAcCusInvoiceD.EInvoiceItemTaxAmount = _myAcCusInvoiceD.ItemGSTAmount
                    _myAcCusInvoiceD.EInvoiceItemTaxExemptionDetails = String.Empty
                    _myAcCusInvoiceD.EInvoiceItemAmountExemptedFromTax = 0

                    ' The subtotal is gross (price times quantity), and the total excluding tax is
                    ' net of discount: 50.00 and 45.00 in the example above.
                    _myAcCusInvoiceD.EInvoiceItemSubTotal = _myAcCusInvoiceD.ItemGrossTotalWithoutGST
                    _myAcCusInvoiceD.EInvoiceItemTotalExcludingTax = _myAcCusInvoiceD.ItemTotalPriceWithoutGST
                    ' The e-invoice quantity is the same decimal as ItemQuantity, with no
                    ' rounding.
                    _myAcCusInvoiceD.EInvoiceItemQuantity = _myAcCusInvoiceD.ItemQuantity

                    ' The e-invoice measurement is capped at five characters, so "CARTONS"
                    ' becomes "CARTO". AcStockUOMID keeps the full code.
                    If _myAcCusInvoiceD.AcStockUOMID.Length <= 5 Then
                        _myAcCusInvoiceD.EInvoiceItemMeasurement = _myAcCusInvoiceD.AcStockUOMID
                    Else
                        _myAcCusInvoiceD.EInvoiceItemMeasurement = _myAcCusInvoiceD.AcStockUOMID.Substring(0, 5)
                    End If

                    _myAcCusInvoiceD.EInvoiceItemDiscountRate = 0
                    ' The discount is sent as an amount with a rate of 0, since the sheet gives
                    ' money, not a percent.
                    _myAcCusInvoiceD.EInvoiceItemDiscountAmount = _myAcCusInvoiceD.ItemDiscountAmount
                    _myAcCusInvoiceD.EInvoiceItemFeeChargeRate = 0
                    _myAcCusInvoiceD.EInvoiceItemFeeChargeAmount = 0
                    _myAcCusInvoiceD.EInvoiceItemProductTariffCode = String.Empty
                    _myAcCusInvoiceD.AcEInvoiceItemOriginCountryID = String.Empty
                    _myAcCusInvoiceD.AcINCardPointExemptID = String.Empty

                    ' Lines are added in sheet order, which is also the order DoSaveToDatabase
                    ' writes them.
                    myAcCusInvoiceD.Add(_myAcCusInvoiceD)

                Next

                ' Header
                myAcCusInvoiceM.DocumentItemGrossTotal = myAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotal)
                myAcCusInvoiceM.DocumentItemDiscountTotal = myAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmount)
                myAcCusInvoiceM.DocumentItemTotalPrice = myAcCusInvoiceD.Sum(Function(x) x.ItemTotalPrice)
                myAcCusInvoiceM.DocumentDiscountType = String.Empty
                ' No document-level discount, so the document totals equal the line sums.
                myAcCusInvoiceM.DocumentDiscountAmount = 0
                ' Line totals plus the TaxAmt values of tax-exclusive lines, so exclusive lines of
                ' 45.00 and 20.00 with tax of 3.60 and 1.60 give 70.20 here, and the same value
                ' flows to the final and local amounts.
                myAcCusInvoiceM.DocumentNetAmount = myAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST + If(x.ItemIsGSTInclusive = "Y", 0D, x.ItemGSTAmount))
                myAcCusInvoiceM.DocumentCentBalance = 0
                ' No cent rounding, so the final amount equals the net amount.
                myAcCusInvoiceM.DocumentFinalAmount = myAcCusInvoiceM.DocumentNetAmount
                ' At a rate of 1 this equals DocumentItemTotalPrice, 65.00 in the example.
                myAcCusInvoiceM.DocumentLocalItemTotalPrice = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalTotalPrice)
                myAcCusInvoiceM.DocumentLocalDiscountAmount = 0
                ' The local net and final amounts copy DocumentNetAmount, so they include the tax
                ' of exclusive lines as well: 70.20 in the example.
                myAcCusInvoiceM.DocumentLocalNetAmount = myAcCusInvoiceM.DocumentNetAmount
                myAcCusInvoiceM.DocumentLocalCentBalance = 0
                myAcCusInvoiceM.DocumentLocalFinalAmount = myAcCusInvoiceM.DocumentNetAmount

                ' GST is off, so each WithGST and WithoutGST total pair holds the same sum.
                myAcCusInvoiceM.DocumentItemGrossTotalWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithGST)
                myAcCusInvoiceM.DocumentItemGrossTotalWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myAcCusInvoiceM.DocumentItemDiscountAmountWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myAcCusInvoiceM.DocumentItemTotalPriceWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcCusInvoiceM.DocumentItemTotalPriceWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' Sums TaxAmt over every line, tax-inclusive lines included.
                myAcCusInvoiceM.DocumentItemGSTAmount = myAcCusInvoiceD.Sum(Function(x) x.ItemGSTAmount)
                myAcCusInvoiceM.DocumentItemLocalGSTAmount = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalGSTAmount)
                myAcCusInvoiceM.DocumentLocalItemGrossTotal = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotal)
                myAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                ' The per-tax-type amounts stay 0; tax appears only in the totals below.
                myAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0

                ' At a rate of 1, the local discount total equals the document discount total.
                myAcCusInvoiceM.EInvoiceTotalDiscountValue = myAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                myAcCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                myAcCusInvoiceM.EInvoiceRoundingAmount = 0

                ' The e-invoice tax total is the sum of TaxAmt over all lines, 5.20 in the
                ' example.
                myAcCusInvoiceM.EInvoiceTotalTaxAmount = myAcCusInvoiceM.DocumentItemGSTAmount
                ' The net amount is the net line total, 65.00 in the example.
                myAcCusInvoiceM.EInvoiceTotalNetAmount = myAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                ' DocumentDiscountAmount is 0, so this equals the sum of the net line totals:
                ' 65.00 in the example.
                myAcCusInvoiceM.EInvoiceTotalExcludingTax = myAcCusInvoiceM.DocumentItemTotalPriceWithoutGST - myAcCusInvoiceM.DocumentDiscountAmount
                ' Adds the TaxAmt sum. Tax amounts of 3.60 and 1.60 on the example lines give
                ' 5.20 of tax and 70.20 in total.
                myAcCusInvoiceM.EInvoiceTotalIncludingTax = myAcCusInvoiceM.EInvoiceTotalExcludingTax + myAcCusInvoiceM.DocumentItemGSTAmount
                ' Payable is DocumentFinalAmount: 70.20 in the example.
                myAcCusInvoiceM.EInvoiceTotalPayableAmount = myAcCusInvoiceM.DocumentFinalAmount

                ' Assigned inside the loop, so each header row replaces the previous output.
                paramAcCusInvoiceM = myAcCusInvoiceM
                ' Both outputs are replaced together, so the header and its lines always come from
                ' the same pass.
                paramAcCusInvoiceD = myAcCusInvoiceD

            Next
            '==================================================================================
            blnResult = True
        Catch ex As Exception
            ' A date or amount that does not convert fails only the document; the caller
            ' stops the run for any other exception.
            FIsInputError = TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            ' The exception's message is the only error detail returned. Its type survives only
            ' through FIsInputError.
            paramError = ex.Message
            blnResult = False
        End Try

        Return blnResult
    End Function

    ''' <summary>
    ''' Writes one header row and its lines through two SqlDataAdapters, whose INSERT commands
    ''' come from SqlCommandBuilder. paramAcCusInvoiceMFromExcel must have at least one row,
    ''' because its first row supplies the buyer overrides.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusInvoiceM As SmartAcc.DynaMod.Models.AcCusInvoiceM, ByRef paramMyAcCusInvoiceD As List(Of SmartAcc.DynaMod.Models.AcCusInvoiceD), ByRef paramError As String, ByRef paramAcCusInvoiceMFromExcel As DataTable) As Boolean
        ' Stays False unless both tables are written and the transaction commits.
        Dim blnResult As Boolean = False
        Try
            ' WHERE 1 = 2 returns no rows but the full column schema, so NewRow gets every
            ' column and the builder can generate the INSERT.
            Dim sqlSelectM As String = "SELECT * FROM AcCusInvoiceM WHERE 1 = 2"                  '--(1) 
            Dim sqlSelectD As String = "SELECT * FROM AcCusInvoiceD WHERE 1 = 2"                  '--(1) 

            ' Uses its own connection. Fill opens and closes it itself; it is opened for the
            ' inserts, which run in one transaction.
            Using conn As New SqlConnection(myDBConnection.DBConnectionString)

                '--(4) SqlAdapter(s)
                Dim daM As New SqlClient.SqlDataAdapter(sqlSelectM, conn)
                ' SqlCommandBuilder needs the SELECT to read a single table, which each query
                ' does. It generates the INSERT when GetInsertCommand is called.
                Dim cmdBuilderM As New SqlClient.SqlCommandBuilder(daM)
                Dim daD As New SqlClient.SqlDataAdapter(sqlSelectD, conn)
                Dim cmdBuilderD As New SqlClient.SqlCommandBuilder(daD)

                '--(5) Fill AcCusInvoiceM with DataTable
                Dim dt As New DataTable("AcCusInvoiceM")
                ' After Fill, dt has every AcCusInvoiceM column and no rows.
                daM.Fill(dt)

                Dim dt1 As New DataTable("AcCusInvoiceD")
                ' dt1 likewise gets the AcCusInvoiceD columns and no rows.
                daD.Fill(dt1)

                '==================================================================================
                Dim r As DataRow
                ' A detached row with every column DBNull. Any column not assigned below is
                ' inserted as NULL.
                r = dt.NewRow()
                Dim strEInvoiceRegTIN_Buyer As String = ""
                ' Only the first row is read; DoSyncData passes the document's single grouped
                ' header row. ToString turns an empty cell into an empty string, and that string
                ' decides the override below.
                strEInvoiceRegTIN_Buyer = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegTIN_Buyer").ToString

                ' Header
                r("AcCusInvoiceMID") = paramMyAcCusInvoiceM.AcCusInvoiceMID
                r("AcCustomerID") = paramMyAcCusInvoiceM.AcCustomerID
                r("AcLocationID") = paramMyAcCusInvoiceM.AcLocationID
                ' DocumentDate holds the parsed date at midnight.
                r("DocumentDate") = paramMyAcCusInvoiceM.DocumentDate
                r("AcTermID") = paramMyAcCusInvoiceM.AcTermID
                r("AcSalesmanID") = paramMyAcCusInvoiceM.AcSalesmanID
                ' Totals go in as computed. With the example lines they are gross 70.00, discount
                ' 5.00 and total price 65.00, with net and final amounts of 70.20.
                r("DocumentItemGrossTotal") = paramMyAcCusInvoiceM.DocumentItemGrossTotal
                r("DocumentItemDiscountTotal") = paramMyAcCusInvoiceM.DocumentItemDiscountTotal
                r("DocumentItemTotalPrice") = paramMyAcCusInvoiceM.DocumentItemTotalPrice
                r("DocumentDiscountType") = paramMyAcCusInvoiceM.DocumentDiscountType
                r("DocumentDiscountAmount") = paramMyAcCusInvoiceM.DocumentDiscountAmount
                r("DocumentNetAmount") = paramMyAcCusInvoiceM.DocumentNetAmount
                r("DocumentCentBalance") = paramMyAcCusInvoiceM.DocumentCentBalance
                r("DocumentFinalAmount") = paramMyAcCusInvoiceM.DocumentFinalAmount
                r("AcCurrencyID") = paramMyAcCusInvoiceM.AcCurrencyID
                r("CurrencyRate") = paramMyAcCusInvoiceM.CurrencyRate
                r("DocumentLocalItemTotalPrice") = paramMyAcCusInvoiceM.DocumentLocalItemTotalPrice
                r("DocumentLocalDiscountAmount") = paramMyAcCusInvoiceM.DocumentLocalDiscountAmount
                r("DocumentLocalNetAmount") = paramMyAcCusInvoiceM.DocumentLocalNetAmount
                r("DocumentLocalCentBalance") = paramMyAcCusInvoiceM.DocumentLocalCentBalance
                r("DocumentLocalFinalAmount") = paramMyAcCusInvoiceM.DocumentLocalFinalAmount
                r("RefDocumentNo") = paramMyAcCusInvoiceM.RefDocumentNo
                r("DocumentRemark") = paramMyAcCusInvoiceM.DocumentRemark
                r("ExtraRemark1") = paramMyAcCusInvoiceM.ExtraRemark1
                r("ExtraRemark2") = paramMyAcCusInvoiceM.ExtraRemark2
                r("ExtraRemark3") = paramMyAcCusInvoiceM.ExtraRemark3
                r("ExtraRemark4") = paramMyAcCusInvoiceM.ExtraRemark4
                r("DocumentNote") = paramMyAcCusInvoiceM.DocumentNote
                r("IsCancel") = paramMyAcCusInvoiceM.IsCancel
                r("DocumentYourReference") = paramMyAcCusInvoiceM.DocumentYourReference
                r("ShipToRemark") = paramMyAcCusInvoiceM.ShipToRemark
                r("ShipToShipVia") = paramMyAcCusInvoiceM.ShipToShipVia
                ' The ship-to fields come from the customer record through DoCalculate. No sheet
                ' value overrides them here.
                r("ShipToAddress1") = paramMyAcCusInvoiceM.ShipToAddress1
                r("ShipToAddress2") = paramMyAcCusInvoiceM.ShipToAddress2
                r("ShipToAddress3") = paramMyAcCusInvoiceM.ShipToAddress3
                r("ShipToAddress4") = paramMyAcCusInvoiceM.ShipToAddress4
                r("ShipToPhone1") = paramMyAcCusInvoiceM.ShipToPhone1
                r("ShipToPhone2") = paramMyAcCusInvoiceM.ShipToPhone2
                r("ShipToFax") = paramMyAcCusInvoiceM.ShipToFax
                r("ShipToContact1") = paramMyAcCusInvoiceM.ShipToContact1
                r("ShipToContact2") = paramMyAcCusInvoiceM.ShipToContact2
                r("ShipToAttention") = paramMyAcCusInvoiceM.ShipToAttention
                r("CreateBy") = paramMyAcCusInvoiceM.CreateBy
                r("CreateDate") = paramMyAcCusInvoiceM.CreateDate
                r("EditBy") = paramMyAcCusInvoiceM.EditBy
                r("EditDate") = paramMyAcCusInvoiceM.EditDate
                r("Stamp") = paramMyAcCusInvoiceM.Stamp
                r("AcCountryID") = paramMyAcCusInvoiceM.AcCountryID
                r("AcCompanyID") = paramMyAcCusInvoiceM.AcCompanyID

                r("IsEnableGST") = paramMyAcCusInvoiceM.IsEnableGST
                r("DocumentItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithGST
                r("DocumentItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithoutGST
                r("DocumentItemDiscountAmountWithGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithGST
                r("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                r("DocumentItemTotalPriceWithGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithGST
                r("DocumentItemTotalPriceWithoutGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                r("DocumentItemGSTAmount") = paramMyAcCusInvoiceM.DocumentItemGSTAmount
                r("DocumentItemLocalGSTAmount") = paramMyAcCusInvoiceM.DocumentItemLocalGSTAmount
                r("DocumentLocalItemGrossTotal") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotal
                r("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST
                r("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                r("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST
                r("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST

                r("AccountNoTrade") = paramMyAcCusInvoiceM.AccountNoTrade
                r("AcAccountDepartmentID") = paramMyAcCusInvoiceM.AcAccountDepartmentID
                r("AcAccountJobID") = paramMyAcCusInvoiceM.AcAccountJobID
                r("AccountNoDiscount") = paramMyAcCusInvoiceM.AccountNoDiscount
                r("AccountNoTax") = paramMyAcCusInvoiceM.AccountNoTax

                r("IsDepositTransaction") = paramMyAcCusInvoiceM.IsDepositTransaction
                r("AcCusSalesOrderMID") = paramMyAcCusInvoiceM.AcCusSalesOrderMID
                r("IsRoundCent") = paramMyAcCusInvoiceM.IsRoundCent

                r("ExportDeclarationNumber") = paramMyAcCusInvoiceM.ExportDeclarationNumber

                r("SubCompanyIsImport") = paramMyAcCusInvoiceM.SubCompanyIsImport
                r("SubCompanyActionBy") = paramMyAcCusInvoiceM.SubCompanyActionBy
                ' Each optional date below follows this same rule: DBNull when unset, the
                ' value otherwise.
                If paramMyAcCusInvoiceM.SubCompanyActionDate Is Nothing Then
                    r("SubCompanyActionDate") = DBNull.Value
                Else
                    r("SubCompanyActionDate") = paramMyAcCusInvoiceM.SubCompanyActionDate
                End If

                '// Sales And Service Tax Information
                r("IsEnableSVT") = paramMyAcCusInvoiceM.IsEnableSVT
                r("IsEnableSLT") = paramMyAcCusInvoiceM.IsEnableSLT
                r("SSTExemptionCertNumber") = paramMyAcCusInvoiceM.SSTExemptionCertNumber

                '// Local Delivery Order
                r("AcShippingMethodID") = paramMyAcCusInvoiceM.AcShippingMethodID

                '// e-Invoice
                r("IsEnableEInvoiceMYS") = paramMyAcCusInvoiceM.IsEnableEInvoiceMYS
                ' The flow id Ready to Submit is written as DoCalculate set it.
                r("AcEInvoiceDocumentFlowID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentFlowID
                r("AcEInvoiceDocumentStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentStatusID
                r("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID

                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    r("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    r("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    r("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    r("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    r("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    r("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    r("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    r("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    r("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    r("EInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    r("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    r("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    r("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    r("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    r("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    r("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    r("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    r("EInvoiceEligibleCancelDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    r("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    r("EInvoiceEligibleCancelDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo
                End If

                r("IsConsolidatedEInvoice") = paramMyAcCusInvoiceM.IsConsolidatedEInvoice
                r("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated

                ' Supplier values are written as built. Only buyer fields have a sheet override.
                r("EInvoiceRegName_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegName_Supplier
                r("EInvoiceRegName_Buyer") = If(Not String.IsNullOrEmpty(strEInvoiceRegTIN_Buyer), paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegName_Buyer"), paramMyAcCusInvoiceM.EInvoiceRegName_Buyer)
                r("EInvoiceRegTIN_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Supplier
                r("EInvoiceRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Supplier
                r("EInvoiceSupplierIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceSupplierIsMalaysian
                r("EInvoiceSupplierRegType") = paramMyAcCusInvoiceM.EInvoiceSupplierRegType
                r("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC
                r("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                r("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN
                r("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY

                r("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier
                r("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                r("EInvoiceRegEmail_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Supplier

                r("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                r("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
                ' When the sheet TIN is used, it is the string already read above. The other
                ' overrides copy the raw cell objects.
                r("EInvoiceRegTIN_Buyer") = If(Not String.IsNullOrEmpty(strEInvoiceRegTIN_Buyer), strEInvoiceRegTIN_Buyer, paramMyAcCusInvoiceM.EInvoiceRegTIN_Buyer)
                r("EInvoiceRegNumber_Buyer") = If(Not String.IsNullOrEmpty(strEInvoiceRegTIN_Buyer), paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegNumber_Buyer"), paramMyAcCusInvoiceM.EInvoiceRegNumber_Buyer)
                ' Not in the override set: IsMalaysian and the NRIC, passport, BRN and army
                ' numbers keep the customer's values even when the sheet supplies the buyer TIN.
                r("EInvoiceBuyerIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceBuyerIsMalaysian
                r("EInvoiceBuyerRegType") = If(Not String.IsNullOrEmpty(strEInvoiceRegTIN_Buyer), paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceBuyerRegType"), paramMyAcCusInvoiceM.EInvoiceBuyerRegType)
                r("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC
                r("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                r("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN
                r("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY

                ' The buyer SST number is never overridden. It keeps the customer's value, or NA.
                r("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer
                r("EInvoiceRegEmail_Buyer") = If(Not String.IsNullOrEmpty(strEInvoiceRegTIN_Buyer), paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegEmail_Buyer"), paramMyAcCusInvoiceM.EInvoiceRegEmail_Buyer)
                r("EInvoiceAddressLine0_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Supplier
                r("EInvoiceAddressLine1_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Supplier
                r("EInvoiceAddressLine2_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Supplier
                r("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier
                r("EInvoiceAddressCityName_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Supplier
                r("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier
                r("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier
                r("EInvoiceAddressLine0_Buyer") = If(Not String.IsNullOrEmpty(strEInvoiceRegTIN_Buyer), paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine0_Buyer"), paramMyAcCusInvoiceM.EInvoiceAddressLine0_Buyer)
                r("EInvoiceAddressLine1_Buyer") = If(Not String.IsNullOrEmpty(strEInvoiceRegTIN_Buyer), paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine1_Buyer"), paramMyAcCusInvoiceM.EInvoiceAddressLine1_Buyer)
                r("EInvoiceAddressLine2_Buyer") = If(Not String.IsNullOrEmpty(strEInvoiceRegTIN_Buyer), paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine2_Buyer"), paramMyAcCusInvoiceM.EInvoiceAddressLine2_Buyer)
                r("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer
                r("EInvoiceAddressCityName_Buyer") = If(Not String.IsNullOrEmpty(strEInvoiceRegTIN_Buyer), paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressCityName_Buyer"), paramMyAcCusInvoiceM.EInvoiceAddressCityName_Buyer)
                r("AcEInvoiceAddressStateID_Buyer") = If(Not String.IsNullOrEmpty(strEInvoiceRegTIN_Buyer), paramAcCusInvoiceMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Buyer"), paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer)
                r("AcEInvoiceAddressCountryID_Buyer") = If(Not String.IsNullOrEmpty(strEInvoiceRegTIN_Buyer), paramAcCusInvoiceMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Buyer"), paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer)
                r("EInvoiceRegContactNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Supplier
                r("EInvoiceRegContactNumber_Buyer") = If(Not String.IsNullOrEmpty(strEInvoiceRegTIN_Buyer), paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegContactNumber_Buyer"), paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Buyer)
                r("EInvoiceVersion") = paramMyAcCusInvoiceM.EInvoiceVersion
                r("AcEInvoiceDocumentTypeID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentTypeID
                r("EInvoiceDocumentNumber") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber
                r("EInvoiceValidationUUID_Original") = paramMyAcCusInvoiceM.EInvoiceValidationUUID_Original
                r("EInvoiceCancelReason") = paramMyAcCusInvoiceM.EInvoiceCancelReason
                ' EInvoiceDate is the document date at midnight, and EInvoiceDateTime is the
                ' document date with the clock time taken at build.
                r("EInvoiceDate") = paramMyAcCusInvoiceM.EInvoiceDate
                r("EInvoiceDateTime") = paramMyAcCusInvoiceM.EInvoiceDateTime
                r("EInvoiceIssuerDigitalSignature") = paramMyAcCusInvoiceM.EInvoiceIssuerDigitalSignature
                r("AcEInvoiceCurrencyID") = paramMyAcCusInvoiceM.AcEInvoiceCurrencyID
                r("EInvoiceCurrencyRate") = paramMyAcCusInvoiceM.EInvoiceCurrencyRate

                r("AcEInvoiceBillingFrequencyID") = paramMyAcCusInvoiceM.AcEInvoiceBillingFrequencyID

                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    r("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    r("EInvoiceBillingPeriodStartDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate
                End If

                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    r("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    r("EInvoiceBillingPeriodEndDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate
                End If

                r("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document
                r("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                r("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                r("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails
                r("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                ' The totals computed in DoCalculate are written as they are. For the example
                ' document the database gets 65.00 excluding tax, 70.20 including tax and 5.20 of
                ' tax.
                r("EInvoiceTotalExcludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalExcludingTax
                r("EInvoiceTotalIncludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalIncludingTax
                r("EInvoiceTotalNetAmount") = paramMyAcCusInvoiceM.EInvoiceTotalNetAmount
                r("EInvoiceTotalDiscountValue") = paramMyAcCusInvoiceM.EInvoiceTotalDiscountValue
                r("EInvoiceTotalFeeChargeAmount") = paramMyAcCusInvoiceM.EInvoiceTotalFeeChargeAmount
                r("EInvoiceTotalTaxAmount") = paramMyAcCusInvoiceM.EInvoiceTotalTaxAmount
                r("EInvoiceTotalPayableAmount") = paramMyAcCusInvoiceM.EInvoiceTotalPayableAmount
                r("EInvoiceRoundingAmount") = paramMyAcCusInvoiceM.EInvoiceRoundingAmount

                r("AcEInvoicePaymentModeID") = paramMyAcCusInvoiceM.AcEInvoicePaymentModeID
                r("EInvoiceSupplierBankAccountNumber") = paramMyAcCusInvoiceM.EInvoiceSupplierBankAccountNumber

                r("EInvoicePaymentTerms") = paramMyAcCusInvoiceM.EInvoicePaymentTerms
                r("EInvoicePrePaymentAmount") = paramMyAcCusInvoiceM.EInvoicePrePaymentAmount

                If paramMyAcCusInvoiceM.EInvoicePrePaymentDate Is Nothing Then
                    r("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    r("EInvoicePrePaymentDate") = paramMyAcCusInvoiceM.EInvoicePrePaymentDate
                End If

                If paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime Is Nothing Then
                    r("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    r("EInvoicePrePaymentDateTime") = paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime
                End If

                r("EInvoicePrePaymentReferenceNumber") = paramMyAcCusInvoiceM.EInvoicePrePaymentReferenceNumber
                r("EInvoiceBillReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceBillReferenceNumber

                r("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable
                r("EInvoiceIsBillingSameAsShipping") = paramMyAcCusInvoiceM.EInvoiceIsBillingSameAsShipping

                r("EInvoiceShippingRecipientName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientName
                r("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0
                r("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1
                r("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2
                r("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                r("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName
                r("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                r("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                r("EInvoiceShippingRecipientTIN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientTIN
                r("EInvoiceShippingRecipientRegNumber") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber
                r("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian
                r("EInvoiceShippingRecipientRegType") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegType
                r("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                r("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                r("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                r("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
                r("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber
                r("EInvoiceIncoterms") = paramMyAcCusInvoiceM.EInvoiceIncoterms
                r("EInvoiceFreeTradeAgreement") = paramMyAcCusInvoiceM.EInvoiceFreeTradeAgreement
                r("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter

                r("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                r("EInvoiceAdditionalDiscountAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalDiscountAmount
                r("EInvoiceAdditionalFeeAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalFeeAmount
                r("EInvoiceOtherChargesIsEnabled") = paramMyAcCusInvoiceM.EInvoiceOtherChargesIsEnabled
                r("EInvoiceOtherChargesAmount") = paramMyAcCusInvoiceM.EInvoiceOtherChargesAmount
                r("EInvoiceOtherChargesReason") = paramMyAcCusInvoiceM.EInvoiceOtherChargesReason

                ' e-Invoice
                r("EInvoiceSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionUUID

                '// Submission Document Validated
                r("EInvoiceValidationUUID") = paramMyAcCusInvoiceM.EInvoiceValidationUUID

                ' Every validation, submission, status-query and cancel date is Nothing for a new
                ' invoice, so each of these branches writes DBNull.
                If paramMyAcCusInvoiceM.EInvoiceValidationDateTime Is Nothing Then
                    r("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    r("EInvoiceValidationDateTime") = paramMyAcCusInvoiceM.EInvoiceValidationDateTime
                End If

                If paramMyAcCusInvoiceM.EInvoiceValidationDate Is Nothing Then
                    r("EInvoiceValidationDate") = DBNull.Value
                Else
                    r("EInvoiceValidationDate") = paramMyAcCusInvoiceM.EInvoiceValidationDate
                End If

                r("EInvoiceValidationLink") = paramMyAcCusInvoiceM.EInvoiceValidationLink

                '// Submission Document Accepted
                r("EInvoiceSubmissionDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentUUID
                r("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                r("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected
                r("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                r("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                r("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                r("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails

                If paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate Is Nothing Then
                    r("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    r("EInvoiceSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate
                End If

                r("EInvoiceSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBy
                r("EInvoiceSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBody

                If paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate Is Nothing Then
                    r("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    r("EInvoiceSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate
                End If

                r("EInvoiceSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBy
                r("EInvoiceSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBody
                r("EInvoiceSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseIsError
                r("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                r("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode
                r("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage
                r("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget
                r("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    r("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    r("EInvoiceGetSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate
                End If

                r("EInvoiceGetSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBy
                r("EInvoiceGetSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBody

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    r("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    r("EInvoiceGetSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate
                End If

                r("EInvoiceGetSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBy
                r("EInvoiceGetSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBody
                r("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError
                r("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                r("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                r("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                r("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                r("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
                r("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                r("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    r("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    r("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If

                r("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                r("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                r("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                r("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                r("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                r("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                r("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                r("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                r("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                r("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                r("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    r("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    r("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    r("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    r("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    r("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    r("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If

                r("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                r("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                r("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                r("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                r("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    r("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    r("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    r("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    r("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If

                r("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                r("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                If paramMyAcCusInvoiceM.EInvoiceCancelRequestDate Is Nothing Then
                    r("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    r("EInvoiceCancelRequestDate") = paramMyAcCusInvoiceM.EInvoiceCancelRequestDate
                End If

                r("EInvoiceCancelRequestBy") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBy
                r("EInvoiceCancelRequestBody") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBody

                If paramMyAcCusInvoiceM.EInvoiceCancelResponseDate Is Nothing Then
                    r("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    r("EInvoiceCancelResponseDate") = paramMyAcCusInvoiceM.EInvoiceCancelResponseDate
                End If

                r("EInvoiceCancelResponseBy") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBy
                r("EInvoiceCancelResponseBody") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBody
                r("EInvoiceCancelResponseIsError") = paramMyAcCusInvoiceM.EInvoiceCancelResponseIsError
                r("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                r("EInvoiceCancelResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorCode
                r("EInvoiceCancelResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorMessage
                r("EInvoiceCancelResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorTarget
                r("EInvoiceCancelResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorDetails
                r("EInvoiceProcessStamp") = paramMyAcCusInvoiceM.EInvoiceProcessStamp
                r("EInvoiceProcessName") = paramMyAcCusInvoiceM.EInvoiceProcessName
                r("EInvoiceProcessBy") = paramMyAcCusInvoiceM.EInvoiceProcessBy

                If paramMyAcCusInvoiceM.EInvoiceProcessStartDate Is Nothing Then
                    r("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    r("EInvoiceProcessStartDate") = paramMyAcCusInvoiceM.EInvoiceProcessStartDate
                End If

                If paramMyAcCusInvoiceM.EInvoiceProcessEndDate Is Nothing Then
                    r("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    r("EInvoiceProcessEndDate") = paramMyAcCusInvoiceM.EInvoiceProcessEndDate
                End If

                r("EInvoiceProcessLog") = paramMyAcCusInvoiceM.EInvoiceProcessLog
                r("EInvoiceSEPSelfServiceUrl") = paramMyAcCusInvoiceM.EInvoiceSEPSelfServiceUrl
                r("EInvoiceMatchType") = paramMyAcCusInvoiceM.EInvoiceMatchType
                r("EInvoiceMatchDocumentNo") = paramMyAcCusInvoiceM.EInvoiceMatchDocumentNo
                r("EInvoiceMatchReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceMatchReferenceNumber

                ' The header row joins the table here; nothing reaches the database until
                ' Update is called.
                dt.Rows.Add(r)
                '==================================================================================
                For Each oAcCusInvoiceD In paramMyAcCusInvoiceD
                    ' One table row per built line, in list order.
                    Dim rD = dt1.NewRow()

                    ' The GUID key comes from DoCalculate, so two identical sheet rows still get
                    ' distinct line keys.
                    rD("AcCusInvoiceDID") = oAcCusInvoiceD.AcCusInvoiceDID
                    rD("AcCusInvoiceMID") = oAcCusInvoiceD.AcCusInvoiceMID
                    rD("ItemNo") = oAcCusInvoiceD.ItemNo
                    rD("ItemDisplaySeq") = oAcCusInvoiceD.ItemDisplaySeq
                    rD("AcCompanyID") = oAcCusInvoiceD.AcCompanyID
                    rD("AcStockID") = oAcCusInvoiceD.AcStockID
                    rD("AcStockUOMID") = oAcCusInvoiceD.AcStockUOMID

                    rD("ItemUnitPrice") = oAcCusInvoiceD.ItemUnitPrice
                    rD("ItemQuantity") = oAcCusInvoiceD.ItemQuantity
                    rD("ItemGrossTotal") = oAcCusInvoiceD.ItemGrossTotal
                    ' Each If(... Is Nothing, DBNull.Value, ...) maps an unset value to DBNull,
                    ' which the INSERT sends as NULL.
                    rD("ItemDiscountType") = If(oAcCusInvoiceD.ItemDiscountType Is Nothing, DBNull.Value, oAcCusInvoiceD.ItemDiscountType)
                    rD("ItemDiscountAmount") = oAcCusInvoiceD.ItemDiscountAmount
                    rD("ItemTotalPrice") = oAcCusInvoiceD.ItemTotalPrice

                    rD("ItemCurrencyRate") = oAcCusInvoiceD.ItemCurrencyRate
                    rD("ItemLocalGrossTotal") = oAcCusInvoiceD.ItemLocalGrossTotal
                    rD("ItemLocalDiscountAmount") = oAcCusInvoiceD.ItemLocalDiscountAmount
                    rD("ItemLocalTotalPrice") = oAcCusInvoiceD.ItemLocalTotalPrice

                    rD("ItemRemark1") = If(oAcCusInvoiceD.ItemRemark1 Is Nothing, DBNull.Value, oAcCusInvoiceD.ItemRemark1)
                    rD("ItemRemark2") = If(oAcCusInvoiceD.ItemRemark2 Is Nothing, DBNull.Value, oAcCusInvoiceD.ItemRemark2)
                    rD("MatchIsActive") = oAcCusInvoiceD.MatchIsActive
                    rD("MatchType") = If(oAcCusInvoiceD.MatchType Is Nothing, DBNull.Value, oAcCusInvoiceD.MatchType)
                    rD("MatchDocumentNo") = If(oAcCusInvoiceD.MatchDocumentNo Is Nothing, DBNull.Value, oAcCusInvoiceD.MatchDocumentNo)
                    rD("MatchItemNo") = oAcCusInvoiceD.MatchItemNo

                    rD("CreateBy") = If(oAcCusInvoiceD.CreateBy Is Nothing, DBNull.Value, oAcCusInvoiceD.CreateBy)
                    rD("CreateDate") = If(oAcCusInvoiceD.CreateDate Is Nothing, DBNull.Value, oAcCusInvoiceD.CreateDate)
                    rD("EditBy") = If(oAcCusInvoiceD.EditBy Is Nothing, DBNull.Value, oAcCusInvoiceD.EditBy)
                    rD("EditDate") = If(oAcCusInvoiceD.EditDate Is Nothing, DBNull.Value, oAcCusInvoiceD.EditDate)
                    rD("Stamp") = oAcCusInvoiceD.Stamp

                    rD("AcTaxID") = If(oAcCusInvoiceD.AcTaxID Is Nothing, DBNull.Value, oAcCusInvoiceD.AcTaxID)
                    ' Y or N, derived from the sheet's TaxInclusive value.
                    rD("ItemIsGSTInclusive") = oAcCusInvoiceD.ItemIsGSTInclusive
                    rD("ItemIsCapitalGoods") = oAcCusInvoiceD.ItemIsCapitalGoods
                    rD("ItemGSTPercent") = oAcCusInvoiceD.ItemGSTPercent

                    rD("ItemUnitPriceInput") = oAcCusInvoiceD.ItemUnitPriceInput
                    rD("ItemUnitPriceWithGST") = oAcCusInvoiceD.ItemUnitPriceWithGST
                    rD("ItemUnitPriceWithoutGST") = oAcCusInvoiceD.ItemUnitPriceWithoutGST
                    rD("ItemGrossTotalWithGST") = oAcCusInvoiceD.ItemGrossTotalWithGST
                    rD("ItemGrossTotalWithoutGST") = oAcCusInvoiceD.ItemGrossTotalWithoutGST
                    rD("ItemDiscountAmountWithGST") = oAcCusInvoiceD.ItemDiscountAmountWithGST
                    rD("ItemDiscountAmountWithoutGST") = oAcCusInvoiceD.ItemDiscountAmountWithoutGST
                    rD("ItemTotalPriceWithGST") = oAcCusInvoiceD.ItemTotalPriceWithGST
                    rD("ItemTotalPriceWithoutGST") = oAcCusInvoiceD.ItemTotalPriceWithoutGST
                    rD("ItemGSTAmount") = oAcCusInvoiceD.ItemGSTAmount
                    rD("ItemLocalGSTAmount") = oAcCusInvoiceD.ItemLocalGSTAmount
                    rD("ItemLocalGrossTotalWithGST") = oAcCusInvoiceD.ItemLocalGrossTotalWithGST
                    rD("ItemLocalGrossTotalWithoutGST") = oAcCusInvoiceD.ItemLocalGrossTotalWithoutGST
                    rD("ItemLocalDiscountAmountWithGST") = oAcCusInvoiceD.ItemLocalDiscountAmountWithGST
                    rD("ItemLocalDiscountAmountWithoutGST") = oAcCusInvoiceD.ItemLocalDiscountAmountWithoutGST
                    rD("ItemLocalTotalPriceWithGST") = oAcCusInvoiceD.ItemLocalTotalPriceWithGST
                    rD("ItemLocalTotalPriceWithoutGST") = oAcCusInvoiceD.ItemLocalTotalPriceWithoutGST

                    ' The stock's sales account or, when that is empty, the company's default
                    ' sales account.
                    rD("AccountNoItem") = oAcCusInvoiceD.AccountNoItem
                    rD("AccountNoGST") = oAcCusInvoiceD.AccountNoGST
                    rD("AcAccountDepartmentID") = oAcCusInvoiceD.AcAccountDepartmentID
                    rD("AcAccountJobID") = oAcCusInvoiceD.AcAccountJobID

                    rD("AcDocumentChannelID") = If(oAcCusInvoiceD.AcDocumentChannelID Is Nothing, DBNull.Value, oAcCusInvoiceD.AcDocumentChannelID)
                    rD("AcDocumentChannelStoreID") = If(oAcCusInvoiceD.AcDocumentChannelStoreID Is Nothing, DBNull.Value, oAcCusInvoiceD.AcDocumentChannelStoreID)
                    rD("AcDocumentChannelOrderID") = If(oAcCusInvoiceD.AcDocumentChannelOrderID Is Nothing, DBNull.Value, oAcCusInvoiceD.AcDocumentChannelOrderID)
                    rD("AcDocumentChannelOrderItemID") = If(oAcCusInvoiceD.AcDocumentChannelOrderItemID Is Nothing, DBNull.Value, oAcCusInvoiceD.AcDocumentChannelOrderItemID)
                    ' Unlike the fields around it, a Nothing salesman falls back to the header's
                    ' salesman. DoCalculate sets each line's salesman to an empty string, which is
                    ' not Nothing, so the empty value is what gets written.
                    rD("AcSalesmanID") = If(oAcCusInvoiceD.AcSalesmanID IsNot Nothing, oAcCusInvoiceD.AcSalesmanID, paramMyAcCusInvoiceM.AcSalesmanID)
                    rD("AcSalesmanID02") = If(oAcCusInvoiceD.AcSalesmanID02 Is Nothing, DBNull.Value, oAcCusInvoiceD.AcSalesmanID02)
                    rD("SalesmanCommissionAmount") = oAcCusInvoiceD.SalesmanCommissionAmount
                    rD("SalesmanCommissionAmount02") = oAcCusInvoiceD.SalesmanCommissionAmount02
                    rD("AcTariffID") = If(oAcCusInvoiceD.AcTariffID Is Nothing, DBNull.Value, oAcCusInvoiceD.AcTariffID)
                    rD("AcDocumentMarketplaceOrderID") = If(oAcCusInvoiceD.AcDocumentMarketplaceOrderID Is Nothing, DBNull.Value, oAcCusInvoiceD.AcDocumentMarketplaceOrderID)
                    rD("AcDocumentMarketplaceChannelName") = If(oAcCusInvoiceD.AcDocumentMarketplaceChannelName Is Nothing, DBNull.Value, oAcCusInvoiceD.AcDocumentMarketplaceChannelName)
                    rD("StockBarcode") = If(oAcCusInvoiceD.StockBarcode Is Nothing, DBNull.Value, oAcCusInvoiceD.StockBarcode)

                    rD("ItemRemark3") = If(oAcCusInvoiceD.ItemRemark3 Is Nothing, DBNull.Value, oAcCusInvoiceD.ItemRemark3)
                    rD("AcEInvoiceItemClassificationID") = If(oAcCusInvoiceD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, oAcCusInvoiceD.AcEInvoiceItemClassificationID)
                    ' At most 300 characters, cut in DoCalculate.
                    rD("EInvoiceItemDescription") = oAcCusInvoiceD.EInvoiceItemDescription
                    rD("EInvoiceItemUnitPrice") = oAcCusInvoiceD.EInvoiceItemUnitPrice
                    rD("AcEInvoiceItemTaxTypeID") = oAcCusInvoiceD.AcEInvoiceItemTaxTypeID
                    rD("EInvoiceItemTaxRate") = oAcCusInvoiceD.EInvoiceItemTaxRate
                    rD("EInvoiceItemTaxAmount") = oAcCusInvoiceD.EInvoiceItemTaxAmount
                    rD("EInvoiceItemTaxExemptionDetails") = If(oAcCusInvoiceD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, oAcCusInvoiceD.EInvoiceItemTaxExemptionDetails)
                    rD("EInvoiceItemAmountExemptedFromTax") = oAcCusInvoiceD.EInvoiceItemAmountExemptedFromTax
                    rD("EInvoiceItemSubTotal") = oAcCusInvoiceD.EInvoiceItemSubTotal
                    rD("EInvoiceItemTotalExcludingTax") = oAcCusInvoiceD.EInvoiceItemTotalExcludingTax

                    rD("EInvoiceItemQuantity") = oAcCusInvoiceD.EInvoiceItemQuantity
                    ' At most five characters, cut in DoCalculate.
                    rD("EInvoiceItemMeasurement") = If(oAcCusInvoiceD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, oAcCusInvoiceD.EInvoiceItemMeasurement)
                    rD("EInvoiceItemDiscountRate") = oAcCusInvoiceD.EInvoiceItemDiscountRate
                    rD("EInvoiceItemDiscountAmount") = oAcCusInvoiceD.EInvoiceItemDiscountAmount
                    rD("EInvoiceItemFeeChargeRate") = oAcCusInvoiceD.EInvoiceItemFeeChargeRate
                    rD("EInvoiceItemFeeChargeAmount") = oAcCusInvoiceD.EInvoiceItemFeeChargeAmount
                    rD("EInvoiceItemProductTariffCode") = If(oAcCusInvoiceD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, oAcCusInvoiceD.EInvoiceItemProductTariffCode)
                    rD("AcEInvoiceItemOriginCountryID") = If(oAcCusInvoiceD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, oAcCusInvoiceD.AcEInvoiceItemOriginCountryID)
                    rD("AcINCardPointExemptID") = If(oAcCusInvoiceD.AcINCardPointExemptID Is Nothing, DBNull.Value, oAcCusInvoiceD.AcINCardPointExemptID)

                    dt1.Rows.Add(rD)

                Next
                '==================================================================================

                '--(6) Save datatable into SQL Server database
                daM.InsertCommand = cmdBuilderM.GetInsertCommand()
                daD.InsertCommand = cmdBuilderD.GetInsertCommand()
                ' Opened by hand so that one transaction can cover both Update calls.
                conn.Open()
                ' If either Update throws, Commit is never reached. Disposing the uncommitted
                ' transaction then rolls it back, so neither the header nor the lines remain.
                Using tran As SqlTransaction = conn.BeginTransaction()
                    daM.InsertCommand.Transaction = tran
                    daD.InsertCommand.Transaction = tran
                    ' Update sends one INSERT per added row: one for the header, then one for each
                    ' line.
                    daM.Update(dt)
                    daD.Update(dt1)
                    ' Commit runs only after both tables are written. Posting in
                    ' DoPostingTransaction starts after this method returns.
                    tran.Commit()
                End Using

            End Using

            blnResult = True
        Catch ex As Exception
            ' DoSyncData rethrows this message, so a failed save ends the run with the message in
            ' SyncErrorLog.
            paramError = ex.Message
            blnResult = False
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Posts one saved invoice by calling pfPostCusInvoiceEInvoice with its number, on a fresh
    ''' connection.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusInvoiceM As SmartAcc.DynaMod.Models.AcCusInvoiceM, ByRef paramError As String) As Boolean
        Dim blnResult As Boolean = False

        Try
            ' A connection of its own, separate from the save's, so the posting call is not part
            ' of the save transaction.
            Using conn As New SqlConnection(myDBConnection.DBConnectionString)
                ' Opened explicitly, because ExecuteNonQuery needs an open connection.
                conn.Open()

                ' 600 seconds is ten minutes, against the 30-second default, so long-running
                ' posting is not cut off.
                Dim cmd As SqlCommand = New SqlCommand("EXEC pfPostCusInvoiceEInvoice @AcCusInvoiceMID", conn) With {
                        .CommandType = CommandType.Text,
                        .CommandTimeout = 600
                    }

                ' AddWithValue infers NVarChar from the string value.
                cmd.Parameters.AddWithValue("AcCusInvoiceMID", paramMyAcCusInvoiceM.AcCusInvoiceMID)
                ' No transaction is opened around this call. The returned row count is ignored,
                ' and only an exception counts as failure.
                cmd.ExecuteNonQuery()

                ' End Using would also close the connection; the explicit Close just happens
                ' first.
                conn.Close()
            End Using

            blnResult = True
        Catch ex As Exception
            ' A timeout after 600 seconds also arrives here as an exception, and DoSyncData then
            ' ends the run with it.
            paramError = ex.Message
            blnResult = False
        End Try

        Return blnResult

    End Function

    ''' <summary>
    ''' Lists every column the sheet must contain. DoSyncData calls this at the start of each
    ''' run, and each call clears the field list before adding to it.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Clearing first keeps repeated runs from adding the same names again.
            .Clear()
            ' 33 names in all. Every one must be present in the first sheet, in any order.
            .Add("Document Date")
            .Add("Document Number")
            .Add("Customer ID")
            .Add("CompanyName")
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Remark")
            ' Seq is required as a column, though no code in this class reads its values.
            .Add("Seq")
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
            ' The buyer columns are required even when left empty. Their values are used only when
            ' EInvoiceRegTIN_Buyer has a value.
            .Add("EInvoiceRegName_Buyer")
            .Add("EInvoiceRegTIN_Buyer")
            .Add("EInvoiceRegNumber_Buyer")
            .Add("EInvoiceBuyerRegType")
            .Add("EInvoiceAddressLine0_Buyer")
            .Add("EInvoiceAddressLine1_Buyer")
            .Add("EInvoiceAddressLine2_Buyer")
            .Add("EInvoiceAddressCityName_Buyer")
            .Add("AcEInvoiceAddressStateID_Buyer")
            .Add("AcEInvoiceAddressCountryID_Buyer")
            .Add("EInvoiceRegContactNumber_Buyer")
            .Add("EInvoiceRegEmail_Buyer")
        End With
    End Sub

    ''' <summary>
    ''' Checks the first table of the data set against FExpectedColumnList and adds each missing
    ''' name to paramColumnsNotFound, which the caller must pass non-null. Any exception returns
    ''' False, and the missing list may then be empty.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim bRes As Boolean = False
        Try
            ' Counted separately from the list, so the result depends only on this call's misses,
            ' even if the caller's list already held names.
            Dim missingColumnCount As Integer = 0
            '//-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
            For Each cColName In FExpectedColumnList
                ' Lookup by column name ignores case, so a column headed "terms" satisfies
                ' "TERMS".
                If dsExcelImported.Tables(0).Columns.IndexOf(cColName) < 0 Then
                    missingColumnCount += 1
                    ' Names are added in FExpectedColumnList order, so the log lists missing
                    ' columns in that order.
                    paramColumnsNotFound.Add(cColName)
                End If
            Next
            '//-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
            If missingColumnCount = 0 Then
                bRes = True
            Else
                bRes = False
            End If
            '//-------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
        Catch ex As Exception
            ' A data set with no tables makes Tables(0) throw, so the file is reported invalid
            ' with no missing names listed.
            bRes = False
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Builds the workbook password from the file's creation time. Returns Nothing when the
    ''' file does not exist or when reading its properties throws, and that Nothing is passed on
    ''' to DoImportFileEncrypted unchanged.
    ''' </summary>
    Private Function GetExcelFileProperties(ByVal [FileName] As String) As String
        Try
            ' File.Exists also returns False when the process cannot read the path, which gives
            ' Nothing as well.
            If IO.File.Exists([FileName]) = True Then

                Dim IFI As New IO.FileInfo([FileName])
                ' CreationTime is local time, so a file created near midnight can give a different
                ' date part on a machine in another time zone.
                Dim creationTime As Date = IFI.CreationTime

                ' The password is the file's local creation date as yyyyMMdd, followed by the
                ' upper-cased abbreviated day name. For a file created on a Tuesday under an
                ' English culture, the result is eight digits followed by "TUE". The "ddd"
                ' part follows the current culture, so the same file gives a different suffix
                ' on a machine with another culture. Anything that changes the file's creation
                ' time also changes the value.
                Return creationTime.ToString("yyyyMMdd") + creationTime.ToString("ddd").ToUpper()

            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
