Imports System.Data.SqlClient
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports ValbeRo.EldeNix.GalsaRo.Services
Imports ValbeRo.EldeNix.GalsaRo.Enumerations
Imports ValbeRo.EldeNix.DynaMod.Models
Imports ValbeRo.EldeNix.GalsaRo.Utility
Imports ValbeRo.EldeNix.DynaMod
''' <summary>
''' Import task for customer debit notes. Each spreadsheet row is one document line, grouped by
''' AcCusDebitNoteMID. New documents are checked, saved and posted one at a time, and each file ends
''' in Processed or Error.
''' </summary>
Public Class SmartIntegrationTaskRun_BRAVATEC_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase
    ''' <summary>
    ''' Starts as an unconfigured connection and is replaced at the start of every DoSyncData run
    ''' with one built from myDBConnection. DoCalculate uses it for the AcTax lookup and for the
    ''' customer record, so DoCalculate must only run after DoSyncData has assigned it. No code in
    ''' this class opens or closes it directly. The data adapter and the customer record work on it
    ''' as they find it.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Filled by DoInit_ExpectedColumnList and read by IsValidExcelColumns. The check and the
    ''' ToTable calls in DoSyncData use separate lists. A column added to a ToTable list must also
    ''' be added here, or a sheet without that column passes the check and ToTable throws later,
    ''' outside the per-file Error handling.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Set by DoCalculate when a line fails a value or tax-code check, or when a date or amount
    ''' fails to convert. DoSyncData reads it right after each DoCalculate call and clears it again,
    ''' so it only ever describes the document just calculated.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Message paired with isHasError. DoCalculate writes it only on the paths that also set
    ''' isHasError. DoSyncData logs it and adds it to SyncErrorLog with the document number in
    ''' front, then resets it to empty text before the next document.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Per-file flag. Once any document in the current file fails its checks, it stays True for the
    ''' rest of that file and sends the file to the Error folder after the document loop. It is
    ''' cleared after that move so the next file starts from False.
    ''' </summary>
    Private isMoveToError As Boolean = False
    ''' <summary>
    ''' Adds no behavior of its own. The trigger method is passed to the base implementation
    ''' unchanged.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        MyBase.New()

        ' Identifies this task to the base class.
        AcIntegrationTaskMID = IntegrationTaskEnum.BRAVATEC_IMPORT_CUS_DEBIT_NOTE
    End Sub
    ''' <summary>
    ''' Runs one import pass over the import folder. Instance flags are reset first because they
    ''' keep their values between runs.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base DoSyncData runs first, before the instance flags are cleared and before the
        ' column list and the connection are set up below.
        MyBase.DoSyncData()
        ' A run that ended through the outer Catch can leave isMoveToError True, for example when
        ' a later document in a file threw after an earlier one had failed its checks. Without
        ' this reset, the first file of the next run would go to Error.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False
        Dim SyncDateTimeStamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim tmpItemNo = 0
        Dim sCurrentFolder As String = String.Empty

        ' Rebuilds the column list before any file is read, so IsValidExcelColumns checks every
        ' file of this run against the same list.
        DoInit_ExpectedColumnList()

        ' Used by DoCalculate for the AcTax lookup and the customer record. Saving and posting
        ' open their own connections.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' Company settings are read once per run and shared by every document. DoCalculate takes
        ' the location, posting accounts, supplier e-invoice details and the e-invoice
        ' effective-date test from this object.
        Dim myCompanySetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Created once per run and passed into DoCalculate. Within this class only its
        ' EInvoiceVersion is read, once for each header.
        Dim myEInvoiceApiClient As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try
            ' Despite its name, this flag is read only after the file loop. There, True makes the
            ' run end as Failed with the "completed with errors" text. It is set by a file with
            ' missing columns, a conflicting header, a document that fails its checks, or a failed
            ' copy to Processed. Whether a source file is deleted depends on isSkipFile and
            ' isMoveToError, not on this flag.
            Dim disableFileDelete As Boolean = False
            Dim myExcelLib As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            ' curF counts the files started and MaxF is the number found. Both only feed the
            ' progress label and bar.
            Dim curF As Integer = 0
            Dim MaxF As Integer = 0

            ' Both values are copied once, so every file in this run uses the same folder and file
            ' name pattern even if the properties change during the run.
            Dim sImportPath = ImportPath
            Dim sFileFormatFileName = FileFormatFileName
            ' Error and Processed sit inside the import folder. Each is created only when a file
            ' is first moved there.
            Dim sErrorFolder As String = System.IO.Path.Combine(sImportPath, "Error")
            Dim sProcessFolder As String = System.IO.Path.Combine(sImportPath, "Processed")

            ' The search stays in the top folder, so the Error and Processed subfolders created
            ' below are not picked up again in the same or a later run.
            Dim files() As String = System.IO.Directory.GetFiles(sImportPath, sFileFormatFileName, System.IO.SearchOption.TopDirectoryOnly)

            ' Files are handled in sorted path order, so repeated runs over the same folder
            ' process files in the same sequence.
            Array.Sort(files)

            MaxF = files.Length

            ' The bar advances once per file, not per document.
            pbarMaster.Properties.Maximum = MaxF
            pbarMaster.Position = 0


            ' Each pass handles one file from start to end: the column check, then each distinct
            ' document, then a single move to Error or Processed. An exception from any document
            ' leaves this loop altogether through the outer Catch, so later files wait for the
            ' next run.
            For Each sFile As String In files

                ' The status the run ends with is assigned after the loop from disableFileDelete,
                ' or in the outer Catch. This per-file value does not decide the final result.
                SyncStatus = SyncStatusEnum.Success
                ' Set when any document in this file has conflicting header values. It keeps the
                ' source file in the import folder after the file is copied to Processed, so the
                ' file is read again on the next run.
                Dim isSkipFile As Boolean = False

                curF += 1

                tmpItemNo += 1

                ' The counts use the "n0" format, so large counts get the current culture's group
                ' separator. Under an English culture the thousandth of twelve hundred files shows
                ' as 1,000/1,200. The same text is written to the log on the next line.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", sFile, curF.ToString("n0"), MaxF.ToString("n0"))

                DoAddLog(lblProgress.Text)

                ' The bar advances when a file starts, not when it ends, so it reaches its maximum
                ' while the last file is still being processed.
                pbarMaster.Position += 1

                ' Each DoEvents lets the form repaint during the long loop.
                System.Windows.Forms.Application.DoEvents()

                Dim sbErrLog As New System.Text.StringBuilder

                ' A new reader is created for every file. Only its DatasetForProcessing is used
                ' afterwards, and from that only the first table.
                Dim myOneExcelLib As New SmartExcelLib

                myOneExcelLib.DoImportFile(sFile, True)

                Dim DtExcelForProcessFirst As DataSet = myOneExcelLib.DatasetForProcessing

                'Validate Columns List
                Dim NotFoundColumnList As New List(Of String)
                If Not IsValidExcelColumns(DtExcelForProcessFirst, NotFoundColumnList) Then
                    ' The message goes to two places. sbErrLog is shown in the task log, and
                    ' SyncErrorLog collects the run's errors. For a file missing two columns, each
                    ' holds a blank line, the heading with the file path, and then one line per
                    ' missing column name.
                    sbErrLog.AppendLine()
                    sbErrLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sFile, vbCrLf))
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sFile, vbCrLf))
                    For Each xColName In NotFoundColumnList
                        sbErrLog.AppendLine(String.Format("{0}", xColName))
                        SyncErrorLog.AppendLine(String.Format("{0}", xColName))
                    Next

                    DoAddLog(sbErrLog.ToString)

                    If Not System.IO.Directory.Exists(sErrorFolder) Then
                        System.IO.Directory.CreateDirectory(sErrorFolder)
                    End If

                    Try
                        ' The copy overwrites any earlier file of the same name in Error, and then
                        ' the source is deleted. If the delete fails, the copy stays and the
                        ' source remains in the import folder to be read again on the next run.
                        ' The failure is only added to the sync error log.
                        IO.File.Copy(sFile, System.IO.Path.Combine(sErrorFolder, IO.Path.GetFileName(sFile)), True)
                        IO.File.Delete(sFile)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", sErrorFolder, ex.Message))
                    End Try

                    ' A file with missing columns is moved to Error and none of its documents are
                    ' read. The run then ends as Failed.
                    disableFileDelete = True
                    ' Continue For skips both the document loop and the move at the end of the
                    ' loop body, because this file has already been copied to Error and deleted
                    ' above.
                    Continue For
                End If

                ' Distinct AcCusDebitNoteMID within the Excel
                Dim distinctHeaders As List(Of String) = (From row As DataRow In DtExcelForProcessFirst.Tables(0).Rows
                                                          Select row.Field(Of String)("AcCusDebitNoteMID")).Distinct().ToList()

                ' distinctHeaders holds each document number once. Field(Of String) turns a blank
                ' cell into Nothing, so all rows with no document number collapse into one entry,
                ' and maxD counts that entry as a document too.
                Dim curD As Integer = 0, maxD As Integer = distinctHeaders.Count
                ' Each document number is handled on its own. A document's lines may be spread
                ' anywhere in the sheet, because both views below select rows by number rather
                ' than by position.
                For Each CpoNo As String In distinctHeaders
                    curD += 1

                    ' The label text is also logged, so each document appears in the log with its
                    ' position in the file, for example "[2/5 documents]".
                    lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", CpoNo, curD.ToString("n0"), maxD.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    System.Windows.Forms.Application.DoEvents()

                    ' Documents already in the database are skipped and only logged. The file
                    ' still counts as processed, so re-dropping a file does not create duplicates.
                    If Not SmartIntegrationLib.IsExists_AcCusDebitNoteMID(CpoNo, myDBConnection) Then

                        DoAddLog(String.Format("Creating New Document: {0}", CpoNo))
                        System.Windows.Forms.Application.DoEvents()


                        ' Each document gets its own view over the whole first table. The filter
                        ' set below narrows it to this document's rows.
                        Dim dvMfromExcel As New DataView(DtExcelForProcessFirst.Tables(0))

                        ' The same filter is reused for the header view and the line view, so both
                        ' select the rows of this document number only.
                        Dim xCmdM As New SymeTra("[AcCusDebitNoteMID] = @DocumentNumber#s")
                        xCmdM.SetParameter("DocumentNumber", CpoNo, True)
                        ' GenerateScript turns the parameterised text into a plain filter
                        ' expression, which becomes the view's RowFilter. xCmdM is kept and reused
                        ' for the line view further down, so both views select exactly the same
                        ' rows.
                        dvMfromExcel.RowFilter = xCmdM.GenerateScript(False)

                        ' Every column here must exist in the sheet, or ToTable throws. The column
                        ' check above guarantees this as long as this list stays within
                        ' FExpectedColumnList.
                        Dim AcCusDebitNoteMColumns() As String = {
                            "AcCusDebitNoteMID",
                        "DocumentDate",
                        "TaxType",
                        "MatchDocumentNo",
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
                        "EInvoiceRegContactNumber_Buyer"
}

                        ' ToTable with distinct set to False keeps one row per sheet line. The
                        ' GroupBy below then reduces these rows to the distinct header
                        ' combinations.
                        Dim AcCusDebitNoteMDv As DataTable = dvMfromExcel.ToTable(False, AcCusDebitNoteMColumns)

                        ' Lines of one document are grouped by document number, date and
                        ' MatchDocumentNo. A document survives only if every one of its lines
                        ' agrees on all three. TaxType is a per-line column and not part of the
                        ' key, so lines with different tax types stay in one document.
                        Dim grouped = AcCusDebitNoteMDv.AsEnumerable() _
            .GroupBy(Function(row)
                         ' Key fields make the anonymous type compare by value. Two rows fall into
                         ' one group only when all three cell values are equal through
                         ' Object.Equals. Blank cells are DBNull in every row, so blanks match
                         ' each other, but a text cell and a numeric cell showing the same digits
                         ' do not match and would form two groups.
                         Return New With {
Key .AcCusDebitNoteMID = CType(row("AcCusDebitNoteMID"), Object),
Key .DocumentDate = CType(row("DocumentDate"), Object),
Key .MatchDocumentNo = CType(row("MatchDocumentNo"), Object)
}
                     End Function) _
            .Select(Function(grp) grp.First())

                        ' Each group is reduced to its first row. The buyer columns are not part
                        ' of the key, so they come from the first sheet line of the document, and
                        ' buyer values on later lines are ignored. DoSaveToDatabase later reads
                        ' the buyer values from this table's first row.
                        AcCusDebitNoteMDv = grouped.CopyToDataTable()

                        ' More than one group means the same document number carries conflicting
                        ' header values. The document is not created, and isSkipFile is set, so
                        ' this file is copied to Processed but left in the import folder. The next
                        ' run therefore reads it again, and documents already saved from it are
                        ' then skipped as existing.
                        If AcCusDebitNoteMDv.Rows.Count > 1 Then
                            DoAddLog("----------------------------------------------------------------------------------------------------")
                            DoAddLog(String.Format("Record skipped due to Duplicate AcCusDebitNoteMID within the Excel: {0}", CpoNo))
                            DoAddLog("----------------------------------------------------------------------------------------------------" + vbCrLf)
                            System.Windows.Forms.Application.DoEvents()
                            ' Here disableFileDelete only makes the run end as Failed. The file is
                            ' not sent to Error for a conflicting header. It goes to Processed
                            ' through the isSkipFile path.
                            disableFileDelete = True
                            isSkipFile = True
                        Else


                            ' After the count check this table holds at most one row, so the body
                            ' runs at most once per document. The Exit For below ends it early
                            ' when the document fails.
                            For Each AcCusDebitNoteMR As DataRow In AcCusDebitNoteMDv.Rows
                                ' These fixed customer, salesman and term values are logged only.
                                ' DoCalculate sets its own copies, so a change must be made in
                                ' both places for the log to match what is saved.
                                Dim DocumentDate As String = AcCusDebitNoteMR("DocumentDate").ToString
                                Dim CustomerCode As String = "CASH"
                                Dim SalesmanID As String = "NA"
                                Dim AcTermID As String = "CASH"
                                Dim DocumentReference As String = String.Empty
                                Dim DocumentRemark As String = String.Empty
                                Dim MatchDocumentNo As String = AcCusDebitNoteMR("MatchDocumentNo").ToString

                                DoAddLog(String.Format("Document Date: {0}", DocumentDate))
                                DoAddLog(String.Format("Customer ID : {0}", CustomerCode))
                                DoAddLog(String.Format("Salesman ID : {0}", SalesmanID))
                                DoAddLog(String.Format("AcTerm ID : {0}", AcTermID))
                                DoAddLog(String.Format("Document Reference : {0}", DocumentReference))
                                DoAddLog(String.Format("Document Remark : {0}", DocumentRemark))
                                DoAddLog(String.Format("Match Document No : {0}", MatchDocumentNo))
                                System.Windows.Forms.Application.DoEvents()

                                Dim dvMfromExcel2 As New DataView(DtExcelForProcessFirst.Tables(0))

                                ' Reusing xCmdM gives this view the same filter text as the header
                                ' view. It therefore holds every sheet row of this document,
                                ' including rows that the grouping folded into one header.
                                dvMfromExcel2.RowFilter = xCmdM.GenerateScript(False)

                                ' Line columns for this document, also required by the column
                                ' check.
                                Dim AcCusDebitNoteDColumns() As String = {
                                        "ItemRemark1",
                                        "ItemQuantity",
                                        "ItemUnitPrice",
                                        "ItemDiscountAmount",
                                        "TaxType",
                                        "ItemTaxAmount",
                                        "AcEInvoiceItemClassificationID",
                                        "MatchDocumentNo",
                                        "AcEInvoiceItemTaxTypeID",
                                        "ItemGrossTotal",
                                        "ItemTotalPrice"
                                        }

                                ' Distinct is False here too, so two identical lines in the sheet
                                ' become two separate document lines.
                                Dim AcCusDebitNoteDDv As DataTable = dvMfromExcel2.ToTable(False, AcCusDebitNoteDColumns)

                                ' Counts lines only for the log. DoCalculate numbers the same rows
                                ' again from 1 in the same order, so the logged item numbers match
                                ' the ItemNo values that are saved.
                                Dim AcCusDebitNoteDRIdx As Integer = 0

                                ' This loop only writes the lines to the log. Parsing is repeated
                                ' in DoCalculate. A non-numeric amount throws here, outside
                                ' DoCalculate's handler, and ends the run.
                                For Each AcCusDebitNoteDR As DataRow In AcCusDebitNoteDDv.Rows

                                    AcCusDebitNoteDRIdx += 1

                                    ' Stock and unit codes are blank for every line of this
                                    ' import. The log prints them empty, and DoCalculate stores
                                    ' empty values as well.
                                    Dim StockCode As String = String.Empty
                                    Dim StockUOMCode As String = String.Empty
                                    Dim ItemRemark1 As String = AcCusDebitNoteDR("ItemRemark1").ToString
                                    Dim ItemQuantity As Decimal = 0
                                    Dim ItemUnitPrice As Decimal = 0
                                    Dim ItemDiscountAmount As Decimal = 0
                                    Dim TaxType As String = AcCusDebitNoteDR("TaxType").ToString
                                    Dim TaxAmount As Decimal = 0
                                    Dim ClassificationCode As String = AcCusDebitNoteDR("AcEInvoiceItemClassificationID").ToString

                                    ' A non-numeric amount logs its message here, and DoCalculate
                                    ' fails the document on the same value.
                                    Try
                                    ' ToString of a DBNull cell is empty text, so a blank cell
                                    ' leaves the value at 0. Convert.ToDecimal takes numeric cells
                                    ' directly and parses text with the current culture's
                                    ' separators.
                                    If Not String.IsNullOrEmpty(AcCusDebitNoteDR("ItemTaxAmount").ToString) Then
                                        TaxAmount = Convert.ToDecimal(AcCusDebitNoteDR("ItemTaxAmount"))
                                    End If

                                    If Not String.IsNullOrEmpty(AcCusDebitNoteDR("ItemQuantity").ToString) Then
                                        ItemQuantity = Convert.ToDecimal(AcCusDebitNoteDR("ItemQuantity"))
                                    End If
                                    If Not String.IsNullOrEmpty(AcCusDebitNoteDR("ItemUnitPrice").ToString) Then
                                        ItemUnitPrice = Convert.ToDecimal(AcCusDebitNoteDR("ItemUnitPrice"))
                                    End If
                                    If Not String.IsNullOrEmpty(AcCusDebitNoteDR("ItemDiscountAmount").ToString) Then
                                        ItemDiscountAmount = Convert.ToDecimal(AcCusDebitNoteDR("ItemDiscountAmount"))
                                    End If
                                    Catch exLog As Exception
                                        ' Parsing stops at the first value that fails, so the
                                        ' amounts after it keep 0 in the log. For example, if
                                        ' ItemQuantity holds text, the tax amount has already been
                                        ' parsed, but quantity, price and discount all print as
                                        ' zero. Only the exception message is logged, without the
                                        ' column name.
                                        DoAddLog(exLog.Message)
                                    End Try

                                    DoAddLog(String.Format("   Item No: {0}", AcCusDebitNoteDRIdx.ToString))
                                    DoAddLog(String.Format("   Stock ID: {0}", StockCode))
                                    DoAddLog(String.Format("   UOM ID: {0}", StockUOMCode))
                                    DoAddLog(String.Format("   Item Remark 1 : {0}", ItemRemark1))
                                    ' N0 shows no decimals, so a quantity of 1.25 is logged as 1.
                                    ' The value saved later keeps its decimals. Price, discount
                                    ' and tax use N2.
                                    DoAddLog(String.Format("   Quantity : {0}", ItemQuantity.ToString("N0")))
                                    DoAddLog(String.Format("   Unit Price : {0}", ItemUnitPrice.ToString("N2")))
                                    DoAddLog(String.Format("   Discount : {0}", ItemDiscountAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Tax : {0}", TaxType))
                                    DoAddLog(String.Format("   TaxAmt : {0}", TaxAmount.ToString("N2")))
                                    DoAddLog(String.Format("   Classification : {0}", ClassificationCode))
                                    System.Windows.Forms.Application.DoEvents()

                                Next

                                ' An empty header and line list. DoCalculate replaces them through
                                ' its ByRef parameters only when every line has passed, so a
                                ' document that fails leaves these empty.
                                Dim myAcCusDebitNoteM As New AcCusDebitNoteM
                                Dim myAcCusDebitNoteD As New List(Of AcCusDebitNoteD)
                                Dim isSuccess As Boolean = False
                                Dim errMsg As String = String.Empty

                                ' errMsg receives text only when DoCalculate catches an exception.
                                ' A failed check sets isHasError and ErrorMsg instead and leaves
                                ' errMsg empty.
                                isSuccess = DoCalculate(AcCusDebitNoteMDv, AcCusDebitNoteDDv, myAcCusDebitNoteM, myAcCusDebitNoteD, myCompanySetting, myEInvoiceApiClient, errMsg)

                                ' isHasError must be tested before isSuccess. A value or tax-code
                                ' failure leaves DoCalculate through Exit Function with Result
                                ' False and errMsg still empty. Testing isSuccess first would
                                ' throw an exception with a blank message and end the whole run.
                                If isHasError Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(ErrorMsg)
                                    ' SyncErrorLog gets one line per failed document: the document
                                    ' number, a colon and the message, for example "DN001: The
                                    ' value of Item Tax Amount is incorrect. Import failed."
                                    SyncErrorLog.AppendLine(String.Format("{0}: {1}", CpoNo, ErrorMsg))
                                    disableFileDelete = True
                                    DoAddLog("----------------------------------------------------------------------------------------------------" + vbCrLf)
                                    ' The flags are cleared so the next document starts clean.
                                    ' isMoveToError stays set until the file has been moved.
                                    isHasError = False
                                    ErrorMsg = ""
                                    isMoveToError = True
                                    ' Exit For leaves only the loop over this document's single
                                    ' header row. Later documents in the same file are still
                                    ' calculated, saved and posted. isMoveToError stays True, so
                                    ' the whole file then goes to the Error folder even though
                                    ' some of its documents were saved.
                                    Exit For
                                End If

                                If isSuccess = False Then
                                    ' Any exception thrown here or after the save or posting is
                                    ' caught by the handler at the end of DoSyncData, outside the
                                    ' file loop. The run stops. The current file stays in the
                                    ' import folder, and the remaining files are not read. A date
                                    ' or amount that does not convert took the isHasError path.
                                    Throw New Exception(errMsg)
                                End If

                                lblProgress.Text = String.Format("Saving document: {0}...", CpoNo)
                                DoAddLog(lblProgress.Text)
                                System.Windows.Forms.Application.DoEvents()


                                ' Calculation, save and posting each report through their own
                                ' message variable, so the text thrown is always the one from the
                                ' step that failed.
                                Dim errMsgSave As String = String.Empty
                                ' The save is attempted only after every line has passed the
                                ' checks in DoCalculate.
                                If DoSaveToDatabase(myAcCusDebitNoteM, myAcCusDebitNoteD, errMsgSave, AcCusDebitNoteMDv) = False Then
                                    ' When the failure comes from an insert, the uncommitted
                                    ' transaction is rolled back as it is disposed, so neither the
                                    ' header nor the lines of this document are stored.
                                    Throw New Exception(errMsgSave)
                                End If

                                lblProgress.Text = String.Format("Posting document: {0}...", CpoNo)
                                DoAddLog(lblProgress.Text)
                                System.Windows.Forms.Application.DoEvents()

                                Dim errMsgPost As String = String.Empty
                                ' Posting is called only after the save has returned True, and it
                                ' is given only the document number.
                                If DoPostingTransaction(myAcCusDebitNoteM, errMsgPost) = False Then
                                    ' When posting fails, the header and lines stay in the
                                    ' database, because the save transaction was committed before
                                    ' posting was called.
                                    Throw New Exception(errMsgPost)
                                End If
                            Next

                        End If
                    Else
                        ' An existing document sets no flag. A file whose documents all exist is
                        ' therefore still copied to Processed and deleted from the import folder,
                        ' unless another document in it set isSkipFile.
                        DoAddLog(String.Format("Record skipped due to Document already exists: {0}", CpoNo))
                        System.Windows.Forms.Application.DoEvents()
                    End If
                Next


                '---------------------------------------------------------------------------------------
                'Move file to Processed Folder
                '---------------------------------------------------------------------------------------
                If isMoveToError = True Then

                    If Not System.IO.Directory.Exists(sErrorFolder) Then
                        System.IO.Directory.CreateDirectory(sErrorFolder)
                    End If

                    Try
                        ' Overwrite is on, so an earlier file of the same name in Error is
                        ' replaced by this one.
                        IO.File.Copy(sFile, System.IO.Path.Combine(sErrorFolder, IO.Path.GetFileName(sFile)), True)
                        IO.File.Delete(sFile)
                    Catch ex As Exception
                        ' A failed move only adds a line to SyncErrorLog. The source stays in the
                        ' import folder and is read again on the next run.
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", sErrorFolder, ex.Message))
                    End Try
                    ' Without this reset a later file in the same run would also go to Error,
                    ' because the flag is an instance field and not a per-file local.
                    isMoveToError = False
                Else


                    If Not System.IO.Directory.Exists(sProcessFolder) Then
                        System.IO.Directory.CreateDirectory(sProcessFolder)
                    End If

                    Try
                        ' The copy overwrites an earlier copy of the same name in Processed. A
                        ' file kept by isSkipFile is therefore copied again on every later run,
                        ' each time replacing the previous copy.
                        IO.File.Copy(sFile, System.IO.Path.Combine(sProcessFolder, IO.Path.GetFileName(sFile)), True)
                        ' With isSkipFile set, the file is copied to Processed but kept in the
                        ' import folder.
                        If isSkipFile = False Then
                            IO.File.Delete(sFile)
                        End If
                    Catch ex As Exception
                        DoAddLog(ex.Message)
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", sProcessFolder, ex.Message))
                        ' Unlike a failed move to Error, a failed move to Processed marks the run
                        ' Failed here and through disableFileDelete.
                        SyncStatus = SyncStatusEnum.Failed
                        disableFileDelete = True
                        System.Windows.Forms.Application.DoEvents()
                    End Try

                End If
            Next

            ' disableFileDelete alone decides the final status when the loop finishes. A run that
            ' finds no matching files never sets it and ends as Success.
            If disableFileDelete = False Then
                lblProgress.Text = "Process completed."
                System.Windows.Forms.Application.DoEvents()

                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."

                SyncStatus = SyncStatusEnum.Failed
                System.Windows.Forms.Application.DoEvents()

            End If

        Catch ex As Exception
            ' Reached on any exception thrown in the file loop, including failures in calculation,
            ' save or posting. The message is added to the sync error log.
            lblProgress.Text = "Process completed with errors."
            ' The status is set to Failed whatever disableFileDelete holds. ex.Message is the text
            ' thrown by the failing step, or the framework message for other errors.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            System.Windows.Forms.Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Builds one header and its lines from the sheet rows of a single document, checking every
    ''' line's amounts and tax codes. On a check failure it sets isHasError and ErrorMsg and returns
    ''' False with paramError unchanged. On an exception it returns False with the message in
    ''' paramError. The output parameters are assigned only after all lines have passed.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusDebitNoteM As DataTable, paramCusDebitNoteD As DataTable, ByRef paramAcCusDebitNoteM As AcCusDebitNoteM, ByRef paramAcCusDebitNoteD As List(Of AcCusDebitNoteD), paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        ' Result becomes True only after the header loop completes. Every Exit Function below
        ' leaves it False, which the caller reads together with isHasError.
        Dim Result As Boolean = False

        Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting

        Try

            ' A fixed user name is written as creator and editor on the header and on every line.
            Dim sCurrentUser As String = "SMART"

            ' One timestamp is taken for the whole call, so the header and all its lines share the
            ' same create and edit time.
            Dim sCurrentDateTime As Date = Now

            ' The caller passes exactly one header row. Every header row would receive all the
            ' rows in paramCusDebitNoteD, because the lines are not filtered again here.
            For Each rowExMain As DataRow In paramCusDebitNoteM.Rows

                ' Reads the task's company through Me. The local of the same name then shadows the
                ' member for the rest of this loop.
                Dim AcCompanyID As String = Me.AcCompanyID
                Dim AcCusDebitNoteMID As String = rowExMain("AcCusDebitNoteMID").ToString
                ' DocumentDate must be text in exactly dd/MM/yyyy form. A day or month without a
                ' leading zero fails. The FormatException is caught below and fails the
                ' document, and the caller sends the file to Error.
                Dim DocumentDate As Date = Date.ParseExact(rowExMain("DocumentDate").ToString, "dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)

                ' The location comes from company settings, not from the sheet, so every imported
                ' document uses the same location.
                Dim AcLocationID As String = myCompanySetting.AcLocationID

                ' Every imported document is booked to the CASH customer. The sheet has no
                ' customer column.
                Dim AcCustomerID As String = "CASH"

                Dim AcSalesmanID As String = "NA"
                Dim AcTermID As String = "CASH"
                Dim DocumentReference As String = String.Empty
                Dim DocumentRemark As String = String.Empty
                Dim MatchDocumentNo As String = rowExMain("MatchDocumentNo").ToString
                ' A blank match number is stored as "NA" in AcCusInvoiceMID.
                If String.IsNullOrEmpty(MatchDocumentNo) Then
                    MatchDocumentNo = "NA"
                End If

                '' For Each (eDR, One) Record of AcCusDebitNoteM
                Dim myAcCusDebitNoteM As New AcCusDebitNoteM
                ' Lines are collected here and returned together with the header only after the
                ' line loop finishes without an early exit.
                Dim myAcCusDebitNoteDs As New List(Of AcCusDebitNoteD)

                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient
                ' Customer details come from the fixed CASH customer. DoSaveToDatabase later
                ' replaces most buyer e-invoice fields with the sheet's values.
                Dim myAcCustomer As New AcCustomer(AcCustomerID, myConnection)

                'with Default Value
                myAcCusDebitNoteM.AcCusDebitNoteMID = AcCusDebitNoteMID
                myAcCusDebitNoteM.AcCustomerID = AcCustomerID
                myAcCusDebitNoteM.AcLocationID = AcLocationID
                ' The parsed sheet date also becomes EInvoiceDate and is the date passed to the
                ' e-invoice effective test below.
                myAcCusDebitNoteM.DocumentDate = DocumentDate

                myAcCusDebitNoteM.AcTermID = AcTermID
                myAcCusDebitNoteM.AcSalesmanID = AcSalesmanID


                ' These totals start at 0 and are replaced by sums over the lines after the line
                ' loop. Only DocumentDiscountAmount, the local discount and the two cent balances
                ' stay 0.
                myAcCusDebitNoteM.DocumentItemGrossTotal = 0
                myAcCusDebitNoteM.DocumentItemDiscountTotal = 0
                myAcCusDebitNoteM.DocumentItemTotalPrice = 0
                myAcCusDebitNoteM.DocumentDiscountType = String.Empty

                myAcCusDebitNoteM.DocumentDiscountAmount = 0
                myAcCusDebitNoteM.DocumentNetAmount = 0
                myAcCusDebitNoteM.DocumentCentBalance = 0
                myAcCusDebitNoteM.DocumentFinalAmount = 0

                ' Currency is fixed with rate 1, so every local amount equals the document amount.
                myAcCusDebitNoteM.AcCurrencyID = "USD"
                myAcCusDebitNoteM.CurrencyRate = 1

                myAcCusDebitNoteM.DocumentLocalItemTotalPrice = 0
                myAcCusDebitNoteM.DocumentLocalDiscountAmount = 0
                myAcCusDebitNoteM.DocumentLocalNetAmount = 0
                myAcCusDebitNoteM.DocumentLocalCentBalance = 0
                myAcCusDebitNoteM.DocumentLocalFinalAmount = 0

                myAcCusDebitNoteM.AcCusInvoiceMID = MatchDocumentNo

                myAcCusDebitNoteM.DocumentReason = String.Empty
                myAcCusDebitNoteM.RefDocumentNo = DocumentReference
                myAcCusDebitNoteM.DocumentRemark = DocumentRemark

                myAcCusDebitNoteM.ExtraRemark1 = String.Empty
                myAcCusDebitNoteM.ExtraRemark2 = String.Empty
                myAcCusDebitNoteM.ExtraRemark3 = String.Empty
                myAcCusDebitNoteM.ExtraRemark4 = String.Empty
                myAcCusDebitNoteM.DocumentNote = String.Empty
                ' IsCancel and the other flags below use single-letter Y or N text.
                myAcCusDebitNoteM.IsCancel = "N"
                myAcCusDebitNoteM.DocumentYourReference = String.Empty
                myAcCusDebitNoteM.ShipToRemark = String.Empty
                myAcCusDebitNoteM.ShipToShipVia = String.Empty
                ' Ship-to details are copied from the CASH customer record, not from the sheet,
                ' and the save writes them unchanged.
                myAcCusDebitNoteM.ShipToAddress1 = myAcCustomer.ShipToAddress1
                myAcCusDebitNoteM.ShipToAddress2 = myAcCustomer.ShipToAddress2
                myAcCusDebitNoteM.ShipToAddress3 = myAcCustomer.ShipToAddress3
                myAcCusDebitNoteM.ShipToAddress4 = myAcCustomer.ShipToAddress4
                myAcCusDebitNoteM.ShipToPhone1 = myAcCustomer.ShipToPhone1
                myAcCusDebitNoteM.ShipToPhone2 = myAcCustomer.ShipToPhone2
                myAcCusDebitNoteM.ShipToFax = myAcCustomer.ShipToFax
                myAcCusDebitNoteM.ShipToContact1 = myAcCustomer.ShipToContact1
                myAcCusDebitNoteM.ShipToContact2 = myAcCustomer.ShipToContact2
                myAcCusDebitNoteM.ShipToAttention = myAcCustomer.ShipToAttention

                myAcCusDebitNoteM.CreateBy = sCurrentUser
                myAcCusDebitNoteM.CreateDate = sCurrentDateTime
                myAcCusDebitNoteM.EditBy = sCurrentUser
                myAcCusDebitNoteM.EditDate = sCurrentDateTime
                ' A new row starts with Stamp 0, and the insert writes it as it stands.
                myAcCusDebitNoteM.Stamp = 0

                myAcCusDebitNoteM.AcCountryID = String.Empty

                myAcCusDebitNoteM.AcCompanyID = AcCompanyID

                ' GST is flagged off for the document. The lines still fill their with-GST columns
                ' from the AcTax rate.
                myAcCusDebitNoteM.IsEnableGST = "N"

                myAcCusDebitNoteM.DocumentItemGrossTotalWithGST = 0
                myAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST = 0

                myAcCusDebitNoteM.DocumentItemDiscountAmountWithGST = 0
                myAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST = 0

                myAcCusDebitNoteM.DocumentItemTotalPriceWithGST = 0
                myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST = 0

                myAcCusDebitNoteM.DocumentItemGSTAmount = 0
                myAcCusDebitNoteM.DocumentItemLocalGSTAmount = 0

                myAcCusDebitNoteM.DocumentLocalItemGrossTotal = 0
                myAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST = 0
                myAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = 0

                myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST = 0
                myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = 0

                ' The posting accounts for the document come from company settings. Each line
                ' later receives the sales and output-tax accounts from the same settings object.
                myAcCusDebitNoteM.AccountNoTrade = myCompanySetting.AccountNoTradeDebtorControl
                myAcCusDebitNoteM.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                myAcCusDebitNoteM.AcAccountJobID = myCompanySetting.AcAccountJobID
                myAcCusDebitNoteM.AccountNoDiscount = myCompanySetting.AccountNoSalesDiscount
                myAcCusDebitNoteM.AccountNoTax = myCompanySetting.AccountNoSalesTax

                ' With cent rounding off, both cent balance fields stay 0 and the final amount
                ' equals the net amount.
                myAcCusDebitNoteM.IsRoundCent = "N"

                myAcCusDebitNoteM.ExportDeclarationNumber = String.Empty
                myAcCusDebitNoteM.IsEnableSVT = "N"
                myAcCusDebitNoteM.IsEnableSLT = "N"

                myAcCusDebitNoteM.SSTExemptionCertNumber = String.Empty

                myAcCusDebitNoteM.AcShippingMethodID = String.Empty

                ' The e-invoice flag depends on the document date from the sheet, not on the run
                ' date.
                If myCompanySetting.IsEInvoiceMYSEffective(DocumentDate) Then
                    myAcCusDebitNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcCusDebitNoteM.IsEnableEInvoiceMYS = "N"
                End If
                ' The document enters the e-invoice flow as Open with no status. No code in this
                ' class changes these fields afterwards.
                myAcCusDebitNoteM.AcEInvoiceDocumentFlowID = "Open"
                myAcCusDebitNoteM.AcEInvoiceDocumentStatusID = String.Empty
                myAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty

                ' Every nullable date left as Nothing here is written as DBNull by
                ' DoSaveToDatabase.
                myAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom = Nothing
                myAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo = Nothing
                myAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate = Nothing

                myAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom = Nothing
                myAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo = Nothing
                myAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate = Nothing
                myAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom = Nothing
                myAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo = Nothing
                myAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom = Nothing
                myAcCusDebitNoteM.EInvoiceEligibleCancelDateTo = Nothing

                ' The document is not part of a consolidated e-invoice, so the consolidated number
                ' stays Nothing.
                myAcCusDebitNoteM.IsConsolidatedEInvoice = "N"
                myAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated = Nothing

                ''------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                'supplier Details -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                ''------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------

                myAcCusDebitNoteM.EInvoiceRegName_Supplier = myCompanySetting.EInvoiceRegName
                ' The buyer name from the customer record. DoSaveToDatabase writes the sheet's
                ' EInvoiceRegName_Buyer in its place.
                myAcCusDebitNoteM.EInvoiceRegName_Buyer = myAcCustomer.EInvoiceRegName
                ' All supplier registration details come from company settings, so every imported
                ' document carries the same supplier.
                myAcCusDebitNoteM.EInvoiceRegTIN_Supplier = myCompanySetting.EInvoiceRegTIN
                myAcCusDebitNoteM.EInvoiceRegNumber_Supplier = myCompanySetting.EInvoiceRegNumber
                myAcCusDebitNoteM.EInvoiceSupplierIsMalaysian = myCompanySetting.EInvoiceIsMalaysian
                myAcCusDebitNoteM.EInvoiceSupplierRegType = myCompanySetting.EInvoiceRegType
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC = myCompanySetting.EInvoiceRegNumber_NRIC
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT = myCompanySetting.EInvoiceRegNumber_PASSPORT
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN = myCompanySetting.EInvoiceRegNumber_BRN
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY = myCompanySetting.EInvoiceRegNumber_ARMY
                ' An empty supplier SST number is stored as "NA", and so is the tourism tax number
                ' below.
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegSSTNumber) Then
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier = myCompanySetting.EInvoiceRegSSTNumber
                Else
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(myCompanySetting.EInvoiceRegTourismTaxRegNumber) Then
                    myAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = myCompanySetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                myAcCusDebitNoteM.EInvoiceRegEmail_Supplier = myCompanySetting.EInvoiceRegEmail
                myAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier = myCompanySetting.AcEInvoiceSupplierMSICID
                myAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier = myCompanySetting.EInvoiceRegBusinessActivityDescription

                ''------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                'Customer Details -------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------
                ''------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------------


                myAcCusDebitNoteM.EInvoiceRegTIN_Buyer = myAcCustomer.EInvoiceRegTIN
                ' The registration number comes from the customer and is replaced by the sheet
                ' value at save. The buyer's Malaysian flag and type-specific numbers below stay
                ' as copied here.
                myAcCusDebitNoteM.EInvoiceRegNumber_Buyer = myAcCustomer.EInvoiceRegNumber
                myAcCusDebitNoteM.EInvoiceBuyerIsMalaysian = myAcCustomer.EInvoiceIsMalaysian
                myAcCusDebitNoteM.EInvoiceBuyerRegType = myAcCustomer.EInvoiceRegType
                myAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC = myAcCustomer.EInvoiceRegNumber_NRIC
                myAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT = myAcCustomer.EInvoiceRegNumber_PASSPORT
                myAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN = myAcCustomer.EInvoiceRegNumber_BRN
                myAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY = myAcCustomer.EInvoiceRegNumber_ARMY
                ' An empty buyer SST number becomes "NA" here. The save later writes the sheet's
                ' value instead.
                If Not String.IsNullOrEmpty(myAcCustomer.EInvoiceRegSSTNumber) Then
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer = myAcCustomer.EInvoiceRegSSTNumber
                Else
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If


                ' Replaced by the sheet's buyer email when the row is saved.
                myAcCusDebitNoteM.EInvoiceRegEmail_Buyer = myAcCustomer.EInvoiceRegEmail
                ' Supplier address lines come from company settings.
                myAcCusDebitNoteM.EInvoiceAddressLine0_Supplier = myCompanySetting.EInvoiceAddressLine0
                myAcCusDebitNoteM.EInvoiceAddressLine1_Supplier = myCompanySetting.EInvoiceAddressLine1
                myAcCusDebitNoteM.EInvoiceAddressLine2_Supplier = myCompanySetting.EInvoiceAddressLine2
                myAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier = myCompanySetting.EInvoiceAddressPostalZone
                myAcCusDebitNoteM.EInvoiceAddressCityName_Supplier = myCompanySetting.EInvoiceAddressCityName
                myAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier = myCompanySetting.AcEInvoiceAddressStateID
                myAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier = myCompanySetting.AcEInvoiceAddressCountryID

                ' All of these buyer address fields are replaced by sheet values when the row is
                ' saved, so the customer values exist only in the object returned to the caller.
                myAcCusDebitNoteM.EInvoiceAddressLine0_Buyer = myAcCustomer.EInvoiceAddressLine0
                myAcCusDebitNoteM.EInvoiceAddressLine1_Buyer = myAcCustomer.EInvoiceAddressLine1
                myAcCusDebitNoteM.EInvoiceAddressLine2_Buyer = myAcCustomer.EInvoiceAddressLine2
                myAcCusDebitNoteM.EInvoiceAddressPostalZone_Buyer = myAcCustomer.EInvoiceAddressPostalZone
                myAcCusDebitNoteM.EInvoiceAddressCityName_Buyer = myAcCustomer.EInvoiceAddressCityName
                myAcCusDebitNoteM.AcEInvoiceAddressStateID_Buyer = myAcCustomer.AcEInvoiceAddressStateID
                myAcCusDebitNoteM.AcEInvoiceAddressCountryID_Buyer = myAcCustomer.AcEInvoiceAddressCountryID

                ' The supplier contact comes from settings. The buyer contact is replaced by the
                ' sheet value at save.
                myAcCusDebitNoteM.EInvoiceRegContactNumber_Supplier = myCompanySetting.EInvoiceRegContactNumber
                myAcCusDebitNoteM.EInvoiceRegContactNumber_Buyer = myAcCustomer.EInvoiceRegContactNumber

                ' This is the only value this class takes from the e-invoice API client.
                myAcCusDebitNoteM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion
                ' A fixed document type code, the same for every imported document.
                myAcCusDebitNoteM.AcEInvoiceDocumentTypeID = "03"
                ' The e-invoice number is the sheet's document number, unchanged.
                myAcCusDebitNoteM.EInvoiceDocumentNumber = myAcCusDebitNoteM.AcCusDebitNoteMID ' Use AcCusDebitNoteMID As Invoice No for the Document Without Prefix or preFix

                myAcCusDebitNoteM.EInvoiceValidationUUID_Original = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelReason = String.Empty
                ' EInvoiceDate holds the sheet date with no time part, because ParseExact with a
                ' date-only format gives midnight.
                myAcCusDebitNoteM.EInvoiceDate = DocumentDate
                ' The date comes from the sheet and the time of day from the clock when the
                ' document is calculated.
                myAcCusDebitNoteM.EInvoiceDateTime = New Date(DocumentDate.Year, DocumentDate.Month, DocumentDate.Day, Now.Hour, Now.Minute, Now.Second)
                myAcCusDebitNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency and rate repeat the document currency fields set above.
                myAcCusDebitNoteM.AcEInvoiceCurrencyID = "USD"
                myAcCusDebitNoteM.EInvoiceCurrencyRate = 1
                myAcCusDebitNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                myAcCusDebitNoteM.EInvoiceBillingPeriodStartDate = Nothing
                myAcCusDebitNoteM.EInvoiceBillingPeriodEndDate = Nothing

                ' This document-level tax type is fixed and does not depend on the line codes.
                myAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document = "06"

                ' The per-tax-type amounts stay 0. The totals from EInvoiceTotalExcludingTax to
                ' EInvoiceTotalPayableAmount are all recomputed from the lines after the loop.
                myAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0.00
                myAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.00
                myAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0.00
                myAcCusDebitNoteM.EInvoiceTotalExcludingTax = 0.00
                myAcCusDebitNoteM.EInvoiceTotalIncludingTax = 0.00
                myAcCusDebitNoteM.EInvoiceTotalNetAmount = 0.00
                myAcCusDebitNoteM.EInvoiceTotalDiscountValue = 0.00
                myAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount = 0.00
                myAcCusDebitNoteM.EInvoiceTotalTaxAmount = 0.00
                myAcCusDebitNoteM.EInvoiceTotalPayableAmount = 0.00
                myAcCusDebitNoteM.EInvoiceRoundingAmount = 0.00
                ' Payment mode, bank account and terms are left empty, and the prepayment fields
                ' stay 0 or Nothing.
                myAcCusDebitNoteM.AcEInvoicePaymentModeID = String.Empty
                myAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                myAcCusDebitNoteM.EInvoicePaymentTerms = String.Empty
                myAcCusDebitNoteM.EInvoicePrePaymentAmount = 0.00
                myAcCusDebitNoteM.EInvoicePrePaymentDate = Nothing
                myAcCusDebitNoteM.EInvoicePrePaymentDateTime = Nothing
                myAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                myAcCusDebitNoteM.EInvoiceBillReferenceNumber = Nothing
                ' The shipping recipient is marked not applicable and billing is marked the same
                ' as shipping. The recipient fields below are empty apart from the fixed Y and BRN
                ' values.
                myAcCusDebitNoteM.EInvoiceIsShippingRecipientApplicable = "N"
                myAcCusDebitNoteM.EInvoiceIsBillingSameAsShipping = "Y"
                myAcCusDebitNoteM.EInvoiceShippingRecipientName = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine0 = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine1 = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine2 = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientAddressPostalZone = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientAddressCityName = String.Empty
                myAcCusDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient = String.Empty
                myAcCusDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientTIN = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientIsMalaysian = "Y"
                myAcCusDebitNoteM.EInvoiceShippingRecipientRegType = "BRN"
                myAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN = String.Empty
                myAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY = String.Empty
                myAcCusDebitNoteM.EInvoiceCustomsFormReferenceNumber = String.Empty
                myAcCusDebitNoteM.EInvoiceIncoterms = String.Empty
                myAcCusDebitNoteM.EInvoiceFreeTradeAgreement = String.Empty
                myAcCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter = String.Empty
                myAcCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber = String.Empty
                myAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount = 0.00
                myAcCusDebitNoteM.EInvoiceAdditionalFeeAmount = 0.00
                myAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled = "N"
                myAcCusDebitNoteM.EInvoiceOtherChargesAmount = 0.00
                myAcCusDebitNoteM.EInvoiceOtherChargesReason = String.Empty
                ' All submission, validation, retrieval and cancellation fields start as empty
                ' text, N, 0 or Nothing. No code in this class sets them afterwards.
                myAcCusDebitNoteM.EInvoiceSubmissionUUID = String.Empty
                myAcCusDebitNoteM.EInvoiceValidationUUID = String.Empty
                myAcCusDebitNoteM.EInvoiceValidationDateTime = Nothing
                myAcCusDebitNoteM.EInvoiceValidationDate = Nothing
                myAcCusDebitNoteM.EInvoiceValidationLink = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentUUID = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentIsRejected = "N"
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionRequestDate = Nothing
                myAcCusDebitNoteM.EInvoiceSubmissionRequestBy = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionRequestBody = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseDate = Nothing
                myAcCusDebitNoteM.EInvoiceSubmissionResponseBy = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseBody = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseIsError = "N"
                myAcCusDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseErrorCode = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseErrorMessage = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseErrorTarget = String.Empty
                myAcCusDebitNoteM.EInvoiceSubmissionResponseErrorDetails = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionRequestBy = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionRequestBody = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseBy = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseBody = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseIsError = "N"
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorCode = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount = 0
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0.00
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0.00
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0.00
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0.00
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime = Nothing
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason = String.Empty
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelRequestDate = Nothing
                myAcCusDebitNoteM.EInvoiceCancelRequestBy = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelRequestBody = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseDate = Nothing
                myAcCusDebitNoteM.EInvoiceCancelResponseBy = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseBody = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseIsError = "N"
                myAcCusDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseErrorCode = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseErrorMessage = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseErrorTarget = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelResponseErrorDetails = String.Empty
                ' The process tracking fields start empty, and nothing here fills them.
                myAcCusDebitNoteM.EInvoiceProcessStamp = 0
                myAcCusDebitNoteM.EInvoiceProcessName = String.Empty
                myAcCusDebitNoteM.EInvoiceProcessBy = String.Empty
                myAcCusDebitNoteM.EInvoiceProcessStartDate = Nothing
                myAcCusDebitNoteM.EInvoiceProcessEndDate = Nothing
                myAcCusDebitNoteM.EInvoiceProcessLog = String.Empty
                myAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                myAcCusDebitNoteM.EInvoiceMatchType = String.Empty
                myAcCusDebitNoteM.EInvoiceMatchDocumentNo = String.Empty
                myAcCusDebitNoteM.EInvoiceMatchReferenceNumber = String.Empty

                ' The line counter is reset for each header row, so numbering restarts at 1 for
                ' every document.
                Dim lAcCusDebitNoteDNo As Integer = 0
                ' Rows arrive in sheet order from the filtered view. Each row either becomes one
                ' line or fails the whole document.
                For Each rowExD As DataRow In paramCusDebitNoteD.Rows

                    ' Line numbers start at 1 in sheet order. The same number is used for the
                    ' display sequence.
                    lAcCusDebitNoteDNo = lAcCusDebitNoteDNo + 1 ' start with One


                    ' No stock item or unit is set, so each line is a text-only line described by
                    ' ItemRemark1.
                    Dim StockCode As String = String.Empty
                    Dim StockUOMCode As String = String.Empty
                    Dim ItemRemark1 As String = rowExD("ItemRemark1").ToString
                    Dim ItemQuantity As Decimal = 0
                    Dim ItemUnitPrice As Decimal = 0
                    Dim ItemDiscountType As String = String.Empty
                    Dim ItemDiscountAmount As Decimal = 0
                    ' IsGSTInclusive is decided from GSTPercent further down.
                    Dim IsGSTInclusive As String = "N"
                    Dim TaxPercent As Decimal = 0
                    Dim TaxTypeCode As String = rowExD("TaxType").ToString
                    ' GSTPercent is never changed in this loop, so it stays 0.
                    Dim GSTPercent As Integer = 0
                    Dim TaxAmount As Decimal = 0
                    Dim ClassificationCode As String = rowExD("AcEInvoiceItemClassificationID").ToString
                    ' The item tax type code is padded to two characters with leading zeros, so a
                    ' cell read as the number 6 compares as "06". A value already two or more
                    ' characters long is unchanged.
                    Dim TaxTypeCodeForItem As String = rowExD("AcEInvoiceItemTaxTypeID").ToString.PadLeft(2, "0"c)

                    'get TaxCode & TaxPercent from  {TaxType}
                    If rowExD.Table.Columns.IndexOf("TaxType") >= 0 Then
                        If rowExD("TaxType").ToString <> String.Empty Then
                            'check the {AcTaxID} is valid or not
                            Dim dtCheckTaxtype As New DataTable
                            ' AcTax.TaxType is mapped to a two-character code: SLT becomes '01',
                            ' SVT becomes '02', and anything else becomes 'UNKNOWN'. Only the two
                            ' known codes are compared with the line's AcEInvoiceItemTaxTypeID
                            ' below. A tax whose type maps to UNKNOWN accepts any item tax type
                            ' code.
                            Dim StrSql As String = "SELECT TaxPercent, CASE TaxType WHEN 'SLT' THEN '01' WHEN 'SVT' THEN '02' ELSE 'UNKNOWN' END AS TaxType FROM AcTax WHERE AcTaxID=@AcTaxID#s"
                            ' The resulting text is sent to the adapter as it stands. The
                            ' adapter's command has no SqlParameter attached.
                            Dim xCmd As New SymeTra(StrSql)
                            xCmd.SetParameter("AcTaxID", rowExD("TaxType").ToString, True)
                            Dim strScript As String = xCmd.GenerateScript(False)
                            ' myConnection is not opened here. Fill opens a closed connection and
                            ' closes it again afterwards.
                            Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(strScript, myConnection)
                                ' Only the first returned row is read below. If AcTax held several
                                ' rows for one AcTaxID, the first one would decide the rate.
                                da.Fill(dtCheckTaxtype)
                                System.Windows.Forms.Application.DoEvents()
                            End Using
                            ' A TaxType with no matching AcTax row rejects the whole file rather
                            ' than only this line. The flag is read by the caller.
                            If dtCheckTaxtype.Rows.Count = 0 Then
                                isHasError = True
                                ErrorMsg = "Tax Type not found in DB, Import failed."
                                Exit Function
                            End If

                            ' The lookup used the cell text as it stands, while the stored AcTaxID
                            ' is trimmed. A blank TaxType never reaches here and leaves
                            ' TaxTypeCode as the empty cell text.
                            TaxTypeCode = rowExD("TaxType").ToString.Trim
                            ' A NULL TaxPercent cannot be cast to Decimal. The
                            ' InvalidCastException reaches the Catch below and fails the document
                            ' through isHasError.
                            TaxPercent = CType(dtCheckTaxtype.Rows(0)("TaxPercent"), Decimal)
                            ' When the tax is SLT or SVT, the padded item code from the sheet must
                            ' be exactly the mapped code, or the whole file is rejected.
                            If dtCheckTaxtype.Rows(0)("TaxType") = "01" Or dtCheckTaxtype.Rows(0)("TaxType") = "02" Then
                                ' For example, a tax whose AcTax type is SLT maps to 01. A line
                                ' with AcEInvoiceItemTaxTypeID 1 then passes after padding, while
                                ' 02 fails the document.
                                If dtCheckTaxtype.Rows(0)("TaxType") <> TaxTypeCodeForItem Then
                                    isHasError = True
                                    ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                    Exit Function
                                End If
                            End If
                        Else
                            ' A line with a blank TaxType must carry item tax type code 06. After
                            ' padding, a sheet value of 6 also passes.
                            If TaxTypeCodeForItem <> "06" Then
                                isHasError = True
                                ErrorMsg = "Tax Type of AcEInvoiceItemTaxTypeID incorrect, Import failed."
                                Exit Function
                            End If
                        End If
                    End If


                    ' Blank amount cells count as 0. Non-numeric text throws and is returned
                    ' through paramError.
                    If Not String.IsNullOrEmpty(rowExD("ItemQuantity").ToString) Then
                        ItemQuantity = Convert.ToDecimal(rowExD("ItemQuantity"))
                    End If
                    If Not String.IsNullOrEmpty(rowExD("ItemUnitPrice").ToString) Then
                        ItemUnitPrice = Convert.ToDecimal(rowExD("ItemUnitPrice"))
                    End If
                    If Not String.IsNullOrEmpty(rowExD("ItemDiscountAmount").ToString) Then
                        ItemDiscountAmount = Convert.ToDecimal(rowExD("ItemDiscountAmount"))
                    End If

                    ' Because GSTPercent is 0, this branch always sets N, so ItemIsGSTInclusive is
                    ' saved as N on every line.
                    If GSTPercent = 0 Then
                        IsGSTInclusive = "N"
                    Else
                        IsGSTInclusive = "Y"
                    End If


                    ' This is read after the tax code checks, so a bad tax code fails the line
                    ' before its tax amount is parsed.
                    If Not String.IsNullOrEmpty(rowExD("ItemTaxAmount").ToString) Then
                        TaxAmount = Convert.ToDecimal(rowExD("ItemTaxAmount"))
                    End If

                    Dim ItemGrossTotal As Decimal = 0
                    If Not String.IsNullOrEmpty(rowExD("ItemGrossTotal").ToString) Then
                        ItemGrossTotal = Convert.ToDecimal(rowExD("ItemGrossTotal"))
                    End If
                    ' Gross is checked as price times quantity rounded half away from zero to 2
                    ' places, with a tolerance of 0.01. Price 3.335 by quantity 3 is 10.005, which
                    ' rounds to 10.01. A sheet value of 10.00 still passes because the difference
                    ' is exactly 0.01, which is not greater than 0.01.
                    If Math.Abs(Math.Round(ItemUnitPrice * ItemQuantity, 2, MidpointRounding.AwayFromZero) - ItemGrossTotal) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Gross Total is incorrect. Import failed."
                        Exit Function
                    End If

                    Dim ItemTotalPrice As Decimal = 0
                    If Not String.IsNullOrEmpty(rowExD("ItemTotalPrice").ToString) Then
                        ItemTotalPrice = Convert.ToDecimal(rowExD("ItemTotalPrice"))
                    End If
                    ' Line total must equal gross minus discount plus tax, rounded to 2 places,
                    ' within 0.01. Price 100, quantity 2, discount 10 and tax 11.40 give 201.40.
                    If Math.Abs(Math.Round((ItemUnitPrice * ItemQuantity - ItemDiscountAmount + TaxAmount), 2, MidpointRounding.AwayFromZero) - ItemTotalPrice) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If

                    ' Tax must equal (gross minus discount) times the rate from AcTax divided by
                    ' 100, rounded to 2 places, within 0.01. With the numbers above and a 6
                    ' percent rate, 190 times 6 / 100 gives 11.40. When TaxType is blank the rate
                    ' stays 0, so the sheet tax must be within 0.01 of zero.
                    If Math.Abs(Math.Round((ItemUnitPrice * ItemQuantity - ItemDiscountAmount) * TaxPercent / 100, 2, MidpointRounding.AwayFromZero) - TaxAmount) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Tax Amount is incorrect. Import failed."
                        Exit Function
                    End If


                    ' A line object is created only after all three value checks pass, so a
                    ' document that fails adds nothing to the list.
                    Dim myAcCusDebitNoteD As New AcCusDebitNoteD
                    'with Default Value
                    myAcCusDebitNoteD.AcCusDebitNoteDID = Guid.NewGuid().ToString
                    myAcCusDebitNoteD.AcCusDebitNoteMID = myAcCusDebitNoteM.AcCusDebitNoteMID
                    ' ItemNo and ItemDisplaySeq are both the running count: 1 for the document's
                    ' first row, 2 for the second, and so on.
                    myAcCusDebitNoteD.ItemNo = lAcCusDebitNoteDNo
                    myAcCusDebitNoteD.ItemDisplaySeq = lAcCusDebitNoteDNo
                    myAcCusDebitNoteD.AcCompanyID = AcCompanyID
                    myAcCusDebitNoteD.AcStockID = StockCode
                    myAcCusDebitNoteD.AcStockUOMID = StockUOMCode
                    myAcCusDebitNoteD.ItemUnitPrice = ItemUnitPrice
                    myAcCusDebitNoteD.ItemQuantity = ItemQuantity
                    ' The stored gross is the unrounded product, not the sheet's ItemGrossTotal.
                    ' Price 3.335 by quantity 3 is saved as 10.005 even when the sheet says 10.01.
                    ' Every total below is derived from this figure.
                    myAcCusDebitNoteD.ItemGrossTotal = ItemUnitPrice * ItemQuantity
                    ' ItemDiscountType is filled with the discount amount as text. For example 10
                    ' becomes "10", written with the current culture's decimal separator.
                    myAcCusDebitNoteD.ItemDiscountType = CStr(ItemDiscountAmount).ToString
                    myAcCusDebitNoteD.ItemDiscountAmount = ItemDiscountAmount
                    ' The line total without tax is gross minus discount, with no rounding: 200
                    ' less 10 gives 190.
                    myAcCusDebitNoteD.ItemTotalPrice = myAcCusDebitNoteD.ItemGrossTotal - myAcCusDebitNoteD.ItemDiscountAmount
                    ' A rate of 1 makes every Local amount below equal to its document amount.
                    myAcCusDebitNoteD.ItemCurrencyRate = 1
                    myAcCusDebitNoteD.ItemLocalGrossTotal = myAcCusDebitNoteD.ItemGrossTotal * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalDiscountAmount = myAcCusDebitNoteD.ItemDiscountAmount * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalTotalPrice = myAcCusDebitNoteD.ItemTotalPrice * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemRemark1 = ItemRemark1
                    myAcCusDebitNoteD.ItemRemark2 = String.Empty
                    ' Line match fields stay empty. The matched invoice number is kept only on the
                    ' header, in AcCusInvoiceMID.
                    myAcCusDebitNoteD.MatchIsActive = "N"
                    myAcCusDebitNoteD.MatchType = String.Empty
                    myAcCusDebitNoteD.MatchDocumentNo = String.Empty
                    myAcCusDebitNoteD.MatchItemNo = 0
                    myAcCusDebitNoteD.CreateBy = sCurrentUser
                    myAcCusDebitNoteD.CreateDate = sCurrentDateTime
                    myAcCusDebitNoteD.EditBy = sCurrentUser
                    myAcCusDebitNoteD.EditDate = sCurrentDateTime
                    myAcCusDebitNoteD.Stamp = 0

                    ' AcTaxID stores the trimmed TaxType code, or empty text when TaxType is
                    ' blank.
                    myAcCusDebitNoteD.AcTaxID = TaxTypeCode
                    myAcCusDebitNoteD.ItemIsGSTInclusive = IsGSTInclusive
                    myAcCusDebitNoteD.ItemIsCapitalGoods = "N"
                    ' The rate is the AcTax percent, or 0 when TaxType is blank.
                    myAcCusDebitNoteD.ItemGSTPercent = TaxPercent

                    ' The entered price and the price without GST are both the sheet price,
                    ' because IsGSTInclusive is N.
                    myAcCusDebitNoteD.ItemUnitPriceInput = myAcCusDebitNoteD.ItemUnitPrice
                    ' The with-GST unit, gross and discount amounts add the AcTax rate to the
                    ' unrounded value. A unit price of 100 at 6 percent gives 106. The with-GST
                    ' line total below instead adds the tax amount from the sheet.
                    myAcCusDebitNoteD.ItemUnitPriceWithGST = myAcCusDebitNoteD.ItemUnitPrice + myAcCusDebitNoteD.ItemUnitPrice * TaxPercent / 100
                    myAcCusDebitNoteD.ItemUnitPriceWithoutGST = myAcCusDebitNoteD.ItemUnitPrice
                    ' Gross with GST adds the rate to the unrounded gross: 200 at 6 percent gives
                    ' 212.
                    myAcCusDebitNoteD.ItemGrossTotalWithGST = myAcCusDebitNoteD.ItemGrossTotal + myAcCusDebitNoteD.ItemGrossTotal * TaxPercent / 100
                    myAcCusDebitNoteD.ItemGrossTotalWithoutGST = myAcCusDebitNoteD.ItemGrossTotal
                    ' Discount with GST is grossed up the same way: 10 at 6 percent gives 10.6.
                    myAcCusDebitNoteD.ItemDiscountAmountWithGST = myAcCusDebitNoteD.ItemDiscountAmount + myAcCusDebitNoteD.ItemDiscountAmount * TaxPercent / 100
                    myAcCusDebitNoteD.ItemDiscountAmountWithoutGST = myAcCusDebitNoteD.ItemDiscountAmount
                    ' Like the 0.01 check above, the gross minus discount plus tax, rounded to two
                    ' places, must be within 0.01 of the sheet total.
                    If Math.Abs(Math.Round(myAcCusDebitNoteD.ItemTotalPrice + TaxAmount, 2, MidpointRounding.AwayFromZero) - ItemTotalPrice) > 0.01D Then
                        isHasError = True
                        ErrorMsg = "The value of Item Total Price is incorrect. Import failed."
                        Exit Function
                    End If
                    ' Line total with GST is the line total without GST plus the sheet tax amount.
                    ' The exact check above guarantees this equals the sheet's ItemTotalPrice.
                    myAcCusDebitNoteD.ItemTotalPriceWithGST = myAcCusDebitNoteD.ItemTotalPrice + TaxAmount
                    myAcCusDebitNoteD.ItemTotalPriceWithoutGST = myAcCusDebitNoteD.ItemTotalPrice
                    ' The tax stored on the line is the sheet's ItemTaxAmount, not a recomputed
                    ' figure. The earlier check only keeps it within 0.01 of the computed tax.
                    myAcCusDebitNoteD.ItemGSTAmount = TaxAmount
                    myAcCusDebitNoteD.ItemLocalGSTAmount = TaxAmount * myAcCusDebitNoteD.ItemCurrencyRate

                    ' At rate 1 the local with-GST and without-GST figures equal the document
                    ' figures.
                    myAcCusDebitNoteD.ItemLocalGrossTotalWithGST = myAcCusDebitNoteD.ItemGrossTotalWithGST * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalGrossTotalWithoutGST = myAcCusDebitNoteD.ItemGrossTotalWithoutGST * myAcCusDebitNoteD.ItemCurrencyRate

                    myAcCusDebitNoteD.ItemLocalDiscountAmountWithGST = myAcCusDebitNoteD.ItemDiscountAmountWithGST * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalDiscountAmountWithoutGST = myAcCusDebitNoteD.ItemDiscountAmountWithoutGST * myAcCusDebitNoteD.ItemCurrencyRate

                    myAcCusDebitNoteD.ItemLocalTotalPriceWithGST = myAcCusDebitNoteD.ItemTotalPriceWithGST * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalTotalPriceWithoutGST = myAcCusDebitNoteD.ItemTotalPriceWithoutGST * myAcCusDebitNoteD.ItemCurrencyRate

                    ' The sales and output-tax accounts come from company settings and are the
                    ' same for every line.
                    myAcCusDebitNoteD.AccountNoItem = myCompanySetting.AccountNoSales
                    myAcCusDebitNoteD.AccountNoGST = myCompanySetting.AccountNoGSTOutputControl
                    myAcCusDebitNoteD.AcAccountDepartmentID = myCompanySetting.AcAccountDepartmentID
                    myAcCusDebitNoteD.AcAccountJobID = myCompanySetting.AcAccountJobID
                    myAcCusDebitNoteD.AcTariffID = String.Empty
                    myAcCusDebitNoteD.StockBarcode = String.Empty
                    myAcCusDebitNoteD.ItemRemark3 = String.Empty
                    myAcCusDebitNoteD.AcEInvoiceItemClassificationID = ClassificationCode

                    ' The e-invoice description is the first 300 characters of ItemRemark1.
                    If myAcCusDebitNoteD.ItemRemark1.Length <= 300 Then
                        myAcCusDebitNoteD.EInvoiceItemDescription = myAcCusDebitNoteD.ItemRemark1
                    Else
                        myAcCusDebitNoteD.EInvoiceItemDescription = myAcCusDebitNoteD.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price is the tax-exclusive price.
                    myAcCusDebitNoteD.EInvoiceItemUnitPrice = myAcCusDebitNoteD.ItemUnitPriceWithoutGST
                    ' The padded item tax type code is stored, so a sheet value of 6 is saved as
                    ' 06.
                    myAcCusDebitNoteD.AcEInvoiceItemTaxTypeID = TaxTypeCodeForItem
                    myAcCusDebitNoteD.EInvoiceItemTaxRate = myAcCusDebitNoteD.ItemGSTPercent
                    myAcCusDebitNoteD.EInvoiceItemTaxAmount = myAcCusDebitNoteD.ItemGSTAmount
                    myAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    myAcCusDebitNoteD.EInvoiceItemAmountExemptedFromTax = 0.00
                    ' The subtotal is the gross before discount, and the total excluding tax is
                    ' the figure after discount: 200 and 190 in the earlier example.
                    myAcCusDebitNoteD.EInvoiceItemSubTotal = myAcCusDebitNoteD.ItemGrossTotalWithoutGST
                    myAcCusDebitNoteD.EInvoiceItemTotalExcludingTax = myAcCusDebitNoteD.ItemTotalPriceWithoutGST
                    myAcCusDebitNoteD.EInvoiceItemQuantity = myAcCusDebitNoteD.ItemQuantity

                    ' The e-invoice measurement is at most 5 characters of the unit code.
                    If myAcCusDebitNoteD.AcStockUOMID.Length <= 5 Then
                        myAcCusDebitNoteD.EInvoiceItemMeasurement = myAcCusDebitNoteD.AcStockUOMID
                    Else
                        myAcCusDebitNoteD.EInvoiceItemMeasurement = myAcCusDebitNoteD.AcStockUOMID.Substring(0, 5)
                    End If


                    ' The discount is passed as an amount with a zero rate. The fee and charge
                    ' fields stay 0.
                    myAcCusDebitNoteD.EInvoiceItemDiscountRate = 0.00
                    myAcCusDebitNoteD.EInvoiceItemDiscountAmount = myAcCusDebitNoteD.ItemDiscountAmount
                    myAcCusDebitNoteD.EInvoiceItemFeeChargeRate = 0.00
                    myAcCusDebitNoteD.EInvoiceItemFeeChargeAmount = 0.00
                    myAcCusDebitNoteD.EInvoiceItemProductTariffCode = String.Empty
                    myAcCusDebitNoteD.AcEInvoiceItemOriginCountryID = String.Empty

                    ' The line is added only after every check for it has passed.
                    myAcCusDebitNoteDs.Add(myAcCusDebitNoteD)
                Next


                ' Header totals are sums over the lines built above, so the header always matches
                ' its lines.
                myAcCusDebitNoteM.DocumentItemGrossTotal = myAcCusDebitNoteDs.Sum(Function(x) x.ItemGrossTotal)
                myAcCusDebitNoteM.DocumentItemDiscountTotal = myAcCusDebitNoteDs.Sum(Function(x) x.ItemDiscountAmount)
                myAcCusDebitNoteM.DocumentItemTotalPrice = myAcCusDebitNoteDs.Sum(Function(x) x.ItemTotalPrice)
                myAcCusDebitNoteM.DocumentDiscountType = String.Empty
                myAcCusDebitNoteM.DocumentDiscountAmount = 0
                ' The net amount is the sum of line totals including tax. Lines of 190 + 11.40 and
                ' 50 + 0 give 251.40. The final, local net and local final amounts below copy this
                ' figure, because there is no document-level discount, no cent rounding, and the
                ' rate is 1.
                myAcCusDebitNoteM.DocumentNetAmount = myAcCusDebitNoteDs.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcCusDebitNoteM.DocumentCentBalance = 0
                myAcCusDebitNoteM.DocumentFinalAmount = myAcCusDebitNoteM.DocumentNetAmount
                ' Local totals are summed from the lines' local figures, which equal the document
                ' figures at rate 1.
                myAcCusDebitNoteM.DocumentLocalItemTotalPrice = myAcCusDebitNoteDs.Sum(Function(x) x.ItemLocalTotalPrice)
                myAcCusDebitNoteM.DocumentLocalDiscountAmount = 0
                myAcCusDebitNoteM.DocumentLocalNetAmount = myAcCusDebitNoteM.DocumentNetAmount
                myAcCusDebitNoteM.DocumentLocalCentBalance = 0
                myAcCusDebitNoteM.DocumentLocalFinalAmount = myAcCusDebitNoteM.DocumentNetAmount
                ' With-GST totals sum the grossed-up line figures. Lines with gross 200 at 6
                ' percent and 50 at 0 give 262.
                myAcCusDebitNoteM.DocumentItemGrossTotalWithGST = myAcCusDebitNoteDs.Sum(Function(x) x.ItemGrossTotalWithGST)
                myAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST = myAcCusDebitNoteDs.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myAcCusDebitNoteM.DocumentItemDiscountAmountWithGST = myAcCusDebitNoteDs.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST = myAcCusDebitNoteDs.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myAcCusDebitNoteM.DocumentItemTotalPriceWithGST = myAcCusDebitNoteDs.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST = myAcCusDebitNoteDs.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                myAcCusDebitNoteM.DocumentItemGSTAmount = myAcCusDebitNoteDs.Sum(Function(x) x.ItemGSTAmount)
                myAcCusDebitNoteM.DocumentItemLocalGSTAmount = myAcCusDebitNoteDs.Sum(Function(x) x.ItemLocalGSTAmount)
                myAcCusDebitNoteM.DocumentLocalItemGrossTotal = myAcCusDebitNoteDs.Sum(Function(x) x.ItemLocalGrossTotal)
                myAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST = myAcCusDebitNoteDs.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = myAcCusDebitNoteDs.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST = myAcCusDebitNoteDs.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = myAcCusDebitNoteDs.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                ' The document-level per-tax-type figures stay 0 even when lines carry tax. The
                ' exemption details change here from Nothing to empty text.
                myAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0.00
                myAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0.00
                myAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0.00
                ' With currency rate 1, the local discount total without GST equals the sum of the
                ' line discounts.
                myAcCusDebitNoteM.EInvoiceTotalDiscountValue = myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
                myAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount = 0.00
                myAcCusDebitNoteM.EInvoiceRoundingAmount = 0.00
                ' The tax total is the sum of the sheet tax amounts, 11.40 for the two example
                ' lines.
                myAcCusDebitNoteM.EInvoiceTotalTaxAmount = myAcCusDebitNoteM.DocumentItemGSTAmount
                ' The e-invoice net amount is the sum of line totals without tax: 190 and 50 give
                ' 240.
                myAcCusDebitNoteM.EInvoiceTotalNetAmount = myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                ' DocumentDiscountAmount is always 0 here, so the total excluding tax equals the
                ' sum of line totals without tax. Adding the summed line tax then gives the total
                ' including tax, which is 251.40 in the example above.
                myAcCusDebitNoteM.EInvoiceTotalExcludingTax = myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST - myAcCusDebitNoteM.DocumentDiscountAmount
                myAcCusDebitNoteM.EInvoiceTotalIncludingTax = myAcCusDebitNoteM.EInvoiceTotalExcludingTax + myAcCusDebitNoteM.DocumentItemGSTAmount
                ' Payable equals the final amount, the same 251.40 as the net amount.
                myAcCusDebitNoteM.EInvoiceTotalPayableAmount = myAcCusDebitNoteM.DocumentFinalAmount

                ' Return both Header and Detail
                paramAcCusDebitNoteM = myAcCusDebitNoteM
                paramAcCusDebitNoteD = myAcCusDebitNoteDs


            Next
            ' Also reached when the header table has no rows. The function then returns True and
            ' leaves the output parameters as the caller passed them.
            Result = True

        Catch ex As Exception
            ' A date or amount that does not convert fails the document like a check failure, so
            ' the caller sends the file to Error. Any other exception stops the run.
            If TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException Then
                isHasError = True
                ErrorMsg = ex.Message
            End If
            ' paramError is set for every exception, including those that also set isHasError. The
            ' caller tests isHasError first, so for those the message reaches the log through
            ' ErrorMsg.
            paramError = ex.Message
            Result = False
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Inserts one header and its lines through its own connection. paramAcCusDebitNoteMFromExcel
    ''' must hold at least one row, because buyer fields are read from its first row. Returns False
    ''' with the message on any failure.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusDebitNoteM As AcCusDebitNoteM, ByRef paramMyAcCusDebitNoteD As List(Of AcCusDebitNoteD), ByRef paramError As String, ByRef paramAcCusDebitNoteMFromExcel As DataTable) As Boolean

        ' Result becomes True only after the transaction has committed and the connection block
        ' has ended.
        Dim Result As Boolean = False

        Try

            ' The condition 1 = 2 returns no rows. Fill then loads only the column schema, which
            ' the SqlCommandBuilder needs in order to generate INSERT commands. Every row added
            ' below is in the Added state, so Update inserts it.
            Dim lStrSql_AcCusDebitNoteM As String = "SELECT * FROM AcCusDebitNoteM WHERE 1 = 2"
            Dim lStrSql_AcCusDebitNoteD As String = "SELECT * FROM AcCusDebitNoteD WHERE 1 = 2"

            ' This is a separate connection from myConnection. The adapters open and close it
            ' during Fill. It is opened before the inserts, which run in one transaction.
            Using lMyConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

                ' The command builders generate INSERT commands from the schema of each SELECT, so
                ' each adapter's SELECT must name only its own table.
                Dim daAcCusDebitNoteM As New SqlClient.SqlDataAdapter(lStrSql_AcCusDebitNoteM, lMyConn)
                Dim cbAcCusDebitNoteM As New SqlClient.SqlCommandBuilder(daAcCusDebitNoteM)
                Dim daAcCusDebitNoteD As New SqlClient.SqlDataAdapter(lStrSql_AcCusDebitNoteD, lMyConn)
                Dim cbAcCusDebitNoteD As New SqlClient.SqlCommandBuilder(daAcCusDebitNoteD)

                Dim AcCusDebitNoteMDT As New DataTable("AcCusDebitNoteM")
                ' Fill opens the closed connection and closes it again. It loads only the column
                ' schema, because the query returns no rows.
                daAcCusDebitNoteM.Fill(AcCusDebitNoteMDT)

                Dim AcCusDebitNoteDDT As New DataTable("AcCusDebitNoteD")
                daAcCusDebitNoteD.Fill(AcCusDebitNoteDDT)
                ' Every column name assigned below must exist in AcCusDebitNoteM. An unknown name
                ' throws ArgumentException, which is caught and returned as paramError.
                Dim drM As DataRow = AcCusDebitNoteMDT.NewRow

                ' Map properties to DataRow columns
                drM("AcCusDebitNoteMID") = paramMyAcCusDebitNoteM.AcCusDebitNoteMID
                ' Values are copied column by column from the object built by DoCalculate. The
                ' fixed customer, location and date come straight from it.
                drM("AcCustomerID") = paramMyAcCusDebitNoteM.AcCustomerID
                drM("AcLocationID") = paramMyAcCusDebitNoteM.AcLocationID
                drM("DocumentDate") = paramMyAcCusDebitNoteM.DocumentDate
                ' Empty term and salesman fall back to CASH and NA, the same values DoCalculate
                ' sets.
                drM("AcTermID") = If(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcTermID), "CASH", paramMyAcCusDebitNoteM.AcTermID)
                drM("AcSalesmanID") = If(String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcSalesmanID), "NA", paramMyAcCusDebitNoteM.AcSalesmanID)
                ' The document totals here are the line sums that DoCalculate computed.
                drM("DocumentItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentItemGrossTotal
                drM("DocumentItemDiscountTotal") = paramMyAcCusDebitNoteM.DocumentItemDiscountTotal
                drM("DocumentItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentItemTotalPrice
                drM("DocumentDiscountType") = paramMyAcCusDebitNoteM.DocumentDiscountType
                drM("DocumentDiscountAmount") = paramMyAcCusDebitNoteM.DocumentDiscountAmount
                drM("DocumentNetAmount") = paramMyAcCusDebitNoteM.DocumentNetAmount
                drM("DocumentCentBalance") = paramMyAcCusDebitNoteM.DocumentCentBalance
                drM("DocumentFinalAmount") = paramMyAcCusDebitNoteM.DocumentFinalAmount
                drM("AcCurrencyID") = paramMyAcCusDebitNoteM.AcCurrencyID
                drM("CurrencyRate") = paramMyAcCusDebitNoteM.CurrencyRate
                drM("DocumentLocalItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentLocalItemTotalPrice
                drM("DocumentLocalDiscountAmount") = paramMyAcCusDebitNoteM.DocumentLocalDiscountAmount
                drM("DocumentLocalNetAmount") = paramMyAcCusDebitNoteM.DocumentLocalNetAmount
                drM("DocumentLocalCentBalance") = paramMyAcCusDebitNoteM.DocumentLocalCentBalance
                drM("DocumentLocalFinalAmount") = paramMyAcCusDebitNoteM.DocumentLocalFinalAmount
                ' AcCusInvoiceMID carries the sheet's MatchDocumentNo, or NA when that was blank.
                drM("AcCusInvoiceMID") = paramMyAcCusDebitNoteM.AcCusInvoiceMID
                drM("DocumentReason") = paramMyAcCusDebitNoteM.DocumentReason
                drM("RefDocumentNo") = paramMyAcCusDebitNoteM.RefDocumentNo
                drM("DocumentRemark") = paramMyAcCusDebitNoteM.DocumentRemark
                drM("ExtraRemark1") = paramMyAcCusDebitNoteM.ExtraRemark1
                drM("ExtraRemark2") = paramMyAcCusDebitNoteM.ExtraRemark2
                drM("ExtraRemark3") = paramMyAcCusDebitNoteM.ExtraRemark3
                drM("ExtraRemark4") = paramMyAcCusDebitNoteM.ExtraRemark4
                drM("DocumentNote") = paramMyAcCusDebitNoteM.DocumentNote
                drM("IsCancel") = paramMyAcCusDebitNoteM.IsCancel
                drM("DocumentYourReference") = paramMyAcCusDebitNoteM.DocumentYourReference
                drM("ShipToRemark") = paramMyAcCusDebitNoteM.ShipToRemark
                drM("ShipToShipVia") = paramMyAcCusDebitNoteM.ShipToShipVia
                drM("ShipToAddress1") = paramMyAcCusDebitNoteM.ShipToAddress1
                drM("ShipToAddress2") = paramMyAcCusDebitNoteM.ShipToAddress2
                drM("ShipToAddress3") = paramMyAcCusDebitNoteM.ShipToAddress3
                drM("ShipToAddress4") = paramMyAcCusDebitNoteM.ShipToAddress4
                drM("ShipToPhone1") = paramMyAcCusDebitNoteM.ShipToPhone1
                drM("ShipToPhone2") = paramMyAcCusDebitNoteM.ShipToPhone2
                drM("ShipToFax") = paramMyAcCusDebitNoteM.ShipToFax
                drM("ShipToContact1") = paramMyAcCusDebitNoteM.ShipToContact1
                drM("ShipToContact2") = paramMyAcCusDebitNoteM.ShipToContact2
                drM("ShipToAttention") = paramMyAcCusDebitNoteM.ShipToAttention
                drM("CreateBy") = paramMyAcCusDebitNoteM.CreateBy
                drM("CreateDate") = paramMyAcCusDebitNoteM.CreateDate
                drM("EditBy") = paramMyAcCusDebitNoteM.EditBy
                drM("EditDate") = paramMyAcCusDebitNoteM.EditDate
                drM("Stamp") = paramMyAcCusDebitNoteM.Stamp
                drM("AcCountryID") = paramMyAcCusDebitNoteM.AcCountryID
                drM("AcCompanyID") = paramMyAcCusDebitNoteM.AcCompanyID
                drM("IsEnableGST") = paramMyAcCusDebitNoteM.IsEnableGST
                drM("DocumentItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithGST
                drM("DocumentItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST
                drM("DocumentItemDiscountAmountWithGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithGST
                drM("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST
                drM("DocumentItemTotalPriceWithGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithGST
                drM("DocumentItemTotalPriceWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                drM("DocumentItemGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemGSTAmount
                drM("DocumentItemLocalGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemLocalGSTAmount
                drM("DocumentLocalItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotal
                drM("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST
                drM("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                drM("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                drM("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
                drM("AccountNoTrade") = paramMyAcCusDebitNoteM.AccountNoTrade
                drM("AcAccountDepartmentID") = paramMyAcCusDebitNoteM.AcAccountDepartmentID
                drM("AcAccountJobID") = paramMyAcCusDebitNoteM.AcAccountJobID
                drM("AccountNoDiscount") = paramMyAcCusDebitNoteM.AccountNoDiscount
                drM("AccountNoTax") = paramMyAcCusDebitNoteM.AccountNoTax
                drM("IsRoundCent") = paramMyAcCusDebitNoteM.IsRoundCent
                drM("ExportDeclarationNumber") = paramMyAcCusDebitNoteM.ExportDeclarationNumber
                drM("IsEnableSVT") = paramMyAcCusDebitNoteM.IsEnableSVT
                drM("IsEnableSLT") = paramMyAcCusDebitNoteM.IsEnableSLT
                drM("SSTExemptionCertNumber") = paramMyAcCusDebitNoteM.SSTExemptionCertNumber
                drM("AcShippingMethodID") = paramMyAcCusDebitNoteM.AcShippingMethodID
                drM("IsEnableEInvoiceMYS") = paramMyAcCusDebitNoteM.IsEnableEInvoiceMYS
                drM("AcEInvoiceDocumentFlowID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentFlowID
                drM("AcEInvoiceDocumentStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentStatusID
                drM("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID


                ' Handle DateTime? (Nullable DateTime) fields
                If Not paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                Else
                    drM("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                Else
                    drM("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drM("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom
                Else
                    drM("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    drM("EInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo
                Else
                    drM("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    drM("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                Else
                    drM("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    drM("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                Else
                    drM("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    drM("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                Else
                    drM("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    drM("EInvoiceEligibleCancelDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom
                Else
                    drM("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    drM("EInvoiceEligibleCancelDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo
                Else
                    drM("EInvoiceEligibleCancelDateTo") = DBNull.Value
                End If

                drM("IsConsolidatedEInvoice") = paramMyAcCusDebitNoteM.IsConsolidatedEInvoice
                drM("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated
                drM("EInvoiceRegName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegName_Supplier
                ' Buyer e-invoice fields are written from the sheet's first header row for this
                ' document. This replaces the values DoCalculate copied from the customer record.
                ' EInvoiceBuyerIsMalaysian and the buyer NRIC, PASSPORT, BRN and ARMY numbers
                ' still come from the customer record.
                drM("EInvoiceRegName_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceRegName_Buyer")
                drM("EInvoiceRegTIN_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Supplier
                drM("EInvoiceRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Supplier
                drM("EInvoiceSupplierIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceSupplierIsMalaysian
                drM("EInvoiceSupplierRegType") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegType
                drM("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                drM("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                drM("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN
                drM("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                drM("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier
                drM("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                drM("EInvoiceRegEmail_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Supplier
                drM("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                drM("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                ' Rows(0) is the one header row left after grouping in DoSyncData, so these buyer
                ' values come from the document's first sheet line.
                drM("EInvoiceRegTIN_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceRegTIN_Buyer")
                drM("EInvoiceRegNumber_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceRegNumber_Buyer")
                ' The Malaysian flag is not a sheet column, so it keeps the customer record's
                ' value even when the sheet's buyer details differ.
                drM("EInvoiceBuyerIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceBuyerIsMalaysian
                ' The sheet's registration type is written, while the type-specific numbers below
                ' still come from the customer record.
                drM("EInvoiceBuyerRegType") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceBuyerRegType")
                drM("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                drM("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                drM("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN
                drM("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                ' The sheet value is written as it stands, without the NA substitution that
                ' DoCalculate applied to the customer's SST number.
                drM("EInvoiceRegSSTNumber_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceRegSSTNumber_Buyer")
                drM("EInvoiceRegEmail_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceRegEmail_Buyer")
                drM("EInvoiceAddressLine0_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Supplier
                drM("EInvoiceAddressLine1_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Supplier
                drM("EInvoiceAddressLine2_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Supplier
                drM("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier
                drM("EInvoiceAddressCityName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Supplier
                drM("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier
                drM("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier
                drM("EInvoiceAddressLine0_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceAddressLine0_Buyer")
                drM("EInvoiceAddressLine1_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceAddressLine1_Buyer")
                drM("EInvoiceAddressLine2_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceAddressLine2_Buyer")
                drM("EInvoiceAddressPostalZone_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceAddressPostalZone_Buyer")
                drM("EInvoiceAddressCityName_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceAddressCityName_Buyer")
                drM("AcEInvoiceAddressStateID_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("AcEInvoiceAddressStateID_Buyer")
                drM("AcEInvoiceAddressCountryID_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("AcEInvoiceAddressCountryID_Buyer")
                drM("EInvoiceRegContactNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Supplier
                drM("EInvoiceRegContactNumber_Buyer") = paramAcCusDebitNoteMFromExcel.Rows(0)("EInvoiceRegContactNumber_Buyer")
                ' EInvoiceDocumentNumber equals the sheet document number.
                drM("EInvoiceVersion") = paramMyAcCusDebitNoteM.EInvoiceVersion
                drM("AcEInvoiceDocumentTypeID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentTypeID
                drM("EInvoiceDocumentNumber") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber
                drM("EInvoiceValidationUUID_Original") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID_Original
                drM("EInvoiceCancelReason") = paramMyAcCusDebitNoteM.EInvoiceCancelReason
                drM("EInvoiceDate") = paramMyAcCusDebitNoteM.EInvoiceDate
                drM("EInvoiceDateTime") = paramMyAcCusDebitNoteM.EInvoiceDateTime
                drM("EInvoiceIssuerDigitalSignature") = paramMyAcCusDebitNoteM.EInvoiceIssuerDigitalSignature
                drM("AcEInvoiceCurrencyID") = paramMyAcCusDebitNoteM.AcEInvoiceCurrencyID
                drM("EInvoiceCurrencyRate") = paramMyAcCusDebitNoteM.EInvoiceCurrencyRate
                drM("AcEInvoiceBillingFrequencyID") = paramMyAcCusDebitNoteM.AcEInvoiceBillingFrequencyID

                If Not paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    drM("EInvoiceBillingPeriodStartDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate
                Else
                    drM("EInvoiceBillingPeriodStartDate") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    drM("EInvoiceBillingPeriodEndDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate
                Else
                    drM("EInvoiceBillingPeriodEndDate") = DBNull.Value
                End If

                ' The fixed document tax type code set in DoCalculate.
                drM("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                drM("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                drM("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                drM("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                drM("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                drM("EInvoiceTotalExcludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalExcludingTax
                drM("EInvoiceTotalIncludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalIncludingTax
                drM("EInvoiceTotalNetAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalNetAmount
                drM("EInvoiceTotalDiscountValue") = paramMyAcCusDebitNoteM.EInvoiceTotalDiscountValue
                drM("EInvoiceTotalFeeChargeAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount
                drM("EInvoiceTotalTaxAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalTaxAmount
                drM("EInvoiceTotalPayableAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalPayableAmount
                drM("EInvoiceRoundingAmount") = paramMyAcCusDebitNoteM.EInvoiceRoundingAmount
                drM("AcEInvoicePaymentModeID") = paramMyAcCusDebitNoteM.AcEInvoicePaymentModeID
                drM("EInvoiceSupplierBankAccountNumber") = paramMyAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber
                drM("EInvoicePaymentTerms") = paramMyAcCusDebitNoteM.EInvoicePaymentTerms
                drM("EInvoicePrePaymentAmount") = paramMyAcCusDebitNoteM.EInvoicePrePaymentAmount

                If Not paramMyAcCusDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
                    drM("EInvoicePrePaymentDate") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDate
                Else
                    drM("EInvoicePrePaymentDate") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    drM("EInvoicePrePaymentDateTime") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime
                Else
                    drM("EInvoicePrePaymentDateTime") = DBNull.Value
                End If

                drM("EInvoicePrePaymentReferenceNumber") = paramMyAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber
                drM("EInvoiceBillReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceBillReferenceNumber
                drM("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusDebitNoteM.EInvoiceIsShippingRecipientApplicable
                drM("EInvoiceIsBillingSameAsShipping") = paramMyAcCusDebitNoteM.EInvoiceIsBillingSameAsShipping
                drM("EInvoiceShippingRecipientName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientName
                drM("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine0
                drM("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine1
                drM("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine2
                drM("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                drM("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressCityName
                drM("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                drM("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                drM("EInvoiceShippingRecipientTIN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientTIN
                drM("EInvoiceShippingRecipientRegNumber") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber
                drM("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                drM("EInvoiceShippingRecipientRegType") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegType
                drM("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                drM("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drM("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                drM("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                drM("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormReferenceNumber
                drM("EInvoiceIncoterms") = paramMyAcCusDebitNoteM.EInvoiceIncoterms
                drM("EInvoiceFreeTradeAgreement") = paramMyAcCusDebitNoteM.EInvoiceFreeTradeAgreement
                drM("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                drM("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                drM("EInvoiceAdditionalDiscountAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount
                drM("EInvoiceAdditionalFeeAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalFeeAmount
                drM("EInvoiceOtherChargesIsEnabled") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled
                drM("EInvoiceOtherChargesAmount") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesAmount
                drM("EInvoiceOtherChargesReason") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesReason
                drM("EInvoiceSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionUUID
                drM("EInvoiceValidationUUID") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID

                If Not paramMyAcCusDebitNoteM.EInvoiceValidationDateTime Is Nothing Then
                    drM("EInvoiceValidationDateTime") = paramMyAcCusDebitNoteM.EInvoiceValidationDateTime
                Else
                    drM("EInvoiceValidationDateTime") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoiceValidationDate Is Nothing Then
                    drM("EInvoiceValidationDate") = paramMyAcCusDebitNoteM.EInvoiceValidationDate
                Else
                    drM("EInvoiceValidationDate") = DBNull.Value
                End If

                drM("EInvoiceValidationLink") = paramMyAcCusDebitNoteM.EInvoiceValidationLink
                drM("EInvoiceSubmissionDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentUUID
                drM("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                drM("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                drM("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                drM("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drM("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                drM("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails

                If Not paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    drM("EInvoiceSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate
                Else
                    drM("EInvoiceSubmissionRequestDate") = DBNull.Value
                End If

                drM("EInvoiceSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBy
                drM("EInvoiceSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBody

                If Not paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    drM("EInvoiceSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate
                Else
                    drM("EInvoiceSubmissionResponseDate") = DBNull.Value
                End If

                drM("EInvoiceSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBy
                drM("EInvoiceSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBody
                drM("EInvoiceSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseIsError
                drM("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorCode
                drM("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                drM("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                drM("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorDetails

                If Not paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    drM("EInvoiceGetSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate
                Else
                    drM("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                End If

                drM("EInvoiceGetSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBy
                drM("EInvoiceGetSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBody

                If Not paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    drM("EInvoiceGetSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate
                Else
                    drM("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                End If

                drM("EInvoiceGetSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBy
                drM("EInvoiceGetSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBody
                drM("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseIsError
                drM("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drM("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                drM("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                drM("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                drM("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails
                drM("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                drM("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount

                If Not paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                Else
                    drM("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                End If

                drM("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                drM("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                drM("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drM("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                drM("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                drM("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                drM("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drM("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drM("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drM("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drM("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName

                If Not paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                Else
                    drM("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                End If

                drM("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drM("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drM("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drM("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                drM("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus

                If Not paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                Else
                    drM("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                Else
                    drM("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                End If

                drM("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                drM("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                If Not paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    drM("EInvoiceCancelRequestDate") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate
                Else
                    drM("EInvoiceCancelRequestDate") = DBNull.Value
                End If

                drM("EInvoiceCancelRequestBy") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBy
                drM("EInvoiceCancelRequestBody") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBody

                If Not paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    drM("EInvoiceCancelResponseDate") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate
                Else
                    drM("EInvoiceCancelResponseDate") = DBNull.Value
                End If

                drM("EInvoiceCancelResponseBy") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBy
                drM("EInvoiceCancelResponseBody") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBody
                drM("EInvoiceCancelResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseIsError
                drM("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                drM("EInvoiceCancelResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorCode
                drM("EInvoiceCancelResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorMessage
                drM("EInvoiceCancelResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorTarget
                drM("EInvoiceCancelResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorDetails
                drM("EInvoiceProcessStamp") = paramMyAcCusDebitNoteM.EInvoiceProcessStamp
                drM("EInvoiceProcessName") = paramMyAcCusDebitNoteM.EInvoiceProcessName
                drM("EInvoiceProcessBy") = paramMyAcCusDebitNoteM.EInvoiceProcessBy

                If Not paramMyAcCusDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
                    drM("EInvoiceProcessStartDate") = paramMyAcCusDebitNoteM.EInvoiceProcessStartDate
                Else
                    drM("EInvoiceProcessStartDate") = DBNull.Value
                End If

                If Not paramMyAcCusDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
                    drM("EInvoiceProcessEndDate") = paramMyAcCusDebitNoteM.EInvoiceProcessEndDate
                Else
                    drM("EInvoiceProcessEndDate") = DBNull.Value
                End If

                drM("EInvoiceProcessLog") = paramMyAcCusDebitNoteM.EInvoiceProcessLog
                drM("EInvoiceSEPSelfServiceUrl") = paramMyAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl
                drM("EInvoiceMatchType") = paramMyAcCusDebitNoteM.EInvoiceMatchType
                drM("EInvoiceMatchDocumentNo") = paramMyAcCusDebitNoteM.EInvoiceMatchDocumentNo
                drM("EInvoiceMatchReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceMatchReferenceNumber

                ' Rows.Add puts the row in the Added state, which makes Update issue an INSERT for
                ' it.
                AcCusDebitNoteMDT.Rows.Add(drM)

                ' One row is inserted per line in list order. ItemNo and the GUID key come from
                ' DoCalculate.
                For Each myAcCusDebitNoteD As AcCusDebitNoteD In paramMyAcCusDebitNoteD
                    ' One detail row per line object, in list order.
                    Dim drD As DataRow = AcCusDebitNoteDDT.NewRow

                    ' Map properties to DataRow columns for AcCusDebitNoteD
                    drD("AcCusDebitNoteDID") = myAcCusDebitNoteD.AcCusDebitNoteDID
                    drD("AcCusDebitNoteMID") = myAcCusDebitNoteD.AcCusDebitNoteMID
                    drD("ItemNo") = myAcCusDebitNoteD.ItemNo
                    drD("ItemDisplaySeq") = myAcCusDebitNoteD.ItemDisplaySeq
                    drD("AcCompanyID") = myAcCusDebitNoteD.AcCompanyID
                    drD("AcStockID") = myAcCusDebitNoteD.AcStockID
                    drD("AcStockUOMID") = myAcCusDebitNoteD.AcStockUOMID
                    drD("ItemUnitPrice") = myAcCusDebitNoteD.ItemUnitPrice
                    drD("ItemQuantity") = myAcCusDebitNoteD.ItemQuantity
                    drD("ItemGrossTotal") = myAcCusDebitNoteD.ItemGrossTotal
                    ' String fields pass through If(... Is Nothing, DBNull.Value, ...), so a
                    ' Nothing value is stored as SQL NULL. DoCalculate sets most of them to empty
                    ' text, which is stored as empty text.
                    drD("ItemDiscountType") = If(myAcCusDebitNoteD.ItemDiscountType Is Nothing, DBNull.Value, myAcCusDebitNoteD.ItemDiscountType)
                    drD("ItemDiscountAmount") = myAcCusDebitNoteD.ItemDiscountAmount
                    drD("ItemTotalPrice") = myAcCusDebitNoteD.ItemTotalPrice
                    drD("ItemCurrencyRate") = myAcCusDebitNoteD.ItemCurrencyRate
                    drD("ItemLocalGrossTotal") = myAcCusDebitNoteD.ItemLocalGrossTotal
                    drD("ItemLocalDiscountAmount") = myAcCusDebitNoteD.ItemLocalDiscountAmount
                    drD("ItemLocalTotalPrice") = myAcCusDebitNoteD.ItemLocalTotalPrice
                    drD("ItemRemark1") = If(myAcCusDebitNoteD.ItemRemark1 Is Nothing, DBNull.Value, myAcCusDebitNoteD.ItemRemark1)
                    drD("ItemRemark2") = If(myAcCusDebitNoteD.ItemRemark2 Is Nothing, DBNull.Value, myAcCusDebitNoteD.ItemRemark2)
                    drD("MatchIsActive") = myAcCusDebitNoteD.MatchIsActive
                    drD("MatchType") = If(myAcCusDebitNoteD.MatchType Is Nothing, DBNull.Value, myAcCusDebitNoteD.MatchType)
                    drD("MatchDocumentNo") = If(myAcCusDebitNoteD.MatchDocumentNo Is Nothing, DBNull.Value, myAcCusDebitNoteD.MatchDocumentNo)
                    drD("MatchItemNo") = myAcCusDebitNoteD.MatchItemNo
                    drD("CreateBy") = If(myAcCusDebitNoteD.CreateBy Is Nothing, DBNull.Value, myAcCusDebitNoteD.CreateBy)
                    ' CreateDate and EditDate are nullable. .Value unwraps a value that is set,
                    ' and one that is not set becomes DBNull.
                    drD("CreateDate") = If(myAcCusDebitNoteD.CreateDate Is Nothing, DBNull.Value, myAcCusDebitNoteD.CreateDate.Value)
                    drD("EditBy") = If(myAcCusDebitNoteD.EditBy Is Nothing, DBNull.Value, myAcCusDebitNoteD.EditBy)
                    drD("EditDate") = If(myAcCusDebitNoteD.EditDate Is Nothing, DBNull.Value, myAcCusDebitNoteD.EditDate.Value)
                    drD("Stamp") = myAcCusDebitNoteD.Stamp
                    drD("AcTaxID") = If(myAcCusDebitNoteD.AcTaxID Is Nothing, DBNull.Value, myAcCusDebitNoteD.AcTaxID)
                    drD("ItemIsGSTInclusive") = myAcCusDebitNoteD.ItemIsGSTInclusive
                    drD("ItemIsCapitalGoods") = myAcCusDebitNoteD.ItemIsCapitalGoods
                    drD("ItemGSTPercent") = myAcCusDebitNoteD.ItemGSTPercent
                    drD("ItemUnitPriceInput") = myAcCusDebitNoteD.ItemUnitPriceInput
                    drD("ItemUnitPriceWithGST") = myAcCusDebitNoteD.ItemUnitPriceWithGST
                    drD("ItemUnitPriceWithoutGST") = myAcCusDebitNoteD.ItemUnitPriceWithoutGST
                    drD("ItemGrossTotalWithGST") = myAcCusDebitNoteD.ItemGrossTotalWithGST
                    drD("ItemGrossTotalWithoutGST") = myAcCusDebitNoteD.ItemGrossTotalWithoutGST
                    drD("ItemDiscountAmountWithGST") = myAcCusDebitNoteD.ItemDiscountAmountWithGST
                    drD("ItemDiscountAmountWithoutGST") = myAcCusDebitNoteD.ItemDiscountAmountWithoutGST
                    drD("ItemTotalPriceWithGST") = myAcCusDebitNoteD.ItemTotalPriceWithGST
                    drD("ItemTotalPriceWithoutGST") = myAcCusDebitNoteD.ItemTotalPriceWithoutGST
                    drD("ItemGSTAmount") = myAcCusDebitNoteD.ItemGSTAmount
                    drD("ItemLocalGSTAmount") = myAcCusDebitNoteD.ItemLocalGSTAmount
                    drD("ItemLocalGrossTotalWithGST") = myAcCusDebitNoteD.ItemLocalGrossTotalWithGST
                    drD("ItemLocalGrossTotalWithoutGST") = myAcCusDebitNoteD.ItemLocalGrossTotalWithoutGST
                    drD("ItemLocalDiscountAmountWithGST") = myAcCusDebitNoteD.ItemLocalDiscountAmountWithGST
                    drD("ItemLocalDiscountAmountWithoutGST") = myAcCusDebitNoteD.ItemLocalDiscountAmountWithoutGST
                    drD("ItemLocalTotalPriceWithGST") = myAcCusDebitNoteD.ItemLocalTotalPriceWithGST
                    drD("ItemLocalTotalPriceWithoutGST") = myAcCusDebitNoteD.ItemLocalTotalPriceWithoutGST
                    drD("AccountNoItem") = myAcCusDebitNoteD.AccountNoItem
                    drD("AccountNoGST") = myAcCusDebitNoteD.AccountNoGST
                    drD("AcAccountDepartmentID") = myAcCusDebitNoteD.AcAccountDepartmentID
                    drD("AcAccountJobID") = myAcCusDebitNoteD.AcAccountJobID
                    drD("AcTariffID") = If(myAcCusDebitNoteD.AcTariffID Is Nothing, DBNull.Value, myAcCusDebitNoteD.AcTariffID)
                    drD("StockBarcode") = If(myAcCusDebitNoteD.StockBarcode Is Nothing, DBNull.Value, myAcCusDebitNoteD.StockBarcode)
                    drD("ItemRemark3") = If(myAcCusDebitNoteD.ItemRemark3 Is Nothing, DBNull.Value, myAcCusDebitNoteD.ItemRemark3)
                    drD("AcEInvoiceItemClassificationID") = If(myAcCusDebitNoteD.AcEInvoiceItemClassificationID Is Nothing, DBNull.Value, myAcCusDebitNoteD.AcEInvoiceItemClassificationID)
                    drD("EInvoiceItemDescription") = myAcCusDebitNoteD.EInvoiceItemDescription
                    drD("EInvoiceItemUnitPrice") = myAcCusDebitNoteD.EInvoiceItemUnitPrice
                    drD("AcEInvoiceItemTaxTypeID") = myAcCusDebitNoteD.AcEInvoiceItemTaxTypeID
                    drD("EInvoiceItemTaxRate") = myAcCusDebitNoteD.EInvoiceItemTaxRate
                    drD("EInvoiceItemTaxAmount") = myAcCusDebitNoteD.EInvoiceItemTaxAmount
                    drD("EInvoiceItemTaxExemptionDetails") = If(myAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails Is Nothing, DBNull.Value, myAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails)
                    drD("EInvoiceItemAmountExemptedFromTax") = myAcCusDebitNoteD.EInvoiceItemAmountExemptedFromTax
                    drD("EInvoiceItemSubTotal") = myAcCusDebitNoteD.EInvoiceItemSubTotal
                    drD("EInvoiceItemTotalExcludingTax") = myAcCusDebitNoteD.EInvoiceItemTotalExcludingTax
                    drD("EInvoiceItemQuantity") = myAcCusDebitNoteD.EInvoiceItemQuantity
                    drD("EInvoiceItemMeasurement") = If(myAcCusDebitNoteD.EInvoiceItemMeasurement Is Nothing, DBNull.Value, myAcCusDebitNoteD.EInvoiceItemMeasurement)
                    drD("EInvoiceItemDiscountRate") = myAcCusDebitNoteD.EInvoiceItemDiscountRate
                    drD("EInvoiceItemDiscountAmount") = myAcCusDebitNoteD.EInvoiceItemDiscountAmount
                    drD("EInvoiceItemFeeChargeRate") = myAcCusDebitNoteD.EInvoiceItemFeeChargeRate
                    drD("EInvoiceItemFeeChargeAmount") = myAcCusDebitNoteD.EInvoiceItemFeeChargeAmount
                    drD("EInvoiceItemProductTariffCode") = If(myAcCusDebitNoteD.EInvoiceItemProductTariffCode Is Nothing, DBNull.Value, myAcCusDebitNoteD.EInvoiceItemProductTariffCode)
                    drD("AcEInvoiceItemOriginCountryID") = If(myAcCusDebitNoteD.AcEInvoiceItemOriginCountryID Is Nothing, DBNull.Value, myAcCusDebitNoteD.AcEInvoiceItemOriginCountryID)

                    AcCusDebitNoteDDT.Rows.Add(drD)
                Next

                ' The header is inserted before its lines. Keep this order when adding tables that
                ' refer to the header.
                lMyConn.Open()
                ' INSERT commands are generated now, after Fill has loaded the schema they are
                ' built from.
                daAcCusDebitNoteM.InsertCommand = cbAcCusDebitNoteM.GetInsertCommand()
                daAcCusDebitNoteD.InsertCommand = cbAcCusDebitNoteD.GetInsertCommand()
                ' If either Update throws, the transaction is disposed without Commit and rolled
                ' back, so a header is never stored without its lines.
                Using lMyTrans As SqlClient.SqlTransaction = lMyConn.BeginTransaction()
                    ' Commands on a connection with a pending local transaction must carry that
                    ' transaction, or SqlClient refuses to run them.
                    daAcCusDebitNoteM.InsertCommand.Transaction = lMyTrans
                    daAcCusDebitNoteD.InsertCommand.Transaction = lMyTrans
                    ' Header rows are inserted before line rows, inside the same transaction.
                    daAcCusDebitNoteM.Update(AcCusDebitNoteMDT)
                    daAcCusDebitNoteD.Update(AcCusDebitNoteDDT)
                    ' Header and lines become visible together at Commit, before posting runs on
                    ' its own connection.
                    lMyTrans.Commit()
                End Using

            End Using

            Result = True

        Catch ex As Exception
            ' The caller turns this message into an exception that ends the run.
            paramError = ex.Message
            Result = False
        End Try

        Return Result

    End Function

    ''' <summary>
    ''' Runs the posting stored procedure for one saved document. Returns False with the message on
    ''' any failure.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusDebitNoteM As AcCusDebitNoteM, ByRef paramError As String) As Boolean

        Dim Result As Boolean = False

        Try
            ' Posting runs on its own connection, opened after the save's connection has been
            ' disposed.
            Using lMyConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                lMyConn.Open()

                Dim lMyCmd As New SqlClient.SqlCommand("EXEC pfPostCusDebitNoteEInvoice @AcCusDebitNoteMID", lMyConn)

                lMyCmd.CommandType = CommandType.Text
                ' Posting may run long, so the timeout is raised to 600 seconds (10 minutes) from
                ' the 30-second default.
                lMyCmd.CommandTimeout = 600

                ' AddWithValue infers the SQL type from the .NET string, so the value is sent as
                ' NVARCHAR.
                lMyCmd.Parameters.AddWithValue("AcCusDebitNoteMID", paramMyAcCusDebitNoteM.AcCusDebitNoteMID)

                ' Errors raised inside the procedure surface as a SqlException and are caught
                ' below.
                lMyCmd.ExecuteNonQuery()

                lMyConn.Close()
            End Using

            Result = True

        Catch ex As Exception
            paramError = ex.Message
            ' The caller throws this message, which ends the run through the outer Catch in
            ' DoSyncData.
            Result = False
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Columns the sheet must contain. ToTable in DoSyncData reads the header and line columns by
    ''' name, so each of them has to be listed here.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            ' Clear is needed because the list is a field and this method runs at the start of
            ' every run. Without it the names would repeat on each run.
            .Clear()
            .Add("AcCusDebitNoteMID")
            .Add("DocumentDate")
            ' The line columns follow the two header columns.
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
            ' The buyer columns are read only by DoSaveToDatabase, from the document's first sheet
            ' line.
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
    ''' Lists every expected column missing from the first sheet table, not just the first one
    ''' found. Returns True only when none are missing. Any exception, such as a dataset with no
    ''' tables, returns False.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim IsReturn As Boolean = False
        Try
            ' Counts the misses. It equals the number of names appended to paramColumnsNotFound in
            ' this call.
            Dim NotFoundCount As Integer = 0

            For Each columnName As String In FExpectedColumnList
                ' Only the first table of the dataset is checked, which is the table DoSyncData
                ' reads.
                If dsExcelImported.Tables(0).Columns.IndexOf(columnName) < 0 Then
                    NotFoundCount += 1
                    ' Names are appended in the order of FExpectedColumnList, which is also the
                    ' order the log shows them.
                    paramColumnsNotFound.Add(columnName)
                End If
            Next

            If NotFoundCount = 0 Then
                IsReturn = True
            Else
                IsReturn = False
            End If

        Catch ex As Exception
            ' If the dataset has no tables, the first lookup throws and nothing is appended. The
            ' caller then logs the heading with no column names and moves the file to Error.
            IsReturn = False
        End Try

        Return IsReturn
    End Function
End Class
