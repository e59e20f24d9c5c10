' Imports cash sales from spreadsheet files in the import folder into the AcCSM, AcCSD and
' AcCSMPayment tables, then posts each one. DoSyncData walks the sorted files. Each workbook must
' give a header, an item and a payment table, whose columns IsValidExcelColumns checks against the
' lists that DoInit_ExpectedColumnList fills. Once the location, customer and payment-code lookups
' pass, each document number not yet in the database goes to DoCalculate, which builds the header,
' item and payment objects and their totals. DoSaveToDatabase then writes them and
' DoPostingTransaction posts them, and the file is moved to the Processed or Error subfolder while
' SyncStatus records the outcome.
Imports ValbeRo.EldeNix.DynaMod.Models
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text

''' <summary>
''' An instance keeps state between its calls. DoSyncData replaces myConnection on each pass and
''' DoCalculate reads it later. DoSyncData also fills the three expected-column lists at its start,
''' and IsValidExcelColumns reads them.
''' </summary>
Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_CASH_SALES
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' DoSyncData replaces this with a connection to the task's database. DoCalculate hands it to
    ''' AcCustomer and to the tax-code adapter, and the adapter's Fill opens and closes a closed
    ''' connection by itself. GetPaymentType and GetAcPayment each declare a local connection of the
    ''' same name, which hides this field inside them.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' These are the buyer registration types accepted from the header sheet. DoCalculate trims and
    ''' upper-cases the cell before the check, so " passport " passes as PASSPORT, and a blank cell
    ''' skips the check and takes the customer's type. The same list is joined into the error text,
    ''' which reads "NRIC, PASSPORT, BRN, ARMY".
    ''' </summary>
    Private ReadOnly FValidEInvoiceRegTypeList As List(Of String) =
        New List(Of String) From {"NRIC", "PASSPORT", "BRN", "ARMY"}

    ''' <summary>
    ''' Only forwards the trigger method to the base class. This class adds nothing of its own at
    ''' this step.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Columns the header sheet, the workbook's first table, must have. It holds the same names as
    ''' the header column array in DoSyncData, so once the layout check passes, the ToTable call
    ''' there finds every column it asks for.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Columns the item sheet, the second table, must have. It covers every name in the item column
    ''' array in DoSyncData, plus DocumentNo, which the row filter on that sheet compares against.
    ''' </summary>
    Private FExpectedColumnList_AcCSD As New List(Of String)
    ''' <summary>
    ''' Columns the payment sheet, the third table, must have. The row filter needs DocumentNo and
    ''' the lookup step reads AcPaymentCode. ItemNo is required here, but DoCalculate numbers the
    ''' payments with its own counter and never reads this column.
    ''' </summary>
    Private FExpectedColumnList_Payment As New List(Of String)

    ''' <summary>
    ''' Tags the task with its integration-task enum value. No other state is set until DoSyncData
    ''' runs.
    ''' </summary>
    Public Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.RENDATIX_IMPORT_CUS_CASH_SALES
    End Sub

    ''' <summary>
    ''' Runs one import pass over every matching file. For each file it checks the layout, then the
    ''' location, customer and payment-code lookups, then imports each document number not yet
    ''' stored, and last moves the file. A lookup failure leaves the file where it is. An exception
    ''' from any document ends the whole pass in the outer Catch, and the current file and all later
    ''' ones stay unprocessed and unmoved.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        Dim paramSyncTime_Start = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim paramSyncDocCount As Integer = 0

        ' Fills the three lists that IsValidExcelColumns compares each workbook against, so it has
        ' to run before the file loop.
        DoInit_ExpectedColumnList()

        ' Kept in the class field so that DoCalculate, called later for each document, reads
        ' customers and tax codes from this same database.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        ' The settings cache is refreshed before the setting object on the next line is built. The
        ' setting and the e-invoice client are then made once and passed to DoCalculate for every
        ' document of every file in this pass. These three calls sit before the Try, so a failure
        ' here leaves the method without passing through the Catch that sets Failed.
        Call SmartCompanySystemSettingCache.Instance(AcCompanyID, myConnection).DoRefreshData(AcCompanyID, myConnection)
        Dim mySyncSetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            Dim mgr As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            Dim ifileno As Integer = 0
            Dim itotfile As Integer = 0
            ' Remembers that some file in the pass failed. SyncStatus is reset at the start of
            ' each file and alone could not carry that to the end.
            Dim bFailedFile As Boolean = False

            ' ImportPath is both the folder searched and the parent of the Error and Processed
            ' folders. The search below is top-directory only, so files already moved into those
            ' subfolders are not read again by later passes.
            Dim slogfile As String = ImportPath
            ' Passed to Directory.GetFiles as its search pattern, so any wildcards in it decide
            ' which files are picked up.
            Dim sSearch As String = FileFormatFileName
            ' Both target folders sit under the import folder and are created the first time a
            ' file has to go there.
            Dim spathError As String = Path.Combine(slogfile, "Error")
            Dim spathProcessed As String = Path.Combine(slogfile, "Processed")

            ' Throws when ImportPath does not exist. The outer Catch then marks the pass Failed
            ' with that message, and no file is read.
            Dim tabfile() As String = Directory.GetFiles(slogfile, sSearch, SearchOption.TopDirectoryOnly)
            ' Files are handled in the default string order of their full paths, so for example
            ' CS_001.xlsx is read before CS_002.xlsx. This also fixes the order in which documents
            ' of different files are saved.
            Array.Sort(tabfile)

            itotfile = tabfile.Length
            ' The progress bar counts files and takes one step per file, however many documents a
            ' file holds.
            pbarMaster.Properties.Maximum = itotfile
            pbarMaster.Position = 0

            For Each sFile In tabfile
                ' At this point SyncStatus still holds the previous file's result. A lookup
                ' failure or failed move in that file is copied into bFailedFile before the reset
                ' below wipes it.
                If SyncStatus = SyncStatusEnum.Failed Then bFailedFile = True
                ' Reset for each file, so a failed lookup in one file does not stop the next
                ' file.
                SyncStatus = SyncStatusEnum.Success
                ifileno += 1
                paramSyncDocCount = paramSyncDocCount + 1

                ' The label text doubles as the log line. For the second of five files it ends in
                ' [2/5 files].
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", sFile, ifileno.ToString("n0"), itotfile.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' DoEvents lets the window repaint the label and progress bar while this loop
                ' keeps the UI thread busy. The same call follows each later status update for the
                ' same reason.
                Application.DoEvents()

                ' Holds the layout-error text of this one file only. A new builder is made for
                ' each file, so messages never carry over.
                Dim messageForUpdateJournalBase As New StringBuilder

                Dim xls As New SmartExcelLib
                ' The workbook's sheets become the tables of DatasetForProcessing. The code below
                ' treats Tables(0) as document headers, Tables(1) as items and Tables(2) as
                ' payments, linked by DocumentNo.
                Call xls.DoImportFile(sFile, True, True)
                Dim dsExcelImported As DataSet = xls.DatasetForProcessing

                Dim ColumnsNotFound As New List(Of String)
                ' On a bad layout the missing names go to both the journal message and
                ' SyncErrorLog. The file is then moved to Error, never reaches the lookup or
                ' save steps, and makes the run Failed.
                If IsValidExcelColumns(dsExcelImported, ColumnsNotFound) = False Then
                    messageForUpdateJournalBase.AppendLine()
                    messageForUpdateJournalBase.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sFile, vbCrLf))
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sFile, vbCrLf))

                    ' Every missing name is listed. A name missing from more than one sheet, such
                    ' as DocumentNo, appears once for each sheet that lacks it.
                    For Each sColumnName In ColumnsNotFound
                        messageForUpdateJournalBase.AppendLine(String.Format("{0}", sColumnName))
                        SyncErrorLog.AppendLine(String.Format("{0}", sColumnName))
                    Next

                    DoAddLog(messageForUpdateJournalBase.ToString)

                    ' The Error folder is created on first need, so a pass with no bad layouts
                    ' never creates it.
                    If (Not Directory.Exists(spathError)) Then
                        Call Directory.CreateDirectory(spathError)
                    End If
                    Try
                        ' Overwrite is on, so a file of the same name already in Error is
                        ' replaced. If the copy succeeds and the delete fails, the file stays in
                        ' the import folder as well and is read again on the next pass.
                        Call File.Copy(sFile, Path.Combine(spathError, Path.GetFileName(sFile)), True)
                        Call File.Delete(sFile)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", spathError, ex.Message))
                    End Try
                    ' A layout failure never touches SyncStatus, so the failure is recorded here
                    ' directly. The 57 check would not catch it.
                    bFailedFile = True
                    Continue For
                End If

                'Check AcLocationID
                Dim dv_AcLocationID As New DataView(dsExcelImported.Tables(0))
                ' ToTable with True returns distinct values only, so each location is looked up
                ' once however many headers use it. For example, 50 headers spread over 2
                ' locations cost 2 lookups.
                Dim dt_AcLocationID As DataTable = dv_AcLocationID.ToTable(True, "AcLocationID")
                Dim errLog_AcLocationID As New Text.StringBuilder

                ' All distinct values are checked before the file is given up, so every missing
                ' location of the file is logged, not only the first.
                For Each dtLoop_AcLocationID_Row As DataRow In dt_AcLocationID.Rows
                    Dim cLoop_AcLocationID As String = dtLoop_AcLocationID_Row("AcLocationID").ToString()
                    If SmartIntegrationLib.IsLocationExists(cLoop_AcLocationID, myDBConnection) = False Then
                        DoAddLog(String.Format("Location ID: {0} not found.", cLoop_AcLocationID))
                        errLog_AcLocationID.AppendLine(String.Format("Location ID: {0} not found.", cLoop_AcLocationID))
                        SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", cLoop_AcLocationID))
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' The file is neither moved nor imported and stays in the import folder. The
                ' customer and payment-code checks do not run, so a file with both a bad location
                ' and a bad customer reports only the location.
                If SyncStatus = SyncStatusEnum.Failed Then
                    Continue For
                End If

                'Check AcCustomerID
                Dim dv_AcCustomerID As New DataView(dsExcelImported.Tables(0))
                ' Customers are checked the same way, from the header sheet, once per distinct ID.
                Dim dt_AcCustomerID As DataTable = dv_AcCustomerID.ToTable(True, "AcCustomerID")
                Dim errLog_AcCustomerID As New Text.StringBuilder

                For Each dtLoop_AcCustomerID_Row As DataRow In dt_AcCustomerID.Rows
                    Dim cLoop_AcCustomerID As String = dtLoop_AcCustomerID_Row("AcCustomerID").ToString()
                    If SmartIntegrationLib.IsExists_AcCustomerID(cLoop_AcCustomerID, myDBConnection) = False Then
                        DoAddLog(String.Format("Customer ID: {0} not found.", cLoop_AcCustomerID))
                        errLog_AcCustomerID.AppendLine(String.Format("Customer ID: {0} not found.", cLoop_AcCustomerID))
                        SyncErrorLog.AppendLine(String.Format("Customer ID: {0} not found.", cLoop_AcCustomerID))
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next
                If SyncStatus = SyncStatusEnum.Failed Then
                    Continue For
                End If

                'Check AcPaymentCode
                Dim dv_AcPaymentCode As New DataView(dsExcelImported.Tables(2))
                ' Payment codes come from the third table, the payment sheet, not from the
                ' headers.
                Dim dt_AcPaymentCode As DataTable = dv_AcPaymentCode.ToTable(True, "AcPaymentCode")
                Dim errLog_AcPaymentCode As New Text.StringBuilder

                ' Each distinct code is checked once for the whole file, across all of its
                ' documents.
                For Each dtLoop_AcPaymentCode_Row As DataRow In dt_AcPaymentCode.Rows
                    Dim cLoop_AcPaymentCode As String = dtLoop_AcPaymentCode_Row("AcPaymentCode").ToString()
                    If SmartIntegrationLib.IsExists_AcPaymentCode(cLoop_AcPaymentCode, myDBConnection) = False Then
                        DoAddLog(String.Format("Payment Code: {0} not found.", cLoop_AcPaymentCode))
                        errLog_AcPaymentCode.AppendLine(String.Format("Payment Code: {0} not found.", cLoop_AcPaymentCode))
                        SyncErrorLog.AppendLine(String.Format("Payment Code: {0} not found.", cLoop_AcPaymentCode))
                        SyncStatus = SyncStatusEnum.Failed
                    End If
                Next
                ' Documents are written only once control gets past this point, which means all
                ' three lookups passed for the whole file.
                If SyncStatus = SyncStatusEnum.Failed Then
                    Continue For
                End If

                ' Document numbers come from the header sheet only, so an item or payment row
                ' whose number has no header row is never imported. Distinct removes repeats, so a
                ' number that appears on several header rows is processed once at this level.
                Dim distinctDocNoList As List(Of String) = (From row As DataRow In dsExcelImported.Tables(0).Rows
                                                            Select row.Field(Of String)("DocumentNo")
                                                 ).Distinct().ToList()

                Dim itotdoc As Integer = 0
                ' Used only for the progress label, as in [3/12 documents].
                Dim itotdocCount As Integer = distinctDocNoList.Count
                ' Collects the payment-mismatch messages of this file, so they can be logged again
                ' together after its last document.
                Dim messageSkippedDetails As New StringBuilder

                For Each cDocNo As String In distinctDocNoList
                    itotdoc = itotdoc + 1
                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", cDocNo, itotdoc.ToString("n0"), itotdocCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    ' An existing number is skipped, not updated. Running the same file twice
                    ' therefore adds only the numbers that are still missing.
                    If SmartIntegrationLib.IsExists_CusCashSalesDocumentNo(cDocNo, myDBConnection) = False Then
                        DoAddLog(String.Format("Creating New Document: {0}", cDocNo))
                        Application.DoEvents()

                        Dim dv_CSM As New DataView(dsExcelImported.Tables(0))
                        ' The filter text is built once from this template and this document
                        ' number. It is reused for the item and payment views below, which works
                        ' because DocumentNo is a required column on all three sheets.
                        Dim cmm_CSM As New SymeTra("[DocumentNo] = @DocumentNo#s")
                        cmm_CSM.SetParameter("DocumentNo", cDocNo, True)
                        dv_CSM.RowFilter = cmm_CSM.GenerateScript(False)

                        ' These names match FExpectedColumnList one for one in a different order.
                        ' A name added here must also go there, or ToTable throws on a sheet that
                        ' lacks it instead of the file being reported as a bad layout.
                        Dim columnsList_acCSM As String() = {
                            "DocumentNo",
                            "AcLocationID",
                            "AcTerminalID",
                            "AcCustomerID",
                            "DocumentDate",
                            "AcPersonalID",
                            "AmountCentBalance",
                            "AmountServiceCharge",
                            "DocumentRemark",
                            "RefundReceiptNo",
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
                            "EInvoiceRegContactNumber_Buyer"
                        }
                        ' False keeps every matching header row, duplicates included, with just
                        ' the listed columns. The loop below runs once for each header row that
                        ' carries this number, and each pass gives the whole table to DoCalculate.
                        Dim dt_CSM As DataTable = dv_CSM.ToTable(False, columnsList_acCSM)

                        ' dt_CSM is the same table later passed to DoCalculate. The edits this
                        ' loop makes to the row therefore reach the document that gets built.
                        For Each drLoop_ACCSM As DataRow In dt_CSM.Rows

                            Dim cLoop_DocumentDate As String = drLoop_ACCSM("DocumentDate").ToString()
                            Dim cLoop_AcCustomerID As String = drLoop_ACCSM("AcCustomerID").ToString()
                            Dim cLoop_DocumentRemark As String = drLoop_ACCSM("DocumentRemark").ToString()
                            Dim cLoop_RefundReceiptNo As String = drLoop_ACCSM("RefundReceiptNo").ToString()
                            DoAddLog(String.Format("Creating New Document: {0}; Document Date: {1}; Refund Receipt No: {2}; Document Remark: {3}", cDocNo, cLoop_DocumentDate, cLoop_RefundReceiptNo, cLoop_DocumentRemark))
                            Application.DoEvents()

                            'Disallow RefundReceiptNo length greater than 20
                            Dim cRefundReceiptNo As String = cLoop_RefundReceiptNo
                            ' A 25-character number keeps its first 20 characters, and the row is
                            ' updated. The warning then shows the shortened value, not the
                            ' original.
                            If cRefundReceiptNo.Length > 20 Then
                                cRefundReceiptNo = cRefundReceiptNo.Substring(0, 20)
                                DoAddLog(String.Format("Warning: Refund Receipt No: {0} truncated to 20 characters.", cRefundReceiptNo))
                                drLoop_ACCSM("RefundReceiptNo") = cRefundReceiptNo
                            End If

                            ' Checked after truncation. A "0" is blanked in the row, so
                            ' DoCalculate sees an empty refund number and gives the document type
                            ' 01 rather than 04.
                            If cRefundReceiptNo.Equals("0") Then
                                drLoop_ACCSM("RefundReceiptNo") = String.Empty
                            End If

                            Application.DoEvents()

                            Dim dv_CSD As New DataView(dsExcelImported.Tables(1))
                            ' Same filter as the header view, so only items whose DocumentNo
                            ' equals this number remain.
                            dv_CSD.RowFilter = cmm_CSM.GenerateScript(False)
                            ' Count is the filtered row count, so the log shows this document's
                            ' items, not the whole sheet.
                            DoAddLog(String.Format("   Adding Items: {0} records...", dv_CSD.Count.ToString()))
                            Application.DoEvents()

                            ' ItemTotal is copied along, but DoCalculate works out its own line
                            ' total from price, quantity and discount and never reads this column.
                            Dim columnsList_acCSD As String() = {
                                "AcStockID",
                                "AcStockUOMID",
                                "ItemNotes",
                                "ItemQuantity",
                                "ItemPrice",
                                "ItemDiscountAmount",
                                "ItemTotal",
                                "TaxType",
                                "ItemTaxAmount",
                                "AcEInvoiceItemClassificationID",
                                "AcEInvoiceItemTaxTypeID"
                            }

                            ' AcStockID and AcStockUOMID are required here and are in
                            ' FExpectedColumnList_AcCSD, so the layout check above has
                            ' already ensured they exist.
                            Dim dt_CSD As DataTable = dv_CSD.ToTable(False, columnsList_acCSD)
                            ' Payments are filtered by the same number. Only AcPaymentCode and
                            ' Amount are copied into the table handed to DoCalculate.
                            Dim dv_CSMPayment As New DataView(dsExcelImported.Tables(2))
                            dv_CSMPayment.RowFilter = cmm_CSM.GenerateScript(False)
                            DoAddLog(String.Format("   Adding Payments: {0} records...", dv_CSMPayment.Count.ToString()))
                            Application.DoEvents()

                            Dim columnsList_acCSMPayment As String() = {
                                "AcPaymentCode",
                                "Amount"
                            }

                            Dim dt_CSMPayment As DataTable = dv_CSMPayment.ToTable(False, columnsList_acCSMPayment)

                            ' Empty targets that DoCalculate fills through its ByRef parameters.
                            ' If it fails before assigning them, they stay as created here when
                            ' the totals below are compared.
                            Dim myCusCashSales_CSM As New AcCSM
                            Dim myCusCashSales_CSD_List As New List(Of AcCSD)
                            Dim myCusCashSales_CSMPayment_List As New List(Of AcCSMPayment)
                            Dim blnCalResult As Boolean = False
                            Dim paramError As String = String.Empty

                            ' DoCalculate catches its own exceptions. A failure comes back as
                            ' False with the message in paramError, and the code below decides
                            ' what to do with it.
                            blnCalResult = DoCalculate(dt_CSM, dt_CSD, dt_CSMPayment,
                                                       myCusCashSales_CSM, myCusCashSales_CSD_List, myCusCashSales_CSMPayment_List,
                                                       mySyncSetting, myEInvoiceApiClient, paramError)

                            Dim decAmountBill As Decimal = 0D
                            Dim decAmountPayment As Decimal = 0D
                            ' DoCalculate folds the cent balance into AmountNet through a
                            ' round-cent item and then sets AmountCentBalance to 0, so the bill
                            ' equals AmountNet. For example, items of 10.00 and 5.50 with a cent
                            ' balance of -0.05 give a bill of 15.45, and payments totalling 15.45
                            ' let the document through.
                            decAmountBill = myCusCashSales_CSM.AmountNet +
                                myCusCashSales_CSM.AmountCentBalance
                            decAmountPayment = myCusCashSales_CSMPayment_List.Sum(Function(x) x.Amount)
                            ' The comparison is exact to the last decimal, so 15.45 against 15.44
                            ' skips the document. blnCalResult is only checked inside this branch,
                            ' so a failed calculation whose totals differ is logged as a skip
                            ' rather than raised.
                            If decAmountBill = decAmountPayment Then
                                If blnCalResult = False Then
                                    ' Throwing here leaves both the document loop and the file
                                    ' loop for the outer Catch. No later document or file is
                                    ' processed in this pass, and the current file is not moved.
                                    Throw New Exception(paramError)
                                End If

                                lblProgress.Text = String.Format("Saving document: {0}...", cDocNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim paramSaveError As String = String.Empty
                                ' Header, items and payments are written together. A save error,
                                ' too, ends the pass through the outer Catch.
                                If DoSaveToDatabase(myCusCashSales_CSM,
                                                myCusCashSales_CSD_List,
                                                myCusCashSales_CSMPayment_List, paramSaveError) = False Then
                                    Throw New Exception(paramSaveError)
                                End If


                                lblProgress.Text = String.Format("Posting document: {0}...", cDocNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim paramPostError As String = String.Empty
                                ' Posting runs only after the save returned True, on a separate
                                ' connection outside the save's transaction. If posting fails, the
                                ' saved rows stay, and a later pass skips this number as already
                                ' existing.
                                If DoPostingTransaction(myCusCashSales_CSM, paramPostError) = False Then
                                    Throw New Exception(paramPostError)
                                End If

                            Else
                                ' Both amounts are shown with two decimals, for example a payment
                                ' of 15.40 against a bill of 15.45.
                                Dim msgSkipDocNo = String.Format("{0} Record skipped due to total payment amount {1} does not match bill amount {2}",
                                                            cDocNo, decAmountPayment.ToString("F2"), decAmountBill.ToString("F2"))
                                DoAddLog(msgSkipDocNo)
                                messageSkippedDetails.AppendLine(msgSkipDocNo)
                                Application.DoEvents()
                            End If
                        Next
                    Else
                        ' Already-existing numbers are only logged. They do not change SyncStatus
                        ' or stop the file from being moved.
                        DoAddLog(String.Format("Record skipped due to Document already exists: {0}", cDocNo))
                        Application.DoEvents()

                    End If

                Next
                ' Mismatch skips are repeated as one block at the end of the file, but they do not
                ' change SyncStatus, and the file still moves to Processed.
                If messageSkippedDetails.Length > 0 Then
                    DoAddLog(messageSkippedDetails.ToString)
                End If

                ' Reached only when all three lookups passed and no document threw. The file moves
                ' even if some of its documents were skipped as existing or for a payment
                ' mismatch.
                If (Not Directory.Exists(spathProcessed)) Then
                    Call Directory.CreateDirectory(spathProcessed)
                End If
                Try
                    ' Same copy-then-delete move as for Error. A failure here is logged with
                    ' SyncErrorLog too, and fails the run.
                    Call File.Copy(sFile, Path.Combine(spathProcessed, Path.GetFileName(sFile)), True)
                    Call File.Delete(sFile)
                Catch ex As Exception
                    DoAddLog(ex.Message)
                    SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", spathProcessed, ex.Message))
                    SyncStatus = SyncStatusEnum.Failed
                    Application.DoEvents()
                End Try
            Next

            lblProgress.Text = "Process completed."
            Application.DoEvents()

            ' A file left in place by a failed lookup, or a failed move to Processed, makes the
            ' run Failed.
            If bFailedFile Then SyncStatus = SyncStatusEnum.Failed
        Catch ex As Exception
            ' Any exception not handled inside the loop lands here, including the ones thrown for
            ' a single document. Its message goes to SyncErrorLog and the pass is marked Failed.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Turns the filtered header, item and payment tables of one document into AcCSM, AcCSD and
    ''' AcCSMPayment objects and works out all header totals. Each header row builds a new set of
    ''' objects and overwrites the ByRef outputs, so with several header rows the last row's set is
    ''' returned. Any exception, such as an unparsable date or quantity, is caught and returned as
    ''' False with its message in paramError.
    ''' </summary>
    Private Function DoCalculate(paramCSM As DataTable, paramCSD As DataTable, paramCSMPayment As DataTable,
                   ByRef paramAcCSM As AcCSM, ByRef paramAcCSD As List(Of AcCSD), ByRef paramAcCSMPayment As List(Of AcCSMPayment),
                   paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        Dim mlngResult As Boolean = False

        Try

            ' The create and edit fields of the header and of every item get this user name and
            ' one shared timestamp, taken once here.
            Dim cUserName As String = "SMART"
            Dim dtmCurrent As DateTime = Now

            For Each drLoop_acCSM As DataRow In paramCSM.Rows

                'Extract Value from DocMaster
                Dim cLoopAcCompanyID As String = AcCompanyID
                Dim cLoop_DocumentNo As String = drLoop_acCSM("DocumentNo").ToString()
                Dim cLoop_AcLocationID As String = drLoop_acCSM("AcLocationID").ToString()
                Dim cLoop_AcTerminalID As String = drLoop_acCSM("AcTerminalID").ToString()
                Dim cLoop_AcCustomerID As String = drLoop_acCSM("AcCustomerID").ToString()
                ' Always NA, so the header and every item get NA as the salesman, whatever the
                ' sheet holds.
                Dim cLoop_AcSalesmanID As String = "NA"
                ' The cell text must be exactly a four-digit year, a two-digit month and a
                ' two-digit day joined by dashes. Any other text throws and the method returns
                ' False. The parsed value has no time part.
                Dim dLoop_DocumentDateTime As Date = Date.ParseExact(drLoop_acCSM("DocumentDate").ToString(), "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                Dim cLoop_AcPersonalID As String = drLoop_acCSM("AcPersonalID").ToString()
                Dim cLoop_AmountCentBalance As String = drLoop_acCSM("AmountCentBalance").ToString()
                Dim decLoop_AmountCentBalance As Decimal = 0D

                ' A blank or unparsable cent balance becomes 0, which later means no round-cent
                ' item is added. Unlike the item quantities below, this field never fails the
                ' calculation.
                If Decimal.TryParse(cLoop_AmountCentBalance, decLoop_AmountCentBalance) = False Then
                    decLoop_AmountCentBalance = 0D
                End If

                Dim cLoop_AmountServiceCharge As String = drLoop_acCSM("AmountServiceCharge").ToString()
                Dim decLoop_AmountServiceCharge As Decimal = 0D

                ' Service charge follows the same rule, and the value is added into AmountNet
                ' further down.
                If Decimal.TryParse(cLoop_AmountServiceCharge, decLoop_AmountServiceCharge) = False Then
                    decLoop_AmountServiceCharge = 0D
                End If

                Dim cLoop_DocumentRemark As String = drLoop_acCSM("DocumentRemark").ToString()
                Dim cLoop_RefundReceiptNo As String = drLoop_acCSM("RefundReceiptNo").ToString()

                Dim cLoop_EInvoiceRegName_Buyer As String = drLoop_acCSM("EInvoiceRegName_Buyer").ToString().Trim()
                Dim cLoop_EInvoiceRegTIN_Buyer As String = drLoop_acCSM("EInvoiceRegTIN_Buyer").ToString().Trim()
                Dim cLoop_EInvoiceRegNumber_Buyer As String = drLoop_acCSM("EInvoiceRegNumber_Buyer").ToString().Trim()
                ' Trimmed and upper-cased before the check, so the type stored on the header is
                ' always the upper-case form.
                Dim cLoop_EInvoiceBuyerRegType As String = drLoop_acCSM("EInvoiceBuyerRegType").ToString().Trim().ToUpperInvariant() ' NRIC BRN PASSPORT ARMY
                ' Blank is allowed and falls back to the customer's registration type further
                ' down. A non-blank value outside the list throws, and the document fails with the
                ' message built here.
                If Not String.IsNullOrEmpty(cLoop_EInvoiceBuyerRegType) Then
                    If Not FValidEInvoiceRegTypeList.Contains(cLoop_EInvoiceBuyerRegType) Then
                        Throw New Exception(
                            String.Format(
                                "Document No: {0}; Invalid E-Invoice Buyer Registration Type [{1}]. Valid values are: {2}.",
                                cLoop_DocumentNo, drLoop_acCSM("EInvoiceBuyerRegType").ToString().Trim(),
                                String.Join(", ", FValidEInvoiceRegTypeList)))
                    End If
                End If
                Dim cLoop_EInvoiceRegSSTNumber_Buyer As String = drLoop_acCSM("EInvoiceRegSSTNumber_Buyer").ToString().Trim()
                Dim cLoop_EInvoiceRegEmail_Buyer As String = drLoop_acCSM("EInvoiceRegEmail_Buyer").ToString().Trim()
                Dim cLoop_EInvoiceAddressLine0_Buyer As String = drLoop_acCSM("EInvoiceAddressLine0_Buyer").ToString().Trim()
                Dim cLoop_EInvoiceAddressLine1_Buyer As String = drLoop_acCSM("EInvoiceAddressLine1_Buyer").ToString().Trim()
                Dim cLoop_EInvoiceAddressLine2_Buyer As String = drLoop_acCSM("EInvoiceAddressLine2_Buyer").ToString().Trim()
                Dim cLoop_EInvoiceAddressPostalZone_Buyer As String = drLoop_acCSM("EInvoiceAddressPostalZone_Buyer").ToString().Trim()
                Dim cLoop_EInvoiceAddressCityName_Buyer As String = drLoop_acCSM("EInvoiceAddressCityName_Buyer").ToString().Trim()
                Dim cLoop_AcEInvoiceAddressStateID_Buyer As String = drLoop_acCSM("AcEInvoiceAddressStateID_Buyer").ToString().Trim()
                Dim cLoop_AcEInvoiceAddressCountryID_Buyer As String = drLoop_acCSM("AcEInvoiceAddressCountryID_Buyer").ToString().Trim()
                Dim cLoop_EInvoiceRegContactNumber_Buyer As String = drLoop_acCSM("EInvoiceRegContactNumber_Buyer").ToString().Trim()

                Dim myAcCSM As New AcCSM
                Dim myAcCSD As New List(Of AcCSD)
                Dim myAcCSMPayment As New List(Of AcCSMPayment)

                Dim SyncSettings As SmartCompanySystemSetting = paramCompanySetting
                Dim EInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' Loaded once for each header row from the customer ID. Its ship-to and e-invoice
                ' fields are the fallback wherever a sheet cell is blank.
                Dim paramDocMaster_Customer As New AcCustomer(cLoop_AcCustomerID, myConnection)
                myAcCSM.DocumentNo = cLoop_DocumentNo
                myAcCSM.AcCompanyID = cLoopAcCompanyID
                myAcCSM.AcLocationID = cLoop_AcLocationID
                myAcCSM.AcTerminalID = cLoop_AcTerminalID
                myAcCSM.AcCustomerID = cLoop_AcCustomerID
                If Not String.IsNullOrEmpty(cLoop_AcSalesmanID) Then
                    myAcCSM.AcSalesmanID = cLoop_AcSalesmanID
                Else
                    myAcCSM.AcSalesmanID = "NA"
                End If

                ' Date and time get the same parsed value, so the stored time is midnight.
                myAcCSM.DocumentDate = dLoop_DocumentDateTime
                myAcCSM.DocumentTime = dLoop_DocumentDateTime
                myAcCSM.DocumentStatus = "C"
                myAcCSM.AcPersonalID = cLoop_AcPersonalID
                myAcCSM.DocumentRemark = cLoop_DocumentRemark
                myAcCSM.RefundReceiptNo = cLoop_RefundReceiptNo

                myAcCSM.TableNo = String.Empty
                myAcCSM.PaxCount = 0
                myAcCSM.ShipToRemark = String.Empty
                myAcCSM.ShipToShipVia = String.Empty
                ' Ship-to details are copied from the customer master and never from the sheet.
                myAcCSM.ShipToAddress1 = paramDocMaster_Customer.ShipToAddress1
                myAcCSM.ShipToAddress2 = paramDocMaster_Customer.ShipToAddress2
                myAcCSM.ShipToAddress3 = paramDocMaster_Customer.ShipToAddress3
                myAcCSM.ShipToAddress4 = paramDocMaster_Customer.ShipToAddress4
                myAcCSM.ShipToPhone1 = paramDocMaster_Customer.ShipToPhone1
                myAcCSM.ShipToPhone2 = paramDocMaster_Customer.ShipToPhone2
                myAcCSM.ShipToFax = paramDocMaster_Customer.ShipToFax
                myAcCSM.ShipToContact1 = paramDocMaster_Customer.ShipToContact1
                myAcCSM.ShipToContact2 = paramDocMaster_Customer.ShipToContact2
                myAcCSM.ShipToAttention = paramDocMaster_Customer.ShipToAttention


                myAcCSM.CreateBy = cUserName
                myAcCSM.CreateDate = dtmCurrent
                myAcCSM.EditBy = cUserName
                myAcCSM.EditDate = dtmCurrent
                myAcCSM.Stamp = 0
                myAcCSM.AcCountryID = String.Empty

                myAcCSM.IsEnableGST = "N"

                ' Department, job and the control account numbers come from the company settings
                ' that the whole pass shares.
                myAcCSM.AcAccountDepartmentID = SyncSettings.AcAccountDepartmentID
                myAcCSM.AcAccountJobID = SyncSettings.AcAccountJobID

                myAcCSM.AccountNoBankCharge = SyncSettings.AccountNoBankCharge
                myAcCSM.AccountNoServiceCharge = SyncSettings.AccountNoServiceCharge
                myAcCSM.AccountNoRoundCent = SyncSettings.AccountNoRoundCent
                myAcCSM.AccountNoOtherBalance = SyncSettings.AccountNoOtherBalance
                myAcCSM.AccountNoSalesCashCollect = SyncSettings.AccountNoSalesCashCollect


                myAcCSM.AccountNoDiscount = SyncSettings.AccountNoSalesDiscount
                myAcCSM.AccountNoTax = SyncSettings.AccountNoSalesTax

                myAcCSM.AccountNoServiceChargeGST = SyncSettings.AccountNoServiceChargeGST


                myAcCSM.IsDepositTransaction = "N"

                ' Enabled and Enforced give Y. Disabled, Enabled_N and any other value give N.
                Select Case (SyncSettings.CentRoundOptionCusCashSales)
                    Case SmartCompanySystemSetting.SystemCentRoundingOptions.Disabled
                        myAcCSM.IsRoundCent = "N"
                    Case SmartCompanySystemSetting.SystemCentRoundingOptions.Enabled
                        myAcCSM.IsRoundCent = "Y"
                    Case SmartCompanySystemSetting.SystemCentRoundingOptions.Enabled_N
                        myAcCSM.IsRoundCent = "N"
                    Case SmartCompanySystemSetting.SystemCentRoundingOptions.Enforced
                        myAcCSM.IsRoundCent = "Y"
                    Case Else
                        myAcCSM.IsRoundCent = "N"
                End Select
                myAcCSM.ExportDeclarationNumber = String.Empty
                myAcCSM.IsEnableSVT = SyncSettings.IsEnableSVT
                myAcCSM.IsEnableSLT = SyncSettings.IsEnableSLT
                myAcCSM.SSTExemptionCertNumber = String.Empty
                myAcCSM.AcShippingMethodID = String.Empty

                ' The company setting decides this from the document date, not from the run date.
                If SyncSettings.IsEInvoiceMYSEffective(dLoop_DocumentDateTime) Then
                    myAcCSM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcCSM.IsEnableEInvoiceMYS = "N"
                End If
                ' Starts as Open. It becomes Ready to Submit further down when AmountFinal is over
                ' 10000.
                myAcCSM.AcEInvoiceDocumentFlowID = "Open"
                myAcCSM.AcEInvoiceDocumentStatusID = String.Empty
                myAcCSM.AcEInvoiceDocumentOverallStatusID = String.Empty

                myAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myAcCSM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myAcCSM.EInvoiceEligibleSubmitDateFrom = Nothing
                myAcCSM.EInvoiceEligibleSubmitDateTo = Nothing
                myAcCSM.EInvoiceEligibleScheduledSubmitDate = Nothing
                myAcCSM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myAcCSM.EInvoiceEligibleRequestRejectDateTo = Nothing
                myAcCSM.EInvoiceEligibleCancelDateFrom = Nothing
                myAcCSM.EInvoiceEligibleCancelDateTo = Nothing
                myAcCSM.IsConsolidatedEInvoice = "N"
                myAcCSM.EInvoiceDocumentNumber_Consolidated = Nothing
                myAcCSM.EInvoiceRegName_Supplier = SyncSettings.EInvoiceRegName

                ' From here on, each buyer field takes the trimmed sheet value when it is
                ' non-blank and the customer master's value otherwise. A few of them add a fixed
                ' value as the last fallback.
                If Not String.IsNullOrEmpty(cLoop_EInvoiceRegName_Buyer) Then
                    myAcCSM.EInvoiceRegName_Buyer = cLoop_EInvoiceRegName_Buyer
                Else
                    myAcCSM.EInvoiceRegName_Buyer = paramDocMaster_Customer.EInvoiceRegName
                End If
                myAcCSM.EInvoiceRegTIN_Supplier = SyncSettings.EInvoiceRegTIN
                myAcCSM.EInvoiceRegNumber_Supplier = SyncSettings.EInvoiceRegNumber
                myAcCSM.EInvoiceSupplierIsMalaysian = SyncSettings.EInvoiceIsMalaysian
                myAcCSM.EInvoiceSupplierRegType = SyncSettings.EInvoiceRegType
                myAcCSM.EInvoiceSupplierRegNumber_NRIC = SyncSettings.EInvoiceRegNumber_NRIC
                myAcCSM.EInvoiceSupplierRegNumber_PASSPORT = SyncSettings.EInvoiceRegNumber_PASSPORT
                myAcCSM.EInvoiceSupplierRegNumber_BRN = SyncSettings.EInvoiceRegNumber_BRN
                myAcCSM.EInvoiceSupplierRegNumber_ARMY = SyncSettings.EInvoiceRegNumber_ARMY
                ' Supplier SST and tourism-tax numbers fall back to NA when the setting is blank.
                If Not String.IsNullOrEmpty(SyncSettings.EInvoiceRegSSTNumber) Then
                    myAcCSM.EInvoiceRegSSTNumber_Supplier = SyncSettings.EInvoiceRegSSTNumber
                Else
                    myAcCSM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(SyncSettings.EInvoiceRegTourismTaxRegNumber) Then
                    myAcCSM.EInvoiceRegTourismTaxRegNumber_Supplier = SyncSettings.EInvoiceRegTourismTaxRegNumber
                Else
                    myAcCSM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                myAcCSM.EInvoiceRegEmail_Supplier = SyncSettings.EInvoiceRegEmail
                myAcCSM.AcEInvoiceSupplierMSICID_Supplier = SyncSettings.AcEInvoiceSupplierMSICID
                myAcCSM.EInvoiceRegBusinessActivityDescription_Supplier = SyncSettings.EInvoiceRegBusinessActivityDescription
                myAcCSM.EInvoiceAddressLine0_Supplier = SyncSettings.EInvoiceAddressLine0
                myAcCSM.EInvoiceAddressLine1_Supplier = SyncSettings.EInvoiceAddressLine1
                myAcCSM.EInvoiceAddressLine2_Supplier = SyncSettings.EInvoiceAddressLine2
                myAcCSM.EInvoiceAddressPostalZone_Supplier = SyncSettings.EInvoiceAddressPostalZone
                myAcCSM.EInvoiceAddressCityName_Supplier = SyncSettings.EInvoiceAddressCityName
                myAcCSM.AcEInvoiceAddressStateID_Supplier = SyncSettings.AcEInvoiceAddressStateID
                myAcCSM.AcEInvoiceAddressCountryID_Supplier = SyncSettings.AcEInvoiceAddressCountryID
                myAcCSM.EInvoiceRegContactNumber_Supplier = SyncSettings.EInvoiceRegContactNumber

                If Not String.IsNullOrEmpty(cLoop_EInvoiceRegTIN_Buyer) Then
                    myAcCSM.EInvoiceRegTIN_Buyer = cLoop_EInvoiceRegTIN_Buyer
                Else
                    myAcCSM.EInvoiceRegTIN_Buyer = paramDocMaster_Customer.EInvoiceRegTIN
                End If

                If Not String.IsNullOrEmpty(cLoop_EInvoiceRegNumber_Buyer) Then
                    myAcCSM.EInvoiceRegNumber_Buyer = cLoop_EInvoiceRegNumber_Buyer
                Else
                    myAcCSM.EInvoiceRegNumber_Buyer = paramDocMaster_Customer.EInvoiceRegNumber
                End If
                ' When the sheet gives a country, nationality comes from it: MY or MYS in any
                ' letter case gives Y, and any other code gives N. So mys gives Y and SGP gives N,
                ' and a blank cell takes the customer's flag.
                If Not String.IsNullOrEmpty(cLoop_AcEInvoiceAddressCountryID_Buyer) Then
                    Select Case cLoop_AcEInvoiceAddressCountryID_Buyer.ToUpperInvariant()
                        Case "MY", "MYS"
                            myAcCSM.EInvoiceBuyerIsMalaysian = "Y"
                        Case Else
                            myAcCSM.EInvoiceBuyerIsMalaysian = "N"
                    End Select
                Else
                    myAcCSM.EInvoiceBuyerIsMalaysian = paramDocMaster_Customer.EInvoiceIsMalaysian
                End If

                If Not String.IsNullOrEmpty(cLoop_EInvoiceBuyerRegType) Then
                    myAcCSM.EInvoiceBuyerRegType = cLoop_EInvoiceBuyerRegType
                Else
                    myAcCSM.EInvoiceBuyerRegType = paramDocMaster_Customer.EInvoiceRegType
                End If

                ' When the sheet gives a registration number or a type, all four per-type numbers
                ' are cleared. Only the one matching the final type is then filled with
                ' EInvoiceRegNumber_Buyer, which may itself have come from the customer. For
                ' example, type PASSPORT with a blank number puts the customer's number in the
                ' PASSPORT field. When both cells are blank, the customer's four numbers are
                ' copied unchanged.
                If Not String.IsNullOrEmpty(cLoop_EInvoiceRegNumber_Buyer) OrElse Not String.IsNullOrEmpty(
                    cLoop_EInvoiceBuyerRegType) Then
                    myAcCSM.EInvoiceBuyerRegNumber_NRIC = String.Empty
                    myAcCSM.EInvoiceBuyerRegNumber_PASSPORT = String.Empty
                    myAcCSM.EInvoiceBuyerRegNumber_BRN = String.Empty
                    myAcCSM.EInvoiceBuyerRegNumber_ARMY = String.Empty

                    ' Convert.ToString turns Nothing into an empty string, so a customer without a
                    ' type matches no case, and all four fields stay empty.
                    Select Case Convert.ToString(myAcCSM.EInvoiceBuyerRegType).ToUpperInvariant()
                        Case "NRIC"
                            myAcCSM.EInvoiceBuyerRegNumber_NRIC = myAcCSM.EInvoiceRegNumber_Buyer
                        Case "PASSPORT"
                            myAcCSM.EInvoiceBuyerRegNumber_PASSPORT = myAcCSM.EInvoiceRegNumber_Buyer
                        Case "BRN"
                            myAcCSM.EInvoiceBuyerRegNumber_BRN = myAcCSM.EInvoiceRegNumber_Buyer
                        Case "ARMY"
                            myAcCSM.EInvoiceBuyerRegNumber_ARMY = myAcCSM.EInvoiceRegNumber_Buyer
                    End Select
                Else
                    myAcCSM.EInvoiceBuyerRegNumber_NRIC = paramDocMaster_Customer.EInvoiceRegNumber_NRIC
                    myAcCSM.EInvoiceBuyerRegNumber_PASSPORT = paramDocMaster_Customer.EInvoiceRegNumber_PASSPORT
                    myAcCSM.EInvoiceBuyerRegNumber_BRN = paramDocMaster_Customer.EInvoiceRegNumber_BRN
                    myAcCSM.EInvoiceBuyerRegNumber_ARMY = paramDocMaster_Customer.EInvoiceRegNumber_ARMY
                End If

                ' SST falls back to the customer's number, then to NA.
                If Not String.IsNullOrEmpty(cLoop_EInvoiceRegSSTNumber_Buyer) Then
                    myAcCSM.EInvoiceRegSSTNumber_Buyer = cLoop_EInvoiceRegSSTNumber_Buyer
                Else
                    If Not String.IsNullOrEmpty(paramDocMaster_Customer.EInvoiceRegSSTNumber) Then
                        myAcCSM.EInvoiceRegSSTNumber_Buyer = paramDocMaster_Customer.EInvoiceRegSSTNumber
                    Else
                        myAcCSM.EInvoiceRegSSTNumber_Buyer = "NA"
                    End If
                End If
                If Not String.IsNullOrEmpty(cLoop_EInvoiceRegEmail_Buyer) Then
                    myAcCSM.EInvoiceRegEmail_Buyer = cLoop_EInvoiceRegEmail_Buyer
                Else
                    myAcCSM.EInvoiceRegEmail_Buyer = paramDocMaster_Customer.EInvoiceRegEmail
                End If
                If Not String.IsNullOrEmpty(cLoop_EInvoiceAddressLine0_Buyer) Then
                    myAcCSM.EInvoiceAddressLine0_Buyer = cLoop_EInvoiceAddressLine0_Buyer
                Else
                    myAcCSM.EInvoiceAddressLine0_Buyer = paramDocMaster_Customer.EInvoiceAddressLine0
                End If
                If Not String.IsNullOrEmpty(cLoop_EInvoiceAddressLine1_Buyer) Then
                    myAcCSM.EInvoiceAddressLine1_Buyer = cLoop_EInvoiceAddressLine1_Buyer
                Else
                    myAcCSM.EInvoiceAddressLine1_Buyer = paramDocMaster_Customer.EInvoiceAddressLine1
                End If
                If Not String.IsNullOrEmpty(cLoop_EInvoiceAddressLine2_Buyer) Then
                    myAcCSM.EInvoiceAddressLine2_Buyer = cLoop_EInvoiceAddressLine2_Buyer
                Else
                    myAcCSM.EInvoiceAddressLine2_Buyer = paramDocMaster_Customer.EInvoiceAddressLine2
                End If
                If Not String.IsNullOrEmpty(cLoop_EInvoiceAddressPostalZone_Buyer) Then
                    myAcCSM.EInvoiceAddressPostalZone_Buyer = cLoop_EInvoiceAddressPostalZone_Buyer
                Else
                    myAcCSM.EInvoiceAddressPostalZone_Buyer = paramDocMaster_Customer.EInvoiceAddressPostalZone
                End If
                If Not String.IsNullOrEmpty(cLoop_EInvoiceAddressCityName_Buyer) Then
                    myAcCSM.EInvoiceAddressCityName_Buyer = cLoop_EInvoiceAddressCityName_Buyer
                Else
                    myAcCSM.EInvoiceAddressCityName_Buyer = paramDocMaster_Customer.EInvoiceAddressCityName
                End If
                ' State falls back to the customer's state, then to the fixed code 00.
                If Not String.IsNullOrEmpty(cLoop_AcEInvoiceAddressStateID_Buyer) Then
                    myAcCSM.AcEInvoiceAddressStateID_Buyer = cLoop_AcEInvoiceAddressStateID_Buyer
                Else
                    If Not String.IsNullOrEmpty(paramDocMaster_Customer.AcEInvoiceAddressStateID) Then
                        myAcCSM.AcEInvoiceAddressStateID_Buyer = paramDocMaster_Customer.AcEInvoiceAddressStateID
                    Else
                        myAcCSM.AcEInvoiceAddressStateID_Buyer = "00"
                    End If
                End If

                ' Country falls back to the customer's country, then to MYS. The nationality flag
                ' set above depends only on the sheet's cell or the customer's flag, not on this
                ' fallback.
                If Not String.IsNullOrEmpty(cLoop_AcEInvoiceAddressCountryID_Buyer) Then
                    myAcCSM.AcEInvoiceAddressCountryID_Buyer = cLoop_AcEInvoiceAddressCountryID_Buyer
                Else
                    If Not String.IsNullOrEmpty(paramDocMaster_Customer.AcEInvoiceAddressCountryID) Then
                        myAcCSM.AcEInvoiceAddressCountryID_Buyer = paramDocMaster_Customer.AcEInvoiceAddressCountryID
                    Else
                        myAcCSM.AcEInvoiceAddressCountryID_Buyer = "MYS"
                    End If
                End If

                If Not String.IsNullOrEmpty(cLoop_EInvoiceRegContactNumber_Buyer) Then
                    myAcCSM.EInvoiceRegContactNumber_Buyer = cLoop_EInvoiceRegContactNumber_Buyer
                Else
                    myAcCSM.EInvoiceRegContactNumber_Buyer = paramDocMaster_Customer.EInvoiceRegContactNumber
                End If

                ' The version is taken from the e-invoice client that was created once for the
                ' pass.
                myAcCSM.EInvoiceVersion = EInvoiceApiClient.EInvoiceVersion

                '-- Set EInvoiceDocumentTypeID
                If String.IsNullOrEmpty(cLoop_RefundReceiptNo) = True Or
                    cLoop_RefundReceiptNo.Equals("0") = True Then
                    ' Blank or 0 gives type 01, and any other refund number gives 04. Type 04
                    ' later switches on the match fields and the sign flips on items and totals.
                    ' Both checks can be evaluated because ToString never yields Nothing.
                    myAcCSM.AcEInvoiceDocumentTypeID = "01"
                Else
                    myAcCSM.AcEInvoiceDocumentTypeID = "04"
                End If
                myAcCSM.EInvoiceDocumentNumber = myAcCSM.DocumentNo
                myAcCSM.EInvoiceValidationUUID_Original = String.Empty
                myAcCSM.EInvoiceCancelReason = String.Empty
                ' EInvoiceDate is the run date, not the document date. EInvoiceDateTime adds the
                ' current hour, minute and second to it.
                myAcCSM.EInvoiceDate = Date.Now.Date
                myAcCSM.EInvoiceDateTime = New DateTime(myAcCSM.EInvoiceDate.Value.Year,
                                                            myAcCSM.EInvoiceDate.Value.Month,
                                                            myAcCSM.EInvoiceDate.Value.Day,
                                                            Now.Hour,
                                                            Now.Minute,
                                                            Now.Second)
                myAcCSM.EInvoiceIssuerDigitalSignature = String.Empty

                ' Currency comes from settings, with a fixed rate of 1.
                myAcCSM.AcEInvoiceCurrencyID = SyncSettings.AcCurrencyID
                myAcCSM.EInvoiceCurrencyRate = 1
                myAcCSM.AcEInvoiceBillingFrequencyID = String.Empty 'Not used for Cash Sales
                myAcCSM.EInvoiceBillingPeriodStartDate = Nothing
                myAcCSM.EInvoiceBillingPeriodEndDate = Nothing
                myAcCSM.AcEInvoiceItemTaxTypeID_Document = "06"
                ' The totals set to zero in this run of fields are computed again after the items
                ' and payments are processed. The submission, validation and cancel fields below
                ' simply start blank, N or Nothing.
                myAcCSM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCSM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcCSM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myAcCSM.EInvoiceDocumentAmountExemptedFromTax = 0
                myAcCSM.EInvoiceTotalExcludingTax = 0
                myAcCSM.EInvoiceTotalIncludingTax = 0
                myAcCSM.EInvoiceTotalNetAmount = 0
                myAcCSM.EInvoiceTotalDiscountValue = 0
                myAcCSM.EInvoiceTotalFeeChargeAmount = 0
                myAcCSM.EInvoiceTotalTaxAmount = 0
                myAcCSM.EInvoiceTotalPayableAmount = 0
                myAcCSM.EInvoiceRoundingAmount = 0
                myAcCSM.AcEInvoicePaymentModeID = String.Empty
                myAcCSM.EInvoiceSupplierBankAccountNumber = String.Empty
                myAcCSM.EInvoicePaymentTerms = String.Empty
                myAcCSM.EInvoicePrePaymentAmount = 0
                myAcCSM.EInvoicePrePaymentDate = Nothing
                myAcCSM.EInvoicePrePaymentDateTime = Nothing
                myAcCSM.EInvoicePrePaymentReferenceNumber = Nothing
                myAcCSM.EInvoiceBillReferenceNumber = Nothing
                myAcCSM.EInvoiceIsShippingRecipientApplicable = "N"
                myAcCSM.EInvoiceIsBillingSameAsShipping = "Y"
                myAcCSM.EInvoiceShippingRecipientName = String.Empty
                myAcCSM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myAcCSM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myAcCSM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myAcCSM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myAcCSM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myAcCSM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myAcCSM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myAcCSM.EInvoiceShippingRecipientTIN = String.Empty
                myAcCSM.EInvoiceShippingRecipientRegNumber = String.Empty
                myAcCSM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myAcCSM.EInvoiceShippingRecipientRegType = "BRN"
                myAcCSM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myAcCSM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myAcCSM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myAcCSM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                myAcCSM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcCSM.EInvoiceIncoterms = String.Empty
                myAcCSM.EInvoiceFreeTradeAgreement = String.Empty
                myAcCSM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcCSM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                myAcCSM.EInvoiceAdditionalDiscountAmount = 0
                myAcCSM.EInvoiceAdditionalFeeAmount = 0
                myAcCSM.EInvoiceOtherChargesIsEnabled = "N"
                myAcCSM.EInvoiceOtherChargesAmount = 0
                myAcCSM.EInvoiceOtherChargesReason = String.Empty
                myAcCSM.EInvoiceSubmissionUUID = String.Empty
                myAcCSM.EInvoiceValidationUUID = String.Empty
                myAcCSM.EInvoiceValidationDateTime = Nothing
                myAcCSM.EInvoiceValidationDate = Nothing
                myAcCSM.EInvoiceValidationLink = String.Empty
                myAcCSM.EInvoiceSubmissionDocumentUUID = String.Empty
                myAcCSM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myAcCSM.EInvoiceSubmissionDocumentIsRejected = "N"
                myAcCSM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myAcCSM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myAcCSM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myAcCSM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myAcCSM.EInvoiceSubmissionRequestDate = Nothing
                myAcCSM.EInvoiceSubmissionRequestBy = String.Empty
                myAcCSM.EInvoiceSubmissionRequestBody = String.Empty
                myAcCSM.EInvoiceSubmissionResponseDate = Nothing
                myAcCSM.EInvoiceSubmissionResponseBy = String.Empty
                myAcCSM.EInvoiceSubmissionResponseBody = String.Empty
                myAcCSM.EInvoiceSubmissionResponseIsError = "N"
                myAcCSM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCSM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myAcCSM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myAcCSM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myAcCSM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                myAcCSM.EInvoiceGetSubmissionRequestDate = Nothing
                myAcCSM.EInvoiceGetSubmissionRequestBy = String.Empty
                myAcCSM.EInvoiceGetSubmissionRequestBody = String.Empty
                myAcCSM.EInvoiceGetSubmissionResponseDate = Nothing
                myAcCSM.EInvoiceGetSubmissionResponseBy = String.Empty
                myAcCSM.EInvoiceGetSubmissionResponseBody = Nothing
                myAcCSM.EInvoiceGetSubmissionResponseIsError = "N"
                myAcCSM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCSM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myAcCSM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myAcCSM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myAcCSM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myAcCSM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myAcCSM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myAcCSM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myAcCSM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myAcCSM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                myAcCSM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myAcCSM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myAcCSM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                myAcCSM.EInvoiceCancelRequestDate = Nothing
                myAcCSM.EInvoiceCancelRequestBy = String.Empty
                myAcCSM.EInvoiceCancelRequestBody = String.Empty
                myAcCSM.EInvoiceCancelResponseDate = Nothing
                myAcCSM.EInvoiceCancelResponseBy = String.Empty
                myAcCSM.EInvoiceCancelResponseBody = String.Empty
                myAcCSM.EInvoiceCancelResponseIsError = "N"
                myAcCSM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myAcCSM.EInvoiceCancelResponseErrorCode = String.Empty
                myAcCSM.EInvoiceCancelResponseErrorMessage = String.Empty
                myAcCSM.EInvoiceCancelResponseErrorTarget = String.Empty
                myAcCSM.EInvoiceCancelResponseErrorDetails = String.Empty
                myAcCSM.EInvoiceProcessStamp = 0
                myAcCSM.EInvoiceProcessName = String.Empty
                myAcCSM.EInvoiceProcessBy = String.Empty
                myAcCSM.EInvoiceProcessStartDate = Nothing
                myAcCSM.EInvoiceProcessEndDate = Nothing
                myAcCSM.EInvoiceProcessLog = String.Empty
                myAcCSM.EInvoiceSEPSelfServiceUrl = String.Empty


                ' Check if AcEInvoiceDocumentTypeID field contains "04"
                If myAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then
                    ' Set myAcCSM.EInvoiceMatchType to "Cash Sales"

                    Dim cEInvoiceMatchType As String = "Cash Sales"
                    ' The refund number, already cut to 20 characters in DoSyncData, serves as
                    ' both the match document number and the match reference. The lookup of the
                    ' original validation UUID below uses it too.
                    Dim cEInvoiceMatchReferenceNumber As String = myAcCSM.RefundReceiptNo

                    myAcCSM.EInvoiceMatchType = cEInvoiceMatchType
                    myAcCSM.EInvoiceMatchDocumentNo = cEInvoiceMatchReferenceNumber
                    myAcCSM.EInvoiceMatchReferenceNumber = cEInvoiceMatchReferenceNumber

                    'Try to find the original InvoiceUUID from DB
                    myAcCSM.EInvoiceValidationUUID_Original = SmartIntegrationLib.GetAcCSM_EInvoiceValidationUUID(cEInvoiceMatchReferenceNumber, myDBConnection)
                Else
                    ' Set myAcCSM.EInvoiceMatchType to String.Empty
                    myAcCSM.EInvoiceMatchType = String.Empty
                    ' Any type other than 04 clears the match fields and the original UUID.
                    myAcCSM.EInvoiceMatchDocumentNo = String.Empty
                    myAcCSM.EInvoiceMatchReferenceNumber = String.Empty
                    myAcCSM.EInvoiceValidationUUID_Original = String.Empty
                End If


                '-- Extract Value from DocDetail -----------------------------------
                Dim inoDtl As Integer = 0

                ' Adds up the EInvoiceItemFeeChargeAmount of each item. The item loop sets that
                ' field to 0, so this sum stays 0 when it is used in the type 04 fee total.
                Dim SumOfRoundingCent As Decimal = 0D

                ' Items are numbered from 1 in sheet order, and ItemNo and ItemDisplaySeq share
                ' the counter.
                For Each drLoop_acCSD As DataRow In paramCSD.Rows
                    inoDtl = inoDtl + 1

                    Dim cLoop_AcStockID As String = drLoop_acCSD("AcStockID").ToString()
                    Dim cLoop_AcStockUOMID As String = drLoop_acCSD("AcStockUOMID").ToString()
                    Dim cLoop_ItemNotes As String = drLoop_acCSD("ItemNotes").ToString()

                    Dim decLoop_ItemQuantity As Decimal = 0D
                    Dim decLoop_ItemPrice As Decimal = 0D
                    Dim cLoop_ItemDiscountAmount As String = drLoop_acCSD("ItemDiscountAmount").ToString()
                    Dim decLoop_ItemDiscountAmount As Decimal = 0D
                    Dim cLoop_IsGSTInclusive As String = "N"
                    Dim decLoop_ItemTaxAmount As Decimal = 0D

                    ' A blank quantity, price or discount counts as 0. A non-blank value that is
                    ' not a number throws and fails the whole document, unlike the TryParse fields
                    ' of the header.
                    If Not String.IsNullOrEmpty(drLoop_acCSD("ItemQuantity").ToString()) Then
                        decLoop_ItemQuantity = Convert.ToDecimal(drLoop_acCSD("ItemQuantity"))
                    End If
                    If Not String.IsNullOrEmpty(drLoop_acCSD("ItemPrice").ToString()) Then
                        decLoop_ItemPrice = Convert.ToDecimal(drLoop_acCSD("ItemPrice"))
                    End If

                    If Not String.IsNullOrEmpty(drLoop_acCSD("ItemDiscountAmount").ToString()) Then
                        decLoop_ItemDiscountAmount = Convert.ToDecimal(drLoop_acCSD("ItemDiscountAmount"))
                    End If

                    ' The tax code is looked up only when the column exists and the cell is
                    ' non-blank. Otherwise the item keeps a tax amount of 0.
                    If drLoop_acCSD.Table.Columns.IndexOf("TaxType") >= 0 Then
                        If Not drLoop_acCSD("TaxType").ToString().Trim() = String.Empty Then
                            Dim dtTaxType_Test As New DataTable
                            ' Checks that the code exists in AcTax through the class connection.
                            ' The adapter opens and closes that connection around the Fill.
                            Dim cmmTaxType_Test As New SymeTra("SELECT 1 AS Result FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            cmmTaxType_Test.SetParameter("AcTaxID", drLoop_acCSD("TaxType").ToString().Trim, True)
                            Dim cScriptTaxType_Test = cmmTaxType_Test.GenerateScript(False)
                            Using mAdapter_TaxType_Test As New SqlDataAdapter(cScriptTaxType_Test, myConnection)
                                mAdapter_TaxType_Test.Fill(dtTaxType_Test)
                                Call Application.DoEvents()
                            End Using

                            ' An unknown non-blank tax code leaves the whole item out. It is never
                            ' added, counts in no total, and leaves a gap in the numbering, so
                            ' dropping item 2 leaves items 1 and 3.
                            If dtTaxType_Test.Rows.Count = 0 Then
                                Continue For
                            End If

                            Dim cItemTaxCode As String = drLoop_acCSD("TaxType").ToString().Trim

                            ' The tax amount is read only after a known code. A blank or
                            ' non-numeric value gives 0.
                            If Not String.IsNullOrEmpty(drLoop_acCSD("ItemTaxAmount").ToString()) Then
                                If Decimal.TryParse(drLoop_acCSD("ItemTaxAmount").ToString(), decLoop_ItemTaxAmount) = False Then
                                    decLoop_ItemTaxAmount = 0D
                                End If
                            End If
                        End If
                    End If

                    ' Stock rows replace the sheet's classification and tax type and set the
                    ' barcode and sales account. If several rows come back the last wins, and if
                    ' none do, the sheet values and the settings' sales account stay. A blank
                    ' value from stock still replaces the sheet's and is later turned into the
                    ' default.
                    Dim dtStockInfo As DataTable = SmartIntegrationLib.GetStockInfo(cLoopAcCompanyID, cLoop_AcStockID, cLoop_AcStockUOMID, myDBConnection)
                    Dim cLoop_StockBarcode As String = String.Empty
                    Dim cLoop_AccountNoSales As String = SyncSettings.AccountNoSales
                    Dim cLoop_AcEInvoiceItemClassificationID As String = drLoop_acCSD("AcEInvoiceItemClassificationID").ToString()
                    Dim cLoop_AcEInvoiceItemTaxTypeID As String = drLoop_acCSD("AcEInvoiceItemTaxTypeID").ToString()
                    For Each drLoop_Stock As DataRow In dtStockInfo.Rows
                        cLoop_StockBarcode = drLoop_Stock.Item("StockBarcode").ToString
                        cLoop_AccountNoSales = drLoop_Stock.Item("AccountNoSales").ToString
                        cLoop_AcEInvoiceItemClassificationID = drLoop_Stock.Item("AcEInvoiceItemClassificationID").ToString
                        cLoop_AcEInvoiceItemTaxTypeID = drLoop_Stock.Item("AcEInvoiceItemTaxTypeID").ToString
                    Next

                    Dim myLoopAcCSD As New AcCSD
                    myLoopAcCSD.DocumentNo = myAcCSM.DocumentNo
                    myLoopAcCSD.ItemNo = inoDtl
                    myLoopAcCSD.RecNo = String.Empty
                    myLoopAcCSD.ItemDisplaySeq = inoDtl
                    myLoopAcCSD.AcCompanyID = cLoopAcCompanyID
                    myLoopAcCSD.AcStockID = cLoop_AcStockID
                    myLoopAcCSD.AcStockUOMID = cLoop_AcStockUOMID
                    myLoopAcCSD.StockBarcode = cLoop_StockBarcode
                    myLoopAcCSD.ItemNotes = cLoop_ItemNotes
                    myLoopAcCSD.ItemQuantity = decLoop_ItemQuantity
                    myLoopAcCSD.ItemPrice = decLoop_ItemPrice
                    ' ItemAmount is price times quantity, so 5.00 times 2 gives 10.00.
                    myLoopAcCSD.ItemAmount = decLoop_ItemPrice * decLoop_ItemQuantity

                    ' The discount type field holds the discount amount written as text, and all
                    ' of it goes into the first of the three discount slots.
                    myLoopAcCSD.ItemDiscountType = decLoop_ItemDiscountAmount.ToString()
                    myLoopAcCSD.ItemDiscountAmount = decLoop_ItemDiscountAmount
                    myLoopAcCSD.ItemDiscount1Amount = myLoopAcCSD.ItemDiscountAmount
                    myLoopAcCSD.ItemDiscount2Amount = 0
                    myLoopAcCSD.ItemDiscount3Amount = 0
                    myLoopAcCSD.ItemDiscount1Percent = 0
                    myLoopAcCSD.ItemDiscount2Percent = 0
                    myLoopAcCSD.ItemDiscount3Percent = 0

                    ' The discount moves the total toward zero in both cases. Quantity 2 at 5.00
                    ' with a discount of 1.00 gives 9.00, and quantity -2 gives -10.00 + 1.00 =
                    ' -9.00.
                    If myLoopAcCSD.ItemQuantity < 0 Then
                        myLoopAcCSD.ItemTotal = myLoopAcCSD.ItemAmount + myLoopAcCSD.ItemDiscountAmount
                    Else
                        myLoopAcCSD.ItemTotal = myLoopAcCSD.ItemAmount - myLoopAcCSD.ItemDiscountAmount
                    End If

                    myLoopAcCSD.ItemPromotionPrice = 0
                    myLoopAcCSD.AcSalesmanID = myAcCSM.AcSalesmanID ' For EODDiscount Breakdown
                    myLoopAcCSD.AcDiscountCode = String.Empty ' For EODDiscount Breakdown
                    myLoopAcCSD.DiscountReason = String.Empty
                    myLoopAcCSD.VoidReason = String.Empty
                    myLoopAcCSD.CreateBy = cUserName
                    myLoopAcCSD.CreateDate = dtmCurrent
                    myLoopAcCSD.EditBy = cUserName
                    myLoopAcCSD.EditDate = dtmCurrent
                    myLoopAcCSD.Stamp = 0
                    myLoopAcCSD.AcTaxID = String.Empty

                    myLoopAcCSD.MatchIsActive = "N"
                    myLoopAcCSD.MatchType = String.Empty
                    myLoopAcCSD.MatchDocumentNo = String.Empty
                    myLoopAcCSD.MatchItemNo = 0

                    myLoopAcCSD.ItemIsGSTInclusive = cLoop_IsGSTInclusive
                    myLoopAcCSD.ItemIsCapitalGoods = "N"
                    myLoopAcCSD.ItemGSTPercent = 0
                    myLoopAcCSD.ItemPriceInput = myLoopAcCSD.ItemPrice

                    ' Tax is added on top of the sheet price: the with-GST price and total include
                    ' the line's tax amount, and the without-GST ones do not. For example, a total
                    ' of 9.00 with tax of 0.54 gives an ItemTotalWithGST of 9.54, the value
                    ' AmountNet sums.
                    myLoopAcCSD.ItemPriceWithGST = myLoopAcCSD.ItemPrice + decLoop_ItemTaxAmount
                    myLoopAcCSD.ItemPriceWithoutGST = myLoopAcCSD.ItemPrice

                    myLoopAcCSD.ItemDiscountAmountWithGST = myLoopAcCSD.ItemDiscountAmount
                    myLoopAcCSD.ItemDiscountAmountWithoutGST = myLoopAcCSD.ItemDiscountAmount

                    myLoopAcCSD.ItemTotalWithGST = myLoopAcCSD.ItemTotal + decLoop_ItemTaxAmount
                    myLoopAcCSD.ItemTotalWithoutGST = myLoopAcCSD.ItemTotal

                    myLoopAcCSD.ItemGSTAmount = decLoop_ItemTaxAmount

                    myLoopAcCSD.ItemLocalGSTAmount = decLoop_ItemTaxAmount

                    ' An empty stock sales account falls back to the settings' sales account.
                    If cLoop_AccountNoSales = String.Empty Then
                        myLoopAcCSD.AccountNoItem = SyncSettings.AccountNoSales
                    Else
                        myLoopAcCSD.AccountNoItem = cLoop_AccountNoSales
                    End If

                    myLoopAcCSD.AccountNoGST = SyncSettings.AccountNoGSTOutputControl
                    myLoopAcCSD.AcAccountDepartmentID = SyncSettings.AcAccountDepartmentID
                    myLoopAcCSD.AcAccountJobID = SyncSettings.AcAccountJobID

                    myLoopAcCSD.AcDocumentChannelID = Nothing
                    myLoopAcCSD.AcSalesmanID02 = String.Empty
                    myLoopAcCSD.SalesmanCommissionAmount = 0
                    myLoopAcCSD.SalesmanCommissionAmount02 = 0
                    myLoopAcCSD.AcTariffID = String.Empty
                    myLoopAcCSD.ItemRemark3 = String.Empty

                    'Handle Malaysia EInvoice
                    myLoopAcCSD.AcEInvoiceItemClassificationID =
                        CStr(IIf(String.IsNullOrEmpty(cLoop_AcEInvoiceItemClassificationID),
                                 "022", cLoop_AcEInvoiceItemClassificationID))
                    ' The classification above defaults to 022 when blank. The description is the
                    ' item notes cut to their first 300 characters.
                    If myLoopAcCSD.ItemNotes.Length <= 300 Then
                        myLoopAcCSD.EInvoiceItemDescription = myLoopAcCSD.ItemNotes
                    Else
                        myLoopAcCSD.EInvoiceItemDescription = myLoopAcCSD.ItemNotes.Substring(0, 300)
                    End If
                    myLoopAcCSD.EInvoiceItemUnitPrice = myLoopAcCSD.ItemPriceWithoutGST
                    ' The tax type defaults to 06 when blank.
                    myLoopAcCSD.AcEInvoiceItemTaxTypeID =
                        CStr(IIf(String.IsNullOrEmpty(cLoop_AcEInvoiceItemTaxTypeID),
                                 "06", cLoop_AcEInvoiceItemTaxTypeID))
                    myLoopAcCSD.EInvoiceItemTaxRate = myLoopAcCSD.ItemGSTPercent
                    myLoopAcCSD.EInvoiceItemTaxAmount = myLoopAcCSD.ItemGSTAmount
                    myLoopAcCSD.EInvoiceItemTaxExemptionDetails = String.Empty
                    myLoopAcCSD.EInvoiceItemAmountExemptedFromTax = 0
                    myLoopAcCSD.EInvoiceItemSubTotal = myLoopAcCSD.ItemPriceWithoutGST * myLoopAcCSD.ItemQuantity
                    myLoopAcCSD.EInvoiceItemTotalExcludingTax = myLoopAcCSD.ItemTotalWithoutGST
                    myLoopAcCSD.EInvoiceItemQuantity = myLoopAcCSD.ItemQuantity
                    ' The measurement is the UOM cut to 5 characters, so PIECES becomes PIECE.
                    If myLoopAcCSD.AcStockUOMID.Length <= 5 Then
                        myLoopAcCSD.EInvoiceItemMeasurement = myLoopAcCSD.AcStockUOMID
                    Else
                        myLoopAcCSD.EInvoiceItemMeasurement = myLoopAcCSD.AcStockUOMID.Substring(0, 5)
                    End If
                    myLoopAcCSD.EInvoiceItemDiscountRate = 0
                    myLoopAcCSD.EInvoiceItemDiscountAmount = myLoopAcCSD.ItemDiscountAmount
                    myLoopAcCSD.EInvoiceItemFeeChargeRate = 0
                    myLoopAcCSD.EInvoiceItemFeeChargeAmount = 0
                    myLoopAcCSD.EInvoiceItemProductTariffCode = String.Empty
                    myLoopAcCSD.AcEInvoiceItemOriginCountryID = String.Empty
                    myLoopAcCSD.AcINCardPointExemptID = String.Empty

                    'Handle document status = credit
                    If myAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then
                        ' For type 04 the e-invoice tax, subtotal, total excluding tax and
                        ' quantity change sign, while the discount keeps its sign. A refund line
                        ' of quantity -2 at 5.00 then shows quantity 2 and subtotal 10.00. The
                        ' item's own ledger fields keep their sign.
                        myLoopAcCSD.EInvoiceItemTaxAmount = myLoopAcCSD.ItemGSTAmount * -1
                        myLoopAcCSD.EInvoiceItemSubTotal = myLoopAcCSD.ItemPriceWithoutGST * myLoopAcCSD.ItemQuantity * -1
                        myLoopAcCSD.EInvoiceItemTotalExcludingTax = myLoopAcCSD.ItemTotalWithoutGST * -1
                        myLoopAcCSD.EInvoiceItemDiscountAmount = myLoopAcCSD.ItemDiscountAmount
                        myLoopAcCSD.EInvoiceItemAmountExemptedFromTax = 0
                        myLoopAcCSD.EInvoiceItemQuantity = myLoopAcCSD.ItemQuantity * -1

                    End If

                    SumOfRoundingCent += myLoopAcCSD.EInvoiceItemFeeChargeAmount
                    myAcCSD.Add(myLoopAcCSD)
                Next

                'Process Payment
                inoDtl = 0
                ' Payments are numbered from 1 in sheet order, using the same counter after it is
                ' reset. The sheet's ItemNo is not used.
                For Each drLoop_acCSMPayment As DataRow In paramCSMPayment.Rows
                    inoDtl = inoDtl + 1

                    Dim cLoop_AcPaymentCode As String = drLoop_acCSMPayment("AcPaymentCode").ToString()
                    Dim decLoop_Amount As Decimal = 0D

                    Dim cLoop_CardNo As String = String.Empty
                    Dim cLoop_ApprovalCode As String = String.Empty

                    ' Card number and approval code are read only when those columns exist in the
                    ' table passed in, and otherwise stay empty. A card number over 50 characters
                    ' keeps its first 50.
                    If drLoop_acCSMPayment.Table.Columns.IndexOf("CardNo") > -1 Then
                        cLoop_CardNo = drLoop_acCSMPayment("CardNo").ToString()

                        ' Check if CardNo length is greater than 50
                        If cLoop_CardNo.Length > 50 Then
                            ' Trim the string to the first 50 characters
                            cLoop_CardNo = cLoop_CardNo.Substring(0, 50)
                        End If
                    End If

                    If drLoop_acCSMPayment.Table.Columns.IndexOf("ApprovalCode") > -1 Then
                        cLoop_ApprovalCode = drLoop_acCSMPayment("ApprovalCode").ToString()
                    End If

                    ' A blank amount is 0. A non-numeric amount throws and fails the document.
                    If Not String.IsNullOrEmpty(drLoop_acCSMPayment("Amount").ToString()) Then
                        decLoop_Amount = Convert.ToDecimal(drLoop_acCSMPayment("Amount"))
                    End If

                    Dim myLoopAcCSMPayment As New AcCSMPayment
                    Dim loopAcPayment As New AcPayment
                    ' GetAcPayment passes a query failure on, and that error fails the sale. A
                    ' code that is simply not found gives an empty AcPayment with a blank
                    ' PaymentType.
                    loopAcPayment = GetAcPayment(cLoop_AcPaymentCode, myDBConnection)
                    myLoopAcCSMPayment.DocumentNo = myAcCSM.DocumentNo
                    myLoopAcCSMPayment.ItemNo = inoDtl
                    myLoopAcCSMPayment.AcPaymentCode = cLoop_AcPaymentCode
                    ' The payment type and exclusion flag come from AcPayment. They decide the
                    ' cash, card and other split and the prepayment sum below.
                    myLoopAcCSMPayment.PaymentType = loopAcPayment.PaymentType
                    myLoopAcCSMPayment.Amount = decLoop_Amount
                    myLoopAcCSMPayment.CardNo = cLoop_CardNo
                    myLoopAcCSMPayment.ApprovalCode = cLoop_ApprovalCode
                    myLoopAcCSMPayment.BankCharges = 0
                    myLoopAcCSMPayment.BankName = String.Empty
                    myLoopAcCSMPayment.CardName = String.Empty
                    ' A Y here puts the payment's amount into the prepayment sum and lowers the
                    ' payable amount.
                    myLoopAcCSMPayment.IsExcludeEInvoiceAmount = loopAcPayment.IsExcludeEInvoiceAmount

                    myAcCSMPayment.Add(myLoopAcCSMPayment)
                Next

                'Process Round Cent
                If decLoop_AmountCentBalance <> 0 Then
                    ' A non-zero cent balance becomes an extra item line. It is added after all
                    ' sheet items, so it takes the next item number, and it is not sign-flipped
                    ' for type 04 because the flip happened inside the item loop.
                    myAcCSD.Add(GetRoundCentAcCSD(myAcCSM, myAcCSD, decLoop_AmountCentBalance, SyncSettings, cUserName, dtmCurrent))
                End If

                'Calculate Total Amount
                myAcCSM.AmountGross = myAcCSD.Sum(Function(x) x.ItemTotal)
                ' Every item sum includes the round-cent line. AmountGross, set above, sums
                ' ItemTotal, and these two sum the discounts and the item amounts.
                myAcCSM.AmountItemDiscountTotal = myAcCSD.Sum(Function(x) x.ItemDiscountAmount)
                myAcCSM.AmountItemAmountTotal = myAcCSD.Sum(Function(x) x.ItemAmount)
                myAcCSM.AmountServiceCharge = decLoop_AmountServiceCharge

                ' AmountNet is the sum of the with-tax totals plus the service charge. Items of
                ' 9.54 and 5.50, a round-cent line of -0.04 and a service charge of 1.00 give
                ' 16.00.
                myAcCSM.AmountNet = myAcCSD.Sum(Function(x) x.ItemTotalWithGST) + decLoop_AmountServiceCharge

                ' The cent balance is set to 0 because it now lives in the round-cent item.
                ' AmountFinal equals AmountNet.
                myAcCSM.AmountCentBalance = 0
                myAcCSM.AmountFinal = myAcCSM.AmountNet

                ' The test is strictly greater, so exactly 10000.00 stays Open.
                If myAcCSM.AmountFinal > 10000 Then
                    myAcCSM.AcEInvoiceDocumentFlowID = "Ready to Submit"
                End If

                'Calculate Total Tax Amount
                myAcCSM.AmountGST = myAcCSD.Sum(Function(x) x.ItemGSTAmount)
                ' Every GST variant carries the summed item tax. The service charge is stored
                ' unchanged both with and without tax.
                myAcCSM.AmountLocalGST = myAcCSM.AmountGST
                myAcCSM.AmountGSTExclusive = myAcCSM.AmountGST
                myAcCSM.AmountLocalGSTExclusive = myAcCSM.AmountGST
                myAcCSM.AmountServiceChargeWithGSTAmount = myAcCSM.AmountServiceCharge
                myAcCSM.AmountServiceChargeWithoutGSTAmount = myAcCSM.AmountServiceCharge
                myAcCSM.AmountGSTTotal = myAcCSM.AmountGST

                'Calculate Total Payment
                If myAcCSMPayment.Count > 0 Then
                    ' Comparisons are case-sensitive and exact. CHEQUE payments fall into none of
                    ' the three buckets, and a code missing from AcPayment has a blank type and
                    ' counts as other. CASH 20, CARD 30, CHEQUE 10 and a blank type of 5 give cash
                    ' 20, card 30 and other 5.
                    Dim decSumAmountCash As Decimal = myAcCSMPayment _
                                                       .Where(Function(p) p.PaymentType = "CASH") _
                                                       .Sum(Function(p) p.Amount)
                    Dim decSumAmountCard As Decimal = myAcCSMPayment _
                                                       .Where(Function(p) p.PaymentType = "CARD") _
                                                       .Sum(Function(p) p.Amount)
                    Dim decSumAmountOther As Decimal = myAcCSMPayment _
                                                       .Where(Function(p) p.PaymentType <> "CASH" AndAlso
                                                              p.PaymentType <> "CARD" AndAlso
                                                              p.PaymentType <> "CHEQUE") _
                                                       .Sum(Function(p) p.Amount)

                    If Not IsDBNull(decSumAmountCash) Then myAcCSM.AmountCash = decSumAmountCash
                    If Not IsDBNull(decSumAmountCard) Then myAcCSM.AmountCard = decSumAmountCard
                    If Not IsDBNull(decSumAmountOther) Then myAcCSM.AmountOther = decSumAmountOther
                End If

                'Set amount to 0
                myAcCSM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCSM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcCSM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcCSM.EInvoiceDocumentAmountExemptedFromTax = 0

                ' Total discount adds the item discounts to AmountDiscount, which this method
                ' never sets.
                myAcCSM.EInvoiceTotalDiscountValue = myAcCSM.AmountItemDiscountTotal + myAcCSM.AmountDiscount

                myAcCSM.EInvoiceTotalFeeChargeAmount = 0
                myAcCSM.EInvoiceRoundingAmount = myAcCSM.AmountCentBalance
                myAcCSM.EInvoiceTotalTaxAmount = myAcCSM.AmountGSTTotal
                ' Net amount is the item amount total before item discounts, and excluding-tax
                ' subtracts only AmountDiscount from it. Including-tax is AmountNet.
                myAcCSM.EInvoiceTotalNetAmount = myAcCSM.AmountItemAmountTotal
                myAcCSM.EInvoiceTotalExcludingTax = myAcCSM.AmountItemAmountTotal - myAcCSM.AmountDiscount
                myAcCSM.EInvoiceTotalIncludingTax = myAcCSM.AmountNet

                Dim decSumEInvoicePrePaymentAmount As Decimal = 0D
                ' Payments whose AcPayment flag is Y are summed as the prepayment.
                ' AmountOtherBalance is then taken off to give the stored prepayment amount.
                decSumEInvoicePrePaymentAmount = myAcCSMPayment.
                    Where(Function(x) x.IsExcludeEInvoiceAmount = "Y").Sum(Function(x) x.Amount)

                decSumEInvoicePrePaymentAmount = Convert.ToDecimal(decSumEInvoicePrePaymentAmount)
                myAcCSM.EInvoicePrePaymentAmount = decSumEInvoicePrePaymentAmount - myAcCSM.AmountOtherBalance

                If Not myAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then

                    ' Payable is AmountFinal less the prepayment sum, never below 0. A total of
                    ' 100 with 30 flagged gives 70, and 100 with 120 flagged gives 0.
                    If myAcCSM.AmountFinal >= decSumEInvoicePrePaymentAmount Then
                        myAcCSM.EInvoiceTotalPayableAmount = Convert.ToDecimal(myAcCSM.AmountFinal) - decSumEInvoicePrePaymentAmount
                    Else
                        myAcCSM.EInvoiceTotalPayableAmount = 0
                    End If
                End If

                If myAcCSM.AcEInvoiceDocumentTypeID.Equals("04") Then
                    ' For type 04 the e-invoice totals are reported with the opposite sign. A
                    ' refund with an AmountFinal of -50.00, no tax and no flagged payments gives
                    ' 50.00 for net, excluding-tax and including-tax.
                    myAcCSM.EInvoiceTotalNetAmount = (myAcCSM.AmountNet - myAcCSM.AmountGSTTotal) * -1
                    myAcCSM.EInvoiceTotalExcludingTax = (myAcCSM.AmountNet - myAcCSM.AmountGSTTotal) * -1
                    myAcCSM.EInvoiceTotalIncludingTax = myAcCSM.AmountFinal * -1
                    myAcCSM.EInvoiceTotalDiscountValue = Math.Abs(myAcCSM.AmountItemDiscountTotal + myAcCSM.AmountDiscount)
                    myAcCSM.EInvoicePrePaymentAmount = (decSumEInvoicePrePaymentAmount - myAcCSM.AmountOtherBalance) * -1

                    ' This mirrors the payable rule. With an AmountFinal of -50 and a prepayment
                    ' sum of 0, -50 <= 0, so payable is (-50 - 0) x -1 = 50; when AmountFinal is
                    ' above the sum, payable is 0.
                    If myAcCSM.AmountFinal <= decSumEInvoicePrePaymentAmount Then
                        myAcCSM.EInvoiceTotalPayableAmount = (myAcCSM.AmountFinal - decSumEInvoicePrePaymentAmount) * -1
                    Else
                        myAcCSM.EInvoiceTotalPayableAmount = 0
                    End If

                    ' SumOfRoundingCent holds the item fee charges, and
                    ' EInvoiceAdditionalFeeAmount was set to 0 above.
                    myAcCSM.EInvoiceTotalFeeChargeAmount = (myAcCSM.EInvoiceAdditionalFeeAmount + SumOfRoundingCent) * -1
                    myAcCSM.EInvoiceTotalTaxAmount = (myAcCSM.AmountGSTTotal) * -1
                    myAcCSM.EInvoiceRoundingAmount = myAcCSM.AmountCentBalance * -1
                End If

                ' These are overwritten for each header row, so the caller gets the last row's
                ' objects.
                paramAcCSM = myAcCSM
                paramAcCSD = myAcCSD
                paramAcCSMPayment = myAcCSMPayment

            Next

            ' True only when every header row finished without an exception.
            mlngResult = True
        Catch ex As Exception
            paramError = ex.Message
            mlngResult = False
        End Try

        Return mlngResult
    End Function

    ''' <summary>
    ''' Builds one item line that carries the cent balance. It has quantity 1, price, amount and
    ''' every total equal to the balance, no tax or discount, and the round-cent account from
    ''' settings. The list is only read to choose the item number, and the caller adds the line.
    ''' </summary>
    Private Function GetRoundCentAcCSD(ByVal paramAcCSM As AcCSM, paramAcCSDList As List(Of AcCSD), ByVal paramAmountCentBalance As Decimal, ByVal paramCompanySetting As SmartCompanySystemSetting, paramCreateBy As String, paramCreateDate As DateTime) As AcCSD
        Dim lng_ItemNo As Integer = 1
        If paramAcCSDList IsNot Nothing AndAlso paramAcCSDList.Count > 0 Then
            ' Takes the number after the highest one so far, so items 1 and 3 give 4. An empty or
            ' Nothing list gives 1.
            lng_ItemNo = paramAcCSDList.Max(Function(x) x.ItemNo) + 1
        End If

        Dim myChildRoundCentAcCSD As New AcCSD With
            {.DocumentNo = paramAcCSM.DocumentNo,
            .ItemNo = lng_ItemNo,
            .RecNo = String.Empty,
            .ItemDisplaySeq = lng_ItemNo,
            .AcCompanyID = paramAcCSM.AcCompanyID,
            .AcStockID = String.Empty,
            .AcStockUOMID = String.Empty,
            .StockBarcode = String.Empty,
            .ItemNotes = "Round Cent",
            .ItemQuantity = 1,
            .ItemPrice = paramAmountCentBalance,
            .ItemAmount = paramAmountCentBalance,
            .ItemDiscountType = "0",
            .ItemDiscountAmount = 0,
            .ItemDiscount1Amount = 0,
            .ItemDiscount2Amount = 0,
            .ItemDiscount3Amount = 0,
            .ItemDiscount1Percent = 0,
            .ItemDiscount2Percent = 0,
            .ItemDiscount3Percent = 0,
            .ItemTotal = paramAmountCentBalance,
            .ItemPromotionPrice = 0,
            .AcSalesmanID = paramAcCSM.AcSalesmanID,
            .AcDiscountCode = String.Empty,
            .DiscountReason = String.Empty,
            .VoidReason = String.Empty,
            .CreateBy = paramCreateBy,
            .CreateDate = paramCreateDate,
            .EditBy = paramCreateBy,
            .EditDate = paramCreateDate,
            .Stamp = 0,
            .AcTaxID = String.Empty,
            .MatchIsActive = "N",
            .MatchType = String.Empty,
            .MatchDocumentNo = String.Empty,
            .MatchItemNo = 0,
            .ItemIsGSTInclusive = "N",
            .ItemIsCapitalGoods = "N",
            .ItemGSTPercent = 0,
            .ItemPriceInput = paramAmountCentBalance,
            .ItemPriceWithGST = paramAmountCentBalance,
            .ItemPriceWithoutGST = paramAmountCentBalance,
            .ItemDiscountAmountWithGST = 0,
            .ItemDiscountAmountWithoutGST = 0,
            .ItemTotalWithGST = paramAmountCentBalance,
            .ItemTotalWithoutGST = paramAmountCentBalance,
            .ItemGSTAmount = 0,
            .ItemLocalGSTAmount = 0,
            .AccountNoItem = paramCompanySetting.AccountNoRoundCent,
            .AccountNoGST = paramCompanySetting.AccountNoGSTOutputControl,
            .AcAccountDepartmentID = paramCompanySetting.AcAccountDepartmentID,
            .AcAccountJobID = paramCompanySetting.AcAccountJobID,
            .AcDocumentChannelID = Nothing,
            .AcSalesmanID02 = String.Empty,
            .SalesmanCommissionAmount = 0,
            .SalesmanCommissionAmount02 = 0,
            .AcTariffID = String.Empty,
            .ItemRemark3 = String.Empty,
            .AcEInvoiceItemClassificationID = "022",
            .EInvoiceItemDescription = "Round Cent",
            .EInvoiceItemUnitPrice = paramAmountCentBalance,
            .AcEInvoiceItemTaxTypeID = "06",
            .EInvoiceItemTaxRate = 0,
            .EInvoiceItemTaxAmount = 0,
            .EInvoiceItemTaxExemptionDetails = String.Empty,
            .EInvoiceItemAmountExemptedFromTax = 0,
            .EInvoiceItemSubTotal = paramAmountCentBalance,
            .EInvoiceItemTotalExcludingTax = paramAmountCentBalance}
        ' The e-invoice quantity is 1, and unlike the sheet items it is never sign-flipped.
        myChildRoundCentAcCSD.EInvoiceItemQuantity = myChildRoundCentAcCSD.ItemQuantity
        myChildRoundCentAcCSD.EInvoiceItemMeasurement = String.Empty
        myChildRoundCentAcCSD.EInvoiceItemDiscountRate = 0
        myChildRoundCentAcCSD.EInvoiceItemDiscountAmount = 0
        myChildRoundCentAcCSD.EInvoiceItemFeeChargeRate = 0
        myChildRoundCentAcCSD.EInvoiceItemFeeChargeAmount = 0
        myChildRoundCentAcCSD.EInvoiceItemProductTariffCode = String.Empty
        myChildRoundCentAcCSD.AcEInvoiceItemOriginCountryID = String.Empty
        myChildRoundCentAcCSD.AcINCardPointExemptID = String.Empty

        Return myChildRoundCentAcCSD
    End Function

    ''' <summary>
    ''' Inserts one header row, its item rows and its payment rows. The objects are copied field by
    ''' field into DataRows built from the live table schemas, and SqlCommandBuilder generates the
    ''' commands that Update runs. Any failure returns False with the exception message, including a
    ''' column name the table lacks. The ByRef parameters are only read.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCSM As AcCSM, ByRef paramMyAcCSD As List(Of AcCSD), ByRef paramMyAcCSMPayment As List(Of AcCSMPayment), ByRef paramError As String) As Boolean
        Dim mlngResult As Boolean = False

        Try
            Dim cScriptCSM As String
            Dim cScriptCSD As String
            Dim cScriptCSMPayment As String

            ' 1 = 2 matches no row, so each Fill loads only the column schema that NewRow and the
            ' command builders need.
            cScriptCSM = "SELECT * FROM AcCSM WHERE 1 = 2"
            cScriptCSD = "SELECT * FROM AcCSD WHERE 1 = 2"
            cScriptCSMPayment = "SELECT * FROM AcCSMPayment WHERE 1 = 2"

            ' A separate connection is used for each save. Each adapter opens and closes it on
            ' its own for Fill; it is opened before the three Update calls so that they run in
            ' one transaction.
            Using myConn As New SqlConnection(myDBConnection.DBConnectionString)
                Dim mAdapterCSM As New SqlDataAdapter(cScriptCSM, myConn)
                ' The builder derives its commands from the select above. Only inserts run,
                ' because every row handed to Update is new.
                Dim mBuilderCSM As New SqlCommandBuilder(mAdapterCSM)
                Dim mAdapterCSD As New SqlDataAdapter(cScriptCSD, myConn)
                Dim mBuilderCSD As New SqlCommandBuilder(mAdapterCSD)
                Dim mAdapterCSMPayment As New SqlDataAdapter(cScriptCSMPayment, myConn)
                Dim mBuilderCSMPayment As New SqlCommandBuilder(mAdapterCSMPayment)


                Dim dtbCSM As New DataTable("AcCSM")
                mAdapterCSM.Fill(dtbCSM)
                Dim dtbCSD As New DataTable("AcCSD")
                mAdapterCSD.Fill(dtbCSD)
                Dim dtbCSMPayment As New DataTable("AcCSMPayment")
                mAdapterCSMPayment.Fill(dtbCSMPayment)

                ' Each assignment below needs a column of that exact name in AcCSM. A missing
                ' column throws, and the save returns False before anything is written.
                Dim drCSM As DataRow = dtbCSM.NewRow()
                drCSM("DocumentNo") = paramMyAcCSM.DocumentNo
                drCSM("AcCompanyID") = paramMyAcCSM.AcCompanyID
                drCSM("AcLocationID") = paramMyAcCSM.AcLocationID
                drCSM("AcTerminalID") = paramMyAcCSM.AcTerminalID
                drCSM("AcCustomerID") = paramMyAcCSM.AcCustomerID
                drCSM("AcSalesmanID") = paramMyAcCSM.AcSalesmanID
                drCSM("DocumentDate") = paramMyAcCSM.DocumentDate
                drCSM("DocumentTime") = paramMyAcCSM.DocumentTime
                drCSM("DocumentStatus") = paramMyAcCSM.DocumentStatus
                drCSM("AcPersonalID") = paramMyAcCSM.AcPersonalID
                drCSM("DocumentRemark") = paramMyAcCSM.DocumentRemark
                drCSM("TableNo") = paramMyAcCSM.TableNo
                drCSM("PaxCount") = paramMyAcCSM.PaxCount
                drCSM("AmountCash") = paramMyAcCSM.AmountCash
                drCSM("AmountCard") = paramMyAcCSM.AmountCard
                drCSM("AmountOther") = paramMyAcCSM.AmountOther
                drCSM("AmountChange") = paramMyAcCSM.AmountChange
                drCSM("AmountGross") = paramMyAcCSM.AmountGross
                drCSM("AmountDiscount") = paramMyAcCSM.AmountDiscount
                drCSM("AmountGovernmentTax") = paramMyAcCSM.AmountGovernmentTax
                drCSM("AmountServiceCharge") = paramMyAcCSM.AmountServiceCharge
                drCSM("AmountBankCharge") = paramMyAcCSM.AmountBankCharge
                drCSM("AmountCentBalance") = paramMyAcCSM.AmountCentBalance
                drCSM("AmountNet") = paramMyAcCSM.AmountNet
                drCSM("AcDiscountCode") = paramMyAcCSM.AcDiscountCode
                drCSM("DiscountReason") = paramMyAcCSM.DiscountReason
                drCSM("RefundReceiptNo") = paramMyAcCSM.RefundReceiptNo
                drCSM("CreateBy") = paramMyAcCSM.CreateBy
                drCSM("CreateDate") = paramMyAcCSM.CreateDate
                drCSM("EditBy") = paramMyAcCSM.EditBy
                drCSM("EditDate") = paramMyAcCSM.EditDate
                drCSM("Stamp") = paramMyAcCSM.Stamp
                drCSM("AmountFinal") = paramMyAcCSM.AmountFinal
                drCSM("IsDepositTransaction") = paramMyAcCSM.IsDepositTransaction

                drCSM("IsEnableGST") = paramMyAcCSM.IsEnableGST
                drCSM("AmountGST") = paramMyAcCSM.AmountGST
                drCSM("AmountLocalGST") = paramMyAcCSM.AmountLocalGST
                drCSM("AmountGSTExclusive") = paramMyAcCSM.AmountGSTExclusive
                drCSM("AmountLocalGSTExclusive") = paramMyAcCSM.AmountLocalGSTExclusive
                drCSM("AcTaxIDServiceCharge") = paramMyAcCSM.AcTaxIDServiceCharge
                drCSM("IsServiceChargeCompoundTax") = paramMyAcCSM.IsServiceChargeCompoundTax
                drCSM("AmountServiceChargeGSTAmount") = paramMyAcCSM.AmountServiceChargeGSTAmount
                drCSM("AmountServiceChargeWithGSTAmount") = paramMyAcCSM.AmountServiceChargeWithGSTAmount
                drCSM("AmountServiceChargeWithoutGSTAmount") = paramMyAcCSM.AmountServiceChargeWithoutGSTAmount

                drCSM("AcCountryID") = paramMyAcCSM.AcCountryID

                drCSM("AmountItemAmountTotal") = paramMyAcCSM.AmountItemAmountTotal
                drCSM("AmountItemDiscountTotal") = paramMyAcCSM.AmountItemDiscountTotal
                drCSM("AmountGSTTotal") = paramMyAcCSM.AmountGSTTotal
                drCSM("AmountOtherBalance") = paramMyAcCSM.AmountOtherBalance

                drCSM("AcAccountDepartmentID") = paramMyAcCSM.AcAccountDepartmentID
                drCSM("AcAccountJobID") = paramMyAcCSM.AcAccountJobID

                drCSM("AccountNoBankCharge") = paramMyAcCSM.AccountNoBankCharge
                drCSM("AccountNoServiceCharge") = paramMyAcCSM.AccountNoServiceCharge
                drCSM("AccountNoDiscount") = paramMyAcCSM.AccountNoDiscount
                drCSM("AccountNoTax") = paramMyAcCSM.AccountNoTax
                drCSM("AccountNoRoundCent") = paramMyAcCSM.AccountNoRoundCent
                drCSM("AccountNoOtherBalance") = paramMyAcCSM.AccountNoOtherBalance
                drCSM("AccountNoSalesCashCollect") = paramMyAcCSM.AccountNoSalesCashCollect
                drCSM("AccountNoServiceChargeGST") = paramMyAcCSM.AccountNoServiceChargeGST


                drCSM("IsGSTFullTaxInv") = paramMyAcCSM.IsGSTFullTaxInv

                'ShipTo
                drCSM("ShipToRemark") = paramMyAcCSM.ShipToRemark
                drCSM("ShipToShipVia") = paramMyAcCSM.ShipToShipVia
                drCSM("ShipToAddress1") = paramMyAcCSM.ShipToAddress1
                drCSM("ShipToAddress2") = paramMyAcCSM.ShipToAddress2
                drCSM("ShipToAddress3") = paramMyAcCSM.ShipToAddress3
                drCSM("ShipToAddress4") = paramMyAcCSM.ShipToAddress4
                drCSM("ShipToPhone1") = paramMyAcCSM.ShipToPhone1
                drCSM("ShipToPhone2") = paramMyAcCSM.ShipToPhone2
                drCSM("ShipToFax") = paramMyAcCSM.ShipToFax
                drCSM("ShipToContact1") = paramMyAcCSM.ShipToContact1
                drCSM("ShipToContact2") = paramMyAcCSM.ShipToContact2
                drCSM("ShipToAttention") = paramMyAcCSM.ShipToAttention

                drCSM("IsRoundCent") = paramMyAcCSM.IsRoundCent
                drCSM("ExportDeclarationNumber") = paramMyAcCSM.ExportDeclarationNumber

                drCSM("AcDocumentChannelID") = paramMyAcCSM.AcDocumentChannelID
                drCSM("AcDocumentChannelOrderID") = paramMyAcCSM.AcDocumentChannelOrderID

                drCSM("IsEnableSVT") = paramMyAcCSM.IsEnableSVT
                drCSM("IsEnableSLT") = paramMyAcCSM.IsEnableSLT
                drCSM("SSTExemptionCertNumber") = paramMyAcCSM.SSTExemptionCertNumber
                drCSM("AcShippingMethodID") = paramMyAcCSM.AcShippingMethodID

                drCSM("IsEnableEInvoiceMYS") = paramMyAcCSM.IsEnableEInvoiceMYS
                drCSM("AcEInvoiceDocumentFlowID") = paramMyAcCSM.AcEInvoiceDocumentFlowID
                drCSM("AcEInvoiceDocumentStatusID") = paramMyAcCSM.AcEInvoiceDocumentStatusID
                drCSM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCSM.AcEInvoiceDocumentOverallStatusID
                ' Nullable dates that were never set go in as DBNull. The same pattern repeats for
                ' every optional date below.
                If paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drCSM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drCSM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCSM.
                        ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCSM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    drCSM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drCSM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCSM.
                        ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCSM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    drCSM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    drCSM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCSM.
                        ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCSM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drCSM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drCSM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCSM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCSM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    drCSM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drCSM("EInvoiceEligibleSubmitDateTo") = paramMyAcCSM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCSM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    drCSM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    drCSM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCSM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCSM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    drCSM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    drCSM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCSM.
                        EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCSM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    drCSM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    drCSM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCSM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCSM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    drCSM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    drCSM("EInvoiceEligibleCancelDateFrom") = paramMyAcCSM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCSM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    drCSM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    drCSM("EInvoiceEligibleCancelDateTo") = paramMyAcCSM.EInvoiceEligibleCancelDateTo
                End If
                drCSM("IsConsolidatedEInvoice") = paramMyAcCSM.IsConsolidatedEInvoice
                drCSM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCSM.EInvoiceDocumentNumber_Consolidated
                drCSM("EInvoiceRegName_Supplier") = paramMyAcCSM.EInvoiceRegName_Supplier
                drCSM("EInvoiceRegName_Buyer") = paramMyAcCSM.EInvoiceRegName_Buyer
                drCSM("EInvoiceRegTIN_Supplier") = paramMyAcCSM.EInvoiceRegTIN_Supplier
                drCSM("EInvoiceRegNumber_Supplier") = paramMyAcCSM.EInvoiceRegNumber_Supplier
                drCSM("EInvoiceSupplierIsMalaysian") = paramMyAcCSM.EInvoiceSupplierIsMalaysian
                drCSM("EInvoiceSupplierRegType") = paramMyAcCSM.EInvoiceSupplierRegType
                drCSM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCSM.EInvoiceSupplierRegNumber_NRIC
                drCSM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceSupplierRegNumber_PASSPORT
                drCSM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCSM.EInvoiceSupplierRegNumber_BRN
                drCSM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCSM.EInvoiceSupplierRegNumber_ARMY
                drCSM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCSM.EInvoiceRegSSTNumber_Supplier
                drCSM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCSM.EInvoiceRegTourismTaxRegNumber_Supplier
                drCSM("EInvoiceRegEmail_Supplier") = paramMyAcCSM.EInvoiceRegEmail_Supplier
                drCSM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCSM.AcEInvoiceSupplierMSICID_Supplier
                drCSM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCSM.EInvoiceRegBusinessActivityDescription_Supplier
                drCSM("EInvoiceRegTIN_Buyer") = paramMyAcCSM.EInvoiceRegTIN_Buyer
                drCSM("EInvoiceRegNumber_Buyer") = paramMyAcCSM.EInvoiceRegNumber_Buyer
                drCSM("EInvoiceBuyerIsMalaysian") = paramMyAcCSM.EInvoiceBuyerIsMalaysian
                drCSM("EInvoiceBuyerRegType") = paramMyAcCSM.EInvoiceBuyerRegType
                drCSM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCSM.EInvoiceBuyerRegNumber_NRIC
                drCSM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceBuyerRegNumber_PASSPORT
                drCSM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCSM.EInvoiceBuyerRegNumber_BRN
                drCSM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCSM.EInvoiceBuyerRegNumber_ARMY
                drCSM("EInvoiceRegSSTNumber_Buyer") = paramMyAcCSM.EInvoiceRegSSTNumber_Buyer
                drCSM("EInvoiceRegEmail_Buyer") = paramMyAcCSM.EInvoiceRegEmail_Buyer
                drCSM("EInvoiceAddressLine0_Supplier") = paramMyAcCSM.EInvoiceAddressLine0_Supplier
                drCSM("EInvoiceAddressLine1_Supplier") = paramMyAcCSM.EInvoiceAddressLine1_Supplier
                drCSM("EInvoiceAddressLine2_Supplier") = paramMyAcCSM.EInvoiceAddressLine2_Supplier
                drCSM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCSM.EInvoiceAddressPostalZone_Supplier
                drCSM("EInvoiceAddressCityName_Supplier") = paramMyAcCSM.EInvoiceAddressCityName_Supplier
                drCSM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCSM.AcEInvoiceAddressStateID_Supplier
                drCSM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCSM.AcEInvoiceAddressCountryID_Supplier
                drCSM("EInvoiceAddressLine0_Buyer") = paramMyAcCSM.EInvoiceAddressLine0_Buyer
                drCSM("EInvoiceAddressLine1_Buyer") = paramMyAcCSM.EInvoiceAddressLine1_Buyer
                drCSM("EInvoiceAddressLine2_Buyer") = paramMyAcCSM.EInvoiceAddressLine2_Buyer
                drCSM("EInvoiceAddressPostalZone_Buyer") = paramMyAcCSM.EInvoiceAddressPostalZone_Buyer
                drCSM("EInvoiceAddressCityName_Buyer") = paramMyAcCSM.EInvoiceAddressCityName_Buyer
                drCSM("AcEInvoiceAddressStateID_Buyer") = paramMyAcCSM.AcEInvoiceAddressStateID_Buyer
                drCSM("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCSM.AcEInvoiceAddressCountryID_Buyer
                drCSM("EInvoiceRegContactNumber_Supplier") = paramMyAcCSM.EInvoiceRegContactNumber_Supplier
                drCSM("EInvoiceRegContactNumber_Buyer") = paramMyAcCSM.EInvoiceRegContactNumber_Buyer
                drCSM("EInvoiceVersion") = paramMyAcCSM.EInvoiceVersion
                drCSM("AcEInvoiceDocumentTypeID") = paramMyAcCSM.AcEInvoiceDocumentTypeID
                drCSM("EInvoiceDocumentNumber") = paramMyAcCSM.EInvoiceDocumentNumber
                drCSM("EInvoiceValidationUUID_Original") = paramMyAcCSM.EInvoiceValidationUUID_Original
                drCSM("EInvoiceCancelReason") = paramMyAcCSM.EInvoiceCancelReason
                drCSM("EInvoiceDate") = paramMyAcCSM.EInvoiceDate
                drCSM("EInvoiceDateTime") = paramMyAcCSM.EInvoiceDateTime
                drCSM("EInvoiceIssuerDigitalSignature") = paramMyAcCSM.EInvoiceIssuerDigitalSignature
                drCSM("AcEInvoiceCurrencyID") = paramMyAcCSM.AcEInvoiceCurrencyID
                drCSM("EInvoiceCurrencyRate") = paramMyAcCSM.EInvoiceCurrencyRate
                drCSM("AcEInvoiceBillingFrequencyID") = paramMyAcCSM.AcEInvoiceBillingFrequencyID
                If paramMyAcCSM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    drCSM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    drCSM("EInvoiceBillingPeriodStartDate") = paramMyAcCSM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCSM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    drCSM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    drCSM("EInvoiceBillingPeriodEndDate") = paramMyAcCSM.EInvoiceBillingPeriodEndDate
                End If
                drCSM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCSM.AcEInvoiceItemTaxTypeID_Document
                drCSM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCSM.EInvoiceDocumentTaxAmountPerTaxType
                drCSM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCSM.
                    EInvoiceDocumentTotalTaxableAmountPerTaxType
                drCSM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCSM.EInvoiceDocumentTaxExemptionDetails
                drCSM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCSM.EInvoiceDocumentAmountExemptedFromTax
                drCSM("EInvoiceTotalExcludingTax") = paramMyAcCSM.EInvoiceTotalExcludingTax
                drCSM("EInvoiceTotalIncludingTax") = paramMyAcCSM.EInvoiceTotalIncludingTax
                drCSM("EInvoiceTotalNetAmount") = paramMyAcCSM.EInvoiceTotalNetAmount
                drCSM("EInvoiceTotalDiscountValue") = paramMyAcCSM.EInvoiceTotalDiscountValue
                drCSM("EInvoiceTotalFeeChargeAmount") = paramMyAcCSM.EInvoiceTotalFeeChargeAmount
                drCSM("EInvoiceTotalTaxAmount") = paramMyAcCSM.EInvoiceTotalTaxAmount
                drCSM("EInvoiceTotalPayableAmount") = paramMyAcCSM.EInvoiceTotalPayableAmount
                drCSM("EInvoiceRoundingAmount") = paramMyAcCSM.EInvoiceRoundingAmount
                drCSM("AcEInvoicePaymentModeID") = paramMyAcCSM.AcEInvoicePaymentModeID
                drCSM("EInvoiceSupplierBankAccountNumber") = paramMyAcCSM.EInvoiceSupplierBankAccountNumber
                drCSM("EInvoicePaymentTerms") = paramMyAcCSM.EInvoicePaymentTerms
                drCSM("EInvoicePrePaymentAmount") = paramMyAcCSM.EInvoicePrePaymentAmount
                If paramMyAcCSM.EInvoicePrePaymentDate Is Nothing Then
                    drCSM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    drCSM("EInvoicePrePaymentDate") = paramMyAcCSM.EInvoicePrePaymentDate
                End If
                If paramMyAcCSM.EInvoicePrePaymentDateTime Is Nothing Then
                    drCSM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    drCSM("EInvoicePrePaymentDateTime") = paramMyAcCSM.EInvoicePrePaymentDateTime
                End If
                drCSM("EInvoicePrePaymentReferenceNumber") = paramMyAcCSM.EInvoicePrePaymentReferenceNumber
                drCSM("EInvoiceBillReferenceNumber") = paramMyAcCSM.EInvoiceBillReferenceNumber
                drCSM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCSM.EInvoiceIsShippingRecipientApplicable
                drCSM("EInvoiceIsBillingSameAsShipping") = paramMyAcCSM.EInvoiceIsBillingSameAsShipping
                drCSM("EInvoiceShippingRecipientName") = paramMyAcCSM.EInvoiceShippingRecipientName
                drCSM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine0
                drCSM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine1
                drCSM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCSM.EInvoiceShippingRecipientAddressLine2
                drCSM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCSM.
                    EInvoiceShippingRecipientAddressPostalZone
                drCSM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCSM.EInvoiceShippingRecipientAddressCityName
                drCSM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCSM.
                    AcEInvoiceAddressStateID_ShippingRecipient
                drCSM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCSM.
                    AcEInvoiceAddressCountryID_ShippingRecipient
                drCSM("EInvoiceShippingRecipientTIN") = paramMyAcCSM.EInvoiceShippingRecipientTIN
                drCSM("EInvoiceShippingRecipientRegNumber") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber
                drCSM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCSM.EInvoiceShippingRecipientIsMalaysian
                drCSM("EInvoiceShippingRecipientRegType") = paramMyAcCSM.EInvoiceShippingRecipientRegType
                drCSM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_NRIC
                drCSM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drCSM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_BRN
                drCSM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCSM.EInvoiceShippingRecipientRegNumber_ARMY
                drCSM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCSM.EInvoiceCustomsFormReferenceNumber
                drCSM("EInvoiceIncoterms") = paramMyAcCSM.EInvoiceIncoterms
                drCSM("EInvoiceFreeTradeAgreement") = paramMyAcCSM.EInvoiceFreeTradeAgreement
                drCSM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCSM.EInvoiceAuthorisationNumberForCertifiedExporter
                drCSM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCSM.EInvoiceCustomsFormNo2ReferenceNumber
                drCSM("EInvoiceAdditionalDiscountAmount") = paramMyAcCSM.EInvoiceAdditionalDiscountAmount
                drCSM("EInvoiceAdditionalFeeAmount") = paramMyAcCSM.EInvoiceAdditionalFeeAmount
                drCSM("EInvoiceOtherChargesIsEnabled") = paramMyAcCSM.EInvoiceOtherChargesIsEnabled
                drCSM("EInvoiceOtherChargesAmount") = paramMyAcCSM.EInvoiceOtherChargesAmount
                drCSM("EInvoiceOtherChargesReason") = paramMyAcCSM.EInvoiceOtherChargesReason
                drCSM("EInvoiceSubmissionUUID") = paramMyAcCSM.EInvoiceSubmissionUUID
                drCSM("EInvoiceValidationUUID") = paramMyAcCSM.EInvoiceValidationUUID
                If paramMyAcCSM.EInvoiceValidationDateTime Is Nothing Then
                    drCSM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    drCSM("EInvoiceValidationDateTime") = paramMyAcCSM.EInvoiceValidationDateTime
                End If
                If paramMyAcCSM.EInvoiceValidationDate Is Nothing Then
                    drCSM("EInvoiceValidationDate") = DBNull.Value
                Else
                    drCSM("EInvoiceValidationDate") = paramMyAcCSM.EInvoiceValidationDate
                End If
                drCSM("EInvoiceValidationLink") = paramMyAcCSM.EInvoiceValidationLink
                drCSM("EInvoiceSubmissionDocumentUUID") = paramMyAcCSM.EInvoiceSubmissionDocumentUUID
                drCSM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCSM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                drCSM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCSM.EInvoiceSubmissionDocumentIsRejected
                drCSM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorCode
                drCSM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCSM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drCSM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCSM.
                    EInvoiceSubmissionDocumentRejectedErrorTarget
                drCSM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCSM.
                    EInvoiceSubmissionDocumentRejectedErrorDetails
                If paramMyAcCSM.EInvoiceSubmissionRequestDate Is Nothing Then
                    drCSM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    drCSM("EInvoiceSubmissionRequestDate") = paramMyAcCSM.EInvoiceSubmissionRequestDate
                End If
                drCSM("EInvoiceSubmissionRequestBy") = paramMyAcCSM.EInvoiceSubmissionRequestBy
                drCSM("EInvoiceSubmissionRequestBody") = paramMyAcCSM.EInvoiceSubmissionRequestBody
                If paramMyAcCSM.EInvoiceSubmissionResponseDate Is Nothing Then
                    drCSM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    drCSM("EInvoiceSubmissionResponseDate") = paramMyAcCSM.EInvoiceSubmissionResponseDate
                End If
                drCSM("EInvoiceSubmissionResponseBy") = paramMyAcCSM.EInvoiceSubmissionResponseBy
                drCSM("EInvoiceSubmissionResponseBody") = paramMyAcCSM.EInvoiceSubmissionResponseBody
                drCSM("EInvoiceSubmissionResponseIsError") = paramMyAcCSM.EInvoiceSubmissionResponseIsError
                drCSM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCSM.
                    EInvoiceSubmissionResponseErrorHttpStatusCode
                drCSM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCSM.EInvoiceSubmissionResponseErrorCode
                drCSM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCSM.EInvoiceSubmissionResponseErrorMessage
                drCSM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCSM.EInvoiceSubmissionResponseErrorTarget
                drCSM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCSM.EInvoiceSubmissionResponseErrorDetails
                If paramMyAcCSM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    drCSM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    drCSM("EInvoiceGetSubmissionRequestDate") = paramMyAcCSM.EInvoiceGetSubmissionRequestDate
                End If
                drCSM("EInvoiceGetSubmissionRequestBy") = paramMyAcCSM.EInvoiceGetSubmissionRequestBy
                drCSM("EInvoiceGetSubmissionRequestBody") = paramMyAcCSM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCSM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    drCSM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    drCSM("EInvoiceGetSubmissionResponseDate") = paramMyAcCSM.EInvoiceGetSubmissionResponseDate
                End If
                drCSM("EInvoiceGetSubmissionResponseBy") = paramMyAcCSM.EInvoiceGetSubmissionResponseBy
                drCSM("EInvoiceGetSubmissionResponseBody") = paramMyAcCSM.EInvoiceGetSubmissionResponseBody
                drCSM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCSM.EInvoiceGetSubmissionResponseIsError
                drCSM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCSM.
                    EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drCSM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorCode
                drCSM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorMessage
                drCSM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorTarget
                drCSM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCSM.EInvoiceGetSubmissionResponseErrorDetails
                drCSM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputSubmissionUUID
                drCSM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    drCSM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    drCSM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCSM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                drCSM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCSM.EInvoiceGetSubmissionOutputOverallStatus
                drCSM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentUUID
                drCSM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCSM.
                    EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drCSM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentLongID
                drCSM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCSM.
                    EInvoiceGetSubmissionOutputDocumentInternalID
                drCSM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTypeName
                drCSM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCSM.
                    EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drCSM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drCSM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drCSM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drCSM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    drCSM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    drCSM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCSM.
                        EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    drCSM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    drCSM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCSM.
                        EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    drCSM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    drCSM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCSM.
                        EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                drCSM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drCSM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drCSM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drCSM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentTotal
                drCSM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCSM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCSM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    drCSM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    drCSM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCSM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCSM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    drCSM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    drCSM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCSM.
                        EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                drCSM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCSM.
                    EInvoiceGetSubmissionOutputDocumentStatusReason
                drCSM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCSM.
                    EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If paramMyAcCSM.EInvoiceCancelRequestDate Is Nothing Then
                    drCSM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    drCSM("EInvoiceCancelRequestDate") = paramMyAcCSM.EInvoiceCancelRequestDate
                End If
                drCSM("EInvoiceCancelRequestBy") = paramMyAcCSM.EInvoiceCancelRequestBy
                drCSM("EInvoiceCancelRequestBody") = paramMyAcCSM.EInvoiceCancelRequestBody
                If paramMyAcCSM.EInvoiceCancelResponseDate Is Nothing Then
                    drCSM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    drCSM("EInvoiceCancelResponseDate") = paramMyAcCSM.EInvoiceCancelResponseDate
                End If
                drCSM("EInvoiceCancelResponseBy") = paramMyAcCSM.EInvoiceCancelResponseBy
                drCSM("EInvoiceCancelResponseBody") = paramMyAcCSM.EInvoiceCancelResponseBody
                drCSM("EInvoiceCancelResponseIsError") = paramMyAcCSM.EInvoiceCancelResponseIsError
                drCSM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCSM.EInvoiceCancelResponseErrorHttpStatusCode
                drCSM("EInvoiceCancelResponseErrorCode") = paramMyAcCSM.EInvoiceCancelResponseErrorCode
                drCSM("EInvoiceCancelResponseErrorMessage") = paramMyAcCSM.EInvoiceCancelResponseErrorMessage
                drCSM("EInvoiceCancelResponseErrorTarget") = paramMyAcCSM.EInvoiceCancelResponseErrorTarget
                drCSM("EInvoiceCancelResponseErrorDetails") = paramMyAcCSM.EInvoiceCancelResponseErrorDetails
                drCSM("EInvoiceProcessStamp") = paramMyAcCSM.EInvoiceProcessStamp
                drCSM("EInvoiceProcessName") = paramMyAcCSM.EInvoiceProcessName
                drCSM("EInvoiceProcessBy") = paramMyAcCSM.EInvoiceProcessBy
                If paramMyAcCSM.EInvoiceProcessStartDate Is Nothing Then
                    drCSM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    drCSM("EInvoiceProcessStartDate") = paramMyAcCSM.EInvoiceProcessStartDate
                End If
                If paramMyAcCSM.EInvoiceProcessEndDate Is Nothing Then
                    drCSM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    drCSM("EInvoiceProcessEndDate") = paramMyAcCSM.EInvoiceProcessEndDate
                End If
                drCSM("EInvoiceProcessLog") = paramMyAcCSM.EInvoiceProcessLog
                drCSM("EInvoiceSEPSelfServiceUrl") = paramMyAcCSM.EInvoiceSEPSelfServiceUrl
                drCSM("EInvoiceMatchType") = paramMyAcCSM.EInvoiceMatchType
                drCSM("EInvoiceMatchDocumentNo") = paramMyAcCSM.EInvoiceMatchDocumentNo
                drCSM("EInvoiceMatchReferenceNumber") = paramMyAcCSM.EInvoiceMatchReferenceNumber


                ' Rows added this way are in the Added state, which makes Update run an INSERT for
                ' each.
                dtbCSM.Rows.Add(drCSM)

                ' One row for each item, the round-cent line included, keyed by DocumentNo and the
                ' ItemNo given in DoCalculate.
                For Each rowAcCSD In paramMyAcCSD
                    Dim rCSD As DataRow = dtbCSD.NewRow()
                    rCSD("DocumentNo") = rowAcCSD.DocumentNo
                    rCSD("ItemNo") = rowAcCSD.ItemNo
                    rCSD("RecNo") = rowAcCSD.RecNo
                    rCSD("AcCompanyID") = rowAcCSD.AcCompanyID
                    rCSD("AcStockID") = rowAcCSD.AcStockID
                    rCSD("AcStockUOMID") = rowAcCSD.AcStockUOMID
                    rCSD("StockBarcode") = rowAcCSD.StockBarcode
                    rCSD("ItemNotes") = rowAcCSD.ItemNotes
                    rCSD("ItemCost") = rowAcCSD.ItemCost
                    rCSD("ItemQuantity") = rowAcCSD.ItemQuantity
                    rCSD("ItemPrice") = rowAcCSD.ItemPrice
                    rCSD("ItemAmount") = rowAcCSD.ItemAmount
                    rCSD("ItemDiscount1Amount") = rowAcCSD.ItemDiscount1Amount
                    rCSD("ItemDiscount2Amount") = rowAcCSD.ItemDiscount2Amount
                    rCSD("ItemDiscount3Amount") = rowAcCSD.ItemDiscount3Amount
                    rCSD("ItemDiscount1Percent") = rowAcCSD.ItemDiscount1Percent
                    rCSD("ItemDiscount2Percent") = rowAcCSD.ItemDiscount2Percent
                    rCSD("ItemDiscount3Percent") = rowAcCSD.ItemDiscount3Percent
                    rCSD("ItemTotal") = rowAcCSD.ItemTotal
                    rCSD("ItemPromotionPrice") = rowAcCSD.ItemPromotionPrice
                    rCSD("AcSalesmanID") = rowAcCSD.AcSalesmanID
                    rCSD("AcDiscountCode") = rowAcCSD.AcDiscountCode
                    rCSD("DiscountReason") = rowAcCSD.DiscountReason
                    rCSD("VoidReason") = rowAcCSD.VoidReason
                    rCSD("CreateBy") = rowAcCSD.CreateBy
                    rCSD("CreateDate") = rowAcCSD.CreateDate
                    rCSD("EditBy") = rowAcCSD.EditBy
                    rCSD("EditDate") = rowAcCSD.EditDate
                    rCSD("Stamp") = rowAcCSD.Stamp
                    rCSD("IsTradeIn") = rowAcCSD.IsTradeIn
                    rCSD("AcTaxID") = rowAcCSD.AcTaxID
                    rCSD("ItemIsGSTExclusive") = rowAcCSD.ItemIsGSTExclusive
                    rCSD("ItemGSTPercent") = rowAcCSD.ItemGSTPercent
                    rCSD("ItemPriceInput") = rowAcCSD.ItemPriceInput
                    rCSD("ItemPriceWithGST") = rowAcCSD.ItemPriceWithGST
                    rCSD("ItemPriceWithoutGST") = rowAcCSD.ItemPriceWithoutGST
                    rCSD("ItemDiscountType") = rowAcCSD.ItemDiscountType
                    rCSD("ItemDiscountAmount") = rowAcCSD.ItemDiscountAmount
                    rCSD("ItemDiscountAmountWithGST") = rowAcCSD.ItemDiscountAmountWithGST
                    rCSD("ItemDiscountAmountWithoutGST") = rowAcCSD.ItemDiscountAmountWithoutGST
                    rCSD("ItemTotalWithGST") = rowAcCSD.ItemTotalWithGST
                    rCSD("ItemGSTAmount") = rowAcCSD.ItemGSTAmount
                    rCSD("ItemLocalGSTAmount") = rowAcCSD.ItemLocalGSTAmount

                    rCSD("MatchIsActive") = rowAcCSD.MatchIsActive
                    rCSD("MatchType") = rowAcCSD.MatchType
                    rCSD("MatchDocumentNo") = rowAcCSD.MatchDocumentNo
                    rCSD("MatchItemNo") = rowAcCSD.MatchItemNo

                    rCSD("ItemDisplaySeq") = rowAcCSD.ItemDisplaySeq

                    rCSD("ItemIsGSTInclusive") = rowAcCSD.ItemIsGSTInclusive
                    rCSD("ItemIsCapitalGoods") = rowAcCSD.ItemIsCapitalGoods
                    rCSD("ItemTotalWithoutGST") = rowAcCSD.ItemTotalWithoutGST
                    rCSD("AccountNoItem") = rowAcCSD.AccountNoItem
                    rCSD("AccountNoGST") = rowAcCSD.AccountNoGST
                    rCSD("AcAccountDepartmentID") = rowAcCSD.AcAccountDepartmentID
                    rCSD("AcAccountJobID") = rowAcCSD.AcAccountJobID

                    rCSD("AcDocumentChannelID") = rowAcCSD.AcDocumentChannelID
                    rCSD("AcSalesmanID02") = rowAcCSD.AcSalesmanID02
                    rCSD("SalesmanCommissionAmount") = rowAcCSD.SalesmanCommissionAmount
                    rCSD("SalesmanCommissionAmount02") = rowAcCSD.SalesmanCommissionAmount02
                    rCSD("AcTariffID") = rowAcCSD.AcTariffID
                    rCSD("ItemRemark3") = rowAcCSD.ItemRemark3

                    rCSD("AcCSDID") = rowAcCSD.AcCSDID
                    rCSD("PositionNo") = rowAcCSD.PositionNo
                    rCSD("AutoCouponFixDiscAmt") = rowAcCSD.AutoCouponFixDiscAmt
                    rCSD("AutoCoupon") = rowAcCSD.AutoCoupon

                    'Handle EInvoice product
                    rCSD("AcEInvoiceItemClassificationID") = rowAcCSD.AcEInvoiceItemClassificationID
                    rCSD("EInvoiceItemDescription") = rowAcCSD.EInvoiceItemDescription
                    rCSD("EInvoiceItemUnitPrice") = rowAcCSD.EInvoiceItemUnitPrice
                    rCSD("AcEInvoiceItemTaxTypeID") = rowAcCSD.AcEInvoiceItemTaxTypeID
                    rCSD("EInvoiceItemTaxRate") = rowAcCSD.EInvoiceItemTaxRate
                    rCSD("EInvoiceItemTaxAmount") = rowAcCSD.EInvoiceItemTaxAmount
                    rCSD("EInvoiceItemTaxExemptionDetails") = rowAcCSD.EInvoiceItemTaxExemptionDetails
                    rCSD("EInvoiceItemAmountExemptedFromTax") = rowAcCSD.EInvoiceItemAmountExemptedFromTax
                    rCSD("EInvoiceItemSubTotal") = rowAcCSD.EInvoiceItemSubTotal
                    rCSD("EInvoiceItemTotalExcludingTax") = rowAcCSD.EInvoiceItemTotalExcludingTax
                    rCSD("EInvoiceItemQuantity") = rowAcCSD.EInvoiceItemQuantity
                    rCSD("EInvoiceItemMeasurement") = rowAcCSD.EInvoiceItemMeasurement
                    rCSD("EInvoiceItemDiscountRate") = rowAcCSD.EInvoiceItemDiscountRate
                    rCSD("EInvoiceItemDiscountAmount") = rowAcCSD.EInvoiceItemDiscountAmount
                    rCSD("EInvoiceItemFeeChargeRate") = rowAcCSD.EInvoiceItemFeeChargeRate
                    rCSD("EInvoiceItemFeeChargeAmount") = rowAcCSD.EInvoiceItemFeeChargeAmount
                    rCSD("EInvoiceItemProductTariffCode") = rowAcCSD.EInvoiceItemProductTariffCode
                    rCSD("AcEInvoiceItemOriginCountryID") = rowAcCSD.AcEInvoiceItemOriginCountryID
                    rCSD("AcINCardPointExemptID") = rowAcCSD.AcINCardPointExemptID

                    dtbCSD.Rows.Add(rCSD)
                Next

                ' Payment rows keep the ItemNo that DoCalculate numbered, not the sheet's ItemNo
                ' column.
                For Each rowAcCSMPayment In paramMyAcCSMPayment
                    Dim rCSMPayment As DataRow = dtbCSMPayment.NewRow()
                    rCSMPayment("DocumentNo") = rowAcCSMPayment.DocumentNo
                    rCSMPayment("ItemNo") = rowAcCSMPayment.ItemNo
                    rCSMPayment("AcPaymentCode") = rowAcCSMPayment.AcPaymentCode
                    rCSMPayment("Amount") = rowAcCSMPayment.Amount
                    rCSMPayment("CardNo") = rowAcCSMPayment.CardNo
                    rCSMPayment("ApprovalCode") = rowAcCSMPayment.ApprovalCode
                    rCSMPayment("BankCharges") = rowAcCSMPayment.BankCharges
                    rCSMPayment("BankName") = rowAcCSMPayment.BankName
                    rCSMPayment("CardName") = rowAcCSMPayment.CardName
                    rCSMPayment("EwalletPaymentType") = rowAcCSMPayment.EwalletPaymentType
                    rCSMPayment("AcCSMPaymentID") = rowAcCSMPayment.AcCSMPaymentID

                    dtbCSMPayment.Rows.Add(rCSMPayment)

                Next

                ' The header is written first, then items, then payments, all in one
                ' transaction, so a failure in a later call also undoes the earlier rows.
                myConn.Open()
                Using myTrans As SqlTransaction = myConn.BeginTransaction()
                    mAdapterCSM.SelectCommand.Transaction = myTrans
                    mAdapterCSD.SelectCommand.Transaction = myTrans
                    mAdapterCSMPayment.SelectCommand.Transaction = myTrans
                    mAdapterCSM.Update(dtbCSM)
                    mAdapterCSD.Update(dtbCSD)
                    mAdapterCSMPayment.Update(dtbCSMPayment)
                    ' Commit is reached only if all three Update calls succeed. Leaving the Using
                    ' block without it disposes the transaction, which rolls it back.
                    myTrans.Commit()
                End Using
            End Using
            mlngResult = True
        Catch ex As Exception
            paramError = ex.Message
            mlngResult = False
        End Try

        Return mlngResult
    End Function

    ''' <summary>
    ''' Runs the stored procedure pfPostCusCashSales for the document number on a new connection.
    ''' Any error, including a timeout, returns False with the message in paramError. DoSyncData
    ''' calls this only after DoSaveToDatabase has returned True.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCSM As AcCSM, ByRef paramError As String) As Boolean
        Dim mlngResult As Boolean = False

        Try

            Using myConn As New SqlConnection(myDBConnection.DBConnectionString)
                myConn.Open()
                ' The 600-second timeout gives the procedure up to ten minutes, against the
                ' default of 30 seconds for SqlCommand.
                Dim cmd = New SqlCommand("EXEC pfPostCusCashSales @DocumentNo", myConn) With {.CommandType = CommandType.Text, .CommandTimeout = 600}
                cmd.Parameters.AddWithValue("DocumentNo", paramMyAcCSM.DocumentNo)
                cmd.ExecuteNonQuery()
                myConn.Close()
            End Using


            mlngResult = True
        Catch ex As Exception
            paramError = ex.Message
            mlngResult = False
        End Try

        Return mlngResult
    End Function

    ''' <summary>
    ''' Appends the required column names of the three sheets to the lists that IsValidExcelColumns
    ''' reads. The names must match the workbook's column headers.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            .Add("DocumentNo")
            .Add("AcLocationID")
            .Add("AcTerminalID")
            .Add("AcCustomerID")
            .Add("DocumentDate")
            .Add("AcPersonalID")
            .Add("AmountCentBalance")
            .Add("AmountServiceCharge")
            .Add("DocumentRemark")
            .Add("RefundReceiptNo")
            .Add("EInvoiceRegName_Buyer")
            .Add("EInvoiceRegTIN_Buyer")
            .Add("EInvoiceRegNumber_Buyer")
            .Add("EInvoiceBuyerRegType")
            .Add("EInvoiceRegSSTNumber_Buyer")
            .Add("EInvoiceRegEmail_Buyer")
            .Add("EInvoiceRegContactNumber_Buyer")
            .Add("EInvoiceAddressLine0_Buyer")
            .Add("EInvoiceAddressLine1_Buyer")
            .Add("EInvoiceAddressLine2_Buyer")
            .Add("EInvoiceAddressPostalZone_Buyer")
            .Add("EInvoiceAddressCityName_Buyer")
            .Add("AcEInvoiceAddressStateID_Buyer")
            .Add("AcEInvoiceAddressCountryID_Buyer")
        End With

        With FExpectedColumnList_AcCSD
            .Add("DocumentNo")
            .Add("AcStockID")
            .Add("AcStockUOMID")
            .Add("ItemNotes")
            .Add("ItemQuantity")
            .Add("ItemPrice")
            .Add("ItemDiscountAmount")
            .Add("ItemTotal")
            .Add("TaxType")
            .Add("ItemTaxAmount")
            .Add("AcEInvoiceItemClassificationID")
            .Add("AcEInvoiceItemTaxTypeID")
        End With

        With FExpectedColumnList_Payment
            .Add("DocumentNo")
            .Add("ItemNo")
            .Add("AcPaymentCode")
            .Add("Amount")
        End With

    End Sub
    ''' <summary>
    ''' Checks the header, item and payment tables against their lists, and adds each missing name
    ''' to paramColumnsNotFound. It returns True only when no name is missing. If the dataset has
    ''' fewer than three tables, the index throws, the catch returns False, and the list holds only
    ''' the names found missing before that point, which may be none.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim mlngResult As Boolean = False

        Try
            Dim mlngColumnNotFound As Integer = 0
            For Each itmLoop In FExpectedColumnList
                ' IndexOf gives -1 for a missing column, so the test reads as: the name is not
                ' present.
                If Not dsExcelImported.Tables(0).Columns.IndexOf(itmLoop) >= 0 Then
                    mlngColumnNotFound = mlngColumnNotFound + 1
                    paramColumnsNotFound.Add(itmLoop)
                End If
            Next

            For Each itmLoop In FExpectedColumnList_AcCSD
                If Not dsExcelImported.Tables(1).Columns.IndexOf(itmLoop) >= 0 Then
                    mlngColumnNotFound = mlngColumnNotFound + 1
                    paramColumnsNotFound.Add(itmLoop)
                End If
            Next

            For Each itmLoop In FExpectedColumnList_Payment
                If Not dsExcelImported.Tables(2).Columns.IndexOf(itmLoop) >= 0 Then
                    mlngColumnNotFound = mlngColumnNotFound + 1
                    paramColumnsNotFound.Add(itmLoop)
                End If
            Next


            If mlngColumnNotFound = 0 Then
                mlngResult = True
            Else
                mlngResult = False
            End If
        Catch ex As Exception
            mlngResult = False
        End Try


        Return mlngResult
    End Function

    ''' <summary>
    ''' Returns the PaymentType of a payment code, or an empty string when the code is not found or
    ''' the query fails in any way. When several rows come back, the last one wins.
    ''' </summary>
    Private Function GetPaymentType(ByVal paramAcPaymentCode As String, paramAcDbConnection As AcDBConnection) As String
        Dim mstrResult As String = String.Empty

        Using myConnection As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                myConnection.Open()

                Dim mDB As New SymeTra("SELECT PaymentType FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                mDB.SetParameter("AcPaymentCode", paramAcPaymentCode, True)
                Dim dt As DataTable = mDB.ExecuteDataTable(myConnection)
                For Each dtRow As DataRow In dt.Rows
                    ' CStr throws on a NULL PaymentType, and the catch below turns that into an
                    ' empty result as well.
                    mstrResult = CStr(dtRow("PaymentType"))
                Next

                myConnection.Close()
            Catch ex As Exception
                mstrResult = String.Empty
            End Try
        End Using

        Return mstrResult
    End Function

    ''' <summary>
    ''' Returns the payment code's type and e-invoice exclusion flag. A code that is not found
    ''' gives an AcPayment with empty fields. A query failure is thrown on to the caller. If
    ''' several rows come back, the last one wins.
    ''' </summary>
    Private Function GetAcPayment(ByVal paramAcPaymentCode As String, paramAcDbConnection As AcDBConnection) As AcPayment
        Dim mObjectResult As New AcPayment

        Using myConnection As New SqlConnection(paramAcDbConnection.DBConnectionString)
            Try
                myConnection.Open()

                Dim mDB As New SymeTra("SELECT AcPaymentCode, AcPaymentDesc, PaymentType, IsExcludeEInvoiceAmount FROM AcPayment WHERE AcPaymentCode = @AcPaymentCode#s")
                mDB.SetParameter("AcPaymentCode", paramAcPaymentCode, True)
                Dim dt As DataTable = mDB.ExecuteDataTable(myConnection)
                For Each dtRow As DataRow In dt.Rows
                    mObjectResult.AcPaymentCode = dtRow("AcPaymentCode").ToString()
                    mObjectResult.AcPaymentDesc = dtRow("AcPaymentDesc").ToString()
                    mObjectResult.PaymentType = dtRow("PaymentType").ToString()
                    ' ToString turns NULL columns into empty strings, so a NULL flag reads as
                    ' blank and counts as not Y in the prepayment sum.
                    mObjectResult.IsExcludeEInvoiceAmount = dtRow("IsExcludeEInvoiceAmount").ToString()
                Next

                myConnection.Close()
            Catch ex As Exception
                ' Throw without an argument rethrows with the original stack. The Using block
                ' still disposes the connection.
                Throw
            End Try
        End Using

        Return mObjectResult
    End Function
End Class
