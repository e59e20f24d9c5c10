' Imports customer refund notes from spreadsheet files in ImportPath. Each matching file is opened
' with the password that GetExcelFileProperties returns. Its columns and the IDs it references are
' checked against the database, and its salesman and term values are added as master data. Each
' new document number is then reduced to one header row plus its detail lines, and is calculated,
' saved and posted in that order. SyncStatus and bFileError are reset for each file, while bError
' spans the whole run and decides the final SyncStatus. An exception from calculation, saving or
' posting ends the whole run through the outer Catch, and any later files stay unprocessed.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports CsvHelper
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json
Imports DevExpress.Spreadsheet
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports FlexCel.Render
Imports ValbeRo.EldeNix.DynaMod.Models
Partial Public Class SmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE
    Inherits SmartIntegrationTaskBase

#Region "CA_IMPORT_CUS_REFUND_NOTE"

    ''' <summary>
    ''' Runs the base sync first and then the import loop. Problems are written either to
    ''' SyncErrorLog or to the log through DoAddLog, and the overall outcome is reported only
    ''' through SyncStatus.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtImportingDatetime_Start As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim iRowCount_Total As Integer = 0
        Dim sDocNoAll As String = String.Empty


        'Init
        DoInit_ExpectedColumnList()


        ' The connection is built from the same connection string that myDBConnection exposes and
        ' is handed to SmartCompanySystemSetting. The lookups further down pass myDBConnection
        ' instead.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Dim objSmartIni As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' objSmartIni and clsEInvoice are created once per run and passed to every DoCalculate
        ' call, so all files and documents share them.
        Dim clsEInvoice As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)
        ' Once any file or document sets bError, nothing resets it, so the run ends as Failed even
        ' if every later file succeeds.
        Dim bError As Boolean = False

        Try
            bError = False

            Dim oMgr As New SmartIntegrationManager(myDBConnection.DBConnectionString)



            Dim Cnt As Integer = 0
            Dim TotalFile As Integer = 0
            ' Only files directly in ImportPath that match the FileFormatFileName pattern are
            ' taken, and sorting fixes the processing order by file name. With no matching files
            ' the loop body never runs, bError stays False and the run reports success.
            Dim sFiles As String() = IO.Directory.GetFiles(ImportPath, FileFormatFileName, SearchOption.TopDirectoryOnly)
            Array.Sort(sFiles)
            TotalFile = sFiles.Length
            ' The master progress bar counts files, not rows. With 3 files, Maximum is 3 and each
            ' pass through the loop adds 1.
            pbarMaster.Properties.Maximum = TotalFile
            pbarMaster.Position = 0


            For Each IncomingFile As String In sFiles

                ' Status is reset for each file, so a validation failure in an earlier file does
                ' not fail the checks of the next file.
                SyncStatus = SyncStatusEnum.Success
                Dim bFileError As Boolean = False

                Cnt += 1
                iRowCount_Total += 1
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", IncomingFile, Cnt.ToString("n0"), TotalFile.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position = pbarMaster.Position + 1
                ' DoEvents lets the form repaint the label and progress bar during this long
                ' synchronous loop; the same call follows most of the log writes below.
                Application.DoEvents()


                Dim sbError = New System.Text.StringBuilder
                Dim oExcel As New SmartExcelLib
                Dim strPassword As String = ""
                strPassword = GetExcelFileProperties(IncomingFile)
                ' The password found above is passed to the encrypted import. The first table of
                ' DatasetForProcessing then holds every sheet row that the rest of this pass
                ' reads.
                oExcel.DoImportFileEncrypted(IncomingFile, True, strPassword)

                Dim dsExcel As DataSet = oExcel.DatasetForProcessing

                lblProgress.Text = String.Format("Rows detected: {0}", dsExcel.Tables(0).Rows.Count.ToString("n0"))
                DoAddLog(lblProgress.Text)
                Application.DoEvents()


                Dim listOfColumns As New List(Of String)
                ' IsValidExcelColumns fills listOfColumns, and those names are written to both the
                ' local builder and SyncErrorLog. The Continue For skips the rest of this file,
                ' including the delete step, so the file stays in ImportPath for a later run.
                If IsValidExcelColumns(dsExcel, listOfColumns) = False Then
                    sbError.AppendLine()
                    sbError.AppendLine($"Invalid File Format: {IncomingFile}{vbCrLf}Columns must exists for:")

                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine($"Invalid File Format: {IncomingFile}{vbCrLf}Columns must exists for:")

                    For Each columnName As String In listOfColumns
                        sbError.AppendLine($"{columnName}")

                        SyncErrorLog.AppendLine($"{columnName}")
                    Next
                    DoAddLog(sbError.ToString)
                    bError = True
                    Continue For
                End If


                Dim dvExcel As DataView
                Dim dtData As DataTable

                '------------------------------
                'Validation -- Location
                '------------------------------
                dvExcel = New DataView(dsExcel.Tables(0))
                ' ToTable with distinct set to True yields one row per Location ID value, so each
                ' ID is looked up once. For example, 200 sheet rows that share 2 locations cause
                ' only 2 lookups.
                dtData = dvExcel.ToTable(True, "Location ID")

                Dim sbLocation = New System.Text.StringBuilder
                For Each dr1 As DataRow In dtData.Rows
                    Dim sLocationID As String = dr1.Item("Location ID").ToString


                    If SmartIntegrationLib.IsLocationExists(sLocationID, myDBConnection) = False Then
                        DoAddLog($"Location ID: {sLocationID} not found.")

                        sbLocation.AppendLine($"Location ID: {sLocationID} not found.")
                        SyncErrorLog.AppendLine($"Location ID: {sLocationID} not found.")
                        SyncStatus = SyncStatusEnum.Failed
                        ' This Continue For only advances the inner loop, so every missing
                        ' location is logged before the file is given up.
                        Continue For
                    End If
                Next

                ' A single missing ID fails the whole file, so none of its documents are imported
                ' and the file is not deleted.
                If SyncStatus = SyncStatusEnum.Failed Then
                    bError = True
                    Continue For
                End If

                '------------------------------
                'Validation -- Customer ID
                '------------------------------
                dvExcel = New DataView(dsExcel.Tables(0))
                ' Customer IDs follow the same pattern as locations: each distinct value is
                ' checked once, and every missing one is logged before the file is skipped.
                dtData = dvExcel.ToTable(True, "Customer ID")

                Dim sbAcCustomer = New System.Text.StringBuilder
                For Each dr1 As DataRow In dtData.Rows
                    Dim sAcCustomerSupp As String = dr1.Item("Customer ID").ToString

                    If SmartIntegrationLib.IsExists_AcCustomerID(sAcCustomerSupp, myDBConnection) = False Then
                        DoAddLog($"Customer ID: {sAcCustomerSupp} not found.")

                        sbAcCustomer.AppendLine($"Customer ID: {sAcCustomerSupp} not found.")
                        SyncErrorLog.AppendLine($"Customer ID: {sAcCustomerSupp} not found.")
                        SyncStatus = SyncStatusEnum.Failed
                        Continue For
                    End If
                Next

                If SyncStatus = SyncStatusEnum.Failed Then
                    bError = True
                    Continue For
                End If


                '------------------------------
                'Validation -- Bill Payment Method ID
                '------------------------------
                dvExcel = New DataView(dsExcel.Tables(0))
                ' Bill payment methods are checked in the same way: one lookup per distinct value,
                ' with every missing value logged.
                dtData = dvExcel.ToTable(True, "Bill Payment Method ID")

                Dim sbAcBillPaymentMethod = New System.Text.StringBuilder
                For Each dr1 As DataRow In dtData.Rows
                    Dim AcBillPaymentMethodID As String = dr1.Item("Bill Payment Method ID").ToString

                    If SmartIntegrationLib.IsExists_AcBillPaymentMethodID(AcBillPaymentMethodID, myDBConnection) = False Then
                        DoAddLog($"Bill Payment Method ID: {AcBillPaymentMethodID} not found.")

                        sbAcBillPaymentMethod.AppendLine($"Bill Payment Method ID: {AcBillPaymentMethodID} not found.")
                        SyncErrorLog.AppendLine($"Bill Payment Method ID: {AcBillPaymentMethodID} not found.")
                        SyncStatus = SyncStatusEnum.Failed
                        Continue For
                    End If
                Next

                If SyncStatus = SyncStatusEnum.Failed Then
                    bError = True
                    Continue For
                End If

                '------------------------------
                'Validation -- Stock & Uom
                '------------------------------
                dvExcel = New DataView(dsExcel.Tables(0))
                ' Stock and UOM are checked as a pair. The distinct rows are combinations, so one
                ' Stock ID used with two UOM IDs is checked twice, and each pair must exist for
                ' AcCompanyID.
                dtData = dvExcel.ToTable(True, "Stock ID", "UOM ID")

                Dim oSB As System.Text.StringBuilder = New System.Text.StringBuilder
                For Each dr1 As DataRow In dtData.Rows

                    Dim sStockID, sUomID As String
                    sStockID = dr1.Item("Stock ID").ToString
                    sUomID = dr1.Item("UOM ID").ToString

                    If SmartIntegrationLib.IsExists_StockID_UomID(AcCompanyID, sStockID, sUomID, myDBConnection) = False Then
                        DoAddLog($"Stock ID: {sStockID}; UOM ID: {sUomID} not found.")

                        oSB.AppendLine($"Stock ID: {sStockID}; UOM ID: {sUomID} not found.")
                        SyncErrorLog.AppendLine($"Stock ID: {sStockID}; UOM ID: {sUomID} not found.")
                        SyncStatus = SyncStatusEnum.Failed
                        Continue For
                    End If
                Next

                ' After this check, all four validations have passed, and only then does the file
                ' change any data.
                If SyncStatus = SyncStatusEnum.Failed Then
                    bError = True
                    Continue For
                End If

                '------------------------------
                'Sync Master Data
                '------------------------------
                SmartIntegrationLib.DoAddSalesmans((From row In dsExcel.Tables(0).Rows
                                                    Let r = CType(row, DataRow)
                                                    Select r.Field(Of String)("Salesman ID")).Distinct.ToList, myDBConnection)

                ' Salesmen and terms are added before any document is processed. The distinct
                ' values of the whole file are passed, including those of documents that are later
                ' skipped as existing or duplicate.
                SmartIntegrationLib.DoAddTerms((From row In dsExcel.Tables(0).Rows
                                                Let r = CType(row, DataRow)
                                                Select r.Field(Of String)("TERMS")).Distinct.ToList, myDBConnection)

                '------------------------------
                'Process Details
                '------------------------------
                Dim oAllDocumentNumber As List(Of String) = (From row In dsExcel.Tables(0).Rows Let r = CType(row, DataRow) Select r.Field(Of String)("Document Number")).Distinct.ToList

                ' iDocCountProcessed counts every document, including those that already exist or
                ' are skipped, so the progress text always reaches n of n.
                Dim iDocCountProcessed As Integer = 0
                Dim iDocCountTotal As Integer = oAllDocumentNumber.Count
                For Each sDocumentNumber As String In oAllDocumentNumber
                    iDocCountProcessed += 1

                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", sDocumentNumber, iDocCountProcessed.ToString("n0"), iDocCountTotal.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    ' A document for which IsExists_AcCusRefundNoteMID returns True is only
                    ' logged. It sets neither bError nor bFileError, so a file imported again
                    ' after a partial run can still be deleted.
                    If SmartIntegrationLib.IsExists_AcCusRefundNoteMID(sDocumentNumber, myDBConnection) = False Then

                        DoAddLog($"Creating New Document: {sDocumentNumber}")
                        Application.DoEvents()


                        Dim dvExcelMaster As New DataView(dsExcel.Tables(0))
                        ' The row filter is generated from a parameter through SymeTra rather than
                        ' by pasting the number into the text. The same cmdTemp script is reused
                        ' for the detail view below, so the header and the lines come from the
                        ' same sheet rows.
                        Dim cmdTemp As New SymeTra("[Document Number] = @DocumentNumber#s")
                        cmdTemp.SetParameter("DocumentNumber", sDocumentNumber, True)
                        dvExcelMaster.RowFilter = cmdTemp.GenerateScript(False)

                        Dim dtMaster As DataTable
                        ' Only header columns are copied here, and the first eleven of them are
                        ' the ones grouped on below. The e-invoice buyer columns travel along and
                        ' are taken from the first row of each group.
                        dtMaster = dvExcelMaster.ToTable(False, "Document Date", "Document Number",
                                                            "Document Number Original",
                                                            "Bill Payment Method ID",
                                                            "Customer ID",
                                                            "CompanyName", "Salesman ID", "TERMS",
                                                            "Document Reference", "Document Remark", "Location ID",
                                                            "EInvoiceRegName_Buyer", "EInvoiceRegTIN_Buyer",
                                                            "EInvoiceRegNumber_Buyer", "EInvoiceBuyerRegType",
                                                            "EInvoiceAddressLine0_Buyer", "EInvoiceAddressLine1_Buyer", "EInvoiceAddressLine2_Buyer",
                                                            "EInvoiceAddressCityName_Buyer", "AcEInvoiceAddressStateID_Buyer",
                                                            "AcEInvoiceAddressCountryID_Buyer",
                                                            "EInvoiceRegContactNumber_Buyer", "EInvoiceRegEmail_Buyer")

                        ' Grouping on the header fields collapses the header values repeated on
                        ' every line into one row. For example, three lines with identical header
                        ' fields give one group, but if one line has a different Customer ID there
                        ' are two groups and the document is skipped below. Differences that
                        ' appear only in the e-invoice columns do not create a second group.
                        dtMaster = (From row In dtMaster.AsEnumerable
                                    Group row By
                                        DocumentDate = CType(row("Document Date"), Object),
                                        DocumentNumber = CType(row("Document Number"), Object),
                                        DocumentNumberOriginal = CType(row("Document Number Original"), Object),
                                        BillPaymentMethodID = CType(row("Bill Payment Method ID"), Object),
                                        CustomerID = CType(row("Customer ID"), Object),
                                        CompanyName = CType(row("CompanyName"), Object),
                                        SalesmanID = CType(row("Salesman ID"), Object),
                                        Terms = CType(row("TERMS"), Object),
                                        DocumentReference = CType(row("Document Reference"), Object),
                                        DocumentRemark = CType(row("Document Remark"), Object),
                                        LocationID = CType(row("Location ID"), Object)
                                    Into grp = Group
                                    Select grp.First).CopyToDataTable

                        ' More than one header row means the sheet holds conflicting headers under
                        ' one number. The document is skipped and bError and bFileError are set;
                        ' bFileError keeps the file on disk. The remaining documents in the file are still processed.
                        If dtMaster.Rows.Count > 1 Then
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            DoAddLog($"Record skipped due to Duplicate Document Number within the Excel: {sDocumentNumber}")
                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                            Application.DoEvents()

                            bError = True
                            bFileError = True
                            ' This continues the document loop, so the next document number in the
                            ' same file is still processed.
                            Continue For
                        End If

                        ' After the duplicate check dtMaster holds exactly one row, so this loop
                        ' runs once per document.
                        For Each drMaster As DataRow In dtMaster.Rows
                            Dim Document_Date As String = drMaster("Document Date").ToString
                            Dim Document_Number_Original As String = drMaster("Document Number Original").ToString
                            Dim BillPayment_Method_ID As String = drMaster("Bill Payment Method ID").ToString
                            Dim Customer_ID As String = drMaster("Customer ID").ToString
                            Dim Salesman_ID As String = drMaster("Salesman ID").ToString
                            Dim Term_ID As String = drMaster("TERMS").ToString
                            Dim Reference As String = drMaster("Document Reference").ToString
                            Dim Remark As String = drMaster("Document Remark").ToString

                            ' These header values are only logged; DoCalculate receives dtMaster
                            ' itself.
                            DoAddLog($"Document Date: {Document_Date}")
                            DoAddLog($"Document Number Original: {Document_Number_Original}")
                            DoAddLog($"Bill Payment Method ID: {BillPayment_Method_ID}")
                            DoAddLog($"Customer ID : {Customer_ID}")
                            DoAddLog($"Salesman ID : {Salesman_ID}")
                            DoAddLog($"AcTerm ID : {Term_ID}")
                            DoAddLog($"Document Reference : {Reference}")
                            DoAddLog($"Document Remark : {Remark}")
                            Application.DoEvents()


                            Dim dvExcelDetail As New DataView(dsExcel.Tables(0))
                            dvExcelDetail.RowFilter = cmdTemp.GenerateScript(False)
                            Dim dtDetail As DataTable
                            ' Each matching sheet row becomes one detail line, in sheet order. No
                            ' grouping is done here, so repeated stock lines stay separate.
                            dtDetail = dvExcelDetail.ToTable(False, "Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification")


                            ' This loop writes each line to the log. The numbers parsed here stay
                            ' local to the loop, and DoCalculate receives dtDetail as it is.
                            Dim iItemNo As Integer = 0
                            For Each drMasterDetail As DataRow In dtDetail.Rows
                                iItemNo += 1
                                Dim sStockID As String = drMasterDetail("Stock ID").ToString
                                Dim sStockUomID As String = drMasterDetail("UOM ID").ToString
                                Dim sStockSupplierSKU As String = drMasterDetail("Item Remark 1").ToString
                                Dim nQuantity As Decimal = 0
                                Dim nUnitPrice As Decimal = 0
                                Dim nStockDiscount As Decimal = 0
                                Dim sTax As String = drMasterDetail("Tax").ToString
                                Dim isInclusive As Integer = 0
                                Dim taxAmt As Decimal = 0
                                Dim nAmount As Decimal = 0
                                Dim sClassification As String = drMasterDetail("Classification").ToString

                                ' A blank cell, or a DBNull whose ToString is empty, leaves the
                                ' default of zero. Any other text goes through Convert, so a
                                ' non-numeric value throws and the outer Catch ends the run.
                                If Not String.IsNullOrEmpty(drMasterDetail("TaxInclusive").ToString) Then
                                    isInclusive = Convert.ToInt32(drMasterDetail("TaxInclusive"))
                                End If

                                If Not String.IsNullOrEmpty(drMasterDetail("TaxAmt").ToString) Then
                                    taxAmt = Convert.ToDecimal(drMasterDetail("TaxAmt"))
                                End If

                                If Not String.IsNullOrEmpty(drMasterDetail("Quantity").ToString) Then
                                    nQuantity = Convert.ToDecimal(drMasterDetail("Quantity"))
                                End If
                                If Not String.IsNullOrEmpty(drMasterDetail("Unit Price").ToString) Then
                                    nUnitPrice = Convert.ToDecimal(drMasterDetail("Unit Price"))
                                End If
                                If Not String.IsNullOrEmpty(drMasterDetail("Discount").ToString) Then
                                    nStockDiscount = Convert.ToDecimal(drMasterDetail("Discount"))
                                End If
                                If Not String.IsNullOrEmpty(drMasterDetail("Amount").ToString) Then
                                    nAmount = Convert.ToDecimal(drMasterDetail("Amount"))
                                End If

                                DoAddLog($"   Item No: {iItemNo.ToString}")
                                DoAddLog($"   Stock ID: {sStockID}")
                                DoAddLog($"   UOM ID: {sStockUomID}")
                                DoAddLog($"   Item Remark 1 : {sStockSupplierSKU}")
                                ' In the log, quantity appears without decimals, while the money
                                ' values and the tax amount appear with two.
                                DoAddLog($"   Quantity : {nQuantity.ToString("N0")}")
                                DoAddLog($"   Unit Price : {nUnitPrice.ToString("N2")}")
                                DoAddLog($"   Discount : {nStockDiscount.ToString("N2")}")
                                DoAddLog($"   Tax : {sTax}")
                                DoAddLog($"   TaxAmt : {taxAmt.ToString("N2")}")
                                DoAddLog($"   Amount : {nAmount.ToString("N2")}")
                                DoAddLog($"   Classification : {sClassification}")

                                Application.DoEvents()
                            Next


                            ' A fresh header, detail list and payment object are created for each
                            ' document and handed to DoCalculate. The same objects then go to
                            ' DoSaveToDatabase, while DoPostingTransaction receives only the
                            ' header.
                            Dim ocRefundNoteM As AcCusRefundNoteM = New AcCusRefundNoteM
                            Dim ocRefundNoteD As List(Of AcCusRefundNoteD) = New List(Of AcCusRefundNoteD)
                            Dim ocRefundNotePay As AcCusRefundNotePay = New AcCusRefundNotePay
                            Dim sbErrCalculate As String = String.Empty

                            ' A False result turns the returned message into an exception. Nothing
                            ' inside the file loop catches it, so the whole run ends: documents
                            ' already saved and posted remain, and this file and all later files
                            ' stay in place.
                            If DoCalculate(dtMaster, dtDetail, ocRefundNoteM, ocRefundNoteD, ocRefundNotePay,
                                   objSmartIni, clsEInvoice, sbErrCalculate) = False Then
                                Throw New Exception(sbErrCalculate)
                            End If



                            'Save to Database
                            lblProgress.Text = String.Format("Saving document: {0}...", sDocumentNumber)
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()
                            Dim sbErrSaveDB As String = String.Empty
                            ' Saving runs only after calculation has succeeded, and dtMaster is
                            ' passed along as well. A failure here also ends the whole run.
                            If DoSaveToDatabase(ocRefundNoteM, ocRefundNoteD, ocRefundNotePay, sbErrSaveDB, dtMaster) = False Then
                                Throw New Exception(sbErrSaveDB)
                            End If

                            'Posting of processed document
                            lblProgress.Text = String.Format("Posting document: {0}...", sDocumentNumber)
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()
                            Dim sbErrPosting As String = String.Empty
                            ' Posting runs only after saving, so a posting failure ends the run
                            ' with this document already saved.
                            If DoPostingTransaction(ocRefundNoteM, sbErrPosting) = False Then
                                Throw New Exception(sbErrPosting)
                            End If

                        Next

                    Else
                        DoAddLog($"Record skipped due to Document already exists: {sDocumentNumber}")
                        Application.DoEvents()
                    End If
                Next


                ' bFileError is cleared for each file. A file with a skipped duplicate is not
                ' deleted; later clean files still are.
                Try
                    'step 1. check for any errors.
                    If bFileError = False Then
                        ' Deletion happens only after every document in the file has been handled.
                        ' A failed delete is only logged and does not set bError, so the run can
                        ' still report success.
                        IO.File.Delete(IncomingFile)
                    End If
                Catch ex As Exception
                    DoAddLog(ex.Message)
                    Application.DoEvents()
                End Try

            Next

            'Completed without error
            If bError = False Then
                ' bError is set only by validation failures and duplicate headers; exceptions skip
                ' this block entirely and go to the outer Catch.
                lblProgress.Text = "Process completed."
                Application.DoEvents()

                ' A run with no skipped duplicates and no files skipped by validation reports
                ' success.
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."

                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' This is reached when listing the directory, reading a file, converting a value, or
            ' calculating, saving or posting throws. The message is added to SyncErrorLog, and no
            ' remaining file is processed.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

#End Region


End Class
