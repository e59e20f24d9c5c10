' Imports customer invoices from spreadsheet files in one folder, taking the files in sorted
' order. Each new document number is written as an invoice master row with its item rows and then
' posted through a stored procedure. DoSyncData drives the run: it checks a file's columns, then
' its locations, customers and stock/UOM pairs, and registers salesmen and terms. It then passes
' each document's rows to DoCalculate, DoSaveToDatabase and DoPostingTransaction, in that order.
' FExpectedColumnList and FIsInputError carry state between DoSyncData and its helpers. Each file
' ends in the Processed or Error subfolder, or stays where it is for the next run.
Imports ValbeRo.EldeNix.GalsaRo.Models
Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Runs as one integration task on top of SmartIntegrationTaskBase. The constructor sets which task
''' it is, and the import itself happens in the DoSyncData override, which calls the private helpers
''' below in a fixed order for each document.
''' </summary>
Public Class SmartIntegrationTaskRun_CA_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Adds nothing to the base run. The trigger value is passed through exactly as it was
    ''' received.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Replaced at the start of each DoSyncData with a connection built from the run's connection
    ''' string. The company setting and each AcCustomer that DoCalculate loads receive this object.
    ''' The save and posting steps do not use it: each of them opens its own connection from the
    ''' same connection string.
    ''' </summary>
    Private myConnection As New SqlConnection()

    Sub New()
        MyBase.New()

        ' The task identity is fixed here at construction, before RunProcess or DoSyncData can run
        ' on this instance.
        AcIntegrationTaskMID = IntegrationTaskEnum.CA_IMPORT_CUS_INVOICE
    End Sub

    ''' <summary>
    ''' Names of the columns that every imported sheet must contain. DoInit_ExpectedColumnList adds
    ''' the names at the start of DoSyncData. IsValidExcelColumns then compares the first table of
    ''' each file against this list and reports every name it cannot find.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Set by DoCalculate when its failure is a date or amount that does not convert.
    ''' </summary>
    Private FIsInputError As Boolean = False

    ''' <summary>
    ''' Processes every matching file in the import folder. For each file the order is: read the
    ''' sheet, check its columns, check every distinct Location ID, then every Customer ID, then
    ''' every Stock ID with its UOM ID. Only when all of these pass does it add salesmen and terms
    ''' and import each document number that is not yet in the database. A failed column check moves
    ''' the file to Error. A failed location, customer or stock check leaves the file in the import
    ''' folder, so the next run reads it again.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim ProcessDate = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim SuccessCount As Integer = 0

        Dim ErrorMsg As String = String.Empty

        ' The expected column list is filled before any file is checked, because
        ' IsValidExcelColumns reads nothing but that list when it judges a sheet.
        DoInit_ExpectedColumnList()

        ' The field is rebuilt here so that the company setting created next, and the customers
        ' that DoCalculate loads for each document, use this run's connection string.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)

        '------------------------------------------------------------------------------------------------------------
        Dim mySQLServerApiClient As SmartIntegrationManager = Nothing

        ' Read once per run and shared by every document in every file. DoCalculate takes the
        ' control accounts, department, job, the e-invoice supplier details and the e-invoice
        ' effective-date rule from this object. A change to the company settings during a run is
        ' therefore not seen until the next run.
        Dim myCompanySetting = New SmartCompanySystemSetting(AcCompanyID, myConnection)

        '--------
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        '----------------------
        Try

            mySQLServerApiClient = New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim vCounter As Integer = 0
            Dim vTotal As Integer = 0
            ' Set when any file fails a check or a document fails on input. It decides the final
            ' SyncStatus after all files have been seen. This separate flag is needed because
            ' SyncStatus is reset for each file and on its own would only keep the last file's
            ' result.
            Dim vHasFailedFile As Boolean = False

            Dim vFolderPath = ImportPath
            Dim FileFormat As String = FileFormatFileName
            ' Both target folders sit inside the import folder. The search below is
            ' TopDirectoryOnly, so files that were already moved into either folder are never
            ' picked up again by a later run.
            Dim errorFolder As String = Path.Combine(vFolderPath, "Error")
            Dim processedFolder As String = Path.Combine(vFolderPath, "Processed")

            ' FileFormat is used as the GetFiles search pattern, so it can hold wildcards. If the
            ' import folder does not exist, GetFiles throws. The outer handler then ends the run
            ' as Failed before any file is read.
            Dim fileEntries As String() = Directory.GetFiles(vFolderPath, FileFormat, SearchOption.TopDirectoryOnly)
            ' GetFiles returns the paths in no fixed order, so they are sorted and the files run
            ' in name order, for example INV_01.xlsx before INV_02.xlsx. When a later file repeats
            ' a document number, the database check finds the copy that an earlier file saved and
            ' skips it.
            Array.Sort(fileEntries)

            vTotal = fileEntries.Length
            ' The bar counts files, not documents. Position is raised as each file starts, so the
            ' bar reaches Maximum when the last file begins, not when it ends.
            pbarMaster.Properties.Maximum = vTotal
            pbarMaster.Position = 0

            For Each sFile In fileEntries
                ' SyncStatus is reset to Success for each file, so it holds only this file's
                ' result. The checks below set it to Failed, and the end of the loop copies a
                ' failure into vHasFailedFile so that it counts for the whole run.
                SyncStatus = SyncStatusEnum.Success
                vCounter += 1
                SuccessCount += 1
                lblProgress.Text = $"Processing file: {sFile} [{vCounter.ToString("n0")}/{vTotal.ToString("n0")} files]"
                DoAddLog(lblProgress.Text)

                pbarMaster.Position += 1
                ' DoEvents lets the form repaint the label and progress bar while this loop keeps
                ' the thread busy. The same call follows every later progress update in this
                ' method.
                Application.DoEvents()

                Dim myResponseMsg As New Text.StringBuilder

                '---------------------------

                Dim myImportExcel As New SmartExcelLib

                ' The first row of the sheet gives the column names that every later lookup uses,
                ' such as "Document Number" and "Stock ID". A sheet whose header row is spelled
                ' differently fails the column check below.
                myImportExcel.DoImportFile(paramImportFileName:=sFile, paramIsFirstRowAsColumnNames:=True)

                ' Only Tables(0) of this data set is read from here on. Any other table the import
                ' produces is never used by this class.
                Dim myExcelDataSource = myImportExcel.DatasetForProcessing

                Dim vColumnsNotFound As New List(Of String)
                ' IsValidExcelColumns fills vColumnsNotFound with every missing name, not just the
                ' first, so a single message lists all the columns that must be added before the
                ' file can pass.
                If IsValidExcelColumns(myExcelDataSource, vColumnsNotFound) = False Then
                    myResponseMsg.AppendLine()
                    ' The same heading goes to the response text and to SyncErrorLog. One missing
                    ' column name per line follows it, in the order of FExpectedColumnList.
                    myResponseMsg.AppendLine($"Invalid File Format: {sFile}" & vbCrLf & $"Columns must exists for:")
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {sFile}" & vbCrLf & $"Columns must exists for:")

                    For Each sName In vColumnsNotFound
                        myResponseMsg.AppendLine($"{sName}")
                        SyncErrorLog.AppendLine($"{sName}")
                    Next
                    '---------

                    DoAddLog(myResponseMsg.ToString)
                    '---------

                    If Directory.Exists(errorFolder) = False Then
                        ' CreateDirectory runs only when the folder is absent, which happens on
                        ' the first file of the run that needs it.
                        Directory.CreateDirectory(errorFolder)
                    End If

                    Try
                        ' The file is moved by copying it with overwrite and then deleting the
                        ' original, so a file of the same name already in Error is replaced. If
                        ' the copy fails, the delete is not reached and the file stays for the
                        ' next run. If only the delete fails, the file exists in both places.
                        File.Copy(sFile, Path.Combine(errorFolder, Path.GetFileName(sFile)), True)
                        File.Delete(sFile)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine($"Failed to move file to {errorFolder}. {ex.Message}")
                    End Try

                    ' Marks the run as failed. The file skips every data check and the loop moves
                    ' on to the next file.
                    vHasFailedFile = True
                    Continue For
                End If


                '-----------------------------Check Location-----------------------------

                Dim dvExcelLocation As New DataView(myExcelDataSource.Tables(0))
                ' ToTable(True, ...) returns one row per distinct Location ID. A sheet of 50 lines
                ' that use two locations therefore makes two lookups, not 50.
                Dim myColumnsLocation = {"Location ID"}
                Dim dtLocation As DataTable = dvExcelLocation.ToTable(True, myColumnsLocation)

                Dim myResLocationMsg As New Text.StringBuilder

                ' The loop does not stop at the first unknown location. Every missing value is
                ' logged, and SyncStatus ends as Failed if even one of them is missing.
                For Each NewRowLocation As DataRow In dtLocation.Rows
                    Dim objLocation = NewRowLocation("Location ID").ToString

                    If SmartIntegrationLib.IsLocationExists(paramAcLocationID:=objLocation, myDBConnection) = False Then
                        DoAddLog($"Location ID: {objLocation} not found.")
                        myResLocationMsg.AppendLine($"Location ID: {objLocation} not found.")
                        SyncErrorLog.AppendLine($"Location ID: {objLocation} not found.")

                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' A failed location check skips the customer, stock, document and file-move steps.
                ' The file therefore stays in the import folder and is read again on the next run,
                ' with none of its documents saved.
                If SyncStatus <> SyncStatusEnum.Failed Then
                    '-----------------------------Check Customer-----------------------------

                    Dim dvExcelCustomer As New DataView(myExcelDataSource.Tables(0))
                    Dim myColumnsCustomer = {"Customer ID"}
                    ' One row per distinct Customer ID. Each one is looked up once, and every
                    ' unknown one is logged before the status is judged, in the same way as the
                    ' location check.
                    Dim dtCustomer As DataTable = dvExcelCustomer.ToTable(True, myColumnsCustomer)

                    Dim myResCustomerMsg As New Text.StringBuilder

                    For Each NewRowCustomer As DataRow In dtCustomer.Rows
                        Dim objCustomer = NewRowCustomer("Customer ID").ToString

                        If SmartIntegrationLib.IsExists_AcCustomerID(paramAcCustomerID:=objCustomer, myDBConnection) = False Then
                            DoAddLog($"Customer ID: {objCustomer} not found.")
                            myResCustomerMsg.AppendLine($"Customer ID: {objCustomer} not found.")
                            SyncErrorLog.AppendLine($"Customer ID: {objCustomer} not found.")

                            SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next


                    ' Reached only when every location and every customer in the sheet exists.
                    If SyncStatus <> SyncStatusEnum.Failed Then
                        '-----------------------------Check StockID & UOMID-----------------------------

                        Dim dvExcelStockID As New DataView(myExcelDataSource.Tables(0))
                        Dim myColumnsStockUOMID = {"Stock ID", "UOM ID"}
                        ' The distinct rows are built on the pair of columns. The same Stock ID
                        ' with two UOM IDs is therefore checked twice, once per unit, and each
                        ' pair has to exist for the company for the file to pass.
                        Dim dtStockUOMID As DataTable = dvExcelStockID.ToTable(True, myColumnsStockUOMID)

                        Dim myResStockIDMsg As New Text.StringBuilder

                        For Each NewRowItem As DataRow In dtStockUOMID.Rows
                            Dim objStockID = NewRowItem("Stock ID").ToString
                            Dim objUOMID = NewRowItem("UOM ID").ToString

                            ' This lookup takes the company ID, while the location and customer
                            ' lookups above are called without one.
                            If SmartIntegrationLib.IsExists_StockID_UomID(paramAcCompanyID:=AcCompanyID, paramAcStockID:=objStockID, paramUomID:=objUOMID, myDBConnection) = False Then
                                DoAddLog($"Stock ID: {objStockID}; UOM ID: {objUOMID} not found.")
                                myResStockIDMsg.AppendLine($"Stock ID: {objStockID}; UOM ID: {objUOMID} not found.")
                                SyncErrorLog.AppendLine($"Stock ID: {objStockID}; UOM ID: {objUOMID} not found.")

                                SyncStatus = SyncStatusEnum.Failed
                            End If
                        Next


                        ' All three lookups passed, and this is the only branch that creates
                        ' documents or moves the file to Processed or Error. Below, the distinct
                        ' Salesman ID and TERMS values of the sheet are handed to the library
                        ' before any document is built.
                        If SyncStatus <> SyncStatusEnum.Failed Then
                            '------------------------------------------------------------
                            '--------------------------Add Salesman--------------------------------------------

                            SmartIntegrationLib.DoAddSalesmans(paramAcSlsmanIDList:=myExcelDataSource.Tables(0).Rows.
                                                                                            Cast(Of Object).
                                                                                            Select(Function(row) CType(row, DataRow)).
                                                                                            Select(Function(row) row.Field(Of String)("Salesman ID")).
                                                                                            Distinct.
                                                                                            ToList,
                                                               paramConnection:=myDBConnection)
                            '--------------------------Add AcTerm-----------------------------------------------

                            SmartIntegrationLib.DoAddTerms(paramAcTermIDList:=myExcelDataSource.Tables(0).Rows.
                                                                                            Cast(Of Object).
                                                                                            Select(Function(row) CType(row, DataRow)).
                                                                                            Select(Function(row) row.Field(Of String)("TERMS")).
                                                                                            Distinct.
                                                                                            ToList,
                                                               paramConnection:=myDBConnection)

                            '--------------------------------------------------------------------
                            Dim InvoiceList As List(Of String) =
                                              myExcelDataSource.Tables(0).Rows.
                                              Cast(Of Object).
                                              Select(Function(row) CType(row, DataRow)).
                                              Select(Function(row) row.Field(Of String)("Document Number")).
                                              Distinct.
                                               ToList
                            ' InvoiceList, built just above, holds each distinct Document Number
                            ' once, in the order it is first met. A document spread over many
                            ' lines is therefore imported once. Field(Of String) needs the column
                            ' to hold text: a cell of another type throws, and the outer handler
                            ' ends the run.
                            Dim invCounter As Integer = 0
                            ' invTotal counts documents, not lines. The progress text shows the
                            ' position within this file's documents only.
                            Dim invTotal As Integer = InvoiceList.Count

                            '------------Check Duplicate Document Number------------------------------

                            For Each InvoiceMID In InvoiceList
                                invCounter += 1
                                lblProgress.Text = $"Processing document: {InvoiceMID} [{invCounter.ToString("n0")}/{invTotal.ToString("n0")} documents]"
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                ' Only a document number that is already in the database is
                                ' skipped, and its content is not compared with the sheet. A
                                ' document saved by an earlier run that stopped partway is skipped
                                ' here in the same way.
                                If SmartIntegrationLib.IsExists_AcCusInvoiceMID(paramAcCusInvoiceMID:=InvoiceMID, myDBConnection) = False Then
                                    DoAddLog($"Creating New Document: {InvoiceMID}")
                                    Application.DoEvents()

                                    ' A fresh view over the whole sheet. Its filter leaves only
                                    ' the lines of this document.
                                    Dim dvExcelContent As New DataView(myExcelDataSource.Tables(0))
                                    ' The document number reaches the row filter through
                                    ' SymeTra as a parameter value, not pasted into the
                                    ' filter text.
                                    Dim vDocumentNumber As New SymeTra("[Document Number] = @DocumentNumber#s")
                                    vDocumentNumber.SetParameter("DocumentNumber", InvoiceMID, True)
                                    dvExcelContent.RowFilter = vDocumentNumber.GenerateScript(False)
                                    ' Location ID is in this list although the loop below does not
                                    ' log it, because DoCalculate reads it for the master row.
                                    Dim myColumnsM = {"Document Date", "Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark", "Location ID"}
                                    ' ToTable with distinct set to True leaves one row for each
                                    ' distinct combination of header columns. If the lines of one
                                    ' document disagree on any of them, such as Document Remark or
                                    ' CompanyName, more than one header row comes back, and the
                                    ' loop below stops after its first pass.
                                    Dim dtAcCusInvoiceM = dvExcelContent.ToTable(True, myColumnsM)


                                    ' One pass calculates, saves and posts. See DoCalculate for
                                    ' how several header rows are handled.
                                    For Each newRow As DataRow In dtAcCusInvoiceM.Rows

                                        ' These values are only logged. DoCalculate reads the same
                                        ' columns again from dtAcCusInvoiceM when it builds the
                                        ' master row.
                                        Dim myDocDate = newRow("Document Date").ToString
                                        Dim myCustomerID = newRow("Customer ID").ToString
                                        Dim mySalesmanID = newRow("Salesman ID").ToString
                                        Dim myAcTermID = newRow("TERMS").ToString
                                        Dim myDocRef = newRow("Document Reference").ToString
                                        Dim myDocRemark = newRow("Document Remark").ToString


                                        DoAddLog($"Document Date: {myDocDate}")
                                        DoAddLog($"Customer ID : {myCustomerID}")
                                        DoAddLog($"Salesman ID : {mySalesmanID}")
                                        DoAddLog($"AcTerm ID : {myAcTermID}")
                                        DoAddLog($"Document Reference : {myDocRef}")
                                        DoAddLog($"Document Remark : {myDocRemark}")
                                        Application.DoEvents()

                                        ' A second view over the sheet with the same filter text
                                        ' gives the item lines of the document in the sheet's row
                                        ' order.
                                        Dim dvExcelContentItem As New DataView(myExcelDataSource.Tables(0))
                                        dvExcelContentItem.RowFilter = vDocumentNumber.GenerateScript(False)
                                        Dim myColumnsD = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification"}
                                        ' ToTable(False, ...) keeps every line, including
                                        ' identical ones, so two identical rows for one stock item
                                        ' become two items. This row order also sets ItemNo and
                                        ' ItemDisplaySeq in DoCalculate.
                                        Dim dtAcCusInvoiceD = dvExcelContentItem.ToTable(False, myColumnsD)


                                        ' Counts lines for the log only. DoCalculate numbers the
                                        ' items on its own.
                                        Dim nCountItemNo As Integer = 0
                                        ' This loop only logs, but its conversions still run
                                        ' first. A non-numeric Quantity, Unit Price, Discount,
                                        ' TaxAmt, Amount or TaxInclusive cell throws here before
                                        ' anything for the document is saved; the message is
                                        ' logged and DoCalculate fails the document on it.
                                        Try
                                        For Each newRowDets As DataRow In dtAcCusInvoiceD.Rows
                                            nCountItemNo += 1

                                            Dim mySKU = newRowDets("Stock ID").ToString
                                            Dim myUOM = newRowDets("UOM ID").ToString
                                            Dim myDescription = newRowDets("Item Remark 1").ToString
                                            Dim myQty As Decimal = 0
                                            Dim myUnitPrice As Decimal = 0
                                            Dim myDiscAmount As Decimal = 0
                                            Dim myDiscAmount02 As Decimal = 0

                                            Dim myTAXCODE As String = "N"
                                            Dim myTaxCode02 = newRowDets("Tax").ToString
                                            Dim myTaxPercent As Decimal = 0
                                            Dim myTAXInclusive As Integer = 0
                                            Dim myTaxAmt As Decimal = 0
                                            Dim myClassification = newRowDets("Classification").ToString

                                            '-----------------------------------------------
                                            If String.IsNullOrEmpty(newRowDets("TaxInclusive").ToString) = False Then
                                                ' Convert.ToInt32 throws FormatException on text
                                                ' such as "yes" and OverflowException for a value
                                                ' above 2147483647. Either exception lands in the
                                                ' Catch below, not in the outer handler.
                                                myTAXInclusive = Convert.ToInt32(newRowDets("TaxInclusive"))
                                            End If

                                            If String.IsNullOrEmpty(newRowDets("TaxAmt").ToString) = False Then
                                                myTaxAmt = Convert.ToDecimal(newRowDets("TaxAmt"))
                                            End If

                                            If String.IsNullOrEmpty(newRowDets("Quantity").ToString) = False Then
                                                myQty = Convert.ToDecimal(newRowDets("Quantity"))
                                            End If

                                            If String.IsNullOrEmpty(newRowDets("Unit Price").ToString) = False Then
                                                myUnitPrice = Convert.ToDecimal(newRowDets("Unit Price"))
                                            End If

                                            If String.IsNullOrEmpty(newRowDets("Discount").ToString) = False Then
                                                myDiscAmount = Convert.ToDecimal(newRowDets("Discount"))
                                            End If

                                            If String.IsNullOrEmpty(newRowDets("Amount").ToString) = False Then
                                                ' The Amount column is read into myDiscAmount02 and
                                                ' used only for the log. DoCalculate works out each
                                                ' line total from Unit Price, Quantity and Discount.
                                                myDiscAmount02 = Convert.ToDecimal(newRowDets("Amount"))
                                            End If

                                            DoAddLog($"   Item No: {nCountItemNo.ToString}")
                                            DoAddLog($"   Stock ID: {mySKU}")
                                            DoAddLog($"   UOM ID: {myUOM}")
                                            DoAddLog($"   Item Remark 1 : {myDescription}")
                                            ' N0 shows whole numbers with group separators, so a
                                            ' quantity of 2.4 is logged as 2. The full value is
                                            ' still the one DoCalculate uses.
                                            DoAddLog($"   Quantity : {myQty.ToString("N0")}")
                                            DoAddLog($"   Unit Price : {myUnitPrice.ToString("N2")}")
                                            DoAddLog($"   Discount : {myDiscAmount.ToString("N2")}")
                                            DoAddLog($"   Tax : {myTaxCode02}")
                                            DoAddLog($"   TaxAmt : {myTaxAmt.ToString("N2")}")
                                            DoAddLog($"   Amount : {myDiscAmount02.ToString("N2")}")
                                            DoAddLog($"   Classification : {myClassification}")

                                            Application.DoEvents()


                                        Next
                                        Catch exLog As Exception
                                            ' After the first bad cell, the remaining lines of
                                            ' this document are not logged. This message is the
                                            ' only trace of the problem until DoCalculate converts
                                            ' the same cell.
                                            DoAddLog(exLog.Message)
                                            Application.DoEvents()
                                        End Try
                                        '---------------------------------------------------------------------

                                        Dim MyCusInvoiceM As New AcCusInvoiceM
                                        Dim MyCusInvoiceD As New List(Of AcCusInvoiceD)

                                        Dim myCalculateError As String = ""

                                        ' All header rows of the document go in together with all
                                        ' of its item lines. A False return leaves
                                        ' myCalculateError holding the exception message, and
                                        ' FIsInputError tells the two kinds of failure apart.
                                        If DoCalculate(paramCusInvoiceM:=dtAcCusInvoiceM, paramCusInvoiceD:=dtAcCusInvoiceD,
                                                                           paramAcCusInvoiceM:=MyCusInvoiceM, paramAcCusInvoiceD:=MyCusInvoiceD,
                                                                           paramCompanySetting:=myCompanySetting, paramEInvoiceApiClient:=myEInvoiceApiClient,
                                                                           paramError:=myCalculateError) = False Then

                                            ' A Throw here, or after saving or posting below, is
                                            ' caught only by the handler at the end of DoSyncData,
                                            ' which stops the whole run. Documents already saved
                                            ' stay in the database, the current file stays in the
                                            ' import folder, and the remaining files wait for the
                                            ' next run. A date or amount that does not convert
                                            ' only fails this document: the file goes to Error
                                            ' and the run ends as Failed.
                                            If FIsInputError Then
                                                ' The document number is put in front of the message
                                                ' so that the log and SyncErrorLog show which
                                                ' document failed.
                                                DoAddLog($"{InvoiceMID}: {myCalculateError}")
                                                SyncErrorLog.AppendLine($"{InvoiceMID}: {myCalculateError}")
                                                SyncStatus = SyncStatusEnum.Failed
                                                ' Exit For leaves only the header-row loop. The next
                                                ' document number in the same file is still
                                                ' processed and may be saved, while the file as a
                                                ' whole is sent to Error.
                                                Exit For
                                            End If
                                            ' Any other DoCalculate failure becomes an exception.
                                            ' It leaves both this loop and the file loop and goes
                                            ' to the outer handler.
                                            Throw New Exception(myCalculateError)
                                        End If

                                        lblProgress.Text = $"Saving document: {InvoiceMID}..."
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()

                                        Dim mySaveError As String = String.Empty
                                        ' The master row and its items are written in one
                                        ' transaction. A False return means nothing of this
                                        ' document was committed.
                                        If DoSaveToDatabase(paramMyAcCusInvoiceM:=MyCusInvoiceM, paramMyAcCusInvoiceD:=MyCusInvoiceD, paramError:=mySaveError) = False Then
                                            Throw New Exception(mySaveError)
                                        End If


                                        lblProgress.Text = $"Posting document: {InvoiceMID}..."
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()

                                        Dim myPostingError As String = String.Empty
                                        ' Posting runs on its own connection after the save has
                                        ' committed. A posting failure therefore leaves a saved
                                        ' but unposted document. On a later run the existence
                                        ' check skips that number, so this task does not post it
                                        ' again.
                                        If DoPostingTransaction(paramMyAcCusInvoiceM:=MyCusInvoiceM, paramError:=myPostingError) = False Then
                                            Throw New Exception(myPostingError)
                                        End If

                                        ' The document number is saved once, whatever the number
                                        ' of header rows.
                                        Exit For
                                    Next

                                Else
                                    DoAddLog($"Record skipped due to Document already exists: {InvoiceMID}")
                                    Application.DoEvents()
                                    Continue For
                                End If


                            Next

                            '-------
                            '-------


                            ' A file with a document that failed on a date or amount goes to
                            ' Error.
                            Dim vTargetFolder As String = If(SyncStatus = SyncStatusEnum.Failed, errorFolder, processedFolder)
                            ' Reached for both outcomes of the document loop. Failed here can only
                            ' come from a document with bad input, because the lookups above all
                            ' passed to get here.
                            If Directory.Exists(vTargetFolder) = False Then
                                Directory.CreateDirectory(vTargetFolder)
                            End If

                            Try
                                ' The same copy-then-delete move as for a bad column layout. A
                                ' file of the same name already in the target folder is
                                ' overwritten.
                                File.Copy(sFile, Path.Combine(vTargetFolder, Path.GetFileName(sFile)), True)
                                File.Delete(sFile)
                            Catch ex As Exception
                                ' A failed move is written only to the task log, and the loop
                                ' continues with the next file. The file may be read again on the
                                ' next run, where the documents it already saved are skipped as
                                ' existing.
                                DoAddLog(ex.Message)
                                Application.DoEvents()
                                Continue For
                            End Try

                        End If
                    End If
                End If

                ' Covers a failed lookup and a document with bad input. The column failure path
                ' set the flag itself before its Continue For.
                If SyncStatus = SyncStatusEnum.Failed Then
                    vHasFailedFile = True
                End If
            Next

            lblProgress.Text = $"Process completed."
            Application.DoEvents()
            ' The run is Failed if any file failed, even when later files succeeded. This replaces
            ' whatever SyncStatus the last file left.
            SyncStatus = If(vHasFailedFile, SyncStatusEnum.Failed, SyncStatusEnum.Success)
        Catch ex As Exception
            ' Reached by a failed save or posting, by a calculation failure that was not an input
            ' error, or by any other exception. Only the exception message is added to
            ' SyncErrorLog.
            lblProgress.Text = $"Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Builds one AcCusInvoiceM and its list of AcCusInvoiceD from a document's header table and
    ''' item table. Each master column gets a sheet value, a company or customer setting, or a fixed
    ''' default. Line figures come from Unit Price, Quantity, Discount and TaxAmt, and the master
    ''' totals are sums over the lines. Returns True with both ByRef objects replaced, or False with
    ''' paramError set and FIsInputError separating a conversion failure from any other failure.
    ''' </summary>
    Private Function DoCalculate(paramCusInvoiceM As DataTable, paramCusInvoiceD As DataTable, ByRef paramAcCusInvoiceM As AcCusInvoiceM, ByRef paramAcCusInvoiceD As List(Of AcCusInvoiceD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        Dim Result As Boolean = False

        Try
            ' The same user name and one timestamp are stamped on the master and on every item, so
            ' the Create and Edit values match across the whole document.
            Dim DocUserID As String = "SMART"
            Dim DocSystemDate As Date = Now

            ' Each header row builds a complete document from the same item table, and each pass
            ' overwrites the ByRef results at its end. With two header rows, the second row's
            ' values are what the caller saves.
            For Each rowM As DataRow In paramCusInvoiceM.Rows

                Dim DocAcCompanyID = AcCompanyID
                Dim DocInvoiceNo = rowM.Item("Document Number").ToString
                ' The date text must match yyyy-MM-dd exactly in the invariant culture: a
                ' four-digit year, then a two-digit month and a two-digit day, joined by hyphens.
                ' Text with a time part or with slashes throws FormatException, which counts as an
                ' input error.
                Dim DocDate As Date = Date.ParseExact(rowM.Item("Document Date").ToString, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                Dim DocLocationID = rowM.Item("Location ID").ToString
                Dim DocCustomerID = rowM.Item("Customer ID").ToString
                Dim DocSalesmanID = rowM.Item("Salesman ID").ToString
                Dim DocTermsID = rowM.Item("TERMS").ToString
                Dim DocRef = rowM.Item("Document Reference").ToString
                Dim DocRemark = rowM.Item("Document Remark").ToString

                '--------------------------------------Calculate Master----------------------------------------
                Dim MyCusInvoiceM As New AcCusInvoiceM
                Dim MyCusInvoiceD As New List(Of AcCusInvoiceD)
                Dim vAcCompanySetting = paramCompanySetting
                Dim vEinvoiceApiClient = paramEInvoiceApiClient
                ' Loaded through the field connection. It supplies the ship-to block and every
                ' buyer e-invoice field below.
                Dim vAcCustomer As New AcCustomer(DocCustomerID, myConnection)

                '----------------------------------------------------------------

                MyCusInvoiceM.AcCusInvoiceMID = DocInvoiceNo
                MyCusInvoiceM.AcCustomerID = DocCustomerID
                MyCusInvoiceM.AcLocationID = DocLocationID
                MyCusInvoiceM.DocumentDate = DocDate
                MyCusInvoiceM.AcTermID = DocTermsID
                MyCusInvoiceM.AcSalesmanID = DocSalesmanID
                '-----------------------------
                MyCusInvoiceM.DocumentItemGrossTotal = 0
                MyCusInvoiceM.DocumentItemDiscountTotal = 0
                MyCusInvoiceM.DocumentItemTotalPrice = 0
                MyCusInvoiceM.DocumentDiscountType = String.Empty
                MyCusInvoiceM.DocumentDiscountAmount = 0
                MyCusInvoiceM.DocumentNetAmount = 0
                MyCusInvoiceM.DocumentCentBalance = 0
                MyCusInvoiceM.DocumentFinalAmount = 0
                ' The currency is fixed with a rate of 1, so every Local amount below equals its
                ' document amount.
                MyCusInvoiceM.AcCurrencyID = "MYR"
                MyCusInvoiceM.CurrencyRate = 1
                'Local
                MyCusInvoiceM.DocumentLocalItemTotalPrice = 0
                MyCusInvoiceM.DocumentLocalDiscountAmount = 0
                MyCusInvoiceM.DocumentLocalNetAmount = 0
                MyCusInvoiceM.DocumentLocalCentBalance = 0
                MyCusInvoiceM.DocumentLocalFinalAmount = 0
                MyCusInvoiceM.RefDocumentNo = DocRef
                MyCusInvoiceM.DocumentRemark = DocRemark
                MyCusInvoiceM.ExtraRemark1 = String.Empty
                MyCusInvoiceM.ExtraRemark2 = String.Empty
                MyCusInvoiceM.ExtraRemark3 = String.Empty
                MyCusInvoiceM.ExtraRemark4 = String.Empty
                MyCusInvoiceM.DocumentNote = String.Empty
                'SalesOrder
                MyCusInvoiceM.IsCancel = "N"
                MyCusInvoiceM.DocumentYourReference = String.Empty
                MyCusInvoiceM.ShipToRemark = String.Empty
                MyCusInvoiceM.ShipToShipVia = String.Empty
                MyCusInvoiceM.ShipToAddress1 = vAcCustomer.ShipToAddress1
                MyCusInvoiceM.ShipToAddress2 = vAcCustomer.ShipToAddress2
                MyCusInvoiceM.ShipToAddress3 = vAcCustomer.ShipToAddress3
                MyCusInvoiceM.ShipToAddress4 = vAcCustomer.ShipToAddress4
                MyCusInvoiceM.ShipToPhone1 = vAcCustomer.ShipToPhone1
                MyCusInvoiceM.ShipToPhone2 = vAcCustomer.ShipToPhone2
                MyCusInvoiceM.ShipToFax = vAcCustomer.ShipToFax
                MyCusInvoiceM.ShipToContact1 = vAcCustomer.ShipToContact1
                MyCusInvoiceM.ShipToContact2 = vAcCustomer.ShipToContact2
                MyCusInvoiceM.ShipToAttention = vAcCustomer.ShipToAttention
                MyCusInvoiceM.CreateBy = DocUserID
                MyCusInvoiceM.CreateDate = DocSystemDate
                MyCusInvoiceM.EditBy = DocUserID
                MyCusInvoiceM.EditDate = DocSystemDate
                MyCusInvoiceM.Stamp = 0
                MyCusInvoiceM.AcCountryID = String.Empty
                MyCusInvoiceM.AcCompanyID = DocAcCompanyID
                MyCusInvoiceM.IsEnableGST = "N"
                MyCusInvoiceM.DocumentItemGrossTotalWithGST = 0
                MyCusInvoiceM.DocumentItemGrossTotalWithoutGST = 0
                MyCusInvoiceM.DocumentItemDiscountAmountWithGST = 0
                MyCusInvoiceM.DocumentItemDiscountAmountWithoutGST = 0
                MyCusInvoiceM.DocumentItemTotalPriceWithGST = 0
                MyCusInvoiceM.DocumentItemTotalPriceWithoutGST = 0
                MyCusInvoiceM.DocumentItemGSTAmount = 0
                MyCusInvoiceM.DocumentItemLocalGSTAmount = 0

                MyCusInvoiceM.DocumentLocalItemGrossTotal = 0
                MyCusInvoiceM.DocumentLocalItemGrossTotalWithGST = 0
                MyCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = 0
                MyCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = 0
                MyCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = 0
                ' Control accounts, department and job come from the company setting, and are the
                ' same for every document in the run.
                MyCusInvoiceM.AccountNoTrade = vAcCompanySetting.AccountNoTradeDebtorControl   'Replicate Logic from Client...
                MyCusInvoiceM.AcAccountDepartmentID = vAcCompanySetting.AcAccountDepartmentID
                MyCusInvoiceM.AcAccountJobID = vAcCompanySetting.AcAccountJobID
                MyCusInvoiceM.AccountNoDiscount = vAcCompanySetting.AccountNoSalesDiscount      'Replicate Logic from Client...
                MyCusInvoiceM.AccountNoTax = vAcCompanySetting.AccountNoSalesTax                'Replicate Logic from Client...
                MyCusInvoiceM.IsDepositTransaction = "N"
                MyCusInvoiceM.AcCusSalesOrderMID = String.Empty
                MyCusInvoiceM.IsRoundCent = "N"
                MyCusInvoiceM.ExportDeclarationNumber = String.Empty
                MyCusInvoiceM.SubCompanyIsImport = "N"
                MyCusInvoiceM.SubCompanyActionBy = String.Empty
                MyCusInvoiceM.SubCompanyActionDate = Nothing
                MyCusInvoiceM.IsEnableSVT = "N"
                MyCusInvoiceM.IsEnableSLT = "N"
                MyCusInvoiceM.SSTExemptionCertNumber = String.Empty
                MyCusInvoiceM.AcShippingMethodID = String.Empty
                ' The flag follows the document date, not the run date. Documents in one file can
                ' therefore get different flags when their dates fall on both sides of the
                ' company's effective date.
                If vAcCompanySetting.IsEInvoiceMYSEffective(DocDate) = True Then
                    MyCusInvoiceM.IsEnableEInvoiceMYS = "Y"
                Else
                    MyCusInvoiceM.IsEnableEInvoiceMYS = "N"
                End If
                ' Every imported document starts in this flow state with empty status values. The
                ' submission, validation and cancel fields below start empty, as "N", or as
                ' Nothing.
                MyCusInvoiceM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                MyCusInvoiceM.AcEInvoiceDocumentStatusID = String.Empty
                MyCusInvoiceM.AcEInvoiceDocumentOverallStatusID = String.Empty
                MyCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                MyCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                MyCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                MyCusInvoiceM.EInvoiceEligibleSubmitDateFrom = Nothing
                MyCusInvoiceM.EInvoiceEligibleSubmitDateTo = Nothing
                MyCusInvoiceM.EInvoiceEligibleScheduledSubmitDate = Nothing
                MyCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                MyCusInvoiceM.EInvoiceEligibleRequestRejectDateTo = Nothing
                MyCusInvoiceM.EInvoiceEligibleCancelDateFrom = Nothing
                MyCusInvoiceM.EInvoiceEligibleCancelDateTo = Nothing
                MyCusInvoiceM.IsConsolidatedEInvoice = "N"
                MyCusInvoiceM.EInvoiceDocumentNumber_Consolidated = Nothing
                MyCusInvoiceM.EInvoiceRegName_Supplier = vAcCompanySetting.EInvoiceRegName
                MyCusInvoiceM.EInvoiceRegName_Buyer = vAcCustomer.EInvoiceRegName
                MyCusInvoiceM.EInvoiceRegTIN_Supplier = vAcCompanySetting.EInvoiceRegTIN
                MyCusInvoiceM.EInvoiceRegNumber_Supplier = vAcCompanySetting.EInvoiceRegNumber
                MyCusInvoiceM.EInvoiceSupplierIsMalaysian = vAcCompanySetting.EInvoiceIsMalaysian
                MyCusInvoiceM.EInvoiceSupplierRegType = vAcCompanySetting.EInvoiceRegType
                MyCusInvoiceM.EInvoiceSupplierRegNumber_NRIC = vAcCompanySetting.EInvoiceRegNumber_NRIC
                MyCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT = vAcCompanySetting.EInvoiceRegNumber_PASSPORT
                MyCusInvoiceM.EInvoiceSupplierRegNumber_BRN = vAcCompanySetting.EInvoiceRegNumber_BRN
                MyCusInvoiceM.EInvoiceSupplierRegNumber_ARMY = vAcCompanySetting.EInvoiceRegNumber_ARMY

                ' An empty or missing SST number is stored as "NA" rather than left blank. The
                ' tourism tax number and the buyer SST number follow the same rule.
                If String.IsNullOrEmpty(vAcCompanySetting.EInvoiceRegSSTNumber) = False Then
                    MyCusInvoiceM.EInvoiceRegSSTNumber_Supplier = vAcCompanySetting.EInvoiceRegSSTNumber
                Else
                    MyCusInvoiceM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If

                If String.IsNullOrEmpty(vAcCompanySetting.EInvoiceRegTourismTaxRegNumber) = False Then
                    MyCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = vAcCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    MyCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If

                MyCusInvoiceM.EInvoiceRegEmail_Supplier = vAcCompanySetting.EInvoiceRegEmail
                MyCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier = vAcCompanySetting.AcEInvoiceSupplierMSICID
                MyCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier = vAcCompanySetting.EInvoiceRegBusinessActivityDescription
                ' Buyer identity, contact and address fields are copied from the customer record
                ' as they stand, with no fallback value.
                MyCusInvoiceM.EInvoiceRegTIN_Buyer = vAcCustomer.EInvoiceRegTIN
                MyCusInvoiceM.EInvoiceRegNumber_Buyer = vAcCustomer.EInvoiceRegNumber
                MyCusInvoiceM.EInvoiceBuyerIsMalaysian = vAcCustomer.EInvoiceIsMalaysian
                MyCusInvoiceM.EInvoiceBuyerRegType = vAcCustomer.EInvoiceRegType
                MyCusInvoiceM.EInvoiceBuyerRegNumber_NRIC = vAcCustomer.EInvoiceRegNumber_NRIC
                MyCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT = vAcCustomer.EInvoiceRegNumber_PASSPORT
                MyCusInvoiceM.EInvoiceBuyerRegNumber_BRN = vAcCustomer.EInvoiceRegNumber_BRN
                MyCusInvoiceM.EInvoiceBuyerRegNumber_ARMY = vAcCustomer.EInvoiceRegNumber_ARMY

                If String.IsNullOrEmpty(vAcCustomer.EInvoiceRegSSTNumber) = False Then
                    MyCusInvoiceM.EInvoiceRegSSTNumber_Buyer = vAcCustomer.EInvoiceRegSSTNumber
                Else
                    MyCusInvoiceM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If

                MyCusInvoiceM.EInvoiceRegEmail_Buyer = vAcCustomer.EInvoiceRegEmail
                MyCusInvoiceM.EInvoiceAddressLine0_Supplier = vAcCompanySetting.EInvoiceAddressLine0
                MyCusInvoiceM.EInvoiceAddressLine1_Supplier = vAcCompanySetting.EInvoiceAddressLine1
                MyCusInvoiceM.EInvoiceAddressLine2_Supplier = vAcCompanySetting.EInvoiceAddressLine2
                MyCusInvoiceM.EInvoiceAddressPostalZone_Supplier = vAcCompanySetting.EInvoiceAddressPostalZone
                MyCusInvoiceM.EInvoiceAddressCityName_Supplier = vAcCompanySetting.EInvoiceAddressCityName
                MyCusInvoiceM.AcEInvoiceAddressStateID_Supplier = vAcCompanySetting.AcEInvoiceAddressStateID
                MyCusInvoiceM.AcEInvoiceAddressCountryID_Supplier = vAcCompanySetting.AcEInvoiceAddressCountryID
                MyCusInvoiceM.EInvoiceAddressLine0_Buyer = vAcCustomer.EInvoiceAddressLine0
                MyCusInvoiceM.EInvoiceAddressLine1_Buyer = vAcCustomer.EInvoiceAddressLine1
                MyCusInvoiceM.EInvoiceAddressLine2_Buyer = vAcCustomer.EInvoiceAddressLine2
                MyCusInvoiceM.EInvoiceAddressPostalZone_Buyer = vAcCustomer.EInvoiceAddressPostalZone
                MyCusInvoiceM.EInvoiceAddressCityName_Buyer = vAcCustomer.EInvoiceAddressCityName
                MyCusInvoiceM.AcEInvoiceAddressStateID_Buyer = vAcCustomer.AcEInvoiceAddressStateID
                MyCusInvoiceM.AcEInvoiceAddressCountryID_Buyer = vAcCustomer.AcEInvoiceAddressCountryID
                MyCusInvoiceM.EInvoiceRegContactNumber_Supplier = vAcCompanySetting.EInvoiceRegContactNumber
                MyCusInvoiceM.EInvoiceRegContactNumber_Buyer = vAcCustomer.EInvoiceRegContactNumber
                MyCusInvoiceM.EInvoiceVersion = vEinvoiceApiClient.EInvoiceVersion
                MyCusInvoiceM.AcEInvoiceDocumentTypeID = "01"
                ' The e-invoice document number is the invoice number itself.
                MyCusInvoiceM.EInvoiceDocumentNumber = MyCusInvoiceM.AcCusInvoiceMID
                MyCusInvoiceM.EInvoiceValidationUUID_Original = String.Empty
                MyCusInvoiceM.EInvoiceCancelReason = String.Empty
                MyCusInvoiceM.EInvoiceDate = DocDate
                ' The e-invoice timestamp joins the document's date with the clock time at
                ' calculation. A document dated three days back therefore carries the current time
                ' of day on its own date.
                MyCusInvoiceM.EInvoiceDateTime = New Date(DocDate.Year, DocDate.Month, DocDate.Day, Now.Hour, Now.Minute, Now.Second)
                MyCusInvoiceM.EInvoiceIssuerDigitalSignature = String.Empty

                ' The e-invoice currency comes from the company setting, while AcCurrencyID above
                ' is fixed. Both rates are 1.
                MyCusInvoiceM.AcEInvoiceCurrencyID = vAcCompanySetting.AcCurrencyID
                MyCusInvoiceM.EInvoiceCurrencyRate = 1
                MyCusInvoiceM.AcEInvoiceBillingFrequencyID = String.Empty
                MyCusInvoiceM.EInvoiceBillingPeriodStartDate = Nothing
                MyCusInvoiceM.EInvoiceBillingPeriodEndDate = Nothing
                MyCusInvoiceM.AcEInvoiceItemTaxTypeID_Document = "06"  ' Not Applicable
                MyCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0
                MyCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                MyCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = Nothing
                MyCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' These e-invoice totals start at 0 and are computed again after the item loop.
                MyCusInvoiceM.EInvoiceTotalExcludingTax = 0
                MyCusInvoiceM.EInvoiceTotalIncludingTax = 0
                MyCusInvoiceM.EInvoiceTotalNetAmount = 0
                MyCusInvoiceM.EInvoiceTotalDiscountValue = 0
                MyCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                MyCusInvoiceM.EInvoiceTotalTaxAmount = 0
                MyCusInvoiceM.EInvoiceTotalPayableAmount = 0
                MyCusInvoiceM.EInvoiceRoundingAmount = 0
                MyCusInvoiceM.AcEInvoicePaymentModeID = String.Empty
                MyCusInvoiceM.EInvoiceSupplierBankAccountNumber = String.Empty
                MyCusInvoiceM.EInvoicePaymentTerms = String.Empty
                MyCusInvoiceM.EInvoicePrePaymentAmount = 0
                MyCusInvoiceM.EInvoicePrePaymentDate = Nothing
                MyCusInvoiceM.EInvoicePrePaymentDateTime = Nothing
                MyCusInvoiceM.EInvoicePrePaymentReferenceNumber = Nothing
                MyCusInvoiceM.EInvoiceBillReferenceNumber = Nothing
                MyCusInvoiceM.EInvoiceIsShippingRecipientApplicable = "N"
                ' The shipping recipient block is switched off and left empty, and billing is
                ' marked as the same as shipping.
                MyCusInvoiceM.EInvoiceIsBillingSameAsShipping = "Y"
                MyCusInvoiceM.EInvoiceShippingRecipientName = String.Empty
                MyCusInvoiceM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                MyCusInvoiceM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                MyCusInvoiceM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                MyCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                MyCusInvoiceM.EInvoiceShippingRecipientAddressCityName = String.Empty
                MyCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                MyCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                MyCusInvoiceM.EInvoiceShippingRecipientTIN = String.Empty
                MyCusInvoiceM.EInvoiceShippingRecipientRegNumber = String.Empty
                MyCusInvoiceM.EInvoiceShippingRecipientIsMalaysian = "Y"
                MyCusInvoiceM.EInvoiceShippingRecipientRegType = "BRN"
                MyCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                MyCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                MyCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                MyCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                MyCusInvoiceM.EInvoiceCustomsFormReferenceNumber = String.Empty
                MyCusInvoiceM.EInvoiceIncoterms = String.Empty
                MyCusInvoiceM.EInvoiceFreeTradeAgreement = String.Empty
                MyCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                MyCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                MyCusInvoiceM.EInvoiceAdditionalDiscountAmount = 0
                MyCusInvoiceM.EInvoiceAdditionalFeeAmount = 0
                MyCusInvoiceM.EInvoiceOtherChargesIsEnabled = "N"
                MyCusInvoiceM.EInvoiceOtherChargesAmount = 0
                MyCusInvoiceM.EInvoiceOtherChargesReason = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionUUID = String.Empty
                MyCusInvoiceM.EInvoiceValidationUUID = String.Empty
                MyCusInvoiceM.EInvoiceValidationDateTime = Nothing
                MyCusInvoiceM.EInvoiceValidationDate = Nothing
                MyCusInvoiceM.EInvoiceValidationLink = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionDocumentUUID = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionDocumentIsRejected = "N"
                MyCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionRequestDate = Nothing
                MyCusInvoiceM.EInvoiceSubmissionRequestBy = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionRequestBody = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionResponseDate = Nothing
                MyCusInvoiceM.EInvoiceSubmissionResponseBy = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionResponseBody = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionResponseIsError = "N"
                MyCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionResponseErrorCode = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                MyCusInvoiceM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionRequestDate = Nothing
                MyCusInvoiceM.EInvoiceGetSubmissionRequestBy = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionRequestBody = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionResponseDate = Nothing
                MyCusInvoiceM.EInvoiceGetSubmissionResponseBy = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionResponseBody = Nothing
                MyCusInvoiceM.EInvoiceGetSubmissionResponseIsError = "N"
                MyCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount = 0
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                MyCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                MyCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                MyCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                MyCusInvoiceM.EInvoiceCancelRequestDate = Nothing
                MyCusInvoiceM.EInvoiceCancelRequestBy = String.Empty
                MyCusInvoiceM.EInvoiceCancelRequestBody = String.Empty
                MyCusInvoiceM.EInvoiceCancelResponseDate = Nothing
                MyCusInvoiceM.EInvoiceCancelResponseBy = String.Empty
                MyCusInvoiceM.EInvoiceCancelResponseBody = String.Empty
                MyCusInvoiceM.EInvoiceCancelResponseIsError = "N"
                MyCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                MyCusInvoiceM.EInvoiceCancelResponseErrorCode = String.Empty
                MyCusInvoiceM.EInvoiceCancelResponseErrorMessage = String.Empty
                MyCusInvoiceM.EInvoiceCancelResponseErrorTarget = String.Empty
                MyCusInvoiceM.EInvoiceCancelResponseErrorDetails = String.Empty
                MyCusInvoiceM.EInvoiceProcessStamp = 0
                MyCusInvoiceM.EInvoiceProcessName = String.Empty
                MyCusInvoiceM.EInvoiceProcessBy = String.Empty
                MyCusInvoiceM.EInvoiceProcessStartDate = Nothing
                MyCusInvoiceM.EInvoiceProcessEndDate = Nothing
                MyCusInvoiceM.EInvoiceProcessLog = String.Empty
                MyCusInvoiceM.EInvoiceSEPSelfServiceUrl = String.Empty
                MyCusInvoiceM.EInvoiceMatchType = String.Empty
                MyCusInvoiceM.EInvoiceMatchDocumentNo = String.Empty
                MyCusInvoiceM.EInvoiceMatchReferenceNumber = String.Empty


                '-------------------------------------------------
                Dim nCounter As Integer = 0
                ' Item lines are numbered from 1 in the order of the item table, so ItemNo and
                ' ItemDisplaySeq follow the sheet's row order for the document.
                For Each rowD As DataRow In paramCusInvoiceD.Rows

                    nCounter += 1

                    Dim MyAcCusInvoiceD As New AcCusInvoiceD
                    Dim myCOA As String = "N/A"
                    Dim myAcCompanyID As String = AcCompanyID

                    Dim mySKU = rowD.Item("Stock ID").ToString
                    Dim myUOM = rowD.Item("UOM ID").ToString

                    Dim myDescription = rowD.Item("Item Remark 1").ToString
                    Dim myUnitPrice As Decimal = 0
                    Dim myQty As Decimal = 0
                    Dim myItemTotalPrice As Decimal = 0
                    Dim myDiscountAmt = rowD.Item("Discount").ToString
                    Dim myDiscAmount As Decimal = 0
                    Dim myExtDiscAmount As Decimal = 0

                    Dim myTAXCODE As String = "N"
                    Dim myTaxCode02 = rowD.Item("Tax").ToString
                    Dim myTaxPercent As Decimal = 0
                    Dim myTAXInclusive As Integer = 0
                    Dim myTaxAmt As Decimal = 0

                    '-----------------------------------------------
                    If String.IsNullOrEmpty(rowD.Item("Quantity").ToString) = False Then
                        myQty = Convert.ToDecimal(rowD.Item("Quantity"))
                    End If

                    If String.IsNullOrEmpty(rowD.Item("Unit Price").ToString) = False Then
                        myUnitPrice = Convert.ToDecimal(rowD.Item("Unit Price"))
                    End If

                    If String.IsNullOrEmpty(rowD.Item("Discount").ToString) = False Then
                        myDiscAmount = Convert.ToDecimal(rowD.Item("Discount"))
                    End If

                    '------------------------------------------------------------------------

                    If String.IsNullOrEmpty(rowD.Item("TaxInclusive").ToString) = False Then
                        myTAXInclusive = Convert.ToInt32(rowD.Item("TaxInclusive"))
                    End If

                    ' Any non-zero TaxInclusive value, such as 1 or -1, marks the line inclusive
                    ' with "Y". A value of 0 or a blank cell gives "N".
                    If myTAXInclusive = 0 Then
                        myTAXCODE = "N"
                    Else
                        myTAXCODE = "Y"
                    End If

                    ' TaxAmt is taken as given. No tax is worked out from a rate, and
                    ' ItemGSTPercent stays 0.
                    If String.IsNullOrEmpty(rowD.Item("TaxAmt").ToString) = False Then
                        myTaxAmt = Convert.ToDecimal(rowD.Item("TaxAmt"))
                    End If

                    '-------------------------------------------------------------
                    Dim StockInfoDataTable As DataTable = SmartIntegrationLib.GetStockInfo(paramAcCompanyID:=myAcCompanyID, paramAcStockID:=mySKU, paramUomID:=myUOM, myDBConnection)
                    Dim StockInfoDataRow As DataRow = Nothing

                    If StockInfoDataTable Is Nothing = False Then
                        StockInfoDataRow = StockInfoDataTable.Rows.Item(0)
                    End If
                    '-------------------------------------------------------------

                    With MyAcCusInvoiceD

                        ' A new GUID for each line keys the item row, so the item key never
                        ' depends on what the sheet contains.
                        .AcCusInvoiceDID = Guid.NewGuid.ToString
                        .AcCusInvoiceMID = MyCusInvoiceM.AcCusInvoiceMID
                        .ItemNo = nCounter
                        .ItemDisplaySeq = nCounter
                        .AcCompanyID = myAcCompanyID
                        .AcStockID = mySKU
                        .AcStockUOMID = myUOM
                        .ItemUnitPrice = myUnitPrice
                        .ItemQuantity = myQty
                        ' Gross is price times quantity, and the discount is an amount, not a
                        ' percentage. For example, 15.00 × 3 gives 45.00 gross, and a Discount of
                        ' 5.00 leaves a total price of 40.00.
                        .ItemGrossTotal = myUnitPrice * myQty
                        .ItemDiscountType = myDiscAmount.ToString
                        .ItemDiscountAmount = myDiscAmount
                        .ItemTotalPrice = .ItemGrossTotal - .ItemDiscountAmount
                        ' A rate of 1 makes each Local figure below a copy of its document figure.
                        .ItemCurrencyRate = 1
                        .ItemLocalGrossTotal = .ItemGrossTotal * .ItemCurrencyRate
                        .ItemLocalDiscountAmount = .ItemDiscountAmount * .ItemCurrencyRate
                        .ItemLocalTotalPrice = .ItemTotalPrice * .ItemCurrencyRate
                        .ItemRemark1 = myDescription
                        .ItemRemark2 = String.Empty
                        .MatchIsActive = "N"
                        .MatchType = String.Empty
                        .MatchDocumentNo = String.Empty
                        .MatchItemNo = 0
                        .CreateBy = DocUserID
                        .CreateDate = DocSystemDate
                        .EditBy = DocUserID
                        .EditDate = DocSystemDate
                        .Stamp = 0
                        .AcTaxID = String.Empty
                        ' The Y or N from TaxInclusive is stored here. It changes no price on the
                        ' line, but the master net amount adds TaxAmt only for lines marked N.
                        .ItemIsGSTInclusive = myTAXCODE
                        .ItemIsCapitalGoods = "N"
                        .ItemGSTPercent = 0
                        ' Every price and total variant, with and without GST, gets the same
                        ' figure from the sheet. The inclusive flag does not split tax out of a
                        ' price.
                        .ItemUnitPriceInput = .ItemUnitPrice
                        .ItemUnitPriceWithGST = .ItemUnitPrice
                        .ItemUnitPriceWithoutGST = .ItemUnitPrice

                        .ItemGrossTotalWithGST = .ItemGrossTotal
                        .ItemGrossTotalWithoutGST = .ItemGrossTotal
                        .ItemDiscountAmountWithGST = .ItemDiscountAmount
                        .ItemDiscountAmountWithoutGST = .ItemDiscountAmount
                        .ItemTotalPriceWithGST = .ItemTotalPrice
                        .ItemTotalPriceWithoutGST = .ItemTotalPrice
                        ' The sheet's TaxAmt is the line's tax whether the line is inclusive or
                        ' exclusive. The local copy uses the rate of 1.
                        .ItemGSTAmount = myTaxAmt
                        .ItemLocalGSTAmount = myTaxAmt * .ItemCurrencyRate

                        .ItemLocalGrossTotalWithGST = .ItemGrossTotalWithGST * .ItemCurrencyRate
                        .ItemLocalGrossTotalWithoutGST = .ItemGrossTotalWithoutGST * .ItemCurrencyRate
                        .ItemLocalDiscountAmountWithGST = .ItemDiscountAmountWithGST * .ItemCurrencyRate
                        .ItemLocalDiscountAmountWithoutGST = .ItemDiscountAmountWithoutGST * .ItemCurrencyRate

                        .ItemLocalTotalPriceWithGST = .ItemTotalPriceWithGST * .ItemCurrencyRate
                        .ItemLocalTotalPriceWithoutGST = .ItemTotalPriceWithoutGST * .ItemCurrencyRate


                        ' A stock item that has no sales account of its own posts to the company's
                        ' default sales account.
                        If StockInfoDataRow("AccountNoSales").ToString = String.Empty Then
                            .AccountNoItem = vAcCompanySetting.AccountNoSales
                        Else
                            .AccountNoItem = StockInfoDataRow("AccountNoSales").ToString
                        End If

                        ' The tax account, department and job come from the company setting for
                        ' every line.
                        .AccountNoGST = vAcCompanySetting.AccountNoGSTOutputControl  'Replicate Logic from Client...
                        .AcAccountDepartmentID = vAcCompanySetting.AcAccountDepartmentID
                        .AcAccountJobID = vAcCompanySetting.AcAccountJobID
                        .AcDocumentChannelID = Nothing
                        .AcDocumentChannelStoreID = Nothing
                        .AcDocumentChannelOrderID = Nothing
                        .AcDocumentChannelOrderItemID = Nothing

                        ' Item-level salesmen and commissions are left empty. The document
                        ' salesman is kept on the master row.
                        .AcSalesmanID = String.Empty
                        .AcSalesmanID02 = String.Empty
                        .SalesmanCommissionAmount = 0
                        .SalesmanCommissionAmount02 = 0
                        .AcTariffID = String.Empty
                        .AcDocumentMarketplaceOrderID = String.Empty
                        .AcDocumentMarketplaceChannelName = String.Empty
                        .StockBarcode = StockInfoDataRow("StockBarcode").ToString
                        .ItemRemark3 = String.Empty
                        .AcEInvoiceItemClassificationID = StockInfoDataRow("AcEInvoiceItemClassificationID").ToString
                        ' ItemRemark1 comes from ToString and is never Nothing. A 350-character
                        ' remark keeps its first 300 characters in the e-invoice description,
                        ' while ItemRemark1 keeps all 350.
                        If .ItemRemark1.Length <= 300 Then
                            .EInvoiceItemDescription = .ItemRemark1
                        Else
                            .EInvoiceItemDescription = .ItemRemark1.Substring(0, 300) ' Truncate to max. 300 char.
                        End If
                        ' The e-invoice unit price, subtotal and total use the without-GST
                        ' figures, which here equal the sheet price. With 15.00 × 3 less 5.00, the
                        ' subtotal is 45.00 and the total excluding tax is 40.00.
                        .EInvoiceItemUnitPrice = .ItemUnitPriceWithoutGST
                        .AcEInvoiceItemTaxTypeID = StockInfoDataRow("AcEInvoiceItemTaxTypeID").ToString
                        ' The rate is ItemGSTPercent, which is 0 for every imported line, while
                        ' the tax amount is the sheet's TaxAmt.
                        .EInvoiceItemTaxRate = .ItemGSTPercent
                        .EInvoiceItemTaxAmount = .ItemGSTAmount
                        .EInvoiceItemTaxExemptionDetails = String.Empty
                        .EInvoiceItemAmountExemptedFromTax = 0
                        .EInvoiceItemSubTotal = .ItemGrossTotalWithoutGST
                        .EInvoiceItemTotalExcludingTax = .ItemTotalPriceWithoutGST
                        .EInvoiceItemQuantity = .ItemQuantity
                        '-----
                        If .AcStockUOMID.Length <= 5 Then
                            .EInvoiceItemMeasurement = .AcStockUOMID
                        Else
                            .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5) ' Truncate based on max. 5 char allowed by LHDN.
                        End If
                        .EInvoiceItemDiscountRate = 0
                        ' The e-invoice discount is the line's discount amount. Its rate stays 0
                        ' because the sheet gives amounts, not percentages.
                        .EInvoiceItemDiscountAmount = .ItemDiscountAmount
                        .EInvoiceItemFeeChargeRate = 0
                        .EInvoiceItemFeeChargeAmount = 0
                        .EInvoiceItemProductTariffCode = String.Empty
                        .AcEInvoiceItemOriginCountryID = String.Empty
                        .AcINCardPointExemptID = String.Empty

                    End With

                    MyCusInvoiceD.Add(MyAcCusInvoiceD)

                Next

                ' Master totals are plain sums over the lines built above. With lines of 45.00 and
                ' 30.00 gross and discounts of 5.00 and 0, the gross total is 75.00, the discount
                ' total 5.00 and the total price 70.00.
                MyCusInvoiceM.DocumentItemGrossTotal = MyCusInvoiceD.Sum(Function(x) x.ItemGrossTotal)
                MyCusInvoiceM.DocumentItemDiscountTotal = MyCusInvoiceD.Sum(Function(x) x.ItemDiscountAmount)
                MyCusInvoiceM.DocumentItemTotalPrice = MyCusInvoiceD.Sum(Function(x) x.ItemTotalPrice)
                MyCusInvoiceM.DocumentDiscountType = String.Empty
                ' No document-level discount is taken from the sheet, so the discount amount is 0
                ' and the discount type is empty.
                MyCusInvoiceM.DocumentDiscountAmount = 0
                ' The net and final amounts are line totals plus the TaxAmt values of tax-exclusive
                ' lines. Example: exclusive lines of 45.00 and 30.00 with tax of 2.70 and 1.80 give
                ' a net and final amount of 79.50 and a GST amount of 4.50.
                MyCusInvoiceM.DocumentNetAmount = MyCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST + If(x.ItemIsGSTInclusive = "Y", 0D, x.ItemGSTAmount))
                MyCusInvoiceM.DocumentCentBalance = 0
                MyCusInvoiceM.DocumentFinalAmount = MyCusInvoiceM.DocumentNetAmount
                ' Local totals equal the document totals because the rate is 1. The local net and
                ' final amounts reuse the net amount directly.
                MyCusInvoiceM.DocumentLocalItemTotalPrice = MyCusInvoiceD.Sum(Function(x) x.ItemLocalTotalPrice)
                MyCusInvoiceM.DocumentLocalDiscountAmount = 0
                MyCusInvoiceM.DocumentLocalNetAmount = MyCusInvoiceM.DocumentNetAmount
                MyCusInvoiceM.DocumentLocalCentBalance = 0
                MyCusInvoiceM.DocumentLocalFinalAmount = MyCusInvoiceM.DocumentNetAmount
                MyCusInvoiceM.DocumentItemGrossTotalWithGST = MyCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithGST)
                MyCusInvoiceM.DocumentItemGrossTotalWithoutGST = MyCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                MyCusInvoiceM.DocumentItemDiscountAmountWithGST = MyCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                MyCusInvoiceM.DocumentItemDiscountAmountWithoutGST = MyCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                MyCusInvoiceM.DocumentItemTotalPriceWithGST = MyCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)
                MyCusInvoiceM.DocumentItemTotalPriceWithoutGST = MyCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' Sums the sheet's TaxAmt across all lines, inclusive ones included. For example,
                ' an inclusive line with tax 3.00 and an exclusive line with tax 2.40 give 5.40
                ' here, while the net amount above adds only the 2.40.
                MyCusInvoiceM.DocumentItemGSTAmount = MyCusInvoiceD.Sum(Function(x) x.ItemGSTAmount)
                MyCusInvoiceM.DocumentItemLocalGSTAmount = MyCusInvoiceD.Sum(Function(x) x.ItemLocalGSTAmount)
                MyCusInvoiceM.DocumentLocalItemGrossTotal = MyCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotal)
                MyCusInvoiceM.DocumentLocalItemGrossTotalWithGST = MyCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                MyCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST = MyCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                MyCusInvoiceM.DocumentLocalItemDiscountTotalWithGST = MyCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                MyCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST = MyCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)


                MyCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType = 0  ' 0 as default as do format rounding(0.00) in XML
                MyCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0  ' 0 as default as do format rounding(0.00) in XML
                MyCusInvoiceM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                MyCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax = 0  ' 0 as default as do format rounding(0.00) in XML

                ' With a rate of 1 this equals the sum of the line discounts, 5.00 in the totals
                ' example above.
                MyCusInvoiceM.EInvoiceTotalDiscountValue = MyCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                MyCusInvoiceM.EInvoiceTotalFeeChargeAmount = 0
                MyCusInvoiceM.EInvoiceRoundingAmount = 0
                MyCusInvoiceM.EInvoiceTotalTaxAmount = MyCusInvoiceM.DocumentItemGSTAmount ' Sum of Sub Tax Amount (e.g. SST-01, SVT-01...) at LHDN system
                MyCusInvoiceM.EInvoiceTotalNetAmount = MyCusInvoiceM.DocumentItemTotalPriceWithoutGST  ' This is the final amount after all tax...charges... Applicable only for Self Billed Doc Type.

                ' TotalNetAmount = TotalExcludingTax + SVT(Tax Amt) - discount + feeCharge  
                ' => TotalExcludingTax = TotalNetAmount - SVT + discount - FeeCharge

                MyCusInvoiceM.EInvoiceTotalExcludingTax = MyCusInvoiceM.DocumentItemTotalPriceWithoutGST - MyCusInvoiceM.DocumentDiscountAmount    ' This is the amount before applying all tax..charges... Applicable for both Supplier & Self Billed Doc Type.

                ' TotalIncludingTax = TotalExcludingTax - TotalDiscount + FeeCharge + TotalSVTAmount
                MyCusInvoiceM.EInvoiceTotalIncludingTax = MyCusInvoiceM.EInvoiceTotalExcludingTax + MyCusInvoiceM.DocumentItemGSTAmount
                ' Payable is the document final amount. In the example above it is 79.50, as is
                ' the total including tax.
                MyCusInvoiceM.EInvoiceTotalPayableAmount = MyCusInvoiceM.DocumentFinalAmount


                ' Assigned at the end of each header pass. A failure partway through a pass leaves
                ' the caller's objects as they were passed in.
                paramAcCusInvoiceM = MyCusInvoiceM
                paramAcCusInvoiceD = MyCusInvoiceD

            Next

            ' True only after every header row has been built without an exception.
            Result = True

        Catch ex As Exception
            ' A date or amount that does not convert fails only the document; the caller
            ' stops the run for any other exception.
            FIsInputError = TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            ' Only the message goes back. The caller adds the document number when it logs an
            ' input error. OverflowException covers, for example, a TaxInclusive value of
            ' 3000000000, which is beyond the Int32 range.
            paramError = ex.Message
            Result = False
        End Try

        Return Result

    End Function


    ''' <summary>
    ''' Writes the master row and its items with data adapters whose insert commands come from
    ''' SqlCommandBuilder over a SELECT * of each table. The master row is inserted before the
    ''' items, and both are committed together. Any exception returns False with its message and
    ''' nothing committed.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusInvoiceM As AcCusInvoiceM, ByRef paramMyAcCusInvoiceD As List(Of AcCusInvoiceD), ByRef paramError As String) As Boolean
        Dim Result As Boolean = False

        Try

            ' The WHERE 1 = 2 condition returns no rows, so Fill loads only the column schema into
            ' the tables. The command builders then derive their INSERT statements from these
            ' SELECTs.
            Dim mySQLM As String = "SELECT * FROM AcCusInvoiceM WHERE 1 = 2"
            Dim mySQLD As String = "SELECT * FROM AcCusInvoiceD WHERE 1 = 2"

            ' The connection is opened here and holds one transaction for the master and detail
            ' inserts.
            Using myConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)


                ' The builders attach to the adapters here and produce their commands later, once
                ' the connection is open and the transaction exists.
                Dim myAdapterM As New SqlClient.SqlDataAdapter(mySQLM, myConn)
                Dim myCMD = New SqlClient.SqlCommandBuilder(myAdapterM)

                Dim myAdapterD As New SqlClient.SqlDataAdapter(mySQLD, myConn)
                Dim myCMDItem = New SqlClient.SqlCommandBuilder(myAdapterD)

                ' The connection is opened before Fill, so the adapters find it open and leave it
                ' open for the transaction instead of opening and closing it themselves.
                myConn.Open()
                Dim myTrans As SqlClient.SqlTransaction = myConn.BeginTransaction()
                ' SqlClient requires every command on a connection with a pending transaction to
                ' carry that transaction. The SELECTs that Fill and the builders run are therefore
                ' given it too.
                myAdapterM.SelectCommand.Transaction = myTrans
                myAdapterD.SelectCommand.Transaction = myTrans

                Dim dtM As New DataTable("AcCusInvoiceM")
                myAdapterM.Fill(dtM)

                Dim dtD As New DataTable("AcCusInvoiceD")
                myAdapterD.Fill(dtD)

                ' -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                Dim newRowM = dtM.NewRow

                ' Each column is set by name. A name that is not in the table throws
                ' ArgumentException, and the save returns False with nothing committed.
                newRowM("AcCusInvoiceMID") = paramMyAcCusInvoiceM.AcCusInvoiceMID
                newRowM("AcCustomerID") = paramMyAcCusInvoiceM.AcCustomerID
                newRowM("AcLocationID") = paramMyAcCusInvoiceM.AcLocationID
                newRowM("DocumentDate") = paramMyAcCusInvoiceM.DocumentDate
                newRowM("AcTermID") = paramMyAcCusInvoiceM.AcTermID
                newRowM("AcSalesmanID") = paramMyAcCusInvoiceM.AcSalesmanID
                newRowM("DocumentItemGrossTotal") = paramMyAcCusInvoiceM.DocumentItemGrossTotal
                newRowM("DocumentItemDiscountTotal") = paramMyAcCusInvoiceM.DocumentItemDiscountTotal
                newRowM("DocumentItemTotalPrice") = paramMyAcCusInvoiceM.DocumentItemTotalPrice
                newRowM("DocumentDiscountType") = paramMyAcCusInvoiceM.DocumentDiscountType
                newRowM("DocumentDiscountAmount") = paramMyAcCusInvoiceM.DocumentDiscountAmount
                newRowM("DocumentNetAmount") = paramMyAcCusInvoiceM.DocumentNetAmount
                newRowM("DocumentCentBalance") = paramMyAcCusInvoiceM.DocumentCentBalance
                newRowM("DocumentFinalAmount") = paramMyAcCusInvoiceM.DocumentFinalAmount
                newRowM("AcCurrencyID") = paramMyAcCusInvoiceM.AcCurrencyID
                newRowM("CurrencyRate") = paramMyAcCusInvoiceM.CurrencyRate
                newRowM("DocumentLocalItemTotalPrice") = paramMyAcCusInvoiceM.DocumentLocalItemTotalPrice
                newRowM("DocumentLocalDiscountAmount") = paramMyAcCusInvoiceM.DocumentLocalDiscountAmount
                newRowM("DocumentLocalNetAmount") = paramMyAcCusInvoiceM.DocumentLocalNetAmount
                newRowM("DocumentLocalCentBalance") = paramMyAcCusInvoiceM.DocumentLocalCentBalance
                newRowM("DocumentLocalFinalAmount") = paramMyAcCusInvoiceM.DocumentLocalFinalAmount
                newRowM("RefDocumentNo") = paramMyAcCusInvoiceM.RefDocumentNo
                newRowM("DocumentRemark") = paramMyAcCusInvoiceM.DocumentRemark
                newRowM("ExtraRemark1") = paramMyAcCusInvoiceM.ExtraRemark1
                newRowM("ExtraRemark2") = paramMyAcCusInvoiceM.ExtraRemark2
                newRowM("ExtraRemark3") = paramMyAcCusInvoiceM.ExtraRemark3
                newRowM("ExtraRemark4") = paramMyAcCusInvoiceM.ExtraRemark4
                newRowM("DocumentNote") = paramMyAcCusInvoiceM.DocumentNote
                newRowM("IsCancel") = paramMyAcCusInvoiceM.IsCancel
                newRowM("DocumentYourReference") = paramMyAcCusInvoiceM.DocumentYourReference
                newRowM("ShipToRemark") = paramMyAcCusInvoiceM.ShipToRemark
                newRowM("ShipToShipVia") = paramMyAcCusInvoiceM.ShipToShipVia
                newRowM("ShipToAddress1") = paramMyAcCusInvoiceM.ShipToAddress1
                newRowM("ShipToAddress2") = paramMyAcCusInvoiceM.ShipToAddress2
                newRowM("ShipToAddress3") = paramMyAcCusInvoiceM.ShipToAddress3
                newRowM("ShipToAddress4") = paramMyAcCusInvoiceM.ShipToAddress4
                newRowM("ShipToPhone1") = paramMyAcCusInvoiceM.ShipToPhone1
                newRowM("ShipToPhone2") = paramMyAcCusInvoiceM.ShipToPhone2
                newRowM("ShipToFax") = paramMyAcCusInvoiceM.ShipToFax
                newRowM("ShipToContact1") = paramMyAcCusInvoiceM.ShipToContact1
                newRowM("ShipToContact2") = paramMyAcCusInvoiceM.ShipToContact2
                newRowM("ShipToAttention") = paramMyAcCusInvoiceM.ShipToAttention
                newRowM("CreateBy") = paramMyAcCusInvoiceM.CreateBy
                newRowM("CreateDate") = paramMyAcCusInvoiceM.CreateDate
                newRowM("EditBy") = paramMyAcCusInvoiceM.EditBy
                newRowM("EditDate") = paramMyAcCusInvoiceM.EditDate
                newRowM("Stamp") = paramMyAcCusInvoiceM.Stamp
                newRowM("AcCountryID") = paramMyAcCusInvoiceM.AcCountryID
                newRowM("AcCompanyID") = paramMyAcCusInvoiceM.AcCompanyID
                newRowM("IsEnableGST") = paramMyAcCusInvoiceM.IsEnableGST
                newRowM("DocumentItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithGST
                newRowM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithoutGST
                newRowM("DocumentItemDiscountAmountWithGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithGST
                newRowM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                newRowM("DocumentItemTotalPriceWithGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithGST
                newRowM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                newRowM("DocumentItemGSTAmount") = paramMyAcCusInvoiceM.DocumentItemGSTAmount
                newRowM("DocumentItemLocalGSTAmount") = paramMyAcCusInvoiceM.DocumentItemLocalGSTAmount
                newRowM("DocumentLocalItemGrossTotal") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotal
                newRowM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST
                newRowM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                newRowM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST
                newRowM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                newRowM("AccountNoTrade") = paramMyAcCusInvoiceM.AccountNoTrade
                newRowM("AcAccountDepartmentID") = paramMyAcCusInvoiceM.AcAccountDepartmentID
                newRowM("AcAccountJobID") = paramMyAcCusInvoiceM.AcAccountJobID
                newRowM("AccountNoDiscount") = paramMyAcCusInvoiceM.AccountNoDiscount
                newRowM("AccountNoTax") = paramMyAcCusInvoiceM.AccountNoTax
                newRowM("IsDepositTransaction") = paramMyAcCusInvoiceM.IsDepositTransaction
                newRowM("AcCusSalesOrderMID") = paramMyAcCusInvoiceM.AcCusSalesOrderMID
                newRowM("IsRoundCent") = paramMyAcCusInvoiceM.IsRoundCent
                newRowM("ExportDeclarationNumber") = paramMyAcCusInvoiceM.ExportDeclarationNumber
                newRowM("SubCompanyIsImport") = paramMyAcCusInvoiceM.SubCompanyIsImport
                newRowM("SubCompanyActionBy") = paramMyAcCusInvoiceM.SubCompanyActionBy
                ' A date left as Nothing is stored as DBNull.Value, which is SQL NULL. Every other
                ' date checked below follows the same pattern.
                If paramMyAcCusInvoiceM.SubCompanyActionDate Is Nothing Then
                    newRowM("SubCompanyActionDate") = DBNull.Value
                Else
                    newRowM("SubCompanyActionDate") = paramMyAcCusInvoiceM.SubCompanyActionDate
                End If
                newRowM("IsEnableSVT") = paramMyAcCusInvoiceM.IsEnableSVT
                newRowM("IsEnableSLT") = paramMyAcCusInvoiceM.IsEnableSLT
                newRowM("SSTExemptionCertNumber") = paramMyAcCusInvoiceM.SSTExemptionCertNumber
                newRowM("AcShippingMethodID") = paramMyAcCusInvoiceM.AcShippingMethodID
                newRowM("IsEnableEInvoiceMYS") = paramMyAcCusInvoiceM.IsEnableEInvoiceMYS
                newRowM("AcEInvoiceDocumentFlowID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentFlowID
                newRowM("AcEInvoiceDocumentStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentStatusID
                newRowM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    newRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    newRowM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    newRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    newRowM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    newRowM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    newRowM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    newRowM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    newRowM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    newRowM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    newRowM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    newRowM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    newRowM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    newRowM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    newRowM("EInvoiceEligibleCancelDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo
                End If
                newRowM("IsConsolidatedEInvoice") = paramMyAcCusInvoiceM.IsConsolidatedEInvoice
                newRowM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated
                newRowM("EInvoiceRegName_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegName_Supplier
                newRowM("EInvoiceRegName_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegName_Buyer
                newRowM("EInvoiceRegTIN_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Supplier
                newRowM("EInvoiceRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Supplier
                newRowM("EInvoiceSupplierIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceSupplierIsMalaysian
                newRowM("EInvoiceSupplierRegType") = paramMyAcCusInvoiceM.EInvoiceSupplierRegType
                newRowM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC
                newRowM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                newRowM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN
                newRowM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY
                newRowM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier
                newRowM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                newRowM("EInvoiceRegEmail_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Supplier
                newRowM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                newRowM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier
                newRowM("EInvoiceRegTIN_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Buyer
                newRowM("EInvoiceRegNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Buyer
                newRowM("EInvoiceBuyerIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceBuyerIsMalaysian
                newRowM("EInvoiceBuyerRegType") = paramMyAcCusInvoiceM.EInvoiceBuyerRegType
                newRowM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC
                newRowM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                newRowM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN
                newRowM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY
                newRowM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Buyer
                newRowM("EInvoiceRegEmail_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Buyer
                newRowM("EInvoiceAddressLine0_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Supplier
                newRowM("EInvoiceAddressLine1_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Supplier
                newRowM("EInvoiceAddressLine2_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Supplier
                newRowM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier
                newRowM("EInvoiceAddressCityName_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Supplier
                newRowM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier
                newRowM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier
                newRowM("EInvoiceAddressLine0_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Buyer
                newRowM("EInvoiceAddressLine1_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Buyer
                newRowM("EInvoiceAddressLine2_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Buyer
                newRowM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Buyer
                newRowM("EInvoiceAddressCityName_Buyer") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Buyer
                newRowM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Buyer
                newRowM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Buyer
                newRowM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Supplier
                newRowM("EInvoiceRegContactNumber_Buyer") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Buyer
                newRowM("EInvoiceVersion") = paramMyAcCusInvoiceM.EInvoiceVersion
                newRowM("AcEInvoiceDocumentTypeID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentTypeID
                newRowM("EInvoiceDocumentNumber") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber
                newRowM("EInvoiceValidationUUID_Original") = paramMyAcCusInvoiceM.EInvoiceValidationUUID_Original
                newRowM("EInvoiceCancelReason") = paramMyAcCusInvoiceM.EInvoiceCancelReason
                newRowM("EInvoiceDate") = paramMyAcCusInvoiceM.EInvoiceDate
                newRowM("EInvoiceDateTime") = paramMyAcCusInvoiceM.EInvoiceDateTime
                newRowM("EInvoiceIssuerDigitalSignature") = paramMyAcCusInvoiceM.EInvoiceIssuerDigitalSignature
                newRowM("AcEInvoiceCurrencyID") = paramMyAcCusInvoiceM.AcEInvoiceCurrencyID
                newRowM("EInvoiceCurrencyRate") = paramMyAcCusInvoiceM.EInvoiceCurrencyRate
                newRowM("AcEInvoiceBillingFrequencyID") = paramMyAcCusInvoiceM.AcEInvoiceBillingFrequencyID
                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    newRowM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    newRowM("EInvoiceBillingPeriodStartDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    newRowM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    newRowM("EInvoiceBillingPeriodEndDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate
                End If
                newRowM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document
                newRowM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                newRowM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                newRowM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails
                newRowM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax
                newRowM("EInvoiceTotalExcludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalExcludingTax
                newRowM("EInvoiceTotalIncludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalIncludingTax
                newRowM("EInvoiceTotalNetAmount") = paramMyAcCusInvoiceM.EInvoiceTotalNetAmount
                newRowM("EInvoiceTotalDiscountValue") = paramMyAcCusInvoiceM.EInvoiceTotalDiscountValue
                newRowM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusInvoiceM.EInvoiceTotalFeeChargeAmount
                newRowM("EInvoiceTotalTaxAmount") = paramMyAcCusInvoiceM.EInvoiceTotalTaxAmount
                newRowM("EInvoiceTotalPayableAmount") = paramMyAcCusInvoiceM.EInvoiceTotalPayableAmount
                newRowM("EInvoiceRoundingAmount") = paramMyAcCusInvoiceM.EInvoiceRoundingAmount
                newRowM("AcEInvoicePaymentModeID") = paramMyAcCusInvoiceM.AcEInvoicePaymentModeID
                newRowM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusInvoiceM.EInvoiceSupplierBankAccountNumber
                newRowM("EInvoicePaymentTerms") = paramMyAcCusInvoiceM.EInvoicePaymentTerms
                newRowM("EInvoicePrePaymentAmount") = paramMyAcCusInvoiceM.EInvoicePrePaymentAmount
                If paramMyAcCusInvoiceM.EInvoicePrePaymentDate Is Nothing Then
                    newRowM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    newRowM("EInvoicePrePaymentDate") = paramMyAcCusInvoiceM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime Is Nothing Then
                    newRowM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    newRowM("EInvoicePrePaymentDateTime") = paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime
                End If
                newRowM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusInvoiceM.EInvoicePrePaymentReferenceNumber
                newRowM("EInvoiceBillReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceBillReferenceNumber
                newRowM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable
                newRowM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusInvoiceM.EInvoiceIsBillingSameAsShipping
                newRowM("EInvoiceShippingRecipientName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientName
                newRowM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0
                newRowM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1
                newRowM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2
                newRowM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                newRowM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName
                newRowM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                newRowM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                newRowM("EInvoiceShippingRecipientTIN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientTIN
                newRowM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber
                newRowM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian
                newRowM("EInvoiceShippingRecipientRegType") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegType
                newRowM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                newRowM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                newRowM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                newRowM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY
                newRowM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber
                newRowM("EInvoiceIncoterms") = paramMyAcCusInvoiceM.EInvoiceIncoterms
                newRowM("EInvoiceFreeTradeAgreement") = paramMyAcCusInvoiceM.EInvoiceFreeTradeAgreement
                newRowM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                newRowM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber
                newRowM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalDiscountAmount
                newRowM("EInvoiceAdditionalFeeAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalFeeAmount
                newRowM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusInvoiceM.EInvoiceOtherChargesIsEnabled
                newRowM("EInvoiceOtherChargesAmount") = paramMyAcCusInvoiceM.EInvoiceOtherChargesAmount
                newRowM("EInvoiceOtherChargesReason") = paramMyAcCusInvoiceM.EInvoiceOtherChargesReason
                newRowM("EInvoiceSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionUUID
                newRowM("EInvoiceValidationUUID") = paramMyAcCusInvoiceM.EInvoiceValidationUUID
                If paramMyAcCusInvoiceM.EInvoiceValidationDateTime Is Nothing Then
                    newRowM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    newRowM("EInvoiceValidationDateTime") = paramMyAcCusInvoiceM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusInvoiceM.EInvoiceValidationDate Is Nothing Then
                    newRowM("EInvoiceValidationDate") = DBNull.Value
                Else
                    newRowM("EInvoiceValidationDate") = paramMyAcCusInvoiceM.EInvoiceValidationDate
                End If
                newRowM("EInvoiceValidationLink") = paramMyAcCusInvoiceM.EInvoiceValidationLink
                newRowM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentUUID
                newRowM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                newRowM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected
                newRowM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                newRowM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                newRowM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                newRowM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate Is Nothing Then
                    newRowM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    newRowM("EInvoiceSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate
                End If
                newRowM("EInvoiceSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBy
                newRowM("EInvoiceSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBody
                If paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate Is Nothing Then
                    newRowM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    newRowM("EInvoiceSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate
                End If
                newRowM("EInvoiceSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBy
                newRowM("EInvoiceSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBody
                newRowM("EInvoiceSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseIsError
                newRowM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                newRowM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode
                newRowM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage
                newRowM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget
                newRowM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    newRowM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                newRowM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBy
                newRowM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    newRowM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                newRowM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBy
                newRowM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBody
                newRowM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError
                newRowM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                newRowM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                newRowM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                newRowM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                newRowM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails
                newRowM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                newRowM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    newRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                newRowM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                newRowM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                newRowM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                newRowM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                newRowM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                newRowM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                newRowM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                newRowM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                newRowM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                newRowM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                newRowM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    newRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    newRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    newRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                newRowM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                newRowM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                newRowM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                newRowM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                newRowM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    newRowM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    newRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    newRowM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                newRowM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                newRowM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCusInvoiceM.EInvoiceCancelRequestDate Is Nothing Then
                    newRowM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    newRowM("EInvoiceCancelRequestDate") = paramMyAcCusInvoiceM.EInvoiceCancelRequestDate
                End If
                newRowM("EInvoiceCancelRequestBy") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBy
                newRowM("EInvoiceCancelRequestBody") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBody
                If paramMyAcCusInvoiceM.EInvoiceCancelResponseDate Is Nothing Then
                    newRowM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    newRowM("EInvoiceCancelResponseDate") = paramMyAcCusInvoiceM.EInvoiceCancelResponseDate
                End If
                newRowM("EInvoiceCancelResponseBy") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBy
                newRowM("EInvoiceCancelResponseBody") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBody
                newRowM("EInvoiceCancelResponseIsError") = paramMyAcCusInvoiceM.EInvoiceCancelResponseIsError
                newRowM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                newRowM("EInvoiceCancelResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorCode
                newRowM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorMessage
                newRowM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorTarget
                newRowM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorDetails
                newRowM("EInvoiceProcessStamp") = paramMyAcCusInvoiceM.EInvoiceProcessStamp
                newRowM("EInvoiceProcessName") = paramMyAcCusInvoiceM.EInvoiceProcessName
                newRowM("EInvoiceProcessBy") = paramMyAcCusInvoiceM.EInvoiceProcessBy
                If paramMyAcCusInvoiceM.EInvoiceProcessStartDate Is Nothing Then
                    newRowM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    newRowM("EInvoiceProcessStartDate") = paramMyAcCusInvoiceM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceProcessEndDate Is Nothing Then
                    newRowM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    newRowM("EInvoiceProcessEndDate") = paramMyAcCusInvoiceM.EInvoiceProcessEndDate
                End If
                newRowM("EInvoiceProcessLog") = paramMyAcCusInvoiceM.EInvoiceProcessLog
                newRowM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusInvoiceM.EInvoiceSEPSelfServiceUrl
                newRowM("EInvoiceMatchType") = paramMyAcCusInvoiceM.EInvoiceMatchType
                newRowM("EInvoiceMatchDocumentNo") = paramMyAcCusInvoiceM.EInvoiceMatchDocumentNo
                newRowM("EInvoiceMatchReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceMatchReferenceNumber

                ' Adding the row marks it as Added, which is the state Update turns into an
                ' INSERT.
                dtM.Rows.Add(newRowM)
                '--------------
                For Each myDTL As AcCusInvoiceD In paramMyAcCusInvoiceD

                    ' Each item row is added in the same way. The If(x Is Nothing, DBNull.Value,
                    ' x) forms store SQL NULL for text left as Nothing.
                    Dim newRowD = dtD.NewRow
                    newRowD("AcCusInvoiceDID") = myDTL.AcCusInvoiceDID
                    newRowD("AcCusInvoiceMID") = myDTL.AcCusInvoiceMID
                    newRowD("ItemNo") = myDTL.ItemNo
                    newRowD("ItemDisplaySeq") = myDTL.ItemDisplaySeq
                    newRowD("AcCompanyID") = myDTL.AcCompanyID
                    newRowD("AcStockID") = myDTL.AcStockID
                    newRowD("AcStockUOMID") = myDTL.AcStockUOMID
                    newRowD("ItemUnitPrice") = myDTL.ItemUnitPrice
                    newRowD("ItemQuantity") = myDTL.ItemQuantity
                    newRowD("ItemGrossTotal") = myDTL.ItemGrossTotal
                    newRowD("ItemDiscountType") = If(myDTL.ItemDiscountType Is Nothing, DBNull.Value, myDTL.ItemDiscountType)
                    newRowD("ItemDiscountAmount") = myDTL.ItemDiscountAmount
                    newRowD("ItemTotalPrice") = myDTL.ItemTotalPrice
                    newRowD("ItemCurrencyRate") = myDTL.ItemCurrencyRate
                    newRowD("ItemLocalGrossTotal") = myDTL.ItemLocalGrossTotal
                    newRowD("ItemLocalDiscountAmount") = myDTL.ItemLocalDiscountAmount
                    newRowD("ItemLocalTotalPrice") = myDTL.ItemLocalTotalPrice
                    newRowD("ItemRemark1") = If(myDTL.ItemRemark1 Is Nothing, DBNull.Value, myDTL.ItemRemark1)
                    newRowD("ItemRemark2") = If(myDTL.ItemRemark2 Is Nothing, DBNull.Value, myDTL.ItemRemark2)
                    newRowD("MatchIsActive") = myDTL.MatchIsActive
                    newRowD("MatchType") = If(myDTL.MatchType Is Nothing, DBNull.Value, myDTL.MatchType)
                    newRowD("MatchDocumentNo") = If(myDTL.MatchDocumentNo Is Nothing, DBNull.Value, myDTL.MatchDocumentNo)
                    newRowD("MatchItemNo") = myDTL.MatchItemNo
                    newRowD("CreateBy") = If(myDTL.CreateBy Is Nothing, DBNull.Value, myDTL.CreateBy)
                    newRowD("CreateDate") = If(myDTL.CreateDate Is Nothing, DBNull.Value, myDTL.CreateDate)
                    newRowD("EditBy") = If(myDTL.EditBy Is Nothing, DBNull.Value, myDTL.EditBy)
                    newRowD("EditDate") = If(myDTL.EditDate Is Nothing, DBNull.Value, myDTL.EditDate)
                    newRowD("Stamp") = myDTL.Stamp
                    newRowD("AcTaxID") = If(myDTL.AcTaxID Is Nothing, DBNull.Value, myDTL.AcTaxID)
                    newRowD("ItemIsGSTInclusive") = myDTL.ItemIsGSTInclusive
                    newRowD("ItemIsCapitalGoods") = myDTL.ItemIsCapitalGoods
                    newRowD("ItemGSTPercent") = myDTL.ItemGSTPercent
                    newRowD("ItemUnitPriceInput") = myDTL.ItemUnitPriceInput
                    newRowD("ItemUnitPriceWithGST") = myDTL.ItemUnitPriceWithGST
                    newRowD("ItemUnitPriceWithoutGST") = myDTL.ItemUnitPriceWithoutGST
                    newRowD("ItemGrossTotalWithGST") = myDTL.ItemGrossTotalWithGST
                    newRowD("ItemGrossTotalWithoutGST") = myDTL.ItemGrossTotalWithoutGST
                    newRowD("ItemDiscountAmountWithGST") = myDTL.ItemDiscountAmountWithGST
                    newRowD("ItemDiscountAmountWithoutGST") = myDTL.ItemDiscountAmountWithoutGST
                    newRowD("ItemTotalPriceWithGST") = myDTL.ItemTotalPriceWithGST
                    newRowD("ItemTotalPriceWithoutGST") = myDTL.ItemTotalPriceWithoutGST
                    newRowD("ItemGSTAmount") = myDTL.ItemGSTAmount
                    newRowD("ItemLocalGSTAmount") = myDTL.ItemLocalGSTAmount
                    newRowD("ItemLocalGrossTotalWithGST") = myDTL.ItemLocalGrossTotalWithGST
                    newRowD("ItemLocalGrossTotalWithoutGST") = myDTL.ItemLocalGrossTotalWithoutGST
                    newRowD("ItemLocalDiscountAmountWithGST") = myDTL.ItemLocalDiscountAmountWithGST
                    newRowD("ItemLocalDiscountAmountWithoutGST") = myDTL.ItemLocalDiscountAmountWithoutGST
                    newRowD("ItemLocalTotalPriceWithGST") = myDTL.ItemLocalTotalPriceWithGST
                    newRowD("ItemLocalTotalPriceWithoutGST") = myDTL.ItemLocalTotalPriceWithoutGST
                    newRowD("AccountNoItem") = myDTL.AccountNoItem
                    newRowD("AccountNoGST") = myDTL.AccountNoGST
                    newRowD("AcAccountDepartmentID") = myDTL.AcAccountDepartmentID
                    newRowD("AcAccountJobID") = myDTL.AcAccountJobID
                    newRowD("AcDocumentChannelID") = If(myDTL.AcDocumentChannelID Is Nothing, DBNull.Value, myDTL.AcDocumentChannelID)
                    newRowD("AcDocumentChannelStoreID") = If(myDTL.AcDocumentChannelStoreID Is Nothing, DBNull.Value, myDTL.AcDocumentChannelStoreID)
                    newRowD("AcDocumentChannelOrderID") = If(myDTL.AcDocumentChannelOrderID Is Nothing, DBNull.Value, myDTL.AcDocumentChannelOrderID)
                    newRowD("AcDocumentChannelOrderItemID") = If(myDTL.AcDocumentChannelOrderItemID Is Nothing, DBNull.Value, myDTL.AcDocumentChannelOrderItemID)
                    newRowD("AcSalesmanID") = If(myDTL.AcSalesmanID Is Nothing, paramMyAcCusInvoiceM.AcSalesmanID, myDTL.AcSalesmanID)
                    newRowD("AcSalesmanID02") = If(myDTL.AcSalesmanID02 Is Nothing, DBNull.Value, myDTL.AcSalesmanID02)
                    newRowD("SalesmanCommissionAmount") = myDTL.SalesmanCommissionAmount
                    newRowD("SalesmanCommissionAmount02") = myDTL.SalesmanCommissionAmount02
                    newRowD("AcTariffID") = If(myDTL.AcTariffID Is Nothing, DBNull.Value, myDTL.AcTariffID)
                    newRowD("AcDocumentMarketplaceOrderID") = If(myDTL.AcDocumentMarketplaceOrderID Is Nothing, DBNull.Value, myDTL.AcDocumentMarketplaceOrderID)
                    newRowD("AcDocumentMarketplaceChannelName") = If(myDTL.AcDocumentMarketplaceChannelName Is Nothing, DBNull.Value, myDTL.AcDocumentMarketplaceChannelName)
                    newRowD("StockBarcode") = If(myDTL.StockBarcode Is Nothing, DBNull.Value, myDTL.StockBarcode)
                    newRowD("ItemRemark3") = If(myDTL.ItemRemark3 Is Nothing, DBNull.Value, myDTL.ItemRemark3)
                    newRowD("AcEInvoiceItemClassificationID") = If(myDTL.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myDTL.AcEInvoiceItemClassificationID)
                    newRowD("EInvoiceItemDescription") = myDTL.EInvoiceItemDescription
                    newRowD("EInvoiceItemUnitPrice") = myDTL.EInvoiceItemUnitPrice
                    newRowD("AcEInvoiceItemTaxTypeID") = myDTL.AcEInvoiceItemTaxTypeID
                    newRowD("EInvoiceItemTaxRate") = myDTL.EInvoiceItemTaxRate
                    newRowD("EInvoiceItemTaxAmount") = myDTL.EInvoiceItemTaxAmount
                    newRowD("EInvoiceItemTaxExemptionDetails") = If(myDTL.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myDTL.EInvoiceItemTaxExemptionDetails)
                    newRowD("EInvoiceItemAmountExemptedFromTax") = myDTL.EInvoiceItemAmountExemptedFromTax
                    newRowD("EInvoiceItemSubTotal") = myDTL.EInvoiceItemSubTotal
                    newRowD("EInvoiceItemTotalExcludingTax") = myDTL.EInvoiceItemTotalExcludingTax
                    newRowD("EInvoiceItemQuantity") = myDTL.EInvoiceItemQuantity
                    newRowD("EInvoiceItemMeasurement") = If(myDTL.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myDTL.EInvoiceItemMeasurement)
                    newRowD("EInvoiceItemDiscountRate") = myDTL.EInvoiceItemDiscountRate
                    newRowD("EInvoiceItemDiscountAmount") = myDTL.EInvoiceItemDiscountAmount
                    newRowD("EInvoiceItemFeeChargeRate") = myDTL.EInvoiceItemFeeChargeRate
                    newRowD("EInvoiceItemFeeChargeAmount") = myDTL.EInvoiceItemFeeChargeAmount
                    newRowD("EInvoiceItemProductTariffCode") = If(myDTL.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myDTL.EInvoiceItemProductTariffCode)
                    newRowD("AcEInvoiceItemOriginCountryID") = If(myDTL.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myDTL.AcEInvoiceItemOriginCountryID)
                    newRowD("AcINCardPointExemptID") = If(myDTL.AcINCardPointExemptID Is Nothing, DBNull.Value, myDTL.AcINCardPointExemptID)
                    dtD.Rows.Add(newRowD)

                Next
                '---------------
                myAdapterM.InsertCommand = myCMD.GetInsertCommand()
                ' The generated insert commands also need the transaction before Update runs them,
                ' for the same reason as the SELECTs above.
                myAdapterM.InsertCommand.Transaction = myTrans
                myAdapterD.InsertCommand = myCMDItem.GetInsertCommand()
                myAdapterD.InsertCommand.Transaction = myTrans
                ' Inserts the master row first, so the item rows, which carry its AcCusInvoiceMID,
                ' follow it inside the same transaction.
                myAdapterM.Update(dtM)
                ' Details go in after the master row. Both run in one transaction, so a detail
                ' failure rolls back the master row when the connection is disposed.
                myAdapterD.Update(dtD)
                ' The document counts as saved only once this commit succeeds. An exception before
                ' this point returns False with nothing written.
                myTrans.Commit()

            End Using

            Result = True
        Catch ex As Exception
            ' Only the message goes back. DoSyncData turns it into an exception that ends the run.
            paramError = ex.Message
            Result = False
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Runs the posting stored procedure for one saved invoice number on a connection of its own.
    ''' Any error returns False with its message.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusInvoiceM As AcCusInvoiceM, ByRef paramError As String) As Boolean
        Dim Result As Boolean = False
        Try

            Using myConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                myConn.Open()

                ' The procedure name is fixed in the command text, and the invoice number travels
                ' as the @AcCusInvoiceMID parameter rather than as part of the text.
                Dim mySQLCmd As New SqlClient.SqlCommand("EXEC pfPostCusInvoiceEInvoice @AcCusInvoiceMID", myConn)
                mySQLCmd.CommandType = CommandType.Text
                ' 10 * 60 seconds gives the procedure up to 600 seconds before SqlClient raises a
                ' timeout, which returns False here.
                mySQLCmd.CommandTimeout = 10 * 60 ' 10 minutes

                mySQLCmd.Parameters.AddWithValue("AcCusInvoiceMID", paramMyAcCusInvoiceM.AcCusInvoiceMID)
                ' ExecuteNonQuery is used because only success or failure matters. No rows or
                ' result sets from the procedure are read.
                mySQLCmd.ExecuteNonQuery()

                myConn.Close()
            End Using

            Result = True

        Catch ex As Exception
            paramError = ex.Message
            Result = False
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Appends the 21 required column names. IsValidExcelColumns reports any missing ones in this
    ''' order.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()

        With FExpectedColumnList
            .Add("Document Date")
            .Add("Document Number")
            .Add("Customer ID")
            .Add("CompanyName")
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Remark")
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
        End With

    End Sub

    ''' <summary>
    ''' Compares the first table's columns with FExpectedColumnList and adds each missing name to
    ''' paramColumnsNotFound, in list order. Returns True only when no name is missing. A data set
    ''' with no table, or Nothing, throws inside and returns False with whatever names were added so
    ''' far.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim Result As Boolean = False

        Try

            Dim vColumnsNotFound As Integer = 0

            For Each colName As String In FExpectedColumnList
                ' IndexOf returns -1 for an absent column, so a result below 0 counts the name as
                ' missing.
                If dsExcelImported.Tables(0).Columns.IndexOf(colName) < 0 Then
                    vColumnsNotFound += 1
                    paramColumnsNotFound.Add(colName)
                End If
            Next

            ' A sheet with extra columns passes, since only missing names are counted.
            If vColumnsNotFound = 0 Then
                Result = True
            Else
                Result = False
            End If

        Catch ex As Exception
            Result = False
        End Try

        Return Result
    End Function

End Class
