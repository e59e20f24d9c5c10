Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports ValbeRo.EldeNix.DynaMod.Models

''' <summary>
''' Imports customer debit notes from spreadsheet files. Each file in ImportPath matching
''' FileFormatFileName is read, its columns are checked, and it is split into documents by
''' AcCusDebitNoteMID. Every document not already in the database is validated line by line, then
''' saved and posted. The file is then moved to the Error or Processed subfolder.
''' </summary>
Public Class SmartIntegrationTaskRun_MELDARIA_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' This connection is not opened here. The SqlDataAdapter fills that use it open and close it
    ''' themselves, and AcCustomer and SmartCompanySystemSetting receive it too.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' FExpectedColumnList is cleared and refilled by DoInit_ExpectedColumnList at the start of
    ''' every run, and only IsValidExcelColumns reads it. Any name added to it is required of every
    ''' file: a file without that column is sent to the Error folder before any row is read. The
    ''' list order is also the order in which missing names appear in the UI log and in
    ''' SyncErrorLog.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' isHasError and ErrorMsg carry a line-validation failure out of DoCalculate. DoCalculate
    ''' leaves by Exit Function without filling its outputs, so the caller reads these two, logs the
    ''' message and resets them before the next document.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' DoCalculate stops at the first check that fails. ErrorMsg therefore holds one message per
    ''' failed document, the one for its first failing line, even when later lines would also fail.
    ''' An empty string means no failure is waiting to be reported.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Set when any document in the current file fails validation. It sends the file to the Error
    ''' folder and is cleared after each file is moved.
    ''' </summary>
    Private isMoveToError As Boolean = False

    ''' <summary>
    ''' The trigger method is passed to the base class unchanged. This class adds nothing here; the
    ''' import itself lives in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' The task enum value is the only state the constructor sets. The import folder, file pattern,
    ''' company and connection string used later all come from inherited members that DoSyncData
    ''' reads.
    ''' </summary>
    Public Sub New()
        AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.MELDARIA_IMPORT_CUS_DEBIT_NOTE
    End Sub

    ''' <summary>
    ''' Runs once per trigger over every matching file in the import folder. The validation flags
    ''' are reset first, so a failure left over from an earlier run cannot send this run's first
    ''' file to the Error folder.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        Dim startDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim syncStartCount As Integer = 0, syncEndCount As Integer = 0, updatedCount As Integer = 0
        Dim strSyncError As String = String.Empty

        ' The expected list has to be filled before IsValidExcelColumns checks the first file. It
        ' is rebuilt once per run, and that one list then serves every file in the run.
        DoInit_ExpectedColumnList()

        ' Each run replaces the field with a new connection object built from the current
        ' connection string. The company setting, the CASH customer lookups and the AcTax queries
        ' in DoCalculate all use this one object. Saving and posting open separate connections of
        ' their own.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        ' The company setting is read once here and shared by every document of every file in the
        ' run. Location, account numbers, supplier e-invoice details and the e-invoice start-date
        ' test are therefore the same source for all of them.
        Dim tempCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)
        ' One API client serves the whole run. In this class only its EInvoiceVersion is read, by
        ' DoCalculate, which copies it to every header.
        Dim eInvoice_ApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            Dim smartIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim intCount As Integer = 0

            ' strLoopIntegrationTaskID holds the ImportPath folder. The Error and Processed
            ' folders are built beneath it, and it is the only folder searched for input.
            Dim strLoopIntegrationTaskID As String = ImportPath
            ' FileFormatFileName is the GetFiles search pattern, so it can hold the * and ?
            ' wildcards. For example, *.xlsx takes every .xlsx file directly inside the import
            ' folder and nothing from its subfolders.
            Dim strFileFormatFileName As String = FileFormatFileName

            ' The two paths are only combined here. Each folder is created on demand, just before
            ' the first file is moved into it.
            Dim strErrorFolder As String = IO.Path.Combine(strLoopIntegrationTaskID, "Error")
            Dim strProcessedFolder As String = IO.Path.Combine(strLoopIntegrationTaskID, "Processed")
            ' Only the top directory is searched, so files already moved into the Error or
            ' Processed subfolders are not picked up again. The files are sorted so they are
            ' processed in name order.
            Dim strAllFilesArray As String() = IO.Directory.GetFiles(strLoopIntegrationTaskID, strFileFormatFileName,
                                                    IO.SearchOption.TopDirectoryOnly)
            ' Array.Sort with no comparer orders the full paths using the current culture's
            ' default string comparison. All paths share one folder, so the order is effectively
            ' by file name: DN_01.xlsx is processed before DN_02.xlsx.
            Array.Sort(strAllFilesArray)

            ' The total is used only in the progress text and as the progress bar maximum.
            Dim intTotalFilesCount As Integer = strAllFilesArray.Length
            Dim intFilesCounter As Integer = 0
            ' HasErrorFile covers the whole run and is never cleared inside the loop. One failing
            ' file makes the final status Failed even if every later file succeeds.
            Dim HasErrorFile As Boolean = False

            Dim pBarMaximum As Integer = intTotalFilesCount
            ' The progress bar counts files, not documents, and moves one step as each file
            ' starts.
            pbarMaster.Properties.Maximum = pBarMaximum
            ' Position returns to zero at the start of each run. When no file matches, Maximum is
            ' 0 and the loop body never runs. The run then ends as Success with nothing moved.
            pbarMaster.Position = 0

            ' GetFiles returns full paths that include the import folder. File.Copy, File.Delete
            ' and the log messages all use the path as it is, and Path.GetFileName strips the
            ' folder only when building the destination path.
            For Each _strFileName In strAllFilesArray
                Dim strFileName As String = _strFileName

                ' This is reset per file but only the final block after the loop decides the
                ' status the run reports.
                SyncStatus = SyncStatusEnum.Success
                ' HasErrorInFile belongs to one file and is set only by the duplicate-key branch
                ' below. Its only effect is to keep the source file from being deleted after it is
                ' copied to Processed.
                Dim HasErrorInFile As Boolean = False

                intFilesCounter += 1
                intCount += 1

                ' The counters use n0 formatting, so under an English culture the 1200th file
                ' shows as 1,200. The same text goes to the label and then to the log through
                ' DoAddLog.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", strFileName, intFilesCounter.ToString("n0"), intTotalFilesCount.ToString("n0"))
                DoAddLog(lblProgress.Text)

                ' The bar advances before the file is read. It therefore shows the last file as
                ' done while that file is still being processed.
                pbarMaster.Position += 1
                ' DoEvents lets the form repaint the label and progress bar during this long loop
                ' on the UI thread. The same call recurs after each log step below.
                Application.DoEvents()

                ' strTempSyncError is created fresh for each file and filled only by the
                ' missing-column branch. The UI log for one rejected file never repeats the names
                ' listed for an earlier one.
                strSyncError = String.Empty
                Dim strTempSyncError As New Text.StringBuilder

                Dim xls As New SmartExcelLib
                ' A new SmartExcelLib is created for each file, and DatasetForProcessing is read
                ' straight after the import call. Everything below reads only Tables(0) of that
                ' data set; no other table is used anywhere in this class.
                xls.DoImportFile(strFileName, True)

                Dim dsExcelImported As DataSet
                dsExcelImported = xls.DatasetForProcessing


                ' checking for valid Excel Columns format
                Dim strNotFoundColumnList As New List(Of String)
                ' Every column listed in DoInit_ExpectedColumnList must be in the first sheet's
                ' table. Otherwise the file is logged with the missing names and moved to Error
                ' without reading any rows.
                Dim isValidColumns As Boolean = IsValidExcelColumns(dsExcelImported, strNotFoundColumnList)
                ' The column check collects every missing name before returning, not just the
                ' first. One log entry therefore lists everything the file lacks, and the user can
                ' correct it in one pass.
                If isValidColumns = False Then
                    strTempSyncError.AppendLine()
                    ' The heading text goes both to the per-file builder shown in the UI and to
                    ' SyncErrorLog. The leading blank line separates it from earlier entries in
                    ' both.
                    strTempSyncError.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", strFileName, vbNewLine))

                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", strFileName, vbNewLine))
                    ' Each missing column name is written on its own line under the heading, in
                    ' the order of the expected list, to both logs.
                    For Each strColumn In strNotFoundColumnList
                        strTempSyncError.AppendLine(String.Format("{0}", strColumn))

                        SyncErrorLog.AppendLine(String.Format("{0}", strColumn))
                    Next

                    ' Add log to UI
                    DoAddLog(strTempSyncError.ToString())

                    ' Auto Move to Error Folder
                    If IO.Directory.Exists(strErrorFolder) = False Then
                        ' CreateDirectory also creates any missing parent folder. The Exists test
                        ' only skips the call when the Error folder is already there.
                        IO.Directory.CreateDirectory(strErrorFolder)
                    End If
                    ' Copy with overwrite, then delete, so a file of the same name already in the
                    ' Error folder is replaced. If either step fails, only the error log records
                    ' it and the file may stay in the import folder.
                    Try
                        ' Copy to Error Folder
                        IO.File.Copy(strFileName, IO.Path.Combine(strErrorFolder, IO.Path.GetFileName(strFileName)), True)
                        ' Remove Original File
                        IO.File.Delete(strFileName)
                    Catch ex As Exception
                        ' If the copy or the delete fails, the file stays in the import folder.
                        ' The next run's top-level search finds it again and repeats the column
                        ' check.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", strErrorFolder, ex.Message))
                    End Try

                    ' The next file is taken. Nothing from this file has been written to the
                    ' database.
                    HasErrorFile = True
                    ' Continue For goes straight to the next file without touching isMoveToError.
                    ' The file has already been moved, so the move block at the end of the loop
                    ' body is never reached for it.
                    Continue For
                End If

                ' ------------------------------------------------------------
                ' 1) Use LINQ to extract distinct AcCusDebitNoteMID
                ' ------------------------------------------------------------
                Dim identifierList As List(Of String) =
                dsExcelImported.Tables(0).Rows _
                    .Cast(Of DataRow)() _
                    .Select(Function(row) row.Field(Of String)("AcCusDebitNoteMID")) _
                    .Distinct() _
                    .ToList()

                ' ------------------------------------------------------------
                ' 2) Loop through each document
                ' ------------------------------------------------------------
                Dim currentIndex As Integer = 0
                ' identifierList holds each AcCusDebitNoteMID once, in the order it first appears
                ' in the sheet. Each one becomes at most one document.
                Dim totalCount As Integer = identifierList.Count


                ' Distinct compares the raw cell strings exactly, so case and trailing spaces
                ' matter: DN001, dn001 and "DN001 " are three documents. Field(Of String) needs
                ' the column to hold strings or DBNull. Blank cells come back as Nothing and
                ' together form one entry.
                For Each OneAcDebitNoteMID As String In identifierList
                    ' currentIndex counts from 1, so a sheet with three distinct numbers shows its
                    ' first document as 1/3.
                    currentIndex += 1
                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]",
                                                  OneAcDebitNoteMID,
                                                  currentIndex.ToString("n0"),
                                                  totalCount.ToString("n0"))

                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    ' A document number already in the database is skipped without comparing its
                    ' contents. Re-importing the same file adds only the documents that were not
                    ' saved before.
                    If SmartIntegrationLib.IsExists_AcCusDebitNoteMID(OneAcDebitNoteMID, myDBConnection) = False Then
                        ' Only a number that IsExists_AcCusDebitNoteMID reports as absent reaches
                        ' this branch. The duplicate check, the line checks, the save and the
                        ' posting below therefore run only for new documents.
                        DoAddLog(String.Format("Creating New Document: {0}", OneAcDebitNoteMID))
                        Application.DoEvents()

                        ' get all details line of that AcCusDebitNoteMID from Excel
                        Dim dv As DataView = New DataView(dsExcelImported.Tables(0))
                        ' This filter selects every Excel row of the current document. It is
                        ' reused for the line table at the ExcelDV step.
                        Dim sm2 As New SymeTra("[AcCusDebitNoteMID] = @DocumentNumber#s")
                        ' The name DocumentNumber matches the @DocumentNumber placeholder in the
                        ' filter template above. The value is the document number exactly as it
                        ' reads in the sheet.
                        sm2.SetParameter("DocumentNumber", OneAcDebitNoteMID, True)

                        ' The generated filter text becomes dv's RowFilter. The view then exposes
                        ' only this document's rows, while the underlying table still holds the
                        ' whole sheet for the next document.
                        dv.RowFilter = sm2.GenerateScript(False)

                        ' Every name in DetailDTColumns is also in the expected column list.
                        ' ToTable therefore cannot fail on a missing column once the file has
                        ' passed the column check. A name added here must also be added there, or
                        ' a file without it would pass the check and then throw at this step.
                        Dim DetailDTColumns() As String = {"AcCusDebitNoteMID", "DocumentDate",
                                                           "TaxType", "MatchDocumentNo",
                                                           "AcEInvoiceItemClassificationID",
                                                           "AcEInvoiceItemTaxTypeID",
                                                           "EInvoiceRegName_Buyer", "EInvoiceRegTIN_Buyer",
                                                           "EInvoiceRegNumber_Buyer", "EInvoiceBuyerRegType",
                                                           "EInvoiceRegSSTNumber_Buyer", "EInvoiceRegEmail_Buyer",
                                                           "EInvoiceAddressLine0_Buyer", "EInvoiceAddressLine1_Buyer",
                                                           "EInvoiceAddressLine2_Buyer", "EInvoiceAddressPostalZone_Buyer",
                                                           "EInvoiceAddressCityName_Buyer", "AcEInvoiceAddressStateID_Buyer",
                                                           "AcEInvoiceAddressCountryID_Buyer", "EInvoiceRegContactNumber_Buyer"}
                        ' ToTable with False keeps every row. Duplicate header values are
                        ' collapsed by the grouping below, not here.
                        Dim DTDistinctFromSource As DataTable = dv.ToTable(False, DetailDTColumns)
                        ' The grouping key is an anonymous type whose Key members are compared
                        ' with Object.Equals on the cell values. A DocumentDate held as text is
                        ' compared as text: one document whose lines write the same day with and
                        ' without a leading zero forms two groups and is skipped as a duplicate.
                        Dim Headergroups = DTDistinctFromSource.AsEnumerable() _
                                            .GroupBy(Function(row) New With {
                                                Key .AcCusDebitNoteMID = row("AcCusDebitNoteMID"),
                                                Key .DocumentDate = row("DocumentDate"),
                                                Key .MatchDocumentNo = row("MatchDocumentNo")
                                            })
                        ' This keeps the first Excel row of each group. Rows are grouped by
                        ' AcCusDebitNoteMID, DocumentDate and MatchDocumentNo. All buyer
                        ' e-invoice columns saved for the document come from that first row, so
                        ' differing buyer values on later lines of the same document are dropped.
                        DTDistinctFromSource = (From grp In Headergroups Select grp.First()).CopyToDataTable()

                        ' One AcCusDebitNoteMID whose lines carry different dates or
                        ' MatchDocumentNo values counts as a duplicate, and the whole document is
                        ' skipped, not saved. TaxType is a line field and not part of the key.
                        If DTDistinctFromSource.Rows.Count > 1 Then
                            ' These separator lines frame the skip message in the UI log only.
                            ' Nothing is added to SyncErrorLog for a duplicate, so only the UI log
                            ' names the duplicated number.
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            DoAddLog(String.Format("Record skipped due to Duplicate AcCusDebitNoteMID within the Excel: {0}", OneAcDebitNoteMID))
                            DoAddLog("----------------------------------------------------------------------------------------------------" + vbNewLine)
                            Application.DoEvents()
                            ' HasErrorFile marks the run Failed at the end. HasErrorInFile keeps
                            ' this source file in the import folder after it is copied to
                            ' Processed.
                            HasErrorFile = True
                            HasErrorInFile = True
                            ' Because the source file stays in the import folder, the next run
                            ' reads it again. The documents saved this time are then skipped as
                            ' existing, and this number is skipped again as a duplicate until the
                            ' sheet is corrected.
                            Continue For
                        End If

                        ' After the duplicate check this table holds exactly one row, so this loop
                        ' body runs once per document.
                        For Each dr As DataRow In DTDistinctFromSource.Rows
                            ' Get the necessary header information from Excel
                            Dim ExcelDocumentDate As String = dr("DocumentDate").ToString()
                            ' Customer, salesman and term are fixed to CASH, NA and CASH for every
                            ' imported debit note. These lines only log them. DoCalculate sets the
                            ' same values.
                            Dim ExcelDocumentCustomerID As String = "CASH"
                            Dim ExcelDocumentSalesmanID As String = "NA"
                            Dim ExcelDocumentTermID As String = "CASH"
                            ' The reference and the remark are always empty here. DoCalculate
                            ' stores the same empty values in RefDocumentNo and DocumentRemark.
                            Dim ExcelDocumentRefer As String = String.Empty
                            Dim ExcelDocumentRemark1 As String = String.Empty
                            ' The raw MatchDocumentNo is logged, so a blank cell shows as blank
                            ' here even though DoCalculate saves it as NA.
                            Dim ExcelDocumentMatchDocumentNo As String = dr("MatchDocumentNo").ToString()

                            ' The date is logged as raw cell text, before DoCalculate parses it. A
                            ' date in the wrong format therefore appears in the log just before
                            ' this document's failure message.
                            DoAddLog(String.Format("Document Date: {0}", ExcelDocumentDate))
                            DoAddLog(String.Format("Customer ID : {0}", ExcelDocumentCustomerID))
                            DoAddLog(String.Format("Salesman ID : {0}", ExcelDocumentSalesmanID))
                            DoAddLog(String.Format("AcTerm ID : {0}", ExcelDocumentTermID))
                            DoAddLog(String.Format("Document Reference : {0}", ExcelDocumentRefer))
                            DoAddLog(String.Format("Document Remark : {0}", ExcelDocumentRemark1))
                            DoAddLog(String.Format("Match Document No : {0}", ExcelDocumentMatchDocumentNo))
                            Application.DoEvents()

                            ' Prepare Master
                            Dim ExcelMasterColumns1() As String = {"ItemRemark1", "ItemQuantity", "ItemUnitPrice",
                                                                "ItemDiscountAmount", "TaxType", "ItemTaxAmount",
                                                                "AcEInvoiceItemClassificationID", "MatchDocumentNo",
                                                                "AcEInvoiceItemTaxTypeID", "ItemGrossTotal", "ItemTotalPrice"}

                            ' get all details line of that AcCusDebitNoteMID from Excel
                            Dim ExcelDV As DataView = New DataView(dsExcelImported.Tables(0))
                            ' ExcelDV is a second, separate view of the same sheet table with the
                            ' same filter text, so it selects exactly the rows dv selected. The
                            ' ToTable call that follows keeps the line columns of
                            ' ExcelMasterColumns1 rather than the header columns.
                            ExcelDV.RowFilter = sm2.GenerateScript(False)

                            ' ToTable with False does not remove duplicates. Despite the variable
                            ' name, every Excel row of the document becomes one detail line, in
                            ' sheet order.
                            Dim ExcelDV_dtDetail_Distinct As DataTable = ExcelDV.ToTable(False, ExcelMasterColumns1)

                            ' log the item
                            Dim intItemNo As Integer = 0
                            ' This loop only logs the lines. A non-numeric quantity, price,
                            ' discount or tax amount makes Convert.ToDecimal throw here; the
                            ' message is logged and DoCalculate fails the document on the same
                            ' value below.
                            Try
                            For Each dr2 As DataRow In ExcelDV_dtDetail_Distinct.Rows
                                ' intItemNo counts from 1 in sheet order and only numbers the log
                                ' lines. DoCalculate keeps its own counter for the saved ItemNo,
                                ' in the same order.
                                intItemNo += 1

                                ' Imported lines carry no stock item or unit of measure, so both
                                ' are logged blank. DoCalculate stores the same empty values in
                                ' AcStockID and AcStockUOMID.
                                Dim tempAcStockID As String = String.Empty
                                Dim tempAcStockUOMID As String = String.Empty

                                ' DBNull.ToString returns an empty string, so a blank remark cell
                                ' gives an empty string here and never Nothing.
                                Dim tempRemark1 As String = dr2("ItemRemark1").ToString()
                                Dim TempExcelCalculatedQty As Decimal = 0
                                Dim TempExcelCalculatedUnitPrice As Decimal = 0
                                Dim TempExcelCalculatedItemDiscountAmount As Decimal = 0
                                Dim tempExcelDocDetailItemTaxTypeID As String = dr2("TaxType").ToString()
                                Dim tempExcelDocDetailItemTaxAmount As Decimal = 0
                                Dim tempAcEInvoiceItemClassificationID As String = dr2("AcEInvoiceItemClassificationID").ToString()


                                ' A blank cell reads as DBNull, whose ToString is empty, so the
                                ' amount stays 0. A cell holding only spaces is not empty. It
                                ' reaches Convert.ToDecimal, throws FormatException, and the Catch
                                ' below ends the logging for this document.
                                If Not String.IsNullOrEmpty(dr2("ItemTaxAmount").ToString()) Then
                                    tempExcelDocDetailItemTaxAmount = Convert.ToDecimal(dr2("ItemTaxAmount"))
                                End If

                                ' Convert.ToDecimal parses text with the current culture: under an
                                ' English culture 1,234.50 reads as 1234.5. A numeric cell is
                                ' converted directly. DoCalculate converts the same cells the same
                                ' way, so logged and saved values agree.
                                If Not String.IsNullOrEmpty(dr2("ItemQuantity").ToString()) Then
                                    TempExcelCalculatedQty = Convert.ToDecimal(dr2("ItemQuantity"))
                                End If
                                If Not String.IsNullOrEmpty(dr2("ItemUnitPrice").ToString()) Then
                                    TempExcelCalculatedUnitPrice = Convert.ToDecimal(dr2("ItemUnitPrice"))
                                End If
                                If Not String.IsNullOrEmpty(dr2("ItemDiscountAmount").ToString()) Then
                                    TempExcelCalculatedItemDiscountAmount = Convert.ToDecimal(dr2("ItemDiscountAmount"))
                                End If


                                DoAddLog(String.Format("   Item No: {0}", intItemNo.ToString))
                                DoAddLog(String.Format("   Stock ID: {0}", tempAcStockID))
                                DoAddLog(String.Format("   UOM ID: {0}", tempAcStockUOMID))
                                DoAddLog(String.Format("   Item Remark 1 : {0}", tempRemark1))
                                ' The log shows quantity with no decimals, so 2.5 appears as a
                                ' whole number. The value saved keeps its decimals.
                                DoAddLog(String.Format("   Quantity : {0}", TempExcelCalculatedQty.ToString("N0")))
                                ' N2 shows two decimals with group separators, so 1234.5 appears
                                ' as 1,234.50. The formatting affects only the log; the saved
                                ' value keeps its full precision.
                                DoAddLog(String.Format("   Unit Price : {0}", TempExcelCalculatedUnitPrice.ToString("N2")))
                                DoAddLog(String.Format("   Discount : {0}", TempExcelCalculatedItemDiscountAmount.ToString("N2")))
                                ' The tax line shows the TaxType code as read from the sheet.
                                ' DoCalculate trims it before storing it as AcTaxID.
                                DoAddLog(String.Format("   Tax : {0}", tempExcelDocDetailItemTaxTypeID))
                                DoAddLog(String.Format("   TaxAmt : {0}", tempExcelDocDetailItemTaxAmount.ToString("N2")))
                                DoAddLog(String.Format("   Classification : {0}", tempAcEInvoiceItemClassificationID))
                                Application.DoEvents()
                            Next
                            Catch exLog As Exception
                                ' The message goes only to the UI log, not to SyncErrorLog. The
                                ' For Each stops at the failing line, so later lines of this
                                ' document are not logged. DoCalculate still runs and reports the
                                ' same bad value through ErrorMsg.
                                DoAddLog(exLog.Message)
                                Application.DoEvents()
                            End Try

                            ' A fresh header and line list are created for every document. Nothing
                            ' built for the previous document can be saved with this one.
                            Dim myAcCusDebitNoteM As AcCusDebitNoteM = New AcCusDebitNoteM
                            Dim myAcCusDebitNoteD As List(Of AcCusDebitNoteD) = New List(Of AcCusDebitNoteD)
                            'Recalculate Header (Total Amount and Others)
                            Dim Calculate_Result As Boolean = False
                            ' Calculate_Error is set only in DoCalculate's Catch. A failed line
                            ' check leaves it empty and reports through ErrorMsg instead.
                            Dim Calculate_Error As String = String.Empty
                            ' On success the header and line list are returned through the ByRef
                            ' arguments. On a validation failure they stay as the empty objects
                            ' created just above.
                            Calculate_Result = DoCalculate(DTDistinctFromSource, ExcelDV_dtDetail_Distinct, myAcCusDebitNoteM, myAcCusDebitNoteD, tempCompanySetting, eInvoice_ApiClient, Calculate_Error)

                            'Key Fix Rule in AcDebitNote
                            'AcTermID = 'CASH'
                            'AcSalesmanID = 'NA'
                            'AcCusInvoiceMID = MatchDocumentNo

                            If isHasError Then
                                DoAddLog("----------------------------------------------------------------------------------------------------")
                                ' ErrorMsg holds either a fixed check message, such as the gross
                                ' total one, or the framework message of a conversion error caught
                                ' in DoCalculate.
                                DoAddLog(ErrorMsg)
                                ' The SyncErrorLog entry puts the document number before the
                                ' message, for example "DN001: The value of Item Gross Total is
                                ' incorrect. Import failed."
                                SyncErrorLog.AppendLine(String.Format("{0}: {1}", OneAcDebitNoteMID, ErrorMsg))
                                ' HasErrorFile makes the whole run end as Failed. Separately,
                                ' isMoveToError sends this file to the Error folder.
                                HasErrorFile = True
                                DoAddLog("----------------------------------------------------------------------------------------------------" + vbNewLine)
                                ' The flags are cleared here so the next document starts without
                                ' the previous failure. isMoveToError stays set for the file.
                                isHasError = False
                                ErrorMsg = ""
                                isMoveToError = True
                                ' This leaves only the one-row header loop. The outer loop goes on
                                ' with the next AcCusDebitNoteMID in the same file. Documents from
                                ' this file that were already saved and posted stay in the
                                ' database, and the file still goes to the Error folder at the
                                ' end.
                                Exit For
                            End If

                            ' This test is reached only when isHasError was false. A False result
                            ' here can therefore only come from DoCalculate's Catch, with the
                            ' exception message in Calculate_Error.
                            If Not Calculate_Result Then
                                ' Any other exception caught inside DoCalculate ends up here,
                                ' for example a failed AcTax query. The throw reaches the outer
                                ' Catch, which stops the whole run: this file is not moved and
                                ' later files are not read. A DocumentDate not in dd/MM/yyyy or a
                                ' non-numeric amount took the isHasError path above.
                                Throw New Exception(Calculate_Error)
                            End If

                            lblProgress.Text = String.Format("Saving document: {0}...", OneAcDebitNoteMID)
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()
                            ' Error_DoSaveToDB stays empty unless the save fails, in which case it
                            ' receives the exception message from DoSaveToDatabase.
                            Dim Error_DoSaveToDB As String = String.Empty
                            ' The save runs only after the document passed every line check. A
                            ' failed save throws, which stops the run before posting.
                            If Not DoSaveToDatabase(myAcCusDebitNoteM, myAcCusDebitNoteD, Error_DoSaveToDB, DTDistinctFromSource) Then
                                ' The thrown message is the database exception text. The outer
                                ' Catch records it in SyncErrorLog without the document number,
                                ' while the progress line just above in the UI log names the
                                ' document being saved.
                                Throw New Exception(Error_DoSaveToDB)
                            End If

                            lblProgress.Text = String.Format("Posting document: {0}...", OneAcDebitNoteMID)
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()
                            Dim Error_DoPosting As String = String.Empty
                            ' Posting runs only after the master and detail rows were inserted.
                            ' Its failure also stops the run, and the saved rows stay in the
                            ' database.
                            If Not DoPostingTransaction(myAcCusDebitNoteM, Error_DoPosting) Then
                                ' The posting procedure receives only the AcCusDebitNoteMID. It
                                ' works from the master and detail rows just committed, not from
                                ' the in-memory objects built by DoCalculate.
                                Throw New Exception(Error_DoPosting)
                            End If

                        Next
                    Else
                        ' A number that already exists is neither an error nor a duplicate, and
                        ' HasErrorFile and isMoveToError stay unchanged. A file whose documents
                        ' all exist still moves to Processed, and the run can end as Success.
                        DoAddLog(String.Format("Record skipped due to Document already exists: {0}", OneAcDebitNoteMID))
                        Application.DoEvents()
                    End If
                Next

                ' The file goes to Error if any of its documents failed validation, even when
                ' others in the same file were saved. Otherwise it goes to Processed.
                If isMoveToError Then
                    ' Move the problematic file to the Error folder
                    If Not IO.Directory.Exists(strErrorFolder) Then
                        ' The Error folder is created only when a file is first sent there, as in
                        ' the missing-column branch.
                        IO.Directory.CreateDirectory(strErrorFolder)
                    End If
                    ' This move deletes the source whatever HasErrorInFile says. A file that also
                    ' held a duplicate number leaves the import folder once any of its documents
                    ' has failed a check.
                    Try
                        ' Copy the file to the Error folder
                        IO.File.Copy(strFileName, IO.Path.Combine(strErrorFolder, IO.Path.GetFileName(strFileName)), True)
                        ' Delete the original file after copying
                        IO.File.Delete(strFileName)
                    Catch ex As Exception
                        ' A failed move is written only to SyncErrorLog. HasErrorFile was already
                        ' set by the document failure, so the run still ends as Failed, and the
                        ' file stays in the import folder for the next run.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", strErrorFolder, ex.Message))
                    End Try
                    ' This is cleared per file so the next file's destination depends only on its
                    ' own documents.
                    isMoveToError = False
                Else
                    ' The Processed folder is created only when a file is first moved there.
                    If Not IO.Directory.Exists(strProcessedFolder) Then
                        IO.Directory.CreateDirectory(strProcessedFolder)
                    End If
                    Try
                        ' The copy overwrites a file of the same name in Processed. The original
                        ' is deleted only when no duplicate document was seen in this file;
                        ' otherwise the file stays in the import folder as well.
                        IO.File.Copy(strFileName, IO.Path.Combine(strProcessedFolder, IO.Path.GetFileName(strFileName)), True)

                        If HasErrorInFile = False Then
                            ' Delete the original file after copying
                            IO.File.Delete(strFileName)
                        End If
                    Catch ex As Exception
                        ' A failure to copy or delete is logged to the UI and to SyncErrorLog,
                        ' and fails the run.
                        DoAddLog(ex.Message)
                        ' The message names the Processed folder. The file may already have been
                        ' copied there if only the delete failed.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", strProcessedFolder, ex.Message))
                        ' SyncStatus is set again after the loop from HasErrorFile, so setting
                        ' HasErrorFile as well keeps this file's failure in the final status.
                        SyncStatus = SyncStatusEnum.Failed
                        HasErrorFile = True
                        Application.DoEvents()
                    End Try
                End If

            Next

            ' The status reports Failed when a file lacked required columns, a duplicate document
            ' was skipped, a document failed a line check (its file is moved to Error) or a file
            ' could not be moved to Processed.
            If HasErrorFile = False Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                ' The status written here replaces the Success set at the top of each file's
                ' iteration, so the result reflects every file in the run.
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                ' Failed is reported for any error flagged in the loop, even though files before
                ' and after the failing one may have been saved, posted and moved to Processed.
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If
        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            ' Only the bare exception message is appended. For a save or posting failure the entry
            ' carries no document number; the UI log's last "Saving" or "Posting" line shows which
            ' document it was.
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one AcCusDebitNoteM and its AcCusDebitNoteD lines from the single header row and the
    ''' document's Excel lines, checking each line's amounts and tax codes. It returns True on
    ''' success. For a failed check it sets isHasError and ErrorMsg and returns False without
    ''' filling the outputs. For any other exception it returns False with the message in
    ''' paramError.
    ''' </summary>
    Private Function DoCalculate(paramCusDebitNoteM As DataTable, paramCusDebitNoteD As DataTable, ByRef paramAcCusDebitNoteM As AcCusDebitNoteM, ByRef paramAcCusDebitNoteD As List(Of AcCusDebitNoteD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' bReturn stays False unless the loop over header rows completes. Every Exit Function
        ' inside the loop therefore returns False, with the outputs untouched.
        Dim bReturn As Boolean = False
        ' Both locals refer to the single per-run objects created in DoSyncData, so every document
        ' reads the same company setting and API client.
        Dim tempCompanySetting As SmartCompanySystemSetting = paramCompanySetting
        Dim tempEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

        Try
            ' All rows of one document share the same creator name and timestamp.
            Dim CreateByUser As String = "SMART"
            ' Now is read once, so the master and all its lines share exactly the same CreateDate
            ' and EditDate.
            Dim CreateDate As DateTime = Now

            ' The caller passes the header table only after the duplicate check has left a single
            ' row. The loop body therefore runs once, and the ByRef outputs are assigned once.
            For Each drM As DataRow In paramCusDebitNoteM.Rows
                ' Build AcCusDebitNoteM
                Dim tempAcCompanyID As String = AcCompanyID
                ' The document number is taken as text. It becomes both AcCusDebitNoteMID and
                ' EInvoiceDocumentNumber.
                Dim tempAcCusDebitNoteMID As String = drM("AcCusDebitNoteMID").ToString()

                ' The date must be day first with two-digit day and month and a four-digit year,
                ' for any PC culture. Anything else fails the document, and the caller sends the
                ' file to Error.
                Dim tempDocumentDate As DateTime = DateTime.ParseExact(drM("DocumentDate").ToString(), "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                ' The location comes from the company setting, not the sheet, so every imported
                ' note is saved under the same location.
                Dim tempAcLocationID As String = tempCompanySetting.AcLocationID
                ' CASH, NA and CASH are the same fixed values the caller logs. The CASH customer
                ' record loaded below also supplies the ship-to and the default buyer fields.
                Dim tempAcCustomerID As String = "CASH"
                Dim tempAcSalesmanID As String = "NA"
                Dim tempAcTermID As String = "CASH"
                Dim tempDocumentReference As String = String.Empty
                Dim tempDocumentRemark1 As String = String.Empty

                ' ToString turns a blank cell into an empty string, which the test below then
                ' replaces.
                Dim tempAcCusInvoiceMID As String = drM("MatchDocumentNo").ToString()
                ' An empty MatchDocumentNo is stored as "NA", so AcCusInvoiceMID is never empty.
                If String.IsNullOrEmpty(tempAcCusInvoiceMID) Then
                    ' A blank MatchDocumentNo is saved as AcCusInvoiceMID NA. A cell holding
                    ' INV001 is saved as INV001 unchanged, and no lookup of that invoice is made
                    ' here.
                    tempAcCusInvoiceMID = "NA"
                End If
                ' A new master and line list are built for each header row. They reach the caller
                ' only through the ByRef assignments after the line loop.
                Dim myCusDebitNoteM As New AcCusDebitNoteM
                Dim myCusDebitNoteDList As New List(Of AcCusDebitNoteD)

                ' The CASH customer supplies the ship-to fields and the first set of buyer
                ' e-invoice fields. DoSaveToDatabase later replaces most buyer fields with the
                ' Excel values.
                Dim tempCustomer As New AcCustomer(tempAcCustomerID, myConnection)

                myCusDebitNoteM.AcCusDebitNoteMID = tempAcCusDebitNoteMID

                myCusDebitNoteM.AcCustomerID = tempAcCustomerID
                myCusDebitNoteM.AcLocationID = tempAcLocationID
                myCusDebitNoteM.DocumentDate = tempDocumentDate

                myCusDebitNoteM.AcTermID = tempAcTermID
                myCusDebitNoteM.AcSalesmanID = tempAcSalesmanID
                ' These totals start at zero and are overwritten from the line sums after the
                ' detail loop.
                myCusDebitNoteM.DocumentItemGrossTotal = 0
                myCusDebitNoteM.DocumentItemDiscountTotal = 0
                myCusDebitNoteM.DocumentItemTotalPrice = 0

                ' Of these placeholders, DocumentDiscountType, DocumentDiscountAmount and
                ' DocumentCentBalance stay empty or 0 for every imported note. The net and final
                ' amounts are replaced by line sums after the detail loop.
                myCusDebitNoteM.DocumentDiscountType = String.Empty
                myCusDebitNoteM.DocumentDiscountAmount = 0
                myCusDebitNoteM.DocumentNetAmount = 0
                myCusDebitNoteM.DocumentCentBalance = 0
                myCusDebitNoteM.DocumentFinalAmount = 0


                ' The currency is always MYR at rate 1, so every Local amount below equals its
                ' document-currency amount.
                myCusDebitNoteM.AcCurrencyID = "MYR"
                ' With CurrencyRate 1, every Local value computed later equals its base value. A
                ' line total of 190.00 is also 190.00 local.
                myCusDebitNoteM.CurrencyRate = 1
                ' The local item total, net and final amounts are filled from the line sums after
                ' the detail loop. The local discount and cent balance stay 0.
                myCusDebitNoteM.DocumentLocalItemTotalPrice = 0
                myCusDebitNoteM.DocumentLocalDiscountAmount = 0
                myCusDebitNoteM.DocumentLocalNetAmount = 0
                myCusDebitNoteM.DocumentLocalCentBalance = 0
                myCusDebitNoteM.DocumentLocalFinalAmount = 0

                'AcDebitNote Setting
                myCusDebitNoteM.AcCusInvoiceMID = tempAcCusInvoiceMID
                ' DocumentReason is always empty for imported notes, because the expected column
                ' list has no column for it.
                myCusDebitNoteM.DocumentReason = String.Empty
                myCusDebitNoteM.RefDocumentNo = tempDocumentReference
                myCusDebitNoteM.DocumentRemark = tempDocumentRemark1

                myCusDebitNoteM.ExtraRemark1 = String.Empty
                myCusDebitNoteM.ExtraRemark2 = String.Empty
                myCusDebitNoteM.ExtraRemark3 = String.Empty
                myCusDebitNoteM.ExtraRemark4 = String.Empty

                myCusDebitNoteM.DocumentNote = String.Empty
                ' Every imported note is saved as not cancelled.
                myCusDebitNoteM.IsCancel = "N"
                myCusDebitNoteM.DocumentYourReference = String.Empty
                myCusDebitNoteM.ShipToRemark = String.Empty
                myCusDebitNoteM.ShipToShipVia = String.Empty
                ' The ship-to fields come from the CASH customer record. Every imported note
                ' carries the same ship-to details, whatever buyer the sheet names.
                myCusDebitNoteM.ShipToAddress1 = tempCustomer.ShipToAddress1
                myCusDebitNoteM.ShipToAddress2 = tempCustomer.ShipToAddress2
                myCusDebitNoteM.ShipToAddress3 = tempCustomer.ShipToAddress3
                myCusDebitNoteM.ShipToAddress4 = tempCustomer.ShipToAddress4
                myCusDebitNoteM.ShipToPhone1 = tempCustomer.ShipToPhone1
                myCusDebitNoteM.ShipToPhone2 = tempCustomer.ShipToPhone2
                myCusDebitNoteM.ShipToFax = tempCustomer.ShipToFax
                myCusDebitNoteM.ShipToContact1 = tempCustomer.ShipToContact1
                myCusDebitNoteM.ShipToContact2 = tempCustomer.ShipToContact2

                myCusDebitNoteM.ShipToAttention = tempCustomer.ShipToAttention

                ' Stamp starts at 0 for a newly built row. The creator and editor are the same
                ' fixed name, with the same timestamp.
                myCusDebitNoteM.CreateBy = CreateByUser
                myCusDebitNoteM.CreateDate = CreateDate
                myCusDebitNoteM.EditBy = CreateByUser
                myCusDebitNoteM.EditDate = CreateDate
                myCusDebitNoteM.Stamp = 0
                myCusDebitNoteM.AcCountryID = String.Empty
                myCusDebitNoteM.AcCompanyID = tempAcCompanyID
                ' IsEnableGST is N for every imported note. Tax is carried per line through
                ' AcTaxID and the GST amount fields.
                myCusDebitNoteM.IsEnableGST = "N"

                ' These GST-split header totals start at 0 and are replaced by line sums after the
                ' detail loop.
                myCusDebitNoteM.DocumentItemGrossTotalWithGST = 0
                myCusDebitNoteM.DocumentItemGrossTotalWithoutGST = 0
                myCusDebitNoteM.DocumentItemDiscountAmountWithGST = 0
                myCusDebitNoteM.DocumentItemDiscountAmountWithoutGST = 0
                myCusDebitNoteM.DocumentItemTotalPriceWithGST = 0
                myCusDebitNoteM.DocumentItemTotalPriceWithoutGST = 0
                myCusDebitNoteM.DocumentItemGSTAmount = 0
                myCusDebitNoteM.DocumentItemLocalGSTAmount = 0
                myCusDebitNoteM.DocumentLocalItemGrossTotal = 0
                myCusDebitNoteM.DocumentLocalItemGrossTotalWithGST = 0
                myCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = 0
                myCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST = 0
                myCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0

                ' The trade debtor, sales discount and sales tax account numbers, department and
                ' job all come from the company setting. No sheet value affects them.
                myCusDebitNoteM.AccountNoTrade = tempCompanySetting.AccountNoTradeDebtorControl
                myCusDebitNoteM.AcAccountDepartmentID = tempCompanySetting.AcAccountDepartmentID
                myCusDebitNoteM.AcAccountJobID = tempCompanySetting.AcAccountJobID
                myCusDebitNoteM.AccountNoDiscount = tempCompanySetting.AccountNoSalesDiscount
                myCusDebitNoteM.AccountNoTax = tempCompanySetting.AccountNoSalesTax
                ' IsRoundCent N goes with DocumentCentBalance 0: the final amount is the net
                ' amount with no cent adjustment.
                myCusDebitNoteM.IsRoundCent = "N"
                myCusDebitNoteM.ExportDeclarationNumber = String.Empty

                ' IsEnableSVT and IsEnableSLT are saved as N whatever tax codes the lines carry.
                ' The tax appears only on the lines and in the summed GST fields.
                myCusDebitNoteM.IsEnableSVT = "N"
                myCusDebitNoteM.IsEnableSLT = "N"
                myCusDebitNoteM.SSTExemptionCertNumber = String.Empty
                myCusDebitNoteM.AcShippingMethodID = String.Empty
                ' The flag follows the company's e-invoice start date compared with the document
                ' date, not the import date.
                If tempCompanySetting.IsEInvoiceMYSEffective(tempDocumentDate) = True Then
                    ' Y is set when the company setting reports e-invoicing as effective for this
                    ' document date, so a note dated before that start gets N even when imported
                    ' afterwards.
                    myCusDebitNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    myCusDebitNoteM.IsEnableEInvoiceMYS = "N"
                End If


                ' Every imported note starts with document flow Open and empty status fields.
                myCusDebitNoteM.AcEInvoiceDocumentFlowID = "Open"
                myCusDebitNoteM.AcEInvoiceDocumentStatusID = String.Empty

                myCusDebitNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty
                ' All of these e-invoice date fields start as Nothing. DoSaveToDatabase writes
                ' each one as DBNull.
                myCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing
                myCusDebitNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                myCusDebitNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                myCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                myCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                myCusDebitNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                myCusDebitNoteM.EInvoiceEligibleCancelDateTo = Nothing


                ' The note is not marked as consolidated, and it has no consolidated document
                ' number.
                myCusDebitNoteM.IsConsolidatedEInvoice = "N"
                myCusDebitNoteM.EInvoiceDocumentNumber_Consolidated = Nothing

                ' The supplier name comes from the company setting. The buyer name here is the
                ' CASH customer's, but the saved row takes the sheet value instead.
                myCusDebitNoteM.EInvoiceRegName_Supplier = tempCompanySetting.EInvoiceRegName
                myCusDebitNoteM.EInvoiceRegName_Buyer = tempCustomer.EInvoiceRegName

                ' All supplier registration fields come from the company setting and are saved
                ' unchanged.
                myCusDebitNoteM.EInvoiceRegTIN_Supplier = tempCompanySetting.EInvoiceRegTIN
                myCusDebitNoteM.EInvoiceRegNumber_Supplier = tempCompanySetting.EInvoiceRegNumber
                myCusDebitNoteM.EInvoiceSupplierIsMalaysian = tempCompanySetting.EInvoiceIsMalaysian
                myCusDebitNoteM.EInvoiceSupplierRegType = tempCompanySetting.EInvoiceRegType
                myCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC = tempCompanySetting.EInvoiceRegNumber_NRIC
                myCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT = tempCompanySetting.EInvoiceRegNumber_PASSPORT
                myCusDebitNoteM.EInvoiceSupplierRegNumber_BRN = tempCompanySetting.EInvoiceRegNumber_BRN
                myCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY = tempCompanySetting.EInvoiceRegNumber_ARMY

                ' An empty SST number is stored as "NA". The Tourism Tax number and the buyer SST
                ' number below follow the same rule.
                If String.IsNullOrEmpty(tempCompanySetting.EInvoiceRegSSTNumber) = False Then

                    ' For example, a company with no SST number is saved with
                    ' EInvoiceRegSSTNumber_Supplier NA.
                    myCusDebitNoteM.EInvoiceRegSSTNumber_Supplier = tempCompanySetting.EInvoiceRegSSTNumber
                Else
                    myCusDebitNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If String.IsNullOrEmpty(tempCompanySetting.EInvoiceRegTourismTaxRegNumber) = False Then
                    myCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = tempCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If


                myCusDebitNoteM.EInvoiceRegEmail_Supplier = tempCompanySetting.EInvoiceRegEmail
                myCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier = tempCompanySetting.AcEInvoiceSupplierMSICID
                myCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier = tempCompanySetting.EInvoiceRegBusinessActivityDescription

                ' In this object the buyer TIN, registration number and registration type hold the
                ' CASH customer's values. The object is not updated when DoSaveToDatabase writes
                ' the sheet values into the row.
                myCusDebitNoteM.EInvoiceRegTIN_Buyer = tempCustomer.EInvoiceRegTIN
                myCusDebitNoteM.EInvoiceRegNumber_Buyer = tempCustomer.EInvoiceRegNumber
                myCusDebitNoteM.EInvoiceBuyerIsMalaysian = tempCustomer.EInvoiceIsMalaysian
                myCusDebitNoteM.EInvoiceBuyerRegType = tempCustomer.EInvoiceRegType
                myCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC = tempCustomer.EInvoiceRegNumber_NRIC
                myCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT = tempCustomer.EInvoiceRegNumber_PASSPORT
                myCusDebitNoteM.EInvoiceBuyerRegNumber_BRN = tempCustomer.EInvoiceRegNumber_BRN
                myCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY = tempCustomer.EInvoiceRegNumber_ARMY

                If String.IsNullOrEmpty(tempCustomer.EInvoiceRegSSTNumber) = False Then

                    ' For the buyer, this NA rule affects only the object. The saved SST column
                    ' takes the sheet cell directly.
                    myCusDebitNoteM.EInvoiceRegSSTNumber_Buyer = tempCustomer.EInvoiceRegSSTNumber
                Else
                    myCusDebitNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                myCusDebitNoteM.EInvoiceRegEmail_Buyer = tempCustomer.EInvoiceRegEmail

                myCusDebitNoteM.EInvoiceAddressLine0_Supplier = tempCompanySetting.EInvoiceAddressLine0
                myCusDebitNoteM.EInvoiceAddressLine1_Supplier = tempCompanySetting.EInvoiceAddressLine1
                myCusDebitNoteM.EInvoiceAddressLine2_Supplier = tempCompanySetting.EInvoiceAddressLine2
                myCusDebitNoteM.EInvoiceAddressPostalZone_Supplier = tempCompanySetting.EInvoiceAddressPostalZone
                myCusDebitNoteM.EInvoiceAddressCityName_Supplier = tempCompanySetting.EInvoiceAddressCityName
                myCusDebitNoteM.AcEInvoiceAddressStateID_Supplier = tempCompanySetting.AcEInvoiceAddressStateID
                myCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier = tempCompanySetting.AcEInvoiceAddressCountryID

                ' These buyer address fields are the CASH customer's. The saved row takes all
                ' seven from the sheet instead.
                myCusDebitNoteM.EInvoiceAddressLine0_Buyer = tempCustomer.EInvoiceAddressLine0
                myCusDebitNoteM.EInvoiceAddressLine1_Buyer = tempCustomer.EInvoiceAddressLine1
                myCusDebitNoteM.EInvoiceAddressLine2_Buyer = tempCustomer.EInvoiceAddressLine2
                myCusDebitNoteM.EInvoiceAddressPostalZone_Buyer = tempCustomer.EInvoiceAddressPostalZone
                myCusDebitNoteM.EInvoiceAddressCityName_Buyer = tempCustomer.EInvoiceAddressCityName
                myCusDebitNoteM.AcEInvoiceAddressStateID_Buyer = tempCustomer.AcEInvoiceAddressStateID
                myCusDebitNoteM.AcEInvoiceAddressCountryID_Buyer = tempCustomer.AcEInvoiceAddressCountryID

                myCusDebitNoteM.EInvoiceRegContactNumber_Supplier = tempCompanySetting.EInvoiceRegContactNumber
                myCusDebitNoteM.EInvoiceRegContactNumber_Buyer = tempCustomer.EInvoiceRegContactNumber

                ' The version comes from the per-run API client, so every note imported in one run
                ' carries the same value.
                myCusDebitNoteM.EInvoiceVersion = tempEInvoiceApiClient.EInvoiceVersion
                ' This document type code is fixed for every imported note; nothing in the sheet
                ' changes it.
                myCusDebitNoteM.AcEInvoiceDocumentTypeID = "03"
                ' The e-invoice document number is the Excel AcCusDebitNoteMID unchanged.
                myCusDebitNoteM.EInvoiceDocumentNumber = myCusDebitNoteM.AcCusDebitNoteMID
                ' There is no original validation UUID or cancel reason, because each note is
                ' created new here.
                myCusDebitNoteM.EInvoiceValidationUUID_Original = String.Empty
                myCusDebitNoteM.EInvoiceCancelReason = String.Empty

                ' ParseExact with a date-only format gives midnight, so EInvoiceDate has no time
                ' part.
                myCusDebitNoteM.EInvoiceDate = tempDocumentDate
                ' The e-invoice time combines the document date with the current clock time of the
                ' import. Two documents with the same date can therefore carry different times.
                myCusDebitNoteM.EInvoiceDateTime = New Date(tempDocumentDate.Year, tempDocumentDate.Month, tempDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                myCusDebitNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency comes from the company setting, while AcCurrencyID is
                ' fixed as MYR. Both rates are 1.
                myCusDebitNoteM.AcEInvoiceCurrencyID = tempCompanySetting.AcCurrencyID
                myCusDebitNoteM.EInvoiceCurrencyRate = 1
                myCusDebitNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                myCusDebitNoteM.EInvoiceBillingPeriodStartDate = Nothing
                myCusDebitNoteM.EInvoiceBillingPeriodEndDate = Nothing
                ' The document-level item tax type is fixed whatever codes the lines carry. The
                ' per-tax-type amounts beside it stay 0 even after the totals are summed.
                myCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
                myCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' These e-invoice totals start at 0. The excluding-tax, including-tax, net,
                ' discount, tax and payable totals are filled after the detail loop; fee charge
                ' and rounding stay 0.
                myCusDebitNoteM.EInvoiceTotalExcludingTax = 0
                myCusDebitNoteM.EInvoiceTotalIncludingTax = 0
                myCusDebitNoteM.EInvoiceTotalNetAmount = 0
                myCusDebitNoteM.EInvoiceTotalDiscountValue = 0
                myCusDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
                myCusDebitNoteM.EInvoiceTotalTaxAmount = 0
                myCusDebitNoteM.EInvoiceTotalPayableAmount = 0
                myCusDebitNoteM.EInvoiceRoundingAmount = 0
                ' Payment mode, bank account and payment terms stay empty, because no sheet column
                ' supplies them.
                myCusDebitNoteM.AcEInvoicePaymentModeID = String.Empty
                myCusDebitNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                myCusDebitNoteM.EInvoicePaymentTerms = String.Empty
                myCusDebitNoteM.EInvoicePrePaymentAmount = 0
                myCusDebitNoteM.EInvoicePrePaymentDate = Nothing
                myCusDebitNoteM.EInvoicePrePaymentDateTime = Nothing
                myCusDebitNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                myCusDebitNoteM.EInvoiceBillReferenceNumber = Nothing
                ' The shipping recipient is marked not applicable and billing as the same as
                ' shipping. The recipient fields that follow stay empty apart from the IsMalaysian
                ' and RegType defaults.
                myCusDebitNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                myCusDebitNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                myCusDebitNoteM.EInvoiceShippingRecipientName = String.Empty
                myCusDebitNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myCusDebitNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myCusDebitNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myCusDebitNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myCusDebitNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myCusDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myCusDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myCusDebitNoteM.EInvoiceShippingRecipientTIN = String.Empty
                myCusDebitNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                ' Y and BRN are set as defaults even though every other recipient field is empty.
                myCusDebitNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myCusDebitNoteM.EInvoiceShippingRecipientRegType = "BRN"
                myCusDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myCusDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myCusDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myCusDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                myCusDebitNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myCusDebitNoteM.EInvoiceIncoterms = String.Empty
                myCusDebitNoteM.EInvoiceFreeTradeAgreement = String.Empty
                myCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                myCusDebitNoteM.EInvoiceAdditionalDiscountAmount = 0
                myCusDebitNoteM.EInvoiceAdditionalFeeAmount = 0
                ' Other charges are off, with amount 0 and no reason.
                myCusDebitNoteM.EInvoiceOtherChargesIsEnabled = "N"
                myCusDebitNoteM.EInvoiceOtherChargesAmount = 0
                myCusDebitNoteM.EInvoiceOtherChargesReason = String.Empty
                ' From here on, the submission, validation, get-submission and cancel fields all
                ' start as empty, N, 0 or Nothing. This import sets none of them to a result.
                myCusDebitNoteM.EInvoiceSubmissionUUID = String.Empty
                myCusDebitNoteM.EInvoiceValidationUUID = String.Empty
                myCusDebitNoteM.EInvoiceValidationDateTime = Nothing
                myCusDebitNoteM.EInvoiceValidationDate = Nothing
                myCusDebitNoteM.EInvoiceValidationLink = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                myCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionRequestDate = Nothing
                myCusDebitNoteM.EInvoiceSubmissionRequestBy = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionRequestBody = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionResponseDate = Nothing
                myCusDebitNoteM.EInvoiceSubmissionResponseBy = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionResponseBody = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionResponseIsError = "N"
                myCusDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myCusDebitNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                myCusDebitNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                myCusDebitNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                myCusDebitNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                myCusDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myCusDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                myCusDebitNoteM.EInvoiceCancelRequestDate = Nothing
                myCusDebitNoteM.EInvoiceCancelRequestBy = String.Empty
                myCusDebitNoteM.EInvoiceCancelRequestBody = String.Empty
                myCusDebitNoteM.EInvoiceCancelResponseDate = Nothing
                myCusDebitNoteM.EInvoiceCancelResponseBy = String.Empty
                myCusDebitNoteM.EInvoiceCancelResponseBody = String.Empty
                myCusDebitNoteM.EInvoiceCancelResponseIsError = "N"
                myCusDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myCusDebitNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                myCusDebitNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                myCusDebitNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                myCusDebitNoteM.EInvoiceCancelResponseErrorDetails = String.Empty

                ' The e-invoice process fields are cleared, with stamp 0 and no start or end date.
                myCusDebitNoteM.EInvoiceProcessStamp = 0
                myCusDebitNoteM.EInvoiceProcessName = String.Empty
                myCusDebitNoteM.EInvoiceProcessBy = String.Empty
                myCusDebitNoteM.EInvoiceProcessStartDate = Nothing
                myCusDebitNoteM.EInvoiceProcessEndDate = Nothing
                myCusDebitNoteM.EInvoiceProcessLog = String.Empty
                myCusDebitNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                ' The e-invoice match fields stay empty. The link to the matched invoice is held
                ' only in AcCusInvoiceMID.
                myCusDebitNoteM.EInvoiceMatchType = String.Empty
                myCusDebitNoteM.EInvoiceMatchDocumentNo = String.Empty
                myCusDebitNoteM.EInvoiceMatchReferenceNumber = String.Empty

                ' intWorkingItemCount numbers the lines from 1 in the line table's order, which is
                ' sheet order. It becomes ItemNo and ItemDisplaySeq.
                Dim intWorkingItemCount As Integer = 0

                ' Build AcCusDebitNoteD
                For Each drExcel_Detail As DataRow In paramCusDebitNoteD.Rows
                    ' The counter advances before any check. A failed line ends the whole
                    ' function, so a saved list never has gaps: three passing lines are numbered
                    ' 1, 2 and 3.
                    intWorkingItemCount = intWorkingItemCount + 1

                    'First Conversion Excel to internal Rule
                    Dim tempAcStockID As String = String.Empty
                    ' Stock item, unit of measure and second remark stay empty on every imported
                    ' line.
                    Dim tempAcStockUOMID As String = String.Empty
                    Dim tempRemark1 As String = drExcel_Detail("ItemRemark1").ToString()
                    Dim TempExcelItemQuantity As Decimal = 0
                    Dim tempExcelItemUnitPrice As Decimal = 0
                    Dim tempItemRemark2 As String = String.Empty
                    Dim TempExcelCalculatedItemDiscAmount As Decimal = 0
                    ' intItemIsGSTInclusive is never changed below, so every imported line is
                    ' stored as tax-exclusive "N".
                    Dim tempItemIsGSTInclusive As String = "N"
                    ' The rate stays 0 when TaxType is blank. The tax-amount check below then
                    ' requires ItemTaxAmount to be within 0.01 of 0.
                    Dim tempExcelDocDetailItemTaxRate As Decimal = 0
                    ' This holds the raw cell text until the AcTax lookup succeeds; it is then
                    ' replaced by the trimmed code that is stored.
                    Dim tempExcelDocDetailItemTaxTypeID As String = drExcel_Detail("TaxType").ToString()
                    Dim intItemIsGSTInclusive As Integer = 0
                    Dim tempExcelDocDetailItemTaxAmount As Decimal = 0
                    ' The classification is copied as text and saved without being checked here.
                    Dim tempAcEInvoiceItemClassificationID As String = drExcel_Detail("AcEInvoiceItemClassificationID").ToString()
                    ' PadLeft turns a one-character code into two characters, so a cell read as 6
                    ' compares equal to "06". Longer values are left as they are.
                    Dim tempExcelItemTaxTypeID As String = drExcel_Detail("AcEInvoiceItemTaxTypeID").ToString().PadLeft(2, "0"c)

                    ' The line table always has a TaxType column, because it is taken from
                    ' ExcelMasterColumns1. The inner test on the cell value decides between the
                    ' AcTax lookup and the blank-code rule.
                    If drExcel_Detail.Table.Columns.IndexOf("TaxType") >= 0 Then
                        If drExcel_Detail("TaxType").ToString() <> String.Empty Then
                            ' A new table is filled for every taxed line. AcTax is queried once
                            ' per line, even when several lines share one code.
                            Dim aTableTaxType As New DataTable

                            ' The query returns the tax percent and maps the AcTax type to a short
                            ' code: SLT to 01, SVT to 02 and any other type to UNKNOWN. The check
                            ' below compares that code with the sheet's padded
                            ' AcEInvoiceItemTaxTypeID.
                            Dim sql1 As New SymeTra("SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s")
                            ' The untrimmed TaxType cell is the value bound to AcTaxID for the
                            ' lookup.
                            sql1.SetParameter("AcTaxID", drExcel_Detail("TaxType").ToString(), True)

                            Dim strSQL As String = sql1.GenerateScript(False)

                            ' The adapter uses the shared myConnection. Fill opens a closed
                            ' connection and closes it again, and Using disposes only the adapter,
                            ' not the connection.
                            Using aTableTaxTypeAdapter As New SqlDataAdapter(strSQL, myConnection)
                                aTableTaxTypeAdapter.Fill(aTableTaxType)
                                Application.DoEvents()
                            End Using

                            ' A TaxType not found in AcTax fails the document.
                            If aTableTaxType.Rows.Count = 0 Then
                                ' The document fails at the first unknown code. Lines before it
                                ' were already built but are dropped, because the outputs are
                                ' assigned only at the end.
                                isHasError = True
                                ErrorMsg = "Tax Type not found in DB, Import failed."
                                Exit Function
                            End If

                            ' AcTaxID is stored as the trimmed Excel code. The lookup above used
                            ' the untrimmed value.
                            tempExcelDocDetailItemTaxTypeID = drExcel_Detail("TaxType").ToString.Trim 'FromExcel
                            ' CType converts TaxPercent to Decimal. A percent of 6 means 6 per
                            ' cent and is divided by 100 in the checks. A DBNull percent throws
                            ' InvalidCastException, which the Catch turns into a failed document
                            ' through isHasError.
                            tempExcelDocDetailItemTaxRate = CType(aTableTaxType.Rows(0).Item("TaxPercent"), Decimal)


                            ' Only SLT and SVT codes, mapped by the query to "01" and "02", are
                            ' checked against the Excel AcEInvoiceItemTaxTypeID. Any other AcTax
                            ' type comes back as "UNKNOWN" and is accepted with whatever item tax
                            ' type the Excel gives.
                            If aTableTaxType.Rows(0)("TaxType") = "01" Or aTableTaxType.Rows(0)("TaxType") = "02" Then
                                ' Example: an AcTax code of type SVT maps to 02. A sheet value of
                                ' 2, padded to 02, passes; 01 fails the document.
                                If aTableTaxType.Rows(0)("TaxType") <> tempExcelItemTaxTypeID Then
                                    'Tax Type of AcEInvoiceItemTaxTypeID incorrect
                                    isHasError = True
                                    ' Exit Function skips the Catch, so paramError stays empty and
                                    ' only ErrorMsg carries the text.
                                    ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                    Exit Function
                                End If
                            End If
                        Else
                            ' A line with a blank TaxType must carry AcEInvoiceItemTaxTypeID "06",
                            ' the same code the header sets in AcEInvoiceItemTaxTypeID_Document.
                            ' Any other code on an untaxed line fails the import.
                            If tempExcelItemTaxTypeID <> "06" Then
                                'Tax Type of AcEInvoiceItemTaxTypeID incorrect
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If

                        End If
                    End If

                    ' A blank quantity, price or discount counts as 0. With a blank quantity the
                    ' product is 0, so the gross check then needs ItemGrossTotal to be within 0.01
                    ' of 0.
                    If Not String.IsNullOrEmpty(drExcel_Detail("ItemQuantity").ToString()) Then
                        ' Convert.ToDecimal throws FormatException for text such as abc and
                        ' OverflowException for a value outside the Decimal range. Both are caught
                        ' below and fail the document through isHasError.
                        TempExcelItemQuantity = Convert.ToDecimal(drExcel_Detail("ItemQuantity"))
                    End If
                    If Not String.IsNullOrEmpty(drExcel_Detail("ItemUnitPrice").ToString()) Then
                        tempExcelItemUnitPrice = Convert.ToDecimal(drExcel_Detail("ItemUnitPrice"))
                    End If
                    If Not String.IsNullOrEmpty(drExcel_Detail("ItemDiscountAmount").ToString()) Then
                        TempExcelCalculatedItemDiscAmount = Convert.ToDecimal(drExcel_Detail("ItemDiscountAmount"))
                    End If

                    If intItemIsGSTInclusive = 0 Then
                        tempItemIsGSTInclusive = "N"
                    Else
                        tempItemIsGSTInclusive = "Y"
                    End If

                    'Excel Tax Amount
                    If Not String.IsNullOrEmpty(drExcel_Detail("ItemTaxAmount").ToString()) Then
                        ' The sheet's ItemTaxAmount is checked against the computed tax below. The
                        ' value stored on the line is still the sheet's, not the computed one.
                        tempExcelDocDetailItemTaxAmount = Convert.ToDecimal(drExcel_Detail("ItemTaxAmount"))
                    End If

                    'Temp Calculate Gross Total
                    Dim tempCalculateGrossTotal As Decimal = 0
                    If Not String.IsNullOrEmpty(drExcel_Detail("ItemGrossTotal").ToString()) Then
                        tempCalculateGrossTotal = Convert.ToDecimal(drExcel_Detail("ItemGrossTotal"))
                    End If

                    ' The Excel gross total must equal quantity × unit price rounded to 2
                    ' decimals, within 0.01. Example: 2 × 100.00 = 200.00 passes against 200.00 or
                    ' 200.01 and fails against 200.02. A blank ItemGrossTotal counts as 0, so it
                    ' passes only when the product rounds to 0.01 or less.
                    If Math.Abs(Math.Round(tempExcelItemUnitPrice * TempExcelItemQuantity, 2) - tempCalculateGrossTotal) > 0.01D Then
                        ' The gross check runs before the total and tax checks. A line with
                        ' several wrong values reports the gross error first.
                        isHasError = True
                        ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                        Exit Function
                    End If

                    Dim TempExcelItemTotalPrice As Decimal = 0

                    If Not String.IsNullOrEmpty(drExcel_Detail("ItemTotalPrice").ToString()) Then
                        ' A blank ItemTotalPrice counts as 0. The line then passes only when gross
                        ' minus discount plus tax rounds to within 0.01 of 0.
                        TempExcelItemTotalPrice = Convert.ToDecimal(drExcel_Detail("ItemTotalPrice"))
                    End If


                    '2 Decimal Point Total Between Excel And Calc Value
                    If Math.Abs(Math.Round((tempExcelItemUnitPrice * TempExcelItemQuantity) - TempExcelCalculatedItemDiscAmount + tempExcelDocDetailItemTaxAmount, 2) - TempExcelItemTotalPrice) > 0.01D Then
                        ' Example: quantity 2, unit price 100.00, discount 10.00 and tax 11.40
                        ' give 200.00 − 10.00 + 11.40 = 201.40. An ItemTotalPrice of 201.40 or
                        ' 201.41 passes; 201.42 fails. Math.Round without a mode rounds a half
                        ' cent to the even digit.
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If


                    '2 Decimal Point Tax Amount Between Excel And Calc Value
                    If Math.Abs(Math.Round((tempExcelItemUnitPrice * TempExcelItemQuantity - TempExcelCalculatedItemDiscAmount) * tempExcelDocDetailItemTaxRate / 100, 2) - tempExcelDocDetailItemTaxAmount) > 0.01D Then
                        ' Example: (2 × 100.00 − 10.00) × 6 / 100 = 11.40. A sheet tax of 11.40
                        ' passes and 11.42 fails. The tax is computed on the amount after
                        ' discount, not on the gross.
                        isHasError = True
                        ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                        Exit Function
                    End If


                    Dim myCusDebitNoteD As New AcCusDebitNoteD

                    ' Each line gets a new GUID string as its key, so detail keys never depend on
                    ' sheet content.
                    myCusDebitNoteD.AcCusDebitNoteDID = Guid.NewGuid.ToString
                    myCusDebitNoteD.AcCusDebitNoteMID = myCusDebitNoteM.AcCusDebitNoteMID

                    ' ItemNo and ItemDisplaySeq are equal: both are the 1-based position of the
                    ' line.
                    myCusDebitNoteD.ItemNo = intWorkingItemCount
                    myCusDebitNoteD.ItemDisplaySeq = intWorkingItemCount

                    myCusDebitNoteD.AcCompanyID = tempAcCompanyID
                    ' The stock item and unit are empty strings, not Nothing, so DoSaveToDatabase
                    ' writes them as empty text.
                    myCusDebitNoteD.AcStockID = tempAcStockID
                    myCusDebitNoteD.AcStockUOMID = tempAcStockUOMID

                    ' The unit price and quantity are stored unrounded, as converted from the
                    ' sheet.
                    myCusDebitNoteD.ItemUnitPrice = tempExcelItemUnitPrice
                    myCusDebitNoteD.ItemQuantity = TempExcelItemQuantity
                    ' The stored gross total is the unrounded product, for example 3.333 × 3 =
                    ' 9.999, while the Excel check above compared it rounded to 2 decimals.
                    myCusDebitNoteD.ItemGrossTotal = tempExcelItemUnitPrice * TempExcelItemQuantity

                    ' ItemDiscountType holds the discount amount as text, for example 10.5 becomes
                    ' "10.5". It is not a type code.
                    myCusDebitNoteD.ItemDiscountType = CStr(TempExcelCalculatedItemDiscAmount).ToString()

                    ' The discount is an amount, not a rate, and EInvoiceItemDiscountRate stays 0.
                    myCusDebitNoteD.ItemDiscountAmount = TempExcelCalculatedItemDiscAmount

                    ' ItemTotalPrice excludes tax: gross − discount, for example 200.00 − 10.00 =
                    ' 190.00.
                    myCusDebitNoteD.ItemTotalPrice = (myCusDebitNoteD.ItemGrossTotal - myCusDebitNoteD.ItemDiscountAmount)

                    myCusDebitNoteD.ItemCurrencyRate = 1

                    ' Each Local value is its base value times the line rate of 1, so a gross of
                    ' 200.00 gives a local gross of 200.00.
                    myCusDebitNoteD.ItemLocalGrossTotal = myCusDebitNoteD.ItemGrossTotal * myCusDebitNoteD.ItemCurrencyRate
                    myCusDebitNoteD.ItemLocalDiscountAmount = myCusDebitNoteD.ItemDiscountAmount * myCusDebitNoteD.ItemCurrencyRate
                    myCusDebitNoteD.ItemLocalTotalPrice = myCusDebitNoteD.ItemTotalPrice * myCusDebitNoteD.ItemCurrencyRate

                    myCusDebitNoteD.ItemRemark1 = tempRemark1
                    myCusDebitNoteD.ItemRemark2 = tempItemRemark2

                    ' Line-level matching is off, with empty match fields. Only the header's
                    ' AcCusInvoiceMID refers to the matched invoice.
                    myCusDebitNoteD.MatchIsActive = "N"
                    myCusDebitNoteD.MatchType = String.Empty
                    myCusDebitNoteD.MatchDocumentNo = String.Empty
                    myCusDebitNoteD.MatchItemNo = 0

                    ' The lines share the master's creator and timestamp, so one document's rows
                    ' carry identical audit values.
                    myCusDebitNoteD.CreateBy = CreateByUser
                    myCusDebitNoteD.CreateDate = CreateDate
                    myCusDebitNoteD.EditBy = CreateByUser
                    myCusDebitNoteD.EditDate = CreateDate
                    myCusDebitNoteD.Stamp = 0
                    ' AcTaxID is the trimmed TaxType, or an empty string for an untaxed line,
                    ' never Nothing. DoSaveToDatabase therefore stores empty text rather than
                    ' DBNull for untaxed lines.
                    myCusDebitNoteD.AcTaxID = tempExcelDocDetailItemTaxTypeID
                    myCusDebitNoteD.ItemIsGSTInclusive = tempItemIsGSTInclusive
                    myCusDebitNoteD.ItemIsCapitalGoods = "N"
                    ' ItemGSTPercent holds the AcTax rate, which the WithGST amounts below and
                    ' the checks above also use. EInvoiceItemTaxRate copies it.
                    myCusDebitNoteD.ItemGSTPercent = tempExcelDocDetailItemTaxRate

                    ' ItemUnitPriceInput equals the unit price, since no imported line is
                    ' tax-inclusive.
                    myCusDebitNoteD.ItemUnitPriceInput = myCusDebitNoteD.ItemUnitPrice
                    ' The WithGST unit, gross and discount amounts add the AcTax rate to the base.
                    ' Example: unit price 50.00 at 6 becomes 53.00. The total with tax further
                    ' below uses the Excel tax amount instead, so the two can differ by rounding.
                    myCusDebitNoteD.ItemUnitPriceWithGST = myCusDebitNoteD.ItemUnitPrice + (myCusDebitNoteD.ItemUnitPrice * tempExcelDocDetailItemTaxRate) / 100
                    ' Each WithoutGST value is its base value unchanged.
                    myCusDebitNoteD.ItemUnitPriceWithoutGST = myCusDebitNoteD.ItemUnitPrice
                    myCusDebitNoteD.ItemGrossTotalWithGST = myCusDebitNoteD.ItemGrossTotal + (myCusDebitNoteD.ItemGrossTotal * tempExcelDocDetailItemTaxRate) / 100
                    myCusDebitNoteD.ItemGrossTotalWithoutGST = myCusDebitNoteD.ItemGrossTotal
                    ' Example: a discount of 10.00 at 6 becomes 10.60 with tax. These WithGST
                    ' amounts are not rounded, so a unit price of 3.333 at 6 gives 3.53298.
                    myCusDebitNoteD.ItemDiscountAmountWithGST = myCusDebitNoteD.ItemDiscountAmount + (myCusDebitNoteD.ItemDiscountAmount * tempExcelDocDetailItemTaxRate) / 100
                    myCusDebitNoteD.ItemDiscountAmountWithoutGST = myCusDebitNoteD.ItemDiscountAmount

                    'Total Price Include Tax Between Excel And Calc Value
                    Dim tempItemTotalPriceWithGST As Decimal = Math.Round(myCusDebitNoteD.ItemTotalPrice + tempExcelDocDetailItemTaxAmount, 2, MidpointRounding.AwayFromZero) - TempExcelItemTotalPrice

                    ' Like the checks above, the gross minus the discount plus tax is rounded to
                    ' two places and compared with the Excel total using the same 0.01 tolerance.
                    If Math.Abs(tempItemTotalPriceWithGST) > 0.01D Then
                        ' This check rounds away from zero, while the earlier total check used
                        ' even rounding. For a sum ending in exactly half a cent, such as 100.005,
                        ' this one rounds to 100.01 and the earlier one to 100.00. Each result
                        ' must be within 0.01 of the sheet total.
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If


                    ' The total with tax is ItemTotalPrice plus the Excel tax amount. The check
                    ' above has already made it agree with the Excel ItemTotalPrice within 0.01.
                    myCusDebitNoteD.ItemTotalPriceWithGST = myCusDebitNoteD.ItemTotalPrice + tempExcelDocDetailItemTaxAmount
                    myCusDebitNoteD.ItemTotalPriceWithoutGST = myCusDebitNoteD.ItemTotalPrice
                    ' The saved tax amount is the sheet's ItemTaxAmount. The computed tax served
                    ' only for the check.
                    myCusDebitNoteD.ItemGSTAmount = tempExcelDocDetailItemTaxAmount
                    myCusDebitNoteD.ItemLocalGSTAmount = tempExcelDocDetailItemTaxAmount * myCusDebitNoteD.ItemCurrencyRate

                    myCusDebitNoteD.ItemLocalGrossTotalWithGST = myCusDebitNoteD.ItemGrossTotalWithGST * myCusDebitNoteD.ItemCurrencyRate
                    myCusDebitNoteD.ItemLocalGrossTotalWithoutGST = myCusDebitNoteD.ItemGrossTotalWithoutGST * myCusDebitNoteD.ItemCurrencyRate

                    myCusDebitNoteD.ItemLocalDiscountAmountWithGST = myCusDebitNoteD.ItemDiscountAmountWithGST * myCusDebitNoteD.ItemCurrencyRate
                    myCusDebitNoteD.ItemLocalDiscountAmountWithoutGST = myCusDebitNoteD.ItemDiscountAmountWithoutGST * myCusDebitNoteD.ItemCurrencyRate

                    myCusDebitNoteD.ItemLocalTotalPriceWithGST = myCusDebitNoteD.ItemTotalPriceWithGST * myCusDebitNoteD.ItemCurrencyRate
                    myCusDebitNoteD.ItemLocalTotalPriceWithoutGST = myCusDebitNoteD.ItemTotalPriceWithoutGST * myCusDebitNoteD.ItemCurrencyRate

                    ' The sales and GST output accounts, department and job come from the company
                    ' setting for every line, whatever its tax code.
                    myCusDebitNoteD.AccountNoItem = tempCompanySetting.AccountNoSales
                    myCusDebitNoteD.AccountNoGST = tempCompanySetting.AccountNoGSTOutputControl
                    myCusDebitNoteD.AcAccountDepartmentID = tempCompanySetting.AcAccountDepartmentID
                    myCusDebitNoteD.AcAccountJobID = tempCompanySetting.AcAccountJobID

                    ' Tariff, barcode and third remark stay empty on imported lines.
                    myCusDebitNoteD.AcTariffID = String.Empty
                    myCusDebitNoteD.StockBarcode = String.Empty
                    myCusDebitNoteD.ItemRemark3 = String.Empty
                    ' The classification is stored exactly as read from the sheet.
                    myCusDebitNoteD.AcEInvoiceItemClassificationID = tempAcEInvoiceItemClassificationID

                    ' The e-invoice description is ItemRemark1 cut to its first 300 characters.
                    ' ItemRemark1 comes from ToString, so a blank cell gives an empty string
                    ' rather than Nothing.
                    If myCusDebitNoteD.ItemRemark1.Length <= 300 Then
                        myCusDebitNoteD.EInvoiceItemDescription = myCusDebitNoteD.ItemRemark1
                    Else
                        myCusDebitNoteD.EInvoiceItemDescription = myCusDebitNoteD.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price is the tax-exclusive unit price.
                    myCusDebitNoteD.EInvoiceItemUnitPrice = myCusDebitNoteD.ItemUnitPriceWithoutGST
                    ' The padded sheet code is stored, so a sheet value of 6 is saved as 06.
                    myCusDebitNoteD.AcEInvoiceItemTaxTypeID = tempExcelItemTaxTypeID
                    ' The e-invoice tax rate is the AcTax percent, or 0 on an untaxed line.
                    myCusDebitNoteD.EInvoiceItemTaxRate = myCusDebitNoteD.ItemGSTPercent
                    myCusDebitNoteD.EInvoiceItemTaxAmount = myCusDebitNoteD.ItemGSTAmount
                    myCusDebitNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    myCusDebitNoteD.EInvoiceItemAmountExemptedFromTax = 0
                    ' The subtotal is the gross before discount and the total excluding tax is
                    ' after discount; for example, 200.00 and 190.00.
                    myCusDebitNoteD.EInvoiceItemSubTotal = myCusDebitNoteD.ItemGrossTotalWithoutGST
                    myCusDebitNoteD.EInvoiceItemTotalExcludingTax = myCusDebitNoteD.ItemTotalPriceWithoutGST

                    myCusDebitNoteD.EInvoiceItemQuantity = myCusDebitNoteD.ItemQuantity
                    ' The e-invoice measurement is cut to 5 characters. AcStockUOMID is always
                    ' empty on imported lines, so this stays empty.
                    If myCusDebitNoteD.AcStockUOMID.Length <= 5 Then
                        myCusDebitNoteD.EInvoiceItemMeasurement = myCusDebitNoteD.AcStockUOMID
                    Else
                        myCusDebitNoteD.EInvoiceItemMeasurement = myCusDebitNoteD.AcStockUOMID.Substring(0, 5)
                    End If

                    ' Discount rate, fee rate and fee amount are 0; only the discount amount is
                    ' carried.
                    myCusDebitNoteD.EInvoiceItemDiscountRate = 0
                    myCusDebitNoteD.EInvoiceItemDiscountAmount = myCusDebitNoteD.ItemDiscountAmount
                    myCusDebitNoteD.EInvoiceItemFeeChargeRate = 0
                    myCusDebitNoteD.EInvoiceItemFeeChargeAmount = 0
                    ' Tariff code and origin country stay empty.
                    myCusDebitNoteD.EInvoiceItemProductTariffCode = String.Empty
                    myCusDebitNoteD.AcEInvoiceItemOriginCountryID = String.Empty

                    ' A line is added only after it has passed every check. The list order matches
                    ' both sheet order and ItemNo.
                    myCusDebitNoteDList.Add(myCusDebitNoteD)
                Next

                'AcDebitNoteHeader

                myCusDebitNoteM.DocumentItemGrossTotal = myCusDebitNoteDList.Sum(Function(x) x.ItemGrossTotal)
                ' With two lines of gross 200.00 and 50.00 and discounts 10.00 and 0, the gross
                ' total above is 250.00, the discount total 10.00 and the total price 240.00. An
                ' empty list sums to 0.
                myCusDebitNoteM.DocumentItemDiscountTotal = myCusDebitNoteDList.Sum(Function(x) x.ItemDiscountAmount)
                myCusDebitNoteM.DocumentItemTotalPrice = myCusDebitNoteDList.Sum(Function(x) x.ItemTotalPrice)

                myCusDebitNoteM.DocumentDiscountType = String.Empty
                myCusDebitNoteM.DocumentDiscountAmount = 0
                ' The net amount is the sum of each line's total plus its sheet tax. Continuing
                ' the example with taxes of 11.40 and 0, the net amount is 251.40.
                myCusDebitNoteM.DocumentNetAmount = myCusDebitNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                myCusDebitNoteM.DocumentCentBalance = 0 'CentAdjust
                ' With no cent balance, the final amount equals the net amount: 251.40 in the
                ' example.
                myCusDebitNoteM.DocumentFinalAmount = myCusDebitNoteM.DocumentNetAmount 'FinalAmount

                myCusDebitNoteM.DocumentLocalItemTotalPrice = myCusDebitNoteDList.Sum(Function(x) x.ItemLocalTotalPrice)
                myCusDebitNoteM.DocumentLocalDiscountAmount = 0
                ' At rate 1, the local net and final amounts copy the net amount.
                myCusDebitNoteM.DocumentLocalNetAmount = myCusDebitNoteM.DocumentNetAmount
                myCusDebitNoteM.DocumentLocalCentBalance = 0
                myCusDebitNoteM.DocumentLocalFinalAmount = myCusDebitNoteM.DocumentNetAmount 'FinalLocalAmount

                ' The gross and discount WithGST sums use the AcTax rate, while
                ' DocumentItemTotalPriceWithGST sums the sheet tax amounts. The header can
                ' therefore hold WithGST figures built on two different tax sources.
                myCusDebitNoteM.DocumentItemGrossTotalWithGST = myCusDebitNoteDList.Sum(Function(x) x.ItemGrossTotalWithGST)
                myCusDebitNoteM.DocumentItemGrossTotalWithoutGST = myCusDebitNoteDList.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myCusDebitNoteM.DocumentItemDiscountAmountWithGST = myCusDebitNoteDList.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myCusDebitNoteM.DocumentItemDiscountAmountWithoutGST = myCusDebitNoteDList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myCusDebitNoteM.DocumentItemTotalPriceWithGST = myCusDebitNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                myCusDebitNoteM.DocumentItemTotalPriceWithoutGST = myCusDebitNoteDList.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' DocumentItemGSTAmount is the sum of the sheet tax amounts: 11.40 + 0 = 11.40 in
                ' the example.
                myCusDebitNoteM.DocumentItemGSTAmount = myCusDebitNoteDList.Sum(Function(x) x.ItemGSTAmount)
                myCusDebitNoteM.DocumentItemLocalGSTAmount = myCusDebitNoteDList.Sum(Function(x) x.ItemLocalGSTAmount)
                myCusDebitNoteM.DocumentLocalItemGrossTotal = myCusDebitNoteDList.Sum(Function(x) x.ItemLocalGrossTotal)
                myCusDebitNoteM.DocumentLocalItemGrossTotalWithGST = myCusDebitNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = myCusDebitNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST = myCusDebitNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = myCusDebitNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)

                ' The per-tax-type amounts stay 0, and the exemption details change from Nothing
                ' to an empty string here.
                myCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0

                ' At currency rate 1 the total discount value equals the sum of the line
                ' discounts.
                myCusDebitNoteM.EInvoiceTotalDiscountValue = myCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
                ' Fee charge and rounding stay 0 for imported notes.
                myCusDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
                myCusDebitNoteM.EInvoiceRoundingAmount = 0

                ' The e-invoice total tax is the summed sheet tax.
                myCusDebitNoteM.EInvoiceTotalTaxAmount = myCusDebitNoteM.DocumentItemGSTAmount
                ' The net amount is the total without tax: 240.00 in the example.
                myCusDebitNoteM.EInvoiceTotalNetAmount = myCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                ' DocumentDiscountAmount is always 0 here, so the total excluding tax equals the
                ' lines' total without tax. Adding the summed tax gives the total including tax.
                myCusDebitNoteM.EInvoiceTotalExcludingTax = myCusDebitNoteM.DocumentItemTotalPriceWithoutGST - myCusDebitNoteM.DocumentDiscountAmount
                ' Continuing the example: 240.00 − 0 + 11.40 = 251.40, the same as
                ' DocumentNetAmount.
                myCusDebitNoteM.EInvoiceTotalIncludingTax = myCusDebitNoteM.EInvoiceTotalExcludingTax + myCusDebitNoteM.DocumentItemGSTAmount
                ' The payable amount is the final amount, 251.40, again equal to the net amount
                ' because no cent balance applies.
                myCusDebitNoteM.EInvoiceTotalPayableAmount = myCusDebitNoteM.DocumentFinalAmount

                ' The outputs are assigned only after every line passed. The header table holds
                ' one row, so they are assigned once.
                paramAcCusDebitNoteM = myCusDebitNoteM
                ' The list object itself is handed over, and the caller passes it straight to
                ' DoSaveToDatabase.
                paramAcCusDebitNoteD = myCusDebitNoteDList
            Next
            ' bReturn becomes True only when no check exited early and no exception was thrown.
            bReturn = True
        Catch ex As Exception
            ' A date or amount that does not convert fails the document like a failed line check,
            ' so the caller moves the file to Error. For any other exception isHasError is not
            ' set, so the caller throws this message instead of moving the file to Error.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                ' Example: a DocumentDate written month first, with a day above 12, fails
                ' ParseExact with FormatException. A quantity cell of abc fails Convert.ToDecimal
                ' the same way. Both become the document's ErrorMsg.
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError is set for every exception, including conversion errors, but the caller
            ' reads it only when isHasError is false.
            paramError = ex.Message
            bReturn = False
        End Try
        ' Assigning the function name sets the value DoCalculate returns.
        DoCalculate = bReturn
    End Function

    ''' <summary>
    ''' Inserts one master row and its detail rows through SqlCommandBuilder-generated INSERTs on a
    ''' separate connection. Returns False with the exception message in paramError if building or
    ''' inserting any row fails.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusDebitNoteM As AcCusDebitNoteM, ByRef paramMyAcCusDebitNoteD As List(Of AcCusDebitNoteD), ByRef paramError As String, ByRef paramAcCusDebitNoteMFromExcel As DataTable) As Boolean
        ' bReturn stays False unless the transaction has been committed.
        Dim bReturn As Boolean = False

        Try
            Dim strAcCusDebitNoteM As String = String.Empty
            ' WHERE 1 = 2 returns no rows, only the table schema. The empty table gets its
            ' columns, and SqlCommandBuilder can build the INSERT commands from SELECT *.
            strAcCusDebitNoteM = "SELECT * FROM AcCusDebitNoteM WHERE 1 = 2"

            Dim strAcCusDebitNoteD As String = String.Empty
            ' The detail query likewise returns only the schema of AcCusDebitNoteD.
            strAcCusDebitNoteD = "SELECT * FROM AcCusDebitNoteD WHERE 1 = 2"

            ' Get connection
            Using dbConnection As New SqlConnection(myDBConnection.DBConnectionString)
                ' Each adapter is paired with a command builder, which generates the INSERT from
                ' the SELECT * schema when Update runs. Only inserts occur, because every row is
                ' added new.
                Dim daAcCusDebitNoteM As New SqlDataAdapter(strAcCusDebitNoteM, dbConnection)
                Dim cbTempAcCusDebitNoteM = New SqlCommandBuilder(daAcCusDebitNoteM)

                Dim daAcCusDebitNoteD As New SqlDataAdapter(strAcCusDebitNoteD, dbConnection)
                Dim cbTempAcCusDebitNoteD = New SqlCommandBuilder(daAcCusDebitNoteD)

                Dim dtAcCusDebitNoteM As New DataTable("AcCusDebitNoteM")
                ' Fill opens the closed connection, loads only the schema because of WHERE 1 = 2,
                ' and closes it again. The connection is then ready for the explicit Open before
                ' the transaction.
                daAcCusDebitNoteM.Fill(dtAcCusDebitNoteM)

                Dim dtAcCusDebitNoteD As New DataTable("AcCusDebitNoteD")
                daAcCusDebitNoteD.Fill(dtAcCusDebitNoteD)

                ' Insert Master
                Dim drNewAcCusDebitNoteM As DataRow
                ' NewRow gives a detached row with the table's columns. Any column not assigned
                ' below is left as DBNull in the row.
                drNewAcCusDebitNoteM = dtAcCusDebitNoteM.NewRow

                ' The master key is the sheet's document number, unchanged.
                drNewAcCusDebitNoteM("AcCusDebitNoteMID") = paramMyAcCusDebitNoteM.AcCusDebitNoteMID
                drNewAcCusDebitNoteM("AcCustomerID") = paramMyAcCusDebitNoteM.AcCustomerID
                drNewAcCusDebitNoteM("AcLocationID") = paramMyAcCusDebitNoteM.AcLocationID
                drNewAcCusDebitNoteM("DocumentDate") = paramMyAcCusDebitNoteM.DocumentDate
                ' DoCalculate always sets CASH and NA, so these fallbacks apply only if another
                ' caller passes empty values.
                drNewAcCusDebitNoteM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcTermID), "CASH", paramMyAcCusDebitNoteM.AcTermID)
                drNewAcCusDebitNoteM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcSalesmanID), "NA", paramMyAcCusDebitNoteM.AcSalesmanID)
                ' The totals are the line sums computed at the end of DoCalculate.
                drNewAcCusDebitNoteM("DocumentItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentItemGrossTotal
                drNewAcCusDebitNoteM("DocumentItemDiscountTotal") = paramMyAcCusDebitNoteM.DocumentItemDiscountTotal
                drNewAcCusDebitNoteM("DocumentItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentItemTotalPrice
                drNewAcCusDebitNoteM("DocumentDiscountType") = paramMyAcCusDebitNoteM.DocumentDiscountType
                drNewAcCusDebitNoteM("DocumentDiscountAmount") = paramMyAcCusDebitNoteM.DocumentDiscountAmount
                drNewAcCusDebitNoteM("DocumentNetAmount") = paramMyAcCusDebitNoteM.DocumentNetAmount
                drNewAcCusDebitNoteM("DocumentCentBalance") = paramMyAcCusDebitNoteM.DocumentCentBalance
                drNewAcCusDebitNoteM("DocumentFinalAmount") = paramMyAcCusDebitNoteM.DocumentFinalAmount

                drNewAcCusDebitNoteM("AcCurrencyID") = paramMyAcCusDebitNoteM.AcCurrencyID
                drNewAcCusDebitNoteM("CurrencyRate") = paramMyAcCusDebitNoteM.CurrencyRate
                drNewAcCusDebitNoteM("DocumentLocalItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentLocalItemTotalPrice
                drNewAcCusDebitNoteM("DocumentLocalDiscountAmount") = paramMyAcCusDebitNoteM.DocumentLocalDiscountAmount
                drNewAcCusDebitNoteM("DocumentLocalNetAmount") = paramMyAcCusDebitNoteM.DocumentLocalNetAmount
                drNewAcCusDebitNoteM("DocumentLocalCentBalance") = paramMyAcCusDebitNoteM.DocumentLocalCentBalance
                drNewAcCusDebitNoteM("DocumentLocalFinalAmount") = paramMyAcCusDebitNoteM.DocumentLocalFinalAmount

                ' AcCusInvoiceMID is the sheet's MatchDocumentNo, or NA when that cell was blank.
                drNewAcCusDebitNoteM("AcCusInvoiceMID") = paramMyAcCusDebitNoteM.AcCusInvoiceMID
                drNewAcCusDebitNoteM("DocumentReason") = paramMyAcCusDebitNoteM.DocumentReason
                drNewAcCusDebitNoteM("RefDocumentNo") = paramMyAcCusDebitNoteM.RefDocumentNo
                drNewAcCusDebitNoteM("DocumentRemark") = paramMyAcCusDebitNoteM.DocumentRemark

                drNewAcCusDebitNoteM("ExtraRemark1") = paramMyAcCusDebitNoteM.ExtraRemark1
                drNewAcCusDebitNoteM("ExtraRemark2") = paramMyAcCusDebitNoteM.ExtraRemark2
                drNewAcCusDebitNoteM("ExtraRemark3") = paramMyAcCusDebitNoteM.ExtraRemark3
                drNewAcCusDebitNoteM("ExtraRemark4") = paramMyAcCusDebitNoteM.ExtraRemark4

                drNewAcCusDebitNoteM("DocumentNote") = paramMyAcCusDebitNoteM.DocumentNote
                drNewAcCusDebitNoteM("IsCancel") = paramMyAcCusDebitNoteM.IsCancel
                drNewAcCusDebitNoteM("DocumentYourReference") = paramMyAcCusDebitNoteM.DocumentYourReference
                drNewAcCusDebitNoteM("ShipToRemark") = paramMyAcCusDebitNoteM.ShipToRemark
                drNewAcCusDebitNoteM("ShipToShipVia") = paramMyAcCusDebitNoteM.ShipToShipVia
                drNewAcCusDebitNoteM("ShipToAddress1") = paramMyAcCusDebitNoteM.ShipToAddress1
                drNewAcCusDebitNoteM("ShipToAddress2") = paramMyAcCusDebitNoteM.ShipToAddress2
                drNewAcCusDebitNoteM("ShipToAddress3") = paramMyAcCusDebitNoteM.ShipToAddress3
                drNewAcCusDebitNoteM("ShipToAddress4") = paramMyAcCusDebitNoteM.ShipToAddress4
                drNewAcCusDebitNoteM("ShipToPhone1") = paramMyAcCusDebitNoteM.ShipToPhone1
                drNewAcCusDebitNoteM("ShipToPhone2") = paramMyAcCusDebitNoteM.ShipToPhone2
                drNewAcCusDebitNoteM("ShipToFax") = paramMyAcCusDebitNoteM.ShipToFax
                drNewAcCusDebitNoteM("ShipToContact1") = paramMyAcCusDebitNoteM.ShipToContact1
                drNewAcCusDebitNoteM("ShipToContact2") = paramMyAcCusDebitNoteM.ShipToContact2
                drNewAcCusDebitNoteM("ShipToAttention") = paramMyAcCusDebitNoteM.ShipToAttention
                ' The creator, editor and both dates are the values DoCalculate set once for the
                ' whole document.
                drNewAcCusDebitNoteM("CreateBy") = paramMyAcCusDebitNoteM.CreateBy
                drNewAcCusDebitNoteM("CreateDate") = paramMyAcCusDebitNoteM.CreateDate
                drNewAcCusDebitNoteM("EditBy") = paramMyAcCusDebitNoteM.EditBy
                drNewAcCusDebitNoteM("EditDate") = paramMyAcCusDebitNoteM.EditDate
                drNewAcCusDebitNoteM("Stamp") = paramMyAcCusDebitNoteM.Stamp
                drNewAcCusDebitNoteM("AcCountryID") = paramMyAcCusDebitNoteM.AcCountryID
                drNewAcCusDebitNoteM("AcCompanyID") = paramMyAcCusDebitNoteM.AcCompanyID
                drNewAcCusDebitNoteM("IsEnableGST") = paramMyAcCusDebitNoteM.IsEnableGST

                drNewAcCusDebitNoteM("DocumentItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithGST
                drNewAcCusDebitNoteM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST
                drNewAcCusDebitNoteM("DocumentItemDiscountAmountWithGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithGST
                drNewAcCusDebitNoteM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST
                drNewAcCusDebitNoteM("DocumentItemTotalPriceWithGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithGST
                drNewAcCusDebitNoteM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                drNewAcCusDebitNoteM("DocumentItemGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemGSTAmount
                drNewAcCusDebitNoteM("DocumentItemLocalGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemLocalGSTAmount

                drNewAcCusDebitNoteM("DocumentLocalItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotal
                drNewAcCusDebitNoteM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST
                drNewAcCusDebitNoteM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                drNewAcCusDebitNoteM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                drNewAcCusDebitNoteM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST

                drNewAcCusDebitNoteM("AccountNoTrade") = paramMyAcCusDebitNoteM.AccountNoTrade
                drNewAcCusDebitNoteM("AcAccountDepartmentID") = paramMyAcCusDebitNoteM.AcAccountDepartmentID
                drNewAcCusDebitNoteM("AcAccountJobID") = paramMyAcCusDebitNoteM.AcAccountJobID
                drNewAcCusDebitNoteM("AccountNoDiscount") = paramMyAcCusDebitNoteM.AccountNoDiscount
                drNewAcCusDebitNoteM("AccountNoTax") = paramMyAcCusDebitNoteM.AccountNoTax
                drNewAcCusDebitNoteM("IsRoundCent") = paramMyAcCusDebitNoteM.IsRoundCent
                drNewAcCusDebitNoteM("ExportDeclarationNumber") = paramMyAcCusDebitNoteM.ExportDeclarationNumber

                drNewAcCusDebitNoteM("IsEnableSVT") = paramMyAcCusDebitNoteM.IsEnableSVT
                drNewAcCusDebitNoteM("IsEnableSLT") = paramMyAcCusDebitNoteM.IsEnableSLT
                drNewAcCusDebitNoteM("SSTExemptionCertNumber") = paramMyAcCusDebitNoteM.SSTExemptionCertNumber
                drNewAcCusDebitNoteM("AcShippingMethodID") = paramMyAcCusDebitNoteM.AcShippingMethodID

                ' The e-invoice flag is the Y or N that DoCalculate derived from the document
                ' date.
                drNewAcCusDebitNoteM("IsEnableEInvoiceMYS") = paramMyAcCusDebitNoteM.IsEnableEInvoiceMYS
                drNewAcCusDebitNoteM("AcEInvoiceDocumentFlowID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentFlowID
                drNewAcCusDebitNoteM("AcEInvoiceDocumentStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentStatusID

                drNewAcCusDebitNoteM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID
                ' A date property that is Nothing is written as DBNull.Value. The DataRow indexer
                ' does not take Nothing for a typed column, so each nullable date needs this
                ' branch.
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drNewAcCusDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If
                ' DoCalculate sets every one of these nullable e-invoice dates to Nothing, so for
                ' imported notes each is written as DBNull.
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    drNewAcCusDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    drNewAcCusDebitNoteM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If
                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceEligibleCancelDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo
                End If

                ' Consolidation is N for imported notes.
                drNewAcCusDebitNoteM("IsConsolidatedEInvoice") = paramMyAcCusDebitNoteM.IsConsolidatedEInvoice
                drNewAcCusDebitNoteM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated

                drNewAcCusDebitNoteM("EInvoiceRegName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegName_Supplier
                ' The buyer name, TIN, registration number, registration type, SST number, email,
                ' address and contact number come from the first header row of the Excel. They
                ' replace the values DoCalculate copied from the CASH customer. The buyer
                ' IsMalaysian, NRIC, PASSPORT, BRN and ARMY fields still come from that customer
                ' record.
                drNewAcCusDebitNoteM("EInvoiceRegName_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceRegName_Buyer")
                ' The supplier registration values come from the company setting, unchanged from
                ' DoCalculate.
                drNewAcCusDebitNoteM("EInvoiceRegTIN_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Supplier
                drNewAcCusDebitNoteM("EInvoiceRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Supplier
                drNewAcCusDebitNoteM("EInvoiceSupplierIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceSupplierIsMalaysian
                drNewAcCusDebitNoteM("EInvoiceSupplierRegType") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegType
                drNewAcCusDebitNoteM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                drNewAcCusDebitNoteM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                drNewAcCusDebitNoteM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN
                drNewAcCusDebitNoteM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                drNewAcCusDebitNoteM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier
                drNewAcCusDebitNoteM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier

                drNewAcCusDebitNoteM("EInvoiceRegEmail_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Supplier
                drNewAcCusDebitNoteM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                drNewAcCusDebitNoteM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                ' The sheet cell is copied as the stored object, without ToString, so whatever the
                ' sheet table holds for a blank cell is written unchanged.
                drNewAcCusDebitNoteM("EInvoiceRegTIN_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceRegTIN_Buyer")
                drNewAcCusDebitNoteM("EInvoiceRegNumber_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceRegNumber_Buyer")
                drNewAcCusDebitNoteM("EInvoiceBuyerIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceBuyerIsMalaysian
                drNewAcCusDebitNoteM("EInvoiceBuyerRegType") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceBuyerRegType")
                drNewAcCusDebitNoteM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                drNewAcCusDebitNoteM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                drNewAcCusDebitNoteM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN
                drNewAcCusDebitNoteM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                ' The sheet SST cell is written as it is, so the NA substitution DoCalculate
                ' applies to the buyer SST number does not reach the saved column.
                drNewAcCusDebitNoteM("EInvoiceRegSSTNumber_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceRegSSTNumber_Buyer")

                drNewAcCusDebitNoteM("EInvoiceRegEmail_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceRegEmail_Buyer")

                drNewAcCusDebitNoteM("EInvoiceAddressLine0_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Supplier
                drNewAcCusDebitNoteM("EInvoiceAddressLine1_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Supplier
                drNewAcCusDebitNoteM("EInvoiceAddressLine2_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Supplier
                drNewAcCusDebitNoteM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier
                drNewAcCusDebitNoteM("EInvoiceAddressCityName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Supplier
                drNewAcCusDebitNoteM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier
                drNewAcCusDebitNoteM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier

                ' Buyer address from Excel
                drNewAcCusDebitNoteM("EInvoiceAddressLine0_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceAddressLine0_Buyer")
                ' Every buyer address line comes from the first row of the document's header
                ' table, the same row the duplicate check left.
                drNewAcCusDebitNoteM("EInvoiceAddressLine1_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceAddressLine1_Buyer")
                drNewAcCusDebitNoteM("EInvoiceAddressLine2_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceAddressLine2_Buyer")
                drNewAcCusDebitNoteM("EInvoiceAddressPostalZone_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceAddressPostalZone_Buyer")
                drNewAcCusDebitNoteM("EInvoiceAddressCityName_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceAddressCityName_Buyer")
                drNewAcCusDebitNoteM("AcEInvoiceAddressStateID_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Buyer")
                drNewAcCusDebitNoteM("AcEInvoiceAddressCountryID_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Buyer")

                drNewAcCusDebitNoteM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Supplier
                drNewAcCusDebitNoteM("EInvoiceRegContactNumber_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceRegContactNumber_Buyer")


                drNewAcCusDebitNoteM("EInvoiceVersion") = paramMyAcCusDebitNoteM.EInvoiceVersion
                drNewAcCusDebitNoteM("AcEInvoiceDocumentTypeID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentTypeID
                drNewAcCusDebitNoteM("EInvoiceDocumentNumber") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber
                drNewAcCusDebitNoteM("EInvoiceValidationUUID_Original") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID_Original
                drNewAcCusDebitNoteM("EInvoiceCancelReason") = paramMyAcCusDebitNoteM.EInvoiceCancelReason

                ' EInvoiceDate is the parsed document date at midnight.
                drNewAcCusDebitNoteM("EInvoiceDate") = paramMyAcCusDebitNoteM.EInvoiceDate
                ' EInvoiceDateTime is the document date combined with the clock time at which
                ' DoCalculate ran.
                drNewAcCusDebitNoteM("EInvoiceDateTime") = paramMyAcCusDebitNoteM.EInvoiceDateTime
                drNewAcCusDebitNoteM("EInvoiceIssuerDigitalSignature") = paramMyAcCusDebitNoteM.EInvoiceIssuerDigitalSignature
                drNewAcCusDebitNoteM("AcEInvoiceCurrencyID") = paramMyAcCusDebitNoteM.AcEInvoiceCurrencyID
                drNewAcCusDebitNoteM("EInvoiceCurrencyRate") = paramMyAcCusDebitNoteM.EInvoiceCurrencyRate
                drNewAcCusDebitNoteM("AcEInvoiceBillingFrequencyID") = paramMyAcCusDebitNoteM.AcEInvoiceBillingFrequencyID

                ' The billing period dates are Nothing for imported notes, so both are written as
                ' DBNull.
                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceBillingPeriodStartDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceBillingPeriodEndDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate
                End If

                ' The document tax type is the fixed code DoCalculate set, whatever the lines'
                ' codes.
                drNewAcCusDebitNoteM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                drNewAcCusDebitNoteM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                drNewAcCusDebitNoteM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType

                drNewAcCusDebitNoteM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                drNewAcCusDebitNoteM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax

                ' The e-invoice totals are those DoCalculate computed from the line sums; in the
                ' example, 240.00 excluding and 251.40 including tax.
                drNewAcCusDebitNoteM("EInvoiceTotalExcludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalExcludingTax
                drNewAcCusDebitNoteM("EInvoiceTotalIncludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalIncludingTax
                drNewAcCusDebitNoteM("EInvoiceTotalNetAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalNetAmount
                drNewAcCusDebitNoteM("EInvoiceTotalDiscountValue") = paramMyAcCusDebitNoteM.EInvoiceTotalDiscountValue
                drNewAcCusDebitNoteM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount
                drNewAcCusDebitNoteM("EInvoiceTotalTaxAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalTaxAmount
                drNewAcCusDebitNoteM("EInvoiceTotalPayableAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalPayableAmount
                drNewAcCusDebitNoteM("EInvoiceRoundingAmount") = paramMyAcCusDebitNoteM.EInvoiceRoundingAmount

                ' Payment mode, bank account and terms are written as empty text.
                drNewAcCusDebitNoteM("AcEInvoicePaymentModeID") = paramMyAcCusDebitNoteM.AcEInvoicePaymentModeID
                drNewAcCusDebitNoteM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber
                drNewAcCusDebitNoteM("EInvoicePaymentTerms") = paramMyAcCusDebitNoteM.EInvoicePaymentTerms
                drNewAcCusDebitNoteM("EInvoicePrePaymentAmount") = paramMyAcCusDebitNoteM.EInvoicePrePaymentAmount
                ' The prepayment date and time are Nothing, so both are written as DBNull.
                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoicePrePaymentDate") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDate
                End If
                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoicePrePaymentDateTime") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime
                End If
                drNewAcCusDebitNoteM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber
                drNewAcCusDebitNoteM("EInvoiceBillReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceBillReferenceNumber
                ' These shipping flags are the fixed N and Y set in DoCalculate.
                drNewAcCusDebitNoteM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusDebitNoteM.EInvoiceIsShippingRecipientApplicable
                drNewAcCusDebitNoteM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusDebitNoteM.EInvoiceIsBillingSameAsShipping
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientName
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine0
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine1
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine2
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressCityName
                drNewAcCusDebitNoteM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                drNewAcCusDebitNoteM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientTIN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientTIN
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientRegType") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegType
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                drNewAcCusDebitNoteM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                drNewAcCusDebitNoteM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormReferenceNumber
                drNewAcCusDebitNoteM("EInvoiceIncoterms") = paramMyAcCusDebitNoteM.EInvoiceIncoterms
                drNewAcCusDebitNoteM("EInvoiceFreeTradeAgreement") = paramMyAcCusDebitNoteM.EInvoiceFreeTradeAgreement
                drNewAcCusDebitNoteM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                drNewAcCusDebitNoteM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                drNewAcCusDebitNoteM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount
                drNewAcCusDebitNoteM("EInvoiceAdditionalFeeAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalFeeAmount
                drNewAcCusDebitNoteM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled
                drNewAcCusDebitNoteM("EInvoiceOtherChargesAmount") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesAmount
                drNewAcCusDebitNoteM("EInvoiceOtherChargesReason") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesReason

                ' All submission and validation result fields are written in the empty state
                ' DoCalculate gave them.
                drNewAcCusDebitNoteM("EInvoiceSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionUUID
                drNewAcCusDebitNoteM("EInvoiceValidationUUID") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID
                If paramMyAcCusDebitNoteM.EInvoiceValidationDateTime Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceValidationDateTime") = paramMyAcCusDebitNoteM.EInvoiceValidationDateTime
                End If
                If paramMyAcCusDebitNoteM.EInvoiceValidationDate Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceValidationDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceValidationDate") = paramMyAcCusDebitNoteM.EInvoiceValidationDate
                End If
                drNewAcCusDebitNoteM("EInvoiceValidationLink") = paramMyAcCusDebitNoteM.EInvoiceValidationLink

                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentUUID
                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                drNewAcCusDebitNoteM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails

                If paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate
                End If
                drNewAcCusDebitNoteM("EInvoiceSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBy
                drNewAcCusDebitNoteM("EInvoiceSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate
                End If
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBy
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBody
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseIsError
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorCode
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                drNewAcCusDebitNoteM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorDetails

                ' The get-submission dates follow the same Nothing-to-DBNull rule as the other
                ' nullable dates.
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBy
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBy
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBody
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseIsError
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                ' The submission document count starts at 0.
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If
                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                drNewAcCusDebitNoteM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                If paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceCancelRequestDate") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate
                End If
                drNewAcCusDebitNoteM("EInvoiceCancelRequestBy") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBy
                drNewAcCusDebitNoteM("EInvoiceCancelRequestBody") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBody
                If paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceCancelResponseDate") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate
                End If
                drNewAcCusDebitNoteM("EInvoiceCancelResponseBy") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBy
                drNewAcCusDebitNoteM("EInvoiceCancelResponseBody") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBody
                drNewAcCusDebitNoteM("EInvoiceCancelResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseIsError
                drNewAcCusDebitNoteM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                drNewAcCusDebitNoteM("EInvoiceCancelResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorCode
                drNewAcCusDebitNoteM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorMessage
                drNewAcCusDebitNoteM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorTarget
                drNewAcCusDebitNoteM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorDetails

                ' The e-invoice process stamp starts at 0, with no process name or user.
                drNewAcCusDebitNoteM("EInvoiceProcessStamp") = paramMyAcCusDebitNoteM.EInvoiceProcessStamp
                drNewAcCusDebitNoteM("EInvoiceProcessName") = paramMyAcCusDebitNoteM.EInvoiceProcessName
                drNewAcCusDebitNoteM("EInvoiceProcessBy") = paramMyAcCusDebitNoteM.EInvoiceProcessBy
                If paramMyAcCusDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceProcessStartDate") = paramMyAcCusDebitNoteM.EInvoiceProcessStartDate
                End If
                If paramMyAcCusDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
                    drNewAcCusDebitNoteM("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    drNewAcCusDebitNoteM("EInvoiceProcessEndDate") = paramMyAcCusDebitNoteM.EInvoiceProcessEndDate
                End If
                drNewAcCusDebitNoteM("EInvoiceProcessLog") = paramMyAcCusDebitNoteM.EInvoiceProcessLog
                drNewAcCusDebitNoteM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl
                drNewAcCusDebitNoteM("EInvoiceMatchType") = paramMyAcCusDebitNoteM.EInvoiceMatchType
                drNewAcCusDebitNoteM("EInvoiceMatchDocumentNo") = paramMyAcCusDebitNoteM.EInvoiceMatchDocumentNo

                drNewAcCusDebitNoteM("EInvoiceMatchReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceMatchReferenceNumber

                ' Adding the row leaves it in Added state, which is what makes Update issue an
                ' INSERT for it.
                dtAcCusDebitNoteM.Rows.Add(drNewAcCusDebitNoteM)

                ' Insert Detail
                For Each paramDetailItem As AcCusDebitNoteD In paramMyAcCusDebitNoteD
                    ' One detail row is built per line object, in list order. An empty list would
                    ' leave only the master row to insert.
                    Dim drNewAcCusDebitNoteD As DataRow
                    drNewAcCusDebitNoteD = dtAcCusDebitNoteD.NewRow

                    ' The detail key is the GUID string DoCalculate generated for the line.
                    drNewAcCusDebitNoteD("AcCusDebitNoteDID") = paramDetailItem.AcCusDebitNoteDID
                    ' The line's master key is the same document number as the master row, set in
                    ' DoCalculate.
                    drNewAcCusDebitNoteD("AcCusDebitNoteMID") = paramDetailItem.AcCusDebitNoteMID
                    drNewAcCusDebitNoteD("ItemNo") = paramDetailItem.ItemNo
                    drNewAcCusDebitNoteD("ItemDisplaySeq") = paramDetailItem.ItemDisplaySeq
                    drNewAcCusDebitNoteD("AcCompanyID") = paramDetailItem.AcCompanyID
                    drNewAcCusDebitNoteD("AcStockID") = paramDetailItem.AcStockID
                    drNewAcCusDebitNoteD("AcStockUOMID") = paramDetailItem.AcStockUOMID
                    drNewAcCusDebitNoteD("ItemUnitPrice") = paramDetailItem.ItemUnitPrice

                    drNewAcCusDebitNoteD("ItemQuantity") = paramDetailItem.ItemQuantity
                    ' The gross is stored unrounded, for example 9.999 for 3.333 × 3.
                    drNewAcCusDebitNoteD("ItemGrossTotal") = paramDetailItem.ItemGrossTotal

                    ' A string property that is Nothing is stored as DBNull. The same pattern is
                    ' used for the other optional text columns of the line.
                    drNewAcCusDebitNoteD("ItemDiscountType") = If(paramDetailItem.ItemDiscountType Is Nothing, DBNull.Value, paramDetailItem.ItemDiscountType)
                    ' For imported lines the text is never Nothing, because DoCalculate builds it
                    ' from the discount amount, so the DBNull branch is not taken.
                    drNewAcCusDebitNoteD("ItemDiscountAmount") = paramDetailItem.ItemDiscountAmount
                    drNewAcCusDebitNoteD("ItemTotalPrice") = paramDetailItem.ItemTotalPrice
                    drNewAcCusDebitNoteD("ItemCurrencyRate") = paramDetailItem.ItemCurrencyRate
                    drNewAcCusDebitNoteD("ItemLocalGrossTotal") = paramDetailItem.ItemLocalGrossTotal
                    drNewAcCusDebitNoteD("ItemLocalDiscountAmount") = paramDetailItem.ItemLocalDiscountAmount
                    drNewAcCusDebitNoteD("ItemLocalTotalPrice") = paramDetailItem.ItemLocalTotalPrice

                    drNewAcCusDebitNoteD("ItemRemark1") = If(paramDetailItem.ItemRemark1 Is Nothing, DBNull.Value, paramDetailItem.ItemRemark1)
                    drNewAcCusDebitNoteD("ItemRemark2") = If(paramDetailItem.ItemRemark2 Is Nothing, DBNull.Value, paramDetailItem.ItemRemark2)
                    drNewAcCusDebitNoteD("MatchIsActive") = paramDetailItem.MatchIsActive
                    drNewAcCusDebitNoteD("MatchType") = If(paramDetailItem.MatchType Is Nothing, DBNull.Value, paramDetailItem.MatchType)
                    drNewAcCusDebitNoteD("MatchDocumentNo") = If(paramDetailItem.MatchDocumentNo Is Nothing, DBNull.Value, paramDetailItem.MatchDocumentNo)
                    drNewAcCusDebitNoteD("MatchItemNo") = paramDetailItem.MatchItemNo
                    drNewAcCusDebitNoteD("CreateBy") = If(paramDetailItem.CreateBy Is Nothing, DBNull.Value, paramDetailItem.CreateBy)
                    drNewAcCusDebitNoteD("CreateDate") = If(paramDetailItem.CreateDate Is Nothing, DBNull.Value, paramDetailItem.CreateDate)
                    drNewAcCusDebitNoteD("EditBy") = If(paramDetailItem.EditBy Is Nothing, DBNull.Value, paramDetailItem.EditBy)
                    drNewAcCusDebitNoteD("EditDate") = If(paramDetailItem.EditDate Is Nothing, DBNull.Value, paramDetailItem.EditDate)
                    drNewAcCusDebitNoteD("Stamp") = paramDetailItem.Stamp
                    ' Untaxed imported lines carry an empty string here, not Nothing, so they are
                    ' written as empty text rather than DBNull.
                    drNewAcCusDebitNoteD("AcTaxID") = If(paramDetailItem.AcTaxID Is Nothing, DBNull.Value, paramDetailItem.AcTaxID)
                    drNewAcCusDebitNoteD("ItemIsGSTInclusive") = paramDetailItem.ItemIsGSTInclusive

                    drNewAcCusDebitNoteD("ItemIsCapitalGoods") = paramDetailItem.ItemIsCapitalGoods

                    ' The percent is the AcTax rate, or 0 on an untaxed line.
                    drNewAcCusDebitNoteD("ItemGSTPercent") = paramDetailItem.ItemGSTPercent
                    drNewAcCusDebitNoteD("ItemUnitPriceInput") = paramDetailItem.ItemUnitPriceInput

                    drNewAcCusDebitNoteD("ItemUnitPriceWithGST") = paramDetailItem.ItemUnitPriceWithGST
                    drNewAcCusDebitNoteD("ItemUnitPriceWithoutGST") = paramDetailItem.ItemUnitPriceWithoutGST
                    drNewAcCusDebitNoteD("ItemGrossTotalWithGST") = paramDetailItem.ItemGrossTotalWithGST
                    drNewAcCusDebitNoteD("ItemGrossTotalWithoutGST") = paramDetailItem.ItemGrossTotalWithoutGST
                    drNewAcCusDebitNoteD("ItemDiscountAmountWithGST") = paramDetailItem.ItemDiscountAmountWithGST
                    drNewAcCusDebitNoteD("ItemDiscountAmountWithoutGST") = paramDetailItem.ItemDiscountAmountWithoutGST
                    ' The total with tax is ItemTotalPrice plus the sheet tax, already checked
                    ' against the sheet's ItemTotalPrice within 0.01.
                    drNewAcCusDebitNoteD("ItemTotalPriceWithGST") = paramDetailItem.ItemTotalPriceWithGST
                    drNewAcCusDebitNoteD("ItemTotalPriceWithoutGST") = paramDetailItem.ItemTotalPriceWithoutGST
                    drNewAcCusDebitNoteD("ItemGSTAmount") = paramDetailItem.ItemGSTAmount
                    drNewAcCusDebitNoteD("ItemLocalGSTAmount") = paramDetailItem.ItemLocalGSTAmount
                    drNewAcCusDebitNoteD("ItemLocalGrossTotalWithGST") = paramDetailItem.ItemLocalGrossTotalWithGST
                    drNewAcCusDebitNoteD("ItemLocalGrossTotalWithoutGST") = paramDetailItem.ItemLocalGrossTotalWithoutGST

                    drNewAcCusDebitNoteD("ItemLocalDiscountAmountWithGST") = paramDetailItem.ItemLocalDiscountAmountWithGST
                    drNewAcCusDebitNoteD("ItemLocalDiscountAmountWithoutGST") = paramDetailItem.ItemLocalDiscountAmountWithoutGST
                    drNewAcCusDebitNoteD("ItemLocalTotalPriceWithGST") = paramDetailItem.ItemLocalTotalPriceWithGST
                    drNewAcCusDebitNoteD("ItemLocalTotalPriceWithoutGST") = paramDetailItem.ItemLocalTotalPriceWithoutGST
                    ' The account numbers are the company setting values DoCalculate copied to
                    ' each line.
                    drNewAcCusDebitNoteD("AccountNoItem") = paramDetailItem.AccountNoItem
                    drNewAcCusDebitNoteD("AccountNoGST") = paramDetailItem.AccountNoGST
                    drNewAcCusDebitNoteD("AcAccountDepartmentID") = paramDetailItem.AcAccountDepartmentID
                    drNewAcCusDebitNoteD("AcAccountJobID") = paramDetailItem.AcAccountJobID
                    drNewAcCusDebitNoteD("AcTariffID") = If(paramDetailItem.AcTariffID Is Nothing, DBNull.Value, paramDetailItem.AcTariffID)
                    drNewAcCusDebitNoteD("StockBarcode") = If(paramDetailItem.StockBarcode Is Nothing, DBNull.Value, paramDetailItem.StockBarcode)
                    drNewAcCusDebitNoteD("ItemRemark3") = If(paramDetailItem.ItemRemark3 Is Nothing, DBNull.Value, paramDetailItem.ItemRemark3)

                    drNewAcCusDebitNoteD("AcEInvoiceItemClassificationID") = If(paramDetailItem.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, paramDetailItem.AcEInvoiceItemClassificationID)
                    ' The description is written directly, with no DBNull branch. DoCalculate
                    ' always sets it from ItemRemark1, which is at least an empty string.
                    drNewAcCusDebitNoteD("EInvoiceItemDescription") = paramDetailItem.EInvoiceItemDescription
                    drNewAcCusDebitNoteD("EInvoiceItemUnitPrice") = paramDetailItem.EInvoiceItemUnitPrice
                    ' The stored item tax type is the padded two-character sheet code.
                    drNewAcCusDebitNoteD("AcEInvoiceItemTaxTypeID") = paramDetailItem.AcEInvoiceItemTaxTypeID
                    drNewAcCusDebitNoteD("EInvoiceItemTaxRate") = paramDetailItem.EInvoiceItemTaxRate
                    drNewAcCusDebitNoteD("EInvoiceItemTaxAmount") = paramDetailItem.EInvoiceItemTaxAmount
                    drNewAcCusDebitNoteD("EInvoiceItemTaxExemptionDetails") = If(paramDetailItem.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, paramDetailItem.EInvoiceItemTaxExemptionDetails)
                    drNewAcCusDebitNoteD("EInvoiceItemAmountExemptedFromTax") = paramDetailItem.EInvoiceItemAmountExemptedFromTax
                    drNewAcCusDebitNoteD("EInvoiceItemSubTotal") = paramDetailItem.EInvoiceItemSubTotal

                    drNewAcCusDebitNoteD("EInvoiceItemTotalExcludingTax") = paramDetailItem.EInvoiceItemTotalExcludingTax
                    drNewAcCusDebitNoteD("EInvoiceItemQuantity") = paramDetailItem.EInvoiceItemQuantity
                    ' The measurement is an empty string for imported lines, so the DBNull branch
                    ' is not taken.
                    drNewAcCusDebitNoteD("EInvoiceItemMeasurement") = If(paramDetailItem.EInvoiceItemMeasurement Is Nothing, DBNull.Value, paramDetailItem.EInvoiceItemMeasurement)
                    drNewAcCusDebitNoteD("EInvoiceItemDiscountRate") = paramDetailItem.EInvoiceItemDiscountRate
                    drNewAcCusDebitNoteD("EInvoiceItemDiscountAmount") = paramDetailItem.EInvoiceItemDiscountAmount
                    drNewAcCusDebitNoteD("EInvoiceItemFeeChargeRate") = paramDetailItem.EInvoiceItemFeeChargeRate
                    drNewAcCusDebitNoteD("EInvoiceItemFeeChargeAmount") = paramDetailItem.EInvoiceItemFeeChargeAmount

                    drNewAcCusDebitNoteD("EInvoiceItemProductTariffCode") = If(paramDetailItem.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, paramDetailItem.EInvoiceItemProductTariffCode)
                    drNewAcCusDebitNoteD("AcEInvoiceItemOriginCountryID") = If(paramDetailItem.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, paramDetailItem.AcEInvoiceItemOriginCountryID)

                    ' Rows.Add puts the row in Added state, so the detail Update inserts it.
                    dtAcCusDebitNoteD.Rows.Add(drNewAcCusDebitNoteD)
                Next

                ' The master row is inserted before its detail rows. The two Update calls run one
                ' after the other on the same connection and in one transaction, each inserting
                ' the rows left in Added state by Rows.Add.
                dbConnection.Open()
                ' The transaction begins only after both tables have been built in memory, so no
                ' database transaction is open while the rows are prepared.
                Using dbTransaction As SqlTransaction = dbConnection.BeginTransaction()
                    daAcCusDebitNoteM.SelectCommand.Transaction = dbTransaction
                    daAcCusDebitNoteD.SelectCommand.Transaction = dbTransaction
                    ' The master rows are inserted first, then the detail rows, each Update
                    ' sending one INSERT per Added row.
                    daAcCusDebitNoteM.Update(dtAcCusDebitNoteM)
                    daAcCusDebitNoteD.Update(dtAcCusDebitNoteD)
                    ' Commit runs only if both Update calls returned. If either throws, the Using
                    ' disposes the uncommitted transaction, which rolls it back, and the Catch
                    ' returns False.
                    dbTransaction.Commit()
                End Using

            End Using
            ' True is set only after the commit and the end of both Using blocks.
            bReturn = True
        Catch ex As Exception
            ' paramError receives the exception message, for example an insert rejected by the
            ' database. The caller throws it and the run stops.
            paramError = ex.Message
            bReturn = False
        End Try
        Return bReturn
    End Function

    ''' <summary>
    ''' Runs the posting procedure for one saved document on its own connection. It returns False
    ''' with the database error in paramError if the procedure fails.
    ''' </summary>
    Private Function DoPostingTransaction(paramMyAcCusDebitNoteM As AcCusDebitNoteM, ByRef paramError As String) As Boolean
        ' The whole call sits inside Try, so a failure to open or execute returns False instead of
        ' throwing to DoSyncData.
        Try
            Using objConn As New SqlConnection(myDBConnection.DBConnectionString)
                ' The connection opens before the command is built. The Using closes it on both
                ' success and failure.
                objConn.Open()
                Dim sqlSave As String = String.Empty
                ' The procedure is run as an EXEC text command with one parameter, matching the
                ' CommandType set below.
                sqlSave = "EXEC pfPostCusDebitNoteEInvoice @AcCusDebitNoteMID"

                Dim cmd As SqlCommand = New SqlCommand(sqlSave, objConn)
                cmd.CommandType = CommandType.Text
                ' The timeout is raised to 600 seconds, ten minutes, from the SqlCommand default
                ' of 30, to allow for a long-running posting procedure.
                cmd.CommandTimeout = 600

                ' AddWithValue infers the parameter type from the .NET String, so the document
                ' number is sent as NVarChar text.
                cmd.Parameters.AddWithValue("AcCusDebitNoteMID", paramMyAcCusDebitNoteM.AcCusDebitNoteMID)

                ' The affected-row count from ExecuteNonQuery is discarded. Only an exception
                ' raised by the procedure signals failure.
                cmd.ExecuteNonQuery()
                ' The explicit Close comes before the Using disposes the connection.
                objConn.Close()
            End Using
            ' Assigning the function name sets the value returned to DoSyncData.
            DoPostingTransaction = True
        Catch ex As Exception
            paramError = ex.Message
            DoPostingTransaction = False
        End Try
    End Function

    ''' <summary>
    ''' The names a file must contain as columns of its first sheet, checked before any row is read.
    ''' DetailDTColumns, ExcelMasterColumns1 and the header grouping all read columns from this set.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Clear ensures that a second call in the same task leaves one copy of each name, not
            ' two.
            .Clear()
            ' The key and date come first. The remaining names cover the line amounts, tax codes
            ' and buyer e-invoice fields that DoSyncData, DoCalculate and DoSaveToDatabase read
            ' later.
            .Add("AcCusDebitNoteMID")
            .Add("DocumentDate")
            .Add("ItemRemark1")
            .Add("ItemUnitPrice")
            .Add("ItemQuantity")
            .Add("ItemGrossTotal")
            .Add("ItemDiscountAmount")
            ' TaxType must exist as a column even when every line is untaxed; such lines leave the
            ' cell blank.
            .Add("TaxType")
            .Add("ItemTaxAmount")
            .Add("ItemTotalPrice")
            .Add("MatchDocumentNo")
            .Add("AcEInvoiceItemClassificationID")
            .Add("AcEInvoiceItemTaxTypeID")
            ' Every buyer column must exist even though only the first row of each document is
            ' saved, and their cells may be blank.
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
        End With
    End Sub

    ''' <summary>
    ''' Collects every expected column missing from the first table into paramColumnsNotFound and
    ''' returns True only when none is missing. If the data set has no table, the exception is
    ''' swallowed and False is returned with no column listed.
    ''' </summary>
    Private Function IsValidExcelColumns(dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        ' bReturn starts False, so any exception path returns False.
        Dim bReturn As Boolean = False
        Try
            Dim iColumnMissed As Integer = 0
            For Each strExcepectedColumn As String In FExpectedColumnList
                ' DataColumnCollection.IndexOf matches names without regard to case, so a header
                ' written as accusdebitnotemid counts as present.
                If dsExcelImported.Tables(0).Columns.IndexOf(strExcepectedColumn) < 0 Then
                    iColumnMissed = iColumnMissed + 1
                    ' The caller creates a new list for each file, so names missing from one file
                    ' do not appear in the next file's log.
                    paramColumnsNotFound.Add(strExcepectedColumn)
                End If
            Next
            ' True only when no name is missing. A sheet lacking TaxType and ItemTaxAmount returns
            ' False with those two names listed, in expected-list order.
            If iColumnMissed = 0 Then
                bReturn = True
            Else
                bReturn = False
            End If
        Catch ex As Exception
            ' With a data set that is Nothing or has no table, the caller logs the "Columns must
            ' exists for" heading with no name under it and still moves the file to Error.
            bReturn = False
        End Try
        Return bReturn
    End Function

End Class
