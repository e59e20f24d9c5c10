Imports System.IO
Imports System.Data.SqlClient
Imports DevExpress.XtraExport
Imports System.Web
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Atp.Ftp
Imports ValbeRo.EldeNix.DynaMod.Models
Imports SmartEInvoiceRestClient

''' <summary>
''' Imports customer invoices from spreadsheet files in ImportPath into the AcCusInvoiceM and
''' AcCusInvoiceD tables, then posts each one. DoSyncData drives the run: it checks each file's
''' columns with IsValidExcelColumns, gathers rows by AcCusInvoiceMID, and for each new invoice
''' calls DoCalculate, DoSaveToDatabase and DoPostingTransaction in that order. The private fields
''' isHasError, ErrorMsg and isMoveToError carry a document failure from DoCalculate back to
''' DoSyncData, which then decides whether the source file ends up in the Error or the Processed
''' subfolder.
''' </summary>
Public Class SmartIntegrationTaskRun_FENNEVEX_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Shared connection used for company settings, the CASH customer record and the AcTax lookups
    ''' in DoCalculate. DoSyncData replaces it at the start of each run. No code in this class opens
    ''' it, so SqlDataAdapter.Fill opens and closes it around each tax lookup. DoSaveToDatabase and
    ''' DoPostingTransaction do not use it and open their own connections from the connection string
    ''' instead.
    ''' </summary>
    Private myConnection As New SqlConnection


    ''' <summary>
    ''' Adds nothing to the base implementation; the import work for this task is in the DoSyncData
    ''' override below.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()

        ' Ties this instance to the FENNEVEX_IMPORT_CUS_INVOICE value of IntegrationTaskEnum,
        ' which the base class holds in AcIntegrationTaskMID.
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.FENNEVEX_IMPORT_CUS_INVOICE
    End Sub

    ''' <summary>
    ''' Column names that table 0 of every imported spreadsheet must contain.
    ''' DoInit_ExpectedColumnList fills it at the start of each run and IsValidExcelColumns reads it
    ''' for every file.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Set by DoCalculate when a line fails a check, a tax code is rejected, or a value will not
    ''' convert. DoSyncData reads it right after each DoCalculate call and clears it again, so one
    ''' invoice's failure never carries into the next invoice.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Message paired with isHasError. DoSyncData writes it to the task log and to SyncErrorLog,
    ''' prefixed with the invoice number, before clearing it.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Marks the current file for the Error folder once any of its invoices fails in DoCalculate.
    ''' It stays set across the remaining invoices of that file and is cleared only after the file
    ''' has been moved, so the next file starts unmarked.
    ''' </summary>
    Private isMoveToError As Boolean = False

    ''' <summary>
    ''' Processes every matching file in ImportPath in sorted order, treating each file as a set of
    ''' invoices keyed by AcCusInvoiceMID. A file with missing columns goes straight to Error.
    ''' Otherwise each invoice not yet in the database is built and checked, saved and posted, and
    ''' afterwards the file goes to Error if any invoice failed its checks, else to Processed.
    ''' Exceptions from saving, posting or unclassified calculation errors fall through to the outer
    ''' Catch, which ends the whole run as Failed.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' A run that ended in the outer Catch can leave these fields set, for example
        ' isMoveToError after a later save failed, so they are cleared before the first file is
        ' read.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim myCurrentDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myCount As Integer = 0
        Dim myFilePrefix As String = ""


        ' Must run before the first IsValidExcelColumns call, which checks each file against the
        ' list filled here.
        DoInit_ExpectedColumnList()
        ' A fresh connection per run, built from the task's connection string; the company setting
        ' on the next line and every tax lookup in DoCalculate go through it.
        myConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        ' Company-level values read once per run: location, ledger accounts, department, job and
        ' the supplier's e-invoice registration details that DoCalculate copies onto every invoice
        ' of every file.
        Dim myCompanySetting As New SmartCompanySystemSetting(Me.AcCompanyID, myConnection)
        ' Passed to DoCalculate for each invoice, which reads only its EInvoiceVersion.
        Dim myApiClient As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)

        Try
            ' Turned on by any problem in any file: missing columns, a failed or conflicting
            ' invoice, or a failed move to Processed. After all files it alone decides whether the
            ' run ends as Success or Failed.
            Dim isHasCancel As Boolean = False
            Dim myIntegrationManager As New SmartIntegrationManager(Me.myDBConnection.DBConnectionString)

            Dim myFileCount As Integer = 0
            Dim myTotalFile As Integer = 0

            Dim srcPath As String = Me.ImportPath
            Dim srcPattern As String = Me.FileFormatFileName
            ' Finished and failed files are moved into these two subfolders of the import folder,
            ' each created the first time it is needed.
            Dim destErrorPath As String = Path.Combine(srcPath, "Error")
            Dim destProcessedPath As String = Path.Combine(srcPath, "Processed")


            ' TopDirectoryOnly keeps files already moved into the Error or Processed subfolders
            ' out of the scan. GetFiles does not promise any order, so sorting the full paths
            ' makes files run in name order from one run to the next.
            Dim detectedFiles() As String = Directory.GetFiles(srcPath, srcPattern, SearchOption.TopDirectoryOnly)
            Array.Sort(detectedFiles)

            ' The master bar counts files, not invoices; it advances by one as each file starts,
            ' so it reaches Maximum when the last file begins.
            myTotalFile = detectedFiles.Length
            pbarMaster.Properties.Maximum = myTotalFile
            pbarMaster.Position = 0
            For Each sourceFile In detectedFiles
                ' Reset per file. A failed move to Processed sets it to Failed, and the status
                ' after the loop is then set again from isHasCancel.
                Me.SyncStatus = SyncStatusEnum.Success
                ' Set only when an invoice is skipped for conflicting header values; the file is
                ' then copied to Processed but left in the import folder as well.
                Dim isFileHasCancel As Boolean = False

                myFileCount = myFileCount + 1
                myCount = myCount + 1
                ' Progress text shows the file as n of total with thousands separators, for
                ' example 3 of 1,204 files, and the same text is written to the task log.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", sourceFile, myFileCount.ToString("n0"), myTotalFile.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position = pbarMaster.Position + 1
                ' DoEvents lets the form repaint the label and the bar during this long
                ' synchronous loop; the same call follows each status change further down for the
                ' same reason.
                Application.DoEvents()

                Dim eMessage = New Text.StringBuilder
                Dim myExcelImport As New SmartExcelLib
                ' SmartExcelLib reads the file into DatasetForProcessing; only its first table is
                ' used from here on, both for the column check and for every invoice.
                myExcelImport.DoImportFile(sourceFile, True)
                Dim dsExcelImported As DataSet = myExcelImport.DatasetForProcessing

                Dim myColumnListNotFound As New List(Of String)
                ' Missing columns reject the whole file before any invoice is looked at. Extra
                ' columns are allowed and simply ignored by the ToTable calls below.
                If Not Me.IsValidExcelColumns(dsExcelImported, myColumnListNotFound) Then
                    eMessage.AppendLine()
                    ' The same heading goes to the task log and to SyncErrorLog, followed by one
                    ' line per missing column name, so the run summary says exactly which columns
                    ' to add.
                    eMessage.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sourceFile, vbCrLf))
                    Me.SyncErrorLog.AppendLine()
                    Me.SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sourceFile, vbCrLf))

                    For Each c In myColumnListNotFound
                        eMessage.AppendLine(String.Format("{0}", c))
                        Me.SyncErrorLog.AppendLine(String.Format("{0}", c))
                    Next
                    Me.DoAddLog(eMessage.ToString)

                    ' Copy with overwrite followed by delete, instead of a move, lets a file of
                    ' the same name already sitting in Error be replaced. If either step throws,
                    ' the failure is only recorded and the source may stay in the import folder,
                    ' where the next run will find it again.
                    If Not Directory.Exists(destErrorPath) Then
                        Directory.CreateDirectory(destErrorPath)
                    End If
                    Try
                        File.Copy(sourceFile, Path.Combine(destErrorPath, Path.GetFileName(sourceFile)), True)
                        File.Delete(sourceFile)
                    Catch ex As Exception
                        Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", destErrorPath, ex.Message))
                    End Try
                    ' The run is marked failed and the loop goes on to the next file; nothing from
                    ' this file has been saved.
                    isHasCancel = True
                    Continue For
                End If

                ' Rows are projected to DataRow so that Field(Of String) can read each
                ' AcCusInvoiceMID cell in the next query.
                Dim myInvoiceList1 = From row In dsExcelImported.Tables(0).Rows.Cast(Of Object)() _
                                     Select CType(row, DataRow)
                Dim myInvoiceList1B = From row In myInvoiceList1 _
                                      Select row.Field(Of String)("AcCusInvoiceMID")

                ' Distinct leaves one entry per invoice number, so a file whose rows carry the
                ' numbers A, A, B yields two invoices to process; the rows belonging to each
                ' invoice are gathered later by row filter, not by position.
                Dim myInvoiceList2 = myInvoiceList1B.Distinct.ToList
                Dim currentInvoice As Integer = 0
                Dim TotalInvoice As Integer = myInvoiceList2.Count
                For Each myInvoiceNo In myInvoiceList2
                    currentInvoice = currentInvoice + 1
                    ' A second progress line counts invoices within the current file, for example
                    ' 2 of 15 documents.
                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", myInvoiceNo, currentInvoice.ToString("n0"), TotalInvoice.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    ' Only invoice numbers that IsExists_AcCusInvoiceMID does not report are built
                    ' and saved; the rest are logged as skipped in the Else branch and do not
                    ' affect the run status.
                    If Not SmartIntegrationLib.IsExists_AcCusInvoiceMID(myInvoiceNo, Me.myDBConnection) Then

                        DoAddLog(String.Format("Creating New Document: {0}", myInvoiceNo))
                        Application.DoEvents()

                        ' The view keeps only this invoice's rows. SymeTra produces the filter
                        ' text from its template with the invoice number bound to the
                        ' DocumentNumber parameter, and the same object is reused for the line
                        ' view further down.
                        Dim dvCusInv = New DataView(dsExcelImported.Tables(0))
                        Dim sqlCmdDV = New SymeTra("[AcCusInvoiceMID] = @DocumentNumber#s")
                        sqlCmdDV.SetParameter("DocumentNumber", myInvoiceNo, True)
                        dvCusInv.RowFilter = sqlCmdDV.GenerateScript(False)

                        ' Header-level columns copied from the invoice's rows. After grouping only
                        ' the first remaining row is read: DoCalculate takes the header values
                        ' from it and DoSaveToDatabase takes the buyer's e-invoice fields from it.
                        Dim myExcelIDListCusInvMD As String() = New String() {
                            "AcCusInvoiceMID",
                            "DocumentDate",
                            "TaxType",
                            "AcEInvoiceItemClassificationID",
                            "AcEInvoiceItemTaxTypeID",
                            "EInvoiceRegName_Buyer",
                            "EInvoiceRegTIN_Buyer",
                            "EInvoiceRegNumber_Buyer",
                            "EInvoiceBuyerRegType",
                            "EInvoiceRegSSTNumber_Buyer",
                            "EInvoiceRegEmail_Buyer",
                            "EInvoiceAddressLine0_Buyer",
                            "EInvoiceAddressLine1_Buyer",
                            "EInvoiceAddressLine2_Buyer",
                            "EInvoiceAddressPostalZone_Buyer",
                            "EInvoiceAddressCityName_Buyer",
                            "AcEInvoiceAddressStateID_Buyer",
                            "AcEInvoiceAddressCountryID_Buyer",
                            "EInvoiceRegContactNumber_Buyer",
                            "Currency",
                            "ExchangeRate",
                            "Terms",
                            "DO.NO",
                            "CustomerRef",
                            "SalesOrder",
                            "ItemTotalPrice(MYR)"
                        }

                        ' ToTable with distinct set to False keeps one row per source line, so an
                        ' invoice of three lines gives three header rows here before the grouping
                        ' below reduces them.
                        Dim headerDT As DataTable = dvCusInv.ToTable(False, myExcelIDListCusInvMD)

                        ' Remove Duplicates 
                        headerDT = (From row In headerDT.AsEnumerable()
                                    Group By
                                        ' Rows are grouped on AcCusInvoiceMID, DocumentDate,
                                        ' Currency and Terms, and the first row of each group is
                                        ' kept. Lines that agree on all four collapse to one row;
                                        ' any other header column, such as CustomerRef or the
                                        ' buyer fields, may still differ between lines, and only
                                        ' the first line's values survive.
                                        AcCusInvoiceMID = row("AcCusInvoiceMID"),
                                        DocumentDate = row("DocumentDate"),
                                        AcCurrencyID = row("Currency"),
                                        AcTermID = row("Terms") Into g = Group
                                    Select g.First()).CopyToDataTable()

                        ' More than one row left means lines of the same invoice disagree on one
                        ' of the four grouped values, for example one line with Terms C30 and
                        ' another with C60. The invoice is skipped rather than saved and the run
                        ' is marked failed, but the file is not sent to Error, so the other
                        ' invoices in it are still processed.
                        If headerDT.Rows.Count > 1 Then
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            DoAddLog(String.Format("Record skipped due to Duplicate AcCusInvoiceMID within the Excel: {0}", myInvoiceNo))
                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                            Application.DoEvents()
                            isHasCancel = True
                            isFileHasCancel = True
                        Else

                            ' After the check above headerDT holds exactly one row, so this body
                            ' runs once per invoice.
                            For Each headerRow As DataRow In headerDT.Rows

                                ' These values are read here only for the log; DoCalculate reads
                                ' the same header row again on its own and does not use these
                                ' locals.
                                Dim DocumentDate As String = headerRow("DocumentDate").ToString()
                                ' Customer and salesman are fixed to CASH and NA for every
                                ' imported invoice; the spreadsheet has no columns for either.
                                Dim AcCustomerID As String = "CASH"
                                Dim AcSalesmanID As String = "NA"
                                Dim AcTermID As String = headerRow("Terms").ToString()
                                Dim RefDocumentNo As String = headerRow("CustomerRef").ToString()
                                Dim DocumentRemark As String = headerRow("DO.NO").ToString()
                                Dim CurrencyID As String = headerRow("Currency").ToString()
                                Dim ExchangeRate As String = headerRow("ExchangeRate").ToString()
                                Dim YourReference As String = headerRow("SalesOrder").ToString()
                                Dim ExtraRemark As String = headerRow("ItemTotalPrice(MYR)").ToString()

                                DoAddLog(String.Format("Document Date: {0}", DocumentDate))
                                DoAddLog(String.Format("Customer ID : {0}", AcCustomerID))
                                DoAddLog(String.Format("Salesman ID : {0}", AcSalesmanID))
                                DoAddLog(String.Format("AcTerm ID : {0}", AcTermID))
                                DoAddLog(String.Format("Document Reference : {0}", RefDocumentNo))
                                DoAddLog(String.Format("Document Remark : {0}", DocumentRemark))
                                DoAddLog(String.Format("Currency ID : {0}", CurrencyID))
                                DoAddLog(String.Format("Currency Rate : {0}", ExchangeRate))
                                DoAddLog(String.Format("Your Reference : {0}", YourReference))
                                DoAddLog(String.Format("Extra Remark 1 : {0}", ExtraRemark))
                                Application.DoEvents()

                                ' A second view with the same filter supplies the invoice's lines;
                                ' their order follows the sheet and becomes the ItemNo order in
                                ' DoCalculate.
                                Dim dv2 = New DataView(dsExcelImported.Tables(0))
                                dv2.RowFilter = sqlCmdDV.GenerateScript(False)

                                ' Line-level columns. TaxType and the two e-invoice code columns
                                ' appear in both this list and the header list because DoCalculate
                                ' checks them per line.
                                Dim myExcelIDListCusInvDT As String() = New String() {
                                    "ItemRemark1",
                                    "ItemQuantity",
                                    "ItemUnitPrice",
                                    "ItemDiscountAmount",
                                    "TaxType",
                                    "ItemTaxAmount",
                                    "AcEInvoiceItemClassificationID",
                                    "AcEInvoiceItemTaxTypeID",
                                    "ItemGrossTotal",
                                    "ItemTotalPrice"
                                }

                                Dim detailDT = dv2.ToTable(False, myExcelIDListCusInvDT)

                                Dim itemCount As Integer = 0

                                ' This loop only parses and logs each line for the operator; the
                                ' parsed values are not kept, and DoCalculate parses every row
                                ' again itself.
                                For Each bodyRow As DataRow In detailDT.Rows
                                    itemCount = itemCount + 1

                                    ' Stock and unit of measure stay empty for imported lines;
                                    ' DoCalculate writes them as empty on every AcCusInvoiceD too.
                                    Dim StockId As String = String.Empty
                                    Dim UomID As String = String.Empty
                                    Dim ItemRemark1 As String = bodyRow("ItemRemark1").ToString()
                                    Dim ItemQuantity As Decimal = 0
                                    Dim ItemUnitPrice As Decimal = 0
                                    Dim ItemDiscountAmount As Decimal = 0
                                    Dim TaxType As String = bodyRow("TaxType").ToString()
                                    Dim ItemTaxAmount As Decimal = 0
                                    Dim AcEInvoiceItemClassificationID As String = bodyRow("AcEInvoiceItemClassificationID").ToString

                                    ' A non-numeric amount logs its message here, and DoCalculate
                                    ' fails the document on the same value.
                                    Try
                                    ' Empty cells count as zero. The conversions run in this
                                    ' order, so a bad tax amount stops the remaining conversions
                                    ' and the quantity, price and discount then appear as 0 in the
                                    ' log for that line.
                                    If Not String.IsNullOrEmpty(bodyRow("ItemTaxAmount").ToString()) Then
                                        ItemTaxAmount = Convert.ToDecimal(bodyRow("ItemTaxAmount"))
                                    End If

                                    If Not String.IsNullOrEmpty(bodyRow("ItemQuantity").ToString()) Then
                                        ItemQuantity = Convert.ToDecimal(bodyRow("ItemQuantity"))
                                    End If
                                    If Not String.IsNullOrEmpty(bodyRow("ItemUnitPrice").ToString()) Then
                                        ItemUnitPrice = Convert.ToDecimal(bodyRow("ItemUnitPrice"))
                                    End If
                                    If Not String.IsNullOrEmpty(bodyRow("ItemDiscountAmount").ToString()) Then
                                        ItemDiscountAmount = Convert.ToDecimal(bodyRow("ItemDiscountAmount"))
                                    End If
                                    Catch exLog As Exception
                                        DoAddLog(exLog.Message)
                                    End Try

                                    ' Item numbers here count the invoice's lines from 1, the same
                                    ' numbering DoCalculate uses for ItemNo.
                                    DoAddLog(String.Format("   Item No: {0}", itemCount.ToString))
                                    DoAddLog(String.Format("   Stock ID: {0}", StockId))
                                    DoAddLog(String.Format("   UOM ID: {0}", UomID))
                                    DoAddLog(String.Format("   Item Remark 1 : {0}", ItemRemark1))
                                    ' Quantity is logged with N0, so a quantity of 2.4 shows as 2
                                    ' here; DoCalculate works with the exact value.
                                    DoAddLog(String.Format("   Quantity : {0}", ItemQuantity.ToString("N0")))
                                    DoAddLog(String.Format("   Unit Price : {0}", ItemUnitPrice.ToString("N2")))
                                    DoAddLog(String.Format("   Discount : {0}", ItemDiscountAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Tax : {0}", TaxType))
                                    DoAddLog(String.Format("   Amount : {0}", ItemTaxAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Classification : {0}", AcEInvoiceItemClassificationID))
                                    Application.DoEvents()
                                Next

                                'Calculate Start
                                Dim myAcCusInvoiceM As New AcCusInvoiceM
                                ' Start empty; DoCalculate replaces both through its ByRef
                                ' parameters only when every line has passed its checks.
                                Dim myAcCusInvoiceD As New List(Of AcCusInvoiceD)

                                Dim myIsCalculationOk As Boolean = False
                                Dim mySOError As String = String.Empty

                                ' DoCalculate builds the invoice and its lines from the single
                                ' header row and the line table, running the tax lookups and the
                                ' arithmetic checks per line.
                                myIsCalculationOk = DoCalculate(headerDT, detailDT, myAcCusInvoiceM, myAcCusInvoiceD, myCompanySetting, myApiClient, mySOError)

                                ' Checked before the return value because a failed check also
                                ' returns False. Handling it here turns it into a document
                                ' failure: logged, the file marked for Error, and Exit For leaving
                                ' the header loop so the next invoice number is processed, instead
                                ' of reaching the Throw below.
                                If Me.isHasError Then
                                    Me.DoAddLog("----------------------------------------------------------------------------------------------------")
                                    Me.DoAddLog(Me.ErrorMsg)
                                    ' SyncErrorLog receives the invoice number together with the
                                    ' message, so the run summary names the failing invoice.
                                    Me.SyncErrorLog.AppendLine(String.Format("{0}: {1}", myInvoiceNo, Me.ErrorMsg))
                                    isHasCancel = True
                                    Me.DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)

                                    Me.isHasError = False
                                    Me.ErrorMsg = ""

                                    Me.isMoveToError = True
                                    Exit For
                                End If

                                ' Reached only for exceptions DoCalculate did not class as
                                ' document failures. The Throw lands in the outer Catch, which
                                ' skips all remaining invoices and files and leaves the current
                                ' file where it is.
                                If Not myIsCalculationOk Then
                                    Throw New Exception(mySOError)
                                End If
                                'Calculate End

                                lblProgress.Text = String.Format("Saving document: {0}...", myInvoiceNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()
                                Dim mySaveToDBError As String = String.Empty
                                ' headerDT is passed along because DoSaveToDatabase takes the
                                ' buyer's e-invoice fields from its first row rather than from the
                                ' CASH customer record.
                                Dim myIsSaveOk = DoSaveToDatabase(myAcCusInvoiceM, myAcCusInvoiceD, mySaveToDBError, headerDT)
                                ' A failed save also ends the whole run through the outer Catch;
                                ' invoices saved earlier from the same file remain in the
                                ' database.
                                If Not myIsSaveOk Then
                                    Throw New Exception(mySaveToDBError)
                                End If

                                lblProgress.Text = String.Format("Posting document: {0}...", myInvoiceNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()
                                Dim myPostError As String = String.Empty
                                ' Posting runs only after the save has committed, and on its own
                                ' connection, so a posting failure leaves the saved invoice in
                                ' place.
                                Dim myIsPostOk = DoPostingTransaction(myAcCusInvoiceM, myPostError)

                                ' A posting error ends the run the same way as a save error. If
                                ' IsExists_AcCusInvoiceMID reports that saved invoice on a later
                                ' run, it is skipped there and this task does not post it.
                                If Not myIsPostOk Then
                                    Throw New Exception(myPostError)
                                End If

                            Next
                        End If
                    Else
                        DoAddLog(String.Format("Record skipped due to Document already exists: {0}", myInvoiceNo))
                        Application.DoEvents()
                    End If
                Next

                ' One failed invoice sends the whole file to Error, although the invoices before
                ' and after it that passed were saved and posted. The flag is cleared after the
                ' move so the next file is judged on its own.
                If isMoveToError Then
                    If Not Directory.Exists(destErrorPath) Then
                        Directory.CreateDirectory(destErrorPath)
                    End If
                    Try
                        File.Copy(sourceFile, Path.Combine(destErrorPath, Path.GetFileName(sourceFile)), True)
                        File.Delete(sourceFile)
                    Catch ex As Exception
                        Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", destErrorPath, ex.Message))
                    End Try
                    isMoveToError = False
                Else
                    ' Files with no failed invoice go to Processed, including files whose invoices
                    ' all already existed.
                    If Not Directory.Exists(destProcessedPath) Then
                        Directory.CreateDirectory(destProcessedPath)
                    End If
                    Try
                        File.Copy(sourceFile, Path.Combine(destProcessedPath, Path.GetFileName(sourceFile)), True)
                        ' A file with a skipped conflicting invoice is copied to Processed but
                        ' kept in the import folder, so the next run reads it again; invoices that
                        ' IsExists_AcCusInvoiceMID then finds are skipped and the conflicting one
                        ' is checked once more.
                        If Not isFileHasCancel Then
                            File.Delete(sourceFile)
                        End If

                    Catch ex As Exception
                        ' A failed copy or delete marks the run Failed; the source may then stay
                        ' in the import folder and be picked up again on the next run.
                        Me.DoAddLog(ex.Message)
                        Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", destProcessedPath, ex.Message))
                        Me.SyncStatus = SyncStatusEnum.Failed
                        isHasCancel = True
                        Application.DoEvents()
                    End Try
                End If

            Next

            ' The run ends as Success only when no file had missing columns, no invoice failed its
            ' checks or was skipped for conflicting header values, and every move to Processed
            ' succeeded. Invoices skipped because they already exist do not count against it.
            If Not isHasCancel Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                Me.SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                Me.SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If


        Catch ex As Exception
            ' Any exception not handled inside the loop lands here: the remaining files are not
            ' processed, the file being worked on stays in the import folder, and only the
            ' exception message goes to SyncErrorLog.
            lblProgress.Text = "Process completed with errors."
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Turns one invoice's header row and line rows into an AcCusInvoiceM and its list of
    ''' AcCusInvoiceD, checking each line's arithmetic against the sheet. A failed check sets
    ''' isHasError and ErrorMsg and jumps to StopCalculate, skipping the assignment from FResult, so
    ''' the function returns False without touching paramError or the ByRef invoice objects. On
    ''' success the built objects go back through paramAcCusInvoiceM and paramAcCusInvoiceD and the
    ''' function returns True.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusInvoiceM As DataTable, ByVal paramCusInvoiceD As DataTable, ByRef paramAcCusInvoiceM As AcCusInvoiceM, ByRef paramAcCusInvoiceD As List(Of AcCusInvoiceD), ByVal paramCompanySetting As SmartCompanySystemSetting, ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        Dim Result As Boolean = False
        Dim FResult As Boolean = False
        Dim myCompanySetting As SmartCompanySystemSetting
        myCompanySetting = paramCompanySetting
        Try
            ' One audit user and one timestamp are shared by the header and all of its lines, so
            ' CreateDate and EditDate match across the whole invoice.
            Dim myUserID As String = "SMART"
            Dim myDateTime As DateTime = Now

            ' The caller passes a table with exactly one row, so this loop builds a single
            ' invoice; with more rows only the last invoice built would reach the ByRef outputs.
            For Each dr As DataRow In paramCusInvoiceM.Rows

                Dim myAcCompanyID As String = AcCompanyID
                Dim myAcCusInvoiceMID As String = dr("AcCusInvoiceMID").ToString()
                ' The cell text must be exactly a two-digit day, a two-digit month and a
                ' four-digit year separated by slashes, day first. Anything else, including a
                ' trailing time part or a single-digit day, makes ParseExact throw
                ' FormatException.
                Dim myDocumentDate As Date = Date.ParseExact(dr("DocumentDate").ToString(), "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                ' The location comes from company settings, not from the sheet, so every imported
                ' invoice lands in the company's configured location.
                Dim myAcLocationID As String = myCompanySetting.AcLocationID
                Dim myAcCustomerID As String = "CASH"
                Dim myAcSalesmanID As String = "NA"
                Dim myAcTermID As String = dr("Terms").ToString()
                Dim myRefDocumentNo As String = dr("CustomerRef").ToString()
                Dim myDocumentRemark As String = dr("DO.NO").ToString()
                Dim myAcCurrencyID As String = dr("Currency").ToString()
                ' An empty ExchangeRate cell also fails the document, because Convert.ToDecimal
                ' rejects both empty text and DBNull.
                Dim myCurrencyRate As Decimal = Convert.ToDecimal(dr("ExchangeRate"))
                Dim myDocumentYourReference As String = dr("SalesOrder").ToString()
                ' Converting to Decimal and back means only numeric cells are accepted here; the
                ' remark stores the current-culture text of that number rather than the cell's raw
                ' text.
                Dim myExtraRemark1 As String = CStr(Convert.ToDecimal(dr("ItemTotalPrice(MYR)")))

                Dim myAcCusInvoiceM = New AcCusInvoiceM
                Dim myAcCusInvoiceD = New List(Of AcCusInvoiceD)

                Dim myEInvoiceApi As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' AcCustomer is built for CASH on the shared connection. Its ship-to and buyer
                ' e-invoice properties feed the header below, and DoSaveToDatabase later replaces
                ' most of the buyer fields with values from the sheet.
                Dim myAcCustomerBuyer As New AcCustomer(myAcCustomerID, Me.myConnection)

                ' The header starts with zero totals; the With block after the line loop fills
                ' them from the line sums once every line has passed.
                With myAcCusInvoiceM
                    .AcCusInvoiceMID = myAcCusInvoiceMID
                    .AcCustomerID = myAcCustomerID
                    .AcLocationID = myAcLocationID
                    .DocumentDate = myDocumentDate
                    .AcTermID = myAcTermID
                    .AcSalesmanID = myAcSalesmanID
                    .DocumentItemGrossTotal = 0
                    .DocumentItemDiscountTotal = 0
                    .DocumentItemTotalPrice = 0
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0
                    .DocumentNetAmount = 0
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = 0
                    .AcCurrencyID = myAcCurrencyID
                    .CurrencyRate = myCurrencyRate
                    .DocumentLocalItemTotalPrice = 0
                    .DocumentLocalDiscountAmount = 0
                    .DocumentLocalNetAmount = 0
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = 0
                    .RefDocumentNo = myRefDocumentNo
                    .DocumentRemark = myDocumentRemark
                    .ExtraRemark1 = myExtraRemark1
                    .ExtraRemark2 = String.Empty
                    .ExtraRemark3 = String.Empty
                    .ExtraRemark4 = String.Empty
                    .DocumentNote = String.Empty
                    .IsCancel = "N"
                    .DocumentYourReference = myDocumentYourReference
                    .ShipToRemark = String.Empty
                    .ShipToShipVia = String.Empty
                    .ShipToAddress1 = myAcCustomerBuyer.ShipToAddress1
                    .ShipToAddress2 = myAcCustomerBuyer.ShipToAddress2
                    .ShipToAddress3 = myAcCustomerBuyer.ShipToAddress3
                    .ShipToAddress4 = myAcCustomerBuyer.ShipToAddress4
                    .ShipToPhone1 = myAcCustomerBuyer.ShipToPhone1
                    .ShipToPhone2 = myAcCustomerBuyer.ShipToPhone2
                    .ShipToFax = myAcCustomerBuyer.ShipToFax
                    .ShipToContact1 = myAcCustomerBuyer.ShipToContact1
                    .ShipToContact2 = myAcCustomerBuyer.ShipToContact2
                    .ShipToAttention = myAcCustomerBuyer.ShipToAttention
                    .CreateBy = myUserID
                    .CreateDate = myDateTime
                    .EditBy = myUserID
                    .EditDate = myDateTime
                    .Stamp = 0
                    .AcCountryID = String.Empty
                    .AcCompanyID = myAcCompanyID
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
                    ' Ledger accounts, department and job come from company settings for every
                    ' imported invoice, not from the sheet.
                    .AccountNoTrade = myCompanySetting.AccountNoTradeDebtorControl
                    .AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    .AcAccountJobID = myCompanySetting.AcAccountJobID
                    .AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                    .AccountNoTax = myCompanySetting.AccountNoSalesTax
                    .IsDepositTransaction = "N"
                    .AcCusSalesOrderMID = String.Empty
                    .IsRoundCent = "N"

                    .ExportDeclarationNumber = String.Empty
                    .SubCompanyIsImport = "N"
                    .SubCompanyActionBy = String.Empty
                    .SubCompanyActionDate = Nothing

                    .IsEnableSVT = "N"
                    .IsEnableSLT = "N"

                    .SSTExemptionCertNumber = String.Empty

                    .AcShippingMethodID = String.Empty

                    ' The e-invoice flag follows the document date, not the run date, so two
                    ' invoices imported in the same run can differ if their dates fall on either
                    ' side of the company's effective date.
                    If myCompanySetting.IsEInvoiceMYSEffective(myDocumentDate) Then
                        .IsEnableEInvoiceMYS = "Y"
                    Else
                        .IsEnableEInvoiceMYS = "N"
                    End If

                    ' Fixed literals: flow Open, statuses empty, consolidation off and every
                    ' eligibility and schedule date unset. None of these come from the sheet.
                    .AcEInvoiceDocumentFlowID = "Open"
                    .AcEInvoiceDocumentStatusID = String.Empty
                    .AcEInvoiceDocumentOverallStatusID = String.Empty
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
                    .IsConsolidatedEInvoice = "N"
                    .EInvoiceDocumentNumber_Consolidated = Nothing
                    ' Supplier identity is taken from the company's own registration details in
                    ' the settings loaded once per run.
                    .EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                    .EInvoiceRegName_Buyer = myAcCustomerBuyer.EInvoiceRegName
                    .EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                    .EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                    .EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                    .EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                    .EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                    .EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                    .EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                    .EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY

                    ' Empty SST and tourism tax numbers are stored as NA instead of being left
                    ' empty, here for the supplier and below for the buyer's SST number.
                    If String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Supplier = "NA"
                    Else
                        .EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                    End If

                    If String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                        .EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                    Else
                        .EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                    End If
                    .EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                    .AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                    .EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                    .EInvoiceRegTIN_Buyer = myAcCustomerBuyer.EInvoiceRegTIN
                    .EInvoiceRegNumber_Buyer = myAcCustomerBuyer.EInvoiceRegNumber
                    .EInvoiceBuyerIsMalaysian = myAcCustomerBuyer.EInvoiceIsMalaysian
                    .EInvoiceBuyerRegType = myAcCustomerBuyer.EInvoiceRegType
                    .EInvoiceBuyerRegNumber_NRIC = myAcCustomerBuyer.EInvoiceRegNumber_NRIC
                    .EInvoiceBuyerRegNumber_PASSPORT = myAcCustomerBuyer.EInvoiceRegNumber_PASSPORT
                    .EInvoiceBuyerRegNumber_BRN = myAcCustomerBuyer.EInvoiceRegNumber_BRN
                    .EInvoiceBuyerRegNumber_ARMY = myAcCustomerBuyer.EInvoiceRegNumber_ARMY

                    If String.IsNullOrEmpty(myAcCustomerBuyer.EInvoiceRegSSTNumber) Then
                        .EInvoiceRegSSTNumber_Buyer = "NA"
                    Else
                        .EInvoiceRegSSTNumber_Buyer = myAcCustomerBuyer.EInvoiceRegSSTNumber
                    End If

                    .EInvoiceRegEmail_Buyer = myAcCustomerBuyer.EInvoiceRegEmail
                    .EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID

                    .EInvoiceAddressLine0_Buyer = myAcCustomerBuyer.EInvoiceAddressLine0
                    .EInvoiceAddressLine1_Buyer = myAcCustomerBuyer.EInvoiceAddressLine1
                    .EInvoiceAddressLine2_Buyer = myAcCustomerBuyer.EInvoiceAddressLine2
                    .EInvoiceAddressPostalZone_Buyer = myAcCustomerBuyer.EInvoiceAddressPostalZone
                    .EInvoiceAddressCityName_Buyer = myAcCustomerBuyer.EInvoiceAddressCityName
                    .AcEInvoiceAddressStateID_Buyer = myAcCustomerBuyer.AcEInvoiceAddressStateID
                    .AcEInvoiceAddressCountryID_Buyer = myAcCustomerBuyer.AcEInvoiceAddressCountryID


                    .EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                    .EInvoiceRegContactNumber_Buyer = myAcCustomerBuyer.EInvoiceRegContactNumber
                    ' The only value this method reads from the e-invoice API client.
                    .EInvoiceVersion = myEInvoiceApi.EInvoiceVersion
                    ' The document type is the fixed code 01, and the e-invoice document number on
                    ' the next line is the invoice number itself.
                    .AcEInvoiceDocumentTypeID = "01"
                    .EInvoiceDocumentNumber = .AcCusInvoiceMID
                    .EInvoiceValidationUUID_Original = String.Empty
                    .EInvoiceCancelReason = String.Empty
                    .EInvoiceDate = myDocumentDate
                    ' Takes the calendar date from the document and the time of day from the clock
                    ' while the invoice is built, so an invoice dated for an earlier day still
                    ' carries the current time on that day.
                    .EInvoiceDateTime = New DateTime(myDocumentDate.Year, myDocumentDate.Month, myDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                    .EInvoiceIssuerDigitalSignature = String.Empty

                    ' E-invoice currency and rate mirror the document's currency and exchange
                    ' rate.
                    .AcEInvoiceCurrencyID = myAcCurrencyID
                    .EInvoiceCurrencyRate = myCurrencyRate

                    .AcEInvoiceBillingFrequencyID = String.Empty
                    .EInvoiceBillingPeriodStartDate = Nothing
                    .EInvoiceBillingPeriodEndDate = Nothing


                    ' The document-level tax type is the fixed code 06 and the per-type tax totals
                    ' start at zero; the summary block after the lines sets them to zero again
                    ' rather than summing them.
                    .AcEInvoiceItemTaxTypeID_Document = "06"
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    .EInvoiceDocumentTaxExemptionDetails = Nothing
                    .EInvoiceDocumentAmountExemptedFromTax = 0


                    ' Placeholders; the summary block after the line loop computes these e-invoice
                    ' totals from the lines.
                    .EInvoiceTotalExcludingTax = 0
                    .EInvoiceTotalIncludingTax = 0
                    .EInvoiceTotalNetAmount = 0
                    .EInvoiceTotalDiscountValue = 0
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceTotalTaxAmount = 0
                    .EInvoiceTotalPayableAmount = 0
                    .EInvoiceRoundingAmount = 0


                    .AcEInvoicePaymentModeID = String.Empty
                    .EInvoiceSupplierBankAccountNumber = String.Empty
                    .EInvoicePaymentTerms = String.Empty


                    .EInvoicePrePaymentAmount = 0
                    .EInvoicePrePaymentDate = Nothing
                    .EInvoicePrePaymentDateTime = Nothing
                    .EInvoicePrePaymentReferenceNumber = Nothing

                    .EInvoiceBillReferenceNumber = Nothing

                    ' The shipping recipient is marked not applicable, with billing the same as
                    ' shipping; the recipient fields stay blank apart from the IsMalaysian and
                    ' RegType literals.
                    .EInvoiceIsShippingRecipientApplicable = "N"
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
                    .EInvoiceShippingRecipientIsMalaysian = "Y"
                    .EInvoiceShippingRecipientRegType = "BRN"

                    .EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                    .EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                    .EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                    .EInvoiceShippingRecipientRegNumber_ARMY = String.Empty

                    .EInvoiceCustomsFormReferenceNumber = String.Empty
                    .EInvoiceIncoterms = String.Empty
                    .EInvoiceFreeTradeAgreement = String.Empty
                    .EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                    .EInvoiceCustomsFormNo2ReferenceNumber = String.Empty

                    .EInvoiceAdditionalDiscountAmount = 0
                    .EInvoiceAdditionalFeeAmount = 0
                    .EInvoiceOtherChargesIsEnabled = "N"
                    .EInvoiceOtherChargesAmount = 0
                    .EInvoiceOtherChargesReason = String.Empty

                    ' Submission, validation, lookup and cancellation fields all start blank or
                    ' unset; the import never fills any of them.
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

                    ' Process bookkeeping, self-service link and match fields also start blank.
                    .EInvoiceProcessStamp = 0
                    .EInvoiceProcessName = String.Empty
                    .EInvoiceProcessBy = String.Empty
                    .EInvoiceProcessStartDate = Nothing
                    .EInvoiceProcessEndDate = Nothing
                    .EInvoiceProcessLog = String.Empty

                    .EInvoiceSEPSelfServiceUrl = String.Empty

                    .EInvoiceMatchType = String.Empty
                    .EInvoiceMatchDocumentNo = String.Empty
                    .EInvoiceMatchReferenceNumber = String.Empty

                End With

                ' i numbers the lines from 1 in sheet order and is used for both ItemNo and
                ' ItemDisplaySeq.
                Dim i As Integer = 0
                For Each bodyRow As DataRow In paramCusInvoiceD.Rows
                    i = i + 1
                    Dim myAcStockID As String = String.Empty
                    Dim myAcStockUOMID As String = String.Empty

                    ' ItemRemark1 is the line's only descriptive text and also feeds the e-invoice
                    ' description below.
                    Dim myItemRemark1 As String = bodyRow("ItemRemark1").ToString()

                    Dim myItemQuantity As Decimal = 0
                    Dim myItemUnitPrice As Decimal = 0
                    Dim myItemDiscountText As String = String.Empty
                    Dim myItemDiscountAmount As Decimal = 0
                    Dim myItemDiscountType As String = "N"
                    Dim myAcEInvoiceItemClassificationID As String = bodyRow("AcEInvoiceItemClassificationID").ToString()
                    ' PadLeft makes a one-digit code comparable with the two-digit codes checked
                    ' below: a cell holding 6 becomes 06 and 1 becomes 01, while values of two or
                    ' more characters are left as they are.
                    Dim myAcEInvoiceItemTaxTypeID As String = bodyRow("AcEInvoiceItemTaxTypeID").ToString().PadLeft(2, "0"c)
                    Dim myItemTaxPercent As Decimal = 0

                    Dim myAcTaxID As String
                    ' The raw TaxType cell; it is trimmed only once the AcTax lookup finds it.
                    myAcTaxID = bodyRow("TaxType").ToString()

                    Dim isHasTax As Integer = 0
                    Dim myItemTaxAmount As Decimal = 0

                    ' An empty TaxType means no tax code on the line, which is accepted only
                    ' together with AcEInvoiceItemTaxTypeID 06; a filled TaxType must exist in
                    ' AcTax.
                    If bodyRow.Table.Columns.IndexOf("TaxType") >= 0 Then

                        If bodyRow("TaxType").ToString() <> String.Empty Then

                            Dim myGetTaxTable As New DataTable
                            ' The query returns the tax rate and maps AcTax.TaxType SLT to 01, SVT
                            ' to 02 and anything else to UNKNOWN, so the result can be compared
                            ' directly with the sheet's padded code. SymeTra binds the TaxType
                            ' cell as the AcTaxID parameter.
                            Dim sqlCmdTax = New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            sqlCmdTax.SetParameter("AcTaxID", bodyRow("TaxType").ToString(), True)

                            Dim myGetTaxSQL As String = sqlCmdTax.GenerateScript(False)
                            ' Fill opens the shared connection when it is closed and closes it
                            ' again afterwards, so no explicit Open is needed here.
                            Using sqlAdapter As New SqlDataAdapter(myGetTaxSQL, myConnection)
                                sqlAdapter.Fill(myGetTaxTable)
                                Application.DoEvents()
                            End Using

                            ' A tax code with no AcTax row fails the whole document, not just this
                            ' line.
                            If myGetTaxTable.Rows.Count = 0 Then
                                Me.isHasError = True
                                Me.ErrorMsg = "Tax Type not found in DB, Import failed."
                                GoTo StopCalculate
                            Else
                                ' The trimmed code is what the line stores as AcTaxID.
                                myAcTaxID = bodyRow("TaxType").ToString().Trim()
                                ' The rate comes from AcTax, not from the sheet, and drives both
                                ' the tax check and the WithGST amounts below.
                                myItemTaxPercent = CDec(myGetTaxTable.Rows(0)("TaxPercent"))

                                ' Only SLT and SVT rows are cross-checked: an AcTax type of SVT
                                ' (02) with a sheet code of 01 fails the document, while an
                                ' UNKNOWN mapping passes whatever code the sheet holds.
                                If (myGetTaxTable.Rows(0)("TaxType") = "01" Or myGetTaxTable.Rows(0)("TaxType") = "02") AndAlso myGetTaxTable.Rows(0)("TaxType") <> myAcEInvoiceItemTaxTypeID Then
                                    Me.isHasError = True
                                    Me.ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                    GoTo StopCalculate
                                End If
                            End If
                        Else
                            ' Without a tax code the sheet must say 06; a cell of 6 also passes
                            ' because of the padding above.
                            If myAcEInvoiceItemTaxTypeID <> "06" Then
                                Me.isHasError = True
                                Me.ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                GoTo StopCalculate
                            End If
                        End If
                    End If

                    ' Quantity, unit price and discount default to zero when the cell is empty; a
                    ' non-numeric value throws into the Catch at the end of the method.
                    If Not String.IsNullOrEmpty(bodyRow("ItemQuantity").ToString()) Then
                        myItemQuantity = Convert.ToDecimal(bodyRow("ItemQuantity"))
                    End If
                    If Not String.IsNullOrEmpty(bodyRow("ItemUnitPrice").ToString()) Then
                        myItemUnitPrice = Convert.ToDecimal(bodyRow("ItemUnitPrice"))
                    End If
                    If Not String.IsNullOrEmpty(bodyRow("ItemDiscountAmount").ToString()) Then
                        myItemDiscountAmount = Convert.ToDecimal(bodyRow("ItemDiscountAmount"))
                    End If

                    If isHasTax = 0 Then
                        myItemDiscountType = "N"

                    Else
                        myItemDiscountType = "Y"

                    End If

                    If Not String.IsNullOrEmpty(bodyRow("ItemTaxAmount").ToString()) Then
                        myItemTaxAmount = Convert.ToDecimal(bodyRow("ItemTaxAmount"))
                    End If
                    Dim GrossTotal As Decimal = 0
                    ' An empty ItemGrossTotal counts as 0, so any line with a nonzero price and
                    ' quantity then fails the gross check below.
                    If Not String.IsNullOrEmpty(bodyRow("ItemGrossTotal").ToString()) Then
                        GrossTotal = Convert.ToDecimal(bodyRow("ItemGrossTotal"))
                    End If
                    ' Gross check: price times quantity rounded to cents must lie within one cent
                    ' of ItemGrossTotal. Math.Round rounds half to even here, so 3.335 times 3 =
                    ' 10.005 rounds to 10.00, and a sheet value of 10.01 still passes because a
                    ' difference of exactly 0.01 is not greater than 0.01.
                    If Math.Abs((Math.Round((myItemUnitPrice * myItemQuantity), 2) - GrossTotal)) > 0.01D Then
                        Me.isHasError = True
                        Me.ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                        GoTo StopCalculate
                    End If

                    Dim TotalPrice As Decimal = 0
                    ' An empty ItemTotalPrice counts as 0 and then fails the total check for any
                    ' line with a nonzero amount.
                    If Not String.IsNullOrEmpty(bodyRow("ItemTotalPrice").ToString()) Then
                        TotalPrice = Convert.ToDecimal(bodyRow("ItemTotalPrice"))
                    End If

                    ' Total check: gross minus discount plus the sheet's tax amount, rounded to
                    ' cents, must lie within one cent of ItemTotalPrice. Example used below: price
                    ' 10, quantity 2, discount 2 and tax 1.08 give 19.08.
                    If Math.Abs(Math.Round((((myItemUnitPrice * myItemQuantity) - myItemDiscountAmount) + myItemTaxAmount), 2) - TotalPrice) > 0.01D Then
                        Me.isHasError = True
                        Me.ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        GoTo StopCalculate
                    End If

                    ' Tax check: the AcTax rate applied to gross minus discount must match the
                    ' sheet's tax amount within one cent. Continuing the example at rate 6: (20 -
                    ' 2) * 6 / 100 = 1.08. With no TaxType the rate is 0, so any tax amount more
                    ' than 0.01 away from zero fails.
                    If Math.Abs(Math.Round((((myItemUnitPrice * myItemQuantity) - myItemDiscountAmount) * myItemTaxPercent / 100), 2) - myItemTaxAmount) > 0.01D Then
                        Me.isHasError = True
                        Me.ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                        GoTo StopCalculate
                    End If

                    ' The line's amounts are recomputed from price, quantity and discount rather
                    ' than copied from the sheet's gross and total columns; the checks above only
                    ' compare them with those columns.
                    Dim myAcCusInvoiceDItem As New AcCusInvoiceD
                    With myAcCusInvoiceDItem
                        ' Each line gets a fresh GUID string as its key.
                        .AcCusInvoiceDID = Guid.NewGuid.ToString
                        .AcCusInvoiceMID = myAcCusInvoiceM.AcCusInvoiceMID
                        .ItemNo = i
                        .ItemDisplaySeq = i
                        .AcCompanyID = myAcCompanyID

                        .AcStockID = myAcStockID
                        .AcStockUOMID = myAcStockUOMID

                        .ItemUnitPrice = myItemUnitPrice
                        .ItemQuantity = myItemQuantity
                        ' The unrounded product is stored; for 3.335 times 3 this is 10.005 even
                        ' though the sheet said 10.01.
                        .ItemGrossTotal = myItemUnitPrice * myItemQuantity

                        .ItemDiscountType = CStr(myItemDiscountAmount).ToString
                        .ItemDiscountAmount = myItemDiscountAmount

                        ' Pre-tax line total: 20 - 2 = 18 in the running example.
                        .ItemTotalPrice = .ItemGrossTotal - .ItemDiscountAmount

                        ' Local amounts convert with the document's exchange rate; at rate 4.5 a
                        ' line total of 18 becomes 81.
                        .ItemCurrencyRate = myCurrencyRate
                        .ItemLocalGrossTotal = .ItemGrossTotal * .ItemCurrencyRate
                        .ItemLocalDiscountAmount = .ItemDiscountAmount * .ItemCurrencyRate
                        .ItemLocalTotalPrice = .ItemTotalPrice * .ItemCurrencyRate

                        .ItemRemark1 = myItemRemark1
                        .ItemRemark2 = String.Empty
                        .MatchIsActive = "N"
                        .MatchType = String.Empty
                        .MatchDocumentNo = String.Empty
                        .MatchItemNo = 0
                        .CreateBy = myUserID
                        .CreateDate = myDateTime
                        .EditBy = myUserID
                        .EditDate = myDateTime
                        .Stamp = 0
                        .AcTaxID = myAcTaxID
                        .ItemIsGSTInclusive = myItemDiscountType
                        .ItemIsCapitalGoods = "N"
                        .ItemGSTPercent = myItemTaxPercent

                        ' WithGST values add the AcTax rate to each amount: price 10 at rate 6
                        ' gives 10.6, gross 20 gives 21.2 and discount 2 gives 2.12. The
                        ' WithoutGST values are the plain amounts.
                        .ItemUnitPriceInput = .ItemUnitPrice
                        .ItemUnitPriceWithGST = .ItemUnitPrice + (.ItemUnitPrice * myItemTaxPercent / 100)
                        .ItemUnitPriceWithoutGST = .ItemUnitPrice

                        .ItemGrossTotalWithGST = .ItemGrossTotal + (.ItemGrossTotal * myItemTaxPercent / 100)
                        .ItemGrossTotalWithoutGST = .ItemGrossTotal

                        .ItemDiscountAmountWithGST = .ItemDiscountAmount + (.ItemDiscountAmount * myItemTaxPercent / 100)
                        .ItemDiscountAmountWithoutGST = .ItemDiscountAmount

                        ' Repeats the total check on the stored pre-tax total, this time rounding
                        ' half away from zero; a line must pass both versions. For 18 + 1.08 the
                        ' sum 19.08 equals the sheet total.
                        If Math.Abs(Math.Round(.ItemTotalPrice + myItemTaxAmount, 2, MidpointRounding.AwayFromZero) - TotalPrice) > 0.01D Then
                            Me.isHasError = True
                            Me.ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                            GoTo StopCalculate
                        End If

                        ' Tax is added as the sheet's amount, not recomputed from the rate, so the
                        ' with-tax total is 18 + 1.08 = 19.08.
                        .ItemTotalPriceWithGST = .ItemTotalPrice + myItemTaxAmount
                        .ItemTotalPriceWithoutGST = .ItemTotalPrice

                        .ItemGSTAmount = myItemTaxAmount
                        ' Local tax at rate 4.5: 1.08 * 4.5 = 4.86.
                        .ItemLocalGSTAmount = myItemTaxAmount * .ItemCurrencyRate

                        .ItemLocalGrossTotalWithGST = .ItemGrossTotalWithGST * .ItemCurrencyRate
                        .ItemLocalGrossTotalWithoutGST = .ItemGrossTotalWithoutGST * .ItemCurrencyRate
                        .ItemLocalDiscountAmountWithGST = .ItemDiscountAmountWithGST * .ItemCurrencyRate
                        .ItemLocalDiscountAmountWithoutGST = .ItemDiscountAmountWithoutGST * .ItemCurrencyRate
                        .ItemLocalTotalPriceWithGST = .ItemTotalPriceWithGST * .ItemCurrencyRate
                        .ItemLocalTotalPriceWithoutGST = .ItemTotalPriceWithoutGST * .ItemCurrencyRate

                        ' Sales and tax ledger accounts come from company settings for every line.
                        .AccountNoItem = myCompanySetting.AccountNoSales
                        .AccountNoGST = myCompanySetting.AccountNoGSTOutputControl

                        .AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                        .AcAccountJobID = myCompanySetting.AcAccountJobID

                        .AcDocumentChannelID = Nothing
                        .AcDocumentChannelStoreID = Nothing
                        .AcDocumentChannelOrderID = Nothing
                        .AcDocumentChannelOrderItemID = Nothing

                        .AcSalesmanID = String.Empty
                        .AcSalesmanID02 = String.Empty
                        .SalesmanCommissionAmount = 0
                        .SalesmanCommissionAmount02 = 0

                        .AcTariffID = String.Empty
                        .AcDocumentMarketplaceOrderID = String.Empty
                        .AcDocumentMarketplaceChannelName = String.Empty
                        .StockBarcode = String.Empty
                        .ItemRemark3 = String.Empty
                        .AcEInvoiceItemClassificationID = myAcEInvoiceItemClassificationID
                        ' The e-invoice description is capped at the first 300 characters of
                        ' ItemRemark1; the full text stays in ItemRemark1.
                        If .ItemRemark1.Length <= 300 Then
                            .EInvoiceItemDescription = .ItemRemark1
                        Else
                            .EInvoiceItemDescription = .ItemRemark1.Substring(0, 300)
                        End If
                        .EInvoiceItemUnitPrice = .ItemUnitPriceWithoutGST

                        .AcEInvoiceItemTaxTypeID = myAcEInvoiceItemTaxTypeID
                        .EInvoiceItemTaxRate = .ItemGSTPercent
                        .EInvoiceItemTaxAmount = .ItemGSTAmount

                        .EInvoiceItemTaxExemptionDetails = String.Empty
                        .EInvoiceItemAmountExemptedFromTax = 0


                        ' The e-invoice subtotal is the gross before discount and the total
                        ' excluding tax is after discount: 20 and 18 in the example.
                        .EInvoiceItemSubTotal = .ItemGrossTotalWithoutGST
                        .EInvoiceItemTotalExcludingTax = .ItemTotalPriceWithoutGST

                        .EInvoiceItemQuantity = .ItemQuantity
                        ' The measurement is capped at 5 characters; with the empty unit of
                        ' measure set above it is empty.
                        If .AcStockUOMID.Length <= 5 Then
                            .EInvoiceItemMeasurement = .AcStockUOMID
                        Else
                            .EInvoiceItemMeasurement = .AcStockUOMID.Substring(0, 5)
                        End If

                        .EInvoiceItemDiscountRate = 0
                        .EInvoiceItemDiscountAmount = .ItemDiscountAmount

                        .EInvoiceItemFeeChargeRate = 0
                        .EInvoiceItemFeeChargeAmount = 0
                        .EInvoiceItemProductTariffCode = String.Empty
                        .AcEInvoiceItemOriginCountryID = String.Empty

                        .AcINCardPointExemptID = String.Empty


                    End With
                    myAcCusInvoiceD.Add(myAcCusInvoiceDItem)
                Next

                ' Header totals are sums over the built lines, so they match the stored lines
                ' exactly. With the single example line: gross 20, discount 2, pre-tax total 18.
                With myAcCusInvoiceM
                    .DocumentItemGrossTotal = myAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotal)
                    .DocumentItemDiscountTotal = myAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmount)
                    .DocumentItemTotalPrice = myAcCusInvoiceD.Sum(Function(x) x.ItemTotalPrice)
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0

                    ' Net and final amounts include tax and carry no cent rounding: 19.08 in the
                    ' example. The local versions sum the lines' local values in the same way.
                    .DocumentNetAmount = myAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentCentBalance = 0
                    .DocumentFinalAmount = .DocumentNetAmount
                    .DocumentLocalItemTotalPrice = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalTotalPrice)
                    .DocumentLocalDiscountAmount = 0
                    .DocumentLocalNetAmount = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                    .DocumentLocalCentBalance = 0
                    .DocumentLocalFinalAmount = .DocumentLocalNetAmount

                    .DocumentItemGrossTotalWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithGST)
                    .DocumentItemGrossTotalWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                    .DocumentItemDiscountAmountWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    .DocumentItemDiscountAmountWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                    .DocumentItemTotalPriceWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentItemTotalPriceWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                    .DocumentItemGSTAmount = myAcCusInvoiceD.Sum(Function(x) x.ItemGSTAmount)
                    .DocumentItemLocalGSTAmount = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalGSTAmount)
                    .DocumentLocalItemGrossTotal = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotal)
                    .DocumentLocalItemGrossTotalWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    .DocumentLocalItemGrossTotalWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                    .DocumentLocalItemDiscountTotalWithGST = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    .DocumentLocalItemDiscountTotalWithoutGST = myAcCusInvoiceD.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                    ' Per-tax-type summaries stay at zero; tax is carried on the lines.
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0

                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0

                    ' E-invoice totals: the discount is the sum of line discounts, net and
                    ' excluding-tax are the pre-tax line total less a document discount of 0,
                    ' including-tax adds the line tax, and payable equals the final amount. In the
                    ' example: 2, 18, 18, 19.08 and 19.08.
                    .EInvoiceTotalDiscountValue = .DocumentItemDiscountAmountWithoutGST
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceRoundingAmount = 0
                    .EInvoiceTotalTaxAmount = .DocumentItemGSTAmount
                    .EInvoiceTotalNetAmount = .DocumentItemTotalPriceWithoutGST
                    .EInvoiceTotalExcludingTax = .DocumentItemTotalPriceWithoutGST - .DocumentDiscountAmount
                    .EInvoiceTotalIncludingTax = .EInvoiceTotalExcludingTax + .DocumentItemGSTAmount
                    .EInvoiceTotalPayableAmount = .DocumentFinalAmount

                End With

                ' The outputs are assigned only here, after every line has passed; a GoTo out of
                ' the line loop leaves the caller's objects as they were.
                paramAcCusInvoiceM = myAcCusInvoiceM
                paramAcCusInvoiceD = myAcCusInvoiceD
            Next

            ' Reached only when no check jumped out; FResult then flows into Result just before
            ' the label.
            FResult = True

        Catch ex As Exception
            ' A date or amount that does not convert fails the document like a failed check, so
            ' the caller sends the file to Error. Any other exception stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                Me.isHasError = True
                Me.ErrorMsg = ex.Message
            End If
            ' paramError receives the message in every caught case; the caller uses it only when
            ' isHasError was not set.
            paramError = ex.Message
            FResult = False
        End Try
        Result = FResult
' GoTo targets land here, past the assignment from FResult, so Result keeps its initial False.
StopCalculate:
        Return Result

    End Function

    ''' <summary>
    ''' Inserts one AcCusInvoiceM row and its AcCusInvoiceD rows inside a single transaction on a
    ''' new connection. It fills empty tables to learn each table's columns, copies every property
    ''' into new rows, and lets SqlCommandBuilder produce the INSERT commands that Update runs.
    ''' Returns False with the exception message in paramError on any failure; on success paramError
    ''' is left as passed in.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusInvoiceM As AcCusInvoiceM, ByRef paramMyAcCusInvoiceD As List(Of AcCusInvoiceD), ByRef paramError As String, ByRef paramAcCusInvoiceMFromExcel As DataTable) As Boolean
        Dim Result As Boolean = False
        Dim FResult As Boolean = False

        Try

            ' WHERE 1 = 2 matches no rows, so Fill yields tables with the database's columns but
            ' no data, and the command builders derive their INSERT commands from these selects.
            Dim strSQLAcCusInvoiceMTable As String = "SELECT * FROM AcCusInvoiceM WHERE 1 = 2"
            Dim strSQLAcCusInvoiceDTable As String = "SELECT * FROM AcCusInvoiceD WHERE 1 = 2"
            Using cn = New Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                Dim daAcCusInvoiceM = New SqlClient.SqlDataAdapter(strSQLAcCusInvoiceMTable, cn)
                Dim cbAcCusInvoiceM = New SqlClient.SqlCommandBuilder(daAcCusInvoiceM)

                Dim daAcCusInvoiceD = New SqlClient.SqlDataAdapter(strSQLAcCusInvoiceDTable, cn)
                Dim cbAcCusInvoiceD = New SqlClient.SqlCommandBuilder(daAcCusInvoiceD)

                Dim tblAcCusInvoiceM As New DataTable("AcCusInvoiceM")
                ' Fill runs on the still-closed connection and opens and closes it itself.
                daAcCusInvoiceM.Fill(tblAcCusInvoiceM)
                Dim tblAcCusInvoiceD As New DataTable("AcCusInvoiceD")
                daAcCusInvoiceD.Fill(tblAcCusInvoiceD)

                Dim myNewRowAcCusInvoiceM As DataRow

                ' NewRow takes its columns from the schema just loaded, so every column name used
                ' below must exist in AcCusInvoiceM.
                myNewRowAcCusInvoiceM = tblAcCusInvoiceM.NewRow
                myNewRowAcCusInvoiceM("AcCusInvoiceMID") = paramMyAcCusInvoiceM.AcCusInvoiceMID
                myNewRowAcCusInvoiceM("AcCustomerID") = paramMyAcCusInvoiceM.AcCustomerID
                myNewRowAcCusInvoiceM("AcLocationID") = paramMyAcCusInvoiceM.AcLocationID
                myNewRowAcCusInvoiceM("DocumentDate") = paramMyAcCusInvoiceM.DocumentDate
                ' An empty Terms cell is saved as term CASH; the salesman fallback NA matches what
                ' DoCalculate already set.
                myNewRowAcCusInvoiceM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcTermID), "CASH", paramMyAcCusInvoiceM.AcTermID)
                myNewRowAcCusInvoiceM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID)
                myNewRowAcCusInvoiceM("DocumentItemGrossTotal") = paramMyAcCusInvoiceM.DocumentItemGrossTotal
                myNewRowAcCusInvoiceM("DocumentItemDiscountTotal") = paramMyAcCusInvoiceM.DocumentItemDiscountTotal
                myNewRowAcCusInvoiceM("DocumentItemTotalPrice") = paramMyAcCusInvoiceM.DocumentItemTotalPrice
                myNewRowAcCusInvoiceM("DocumentDiscountType") = paramMyAcCusInvoiceM.DocumentDiscountType
                myNewRowAcCusInvoiceM("DocumentDiscountAmount") = paramMyAcCusInvoiceM.DocumentDiscountAmount
                myNewRowAcCusInvoiceM("DocumentNetAmount") = paramMyAcCusInvoiceM.DocumentNetAmount
                myNewRowAcCusInvoiceM("DocumentCentBalance") = paramMyAcCusInvoiceM.DocumentCentBalance
                myNewRowAcCusInvoiceM("DocumentFinalAmount") = paramMyAcCusInvoiceM.DocumentFinalAmount
                myNewRowAcCusInvoiceM("AcCurrencyID") = paramMyAcCusInvoiceM.AcCurrencyID
                myNewRowAcCusInvoiceM("CurrencyRate") = paramMyAcCusInvoiceM.CurrencyRate
                myNewRowAcCusInvoiceM("DocumentLocalItemTotalPrice") = paramMyAcCusInvoiceM.DocumentLocalItemTotalPrice
                myNewRowAcCusInvoiceM("DocumentLocalDiscountAmount") = paramMyAcCusInvoiceM.DocumentLocalDiscountAmount
                myNewRowAcCusInvoiceM("DocumentLocalNetAmount") = paramMyAcCusInvoiceM.DocumentLocalNetAmount
                myNewRowAcCusInvoiceM("DocumentLocalCentBalance") = paramMyAcCusInvoiceM.DocumentLocalCentBalance
                myNewRowAcCusInvoiceM("DocumentLocalFinalAmount") = paramMyAcCusInvoiceM.DocumentLocalFinalAmount
                myNewRowAcCusInvoiceM("RefDocumentNo") = paramMyAcCusInvoiceM.RefDocumentNo
                myNewRowAcCusInvoiceM("DocumentRemark") = paramMyAcCusInvoiceM.DocumentRemark
                myNewRowAcCusInvoiceM("ExtraRemark1") = paramMyAcCusInvoiceM.ExtraRemark1
                myNewRowAcCusInvoiceM("ExtraRemark2") = paramMyAcCusInvoiceM.ExtraRemark2
                myNewRowAcCusInvoiceM("ExtraRemark3") = paramMyAcCusInvoiceM.ExtraRemark3
                myNewRowAcCusInvoiceM("ExtraRemark4") = paramMyAcCusInvoiceM.ExtraRemark4
                myNewRowAcCusInvoiceM("DocumentNote") = paramMyAcCusInvoiceM.DocumentNote
                myNewRowAcCusInvoiceM("IsCancel") = paramMyAcCusInvoiceM.IsCancel
                myNewRowAcCusInvoiceM("DocumentYourReference") = paramMyAcCusInvoiceM.DocumentYourReference
                myNewRowAcCusInvoiceM("ShipToRemark") = paramMyAcCusInvoiceM.ShipToRemark
                myNewRowAcCusInvoiceM("ShipToShipVia") = paramMyAcCusInvoiceM.ShipToShipVia
                myNewRowAcCusInvoiceM("ShipToAddress1") = paramMyAcCusInvoiceM.ShipToAddress1
                myNewRowAcCusInvoiceM("ShipToAddress2") = paramMyAcCusInvoiceM.ShipToAddress2
                myNewRowAcCusInvoiceM("ShipToAddress3") = paramMyAcCusInvoiceM.ShipToAddress3
                myNewRowAcCusInvoiceM("ShipToAddress4") = paramMyAcCusInvoiceM.ShipToAddress4
                myNewRowAcCusInvoiceM("ShipToPhone1") = paramMyAcCusInvoiceM.ShipToPhone1
                myNewRowAcCusInvoiceM("ShipToPhone2") = paramMyAcCusInvoiceM.ShipToPhone2
                myNewRowAcCusInvoiceM("ShipToFax") = paramMyAcCusInvoiceM.ShipToFax
                myNewRowAcCusInvoiceM("ShipToContact1") = paramMyAcCusInvoiceM.ShipToContact1
                myNewRowAcCusInvoiceM("ShipToContact2") = paramMyAcCusInvoiceM.ShipToContact2
                myNewRowAcCusInvoiceM("ShipToAttention") = paramMyAcCusInvoiceM.ShipToAttention
                myNewRowAcCusInvoiceM("CreateBy") = paramMyAcCusInvoiceM.CreateBy
                myNewRowAcCusInvoiceM("CreateDate") = paramMyAcCusInvoiceM.CreateDate
                myNewRowAcCusInvoiceM("EditBy") = paramMyAcCusInvoiceM.EditBy
                myNewRowAcCusInvoiceM("EditDate") = paramMyAcCusInvoiceM.EditDate
                myNewRowAcCusInvoiceM("Stamp") = paramMyAcCusInvoiceM.Stamp
                myNewRowAcCusInvoiceM("AcCountryID") = paramMyAcCusInvoiceM.AcCountryID
                myNewRowAcCusInvoiceM("AcCompanyID") = paramMyAcCusInvoiceM.AcCompanyID
                myNewRowAcCusInvoiceM("IsEnableGST") = paramMyAcCusInvoiceM.IsEnableGST
                myNewRowAcCusInvoiceM("DocumentItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithGST
                myNewRowAcCusInvoiceM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentItemGrossTotalWithoutGST
                myNewRowAcCusInvoiceM("DocumentItemDiscountAmountWithGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithGST
                myNewRowAcCusInvoiceM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusInvoiceM.DocumentItemDiscountAmountWithoutGST
                myNewRowAcCusInvoiceM("DocumentItemTotalPriceWithGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithGST
                myNewRowAcCusInvoiceM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusInvoiceM.DocumentItemTotalPriceWithoutGST
                myNewRowAcCusInvoiceM("DocumentItemGSTAmount") = paramMyAcCusInvoiceM.DocumentItemGSTAmount
                myNewRowAcCusInvoiceM("DocumentItemLocalGSTAmount") = paramMyAcCusInvoiceM.DocumentItemLocalGSTAmount
                myNewRowAcCusInvoiceM("DocumentLocalItemGrossTotal") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotal
                myNewRowAcCusInvoiceM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithGST
                myNewRowAcCusInvoiceM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemGrossTotalWithoutGST
                myNewRowAcCusInvoiceM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithGST
                myNewRowAcCusInvoiceM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusInvoiceM.DocumentLocalItemDiscountTotalWithoutGST
                myNewRowAcCusInvoiceM("AccountNoTrade") = paramMyAcCusInvoiceM.AccountNoTrade
                myNewRowAcCusInvoiceM("AcAccountDepartmentID") = paramMyAcCusInvoiceM.AcAccountDepartmentID
                myNewRowAcCusInvoiceM("AcAccountJobID") = paramMyAcCusInvoiceM.AcAccountJobID
                myNewRowAcCusInvoiceM("AccountNoDiscount") = paramMyAcCusInvoiceM.AccountNoDiscount
                myNewRowAcCusInvoiceM("AccountNoTax") = paramMyAcCusInvoiceM.AccountNoTax
                myNewRowAcCusInvoiceM("IsDepositTransaction") = paramMyAcCusInvoiceM.IsDepositTransaction
                myNewRowAcCusInvoiceM("AcCusSalesOrderMID") = paramMyAcCusInvoiceM.AcCusSalesOrderMID
                myNewRowAcCusInvoiceM("IsRoundCent") = paramMyAcCusInvoiceM.IsRoundCent

                myNewRowAcCusInvoiceM("ExportDeclarationNumber") = paramMyAcCusInvoiceM.ExportDeclarationNumber
                myNewRowAcCusInvoiceM("SubCompanyIsImport") = paramMyAcCusInvoiceM.SubCompanyIsImport

                myNewRowAcCusInvoiceM("SubCompanyActionBy") = paramMyAcCusInvoiceM.SubCompanyActionBy
                ' Unset optional dates are written as DBNull; the same pattern repeats for every
                ' nullable date further down.
                If paramMyAcCusInvoiceM.SubCompanyActionDate Is Nothing Then
                    myNewRowAcCusInvoiceM("SubCompanyActionDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("SubCompanyActionDate") = paramMyAcCusInvoiceM.SubCompanyActionDate
                End If

                myNewRowAcCusInvoiceM("IsEnableSVT") = paramMyAcCusInvoiceM.IsEnableSVT
                myNewRowAcCusInvoiceM("IsEnableSLT") = paramMyAcCusInvoiceM.IsEnableSLT
                myNewRowAcCusInvoiceM("SSTExemptionCertNumber") = paramMyAcCusInvoiceM.SSTExemptionCertNumber
                myNewRowAcCusInvoiceM("AcShippingMethodID") = paramMyAcCusInvoiceM.AcShippingMethodID

                myNewRowAcCusInvoiceM("IsEnableEInvoiceMYS") = paramMyAcCusInvoiceM.IsEnableEInvoiceMYS
                myNewRowAcCusInvoiceM("AcEInvoiceDocumentFlowID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentFlowID
                myNewRowAcCusInvoiceM("AcEInvoiceDocumentStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentStatusID
                myNewRowAcCusInvoiceM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentOverallStatusID
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    myNewRowAcCusInvoiceM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    myNewRowAcCusInvoiceM("ConsolidatedEInvoiceEligibleSubmitDateTo") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    myNewRowAcCusInvoiceM("ConsolidatedEInvoiceScheduledSubmitDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusInvoiceM.ConsolidatedEInvoiceScheduledSubmitDate
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceEligibleSubmitDateFrom") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceEligibleSubmitDateTo") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceEligibleScheduledSubmitDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusInvoiceM.EInvoiceEligibleScheduledSubmitDate
                End If

                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceEligibleRequestRejectDateFrom") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceEligibleRequestRejectDateTo") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceEligibleCancelDateFrom") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceEligibleCancelDateTo") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceEligibleCancelDateTo") = paramMyAcCusInvoiceM.EInvoiceEligibleCancelDateTo
                End If
                myNewRowAcCusInvoiceM("IsConsolidatedEInvoice") = paramMyAcCusInvoiceM.IsConsolidatedEInvoice
                myNewRowAcCusInvoiceM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber_Consolidated
                myNewRowAcCusInvoiceM("EInvoiceRegName_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegName_Supplier
                ' Buyer name, TIN, registration number and type, SST number, email, address lines,
                ' postal zone, city, state, country and contact number come from the first row of
                ' the sheet's header table, overriding what DoCalculate took from the CASH
                ' customer. These cells are written as they came from the sheet, so an empty SST
                ' cell is not turned into NA here.
                myNewRowAcCusInvoiceM("EInvoiceRegName_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegName_Buyer")
                myNewRowAcCusInvoiceM("EInvoiceRegTIN_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTIN_Supplier
                myNewRowAcCusInvoiceM("EInvoiceRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegNumber_Supplier
                myNewRowAcCusInvoiceM("EInvoiceSupplierIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceSupplierIsMalaysian
                myNewRowAcCusInvoiceM("EInvoiceSupplierRegType") = paramMyAcCusInvoiceM.EInvoiceSupplierRegType
                myNewRowAcCusInvoiceM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_NRIC
                myNewRowAcCusInvoiceM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_PASSPORT
                myNewRowAcCusInvoiceM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_BRN
                myNewRowAcCusInvoiceM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceSupplierRegNumber_ARMY
                myNewRowAcCusInvoiceM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegSSTNumber_Supplier
                myNewRowAcCusInvoiceM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegTourismTaxRegNumber_Supplier
                myNewRowAcCusInvoiceM("EInvoiceRegEmail_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegEmail_Supplier
                myNewRowAcCusInvoiceM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceSupplierMSICID_Supplier
                myNewRowAcCusInvoiceM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegBusinessActivityDescription_Supplier

                myNewRowAcCusInvoiceM("EInvoiceRegTIN_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegTIN_Buyer")
                myNewRowAcCusInvoiceM("EInvoiceRegNumber_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegNumber_Buyer")
                ' The buyer's Malaysian flag and the NRIC, passport, BRN and army numbers still
                ' come from the CASH customer record.
                myNewRowAcCusInvoiceM("EInvoiceBuyerIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceBuyerIsMalaysian
                myNewRowAcCusInvoiceM("EInvoiceBuyerRegType") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceBuyerRegType")

                myNewRowAcCusInvoiceM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_NRIC
                myNewRowAcCusInvoiceM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_PASSPORT
                myNewRowAcCusInvoiceM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_BRN
                myNewRowAcCusInvoiceM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceBuyerRegNumber_ARMY
                myNewRowAcCusInvoiceM("EInvoiceRegSSTNumber_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegSSTNumber_Buyer")
                myNewRowAcCusInvoiceM("EInvoiceRegEmail_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegEmail_Buyer")
                myNewRowAcCusInvoiceM("EInvoiceAddressLine0_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine0_Supplier
                myNewRowAcCusInvoiceM("EInvoiceAddressLine1_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine1_Supplier
                myNewRowAcCusInvoiceM("EInvoiceAddressLine2_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressLine2_Supplier
                myNewRowAcCusInvoiceM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressPostalZone_Supplier
                myNewRowAcCusInvoiceM("EInvoiceAddressCityName_Supplier") = paramMyAcCusInvoiceM.EInvoiceAddressCityName_Supplier
                myNewRowAcCusInvoiceM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_Supplier
                myNewRowAcCusInvoiceM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_Supplier


                myNewRowAcCusInvoiceM("EInvoiceAddressLine0_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine0_Buyer")
                myNewRowAcCusInvoiceM("EInvoiceAddressLine1_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine1_Buyer")
                myNewRowAcCusInvoiceM("EInvoiceAddressLine2_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressLine2_Buyer")
                myNewRowAcCusInvoiceM("EInvoiceAddressPostalZone_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressPostalZone_Buyer")

                myNewRowAcCusInvoiceM("EInvoiceAddressCityName_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceAddressCityName_Buyer")
                myNewRowAcCusInvoiceM("AcEInvoiceAddressStateID_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Buyer")
                myNewRowAcCusInvoiceM("AcEInvoiceAddressCountryID_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Buyer")
                myNewRowAcCusInvoiceM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusInvoiceM.EInvoiceRegContactNumber_Supplier
                myNewRowAcCusInvoiceM("EInvoiceRegContactNumber_Buyer") = paramAcCusInvoiceMFromExcel.Rows(0)("EInvoiceRegContactNumber_Buyer")
                myNewRowAcCusInvoiceM("EInvoiceVersion") = paramMyAcCusInvoiceM.EInvoiceVersion
                myNewRowAcCusInvoiceM("AcEInvoiceDocumentTypeID") = paramMyAcCusInvoiceM.AcEInvoiceDocumentTypeID
                myNewRowAcCusInvoiceM("EInvoiceDocumentNumber") = paramMyAcCusInvoiceM.EInvoiceDocumentNumber
                myNewRowAcCusInvoiceM("EInvoiceValidationUUID_Original") = paramMyAcCusInvoiceM.EInvoiceValidationUUID_Original
                myNewRowAcCusInvoiceM("EInvoiceCancelReason") = paramMyAcCusInvoiceM.EInvoiceCancelReason
                ' E-invoice date and time are the document date and that date combined with the
                ' clock time taken in DoCalculate.
                myNewRowAcCusInvoiceM("EInvoiceDate") = paramMyAcCusInvoiceM.EInvoiceDate
                myNewRowAcCusInvoiceM("EInvoiceDateTime") = paramMyAcCusInvoiceM.EInvoiceDateTime
                myNewRowAcCusInvoiceM("EInvoiceIssuerDigitalSignature") = paramMyAcCusInvoiceM.EInvoiceIssuerDigitalSignature
                myNewRowAcCusInvoiceM("AcEInvoiceCurrencyID") = paramMyAcCusInvoiceM.AcEInvoiceCurrencyID
                myNewRowAcCusInvoiceM("EInvoiceCurrencyRate") = paramMyAcCusInvoiceM.EInvoiceCurrencyRate
                myNewRowAcCusInvoiceM("AcEInvoiceBillingFrequencyID") = paramMyAcCusInvoiceM.AcEInvoiceBillingFrequencyID
                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceBillingPeriodStartDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceBillingPeriodStartDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceBillingPeriodEndDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceBillingPeriodEndDate") = paramMyAcCusInvoiceM.EInvoiceBillingPeriodEndDate
                End If

                ' Document-level tax fields carry the fixed 06 code and the zero totals set in
                ' DoCalculate.
                myNewRowAcCusInvoiceM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusInvoiceM.AcEInvoiceItemTaxTypeID_Document
                myNewRowAcCusInvoiceM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxAmountPerTaxType
                myNewRowAcCusInvoiceM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusInvoiceM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                myNewRowAcCusInvoiceM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusInvoiceM.EInvoiceDocumentTaxExemptionDetails
                myNewRowAcCusInvoiceM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusInvoiceM.EInvoiceDocumentAmountExemptedFromTax

                ' Totals computed in DoCalculate's summary block from the line sums.
                myNewRowAcCusInvoiceM("EInvoiceTotalExcludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalExcludingTax
                myNewRowAcCusInvoiceM("EInvoiceTotalIncludingTax") = paramMyAcCusInvoiceM.EInvoiceTotalIncludingTax
                myNewRowAcCusInvoiceM("EInvoiceTotalNetAmount") = paramMyAcCusInvoiceM.EInvoiceTotalNetAmount
                myNewRowAcCusInvoiceM("EInvoiceTotalDiscountValue") = paramMyAcCusInvoiceM.EInvoiceTotalDiscountValue
                myNewRowAcCusInvoiceM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusInvoiceM.EInvoiceTotalFeeChargeAmount
                myNewRowAcCusInvoiceM("EInvoiceTotalTaxAmount") = paramMyAcCusInvoiceM.EInvoiceTotalTaxAmount
                myNewRowAcCusInvoiceM("EInvoiceTotalPayableAmount") = paramMyAcCusInvoiceM.EInvoiceTotalPayableAmount
                myNewRowAcCusInvoiceM("EInvoiceRoundingAmount") = paramMyAcCusInvoiceM.EInvoiceRoundingAmount

                myNewRowAcCusInvoiceM("AcEInvoicePaymentModeID") = paramMyAcCusInvoiceM.AcEInvoicePaymentModeID
                myNewRowAcCusInvoiceM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusInvoiceM.EInvoiceSupplierBankAccountNumber
                myNewRowAcCusInvoiceM("EInvoicePaymentTerms") = paramMyAcCusInvoiceM.EInvoicePaymentTerms

                myNewRowAcCusInvoiceM("EInvoicePrePaymentAmount") = paramMyAcCusInvoiceM.EInvoicePrePaymentAmount
                If paramMyAcCusInvoiceM.EInvoicePrePaymentDate Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoicePrePaymentDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoicePrePaymentDate") = paramMyAcCusInvoiceM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoicePrePaymentDateTime") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoicePrePaymentDateTime") = paramMyAcCusInvoiceM.EInvoicePrePaymentDateTime
                End If
                myNewRowAcCusInvoiceM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusInvoiceM.EInvoicePrePaymentReferenceNumber
                myNewRowAcCusInvoiceM("EInvoiceBillReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceBillReferenceNumber

                myNewRowAcCusInvoiceM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusInvoiceM.EInvoiceIsShippingRecipientApplicable
                myNewRowAcCusInvoiceM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusInvoiceM.EInvoiceIsBillingSameAsShipping
                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientName
                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine0
                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine1
                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressLine2
                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressPostalZone
                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientAddressCityName
                myNewRowAcCusInvoiceM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressStateID_ShippingRecipient
                myNewRowAcCusInvoiceM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusInvoiceM.AcEInvoiceAddressCountryID_ShippingRecipient
                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientTIN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientTIN
                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber

                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientIsMalaysian
                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientRegType") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegType
                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_NRIC
                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_PASSPORT
                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_BRN
                myNewRowAcCusInvoiceM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusInvoiceM.EInvoiceShippingRecipientRegNumber_ARMY

                myNewRowAcCusInvoiceM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormReferenceNumber
                myNewRowAcCusInvoiceM("EInvoiceIncoterms") = paramMyAcCusInvoiceM.EInvoiceIncoterms
                myNewRowAcCusInvoiceM("EInvoiceFreeTradeAgreement") = paramMyAcCusInvoiceM.EInvoiceFreeTradeAgreement
                myNewRowAcCusInvoiceM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusInvoiceM.EInvoiceAuthorisationNumberForCertifiedExporter
                myNewRowAcCusInvoiceM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceCustomsFormNo2ReferenceNumber

                myNewRowAcCusInvoiceM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalDiscountAmount
                myNewRowAcCusInvoiceM("EInvoiceAdditionalFeeAmount") = paramMyAcCusInvoiceM.EInvoiceAdditionalFeeAmount
                myNewRowAcCusInvoiceM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusInvoiceM.EInvoiceOtherChargesIsEnabled
                myNewRowAcCusInvoiceM("EInvoiceOtherChargesAmount") = paramMyAcCusInvoiceM.EInvoiceOtherChargesAmount
                myNewRowAcCusInvoiceM("EInvoiceOtherChargesReason") = paramMyAcCusInvoiceM.EInvoiceOtherChargesReason

                myNewRowAcCusInvoiceM("EInvoiceSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionUUID

                myNewRowAcCusInvoiceM("EInvoiceValidationUUID") = paramMyAcCusInvoiceM.EInvoiceValidationUUID
                If paramMyAcCusInvoiceM.EInvoiceValidationDateTime Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceValidationDateTime") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceValidationDateTime") = paramMyAcCusInvoiceM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusInvoiceM.EInvoiceValidationDate Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceValidationDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceValidationDate") = paramMyAcCusInvoiceM.EInvoiceValidationDate
                End If

                myNewRowAcCusInvoiceM("EInvoiceValidationLink") = paramMyAcCusInvoiceM.EInvoiceValidationLink

                myNewRowAcCusInvoiceM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentUUID
                myNewRowAcCusInvoiceM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                myNewRowAcCusInvoiceM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentIsRejected
                myNewRowAcCusInvoiceM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorCode
                myNewRowAcCusInvoiceM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorMessage
                myNewRowAcCusInvoiceM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorTarget
                myNewRowAcCusInvoiceM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceSubmissionRequestDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestDate
                End If
                myNewRowAcCusInvoiceM("EInvoiceSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBy
                myNewRowAcCusInvoiceM("EInvoiceSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionRequestBody
                If paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceSubmissionResponseDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseDate
                End If
                myNewRowAcCusInvoiceM("EInvoiceSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBy
                myNewRowAcCusInvoiceM("EInvoiceSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseBody
                myNewRowAcCusInvoiceM("EInvoiceSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseIsError
                myNewRowAcCusInvoiceM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorHttpStatusCode
                myNewRowAcCusInvoiceM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorCode
                myNewRowAcCusInvoiceM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorMessage
                myNewRowAcCusInvoiceM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorTarget
                myNewRowAcCusInvoiceM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceSubmissionResponseErrorDetails

                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionRequestDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestDate
                End If
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBy
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionResponseDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseDate
                End If
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBy
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseBody
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseIsError
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorCode
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorMessage
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorTarget
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionResponseErrorDetails

                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputSubmissionUUID
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDateTimeReceived") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputOverallStatus
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentUUID
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentLongID
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentInternalID
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeName
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentIssuerName
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverID
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalSales
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentNetAmount
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentTotal
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputCancelDateTime") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentStatusReason
                myNewRowAcCusInvoiceM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusInvoiceM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID


                If paramMyAcCusInvoiceM.EInvoiceCancelRequestDate Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceCancelRequestDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceCancelRequestDate") = paramMyAcCusInvoiceM.EInvoiceCancelRequestDate
                End If
                myNewRowAcCusInvoiceM("EInvoiceCancelRequestBy") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBy
                myNewRowAcCusInvoiceM("EInvoiceCancelRequestBody") = paramMyAcCusInvoiceM.EInvoiceCancelRequestBody
                If paramMyAcCusInvoiceM.EInvoiceCancelResponseDate Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceCancelResponseDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceCancelResponseDate") = paramMyAcCusInvoiceM.EInvoiceCancelResponseDate
                End If
                myNewRowAcCusInvoiceM("EInvoiceCancelResponseBy") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBy
                myNewRowAcCusInvoiceM("EInvoiceCancelResponseBody") = paramMyAcCusInvoiceM.EInvoiceCancelResponseBody
                myNewRowAcCusInvoiceM("EInvoiceCancelResponseIsError") = paramMyAcCusInvoiceM.EInvoiceCancelResponseIsError
                myNewRowAcCusInvoiceM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorHttpStatusCode
                myNewRowAcCusInvoiceM("EInvoiceCancelResponseErrorCode") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorCode
                myNewRowAcCusInvoiceM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorMessage
                myNewRowAcCusInvoiceM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorTarget
                myNewRowAcCusInvoiceM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusInvoiceM.EInvoiceCancelResponseErrorDetails

                myNewRowAcCusInvoiceM("EInvoiceProcessStamp") = paramMyAcCusInvoiceM.EInvoiceProcessStamp
                myNewRowAcCusInvoiceM("EInvoiceProcessName") = paramMyAcCusInvoiceM.EInvoiceProcessName
                myNewRowAcCusInvoiceM("EInvoiceProcessBy") = paramMyAcCusInvoiceM.EInvoiceProcessBy
                If paramMyAcCusInvoiceM.EInvoiceProcessStartDate Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceProcessStartDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceProcessStartDate") = paramMyAcCusInvoiceM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusInvoiceM.EInvoiceProcessEndDate Is Nothing Then
                    myNewRowAcCusInvoiceM("EInvoiceProcessEndDate") = System.DBNull.Value
                Else
                    myNewRowAcCusInvoiceM("EInvoiceProcessEndDate") = paramMyAcCusInvoiceM.EInvoiceProcessEndDate
                End If
                myNewRowAcCusInvoiceM("EInvoiceProcessLog") = paramMyAcCusInvoiceM.EInvoiceProcessLog

                myNewRowAcCusInvoiceM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusInvoiceM.EInvoiceSEPSelfServiceUrl

                myNewRowAcCusInvoiceM("EInvoiceMatchType") = paramMyAcCusInvoiceM.EInvoiceMatchType
                myNewRowAcCusInvoiceM("EInvoiceMatchDocumentNo") = paramMyAcCusInvoiceM.EInvoiceMatchDocumentNo
                myNewRowAcCusInvoiceM("EInvoiceMatchReferenceNumber") = paramMyAcCusInvoiceM.EInvoiceMatchReferenceNumber

                ' Adding the row marks it as Added, which is what makes Update issue an INSERT for
                ' it.
                tblAcCusInvoiceM.Rows.Add(myNewRowAcCusInvoiceM)

                ' Lines go into the detail table in list order; reference-typed properties that
                ' are Nothing are written as DBNull.
                For Each item As AcCusInvoiceD In paramMyAcCusInvoiceD
                    Dim myNewRowAcCusInvoiceD As DataRow

                    myNewRowAcCusInvoiceD = tblAcCusInvoiceD.NewRow
                    myNewRowAcCusInvoiceD("AcCusInvoiceDID") = item.AcCusInvoiceDID
                    myNewRowAcCusInvoiceD("AcCusInvoiceMID") = item.AcCusInvoiceMID
                    myNewRowAcCusInvoiceD("ItemNo") = item.ItemNo
                    myNewRowAcCusInvoiceD("ItemDisplaySeq") = item.ItemDisplaySeq
                    myNewRowAcCusInvoiceD("AcCompanyID") = item.AcCompanyID
                    myNewRowAcCusInvoiceD("AcStockID") = item.AcStockID
                    myNewRowAcCusInvoiceD("AcStockUOMID") = item.AcStockUOMID

                    myNewRowAcCusInvoiceD("ItemUnitPrice") = item.ItemUnitPrice
                    myNewRowAcCusInvoiceD("ItemQuantity") = item.ItemQuantity
                    myNewRowAcCusInvoiceD("ItemGrossTotal") = item.ItemGrossTotal
                    myNewRowAcCusInvoiceD("ItemDiscountType") = If(item.ItemDiscountType Is Nothing, DBNull.Value, item.ItemDiscountType)

                    myNewRowAcCusInvoiceD("ItemDiscountAmount") = item.ItemDiscountAmount
                    myNewRowAcCusInvoiceD("ItemTotalPrice") = item.ItemTotalPrice
                    myNewRowAcCusInvoiceD("ItemCurrencyRate") = item.ItemCurrencyRate
                    myNewRowAcCusInvoiceD("ItemLocalGrossTotal") = item.ItemLocalGrossTotal
                    myNewRowAcCusInvoiceD("ItemLocalDiscountAmount") = item.ItemLocalDiscountAmount
                    myNewRowAcCusInvoiceD("ItemLocalTotalPrice") = item.ItemLocalTotalPrice
                    myNewRowAcCusInvoiceD("ItemRemark1") = If(item.ItemRemark1 Is Nothing, DBNull.Value, item.ItemRemark1)
                    myNewRowAcCusInvoiceD("ItemRemark2") = If(item.ItemRemark2 Is Nothing, DBNull.Value, item.ItemRemark2)
                    myNewRowAcCusInvoiceD("MatchIsActive") = item.MatchIsActive
                    myNewRowAcCusInvoiceD("MatchType") = If(item.MatchType Is Nothing, DBNull.Value, item.MatchType)
                    myNewRowAcCusInvoiceD("MatchDocumentNo") = If(item.MatchDocumentNo Is Nothing, DBNull.Value, item.MatchDocumentNo)
                    myNewRowAcCusInvoiceD("MatchItemNo") = item.MatchItemNo
                    myNewRowAcCusInvoiceD("CreateBy") = If(item.CreateBy Is Nothing, DBNull.Value, item.CreateBy)
                    ' CreateDate and EditDate hold the single timestamp DoCalculate took for the
                    ' whole invoice.
                    myNewRowAcCusInvoiceD("CreateDate") = If(item.CreateDate Is Nothing, DBNull.Value, item.CreateDate)
                    myNewRowAcCusInvoiceD("EditBy") = If(item.EditBy Is Nothing, DBNull.Value, item.EditBy)
                    myNewRowAcCusInvoiceD("EditDate") = If(item.EditDate Is Nothing, DBNull.Value, item.EditDate)
                    myNewRowAcCusInvoiceD("Stamp") = item.Stamp
                    myNewRowAcCusInvoiceD("AcTaxID") = If(item.AcTaxID Is Nothing, DBNull.Value, item.AcTaxID)
                    myNewRowAcCusInvoiceD("ItemIsGSTInclusive") = item.ItemIsGSTInclusive
                    myNewRowAcCusInvoiceD("ItemIsCapitalGoods") = item.ItemIsCapitalGoods
                    myNewRowAcCusInvoiceD("ItemGSTPercent") = item.ItemGSTPercent

                    myNewRowAcCusInvoiceD("ItemUnitPriceInput") = item.ItemUnitPriceInput
                    myNewRowAcCusInvoiceD("ItemUnitPriceWithGST") = item.ItemUnitPriceWithGST
                    myNewRowAcCusInvoiceD("ItemUnitPriceWithoutGST") = item.ItemUnitPriceWithoutGST
                    myNewRowAcCusInvoiceD("ItemGrossTotalWithGST") = item.ItemGrossTotalWithGST
                    myNewRowAcCusInvoiceD("ItemGrossTotalWithoutGST") = item.ItemGrossTotalWithoutGST
                    myNewRowAcCusInvoiceD("ItemDiscountAmountWithGST") = item.ItemDiscountAmountWithGST
                    myNewRowAcCusInvoiceD("ItemDiscountAmountWithoutGST") = item.ItemDiscountAmountWithoutGST
                    myNewRowAcCusInvoiceD("ItemTotalPriceWithGST") = item.ItemTotalPriceWithGST
                    myNewRowAcCusInvoiceD("ItemTotalPriceWithoutGST") = item.ItemTotalPriceWithoutGST
                    myNewRowAcCusInvoiceD("ItemGSTAmount") = item.ItemGSTAmount
                    myNewRowAcCusInvoiceD("ItemLocalGSTAmount") = item.ItemLocalGSTAmount
                    myNewRowAcCusInvoiceD("ItemLocalGrossTotalWithGST") = item.ItemLocalGrossTotalWithGST
                    myNewRowAcCusInvoiceD("ItemLocalGrossTotalWithoutGST") = item.ItemLocalGrossTotalWithoutGST
                    myNewRowAcCusInvoiceD("ItemLocalDiscountAmountWithGST") = item.ItemLocalDiscountAmountWithGST
                    myNewRowAcCusInvoiceD("ItemLocalDiscountAmountWithoutGST") = item.ItemLocalDiscountAmountWithoutGST
                    myNewRowAcCusInvoiceD("ItemLocalTotalPriceWithGST") = item.ItemLocalTotalPriceWithGST
                    myNewRowAcCusInvoiceD("ItemLocalTotalPriceWithoutGST") = item.ItemLocalTotalPriceWithoutGST

                    myNewRowAcCusInvoiceD("AccountNoItem") = item.AccountNoItem
                    myNewRowAcCusInvoiceD("AccountNoGST") = item.AccountNoGST
                    myNewRowAcCusInvoiceD("AcAccountDepartmentID") = item.AcAccountDepartmentID
                    myNewRowAcCusInvoiceD("AcAccountJobID") = item.AcAccountJobID
                    myNewRowAcCusInvoiceD("AcDocumentChannelID") = If(item.AcDocumentChannelID Is Nothing, DBNull.Value, item.AcDocumentChannelID)
                    myNewRowAcCusInvoiceD("AcDocumentChannelStoreID") = If(item.AcDocumentChannelStoreID Is Nothing, DBNull.Value, item.AcDocumentChannelStoreID)
                    myNewRowAcCusInvoiceD("AcDocumentChannelOrderID") = If(item.AcDocumentChannelOrderID Is Nothing, DBNull.Value, item.AcDocumentChannelOrderID)
                    myNewRowAcCusInvoiceD("AcDocumentChannelOrderItemID") = If(item.AcDocumentChannelOrderItemID Is Nothing, DBNull.Value, item.AcDocumentChannelOrderItemID)
                    ' Imported lines carry an empty salesman, so each falls back to the header's
                    ' salesman, or to NA if that is empty too.
                    myNewRowAcCusInvoiceD("AcSalesmanID") = If(Not String.IsNullOrEmpty(item.AcSalesmanID), item.AcSalesmanID, If(String.IsNullOrEmpty(paramMyAcCusInvoiceM.AcSalesmanID), "NA", paramMyAcCusInvoiceM.AcSalesmanID))
                    myNewRowAcCusInvoiceD("AcSalesmanID02") = If(item.AcSalesmanID02 Is Nothing, DBNull.Value, item.AcSalesmanID02)
                    myNewRowAcCusInvoiceD("SalesmanCommissionAmount") = item.SalesmanCommissionAmount
                    myNewRowAcCusInvoiceD("SalesmanCommissionAmount02") = item.SalesmanCommissionAmount02
                    myNewRowAcCusInvoiceD("AcTariffID") = If(item.AcTariffID Is Nothing, DBNull.Value, item.AcTariffID)
                    myNewRowAcCusInvoiceD("AcDocumentMarketplaceOrderID") = If(item.AcDocumentMarketplaceOrderID Is Nothing, DBNull.Value, item.AcDocumentMarketplaceOrderID)
                    myNewRowAcCusInvoiceD("AcDocumentMarketplaceChannelName") = If(item.AcDocumentMarketplaceChannelName Is Nothing, DBNull.Value, item.AcDocumentMarketplaceChannelName)
                    myNewRowAcCusInvoiceD("StockBarcode") = If(item.StockBarcode Is Nothing, DBNull.Value, item.StockBarcode)

                    myNewRowAcCusInvoiceD("ItemRemark3") = If(item.ItemRemark3 Is Nothing, DBNull.Value, item.ItemRemark3)

                    myNewRowAcCusInvoiceD("AcEInvoiceItemClassificationID") = If(item.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, item.AcEInvoiceItemClassificationID)


                    ' The description is already capped at 300 characters by DoCalculate.
                    myNewRowAcCusInvoiceD("EInvoiceItemDescription") = item.EInvoiceItemDescription
                    myNewRowAcCusInvoiceD("EInvoiceItemUnitPrice") = item.EInvoiceItemUnitPrice

                    myNewRowAcCusInvoiceD("AcEInvoiceItemTaxTypeID") = item.AcEInvoiceItemTaxTypeID
                    myNewRowAcCusInvoiceD("EInvoiceItemTaxRate") = item.EInvoiceItemTaxRate
                    myNewRowAcCusInvoiceD("EInvoiceItemTaxAmount") = item.EInvoiceItemTaxAmount
                    myNewRowAcCusInvoiceD("EInvoiceItemTaxExemptionDetails") = If(item.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, item.EInvoiceItemTaxExemptionDetails)
                    myNewRowAcCusInvoiceD("EInvoiceItemAmountExemptedFromTax") = item.EInvoiceItemAmountExemptedFromTax

                    myNewRowAcCusInvoiceD("EInvoiceItemSubTotal") = item.EInvoiceItemSubTotal
                    myNewRowAcCusInvoiceD("EInvoiceItemTotalExcludingTax") = item.EInvoiceItemTotalExcludingTax

                    myNewRowAcCusInvoiceD("EInvoiceItemQuantity") = item.EInvoiceItemQuantity
                    myNewRowAcCusInvoiceD("EInvoiceItemMeasurement") = If(item.EInvoiceItemMeasurement Is Nothing, DBNull.Value, item.EInvoiceItemMeasurement)
                    myNewRowAcCusInvoiceD("EInvoiceItemDiscountRate") = item.EInvoiceItemDiscountRate
                    myNewRowAcCusInvoiceD("EInvoiceItemDiscountAmount") = item.EInvoiceItemDiscountAmount
                    myNewRowAcCusInvoiceD("EInvoiceItemFeeChargeRate") = item.EInvoiceItemFeeChargeRate
                    myNewRowAcCusInvoiceD("EInvoiceItemFeeChargeAmount") = item.EInvoiceItemFeeChargeAmount
                    myNewRowAcCusInvoiceD("EInvoiceItemProductTariffCode") = If(item.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, item.EInvoiceItemProductTariffCode)
                    myNewRowAcCusInvoiceD("AcEInvoiceItemOriginCountryID") = If(item.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, item.AcEInvoiceItemOriginCountryID)

                    myNewRowAcCusInvoiceD("AcINCardPointExemptID") = If(item.AcINCardPointExemptID Is Nothing, DBNull.Value, item.AcINCardPointExemptID)

                    tblAcCusInvoiceD.Rows.Add(myNewRowAcCusInvoiceD)
                Next
                ' The connection opens only now, after all rows are prepared, so it is held just
                ' for the inserts.
                cn.Open()
                Using tr As SqlClient.SqlTransaction = cn.BeginTransaction()
                    ' The command builders take the transaction for their generated commands from
                    ' the select commands, so setting it here puts the inserts inside tr.
                    daAcCusInvoiceM.SelectCommand.Transaction = tr
                    daAcCusInvoiceD.SelectCommand.Transaction = tr
                    ' The header is inserted first, then its lines, inside the same transaction.
                    ' Commit makes both visible together; if either Update throws, disposing the
                    ' uncommitted transaction rolls both back.
                    daAcCusInvoiceM.Update(tblAcCusInvoiceM)
                    daAcCusInvoiceD.Update(tblAcCusInvoiceD)
                    tr.Commit()
                End Using

            End Using

            FResult = True

        Catch ex As Exception
            paramError = ex.Message
            FResult = False
        End Try
        Result = FResult
        Return Result

    End Function

    ''' <summary>
    ''' Runs the stored procedure pfPostCusInvoiceEInvoice for one saved invoice on its own
    ''' connection. Returns False with the error text in paramError if the call throws, and True
    ''' once the procedure completes.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusInvoiceM As AcCusInvoiceM, ByRef paramError As String) As Boolean
        Dim Result As Boolean = False
        Dim FResult As Boolean = False

        Try
            Using cn = New Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                cn.Open()
                ' The invoice number is bound as the @AcCusInvoiceMID parameter instead of being
                ' pasted into the SQL text.
                Dim strSQL As String = "EXEC pfPostCusInvoiceEInvoice @AcCusInvoiceMID"
                Dim sqlCmd As New SqlCommand(strSQL, cn)
                sqlCmd.CommandType = CommandType.Text
                ' Allows the procedure up to 600 seconds, against the SqlCommand default of 30.
                sqlCmd.CommandTimeout = 600
                sqlCmd.Parameters.AddWithValue("AcCusInvoiceMID", paramMyAcCusInvoiceM.AcCusInvoiceMID)
                sqlCmd.ExecuteNonQuery()
                cn.Close()
            End Using

            FResult = True

        Catch ex As Exception
            ' On failure the invoice stays saved; only the posting error is reported back to the
            ' caller.
            paramError = ex.Message
            FResult = False
        End Try
        Result = FResult
        Return Result

    End Function

    ''' <summary>
    ''' Lists the columns a file must have to be imported. The set equals the header and line column
    ''' lists in DoSyncData combined, so a file that passes IsValidExcelColumns will not fail those
    ''' ToTable calls on a missing column.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With Me.FExpectedColumnList
            .Add("AcCusInvoiceMID")
            .Add("DocumentDate")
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
            .Add("EInvoiceRegName_Buyer")
            .Add("EInvoiceRegTIN_Buyer")
            .Add("EInvoiceRegNumber_Buyer")
            .Add("EInvoiceBuyerRegType")
            .Add("EInvoiceRegSSTNumber_Buyer")
            .Add("EInvoiceRegEmail_Buyer")
            .Add("EInvoiceAddressLine0_Buyer")
            .Add("EInvoiceAddressLine1_Buyer")
            .Add("EInvoiceAddressLine2_Buyer")
            .Add("EInvoiceAddressPostalZone_Buyer")
            .Add("EInvoiceAddressCityName_Buyer")
            .Add("AcEInvoiceAddressStateID_Buyer")
            .Add("AcEInvoiceAddressCountryID_Buyer")
            .Add("EInvoiceRegContactNumber_Buyer")
            .Add("Currency")
            .Add("ExchangeRate")
            .Add("Terms")
            .Add("DO.NO")
            .Add("CustomerRef")
            .Add("SalesOrder")
            .Add("ItemTotalPrice(MYR)")
        End With
    End Sub

    ''' <summary>
    ''' Checks that table 0 of the imported DataSet has a column for every name in
    ''' FExpectedColumnList, adding each missing name to paramColumnsNotFound. Example: a sheet
    ''' lacking Terms and DO.NO returns False with those two names added. Any exception, such as a
    ''' DataSet with no tables, also returns False, possibly with nothing added, and the caller's
    ''' message then lists no columns.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim Result As Boolean = False
        Try
            Dim itemFounded As Integer = 0
            For Each s In Me.FExpectedColumnList
                ' IndexOf returns -1 for a missing column; only the presence of each name is
                ' checked, not its data type or content.
                If dsExcelImported.Tables(0).Columns.IndexOf(s) < 0 Then
                    itemFounded += 1
                    paramColumnsNotFound.Add(s)
                End If
            Next
            If itemFounded = 0 Then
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
