Imports System.IO
Imports System.Text
Imports System.Data.SqlClient

Imports FlexCel.Core
Imports FlexCel.XlsAdapter

Imports DevExpress.XtraBars.Ribbon
Imports DevExpress.Utils

Imports DevExpress.Spreadsheet
Imports DevExpress.Office.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.ViewInfo
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraSpreadsheet.Commands
Imports DevExpress.XtraSpreadsheet.Model
Imports DevExpress.XtraSpreadsheet.Services
Imports DevExpress.XtraSpreadsheet.Utils

Imports SmartEInvoiceRestClient

Imports SmartAccLibrary
Imports ValbeRo.EldeNix.DynaMod.Models

''' <summary>
''' Integration task that imports customer credit notes from spreadsheet files. Each sheet row is
''' one note line, with the note's header values repeated on it. Rows are grouped by
''' AcCusCreditNoteMID into one header and its lines, then checked, saved and posted one note at a
''' time.
''' </summary>
Public Class SmartIntegrationTaskRun_FENNEVEX_IMPORT_CUS_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase


    ''' <summary>
    ''' Shared connection for the customer and tax lookups. It is rebuilt at the start of every run.
    ''' </summary>
    Private myConnection As New SqlConnection

    ''' <summary>
    ''' Holds the column names that IsValidExcelColumns requires in the first sheet.
    ''' DoInit_ExpectedColumnList adds the names with Add, and DoSyncData calls it near the start of
    ''' a run, before any file is opened, so the column check never runs against an empty list.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)


    ''' <summary>
    ''' Set by DoCalculate when a line fails a check, and read by DoSyncData after each note.
    ''' isMoveToError then routes the whole file to the Error folder.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Text of the failed line check, written by DoCalculate together with isHasError. DoSyncData
    ''' logs it, writes it to SyncErrorLog after the note ID and then clears it, so each message is
    ''' reported against exactly one note.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Unlike isHasError, this flag is not cleared after each note. Once any note of the current
    ''' file fails a line check it stays True for the rest of that file, and DoSyncData clears it
    ''' only after it has moved the file.
    ''' </summary>
    Private isMoveToError As Boolean = False

    ''' <summary>
    ''' The constructor only tags this task with its enumerated task ID on the base class.
    ''' Connections, folder paths and the required column list are set up later, inside DoSyncData,
    ''' when a run starts.
    ''' </summary>
    Sub New()
        MyBase.AcIntegrationTaskMID = IntegrationTaskEnum.FENNEVEX_IMPORT_CUS_CREDIT_NOTE
    End Sub

    ''' <summary>
    ''' Adds nothing to the base behaviour: the trigger method is passed through unchanged. The
    ''' import work for this task lives in the DoSyncData override below.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Processes every matching file in the import folder, in path order. For each file it checks
    ''' the columns, then for each note ID it skips existing or duplicate notes and otherwise
    ''' checks, saves and posts the note. A file ends in Error when any note failed a line check,
    ''' and otherwise in Processed.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base DoSyncData runs first, before this task resets its own flags, builds its
        ' connection or reads any file.
        MyBase.DoSyncData()

        ' These fields outlive a single run, so they are reset at the start of each run.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim strLogDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intTotalItemCount As Integer = 0
        Dim strItemRemark As String = String.Empty

        ' Must run before the file loop, because IsValidExcelColumns checks each sheet against the
        ' names this call adds to FExpectedColumnList.
        DoInit_ExpectedColumnList()

        ' The company setting supplies the location, accounts and supplier e-invoice details that
        ' DoCalculate copies onto every note.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        ' Built once per run and passed unchanged to every DoCalculate call, so every note
        ' imported in this run takes its location, account numbers and supplier e-invoice details
        ' from this one object.
        Dim paramCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Also created once per run. DoCalculate reads only its EInvoiceVersion from it, which is
        ' copied onto the header of every note built in this run.
        Dim myAPIManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)


        Try

            ' Despite its name, this is the run-wide failure flag. It is never set back to False
            ' inside the loop, so one bad file makes the whole run end as Failed even when every
            ' later file imports without trouble.
            Dim hasDuplicates As Boolean = False


            Dim myManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            '==========================================
            'Set Progress Control
            '==========================================
            Dim intTotalFileProcess As Integer = 0
            ' Together with intTotalFileProcess this drives the file counter in the progress
            ' label, for example [3/5 files] while the third of five matching files is being read.
            Dim intTotalFile As Integer = 0

            ' ImportPath and FileFormatFileName come from the base class. If the import folder
            ' does not exist, GetFiles throws, and the outer handler ends the run as Failed before
            ' any file is read.
            Dim strRootPath As String = ImportPath
            ' Passed to GetFiles as its search pattern, so it may hold the wildcards * and ? to
            ' match several files at once.
            Dim strFilePattern As String = FileFormatFileName
            Dim strErrorPath As String = System.IO.Path.Combine(strRootPath, "Error")
            Dim strProcessedPath As String = System.IO.Path.Combine(strRootPath, "Processed")

            ' Only the top folder is searched, so files already moved to the Error or Processed
            ' subfolders are never read again. Array.Sort processes the files in path order.
            Dim myFilePathArr() As String = IO.Directory.GetFiles(strRootPath, strFilePattern, SearchOption.TopDirectoryOnly)
            ' Array.Sort compares the paths as text, character by character, so for example
            ' Note10.xlsx comes before Note2.xlsx because 1 sorts before 2.
            Array.Sort(myFilePathArr)

            ' Taken once, before the loop, so files dropped into the folder while the run is going
            ' are not picked up until the next run.
            intTotalFile = myFilePathArr.Length

            ' With no matching files the loop does nothing and the run ends as Success.
            pbarMaster.Properties.Maximum = intTotalFile
            ' The bar is reset per run and advanced once per file, whether that file is imported,
            ' skipped or sent to Error.
            pbarMaster.Position = 0

            ' Each file is handled to the end, including its move to Error or Processed, before
            ' the next file is opened. An exception anywhere inside the loop abandons the
            ' remaining files.
            For Each strFilePath As String In myFilePathArr

                ' The status is reset for each file. The final status for the run is set after the
                ' loop.
                SyncStatus = SyncStatusEnum.Success
                ' Reset for every file. It is set only when a note in this file is skipped as a
                ' duplicate, and it is read after the note loop to decide whether the original
                ' stays in the import folder.
                Dim hasFileDuplicates As Boolean = False

                ' Counted before any check, so a file that goes straight to Error still advances
                ' both the counter and the progress bar.
                intTotalFileProcess += 1
                intTotalItemCount += 1
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", strFilePath, intTotalFileProcess.ToString("n0"), intTotalFile.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' These controls are updated from inside this loop, so DoEvents is what lets the
                ' form repaint them between steps.
                Application.DoEvents()


                ' Collects the column errors for this one file, so they reach the log as a single
                ' block through DoAddLog.
                Dim strErrorLogPerFile As New StringBuilder

                ' A new SmartExcelLib is created for each file, and the data set read from it is
                ' used only for this file.
                Dim myExcel As New SmartExcelLib
                myExcel.DoImportFile(strFilePath, True)

                ' Only Tables(0) of this data set is read below, by the column check, the list of
                ' note IDs and both DataViews.
                Dim dsExcelSheet As DataSet = myExcel.DatasetForProcessing

                ' Filled by IsValidExcelColumns with each required column the sheet lacks. It is
                ' created per file, so the names reported never mix files.
                Dim ListColumnsCantFound As New List(Of String)

                ' Every column in FExpectedColumnList must be present in the first sheet. Each
                ' missing column is listed both in the file log and in the sync error log.
                If Not IsValidExcelColumns(dsExcelSheet, ListColumnsCantFound) Then
                    strErrorLogPerFile.AppendLine()
                    strErrorLogPerFile.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", strFilePath, vbNewLine))

                    MyBase.SyncErrorLog.AppendLine()
                    MyBase.SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", strFilePath, vbNewLine))
                    For Each strColumnName As String In ListColumnsCantFound
                        strErrorLogPerFile.AppendLine(String.Format("{0}", strColumnName))
                        MyBase.SyncErrorLog.AppendLine(String.Format("{0}", strColumnName))
                    Next
                    DoAddLog(strErrorLogPerFile.ToString)

                    ' The Error folder is created only when a file first needs to go there.
                    If Not IO.Directory.Exists(strErrorPath) Then
                        IO.Directory.CreateDirectory(strErrorPath)
                    End If
                    Try
                        ' The file is copied with overwrite and then deleted, so an older file of
                        ' the same name in the target folder is replaced. If the delete fails, the
                        ' copy stays and the original remains in the import folder.
                        IO.File.Copy(strFilePath, IO.Path.Combine(strErrorPath, IO.Path.GetFileName(strFilePath)), True)
                        IO.File.Delete(strFilePath)
                    Catch ex As Exception
                        MyBase.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", strErrorPath, ex.Message))
                    End Try
                    ' This marks the run as Failed, and Continue For then skips all note
                    ' processing for the file, so a sheet with a missing column never creates any
                    ' note.
                    hasDuplicates = True
                    Continue For
                End If


                ' DataTable column lookups fall back to a case-insensitive match, so this spelling
                ' still reaches the AcCusCreditNoteMID column.
                Dim ListDocNo As List(Of String) = dsExcelSheet.Tables(0).Rows.Cast(Of Object) _
                    .Select(Function(row) CType(row, DataRow)) _
                    .Select(Function(row) row.Field(Of String)("AcCusCreditnoteMID")) _
                    .Distinct().ToList()

                ' Counts the notes started in this file, only for the progress label and log.
                Dim ListDocNo_Index As Integer = 0
                ' The count includes IDs that are later skipped as already existing or as
                ' duplicates, so the label counts notes looked at rather than notes created.
                Dim ListDocNo_Count As Integer = ListDocNo.Count()
                ' Each distinct ID is handled once however many lines carry it. For example, rows
                ' with IDs CN1, CN1 and CN2 give two passes, CN1 and CN2, and both CN1 rows are
                ' picked up again by the row filter below.
                For Each strDocNo As String In ListDocNo
                    ListDocNo_Index += 1
                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", strDocNo, ListDocNo_Index.ToString("n0"), ListDocNo_Count.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    ' A note ID that already exists in the database is skipped, so a file that is
                    ' read again does not create the same note twice.
                    If Not SmartIntegrationLib.IsExists_AcCusCreditNoteMID(strDocNo, myDBConnection) Then

                        ' Only IDs that are not yet in the database reach this point, so a single
                        ' file can mix new notes with notes an earlier run already created.
                        DoAddLog(String.Format("Creating New Document: {0}", strDocNo))
                        Application.DoEvents()

                        '---Head---
                        Dim dvExcelData As New DataView(dsExcelSheet.Tables(0))
                        ' The same filter selects this note's rows, both for the header here and
                        ' for the lines below.
                        Dim myParam As New SymeTra("[AcCusCreditnoteMID] = @DocumentNumber#s")
                        ' The note ID is set on the SymeTra template, and the same object produces
                        ' the filter text for both the header view here and the detail view below.
                        myParam.SetParameter("DocumentNumber", strDocNo, True)
                        ' The filter names the column AcCusCreditnoteMID; a DataView expression
                        ' looks its column names up through the table's column collection, which
                        ' falls back to a case-insensitive match, so this still selects the
                        ' AcCusCreditNoteMID rows.
                        dvExcelData.RowFilter = myParam.GenerateScript(False)
                        ' Every name listed here must exist in the sheet, because ToTable throws
                        ' on a missing column. All of them are in FExpectedColumnList, so a sheet
                        ' without one of them has already gone to Error.
                        Dim headerColumns() As String = {
                            "AcCusCreditNoteMID", "DocumentDate", "TaxType", "AcEInvoiceItemClassificationID", "AcEInvoiceItemTaxTypeID",
                            "EInvoiceRegName_Buyer", "EInvoiceRegTIN_Buyer", "EInvoiceRegNumber_Buyer", "EInvoiceBuyerRegType", "EInvoiceRegSSTNumber_Buyer",
                            "EInvoiceRegEmail_Buyer", "EInvoiceAddressLine0_Buyer", "EInvoiceAddressLine1_Buyer", "EInvoiceAddressLine2_Buyer",
                            "EInvoiceAddressPostalZone_Buyer", "EInvoiceAddressCityName_Buyer", "AcEInvoiceAddressStateID_Buyer", "AcEInvoiceAddressCountryID_Buyer",
                            "EInvoiceRegContactNumber_Buyer", "Currency", "ExchangeRate", "Terms", "DO.NO", "CustomerRef", "SalesOrder", "ItemTotalPrice(MYR)"
                            }
                        ' ToTable with False as its first argument keeps every matching row, one
                        ' per line of the note, rather than only distinct rows. The grouping below
                        ' then reduces them to header groups.
                        Dim dtHead As DataTable = dvExcelData.ToTable(False, headerColumns)
                        ' Header rows are grouped by ID, date, currency and terms. A note must
                        ' produce exactly one group. If its rows differ in any of these four
                        ' values, for example two lines with different dates, the note is
                        ' treated as a duplicate ID and skipped. Only the first row of the
                        ' group is kept, so every other header column, such as CustomerRef and the
                        ' buyer details, is taken from the note's first row.
                        dtHead = dtHead.AsEnumerable _
                            .GroupBy(Function(row) New With {Key .AcCusCreditNoteMID = row("AcCusCreditNoteMID"), Key .DocumentDate = row("DocumentDate"), Key .AcCurrencyID = row("Currency"), Key .AcTermID = row("Terms")}) _
                            .Select(Function(grp) grp.First()) _
                            .CopyToDataTable()
                        ' When the four key values are equal on every row of the note, the
                        ' grouping yields one row and the count is 1. Two rows of one ID with
                        ' different Terms values yield two rows, so the note counts as a
                        ' duplicate.
                        Dim Is_DuplicateUniqueKey As Boolean = If(dtHead.Rows.Count > 1, True, False)

                        If Is_DuplicateUniqueKey Then
                            'has duplicate
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            DoAddLog(String.Format("Record skipped due to Duplicate AcCusCreditnoteMID within the Excel: {0}", strDocNo))
                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbNewLine)
                            Application.DoEvents()
                            ' hasDuplicates belongs to the whole run and makes it end as Failed.
                            ' hasFileDuplicates keeps only this file in the import folder after
                            ' its copy to Processed.
                            hasDuplicates = True
                            hasFileDuplicates = True
                        Else

                            ' Runs once, because a note reaching this branch has exactly one
                            ' header row. The Exit For further down leaves it early when a line
                            ' check fails.
                            For Each myDRForHead As DataRow In dtHead.Rows


                                ' These header values are read here only for the log. DoCalculate
                                ' reads the same columns again from dtHead, and it is there that
                                ' the date and the exchange rate are converted and can fail.
                                Dim dDocDate As String = myDRForHead("DocumentDate").ToString
                                ' Customer and salesman are fixed for every imported note, and
                                ' DoCalculate uses the same values.
                                Dim strCustomerId As String = "CASH"
                                Dim strSalesmanId As String = "NA"
                                Dim strTermsId As String = myDRForHead("Terms").ToString
                                Dim strRefDocNo As String = myDRForHead("CustomerRef").ToString
                                Dim strDONO As String = myDRForHead("DO.NO").ToString
                                ' Always empty. It is only logged here, and DoCalculate does not
                                ' store any original note ID either.
                                Dim strAcCusCreditnoteMIDOriginal As String = String.Empty
                                Dim strCurrencyId As String = myDRForHead("Currency").ToString
                                Dim dCurrencyRate As String = myDRForHead("ExchangeRate").ToString
                                Dim strSONO As String = myDRForHead("SalesOrder").ToString
                                ' Kept as the cell's text for the log. DoCalculate converts the
                                ' same cell to Decimal before storing it in ExtraRemark1.
                                Dim strItemTotalPriceInMYR As String = (myDRForHead("ItemTotalPrice(MYR)").ToString)

                                DoAddLog(String.Format("Document Date: {0}", dDocDate))
                                DoAddLog(String.Format("Customer ID : {0}", strCustomerId))
                                DoAddLog(String.Format("Salesman ID : {0}", strSalesmanId))
                                DoAddLog(String.Format("AcTerm ID : {0}", strTermsId))
                                DoAddLog(String.Format("Document Reference : {0}", strRefDocNo))
                                DoAddLog(String.Format("Document Remark : {0}", strDONO))
                                DoAddLog(String.Format("AcCusCreditnoteMID Original : {0}", strAcCusCreditnoteMIDOriginal))
                                DoAddLog(String.Format("Currency ID : {0}", strCurrencyId))
                                DoAddLog(String.Format("Currency Rate : {0}", dCurrencyRate))
                                DoAddLog(String.Format("Your Reference : {0}", strSONO))
                                DoAddLog(String.Format("Extra Remark 1 : {0}", strItemTotalPriceInMYR))
                                Application.DoEvents()

                                '---Detail---
                                Dim dvExcelData_Detail As New DataView(dsExcelSheet.Tables(0))
                                ' Lines keep sheet row order, which becomes ItemNo.
                                dvExcelData_Detail.RowFilter = myParam.GenerateScript(False)

                                ' As with headerColumns, every name here must exist in the sheet
                                ' or ToTable throws. The column check has already ensured that,
                                ' because all eleven names are required columns.
                                Dim detailColumns() As String = {
                                            "ItemRemark1", "ItemQuantity", "ItemUnitPrice", "ItemDiscountAmount", "TaxType",
                                            "ItemTaxAmount", "AcEInvoiceItemClassificationID", "MatchDocumentNo", "AcEInvoiceItemTaxTypeID", "ItemGrossTotal", "ItemTotalPrice"
                                        }
                                ' dtDetail holds one row per sheet row of this note, in sheet
                                ' order, and it is passed unchanged to DoCalculate after the
                                ' logging loop below.
                                Dim dtDetail As DataTable = dvExcelData_Detail.ToTable(False, detailColumns)

                                ' Numbers only the logged lines. DoCalculate counts again from 1
                                ' over the same rows in the same order, so the numbers in the log
                                ' match the ItemNo values that are saved.
                                Dim itemNo As Integer = 0
                                For Each myDRForDetail As DataRow In dtDetail.Rows
                                    itemNo += 1

                                    ' Stock and UOM are never read from the sheet. They are logged
                                    ' as empty here, and DoCalculate also saves every line with an
                                    ' empty stock ID and UOM.
                                    Dim strStockId As String = String.Empty
                                    Dim strUOM As String = String.Empty
                                    Dim strItemRemark1 As String = myDRForDetail("ItemRemark1").ToString
                                    Dim dQty As Decimal = 0D
                                    Dim dUnitPrice As Decimal = 0D
                                    Dim dDiscountAmount As Decimal = 0D
                                    Dim strTaxType As String = myDRForDetail("TaxType").ToString
                                    Dim dTaxAmount As Decimal = 0D
                                    Dim strClassification As String = myDRForDetail("AcEInvoiceItemClassificationID").ToString


                                    ' These conversions serve only the log and run before any
                                    ' validation. A non-numeric cell throws here; its message is
                                    ' logged, and DoCalculate fails the note on the same value.
                                    Try
                                    ' A DBNull cell's ToString is empty, so a missing value and an
                                    ' empty string both count as blank and leave the logged value
                                    ' at 0. All four conversions share one Try, so if the tax
                                    ' amount fails, quantity, price and discount are logged as 0
                                    ' for that line even when their own cells are valid.
                                    If Not String.IsNullOrEmpty(myDRForDetail("ItemTaxAmount").ToString) Then
                                        dTaxAmount = Convert.ToDecimal(myDRForDetail("ItemTaxAmount"))
                                    End If

                                    If Not String.IsNullOrEmpty(myDRForDetail("ItemQuantity").ToString) Then
                                        dQty = Convert.ToDecimal(myDRForDetail("ItemQuantity"))
                                    End If
                                    If Not String.IsNullOrEmpty(myDRForDetail("ItemUnitPrice").ToString) Then
                                        dUnitPrice = Convert.ToDecimal(myDRForDetail("ItemUnitPrice"))
                                    End If
                                    If Not String.IsNullOrEmpty(myDRForDetail("ItemDiscountAmount").ToString) Then
                                        dDiscountAmount = Convert.ToDecimal(myDRForDetail("ItemDiscountAmount"))
                                    End If
                                    Catch exLog As Exception
                                        DoAddLog(exLog.Message)
                                    End Try

                                    DoAddLog(String.Format("   Item No: {0}", itemNo.ToString))
                                    DoAddLog(String.Format("   Stock ID: {0}", strStockId))
                                    DoAddLog(String.Format("   UOM ID: {0}", strUOM))
                                    DoAddLog(String.Format("   Item Remark 1 : {0}", strItemRemark1))
                                    ' N0 shows the quantity without decimals, so 2.75 is logged as
                                    ' 3. The stored quantity keeps its decimals.
                                    DoAddLog(String.Format("   Quantity : {0}", dQty.ToString("N0")))
                                    ' N2 rounds for display only and uses the current culture's
                                    ' separators, so 1234.5 can be logged as 1,234.50. The amounts
                                    ' saved are not affected.
                                    DoAddLog(String.Format("   Unit Price : {0}", dUnitPrice.ToString("N2")))
                                    DoAddLog(String.Format("   Discount : {0}", dDiscountAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Tax : {0}", strTaxType))
                                    DoAddLog(String.Format("   TaxAmt : {0}", dTaxAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Classification : {0}", strClassification))
                                    Application.DoEvents()


                                Next

                                ' These start empty and are replaced by DoCalculate through its
                                ' ByRef parameters. On both failure paths below the note is
                                ' abandoned, so the empty objects are never saved.
                                Dim myResultData As New AcCusCreditNoteM
                                Dim myResultDetailList As New List(Of AcCusCreditNoteD)
                                ' DoCalculate receives the single grouped header row and this
                                ' note's detail rows built above, together with the run-wide
                                ' company setting and e-invoice API client.
                                Dim isValid As Boolean = False

                                Dim strMessage As String = String.Empty

                                ' Perform calculations and populate data
                                isValid = DoCalculate(dtHead, dtDetail, myResultData, myResultDetailList, paramCompanySetting, myAPIManager, strMessage)


                                ' A failed check inside DoCalculate returns through Exit Function
                                ' with isValid False and strMessage still empty. It reports only
                                ' through isHasError and ErrorMsg. This flag must therefore be
                                ' read before isValid, or the empty message would be thrown as an
                                ' exception. The two fields are cleared here for the next note,
                                ' while isMoveToError stays set so the whole file goes to the
                                ' Error folder.
                                If isHasError Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(ErrorMsg)
                                    SyncErrorLog.AppendLine(String.Format("{0}: {1}", strDocNo, ErrorMsg))
                                    hasDuplicates = True
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbNewLine)
                                    isHasError = False
                                    ErrorMsg = ""
                                    isMoveToError = True
                                    ' Exit For leaves only the header loop. The document loop
                                    ' carries on, so later notes in the same file are still saved
                                    ' and posted even though the file itself ends up in the Error
                                    ' folder.
                                    Exit For
                                End If

                                If Not isValid Then
                                    ' This exception, like the ones after saving and posting, is
                                    ' caught by the outer handler. The run stops there, the
                                    ' current file is not moved, and no later file is read. Notes
                                    ' saved and posted earlier in the run stay in the database.
                                    ' A date or amount that does not convert took the isHasError
                                    ' path above.
                                    Throw New Exception(strMessage)
                                End If

                                ' Reached only when DoCalculate returned True with no failed line
                                ' check, so every line has passed the tax and amount checks before
                                ' anything is written.
                                lblProgress.Text = String.Format("Saving document: {0}...", strDocNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                'Save to db
                                Dim strSaveText As String = String.Empty
                                ' Posting happens only after a successful save. A failed save
                                ' throws before the posting step is reached.
                                If Not DoSaveToDatabase(myResultData, myResultDetailList, strSaveText, dtHead) Then
                                    Throw New Exception(strSaveText)
                                End If

                                'Post
                                lblProgress.Text = String.Format("Posting document: {0}...", strDocNo)
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                Dim strPostingError As String = String.Empty
                                ' A note whose save succeeded but whose posting failed is already
                                ' in the database when this exception stops the run. A later run
                                ' reaches that ID through the existence check first, so neither
                                ' the save nor the posting here is repeated for it.
                                If Not DoPostingTransaction(myResultData, strPostingError) Then
                                    Throw New Exception(strPostingError)
                                End If


                            Next

                        End If


                    Else

                        ' An existing ID is only logged. It does not set hasDuplicates or
                        ' hasFileDuplicates, so a file made up entirely of already imported notes
                        ' still goes to Processed and the run can end as Success.
                        DoAddLog(String.Format("Record skipped due to Document already exists: {0}", strDocNo))
                        Application.DoEvents()

                    End If

                Next

                ' isMoveToError is set when any note in this file failed a line check. Clearing it
                ' below keeps the next file unaffected.
                If isMoveToError Then
                    ' Notes of this file that were saved and posted before or after the failing
                    ' one stay in the database. If a corrected file is put back in the import
                    ' folder, those notes are skipped as existing and only the failed note is
                    ' created.
                    If Not IO.Directory.Exists(strErrorPath) Then
                        IO.Directory.CreateDirectory(strErrorPath)
                    End If
                    Try
                        IO.File.Copy(strFilePath, IO.Path.Combine(strErrorPath, IO.Path.GetFileName(strFilePath)), True)
                        IO.File.Delete(strFilePath)
                    Catch ex As Exception
                        MyBase.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", strErrorPath, ex.Message))
                    End Try
                    isMoveToError = False
                Else
                    ' Reached when no note of this file failed a line check, even if some notes
                    ' were skipped as existing or as duplicates.
                    If Not IO.Directory.Exists(strProcessedPath) Then
                        IO.Directory.CreateDirectory(strProcessedPath)
                    End If
                    Try
                        ' Copying with overwrite replaces a same-named file already in Processed,
                        ' such as the copy left there by an earlier run of a file that is still
                        ' waiting in the import folder because of a duplicate.
                        IO.File.Copy(strFilePath, IO.Path.Combine(strProcessedPath, IO.Path.GetFileName(strFilePath)), True)
                        ' A file in which a duplicate was skipped is copied to Processed but left
                        ' in the import folder, so the next run reads it again. Its other notes
                        ' are then skipped as already existing, and only the duplicate is reported
                        ' again.
                        If Not hasFileDuplicates Then
                            IO.File.Delete(strFilePath)
                        End If
                    Catch ex As Exception
                        ' A failed copy or delete is logged and makes the run end as Failed
                        ' through hasDuplicates, but the loop continues with the next file. The
                        ' file's original may then still be in the import folder for the next run.
                        DoAddLog(ex.Message)
                        MyBase.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", strProcessedPath, ex.Message))
                        SyncStatus = SyncStatusEnum.Failed
                        hasDuplicates = True
                        Application.DoEvents()
                    End Try
                End If

            Next


            ' Outside the exception handler, the run is marked Failed when a file lacked required
            ' columns, a duplicate was found, a note failed a line check (its file is in Error) or
            ' a file could not be moved to Processed.
            If Not hasDuplicates Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If


        Catch ex As Exception

            ' Any exception thrown in the Try ends here, for example from GetFiles, the Excel
            ' import, the ID list, DoCalculate, a failed save or a failed posting. The run is
            ' Failed whatever hasDuplicates holds, and the current file is left where it was.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            MyBase.SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()

        End Try

    End Sub

    ''' <summary>
    ''' Builds the credit note header and lines from the note's sheet rows, checking each line's tax
    ''' code and amounts. Returns True with the results in the ByRef arguments. A failed line check
    ''' sets isHasError and ErrorMsg and returns False with paramError untouched. Any other
    ''' exception returns False with its message in paramError.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusCreditNoteM As DataTable,
                                paramCusCreditNoteD As DataTable,
                                ByRef paramAcCusCreditNoteM As AcCusCreditNoteM,
                                ByRef paramAcCusCreditNoteD As List(Of AcCusCreditNoteD),
                                paramCompanySetting As SmartCompanySystemSetting,
                                paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                                ByRef paramError As String) As Boolean

        ' Stays False on every early Exit Function, so a failed line check returns False without
        ' ever reaching the assignment to True after the loop.
        Dim isSuccess As Boolean = False
        ' The same setting object is used for every note in the run, so location, accounts and
        ' supplier details are identical across all imported notes.
        Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting

        Try

            ' All audit fields use the user SMART and a single timestamp, shared by the header and
            ' all of its lines.
            Dim strLoginUserID As String = "SMART"
            Dim dLoginDateTime As DateTime = Now

            ' The caller always passes a header table with exactly one row. A note with more than
            ' one header group is skipped before this call, and CopyToDataTable never yields an
            ' empty table. Each pass replaces the ByRef outputs.
            For Each myDRForHead As DataRow In paramCusCreditNoteM.Rows


                ' Taken from the base class. The header and every line of the note carry the same
                ' company ID.
                Dim strAcCompanyID As String = AcCompanyID
                ' Taken as the cell's text. Every line built below copies this value into its own
                ' AcCusCreditNoteMID, which ties the lines to this header when both are saved.
                Dim strAcCusCreditNoteMID As String = myDRForHead("AcCusCreditNoteMID").ToString
                ' DocumentDate must be text in exactly dd/MM/yyyy form, with a two-digit day and
                ' month. A single-digit day, another separator or a trailing time throws
                ' FormatException. That fails the note with the exception message, and the
                ' caller sends the file to Error.
                Dim dDocDate As Date = Date.ParseExact(myDRForHead("DocumentDate").ToString, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                ' The location comes from the company setting, not from the sheet, so every note
                ' of the run is booked to the same location.
                Dim strAcLocationID As String = myCompanySetting.AcLocationID
                ' These two fixed values match the ones DoSyncData logs for every note, so the log
                ' shows what is saved.
                Dim strAcCustomerID As String = "CASH"
                Dim strAcSalesmanID As String = "NA"
                ' An empty Terms cell stays empty here. DoSaveToDatabase then writes CASH in its
                ' place when it builds the header row.
                Dim strAcTermID As String = myDRForHead("Terms").ToString
                Dim strRefDocNo As String = myDRForHead("CustomerRef").ToString
                ' The DO.NO cell is saved as DocumentRemark, and CustomerRef, read just above, is
                ' saved as RefDocumentNo.
                Dim strDoNo As String = myDRForHead("DO.NO").ToString
                Dim strAcCusCreditnoteMIDOriginal As String = String.Empty
                ' The currency code is stored as the cell's text in both AcCurrencyID and
                ' AcEInvoiceCurrencyID. It is not checked against any currency table here.
                Dim strAcCurrencyID As String = myDRForHead("Currency").ToString
                ' ExchangeRate and ItemTotalPrice(MYR) must be numeric. An empty or non-numeric
                ' cell fails the note in the same way as a bad date.
                Dim decCurrencyRate As Decimal = Convert.ToDecimal(myDRForHead("ExchangeRate"))
                ' The SalesOrder cell is saved as DocumentYourReference.
                Dim strSONO As String = myDRForHead("SalesOrder").ToString
                ' The value is parsed to Decimal and then turned back into text for ExtraRemark1.
                ' The stored text is therefore the parsed number, not the cell as it was typed.
                Dim strItemTotalPriceInMYR As String = Convert.ToDecimal(myDRForHead("ItemTotalPrice(MYR)"))

                ' Built fresh for the header row and handed to the ByRef outputs only after all of
                ' its lines have passed, so a failed line leaves the caller's objects untouched.
                Dim myResultData As New AcCusCreditNoteM
                Dim myResultDetailList As New List(Of AcCusCreditNoteD)

                ' Only its EInvoiceVersion is read, further down.
                Dim myPrepareData As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                ' Every imported note is booked to the CASH customer. Ship-to details and the
                ' default buyer e-invoice details come from that customer's record.
                Dim myCustomer As New AcCustomer(strAcCustomerID, myConnection)

                ' The note ID, customer, location, date, terms and salesman are set first. All
                ' document totals below start at zero and are filled from the lines in the With
                ' block after the line loop.
                myResultData.AcCusCreditNoteMID = strAcCusCreditNoteMID
                myResultData.AcCustomerID = strAcCustomerID
                myResultData.AcLocationID = strAcLocationID
                myResultData.DocumentDate = dDocDate
                myResultData.AcTermID = strAcTermID
                myResultData.AcSalesmanID = strAcSalesmanID
                ' These zeros are placeholders. The With block after the line loop sums the lines
                ' into each total, so a note with lines of 28.00 and 10.00 before tax ends with
                ' DocumentItemTotalPrice 38.00.
                myResultData.DocumentItemGrossTotal = 0D
                myResultData.DocumentItemDiscountTotal = 0D
                myResultData.DocumentItemTotalPrice = 0D
                myResultData.DocumentDiscountType = String.Empty
                myResultData.DocumentDiscountAmount = 0D
                myResultData.DocumentNetAmount = 0D
                myResultData.DocumentCentBalance = 0D
                myResultData.DocumentFinalAmount = 0D
                myResultData.AcCurrencyID = strAcCurrencyID
                myResultData.CurrencyRate = decCurrencyRate
                myResultData.DocumentLocalItemTotalPrice = 0D
                myResultData.DocumentLocalDiscountAmount = 0D
                myResultData.DocumentLocalNetAmount = 0D
                myResultData.DocumentLocalCentBalance = 0D
                myResultData.DocumentLocalFinalAmount = 0D
                myResultData.RefDocumentNo = strRefDocNo
                myResultData.DocumentRemark = strDoNo
                myResultData.ExtraRemark1 = strItemTotalPriceInMYR
                myResultData.ExtraRemark2 = String.Empty
                myResultData.ExtraRemark3 = String.Empty
                myResultData.ExtraRemark4 = String.Empty
                myResultData.DocumentNote = String.Empty
                ' Every imported note is saved as not cancelled.
                myResultData.IsCancel = "N"
                myResultData.DocumentYourReference = strSONO
                myResultData.ShipToRemark = String.Empty
                myResultData.ShipToShipVia = String.Empty
                myResultData.ShipToAddress1 = myCustomer.ShipToAddress1
                myResultData.ShipToAddress2 = myCustomer.ShipToAddress2
                myResultData.ShipToAddress3 = myCustomer.ShipToAddress3
                myResultData.ShipToAddress4 = myCustomer.ShipToAddress4
                myResultData.ShipToPhone1 = myCustomer.ShipToPhone1
                myResultData.ShipToPhone2 = myCustomer.ShipToPhone2
                myResultData.ShipToFax = myCustomer.ShipToFax
                myResultData.ShipToContact1 = myCustomer.ShipToContact1
                myResultData.ShipToContact2 = myCustomer.ShipToContact2
                myResultData.ShipToAttention = myCustomer.ShipToAttention
                ' Creator and editor are the same user and the same moment, because the note is
                ' created and last edited by this import in one step.
                myResultData.CreateBy = strLoginUserID
                myResultData.CreateDate = dLoginDateTime
                myResultData.EditBy = strLoginUserID
                myResultData.EditDate = dLoginDateTime
                myResultData.Stamp = 0
                myResultData.AcCountryID = String.Empty
                myResultData.AcCompanyID = strAcCompanyID
                ' GST, SVT, SLT and cent rounding are all switched off on the header. With
                ' IsRoundCent N the cent balance fields stay at 0.
                myResultData.IsEnableGST = "N"
                myResultData.DocumentItemGrossTotalWithGST = 0D
                myResultData.DocumentItemGrossTotalWithoutGST = 0D
                myResultData.DocumentItemDiscountAmountWithGST = 0D
                myResultData.DocumentItemDiscountAmountWithoutGST = 0D
                myResultData.DocumentItemTotalPriceWithGST = 0D
                myResultData.DocumentItemTotalPriceWithoutGST = 0D
                myResultData.DocumentItemGSTAmount = 0D
                myResultData.DocumentItemLocalGSTAmount = 0D
                myResultData.DocumentLocalItemGrossTotal = 0D
                myResultData.DocumentLocalItemGrossTotalWithGST = 0D
                myResultData.DocumentLocalItemGrossTotalWithoutGST = 0D
                myResultData.DocumentLocalItemDiscountTotalWithGST = 0D
                myResultData.DocumentLocalItemDiscountTotalWithoutGST = 0D
                ' Trade debtor, discount and tax accounts, department and job all come from the
                ' company setting, so every imported note carries the same account numbers.
                myResultData.AccountNoTrade = myCompanySetting.AccountNoTradeDebtorControl
                myResultData.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                myResultData.AcAccountJobID = myCompanySetting.AcAccountJobID
                myResultData.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                myResultData.AccountNoTax = myCompanySetting.AccountNoSalesTax
                myResultData.IsRoundCent = "N"
                myResultData.ExportDeclarationNumber = String.Empty
                myResultData.IsEnableSVT = "N"
                myResultData.IsEnableSLT = "N"
                myResultData.SSTExemptionCertNumber = String.Empty
                myResultData.AcShippingMethodID = String.Empty
                ' E-invoicing is switched on per note, according to whether the company setting
                ' treats it as effective on the note's date.
                If myCompanySetting.IsEInvoiceMYSEffective(dDocDate) Then
                    ' The flag is set per note from its own date, so one file can hold notes with
                    ' e-invoicing on and notes with it off.
                    myResultData.IsEnableEInvoiceMYS = "Y"
                Else
                    myResultData.IsEnableEInvoiceMYS = "N"
                End If
                ' Set EInvoice properties for header
                myResultData.AcEInvoiceDocumentFlowID = "Open"
                ' The flow starts as Open and both status fields start blank. The submission,
                ' validation, cancel and process fields below are likewise empty, zero, Nothing or
                ' N.
                myResultData.AcEInvoiceDocumentStatusID = String.Empty
                myResultData.AcEInvoiceDocumentOverallStatusID = String.Empty
                ' Nothing leaves each of these nullable dates without a value, which
                ' DoSaveToDatabase writes as NULL.
                myResultData.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myResultData.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myResultData.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myResultData.EInvoiceEligibleSubmitDateFrom = Nothing
                myResultData.EInvoiceEligibleSubmitDateTo = Nothing
                myResultData.EInvoiceEligibleScheduledSubmitDate = Nothing
                myResultData.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myResultData.EInvoiceEligibleRequestRejectDateTo = Nothing
                myResultData.EInvoiceEligibleCancelDateFrom = Nothing
                myResultData.EInvoiceEligibleCancelDateTo = Nothing
                ' The note is a standalone e-invoice, not part of a consolidated one, so the
                ' consolidated document number is left as Nothing.
                myResultData.IsConsolidatedEInvoice = "N"
                myResultData.EInvoiceDocumentNumber_Consolidated = Nothing
                ' Supplier details come from the company setting. Buyer details come first from
                ' the CASH customer, and DoSaveToDatabase then replaces several of them with the
                ' sheet's buyer columns.
                myResultData.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                myResultData.EInvoiceRegName_Buyer = myCustomer.EInvoiceRegName
                myResultData.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                myResultData.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                myResultData.EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myResultData.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                myResultData.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                myResultData.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                myResultData.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                myResultData.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
                ' An empty supplier SST number or tourism tax number is saved as NA rather than
                ' left blank.
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                    myResultData.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    myResultData.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    myResultData.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myResultData.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                myResultData.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                myResultData.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                myResultData.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                ' These buyer identifiers are taken from the CASH customer. Of them only
                ' EInvoiceBuyerIsMalaysian and the NRIC, PASSPORT, BRN and ARMY numbers survive
                ' into the saved row.
                myResultData.EInvoiceRegTIN_Buyer = myCustomer.EInvoiceRegTIN
                myResultData.EInvoiceRegNumber_Buyer = myCustomer.EInvoiceRegNumber
                myResultData.EInvoiceBuyerIsMalaysian = myCustomer.EInvoiceIsMalaysian
                myResultData.EInvoiceBuyerRegType = myCustomer.EInvoiceRegType
                myResultData.EInvoiceBuyerRegNumber_NRIC = myCustomer.EInvoiceRegNumber_NRIC
                myResultData.EInvoiceBuyerRegNumber_PASSPORT = myCustomer.EInvoiceRegNumber_PASSPORT
                myResultData.EInvoiceBuyerRegNumber_BRN = myCustomer.EInvoiceRegNumber_BRN
                myResultData.EInvoiceBuyerRegNumber_ARMY = myCustomer.EInvoiceRegNumber_ARMY
                ' The same rule applies to the buyer SST number, although DoSaveToDatabase writes
                ' the sheet's buyer SST number over it.
                If Not String.IsNullOrEmpty(myCustomer.EInvoiceRegSSTNumber) Then
                    myResultData.EInvoiceRegSSTNumber_Buyer = myCustomer.EInvoiceRegSSTNumber
                Else
                    myResultData.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                myResultData.EInvoiceRegEmail_Buyer = myCustomer.EInvoiceRegEmail

                myResultData.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                myResultData.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                myResultData.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                myResultData.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                myResultData.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                myResultData.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                myResultData.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID
                myResultData.EInvoiceAddressLine0_Buyer = myCustomer.EInvoiceAddressLine0
                myResultData.EInvoiceAddressLine1_Buyer = myCustomer.EInvoiceAddressLine1
                myResultData.EInvoiceAddressLine2_Buyer = myCustomer.EInvoiceAddressLine2
                myResultData.EInvoiceAddressPostalZone_Buyer = myCustomer.EInvoiceAddressPostalZone
                myResultData.EInvoiceAddressCityName_Buyer = myCustomer.EInvoiceAddressCityName
                myResultData.AcEInvoiceAddressStateID_Buyer = myCustomer.AcEInvoiceAddressStateID
                myResultData.AcEInvoiceAddressCountryID_Buyer = myCustomer.AcEInvoiceAddressCountryID

                myResultData.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                myResultData.EInvoiceRegContactNumber_Buyer = myCustomer.EInvoiceRegContactNumber
                ' The version comes from the e-invoice API client, which is created once per run.
                myResultData.EInvoiceVersion = myPrepareData.EInvoiceVersion
                ' A fixed document type, the same for every imported note.
                myResultData.AcEInvoiceDocumentTypeID = "02"
                ' The e-invoice document number is the credit note ID itself.
                myResultData.EInvoiceDocumentNumber = myResultData.AcCusCreditNoteMID
                ' No original e-invoice is referenced and no cancel reason is set, so both start
                ' empty.
                myResultData.EInvoiceValidationUUID_Original = String.Empty
                myResultData.EInvoiceCancelReason = String.Empty
                ' Holds only the sheet date, with no time of day, because ParseExact with a
                ' date-only pattern yields midnight.
                myResultData.EInvoiceDate = dDocDate
                ' The date part comes from the sheet and the time of day from the clock at
                ' conversion. A note converted at 14:05:09 therefore gets its sheet date with the
                ' time 14:05:09.
                myResultData.EInvoiceDateTime = New DateTime(dDocDate.Year, dDocDate.Month, dDocDate.Day, Now.Hour, Now.Minute, Now.Second)
                myResultData.EInvoiceIssuerDigitalSignature = String.Empty
                myResultData.AcEInvoiceCurrencyID = strAcCurrencyID
                myResultData.EInvoiceCurrencyRate = decCurrencyRate
                myResultData.AcEInvoiceBillingFrequencyID = String.Empty
                myResultData.EInvoiceBillingPeriodStartDate = Nothing
                myResultData.EInvoiceBillingPeriodEndDate = Nothing
                ' A fixed document-level tax type for every note, whatever tax types its lines
                ' carry. The per-type tax and taxable amounts next to it stay 0.
                myResultData.AcEInvoiceItemTaxTypeID_Document = "06"
                myResultData.EInvoiceDocumentTaxAmountPerTaxType = 0D
                myResultData.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0D
                myResultData.EInvoiceDocumentTaxExemptionDetails = Nothing
                myResultData.EInvoiceDocumentAmountExemptedFromTax = 0D
                myResultData.EInvoiceTotalExcludingTax = 0D
                myResultData.EInvoiceTotalIncludingTax = 0D
                myResultData.EInvoiceTotalNetAmount = 0D
                myResultData.EInvoiceTotalDiscountValue = 0D
                myResultData.EInvoiceTotalFeeChargeAmount = 0D
                myResultData.EInvoiceTotalTaxAmount = 0D
                myResultData.EInvoiceTotalPayableAmount = 0D
                myResultData.EInvoiceRoundingAmount = 0D
                myResultData.AcEInvoicePaymentModeID = String.Empty
                myResultData.EInvoiceSupplierBankAccountNumber = String.Empty
                myResultData.EInvoicePaymentTerms = String.Empty
                myResultData.EInvoicePrePaymentAmount = 0D
                myResultData.EInvoicePrePaymentDate = Nothing
                myResultData.EInvoicePrePaymentDateTime = Nothing
                myResultData.EInvoicePrePaymentReferenceNumber = Nothing
                myResultData.EInvoiceBillReferenceNumber = Nothing
                ' The shipping recipient is marked not applicable and billing as the same as
                ' shipping, so all recipient fields are empty apart from the Y and BRN defaults
                ' set below.
                myResultData.EInvoiceIsShippingRecipientApplicable = "N"
                myResultData.EInvoiceIsBillingSameAsShipping = "Y"
                myResultData.EInvoiceShippingRecipientName = String.Empty
                myResultData.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myResultData.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myResultData.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myResultData.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myResultData.EInvoiceShippingRecipientAddressCityName = String.Empty
                myResultData.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myResultData.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myResultData.EInvoiceShippingRecipientTIN = String.Empty
                myResultData.EInvoiceShippingRecipientRegNumber = String.Empty
                ' Defaults kept even though no shipping recipient applies to these notes.
                myResultData.EInvoiceShippingRecipientIsMalaysian = "Y"
                myResultData.EInvoiceShippingRecipientRegType = "BRN"
                myResultData.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myResultData.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myResultData.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myResultData.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                myResultData.EInvoiceCustomsFormReferenceNumber = String.Empty
                myResultData.EInvoiceIncoterms = String.Empty
                myResultData.EInvoiceFreeTradeAgreement = String.Empty
                myResultData.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myResultData.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                myResultData.EInvoiceAdditionalDiscountAmount = 0D
                myResultData.EInvoiceAdditionalFeeAmount = 0D
                myResultData.EInvoiceOtherChargesIsEnabled = "N"
                myResultData.EInvoiceOtherChargesAmount = 0D
                myResultData.EInvoiceOtherChargesReason = String.Empty
                myResultData.EInvoiceSubmissionUUID = String.Empty
                myResultData.EInvoiceValidationUUID = String.Empty
                myResultData.EInvoiceValidationDateTime = Nothing
                myResultData.EInvoiceValidationDate = Nothing
                myResultData.EInvoiceValidationLink = String.Empty
                myResultData.EInvoiceSubmissionDocumentUUID = String.Empty
                myResultData.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myResultData.EInvoiceSubmissionDocumentIsRejected = "N"
                myResultData.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myResultData.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myResultData.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myResultData.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myResultData.EInvoiceSubmissionRequestDate = Nothing
                myResultData.EInvoiceSubmissionRequestBy = String.Empty
                myResultData.EInvoiceSubmissionRequestBody = String.Empty
                myResultData.EInvoiceSubmissionResponseDate = Nothing
                myResultData.EInvoiceSubmissionResponseBy = String.Empty
                myResultData.EInvoiceSubmissionResponseBody = String.Empty
                myResultData.EInvoiceSubmissionResponseIsError = "N"
                myResultData.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myResultData.EInvoiceSubmissionResponseErrorCode = String.Empty
                myResultData.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myResultData.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myResultData.EInvoiceSubmissionResponseErrorDetails = String.Empty
                myResultData.EInvoiceGetSubmissionRequestDate = Nothing
                myResultData.EInvoiceGetSubmissionRequestBy = String.Empty
                myResultData.EInvoiceGetSubmissionRequestBody = String.Empty
                myResultData.EInvoiceGetSubmissionResponseDate = Nothing
                myResultData.EInvoiceGetSubmissionResponseBy = String.Empty
                myResultData.EInvoiceGetSubmissionResponseBody = Nothing
                myResultData.EInvoiceGetSubmissionResponseIsError = "N"
                myResultData.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myResultData.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myResultData.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myResultData.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myResultData.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myResultData.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myResultData.EInvoiceGetSubmissionOutputDocumentCount = 0
                myResultData.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myResultData.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myResultData.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myResultData.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myResultData.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myResultData.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myResultData.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myResultData.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myResultData.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myResultData.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myResultData.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myResultData.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myResultData.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myResultData.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myResultData.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myResultData.EInvoiceGetSubmissionOutputDocumentTotalSales = 0D
                myResultData.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0D
                myResultData.EInvoiceGetSubmissionOutputDocumentNetAmount = 0D
                myResultData.EInvoiceGetSubmissionOutputDocumentTotal = 0D
                myResultData.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myResultData.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myResultData.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myResultData.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myResultData.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                myResultData.EInvoiceCancelRequestDate = Nothing
                myResultData.EInvoiceCancelRequestBy = String.Empty
                myResultData.EInvoiceCancelRequestBody = String.Empty
                myResultData.EInvoiceCancelResponseDate = Nothing
                myResultData.EInvoiceCancelResponseBy = String.Empty
                myResultData.EInvoiceCancelResponseBody = String.Empty
                myResultData.EInvoiceCancelResponseIsError = "N"
                myResultData.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myResultData.EInvoiceCancelResponseErrorCode = String.Empty
                myResultData.EInvoiceCancelResponseErrorMessage = String.Empty
                myResultData.EInvoiceCancelResponseErrorTarget = String.Empty
                myResultData.EInvoiceCancelResponseErrorDetails = String.Empty
                myResultData.EInvoiceProcessStamp = 0
                myResultData.EInvoiceProcessName = String.Empty
                myResultData.EInvoiceProcessBy = String.Empty
                myResultData.EInvoiceProcessStartDate = Nothing
                myResultData.EInvoiceProcessEndDate = Nothing
                myResultData.EInvoiceProcessLog = String.Empty
                myResultData.EInvoiceSEPSelfServiceUrl = String.Empty
                myResultData.EInvoiceMatchType = String.Empty
                myResultData.EInvoiceMatchDocumentNo = String.Empty
                myResultData.EInvoiceMatchReferenceNumber = String.Empty

                ' Counts lines from 1 in sheet order. The count resets for the header row, which
                ' runs once per note.
                Dim itemNo As Integer = 0
                For Each myDrDetail As DataRow In paramCusCreditNoteD.Rows
                    itemNo += 1

                    ' No line has a stock item or UOM. A line is described only by ItemRemark1 and
                    ' its amounts.
                    Dim strStockID As String = String.Empty
                    Dim strAcStockUOMID As String = String.Empty
                    Dim strItemRemark1 As String = myDrDetail("ItemRemark1").ToString
                    Dim dItemQty As Decimal = 0D
                    Dim dItemUnitPrice As Decimal = 0D
                    Dim strItemDiscountType As String = String.Empty
                    Dim dItemDiscountAmount As Decimal = 0D
                    Dim isGstInclusive As String = "N"
                    ' Set only from the AcTax lookup below. It feeds the tax check and every
                    ' WithGST figure on the line, and it stays 0 when TaxType is blank.
                    Dim decTaxPercent As Decimal = 0D
                    ' Holds the raw TaxType cell until a successful lookup replaces it with the
                    ' trimmed value. With a blank cell it stays empty, and the line is saved with
                    ' an empty AcTaxID.
                    Dim strTaxID As String = myDrDetail("TaxType").ToString
                    Dim intIsGstInclusive As Integer = 0
                    Dim dItemTaxAmount As Decimal = 0D
                    ' Stored exactly as read. No classification table is consulted here.
                    Dim strClassificationID As String = myDrDetail("AcEInvoiceItemClassificationID").ToString
                    ' The value is padded to two characters, so a cell read as 1 or 6 compares
                    ' equal to '01' or '06'. Values of two or more characters are left as they
                    ' are.
                    Dim strTaxTypeID As String = myDrDetail("AcEInvoiceItemTaxTypeID").ToString.PadLeft(2, CChar("0"))
                    Dim decItemGrossTotalExcel As Decimal
                    Dim decItemTotalPicePriceCusCredtiNote As Decimal

                    ' Get TaxType ID
                    If myDrDetail.Table.Columns.IndexOf("TaxType") >= 0 Then
                        ' TaxType is always a column of dtDetail because detailColumns lists it,
                        ' so the outer test never skips this block. The branch taken depends only
                        ' on whether the cell is blank.
                        If myDrDetail("TaxType").ToString <> String.Empty Then
                            ' A new table for each line, so rows from an earlier line's lookup can
                            ' never be read for this one.
                            Dim dtTax As DataTable = New DataTable
                            ' SLT and SVT are mapped to the two-digit codes compared below, and
                            ' every other type comes back as UNKNOWN. Only the first returned row
                            ' is read.
                            Dim myTaxCommand As New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            ' The lookup uses the cell exactly as read, so a value with trailing
                            ' spaces is looked up with those spaces.
                            myTaxCommand.SetParameter("AcTaxID", myDrDetail("TaxType").ToString, True)
                            Dim strSQL As String = myTaxCommand.GenerateScript(False)

                            ' Fill opens the shared myConnection if it is closed and returns it to
                            ' its earlier state afterwards, so the lookup does not depend on the
                            ' connection having been opened before.
                            Using daTax As New SqlDataAdapter(strSQL, myConnection)

                                daTax.Fill(dtTax)

                                ' The lookup runs once per line with a TaxType, and DoEvents lets
                                ' the form repaint between lookups on long notes.
                                Application.DoEvents()

                            End Using
                            ' Zero rows means no AcTax row has this ID. The whole note is then
                            ' abandoned, including any of its earlier lines that already passed.
                            If dtTax.Rows.Count = 0 Then
                                ' Exit Function leaves isSuccess False and paramError untouched.
                                ' The caller learns of this failure only through isHasError and
                                ' ErrorMsg, and the same pattern is used for every line check
                                ' below.
                                isHasError = True
                                ErrorMsg = "Tax Type not found in DB, Import failed."
                                Exit Function
                            Else
                                ' The tax ID is stored trimmed, while the lookup above used the
                                ' cell as it was read.
                                strTaxID = myDrDetail("TaxType").ToString.Trim
                                ' A NULL TaxPercent makes CDec throw InvalidCastException, and the
                                ' catch at the end turns that into a failed note, in the same way
                                ' as a bad amount.
                                decTaxPercent = CDec(dtTax.Rows(0).Item("TaxPercent"))

                                If dtTax.Rows(0)("TaxType") = "01" Or dtTax.Rows(0)("TaxType") = "02" Then
                                    ' The query maps AcTax.TaxType SLT to '01' and SVT to '02'.
                                    ' For those two types the sheet's AcEInvoiceItemTaxTypeID must
                                    ' carry the same code. Any other AcTax.TaxType comes back as
                                    ' 'UNKNOWN', which skips this comparison, so any
                                    ' AcEInvoiceItemTaxTypeID is accepted for it.
                                    If dtTax.Rows(0)("TaxType") <> strTaxTypeID Then
                                        isHasError = True
                                        ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                        Exit Function
                                    End If
                                End If
                            End If
                        Else
                            ' A line with no TaxType must carry AcEInvoiceItemTaxTypeID '06' after
                            ' padding. Any other value fails the note and sends the file to Error.
                            If strTaxTypeID <> "06" Then
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If
                        End If
                    End If


                    ' A blank cell counts as 0 and a non-numeric one throws FormatException, which
                    ' the catch at the end treats as a failed line check. For example, a blank
                    ' quantity makes the computed gross total 0, so any ItemGrossTotal above 0.01
                    ' then fails the gross total check.
                    If Not String.IsNullOrEmpty(myDrDetail("ItemQuantity").ToString) Then
                        dItemQty = Convert.ToDecimal(myDrDetail("ItemQuantity"))
                    End If
                    If Not String.IsNullOrEmpty(myDrDetail("ItemUnitPrice").ToString) Then
                        dItemUnitPrice = Convert.ToDecimal(myDrDetail("ItemUnitPrice"))
                    End If
                    If Not String.IsNullOrEmpty(myDrDetail("ItemDiscountAmount").ToString) Then
                        dItemDiscountAmount = Convert.ToDecimal(myDrDetail("ItemDiscountAmount"))
                    End If

                    ' intIsGstInclusive is never changed from 0, so every imported line is stored
                    ' as not tax-inclusive.
                    If intIsGstInclusive = 0 Then
                        isGstInclusive = "N"
                    Else
                        isGstInclusive = "Y"
                    End If

                    ' A blank tax amount counts as 0, which then has to agree with the tax check
                    ' below.
                    If Not String.IsNullOrEmpty(myDrDetail("ItemTaxAmount").ToString) Then
                        dItemTaxAmount = Convert.ToDecimal(myDrDetail("ItemTaxAmount"))
                    End If

                    ' A difference of exactly 0.01 still passes the gross total check, so for
                    ' price 10.00 and quantity 3 a sheet value of 30.01 is accepted and 30.02 is
                    ' not.
                    If Not String.IsNullOrEmpty(myDrDetail("ItemGrossTotal").ToString) Then
                        decItemGrossTotalExcel = Convert.ToDecimal(myDrDetail("ItemGrossTotal"))
                    Else
                        decItemGrossTotalExcel = 0
                    End If
                    ' The sheet's ItemGrossTotal must be within 0.01 of price × quantity rounded
                    ' to two places, and a blank cell counts as 0. Math.Round on Decimal rounds
                    ' half to even, so 2.125 rounds to 2.12 and 2.135 rounds to 2.14.
                    If Math.Abs(Math.Round(dItemUnitPrice * dItemQty, 2) - decItemGrossTotalExcel) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                        Exit Function
                    End If


                    ' A blank ItemTotalPrice counts as 0, like a blank gross total.
                    If Not String.IsNullOrEmpty(myDrDetail("ItemTotalPrice").ToString) Then
                        decItemTotalPicePriceCusCredtiNote = Convert.ToDecimal(myDrDetail("ItemTotalPrice"))
                    Else
                        decItemTotalPicePriceCusCredtiNote = 0
                    End If
                    ' The sheet's ItemTotalPrice is checked against price × quantity − discount +
                    ' tax, rounded to two places, with a tolerance of 0.01. With the numbers
                    ' above, 30.00 − 2.00 + 1.68 = 29.68. A blank ItemTotalPrice counts as 0, so
                    ' it fails whenever the computed total is more than 0.01 away from zero.
                    If Math.Abs(Math.Round((dItemUnitPrice * dItemQty) - dItemDiscountAmount + dItemTaxAmount, 2) - decItemTotalPicePriceCusCredtiNote) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If


                    ' The tax must match the percentage of the discounted line: round((price ×
                    ' quantity − discount) × percent / 100, 2) must be within 0.01 of
                    ' ItemTaxAmount. For example, (10.00 × 3 − 2.00) at 6 percent gives 1.68, so
                    ' any value from 1.67 to 1.69 passes. With a blank TaxType the percent stays
                    ' 0, so ItemTaxAmount must then be within 0.01 of zero.
                    If Math.Abs(Math.Round((((dItemUnitPrice * dItemQty) - dItemDiscountAmount) * decTaxPercent) / 100, 2) - dItemTaxAmount) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                        Exit Function
                    End If


                    ' A line object is created only after all three checks pass. On a later failed
                    ' line the partly filled list is dropped, because the ByRef outputs are never
                    ' assigned.
                    Dim myResultDetail As New AcCusCreditNoteD
                    ' Each line gets a new GUID as its key. ItemNo and ItemDisplaySeq both follow
                    ' sheet row order, starting from 1.
                    myResultDetail.AcCusCreditNoteDID = Guid.NewGuid.ToString
                    ' Links the line to the header built above, whose ID came from the sheet.
                    myResultDetail.AcCusCreditNoteMID = myResultData.AcCusCreditNoteMID
                    ' ItemNo and ItemDisplaySeq are equal for every imported line, so the display
                    ' order is the sheet order.
                    myResultDetail.ItemNo = itemNo
                    myResultDetail.ItemDisplaySeq = itemNo
                    myResultDetail.AcCompanyID = strAcCompanyID
                    myResultDetail.AcStockID = strStockID
                    myResultDetail.AcStockUOMID = strAcStockUOMID
                    myResultDetail.ItemUnitPrice = dItemUnitPrice
                    myResultDetail.ItemQuantity = dItemQty
                    ' The gross total is kept unrounded. The two-place rounding in the checks
                    ' above applies only to those comparisons.
                    myResultDetail.ItemGrossTotal = dItemUnitPrice * dItemQty
                    myResultDetail.ItemDiscountType = CStr(dItemDiscountAmount).ToString
                    ' The discount is a fixed amount per line, taken straight from the sheet, and
                    ' no discount rate is applied.
                    myResultDetail.ItemDiscountAmount = dItemDiscountAmount
                    ' ItemTotalPrice here excludes tax. Tax is added only in the WithGST fields
                    ' further down.
                    myResultDetail.ItemTotalPrice = myResultDetail.ItemGrossTotal - myResultDetail.ItemDiscountAmount
                    ' The line currency rate is the header's ExchangeRate, so every local amount
                    ' on the line is its document-currency amount times that rate.
                    myResultDetail.ItemCurrencyRate = decCurrencyRate
                    ' For example, gross 30.00 at an exchange rate of 4.2 gives a local gross of
                    ' 126.00, and a discount of 2.00 gives a local discount of 8.40.
                    myResultDetail.ItemLocalGrossTotal = myResultDetail.ItemGrossTotal * myResultDetail.ItemCurrencyRate
                    myResultDetail.ItemLocalDiscountAmount = myResultDetail.ItemDiscountAmount * myResultDetail.ItemCurrencyRate
                    myResultDetail.ItemLocalTotalPrice = myResultDetail.ItemTotalPrice * myResultDetail.ItemCurrencyRate
                    ' The full remark is stored here. Only the e-invoice description below is cut
                    ' to 300 characters.
                    myResultDetail.ItemRemark1 = strItemRemark1
                    myResultDetail.ItemRemark2 = String.Empty
                    ' Every line is saved with matching switched off and with no match type,
                    ' document or item number.
                    myResultDetail.MatchIsActive = "N"
                    myResultDetail.MatchType = String.Empty
                    myResultDetail.MatchDocumentNo = String.Empty
                    myResultDetail.MatchItemNo = 0
                    myResultDetail.CreateBy = strLoginUserID
                    myResultDetail.CreateDate = dLoginDateTime
                    myResultDetail.EditBy = strLoginUserID
                    myResultDetail.EditDate = dLoginDateTime
                    myResultDetail.Stamp = 0
                    ' Holds the trimmed TaxType after a successful lookup, or an empty string when
                    ' the cell was blank.
                    myResultDetail.AcTaxID = strTaxID
                    ' Always N, following the fixed intIsGstInclusive above.
                    myResultDetail.ItemIsGSTInclusive = isGstInclusive
                    myResultDetail.ItemIsCapitalGoods = "N"
                    ' The percent from AcTax, or 0 for a line with no TaxType.
                    myResultDetail.ItemGSTPercent = decTaxPercent
                    ' The entered price and the stored unit price are the same, because unit
                    ' prices are imported without tax.
                    myResultDetail.ItemUnitPriceInput = myResultDetail.ItemUnitPrice
                    ' The WithGST figures add the looked-up percent on top of the plain amount. At
                    ' 6 percent, unit price 10.00 gives 10.60, gross 30.00 gives 31.80 and
                    ' discount 2.00 gives 2.12. ItemGSTPercent, and EInvoiceItemTaxRate with it,
                    ' holds the same percent.
                    myResultDetail.ItemUnitPriceWithGST = myResultDetail.ItemUnitPrice + ((myResultDetail.ItemUnitPrice * decTaxPercent) / 100)
                    ' The WithoutGST figures equal the plain amounts, since the sheet prices
                    ' exclude tax.
                    myResultDetail.ItemUnitPriceWithoutGST = myResultDetail.ItemUnitPrice
                    myResultDetail.ItemGrossTotalWithGST = myResultDetail.ItemGrossTotal + ((myResultDetail.ItemGrossTotal * decTaxPercent) / 100)
                    myResultDetail.ItemGrossTotalWithoutGST = myResultDetail.ItemGrossTotal
                    myResultDetail.ItemDiscountAmountWithGST = myResultDetail.ItemDiscountAmount + ((myResultDetail.ItemDiscountAmount * decTaxPercent) / 100)
                    myResultDetail.ItemDiscountAmountWithoutGST = myResultDetail.ItemDiscountAmount

                    ' Like the 0.01 check above, the gross total minus discount plus the sheet's
                    ' tax, rounded to two places, must be within 0.01 of the sheet's
                    ' ItemTotalPrice.
                    If Math.Abs(Math.Round(myResultDetail.ItemTotalPrice + dItemTaxAmount, 2, MidpointRounding.AwayFromZero) - decItemTotalPicePriceCusCredtiNote) > 0.01D Then
                        ' The earlier total check compared the same unrounded sum, so a line fails
                        ' only here when the two rounding modes differ. For a sum of 2.125 and a
                        ' sheet value of 2.11, half to even gives 2.12 and passes above, while
                        ' half away from zero gives 2.13 and fails here.
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    ' The total with tax uses the sheet's tax amount, not the percent. It can
                    ' therefore differ from gross with GST by the rounding in the tax cell. For
                    ' example, 10.05 at 6 percent with tax 0.60 gives a total with tax of 10.65,
                    ' while gross with GST is 10.653.
                    myResultDetail.ItemTotalPriceWithGST = myResultDetail.ItemTotalPrice + dItemTaxAmount
                    ' Equals ItemTotalPrice, which already excludes tax.
                    myResultDetail.ItemTotalPriceWithoutGST = myResultDetail.ItemTotalPrice
                    ' The line tax is the sheet's ItemTaxAmount, which the tax check above has
                    ' already held to within 0.01 of the percent-based figure.
                    myResultDetail.ItemGSTAmount = dItemTaxAmount
                    ' Like the other local amounts, the tax is multiplied by the header's exchange
                    ' rate.
                    myResultDetail.ItemLocalGSTAmount = dItemTaxAmount * myResultDetail.ItemCurrencyRate
                    myResultDetail.ItemLocalGrossTotalWithGST = myResultDetail.ItemGrossTotalWithGST * myResultDetail.ItemCurrencyRate
                    myResultDetail.ItemLocalGrossTotalWithoutGST = myResultDetail.ItemGrossTotalWithoutGST * myResultDetail.ItemCurrencyRate
                    myResultDetail.ItemLocalDiscountAmountWithGST = myResultDetail.ItemDiscountAmountWithGST * myResultDetail.ItemCurrencyRate
                    myResultDetail.ItemLocalDiscountAmountWithoutGST = myResultDetail.ItemDiscountAmountWithoutGST * myResultDetail.ItemCurrencyRate
                    myResultDetail.ItemLocalTotalPriceWithGST = myResultDetail.ItemTotalPriceWithGST * myResultDetail.ItemCurrencyRate
                    myResultDetail.ItemLocalTotalPriceWithoutGST = myResultDetail.ItemTotalPriceWithoutGST * myResultDetail.ItemCurrencyRate
                    ' The sales and GST output accounts come from the company setting, so every
                    ' line of every note uses the same two accounts.
                    myResultDetail.AccountNoItem = myCompanySetting.AccountNoSales
                    myResultDetail.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                    myResultDetail.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    myResultDetail.AcAccountJobID = myCompanySetting.AcAccountJobID
                    myResultDetail.AcTariffID = String.Empty
                    myResultDetail.StockBarcode = String.Empty
                    myResultDetail.ItemRemark3 = String.Empty
                    myResultDetail.AcEInvoiceItemClassificationID = strClassificationID
                    ' The e-invoice description keeps at most the first 300 characters of
                    ' ItemRemark1.
                    If myResultDetail.ItemRemark1.Length <= 300 Then
                        myResultDetail.EInvoiceItemDescription = myResultDetail.ItemRemark1
                    Else
                        myResultDetail.EInvoiceItemDescription = myResultDetail.ItemRemark1.Substring(0, 300)
                    End If
                    ' The e-invoice unit price excludes tax, like ItemUnitPriceWithoutGST.
                    myResultDetail.EInvoiceItemUnitPrice = myResultDetail.ItemUnitPriceWithoutGST
                    ' The padded value that passed the tax type checks above, for example 6 stored
                    ' as 06.
                    myResultDetail.AcEInvoiceItemTaxTypeID = strTaxTypeID
                    myResultDetail.EInvoiceItemTaxRate = myResultDetail.ItemGSTPercent
                    myResultDetail.EInvoiceItemTaxAmount = myResultDetail.ItemGSTAmount
                    myResultDetail.EInvoiceItemTaxExemptionDetails = String.Empty
                    myResultDetail.EInvoiceItemAmountExemptedFromTax = 0D
                    ' The subtotal is the gross before discount and the total excluding tax is
                    ' after discount. With a gross of 30.00 and a discount of 2.00 they are 30.00
                    ' and 28.00.
                    myResultDetail.EInvoiceItemSubTotal = myResultDetail.ItemGrossTotalWithoutGST
                    myResultDetail.EInvoiceItemTotalExcludingTax = myResultDetail.ItemTotalPriceWithoutGST
                    ' Quantity is passed through unrounded, with the decimals the sheet gave.
                    myResultDetail.EInvoiceItemQuantity = myResultDetail.ItemQuantity
                    ' The measurement keeps at most 5 characters. AcStockUOMID is always empty for
                    ' these lines, so the measurement is empty too.
                    If myResultDetail.AcStockUOMID.Length <= 5 Then
                        myResultDetail.EInvoiceItemMeasurement = myResultDetail.AcStockUOMID
                    Else
                        myResultDetail.EInvoiceItemMeasurement = myResultDetail.AcStockUOMID.Substring(0, 5)
                    End If
                    myResultDetail.EInvoiceItemDiscountRate = 0D
                    ' The line discount is sent as a fixed amount with a discount rate of 0.
                    myResultDetail.EInvoiceItemDiscountAmount = myResultDetail.ItemDiscountAmount
                    myResultDetail.EInvoiceItemFeeChargeRate = 0D
                    myResultDetail.EInvoiceItemFeeChargeAmount = 0D
                    myResultDetail.EInvoiceItemProductTariffCode = String.Empty
                    myResultDetail.AcEInvoiceItemOriginCountryID = String.Empty
                    ' Lines are added in sheet order, which is also the order in which
                    ' DoSaveToDatabase inserts them.
                    myResultDetailList.Add(myResultDetail)

                Next

                ' Every header total is set from the lines only after all lines have passed their
                ' checks, so a note is never built with partial totals.
                With myResultData
                    ' Every note has at least one sheet row, so these sums always cover at least
                    ' one line.
                    .DocumentItemGrossTotal = myResultDetailList.Sum(Function(x) x.ItemGrossTotal)
                    .DocumentItemDiscountTotal = myResultDetailList.Sum(Function(x) x.ItemDiscountAmount)
                    .DocumentItemTotalPrice = myResultDetailList.Sum(Function(x) x.ItemTotalPrice)
                    .DocumentDiscountType = String.Empty
                    .DocumentDiscountAmount = 0D
                    ' Net amount includes tax, because it sums ItemTotalPriceWithGST. For example,
                    ' lines of 28.00 + 1.68 and 10.00 + 0.60 give 40.28. Header discount and cent
                    ' balance are 0, so final amount and payable amount equal this figure, and
                    ' the local net and final amounts the sum of the lines' local values.
                    .DocumentNetAmount = myResultDetailList.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentCentBalance = 0D
                    .DocumentFinalAmount = .DocumentNetAmount
                    ' The local item total excludes tax, while the local net amount on the next
                    ' lines sums the local totals with tax.
                    .DocumentLocalItemTotalPrice = myResultDetailList.Sum(Function(x) x.ItemLocalTotalPrice)
                    .DocumentLocalDiscountAmount = 0D
                    .DocumentLocalNetAmount = myResultDetailList.Sum(Function(x) x.ItemLocalTotalPriceWithGST)
                    .DocumentLocalCentBalance = 0D
                    .DocumentLocalFinalAmount = .DocumentLocalNetAmount

                    .DocumentItemGrossTotalWithGST = myResultDetailList.Sum(Function(x) x.ItemGrossTotalWithGST)
                    .DocumentItemGrossTotalWithoutGST = myResultDetailList.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                    .DocumentItemDiscountAmountWithGST = myResultDetailList.Sum(Function(x) x.ItemDiscountAmountWithGST)
                    .DocumentItemDiscountAmountWithoutGST = myResultDetailList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                    .DocumentItemTotalPriceWithGST = myResultDetailList.Sum(Function(x) x.ItemTotalPriceWithGST)
                    .DocumentItemTotalPriceWithoutGST = myResultDetailList.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                    .DocumentItemGSTAmount = myResultDetailList.Sum(Function(x) x.ItemGSTAmount)
                    .DocumentItemLocalGSTAmount = myResultDetailList.Sum(Function(x) x.ItemLocalGSTAmount)
                    .DocumentLocalItemGrossTotal = myResultDetailList.Sum(Function(x) x.ItemLocalGrossTotal)
                    .DocumentLocalItemGrossTotalWithGST = myResultDetailList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                    .DocumentLocalItemGrossTotalWithoutGST = myResultDetailList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                    .DocumentLocalItemDiscountTotalWithGST = myResultDetailList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                    .DocumentLocalItemDiscountTotalWithoutGST = myResultDetailList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                    ' These replace the values set earlier. The tax exemption details change from
                    ' Nothing to an empty string, so the saved column receives empty text.
                    .EInvoiceDocumentTaxAmountPerTaxType = 0
                    .EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                    .EInvoiceDocumentTaxExemptionDetails = String.Empty
                    .EInvoiceDocumentAmountExemptedFromTax = 0
                    ' This is the sum of the line discounts in the document currency.
                    .EInvoiceTotalDiscountValue = .DocumentItemDiscountAmountWithoutGST
                    .EInvoiceTotalFeeChargeAmount = 0
                    .EInvoiceRoundingAmount = 0
                    ' The total tax is the sum of the sheet's tax amounts, not a value recomputed
                    ' from the percent.
                    .EInvoiceTotalTaxAmount = .DocumentItemGSTAmount
                    ' The net amount excludes tax, 38.00 for the two-line example, unlike
                    ' DocumentNetAmount, which includes tax.
                    .EInvoiceTotalNetAmount = .DocumentItemTotalPriceWithoutGST
                    ' The excluding-tax total is the sum of line totals without tax, less the
                    ' header discount, which is 0 here. The including-tax total adds the summed
                    ' line tax. With the two lines above this gives 38.00 and 40.28.
                    .EInvoiceTotalExcludingTax = .DocumentItemTotalPriceWithoutGST - .DocumentDiscountAmount
                    .EInvoiceTotalIncludingTax = .EInvoiceTotalExcludingTax + .DocumentItemGSTAmount
                    ' Equal to the document final amount, which is the net amount with tax because
                    ' the cent balance and header discount are 0.
                    .EInvoiceTotalPayableAmount = .DocumentFinalAmount
                End With

                ' The outputs are replaced, not appended to.
                paramAcCusCreditNoteM = myResultData
                paramAcCusCreditNoteD = myResultDetailList

            Next

            ' Reached only when the header row and every one of its lines passed, since each
            ' failed check leaves through Exit Function.
            isSuccess = True
        Catch ex As Exception
            ' A date or amount that does not convert fails the note like a failed check, so the
            ' caller sends the file to Error. Any other exception stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' Set on every exception. For a conversion failure the caller never throws this
            ' message, because it reads isHasError first and reports ErrorMsg instead.
            paramError = ex.Message
            isSuccess = False
        End Try

        ' True means the ByRef outputs hold a complete, checked note. False leaves them as the
        ' caller passed them.
        Return isSuccess
    End Function

    ''' <summary>
    ''' Inserts one header row and its lines into AcCusCreditNoteM and AcCusCreditNoteD. The buyer
    ''' e-invoice fields come from the sheet's header row and everything else from the calculated
    ''' objects. Returns False with the exception message on any failure.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusCreditNoteM As AcCusCreditNoteM,
                                      ByRef paramMyAcCusCreditNoteD As List(Of AcCusCreditNoteD),
                                      ByRef paramError As String,
                                      ByRef paramAcCusCreditNoteMFromExcel As DataTable) As Boolean
        ' Set to True only after the transaction commits, so any exception before that returns
        ' False.
        Dim isSuccess As Boolean = False

        Try
            ' WHERE 1 = 2 returns no rows, only the table schema. That schema gives NewRow the
            ' database columns and their types, and SqlCommandBuilder derives the INSERT
            ' statements from the same SELECT.
            Dim strSelectMSql As String = "SELECT * FROM AcCusCreditNoteM WHERE 1 = 2"
            ' The line table is read the same way, giving an empty table with the AcCusCreditNoteD
            ' columns.
            Dim strSelectDSql As String = "SELECT * FROM AcCusCreditNoteD WHERE 1 = 2"

            ' A separate connection from myConnection, opened only for the insert transaction. The
            ' Using block closes it whether the save succeeds or fails.
            Using conn As SqlClient.SqlConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                ' Fill opens and closes the connection itself. It is opened before the two updates
                ' so that both run in one transaction.
                Dim daM As New SqlClient.SqlDataAdapter(strSelectMSql, conn)
                ' Each builder must stay alive until its adapter's Update call, because the
                ' adapter obtains its INSERT command from the builder when Update runs.
                Dim cmdM As New SqlClient.SqlCommandBuilder(daM)

                Dim daD As New SqlClient.SqlDataAdapter(strSelectDSql, conn)
                Dim cmdD As New SqlClient.SqlCommandBuilder(daD)

                ' Both tables start empty. Each receives only the rows added below, so each Update
                ' inserts exactly this note's header and its lines.
                Dim tableM As New DataTable("AcCusCreditNoteM")
                daM.Fill(tableM)

                Dim tableD As New DataTable("AcCusCreditNoteD")
                daD.Fill(tableD)

                ' For Header
                Dim drM As DataRow = tableM.NewRow()
                ' Each assignment below must name a column that exists in AcCusCreditNoteM,
                ' because setting an unknown column name on a DataRow throws ArgumentException and
                ' fails the save.
                drM("AcCusCreditNoteMID") = paramMyAcCusCreditNoteM.AcCusCreditNoteMID
                ' Always CASH, as set by DoCalculate.
                drM("AcCustomerID") = paramMyAcCusCreditNoteM.AcCustomerID
                drM("AcLocationID") = paramMyAcCusCreditNoteM.AcLocationID
                drM("DocumentDate") = paramMyAcCusCreditNoteM.DocumentDate
                ' An empty term is saved as CASH and an empty salesman as NA.
                drM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcTermID), "CASH", paramMyAcCusCreditNoteM.AcTermID)
                drM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusCreditNoteM.AcSalesmanID), "NA", paramMyAcCusCreditNoteM.AcSalesmanID)
                ' The totals are written exactly as DoCalculate summed them. Nothing is recomputed
                ' during the save.
                drM("DocumentItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentItemGrossTotal
                drM("DocumentItemDiscountTotal") = paramMyAcCusCreditNoteM.DocumentItemDiscountTotal
                drM("DocumentItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentItemTotalPrice
                drM("DocumentDiscountType") = paramMyAcCusCreditNoteM.DocumentDiscountType
                drM("DocumentDiscountAmount") = paramMyAcCusCreditNoteM.DocumentDiscountAmount
                drM("DocumentNetAmount") = paramMyAcCusCreditNoteM.DocumentNetAmount
                drM("DocumentCentBalance") = paramMyAcCusCreditNoteM.DocumentCentBalance
                drM("DocumentFinalAmount") = paramMyAcCusCreditNoteM.DocumentFinalAmount
                drM("AcCurrencyID") = paramMyAcCusCreditNoteM.AcCurrencyID
                drM("CurrencyRate") = paramMyAcCusCreditNoteM.CurrencyRate
                drM("DocumentLocalItemTotalPrice") = paramMyAcCusCreditNoteM.DocumentLocalItemTotalPrice
                drM("DocumentLocalDiscountAmount") = paramMyAcCusCreditNoteM.DocumentLocalDiscountAmount
                drM("DocumentLocalNetAmount") = paramMyAcCusCreditNoteM.DocumentLocalNetAmount
                drM("DocumentLocalCentBalance") = paramMyAcCusCreditNoteM.DocumentLocalCentBalance
                drM("DocumentLocalFinalAmount") = paramMyAcCusCreditNoteM.DocumentLocalFinalAmount
                drM("RefDocumentNo") = paramMyAcCusCreditNoteM.RefDocumentNo
                drM("DocumentRemark") = paramMyAcCusCreditNoteM.DocumentRemark
                drM("ExtraRemark1") = paramMyAcCusCreditNoteM.ExtraRemark1
                drM("ExtraRemark2") = paramMyAcCusCreditNoteM.ExtraRemark2
                drM("ExtraRemark3") = paramMyAcCusCreditNoteM.ExtraRemark3
                drM("ExtraRemark4") = paramMyAcCusCreditNoteM.ExtraRemark4
                drM("DocumentNote") = paramMyAcCusCreditNoteM.DocumentNote
                drM("IsCancel") = paramMyAcCusCreditNoteM.IsCancel
                drM("DocumentYourReference") = paramMyAcCusCreditNoteM.DocumentYourReference
                drM("ShipToRemark") = paramMyAcCusCreditNoteM.ShipToRemark
                drM("ShipToShipVia") = paramMyAcCusCreditNoteM.ShipToShipVia
                drM("ShipToAddress1") = paramMyAcCusCreditNoteM.ShipToAddress1
                drM("ShipToAddress2") = paramMyAcCusCreditNoteM.ShipToAddress2
                drM("ShipToAddress3") = paramMyAcCusCreditNoteM.ShipToAddress3
                drM("ShipToAddress4") = paramMyAcCusCreditNoteM.ShipToAddress4
                drM("ShipToPhone1") = paramMyAcCusCreditNoteM.ShipToPhone1
                drM("ShipToPhone2") = paramMyAcCusCreditNoteM.ShipToPhone2
                drM("ShipToFax") = paramMyAcCusCreditNoteM.ShipToFax
                drM("ShipToContact1") = paramMyAcCusCreditNoteM.ShipToContact1
                drM("ShipToContact2") = paramMyAcCusCreditNoteM.ShipToContact2
                drM("ShipToAttention") = paramMyAcCusCreditNoteM.ShipToAttention
                drM("CreateBy") = paramMyAcCusCreditNoteM.CreateBy
                drM("CreateDate") = paramMyAcCusCreditNoteM.CreateDate
                drM("EditBy") = paramMyAcCusCreditNoteM.EditBy
                drM("EditDate") = paramMyAcCusCreditNoteM.EditDate
                drM("Stamp") = paramMyAcCusCreditNoteM.Stamp
                drM("AcCountryID") = paramMyAcCusCreditNoteM.AcCountryID
                drM("AcCompanyID") = paramMyAcCusCreditNoteM.AcCompanyID
                drM("IsEnableGST") = paramMyAcCusCreditNoteM.IsEnableGST
                drM("DocumentItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithGST
                drM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemGrossTotalWithoutGST
                drM("DocumentItemDiscountAmountWithGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithGST
                drM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemDiscountAmountWithoutGST
                drM("DocumentItemTotalPriceWithGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithGST
                drM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusCreditNoteM.DocumentItemTotalPriceWithoutGST
                drM("DocumentItemGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemGSTAmount
                drM("DocumentItemLocalGSTAmount") = paramMyAcCusCreditNoteM.DocumentItemLocalGSTAmount
                drM("DocumentLocalItemGrossTotal") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotal
                drM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithGST
                drM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemGrossTotalWithoutGST
                drM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithGST
                drM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusCreditNoteM.DocumentLocalItemDiscountTotalWithoutGST
                drM("AccountNoTrade") = paramMyAcCusCreditNoteM.AccountNoTrade
                drM("AcAccountDepartmentID") = paramMyAcCusCreditNoteM.AcAccountDepartmentID
                drM("AcAccountJobID") = paramMyAcCusCreditNoteM.AcAccountJobID
                drM("AccountNoDiscount") = paramMyAcCusCreditNoteM.AccountNoDiscount
                drM("AccountNoTax") = paramMyAcCusCreditNoteM.AccountNoTax
                drM("IsRoundCent") = paramMyAcCusCreditNoteM.IsRoundCent
                drM("ExportDeclarationNumber") = paramMyAcCusCreditNoteM.ExportDeclarationNumber
                drM("IsEnableSVT") = paramMyAcCusCreditNoteM.IsEnableSVT
                drM("IsEnableSLT") = paramMyAcCusCreditNoteM.IsEnableSLT
                drM("SSTExemptionCertNumber") = paramMyAcCusCreditNoteM.SSTExemptionCertNumber
                drM("AcShippingMethodID") = paramMyAcCusCreditNoteM.AcShippingMethodID

                ' The e-invoice flag decided from the document date in DoCalculate is stored as
                ' given.
                drM("IsEnableEInvoiceMYS") = paramMyAcCusCreditNoteM.IsEnableEInvoiceMYS
                drM("AcEInvoiceDocumentFlowID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentFlowID
                drM("AcEInvoiceDocumentStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentStatusID
                drM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentOverallStatusID
                ' A nullable date with no value is written as DBNull, so the column stays NULL.
                ' The same pattern is used for every nullable date below.
                If Not paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom.HasValue Then
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo.HasValue Then
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate.HasValue Then
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusCreditNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom.HasValue Then
                    drM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo.HasValue Then
                    drM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate.HasValue Then
                    drM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    drM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusCreditNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom.HasValue Then
                    drM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    drM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo.HasValue Then
                    drM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    drM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom.HasValue Then
                    drM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    drM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo.HasValue Then
                    drM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    drM("EInvoiceEligibleCancelDateTo") = paramMyAcCusCreditNoteM.EInvoiceEligibleCancelDateTo
                End If
                drM("IsConsolidatedEInvoice") = paramMyAcCusCreditNoteM.IsConsolidatedEInvoice
                drM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber_Consolidated

                ' Supplier details are written from the calculated header, which took them from
                ' the company setting.
                drM("EInvoiceRegName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegName_Supplier
                ' Buyer name, TIN, registration number, registration type, SST number, email,
                ' address and contact number come from the first sheet row of this note. They
                ' replace the values DoCalculate took from the CASH customer.
                ' EInvoiceBuyerIsMalaysian and the NRIC, PASSPORT, BRN and ARMY numbers still come
                ' from that customer.
                drM("EInvoiceRegName_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegName_Buyer")
                drM("EInvoiceRegTIN_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTIN_Supplier
                drM("EInvoiceRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegNumber_Supplier
                drM("EInvoiceSupplierIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceSupplierIsMalaysian
                drM("EInvoiceSupplierRegType") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegType
                drM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_NRIC
                drM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_PASSPORT
                drM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_BRN
                drM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceSupplierRegNumber_ARMY
                drM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegSSTNumber_Supplier
                drM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                drM("EInvoiceRegEmail_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegEmail_Supplier
                drM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceSupplierMSICID_Supplier
                drM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                ' Rows(0) is the note's single grouped header row, which holds the values of the
                ' note's first sheet row.
                drM("EInvoiceRegTIN_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegTIN_Buyer")
                drM("EInvoiceRegNumber_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegNumber_Buyer")
                drM("EInvoiceBuyerIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceBuyerIsMalaysian
                drM("EInvoiceBuyerRegType") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceBuyerRegType")
                drM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_NRIC
                drM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_PASSPORT
                drM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_BRN
                drM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceBuyerRegNumber_ARMY
                drM("EInvoiceRegSSTNumber_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegSSTNumber_Buyer")
                drM("EInvoiceRegEmail_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegEmail_Buyer")
                drM("EInvoiceAddressLine0_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine0_Supplier
                drM("EInvoiceAddressLine1_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine1_Supplier
                drM("EInvoiceAddressLine2_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressLine2_Supplier
                drM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressPostalZone_Supplier
                drM("EInvoiceAddressCityName_Supplier") = paramMyAcCusCreditNoteM.EInvoiceAddressCityName_Supplier
                drM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_Supplier
                drM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_Supplier
                drM("EInvoiceAddressLine0_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine0_Buyer")
                drM("EInvoiceAddressLine1_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine1_Buyer")
                drM("EInvoiceAddressLine2_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressLine2_Buyer")
                drM("EInvoiceAddressPostalZone_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressPostalZone_Buyer")
                drM("EInvoiceAddressCityName_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceAddressCityName_Buyer")
                drM("AcEInvoiceAddressStateID_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Buyer")
                drM("AcEInvoiceAddressCountryID_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Buyer")

                drM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusCreditNoteM.EInvoiceRegContactNumber_Supplier
                drM("EInvoiceRegContactNumber_Buyer") = paramAcCusCreditNoteMFromExcel.Rows(0)("EInvoiceRegContactNumber_Buyer")
                ' The version taken from the e-invoice API client when this run started.
                drM("EInvoiceVersion") = paramMyAcCusCreditNoteM.EInvoiceVersion
                drM("AcEInvoiceDocumentTypeID") = paramMyAcCusCreditNoteM.AcEInvoiceDocumentTypeID
                drM("EInvoiceDocumentNumber") = paramMyAcCusCreditNoteM.EInvoiceDocumentNumber
                drM("EInvoiceValidationUUID_Original") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID_Original
                drM("EInvoiceCancelReason") = paramMyAcCusCreditNoteM.EInvoiceCancelReason
                ' EInvoiceDate carries only the sheet date, while EInvoiceDateTime adds the clock
                ' time from the moment the note was built.
                drM("EInvoiceDate") = paramMyAcCusCreditNoteM.EInvoiceDate
                drM("EInvoiceDateTime") = paramMyAcCusCreditNoteM.EInvoiceDateTime
                drM("EInvoiceIssuerDigitalSignature") = paramMyAcCusCreditNoteM.EInvoiceIssuerDigitalSignature
                drM("AcEInvoiceCurrencyID") = paramMyAcCusCreditNoteM.AcEInvoiceCurrencyID
                drM("EInvoiceCurrencyRate") = paramMyAcCusCreditNoteM.EInvoiceCurrencyRate
                drM("AcEInvoiceBillingFrequencyID") = paramMyAcCusCreditNoteM.AcEInvoiceBillingFrequencyID
                If Not paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate.HasValue Then
                    drM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    drM("EInvoiceBillingPeriodStartDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodStartDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate.HasValue Then
                    drM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    drM("EInvoiceBillingPeriodEndDate") = paramMyAcCusCreditNoteM.EInvoiceBillingPeriodEndDate
                End If
                ' The fixed document-level tax type set in DoCalculate.
                drM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusCreditNoteM.AcEInvoiceItemTaxTypeID_Document
                drM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxAmountPerTaxType
                drM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusCreditNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                drM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusCreditNoteM.EInvoiceDocumentTaxExemptionDetails
                drM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusCreditNoteM.EInvoiceDocumentAmountExemptedFromTax
                drM("EInvoiceTotalExcludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalExcludingTax
                drM("EInvoiceTotalIncludingTax") = paramMyAcCusCreditNoteM.EInvoiceTotalIncludingTax
                drM("EInvoiceTotalNetAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalNetAmount
                drM("EInvoiceTotalDiscountValue") = paramMyAcCusCreditNoteM.EInvoiceTotalDiscountValue
                drM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalFeeChargeAmount
                drM("EInvoiceTotalTaxAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalTaxAmount
                drM("EInvoiceTotalPayableAmount") = paramMyAcCusCreditNoteM.EInvoiceTotalPayableAmount
                drM("EInvoiceRoundingAmount") = paramMyAcCusCreditNoteM.EInvoiceRoundingAmount
                drM("AcEInvoicePaymentModeID") = paramMyAcCusCreditNoteM.AcEInvoicePaymentModeID
                drM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusCreditNoteM.EInvoiceSupplierBankAccountNumber
                drM("EInvoicePaymentTerms") = paramMyAcCusCreditNoteM.EInvoicePaymentTerms
                drM("EInvoicePrePaymentAmount") = paramMyAcCusCreditNoteM.EInvoicePrePaymentAmount
                If Not paramMyAcCusCreditNoteM.EInvoicePrePaymentDate.HasValue Then
                    drM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    drM("EInvoicePrePaymentDate") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime.HasValue Then
                    drM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    drM("EInvoicePrePaymentDateTime") = paramMyAcCusCreditNoteM.EInvoicePrePaymentDateTime
                End If
                drM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusCreditNoteM.EInvoicePrePaymentReferenceNumber
                drM("EInvoiceBillReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceBillReferenceNumber
                drM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusCreditNoteM.EInvoiceIsShippingRecipientApplicable
                drM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusCreditNoteM.EInvoiceIsBillingSameAsShipping
                drM("EInvoiceShippingRecipientName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientName
                drM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine0
                drM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine1
                drM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressLine2
                drM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressPostalZone
                drM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientAddressCityName
                drM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                drM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusCreditNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                drM("EInvoiceShippingRecipientTIN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientTIN
                drM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber
                drM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientIsMalaysian
                drM("EInvoiceShippingRecipientRegType") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegType
                drM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                drM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_BRN
                drM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusCreditNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                drM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormReferenceNumber
                drM("EInvoiceIncoterms") = paramMyAcCusCreditNoteM.EInvoiceIncoterms
                drM("EInvoiceFreeTradeAgreement") = paramMyAcCusCreditNoteM.EInvoiceFreeTradeAgreement
                drM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusCreditNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                drM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                drM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalDiscountAmount
                drM("EInvoiceAdditionalFeeAmount") = paramMyAcCusCreditNoteM.EInvoiceAdditionalFeeAmount
                drM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesIsEnabled
                drM("EInvoiceOtherChargesAmount") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesAmount
                drM("EInvoiceOtherChargesReason") = paramMyAcCusCreditNoteM.EInvoiceOtherChargesReason
                drM("EInvoiceSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionUUID
                drM("EInvoiceValidationUUID") = paramMyAcCusCreditNoteM.EInvoiceValidationUUID
                If Not paramMyAcCusCreditNoteM.EInvoiceValidationDateTime.HasValue Then
                    drM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    drM("EInvoiceValidationDateTime") = paramMyAcCusCreditNoteM.EInvoiceValidationDateTime
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceValidationDate.HasValue Then
                    drM("EInvoiceValidationDate") = DBNull.Value
                Else
                    drM("EInvoiceValidationDate") = paramMyAcCusCreditNoteM.EInvoiceValidationDate
                End If
                drM("EInvoiceValidationLink") = paramMyAcCusCreditNoteM.EInvoiceValidationLink
                drM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentUUID
                drM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                drM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentIsRejected
                drM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                drM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                drM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails
                If Not paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate.HasValue Then
                    drM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    drM("EInvoiceSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestDate
                End If
                drM("EInvoiceSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBy
                drM("EInvoiceSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionRequestBody
                If Not paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate.HasValue Then
                    drM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    drM("EInvoiceSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseDate
                End If
                drM("EInvoiceSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBy
                drM("EInvoiceSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseBody
                drM("EInvoiceSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseIsError
                drM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorCode
                drM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorMessage
                drM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorTarget
                drM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceSubmissionResponseErrorDetails
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate.HasValue Then
                    drM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestDate
                End If
                drM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBy
                drM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionRequestBody
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate.HasValue Then
                    drM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseDate
                End If
                drM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBy
                drM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseBody
                drM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseIsError
                drM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorCode
                drM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorMessage
                drM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorTarget
                drM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionResponseErrorDetails
                drM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                drM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived.HasValue Then
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                drM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputOverallStatus
                drM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                drM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                drM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                drM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                drM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued.HasValue Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived.HasValue Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated.HasValue Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                drM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                drM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime.HasValue Then
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime.HasValue Then
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                drM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                drM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusCreditNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID
                If Not paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate.HasValue Then
                    drM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    drM("EInvoiceCancelRequestDate") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestDate
                End If
                drM("EInvoiceCancelRequestBy") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBy
                drM("EInvoiceCancelRequestBody") = paramMyAcCusCreditNoteM.EInvoiceCancelRequestBody
                If Not paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate.HasValue Then
                    drM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    drM("EInvoiceCancelResponseDate") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseDate
                End If
                drM("EInvoiceCancelResponseBy") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBy
                drM("EInvoiceCancelResponseBody") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseBody
                drM("EInvoiceCancelResponseIsError") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseIsError
                drM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                drM("EInvoiceCancelResponseErrorCode") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorCode
                drM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorMessage
                drM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorTarget
                drM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusCreditNoteM.EInvoiceCancelResponseErrorDetails
                drM("EInvoiceProcessStamp") = paramMyAcCusCreditNoteM.EInvoiceProcessStamp
                drM("EInvoiceProcessName") = paramMyAcCusCreditNoteM.EInvoiceProcessName
                drM("EInvoiceProcessBy") = paramMyAcCusCreditNoteM.EInvoiceProcessBy
                If Not paramMyAcCusCreditNoteM.EInvoiceProcessStartDate.HasValue Then
                    drM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    drM("EInvoiceProcessStartDate") = paramMyAcCusCreditNoteM.EInvoiceProcessStartDate
                End If
                If Not paramMyAcCusCreditNoteM.EInvoiceProcessEndDate.HasValue Then
                    drM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    drM("EInvoiceProcessEndDate") = paramMyAcCusCreditNoteM.EInvoiceProcessEndDate
                End If
                drM("EInvoiceProcessLog") = paramMyAcCusCreditNoteM.EInvoiceProcessLog
                drM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusCreditNoteM.EInvoiceSEPSelfServiceUrl
                drM("EInvoiceMatchType") = paramMyAcCusCreditNoteM.EInvoiceMatchType
                drM("EInvoiceMatchDocumentNo") = paramMyAcCusCreditNoteM.EInvoiceMatchDocumentNo
                drM("EInvoiceMatchReferenceNumber") = paramMyAcCusCreditNoteM.EInvoiceMatchReferenceNumber

                ' The row is only added to the local table here. Nothing reaches the database
                ' until the Update calls below.
                tableM.Rows.Add(drM)

                ' For Detail
                For Each item As AcCusCreditNoteD In paramMyAcCusCreditNoteD
                    ' One row per calculated line, in the ItemNo order that DoCalculate built.
                    Dim drD As DataRow = tableD.NewRow()

                    ' The GUID key generated in DoCalculate, so each imported line gets a key
                    ' distinct from every other line.
                    drD("AcCusCreditNoteDID") = item.AcCusCreditNoteDID
                    drD("AcCusCreditNoteMID") = item.AcCusCreditNoteMID
                    drD("ItemNo") = item.ItemNo
                    drD("ItemDisplaySeq") = item.ItemDisplaySeq
                    drD("AcCompanyID") = item.AcCompanyID
                    drD("AcStockID") = item.AcStockID
                    drD("AcStockUOMID") = item.AcStockUOMID
                    drD("ItemUnitPrice") = item.ItemUnitPrice
                    drD("ItemQuantity") = item.ItemQuantity
                    drD("ItemGrossTotal") = item.ItemGrossTotal
                    ' A reference-type value that is Nothing is written as DBNull. The same
                    ' pattern is used for the other text columns of the line.
                    drD("ItemDiscountType") = If(item.ItemDiscountType Is Nothing, DBNull.Value, CType(item.ItemDiscountType, Object))
                    drD("ItemDiscountAmount") = item.ItemDiscountAmount
                    drD("ItemTotalPrice") = item.ItemTotalPrice
                    drD("ItemCurrencyRate") = item.ItemCurrencyRate
                    drD("ItemLocalGrossTotal") = item.ItemLocalGrossTotal
                    drD("ItemLocalDiscountAmount") = item.ItemLocalDiscountAmount
                    drD("ItemLocalTotalPrice") = item.ItemLocalTotalPrice
                    drD("ItemRemark1") = If(item.ItemRemark1 Is Nothing, DBNull.Value, CType(item.ItemRemark1, Object))
                    drD("ItemRemark2") = If(item.ItemRemark2 Is Nothing, DBNull.Value, CType(item.ItemRemark2, Object))
                    drD("MatchIsActive") = item.MatchIsActive
                    drD("MatchType") = If(item.MatchType Is Nothing, DBNull.Value, CType(item.MatchType, Object))
                    drD("MatchDocumentNo") = If(item.MatchDocumentNo Is Nothing, DBNull.Value, CType(item.MatchDocumentNo, Object))
                    drD("MatchItemNo") = item.MatchItemNo
                    drD("CreateBy") = If(item.CreateBy Is Nothing, DBNull.Value, CType(item.CreateBy, Object))
                    ' DoCalculate always sets CreateDate and EditDate, so for imported lines these
                    ' are never written as NULL.
                    drD("CreateDate") = If(Not item.CreateDate.HasValue, DBNull.Value, CType(item.CreateDate.Value, Object))
                    drD("EditBy") = If(item.EditBy Is Nothing, DBNull.Value, CType(item.EditBy, Object))
                    drD("EditDate") = If(Not item.EditDate.HasValue, DBNull.Value, CType(item.EditDate.Value, Object))
                    drD("Stamp") = item.Stamp
                    drD("AcTaxID") = If(item.AcTaxID Is Nothing, DBNull.Value, CType(item.AcTaxID, Object))
                    drD("ItemIsGSTInclusive") = item.ItemIsGSTInclusive
                    drD("ItemIsCapitalGoods") = item.ItemIsCapitalGoods
                    drD("ItemGSTPercent") = item.ItemGSTPercent
                    drD("ItemUnitPriceInput") = item.ItemUnitPriceInput
                    drD("ItemUnitPriceWithGST") = item.ItemUnitPriceWithGST
                    drD("ItemUnitPriceWithoutGST") = item.ItemUnitPriceWithoutGST
                    drD("ItemGrossTotalWithGST") = item.ItemGrossTotalWithGST
                    drD("ItemGrossTotalWithoutGST") = item.ItemGrossTotalWithoutGST
                    drD("ItemDiscountAmountWithGST") = item.ItemDiscountAmountWithGST
                    drD("ItemDiscountAmountWithoutGST") = item.ItemDiscountAmountWithoutGST
                    drD("ItemTotalPriceWithGST") = item.ItemTotalPriceWithGST
                    drD("ItemTotalPriceWithoutGST") = item.ItemTotalPriceWithoutGST
                    drD("ItemGSTAmount") = item.ItemGSTAmount
                    drD("ItemLocalGSTAmount") = item.ItemLocalGSTAmount
                    drD("ItemLocalGrossTotalWithGST") = item.ItemLocalGrossTotalWithGST
                    drD("ItemLocalGrossTotalWithoutGST") = item.ItemLocalGrossTotalWithoutGST
                    drD("ItemLocalDiscountAmountWithGST") = item.ItemLocalDiscountAmountWithGST
                    drD("ItemLocalDiscountAmountWithoutGST") = item.ItemLocalDiscountAmountWithoutGST
                    drD("ItemLocalTotalPriceWithGST") = item.ItemLocalTotalPriceWithGST
                    drD("ItemLocalTotalPriceWithoutGST") = item.ItemLocalTotalPriceWithoutGST
                    drD("AccountNoItem") = item.AccountNoItem
                    drD("AccountNoGST") = item.AccountNoGST
                    drD("AcAccountDepartmentID") = item.AcAccountDepartmentID
                    drD("AcAccountJobID") = item.AcAccountJobID
                    drD("AcTariffID") = If(item.AcTariffID Is Nothing, DBNull.Value, CType(item.AcTariffID, Object))
                    drD("StockBarcode") = If(item.StockBarcode Is Nothing, DBNull.Value, CType(item.StockBarcode, Object))
                    drD("ItemRemark3") = If(item.ItemRemark3 Is Nothing, DBNull.Value, CType(item.ItemRemark3, Object))
                    drD("AcEInvoiceItemClassificationID") = If(item.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, CType(item.AcEInvoiceItemClassificationID, Object))
                    ' Written without a Nothing check. DoCalculate always sets it from
                    ' ItemRemark1, which comes from the cell's ToString.
                    drD("EInvoiceItemDescription") = item.EInvoiceItemDescription
                    drD("EInvoiceItemUnitPrice") = item.EInvoiceItemUnitPrice
                    drD("AcEInvoiceItemTaxTypeID") = item.AcEInvoiceItemTaxTypeID
                    drD("EInvoiceItemTaxRate") = item.EInvoiceItemTaxRate
                    drD("EInvoiceItemTaxAmount") = item.EInvoiceItemTaxAmount
                    drD("EInvoiceItemTaxExemptionDetails") = If(item.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, CType(item.EInvoiceItemTaxExemptionDetails, Object))
                    drD("EInvoiceItemAmountExemptedFromTax") = item.EInvoiceItemAmountExemptedFromTax
                    drD("EInvoiceItemSubTotal") = item.EInvoiceItemSubTotal
                    drD("EInvoiceItemTotalExcludingTax") = item.EInvoiceItemTotalExcludingTax
                    drD("EInvoiceItemQuantity") = item.EInvoiceItemQuantity
                    drD("EInvoiceItemMeasurement") = If(item.EInvoiceItemMeasurement Is Nothing, DBNull.Value, CType(item.EInvoiceItemMeasurement, Object))
                    drD("EInvoiceItemDiscountRate") = item.EInvoiceItemDiscountRate
                    drD("EInvoiceItemDiscountAmount") = item.EInvoiceItemDiscountAmount
                    drD("EInvoiceItemFeeChargeRate") = item.EInvoiceItemFeeChargeRate
                    drD("EInvoiceItemFeeChargeAmount") = item.EInvoiceItemFeeChargeAmount
                    drD("EInvoiceItemProductTariffCode") = If(item.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, CType(item.EInvoiceItemProductTariffCode, Object))
                    drD("AcEInvoiceItemOriginCountryID") = If(item.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, CType(item.AcEInvoiceItemOriginCountryID, Object))
                    ' The line rows are only staged here. daD.Update inserts them inside the
                    ' transaction below.
                    tableD.Rows.Add(drD)
                Next

                ' Update data to database, header and lines in one transaction
                conn.Open()
                ' Disposing an uncommitted transaction rolls it back, so if either Update throws,
                ' neither the header nor any line is left in the database, and the message is
                ' returned to the caller.
                Using trans As SqlClient.SqlTransaction = conn.BeginTransaction()
                    ' The INSERT commands generated by each builder take their transaction from
                    ' the adapter's SelectCommand, so setting it here is what places both inserts
                    ' inside this transaction on the open connection.
                    daM.SelectCommand.Transaction = trans
                    daD.SelectCommand.Transaction = trans
                    ' The header row is inserted before the line rows, and both run inside the
                    ' same transaction.
                    daM.Update(tableM)
                    daD.Update(tableD)
                    ' After the commit the header and its lines are visible together, which
                    ' DoPostingTransaction depends on.
                    trans.Commit()
                End Using

            End Using

            ' Reached only after a successful commit.
            isSuccess = True
        Catch ex As Exception
            ' The caller throws this message, which ends the run.
            paramError = ex.Message
            isSuccess = False
        End Try

        Return isSuccess
    End Function

    ''' <summary>
    ''' Runs the posting procedure for one saved note. Returns False with the exception message on
    ''' failure.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusCreditNoteM As AcCusCreditNoteM, ByRef paramError As String) As Boolean
        ' Set to True only after the procedure has run without an exception.
        Dim isSuccess As Boolean = False

        Try

            ' A new connection is used for posting. The save transaction has already committed, so
            ' the procedure can see the header and its lines.
            Using conn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                conn.Open()

                ' The procedure receives only the note ID. It must therefore run after
                ' DoSaveToDatabase has inserted the header and its lines.
                Dim cmd As New SqlClient.SqlCommand("EXEC pfPostCusCreditNoteEInvoice @AcCusCreditNoteMID", conn)
                ' The command is plain text that calls the procedure with one named parameter.
                cmd.CommandType = CommandType.Text
                ' Posting may take up to 600 seconds, or ten minutes, before the command times
                ' out.
                cmd.CommandTimeout = 600
                ' The only input is the note ID, so the procedure reads everything else from the
                ' rows saved just before.
                cmd.Parameters.AddWithValue("AcCusCreditNoteMID", paramMyAcCusCreditNoteM.AcCusCreditNoteMID)
                ' The affected row count is ignored. Any error raised while the procedure runs
                ' surfaces as an exception and is returned in paramError.
                cmd.ExecuteNonQuery()

                conn.Close()

            End Using

            ' True means the procedure finished without an error. It does not report what the
            ' procedure changed.
            isSuccess = True
        Catch ex As Exception
            paramError = ex.Message
            isSuccess = False
        End Try

        Return isSuccess
    End Function

    ''' <summary>
    ''' Columns every sheet must contain. IsValidExcelColumns reports each one that is missing.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' The names are later compared with the sheet headers through IndexOf, so they must match
        ' those headers apart from letter case, including punctuation such as DO.NO and
        ' ItemTotalPrice(MYR).
        With FExpectedColumnList
            ' The note ID column is required because DoSyncData groups the rows of every file by
            ' it.
            .Add("AcCusCreditNoteMID")
            .Add("DocumentDate")
            .Add("ItemRemark1")
            .Add("ItemUnitPrice")
            .Add("ItemQuantity")
            .Add("ItemGrossTotal")
            .Add("ItemDiscountAmount")
            .Add("TaxType")
            .Add("ItemTaxAmount")
            .Add("ItemTotalPrice")
            .Add("MatchDocumentNo")
            .Add("AcEInvoiceItemClassificationID")
            .Add("AcEInvoiceItemTaxTypeID")
            ' The buyer e-invoice columns must exist in the sheet even though their cells may be
            ' blank. Their values replace the CASH customer's details when the note is saved.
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
            ' These header columns are repeated on every line. DoSyncData groups by Currency and
            ' Terms, and DoCalculate converts ExchangeRate and ItemTotalPrice(MYR) to Decimal.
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
    ''' Checks only the first table of the imported data set. IndexOf falls back to a
    ''' case-insensitive match when no exact match exists. Any exception, such as a data set with no
    ''' tables, returns False.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet,
       ByRef paramColumnsNotFound As List(Of String)) As Boolean
        ' Starts False, so an exception before the final check returns False.
        Dim Result As Boolean = False

        Try

            ' Counts the missing columns. The result is True only when the count is 0.
            Dim intColumnNotFoundCount As Integer = 0

            ' Every expected name is checked, so one call reports all missing columns at once
            ' rather than stopping at the first.
            For Each strColumnName As String In FExpectedColumnList
                ' IndexOf returns -1 for a name not found.
                If dsExcelImported.Tables(0).Columns.IndexOf(strColumnName) < 0 Then
                    intColumnNotFoundCount += 1
                    ' DoSyncData prints this list, one name per line, under the Invalid File
                    ' Format message.
                    paramColumnsNotFound.Add(strColumnName)
                End If
            Next

            ' For example, a sheet lacking only Terms and SalesOrder gives a count of 2, a result
            ' of False and those two names in the list.
            If intColumnNotFoundCount = 0 Then
                Result = True
            Else
                Result = False
            End If

        Catch ex As Exception
            ' On an exception the names found missing so far stay in paramColumnsNotFound, so the
            ' caller may print a partial list or an empty one.
            Result = False
        End Try

        ' False sends the file to the Error folder and makes the run end as Failed.
        Return Result

    End Function

End Class
