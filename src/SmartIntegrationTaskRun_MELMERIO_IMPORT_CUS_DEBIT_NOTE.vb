Imports DevExpress.Data.Helpers
Imports ValbeRo.SmartXLSReportService
Imports Stimulsoft.Report.StiFilterParser.TokensInStrings
Imports System.Web
Imports System.Globalization

''' <summary>
''' Import task that reads debit note sheets from ImportPath. Each document number becomes one
''' AcCusDebitNoteM with its AcCusDebitNoteD lines, and each new document is saved and then posted.
''' Files with missing required columns go to Error, and handled files go to Processed.
''' </summary>
Public Class SmartIntegrationTaskRun_MELMERIO_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase


    ''' <summary>
    ''' The instance created here is replaced at the start of every DoSyncData run by one built from
    ''' myDBConnection.DBConnectionString. DoCalculate reads this field for the customer record and
    ''' for the tax query on each line. DoSyncData calls DoCalculate only after that assignment, so
    ''' it always works on the current run's connection string and never on this initial,
    ''' unconfigured instance.
    ''' </summary>
    Dim myConnection As New SqlClient.SqlConnection
    Dim colNameDocNumOri As String = "Document Number Original"

    ''' <summary>
    ''' Instance state shared by two methods. DoInit_ExpectedColumnList fills it, and
    ''' IsValidExcelColumns reads it for every file. The column check means something only after the
    ''' list has been filled in the same run, and DoSyncData does that before its file loop. A check
    ''' run against an empty list would find nothing missing and would pass any sheet.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' The trigger method goes straight to the base class. The import work of this class runs in
    ''' its DoSyncData override and in the helpers DoSyncData calls.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Only the task ID is set here. ImportPath, FileFormatFileName, AcCompanyID, myDBConnection,
    ''' the progress controls and SyncErrorLog are all read by DoSyncData, and none of them is
    ''' assigned in this constructor.
    ''' </summary>
    Public Sub New()

        ' Ties this class to its entry in IntegrationTaskEnum.
        AcIntegrationTaskMID = IntegrationTaskEnum.MELMERIO_IMPORT_CUS_DEBIT_NOTE

    End Sub

    ''' <summary>
    ''' Carries a signal from DoCalculate to DoSyncData alongside the returned value. DoCalculate
    ''' returns False for both of its failure kinds, so DoSyncData tests this flag before it tests
    ''' the result. If the two checks were swapped, a missing tax code would become an exception
    ''' that ends the whole run instead of skipping one document.
    ''' </summary>
    Private isHasError As Boolean = False
    ''' <summary>
    ''' Holds the fixed message for the missing-tax case. DoSyncData passes it to DoAddLog but does
    ''' not add it to SyncErrorLog, and then resets it to an empty string so the next document
    ''' starts with no message.
    ''' </summary>
    Private ErrorMsg As String = ""
    ''' <summary>
    ''' Set to True when a document fails its tax lookup, and cleared at the start of each run. The
    ''' file is moved to Processed at the end of its pass whether or not this flag is set.
    ''' </summary>
    Private isMoveToError As Boolean = False

    ''' <summary>
    ''' Per file: check the columns, trim the ID text, check locations and customers, add
    ''' salespeople and terms, then build, save and post each new document number. Any exception
    ''' that reaches the outer Try ends the run as Failed with the message in SyncErrorLog.
    ''' </summary>
    Protected Overrides Sub DoSyncData()

        ' The base step runs first, before the flags below are cleared and before the column list
        ' and the connection are prepared for this run.
        MyBase.DoSyncData()

        ' These flags are fields, so they are cleared at the start of every run. DoCalculate sets
        ' isHasError and ErrorMsg, and the document loop reads them.
        isHasError = False
        ErrorMsg = ""
        isMoveToError = False

        ' Raised once for each file found, before any check runs, so files that later fail their
        ' column, location or customer checks are counted too.
        Dim syncRecordCount As Integer = 0
        Dim ratio As Integer = 0
        Dim SQL As String = String.Empty
        Dim sourceUOMID As String = String.Empty

        Dim dtNow As DateTime
        dtNow = Now()

        Dim DocumentNumberNew As String = dtNow.ToString("yyyy-MM-dd HH:mm:ss.fff")

        ' Loads the required column names before any file is read, since IsValidExcelColumns is
        ' called for each file.
        DoInit_ExpectedColumnList()

        ' The field connection is used by DoCalculate for the tax lookup and the customer load. It
        ' is not opened here, and SqlDataAdapter.Fill opens and closes it for each tax query.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        '2. Reference from sub modules

        Dim MySmartCompanySystemSetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        'Set value for EInvoice Version
        Dim MySmartEInvoiceRestApiClientManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        '1. Define your variables and objects here
        Try
            ' Declared once for the whole run and never set back to False after this point. A
            ' single bad file therefore makes the run end as Failed, even when every later file
            ' imports cleanly.
            Dim isHasDuplicate As Boolean = False

            Dim MyIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)


            ' intX is the 1-based position of the current file. Together with countRecTotal it
            ' forms the progress text, so the second of five files shows as [2/5 files].
            Dim intX As Integer = 0
            Dim CountRecRead As Integer = 0
            Dim countRecTotal As Integer = 0
            ' The Error and Processed folders are built from this path, so they are subfolders of
            ' the folder being scanned.
            Dim myPath As String = ImportPath
            ' FileFormatFileName is passed to GetFiles as the search pattern, so it may contain
            ' wildcards. Every file in the import folder that matches it is treated as a debit
            ' note sheet.
            Dim myFile As String = FileFormatFileName
            Dim myErrorPath As String = System.IO.Path.Combine(myPath, "Error")
            Dim myProcessedPath As String = System.IO.Path.Combine(myPath, "Processed")

            ' If ImportPath does not exist, GetFiles throws and the outer Catch ends the run as
            ' Failed with that message in SyncErrorLog. If no file matches, the loop below never
            ' runs and the run ends as Success.
            Dim myFiles() As String = System.IO.Directory.GetFiles(myPath, myFile, System.IO.SearchOption.TopDirectoryOnly)

            ' Only the top folder is searched, so the Error and Processed folders created under
            ' ImportPath are never read again as input. Files are handled in sorted path order.
            Array.Sort(myFiles)

            ' The total is fixed before the loop starts. Files that arrive in the folder during
            ' the run are not picked up until the next run.
            countRecTotal = myFiles.Length

            ' The bar advances once per file, so its maximum is the number of files found.
            pbarMaster.Properties.Maximum = countRecTotal
            ' Reset so the bar starts empty for this run. With no files, both Maximum and Position
            ' are 0.
            pbarMaster.Position = 0

            ' For each file, SyncStatus, isHasDuplicateInFile, the dataset and the message
            ' builders start fresh. isHasDuplicate, syncRecordCount and SyncErrorLog keep
            ' accumulating across all files of the run.
            For Each myFile1 In myFiles
                ' SyncStatus is reset per file, so a file rejected for a location or customer does
                ' not skip the checks of the next file.
                SyncStatus = SyncStatusEnum.Success
                ' Decides whether the file is deleted from the import folder after it is copied to
                ' Processed. Only the duplicate-date case sets it. A document stopped by a missing
                ' tax code leaves it False, so unless a duplicate was also found, such a file is
                ' removed from the import folder like a clean one.
                Dim isHasDuplicateInFile As Boolean = False

                intX = intX + 1
                ' This counts files, not documents.
                syncRecordCount = syncRecordCount + 1 '24 Nov 2020

                ' The n0 format adds group separators according to the current culture, so under
                ' an English culture a count of 1234 shows as 1,234.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", myFile1, intX.ToString("n0"), countRecTotal.ToString("n0"))
                DoAddLog(lblProgress.Text)

                ' The position is raised before the file is read, so the bar counts a file as done
                ' as soon as its processing starts. After the last file, Position equals Maximum.
                pbarMaster.Position += 1
                ' DoEvents lets the form repaint and the log update during this long synchronous
                ' loop. The other DoEvents calls serve the same purpose.
                Application.DoEvents()

                ' Collects the column-error text for this file only. It is written to the log in a
                ' single call once all missing names have been added.
                Dim msg1 As New System.Text.StringBuilder

                Dim myExcel As New SmartExcelLib()
                ' The full path returned by GetFiles is passed in. An exception thrown while
                ' reading is not caught inside this loop. It reaches the outer Catch, ends the
                ' run, and leaves this file and every later file unread in the import folder.
                myExcel.DoImportFile(myFile1, True)

                ' ds may be Nothing or may hold no tables. In that case the trim below is skipped,
                ' IsValidExcelColumns fails inside its own Try and returns False, and the workbook
                ' is moved to Error.
                Dim ds As DataSet = myExcel.DatasetForProcessing

                ' Trimming needs at least one table. A workbook that gives no table skips this
                ' step.
                If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then

                    ' Only the first table is trimmed, checked and imported. Every later step also
                    ' reads Tables(0), so any further tables in the workbook are ignored
                    ' throughout.
                    Dim dt As DataTable = ds.Tables(0)

                    ' Only these text columns are trimmed. Document Date, Tax and the numeric
                    ' columns are left as read. Trimming happens before any lookup or distinct
                    ' list, so stray spaces around an ID do not produce a second customer,
                    ' location or document number.
                    Dim fldArr1() As String = {"Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark", "Location ID", "Document Number Orig", "Stock ID", "Item Remark 1", "UOM ID", "Classification"}

                    '24 Oct 2023
                    For Each dr As DataRow In dt.Rows

                        ' The trimmed values go only into the in-memory table, and the workbook on
                        ' disk keeps its spaces. Thirteen names are tried for every row, so a
                        ' sheet of 200 rows makes up to 2,600 lookups here.
                        For Each fld As String In fldArr1
                            ' Columns absent from the sheet and DBNull cells are skipped. The
                            ' trimmed text is written back into the same row, so every later step
                            ' sees the trimmed value.
                            If dt.Columns.Contains(fld) AndAlso Not IsDBNull(dr(fld)) Then dr(fld) = dr(fld).ToString.Trim
                        Next
                    Next

                End If

                ' A fresh list for each file, so each Error report names only the columns missing
                ' from that file.
                Dim lstOfParamColumnsNotFound As New List(Of String)

                ' A file missing a required column is logged and moved to Error.
                If Not IsValidExcelColumns(ds, lstOfParamColumnsNotFound) Then

                    ' The same text is built for DoAddLog and for SyncErrorLog. The vbCrLf puts
                    ' the file name and the heading on separate lines, and each missing column
                    ' then follows on a line of its own.
                    msg1.AppendLine()
                    msg1.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", myFile1, vbCrLf))
                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", myFile1, vbCrLf))

                    ' Names come out in the order of FExpectedColumnList, so a file missing both
                    ' Quantity and Tax lists Quantity first.
                    For Each s In lstOfParamColumnsNotFound
                        msg1.AppendLine(String.Format("{0}", s))
                        SyncErrorLog.AppendLine(String.Format("{0}", s))
                    Next

                    ' One DoAddLog call carries the whole block, so the heading and its column
                    ' names stay together in the log.
                    DoAddLog(msg1.ToString)

                    ' The Error folder is created on first use under the import folder.
                    If Not IO.Directory.Exists(myErrorPath) Then IO.Directory.CreateDirectory(myErrorPath)

                    Try
                        ' A copy with overwrite followed by a delete acts as a move that replaces
                        ' a file of the same name already in Error. File.Move on .NET Framework
                        ' throws when the target exists. If the delete fails, the file remains in
                        ' both places and the failure is written to SyncErrorLog.
                        IO.File.Copy(myFile1, IO.Path.Combine(myErrorPath, IO.Path.GetFileName(myFile1)), True)
                        IO.File.Delete(myFile1)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myErrorPath, ex.Message))
                    End Try
                    ' A column failure counts toward the run's Failed result, even though the file
                    ' itself has been dealt with by the move.
                    isHasDuplicate = True
                    ' Continue For skips the location, customer and import steps. It also skips
                    ' the status check at the end of this pass, which is why isHasDuplicate is set
                    ' directly just above.
                    Continue For
                End If

                '6 Oct 2020
                'Check for the Location

                Dim dv5 As New DataView(ds.Tables(0))
                ' Passing True to ToTable returns distinct values, so each location is queried
                ' once however many rows use it.
                Dim dt5 As DataTable = dv5.ToTable(
                     True, "Location ID" ' groupby columns
                    )

                ' Gathers this file's location messages only. Each message is also sent to
                ' DoAddLog and SyncErrorLog as soon as it is found.
                Dim msg2 As New System.Text.StringBuilder

                ' Every distinct location is checked so the log lists each missing one. Any miss
                ' marks the file Failed, the customer check and import are skipped, and the file
                ' is not moved, so it is read again on the next run.
                For Each dr5 As DataRow In dt5.Rows

                    ' The value is read after trimming, so a cell of " L01 " is checked as "L01".
                    ' A DBNull cell becomes an empty string here and is looked up as an empty ID.
                    Dim paramAcLocationID As String = dr5("Location ID").ToString

                    If Not SmartIntegrationLib.IsLocationExists(paramAcLocationID, myDBConnection) Then

                        DoAddLog(String.Format("Location ID: {0} not found.", paramAcLocationID))
                        msg2.AppendLine(String.Format("Location ID: {0} not found.", paramAcLocationID))
                        SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", paramAcLocationID))
                        ' SyncStatus is the value the next If tests, so one unknown location is
                        ' enough to stop the customer check and the import for this file. It is
                        ' set back to Success only at the top of the next file's pass.
                        SyncStatus = SyncStatusEnum.Failed

                    End If

                Next

                '19 Feb 2024
                If SyncStatus <> SyncStatusEnum.Failed Then

                    'Check for the Customer
                    Dim dv2 As New DataView(ds.Tables(0))
                    ' The distinct list means each customer is queried once.
                    Dim dt2 As DataTable = dv2.ToTable(
                         True, "Customer ID" ' groupby columns
                        )

                    ' Gathers this file's customer messages, in the same way msg2 gathers the
                    ' location ones.
                    Dim msg4 As New System.Text.StringBuilder

                    ' Customers are checked only when every location passed. An unknown customer
                    ' has the same effect as an unknown location: nothing from the file is
                    ' imported, and the file stays in the import folder.
                    For Each dr2 As DataRow In dt2.Rows

                        ' Trimmed before this point, so a cell of "C001 " is checked as "C001". A
                        ' DBNull cell becomes an empty string and is looked up as an empty ID.
                        Dim paramAcCustomerID As String = dr2("Customer ID").ToString

                        ' Each distinct customer costs one lookup through myDBConnection. The loop
                        ' does not stop at the first unknown ID, so every unknown customer appears
                        ' in the log and in SyncErrorLog.
                        If Not SmartIntegrationLib.IsExists_AcCustomerID(paramAcCustomerID, myDBConnection) Then

                            DoAddLog(String.Format("Customer ID: {0} not found.", paramAcCustomerID))
                            msg4.AppendLine(String.Format("Customer ID: {0} not found.", paramAcCustomerID))
                            SyncErrorLog.AppendLine(String.Format("Customer ID: {0} not found.", paramAcCustomerID))
                            SyncStatus = SyncStatusEnum.Failed

                        End If

                    Next

                    '19 Feb 2024

                    If SyncStatus <> SyncStatusEnum.Failed Then

                        ' Salespeople and terms are added before any document is built, so one
                        ' that is new exists by the time a header using it is saved. The lists
                        ' hold distinct values taken after trimming, so "S01 " and "S01" count
                        ' once. Empty cells appear in the list as Nothing.
                        SmartIntegrationLib.DoAddSalesmans((From row As DataRow In ds.Tables(0).Rows Select row.Field(Of String)("Salesman ID")).Distinct.ToList, myDBConnection)
                        ' Field(Of String) expects text cells. If the reader returns a numeric
                        ' type for Salesman ID, TERMS or Document Number, the cast throws
                        ' InvalidCastException. That exception reaches the outer Catch and ends
                        ' the run before any document of the file is built.
                        SmartIntegrationLib.DoAddTerms((From row As DataRow In ds.Tables(0).Rows Select row.Field(Of String)("TERMS")).Distinct.ToList, myDBConnection)

                        ' Each document number appears once, so all of its rows are handled
                        ' together.
                        Dim docNumberList As List(Of String) = (From row As DataRow In ds.Tables(0).Rows Select row.Field(Of String)("Document Number")).Distinct.ToList

                        ' These counters drive the document progress text, such as [3/10
                        ' documents], and restart for each file.
                        Dim currentCount As Integer = 0
                        Dim TotalCount As Integer = docNumberList.Count

                        ' Each pass handles one document number. An exception thrown inside ends
                        ' the run, but documents of this file that were already saved and posted
                        ' stay in the database and are skipped as existing on the next run.
                        For Each docNo In docNumberList

                            currentCount += 1

                            lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", docNo, currentCount.ToString("n0"), TotalCount.ToString("n0"))
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()


                            ' Only document numbers not yet in the database are created. When a
                            ' file left in the import folder is read again, its saved documents
                            ' are skipped instead of being created twice.
                            If Not SmartIntegrationLib.IsExists_AcCusDebitNoteMID(docNo, myDBConnection) Then

                                ' Logged before the header is built, so the log shows the number
                                ' even when the document is then skipped for a duplicate date or a
                                ' tax error.
                                DoAddLog(String.Format("Creating New Document: {0}", docNo))
                                Application.DoEvents()

                                ' The view covers the whole sheet. Only its RowFilter narrows it
                                ' to this document number.
                                Dim DvAcCusDebitNoteM As DataView = New DataView(ds.Tables(0))
                                ' The same filter string is applied to the detail view below, so
                                ' the header and its lines are drawn from exactly the same rows of
                                ' the sheet.
                                Dim myCmd1 As New SymeTra("[Document Number] = @DocumentNumber#s")
                                myCmd1.SetParameter("DocumentNumber", docNo, True)
                                DvAcCusDebitNoteM.RowFilter = myCmd1.GenerateScript(False)

                                ' ToTable throws if any listed column is absent from the sheet.
                                ' Every one of these is checked by IsValidExcelColumns.
                                Dim fldArr() As String = {"Document Date", "Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Remark", "Location ID", "Document Number Orig"}

                                ' Passing False keeps every matching row, including exact repeats.
                                ' The GroupBy below decides which rows count as one header. The
                                ' column list also narrows the header table to header fields only.
                                Dim dtAcCusDebitNoteM As DataTable = DvAcCusDebitNoteM.ToTable(False, fldArr)

                                ' The enumerable wrapper lets the LINQ GroupBy run over the
                                ' DataTable rows.
                                Dim enuDr As EnumerableRowCollection(Of DataRow) = dtAcCusDebitNoteM.AsEnumerable

                                ' Grouping on Document Date and Document Number leaves one header
                                ' row per distinct date of this document number. Because the view
                                ' is already filtered to one number, more than one group means the
                                ' same number carries two different Document Date values in the
                                ' sheet, and the whole document is skipped. Rows that differ only
                                ' in customer, terms, remark or other header columns still
                                ' collapse to one group, and the first such row supplies every
                                ' header value.
                                dtAcCusDebitNoteM = enuDr.GroupBy(Function(row) New With {Key .DocumentDate = row.Item("Document Date"), Key .DocumentNumber = row.Item("Document Number")}).Select(Function(grp) grp.First).CopyToDataTable

                                ' Skipping a document keeps this file in the import folder and
                                ' makes the run end as Failed.
                                If dtAcCusDebitNoteM.Rows.Count > 1 Then
                                    ' The separator lines frame the skip message so it stands out
                                    ' among the log entries for each document.
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(String.Format("Record skipped due to Duplicate Document Number within the Excel: {0}", docNo))
                                    DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                    Application.DoEvents()

                                    isHasDuplicate = True
                                    isHasDuplicateInFile = True
                                Else

                                    ' CopyToDataTable throws on an empty sequence, so reaching
                                    ' this branch means exactly one header row is left. The body
                                    ' therefore runs once per document, and DoCalculate receives a
                                    ' one-row header table.
                                    For Each drx As DataRow In dtAcCusDebitNoteM.Rows
                                        ' These values are read only for the log. DoCalculate
                                        ' reads the same header row again to build the document.
                                        Dim myDate As String = drx("Document Date").ToString
                                        Dim myCustomerID As String = drx("Customer ID").ToString
                                        Dim mySalesmanID As String = drx("Salesman ID").ToString
                                        Dim myTermID As String = drx("TERMS").ToString
                                        Dim myDocumentReference As String = drx("Document Reference").ToString
                                        Dim myDocumentRemark As String = drx("Document Remark").ToString
                                        Dim myDocumentNumberOriginal As String = drx("Document Number Orig").ToString

                                        DoAddLog(String.Format("Document Date: {0}", myDate))
                                        DoAddLog(String.Format("Customer ID : {0}", myCustomerID))
                                        DoAddLog(String.Format("Salesman ID : {0}", mySalesmanID))
                                        DoAddLog(String.Format("AcTerm ID : {0}", myTermID))
                                        DoAddLog(String.Format("Document Reference : {0}", myDocumentReference))
                                        DoAddLog(String.Format("Document Remark : {0}", myDocumentRemark))
                                        DoAddLog(String.Format("Document Number Original : {0}", myDocumentNumberOriginal))

                                        Application.DoEvents()

                                        ' A second view over the whole sheet, independent of the
                                        ' header view, so it can select a different column list.
                                        Dim DvAcCusDebitNoteD As DataView = New DataView(ds.Tables(0))
                                        ' The filter is reused so the lines match the header's
                                        ' document number.
                                        DvAcCusDebitNoteD.RowFilter = myCmd1.GenerateScript(False)

                                        ' Every column listed here is in FExpectedColumnList, so
                                        ' a sheet without one is moved to Error before this point.
                                        Dim fldArr2() As String = {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification"}
                                        ' Passing False keeps every line, repeats included, so two
                                        ' identical sheet rows become two lines of the document.
                                        ' No Sort is set, so the lines follow the row order of the
                                        ' sheet table.
                                        Dim dtAcCusDebitNoteD As DataTable = DvAcCusDebitNoteD.ToTable(False, fldArr2)

                                        ' Numbers the logged lines from 1. DoCalculate keeps its
                                        ' own counter for ItemNo, and that counter follows the
                                        ' same row order.
                                        Dim myDebitNoteCounterD As Integer = 0

                                        ' This loop only writes the lines to the log, and
                                        ' DoCalculate parses the same cells again. An empty
                                        ' numeric cell counts as 0. A cell whose text is not a
                                        ' number makes Convert.ToDecimal throw here, outside
                                        ' DoCalculate's Try, which ends the whole run.
                                        For Each innerdr As DataRow In dtAcCusDebitNoteD.Rows

                                            myDebitNoteCounterD = myDebitNoteCounterD + 1

                                            Dim parStockID As String = innerdr("Stock ID").ToString
                                            Dim parUomID As String = innerdr("UOM ID").ToString
                                            Dim myRemark As String = innerdr("Item Remark 1").ToString

                                            Dim parQty As Decimal = 0
                                            Dim parUnitPrice As Decimal = 0
                                            Dim parDiscAmt As Decimal = 0
                                            Dim myTaxID As String = innerdr("Tax").ToString

                                            Dim parTaxAmt As Decimal = 0
                                            Dim parAmt As Decimal = 0
                                            Dim parClassification As String = innerdr("Classification").ToString

                                            ' A non-numeric TaxInclusive cell makes this
                                            ' conversion throw, in the same way as the other
                                            ' numeric cells.
                                            If Not String.IsNullOrEmpty(innerdr("TaxInclusive").ToString) Then Dim amtTaxInclusive As Decimal = Convert.ToDecimal(innerdr("TaxInclusive"))
                                            If Not String.IsNullOrEmpty(innerdr("TaxAmt").ToString) Then parTaxAmt = Convert.ToDecimal(innerdr("TaxAmt"))
                                            ' When the Quantity cell is empty, parQty stays 0. The
                                            ' logged quantity is then 0, and DoCalculate computes
                                            ' a gross of 0 for that line.
                                            If Not String.IsNullOrEmpty(innerdr("Quantity").ToString) Then parQty = Convert.ToDecimal(innerdr("Quantity"))
                                            If Not String.IsNullOrEmpty(innerdr("Unit Price").ToString) Then parUnitPrice = Convert.ToDecimal(innerdr("Unit Price"))
                                            If Not String.IsNullOrEmpty(innerdr("Discount").ToString) Then parDiscAmt = Convert.ToDecimal(innerdr("Discount"))
                                            If Not String.IsNullOrEmpty(innerdr("Amount").ToString) Then parAmt = Convert.ToDecimal(innerdr("Amount"))


                                            ' Each line is logged indented under its header, so
                                            ' the log groups lines by document.
                                            DoAddLog(String.Format("   Item No: {0}", myDebitNoteCounterD.ToString))
                                            DoAddLog(String.Format("   Stock ID: {0}", parStockID))
                                            DoAddLog(String.Format("   UOM ID: {0}", parUomID))
                                            DoAddLog(String.Format("   Item Remark 1 : {0}", myRemark))
                                            ' Quantity is logged with N0, so fractional quantities
                                            ' appear rounded in the log only. The value stored
                                            ' keeps its decimals.
                                            DoAddLog(String.Format("   Quantity : {0}", parQty.ToString("N0")))
                                            DoAddLog(String.Format("   Unit Price : {0}", parUnitPrice.ToString("N2")))
                                            DoAddLog(String.Format("   Discount : {0}", parDiscAmt.ToString("N2")))
                                            DoAddLog(String.Format("   Tax : {0}", myTaxID))
                                            DoAddLog(String.Format("   TaxAmt : {0}", parTaxAmt.ToString("N2")))
                                            DoAddLog(String.Format("   Amount : {0}", parAmt.ToString("N2")))
                                            DoAddLog(String.Format("   Classification : {0}", parClassification))
                                            Application.DoEvents()

                                        Next

                                        ' A new header and a new line list are made for every
                                        ' header row, so nothing from the previous document can be
                                        ' carried into this one.
                                        Dim myAcCusDebitNoteM As New ValbeRo.EldeNix.DynaMod.Models.AcCusDebitNoteM

                                        Dim myAcCusDebitNoteDList As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusDebitNoteD)

                                        ' IsReady starts False and paramError empty. DoCalculate
                                        ' sets paramError only when its Catch runs.
                                        Dim IsReady As Boolean = False
                                        Dim paramError As String = String.Empty

                                        ' The company setting and the e-invoice client objects are
                                        ' built once per run and passed to every document. All
                                        ' documents of the run therefore share the same settings
                                        ' and the same e-invoice version.
                                        IsReady = DoCalculate(dtAcCusDebitNoteM, dtAcCusDebitNoteD, myAcCusDebitNoteM, myAcCusDebitNoteDList, MySmartCompanySystemSetting, MySmartEInvoiceRestApiClientManager, paramError)

                                        ' isHasError is set only inside DoCalculate, when a line's
                                        ' tax code has no AcTax row. This document is then neither
                                        ' saved nor posted. The flag and message are cleared so
                                        ' the next document starts clean. Exit For leaves only the
                                        ' loop over this header row, so processing continues with
                                        ' the next document number, and the file is still moved to
                                        ' Processed at the end.
                                        If isHasError Then
                                            DoAddLog("----------------------------------------------------------------------------------------------------")
                                            DoAddLog(ErrorMsg)
                                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                            isHasError = False
                                            ErrorMsg = ""
                                            isMoveToError = True
                                            isHasDuplicate = True

                                            Exit For
                                        End If

                                        If Not IsReady Then
                                            ' DoCalculate returns False without setting isHasError
                                            ' when something other than a missing tax code throws,
                                            ' such as a Document Date not in yyyy-MM-dd form or a
                                            ' non-numeric amount. The exception raised here is
                                            ' caught only by the outer Try of DoSyncData. That
                                            ' stops the whole run: later documents and files are
                                            ' not processed, and the current file stays in the
                                            ' import folder.
                                            Throw New Exception(paramError)
                                        End If

                                        ' The label switches to the save step, so if the database
                                        ' write stalls, the label shows which document it is on.
                                        lblProgress.Text = String.Format("Saving document: {0}...", docNo)
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()

                                        ' DoSaveToDatabase fills this only on its False path,
                                        ' which is the only case in which it is read.
                                        Dim errMsg1 As String = String.Empty

                                        ' The save runs before posting because posting is given
                                        ' only the document ID. If posting then fails, the
                                        ' exception ends the run with this document already saved.
                                        ' On any later run this number is skipped as already
                                        ' existing, so the posting step is not retried from here.
                                        If Not DoSaveToDatabase(myAcCusDebitNoteM, myAcCusDebitNoteDList, errMsg1, dtAcCusDebitNoteM) Then
                                            ' The outer Catch writes this message to SyncErrorLog.
                                            ' The file is not moved, so it is read again on the
                                            ' next run, and the documents saved before this one
                                            ' are then skipped as existing.
                                            Throw New Exception(errMsg1)
                                        End If

                                        lblProgress.Text = String.Format("Posting document: {0}...", docNo)
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()

                                        ' Filled by DoPostingTransaction only when the posting
                                        ' throws or times out.
                                        Dim errMsg2 As String = String.Empty

                                        If Not DoPostingTransaction(myAcCusDebitNoteM, errMsg2) Then
                                            Throw New Exception(errMsg2)
                                        End If


                                    Next

                                End If

                            Else
                                ' An existing document is left as it is. Its rows in this file are
                                ' neither compared nor merged.
                                DoAddLog(String.Format("Record skipped due to Document already exists: {0}", docNo))
                                Application.DoEvents()
                            End If

                        Next

                        ' The Processed folder is created on first use. The copy overwrites a file
                        ' of the same name already there.
                        If Not IO.Directory.Exists(myProcessedPath) Then IO.Directory.CreateDirectory(myProcessedPath)

                        ' Errors from both the copy and the delete are caught here. A file locked
                        ' by another program therefore marks only this file as Failed and does not
                        ' end the run.
                        Try
                            'Move file to Processed
                            IO.File.Copy(myFile1, IO.Path.Combine(myProcessedPath, IO.Path.GetFileName(myFile1)), True)

                            ' When any duplicate was found, the file is copied to Processed but
                            ' left in the import folder, so it is read again on the next run. Its
                            ' saved documents are then skipped as existing, and only the
                            ' duplicates are met again.
                            If Not isHasDuplicateInFile Then
                                ' The delete runs only after the copy has succeeded. If the copy
                                ' throws, the file stays in the import folder and nothing is
                                ' copied.
                                IO.File.Delete(myFile1)
                            End If

                        Catch ex As Exception
                            ' The message goes to DoAddLog as it stands, and to SyncErrorLog with
                            ' the target folder named.
                            DoAddLog(ex.Message)
                            SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", myProcessedPath, ex.Message))
                            ' A failed move marks this file as Failed, and the check after this
                            ' branch turns that into a Failed run. Documents already saved from
                            ' the file stay saved.
                            SyncStatus = SyncStatusEnum.Failed
                            Application.DoEvents()
                        End Try

                    End If

                End If
                ' Picks up the Failed status left by the location, customer or move steps. A file
                ' rejected for its columns never reaches this check, because of its Continue For.
                If SyncStatus = SyncStatusEnum.Failed Then isHasDuplicate = True
            Next

            ' The final status depends only on isHasDuplicate. Besides a duplicate document, it is
            ' set by a missing tax code and by any file rejected for its columns or for an unknown
            ' location or customer.
            If Not isHasDuplicate Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                ' When no files are found, the loop never assigns SyncStatus, so this assignment
                ' is what sets Success for an empty import folder.
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                ' The run is Failed even when the last file imported cleanly, because
                ' isHasDuplicate carries the result of every file.
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Reached for any exception thrown out of the loop, including save and posting
            ' failures. Only ex.Message is kept in SyncErrorLog. Documents already saved and
            ' posted, and files already moved, are not undone.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Builds one AcCusDebitNoteM and its lines from a single header row and that document's detail
    ''' rows. It returns True on success. It returns False with isHasError and ErrorMsg set when a
    ''' tax code has no AcTax row, or False with paramError set when anything else throws. The
    ''' outputs are assigned only after a header and all its lines are built, so on failure the
    ''' caller's empty objects are left as they were.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCusDebitNoteM As DataTable, paramCusDebitNoteD As DataTable,
                             ByRef paramAcCusDebitNoteM As ValbeRo.EldeNix.DynaMod.Models.AcCusDebitNoteM,
                             ByRef paramAcCusDebitNoteD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusDebitNoteD), paramCompanySetting As SmartCompanySystemSetting,
                             paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager,
                             ByRef paramError As String) As Boolean

        ' Stays False unless the loop over the header rows runs to the end.
        Dim myResult As Boolean = False

        ' The early Return for a missing tax code leaves this Try without passing through the
        ' Catch. paramError therefore stays empty in that case, and only isHasError and ErrorMsg
        ' carry the reason.
        Try

            ' The same user name and a single timestamp go to the header and to every line, so
            ' CreateDate and EditDate are identical across the whole document.
            Dim CreateBy As String = "SMART"
            Dim CreateAndEditDate As DateTime = Now

            ' The caller passes exactly one header row. With more rows, each pass would overwrite
            ' the ByRef outputs and only the last document would be kept.
            For Each dr As DataRow In paramCusDebitNoteM.Rows

                ' The task's AcCompanyID is stamped on the header here and on each line below.
                Dim parAcCompanyID As String = AcCompanyID
                ' The sheet's document number becomes the header key, and each line carries it in
                ' AcCusDebitNoteMID.
                Dim parableAcCusDebitNoteMID As String = dr("Document Number").ToString

                Dim parDocumentDate As Date
                Dim _parDocumentDate As String = dr("Document Date").ToString
                ' The text of the Document Date cell must be exactly yyyy-MM-dd. Any other form,
                ' such as a value whose text includes a time or uses another order, makes
                ' ParseExact throw FormatException. DoCalculate then returns False with
                ' paramError, and the caller ends the run.
                parDocumentDate = DateTime.ParseExact(_parDocumentDate, "yyyy-MM-dd", CultureInfo.InvariantCulture)

                ' Header values all come from the single header row, which is the first sheet row
                ' of this document. Other rows of the same document do not contribute header
                ' values.
                Dim parableLocationID As String = dr("Location ID").ToString
                Dim parableCustomerID As String = dr("Customer ID").ToString
                Dim parableSalesmanID As String = dr("Salesman ID").ToString
                Dim parableAcTermsID As String = dr("TERMS").ToString
                Dim parableDocumentReference As String = dr("Document Reference").ToString
                Dim parableDocumentRemark As String = dr("Document Remark").ToString

                ' The sheet column Document Number Orig feeds AcCusInvoiceMID below.
                Dim parableAcCusInvoiceMID As String = dr("Document Number Orig").ToString


                Dim myAcCusDebitNoteM As New ValbeRo.EldeNix.DynaMod.Models.AcCusDebitNoteM

                Dim myAcCusDebitNoteDList As New List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusDebitNoteD)

                Dim mySmartCompanySystemSetting As SmartCompanySystemSetting = paramCompanySetting

                Dim myEInvoiceApiClient As SmartEInvoiceRestApiClientManager = paramEInvoiceApiClient

                '20 Jul 2021
                Dim parCusDebitNoteM As New ValbeRo.EldeNix.DynaMod.Models.AcCustomer(parableCustomerID, myConnection)


                ' The identity fields come straight from the sheet cells, which were already
                ' trimmed in DoSyncData.
                myAcCusDebitNoteM.AcCusDebitNoteMID = parableAcCusDebitNoteMID
                myAcCusDebitNoteM.AcCustomerID = parableCustomerID
                myAcCusDebitNoteM.AcLocationID = parableLocationID
                myAcCusDebitNoteM.DocumentDate = parDocumentDate
                myAcCusDebitNoteM.AcTermID = parableAcTermsID
                myAcCusDebitNoteM.AcSalesmanID = parableSalesmanID
                ' These totals start at 0 and are replaced by line sums after all lines have been
                ' built.
                myAcCusDebitNoteM.DocumentItemGrossTotal = 0
                myAcCusDebitNoteM.DocumentItemDiscountTotal = 0
                myAcCusDebitNoteM.DocumentItemTotalPrice = 0
                myAcCusDebitNoteM.DocumentDiscountType = String.Empty
                myAcCusDebitNoteM.DocumentDiscountAmount = 0
                myAcCusDebitNoteM.DocumentNetAmount = 0
                myAcCusDebitNoteM.DocumentCentBalance = 0
                myAcCusDebitNoteM.DocumentFinalAmount = 0
                ' The header currency is fixed at MYR with a rate of 1, so every local amount
                ' below equals its non-local counterpart.
                myAcCusDebitNoteM.AcCurrencyID = "MYR"
                myAcCusDebitNoteM.CurrencyRate = 1
                ' The local totals also start at 0 and are filled from the line sums at the end.
                myAcCusDebitNoteM.DocumentLocalItemTotalPrice = 0
                myAcCusDebitNoteM.DocumentLocalDiscountAmount = 0
                myAcCusDebitNoteM.DocumentLocalNetAmount = 0
                myAcCusDebitNoteM.DocumentLocalCentBalance = 0
                myAcCusDebitNoteM.DocumentLocalFinalAmount = 0
                ' A blank original document number is stored as "NA" rather than as an empty
                ' string.
                If Not String.IsNullOrEmpty(parableAcCusInvoiceMID) Then
                    myAcCusDebitNoteM.AcCusInvoiceMID = parableAcCusInvoiceMID
                Else
                    myAcCusDebitNoteM.AcCusInvoiceMID = "NA"
                End If

                ' Free-text header fields that the sheet does not carry are stored as empty
                ' strings.
                myAcCusDebitNoteM.DocumentReason = String.Empty
                ' Document Reference from the sheet goes to RefDocumentNo, and Document Remark
                ' goes to DocumentRemark.
                myAcCusDebitNoteM.RefDocumentNo = parableDocumentReference 'this is reference no (ref document no)
                myAcCusDebitNoteM.DocumentRemark = parableDocumentRemark
                myAcCusDebitNoteM.ExtraRemark1 = String.Empty
                myAcCusDebitNoteM.ExtraRemark2 = String.Empty
                myAcCusDebitNoteM.ExtraRemark3 = String.Empty
                myAcCusDebitNoteM.ExtraRemark4 = String.Empty
                myAcCusDebitNoteM.DocumentNote = String.Empty
                ' New documents are stored as not cancelled.
                myAcCusDebitNoteM.IsCancel = "N"
                myAcCusDebitNoteM.DocumentYourReference = String.Empty
                myAcCusDebitNoteM.ShipToRemark = String.Empty
                myAcCusDebitNoteM.ShipToShipVia = String.Empty
                ' The ship-to block is copied from the customer record loaded by Customer ID, not
                ' from any sheet column.
                myAcCusDebitNoteM.ShipToAddress1 = parCusDebitNoteM.ShipToAddress1
                myAcCusDebitNoteM.ShipToAddress2 = parCusDebitNoteM.ShipToAddress2
                myAcCusDebitNoteM.ShipToAddress3 = parCusDebitNoteM.ShipToAddress3
                myAcCusDebitNoteM.ShipToAddress4 = parCusDebitNoteM.ShipToAddress4
                myAcCusDebitNoteM.ShipToPhone1 = parCusDebitNoteM.ShipToPhone1
                myAcCusDebitNoteM.ShipToPhone2 = parCusDebitNoteM.ShipToPhone2
                myAcCusDebitNoteM.ShipToFax = parCusDebitNoteM.ShipToFax
                myAcCusDebitNoteM.ShipToContact1 = parCusDebitNoteM.ShipToContact1
                myAcCusDebitNoteM.ShipToContact2 = parCusDebitNoteM.ShipToContact2
                myAcCusDebitNoteM.ShipToAttention = parCusDebitNoteM.ShipToAttention
                ' CreateBy and EditBy both hold the fixed name set above.
                myAcCusDebitNoteM.CreateBy = CreateBy
                myAcCusDebitNoteM.CreateDate = CreateAndEditDate
                myAcCusDebitNoteM.EditBy = CreateBy
                myAcCusDebitNoteM.EditDate = CreateAndEditDate
                ' A new document starts with Stamp 0.
                myAcCusDebitNoteM.Stamp = 0
                myAcCusDebitNoteM.AcCountryID = String.Empty
                myAcCusDebitNoteM.AcCompanyID = parAcCompanyID
                ' The GST flag is stored as N for every imported document.
                myAcCusDebitNoteM.IsEnableGST = "N"
                ' These with-GST and without-GST totals start at 0 and are overwritten by the line
                ' sums below.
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
                ' Ledger accounts, department and job come from the company settings, so every
                ' imported document uses the same accounts.
                myAcCusDebitNoteM.AccountNoTrade = mySmartCompanySystemSetting.AccountNoTradeDebtorControl
                myAcCusDebitNoteM.AcAccountDepartmentID = mySmartCompanySystemSetting.AcAccountDepartmentID
                myAcCusDebitNoteM.AcAccountJobID = mySmartCompanySystemSetting.AcAccountJobID
                myAcCusDebitNoteM.AccountNoDiscount = mySmartCompanySystemSetting.AccountNoSalesDiscount
                myAcCusDebitNoteM.AccountNoTax = mySmartCompanySystemSetting.AccountNoSalesTax
                ' No cent rounding is applied, and the cent balances stay 0 below.
                myAcCusDebitNoteM.IsRoundCent = "N"
                myAcCusDebitNoteM.ExportDeclarationNumber = String.Empty
                ' The SVT and SLT flags follow the company settings.
                myAcCusDebitNoteM.IsEnableSVT = mySmartCompanySystemSetting.IsEnableSVT
                myAcCusDebitNoteM.IsEnableSLT = mySmartCompanySystemSetting.IsEnableSLT
                myAcCusDebitNoteM.SSTExemptionCertNumber = String.Empty
                myAcCusDebitNoteM.AcShippingMethodID = String.Empty

                '23 Nov 2022
                If mySmartCompanySystemSetting.IsEInvoiceMYSEffective(parDocumentDate) = True Then
                    ' The flag depends on the document date from the sheet, not on the import
                    ' date. An older document can therefore be marked N while a newer one in the
                    ' same file is marked Y.
                    myAcCusDebitNoteM.IsEnableEInvoiceMYS = "Y"
                Else
                    myAcCusDebitNoteM.IsEnableEInvoiceMYS = "N"
                End If

                ' Every new document starts in this flow state, and the two status fields next to
                ' it start empty.
                myAcCusDebitNoteM.AcEInvoiceDocumentFlowID = "Ready to Submit" 'Updated Later
                myAcCusDebitNoteM.AcEInvoiceDocumentStatusID = String.Empty
                myAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID = String.Empty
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
                myAcCusDebitNoteM.IsConsolidatedEInvoice = "N"
                myAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated = vbNullString
                ' Supplier registration data comes from the company settings, and buyer data from
                ' the customer record loaded above.
                myAcCusDebitNoteM.EInvoiceRegName_Supplier = mySmartCompanySystemSetting.EInvoiceRegName
                myAcCusDebitNoteM.EInvoiceRegName_Buyer = parCusDebitNoteM.EInvoiceRegName
                myAcCusDebitNoteM.EInvoiceRegTIN_Supplier = mySmartCompanySystemSetting.EInvoiceRegTIN
                myAcCusDebitNoteM.EInvoiceRegNumber_Supplier = mySmartCompanySystemSetting.EInvoiceRegNumber
                myAcCusDebitNoteM.EInvoiceSupplierIsMalaysian = mySmartCompanySystemSetting.EInvoiceIsMalaysian
                myAcCusDebitNoteM.EInvoiceSupplierRegType = mySmartCompanySystemSetting.EInvoiceRegType
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC = mySmartCompanySystemSetting.EInvoiceRegNumber_NRIC
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT = mySmartCompanySystemSetting.EInvoiceRegNumber_PASSPORT
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN = mySmartCompanySystemSetting.EInvoiceRegNumber_BRN
                myAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY = mySmartCompanySystemSetting.EInvoiceRegNumber_ARMY
                ' An empty supplier SST number is stored as "NA". The tourism tax number below and
                ' the buyer SST number follow the same rule.
                If Not String.IsNullOrEmpty(mySmartCompanySystemSetting.EInvoiceRegSSTNumber) Then
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier = mySmartCompanySystemSetting.EInvoiceRegSSTNumber
                Else
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier = "NA"
                End If
                If Not String.IsNullOrEmpty(mySmartCompanySystemSetting.EInvoiceRegTourismTaxRegNumber) Then
                    myAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = mySmartCompanySystemSetting.EInvoiceRegTourismTaxRegNumber
                Else
                    myAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier = "NA"
                End If
                myAcCusDebitNoteM.EInvoiceRegEmail_Supplier = mySmartCompanySystemSetting.EInvoiceRegEmail
                myAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier = mySmartCompanySystemSetting.AcEInvoiceSupplierMSICID
                myAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier = mySmartCompanySystemSetting.EInvoiceRegBusinessActivityDescription
                myAcCusDebitNoteM.EInvoiceRegTIN_Buyer = parCusDebitNoteM.EInvoiceRegTIN
                myAcCusDebitNoteM.EInvoiceRegNumber_Buyer = parCusDebitNoteM.EInvoiceRegNumber
                myAcCusDebitNoteM.EInvoiceBuyerIsMalaysian = parCusDebitNoteM.EInvoiceIsMalaysian
                myAcCusDebitNoteM.EInvoiceBuyerRegType = parCusDebitNoteM.EInvoiceRegType
                myAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC = parCusDebitNoteM.EInvoiceRegNumber_NRIC
                myAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT = parCusDebitNoteM.EInvoiceRegNumber_PASSPORT
                myAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN = parCusDebitNoteM.EInvoiceRegNumber_BRN
                myAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY = parCusDebitNoteM.EInvoiceRegNumber_ARMY
                If Not String.IsNullOrEmpty(parCusDebitNoteM.EInvoiceRegSSTNumber) Then
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer = parCusDebitNoteM.EInvoiceRegSSTNumber
                Else
                    myAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer = "NA"
                End If
                myAcCusDebitNoteM.EInvoiceRegEmail_Buyer = parCusDebitNoteM.EInvoiceRegEmail
                myAcCusDebitNoteM.EInvoiceAddressLine0_Supplier = mySmartCompanySystemSetting.EInvoiceAddressLine0
                myAcCusDebitNoteM.EInvoiceAddressLine1_Supplier = mySmartCompanySystemSetting.EInvoiceAddressLine1
                myAcCusDebitNoteM.EInvoiceAddressLine2_Supplier = mySmartCompanySystemSetting.EInvoiceAddressLine2
                myAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier = mySmartCompanySystemSetting.EInvoiceAddressPostalZone
                myAcCusDebitNoteM.EInvoiceAddressCityName_Supplier = mySmartCompanySystemSetting.EInvoiceAddressCityName
                myAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier = mySmartCompanySystemSetting.AcEInvoiceAddressStateID
                myAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier = mySmartCompanySystemSetting.AcEInvoiceAddressCountryID
                myAcCusDebitNoteM.EInvoiceAddressLine0_Buyer = parCusDebitNoteM.EInvoiceAddressLine0
                myAcCusDebitNoteM.EInvoiceAddressLine1_Buyer = parCusDebitNoteM.EInvoiceAddressLine1
                myAcCusDebitNoteM.EInvoiceAddressLine2_Buyer = parCusDebitNoteM.EInvoiceAddressLine2
                myAcCusDebitNoteM.EInvoiceAddressPostalZone_Buyer = parCusDebitNoteM.EInvoiceAddressPostalZone
                myAcCusDebitNoteM.EInvoiceAddressCityName_Buyer = parCusDebitNoteM.EInvoiceAddressCityName
                myAcCusDebitNoteM.AcEInvoiceAddressStateID_Buyer = parCusDebitNoteM.AcEInvoiceAddressStateID
                myAcCusDebitNoteM.AcEInvoiceAddressCountryID_Buyer = parCusDebitNoteM.AcEInvoiceAddressCountryID
                myAcCusDebitNoteM.EInvoiceRegContactNumber_Supplier = mySmartCompanySystemSetting.EInvoiceRegContactNumber
                myAcCusDebitNoteM.EInvoiceRegContactNumber_Buyer = parCusDebitNoteM.EInvoiceRegContactNumber

                ' The version is read from the e-invoice client built at the start of the run.
                myAcCusDebitNoteM.EInvoiceVersion = myEInvoiceApiClient.EInvoiceVersion

                ' A fixed type code is written for every document this task creates.
                myAcCusDebitNoteM.AcEInvoiceDocumentTypeID = "03"
                ' The e-invoice document number is the accounting document number itself.
                myAcCusDebitNoteM.EInvoiceDocumentNumber = myAcCusDebitNoteM.AcCusDebitNoteMID
                ' A new document gets no original validation ID and no cancel reason.
                myAcCusDebitNoteM.EInvoiceValidationUUID_Original = String.Empty
                myAcCusDebitNoteM.EInvoiceCancelReason = String.Empty
                ' EInvoiceDate is the document date at midnight, since ParseExact with yyyy-MM-dd
                ' produces no time of day.
                myAcCusDebitNoteM.EInvoiceDate = parDocumentDate
                ' The date comes from the document and the time of day from the clock at import.
                myAcCusDebitNoteM.EInvoiceDateTime = New Date(parDocumentDate.Year, parDocumentDate.Month, parDocumentDate.Day, Now.Hour, Now.Minute, Now.Second)

                ' The signature field starts empty.
                myAcCusDebitNoteM.EInvoiceIssuerDigitalSignature = String.Empty
                ' The e-invoice currency comes from the company setting, while the header currency
                ' is fixed above. Both rates are 1.
                myAcCusDebitNoteM.AcEInvoiceCurrencyID = mySmartCompanySystemSetting.AcCurrencyID
                myAcCusDebitNoteM.EInvoiceCurrencyRate = 1
                myAcCusDebitNoteM.AcEInvoiceBillingFrequencyID = String.Empty
                myAcCusDebitNoteM.EInvoiceBillingPeriodStartDate = Nothing
                myAcCusDebitNoteM.EInvoiceBillingPeriodEndDate = Nothing
                ' The document-level tax type is fixed, while each line gets its own code from the
                ' mapping further down.
                myAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document = "06"
                ' The e-invoice totals start at 0. The tax, net, excluding, including, discount
                ' and payable totals are filled after the lines are built, and the per-type,
                ' exempted, fee and rounding figures stay 0.
                myAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                myAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                myAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails = Nothing
                myAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                myAcCusDebitNoteM.EInvoiceTotalExcludingTax = 0
                myAcCusDebitNoteM.EInvoiceTotalIncludingTax = 0
                myAcCusDebitNoteM.EInvoiceTotalNetAmount = 0
                myAcCusDebitNoteM.EInvoiceTotalDiscountValue = 0
                myAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
                myAcCusDebitNoteM.EInvoiceTotalTaxAmount = 0
                myAcCusDebitNoteM.EInvoiceTotalPayableAmount = 0
                myAcCusDebitNoteM.EInvoiceRoundingAmount = 0
                ' Payment and prepayment fields start empty or as Nothing, since no sheet column
                ' feeds them.
                myAcCusDebitNoteM.AcEInvoicePaymentModeID = String.Empty
                myAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber = String.Empty
                myAcCusDebitNoteM.EInvoicePaymentTerms = String.Empty
                myAcCusDebitNoteM.EInvoicePrePaymentAmount = 0
                myAcCusDebitNoteM.EInvoicePrePaymentDate = Nothing
                myAcCusDebitNoteM.EInvoicePrePaymentDateTime = Nothing
                myAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber = Nothing
                myAcCusDebitNoteM.EInvoiceBillReferenceNumber = Nothing
                ' No separate shipping recipient is used, and billing is marked as the same as
                ' shipping.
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
                ' The recipient's nationality flag and registration type get fixed defaults, even
                ' though the other recipient fields are empty.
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
                ' Additional discount, additional fee and other charges are 0, and other charges
                ' are disabled.
                myAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount = 0
                myAcCusDebitNoteM.EInvoiceAdditionalFeeAmount = 0
                myAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled = "N"
                myAcCusDebitNoteM.EInvoiceOtherChargesAmount = 0
                myAcCusDebitNoteM.EInvoiceOtherChargesReason = String.Empty
                ' All submission, query and cancel tracking fields start empty or as Nothing.
                ' DoSaveToDatabase turns each Nothing date into DBNull when it writes the row.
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
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales = 0
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount = 0
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount = 0
                myAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal = 0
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
                ' The process tracking fields start at 0, empty or Nothing for a new document.
                myAcCusDebitNoteM.EInvoiceProcessStamp = 0
                myAcCusDebitNoteM.EInvoiceProcessName = String.Empty
                myAcCusDebitNoteM.EInvoiceProcessBy = String.Empty
                myAcCusDebitNoteM.EInvoiceProcessStartDate = Nothing
                myAcCusDebitNoteM.EInvoiceProcessEndDate = Nothing
                myAcCusDebitNoteM.EInvoiceProcessLog = String.Empty
                myAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl = String.Empty
                ' No e-invoice match is recorded for an imported document.
                myAcCusDebitNoteM.EInvoiceMatchType = String.Empty
                myAcCusDebitNoteM.EInvoiceMatchDocumentNo = String.Empty
                myAcCusDebitNoteM.EInvoiceMatchReferenceNumber = String.Empty

                ' Counts lines from 1. The value feeds both ItemNo and ItemDisplaySeq.
                Dim debitNoteCounterD As Integer = 0

                ' Lines are numbered from 1 in sheet order within the document. ItemNo and
                ' ItemDisplaySeq both take that number.
                For Each drd As DataRow In paramCusDebitNoteD.Rows
                    debitNoteCounterD = debitNoteCounterD + 1

                    ' Stock, UOM and remark text come from cells that were already trimmed.
                    Dim parAcStockID As String = drd("Stock ID").ToString
                    Dim parAcUomID As String = drd("UOM ID").ToString
                    Dim parRemark As String = drd("Item Remark 1").ToString

                    Dim parQty As Decimal = 0
                    Dim parUnitPrice As Decimal = 0
                    Dim parDiscAmt As Decimal = 0

                    Dim parTaxAmt As Decimal = 0
                    Dim parAmt As Decimal = 0

                    ' The classification is stored as given and is not checked against any list
                    ' here.
                    Dim einvoiceClassificationID As String = drd("Classification").ToString
                    ' The tax code serves two purposes: the AcTax rate lookup and the type mapping
                    ' below.
                    Dim parableAcTaxID As String = drd("Tax").ToString

                    ' Every branch below replaces this default, so it matters only as the initial
                    ' value.
                    Dim einvoiceTaxTypeID As String = "06"
                    ' Codes are compared exactly and case-sensitively. SV6, SV8, SL5 and SL10 map
                    ' to "02". Every other code, including SV0, SL0 and any code not listed, maps
                    ' to "06".
                    If parableAcTaxID = "SV0" Or parableAcTaxID = "SL0" Then
                        einvoiceTaxTypeID = "06"
                    ElseIf parableAcTaxID = "SV6" Or parableAcTaxID = "SV8" Then
                        einvoiceTaxTypeID = "02"
                    ElseIf parableAcTaxID = "SL5" Or parableAcTaxID = "SL10" Then
                        einvoiceTaxTypeID = "02"
                    Else
                        einvoiceTaxTypeID = "06"
                    End If
                    '26 Oct 2023

                    Dim parTaxAmount As Decimal = 0
                    Dim parTotalAmountExclusive As Decimal = 0

                    ' A fresh table for each line, so a rate left from the previous line can never
                    ' be read.
                    Dim dt As New DataTable
                    ' The tax rate is looked up once per line, so a document with many lines runs
                    ' one query per line.
                    Dim sqlQueryTax As String = "SELECT TaxPercent FROM AcTax WHERE AcTaxID=@AcTaxID"

                    ' The adapter opens myConnection for the query and closes it again.
                    ' AddWithValue sends the code as text. An empty Tax cell queries for an empty
                    ' ID, which finds a row only if AcTax has one with an empty AcTaxID.
                    Using myCmd As New SqlClient.SqlDataAdapter(sqlQueryTax, myConnection)
                        myCmd.SelectCommand.Parameters.AddWithValue("@AcTaxID", parableAcTaxID)
                        myCmd.Fill(dt)
                        ' Lets the form repaint between tax queries when a document has many
                        ' lines.
                        System.Windows.Forms.Application.DoEvents()
                    End Using

                    ' An unknown tax code on any line stops the whole document, not only that
                    ' line. Nothing has been written yet, so no partial document is saved.
                    If dt.Rows.Count = 0 Then
                        isHasError = True
                        ErrorMsg = "Tax Type not found in DB, Import failed."
                        Return False
                    End If

                    ' Only the first matching AcTax row is used. A NULL TaxPercent cannot convert
                    ' to Decimal and throws, which returns False through paramError.
                    Dim parTaxPercent As Decimal = dt.Rows(0)("TaxPercent")

                    ' When a cell holds text, Convert.ToDecimal parses it with the current
                    ' culture. The same sheet can therefore read "1,5" differently on machines
                    ' with different regional settings. An empty cell leaves the value at 0.
                    If Not String.IsNullOrEmpty(drd("Quantity").ToString) Then parQty = Convert.ToDecimal(drd("Quantity"))
                    If Not String.IsNullOrEmpty(drd("Unit Price").ToString) Then parUnitPrice = Convert.ToDecimal(drd("Unit Price"))
                    If Not String.IsNullOrEmpty(drd("Discount").ToString) Then parDiscAmt = Convert.ToDecimal(drd("Discount"))
                    ' A non-numeric TaxInclusive cell throws here, and DoCalculate's Catch turns
                    ' that into paramError.
                    If Not String.IsNullOrEmpty(drd("TaxInclusive").ToString) Then Dim amtTaxInclusive As Decimal = Convert.ToDecimal(drd("TaxInclusive"))
                    ' The line's tax amount is taken from the sheet's TaxAmt cell and is not
                    ' computed from TaxPercent. The percent is used only for the with-GST unit
                    ' price, gross and discount figures below, while the with-GST total and the
                    ' GST amount use the sheet's value.
                    If Not String.IsNullOrEmpty(drd("TaxAmt").ToString) Then parTaxAmount = Convert.ToDecimal(drd("TaxAmt"))


                    ' One line object is built for each sheet row of this document.
                    Dim myAcCusDebitNoteD As New ValbeRo.EldeNix.DynaMod.Models.AcCusDebitNoteD

                    ' Each line gets a new random key, so line keys never depend on sheet data.
                    ' The uniqueness of the document rests on AcCusDebitNoteMID.
                    myAcCusDebitNoteD.AcCusDebitNoteDID = Guid.NewGuid.ToString
                    myAcCusDebitNoteD.AcCusDebitNoteMID = myAcCusDebitNoteM.AcCusDebitNoteMID
                    ' ItemNo and ItemDisplaySeq restart at 1 for every document.
                    myAcCusDebitNoteD.ItemNo = debitNoteCounterD
                    myAcCusDebitNoteD.ItemDisplaySeq = debitNoteCounterD
                    myAcCusDebitNoteD.AcCompanyID = parAcCompanyID

                    Dim parstockId As String = String.Empty
                    Dim parStockName As String = String.Empty

                    ' The stock ID is stored as read, and this method does not look it up.
                    myAcCusDebitNoteD.AcStockID = parAcStockID

                    ' The UOM is stored in full here. The e-invoice measurement below is a
                    ' shortened copy of it.
                    myAcCusDebitNoteD.AcStockUOMID = parAcUomID
                    myAcCusDebitNoteD.ItemUnitPrice = parUnitPrice
                    ' The sheet's quantity and unit price are stored as given, with no rounding.
                    myAcCusDebitNoteD.ItemQuantity = parQty
                    ' Discount is an amount, not a rate. A unit price of 50, quantity 2 and
                    ' discount 10 give a gross of 100 and a total of 90.
                    myAcCusDebitNoteD.ItemGrossTotal = parUnitPrice * parQty
                    ' The text of the discount amount is stored as the discount type, so a
                    ' discount of 10 is saved as "10".
                    myAcCusDebitNoteD.ItemDiscountType = parDiscAmt.ToString
                    myAcCusDebitNoteD.ItemDiscountAmount = parDiscAmt
                    myAcCusDebitNoteD.ItemTotalPrice = myAcCusDebitNoteD.ItemGrossTotal - myAcCusDebitNoteD.ItemDiscountAmount
                    ' The line rate matches the header's fixed rate of 1.
                    myAcCusDebitNoteD.ItemCurrencyRate = 1
                    ' With a rate of 1, each local figure equals the figure it is derived from.
                    myAcCusDebitNoteD.ItemLocalGrossTotal = myAcCusDebitNoteD.ItemGrossTotal * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalDiscountAmount = myAcCusDebitNoteD.ItemDiscountAmount * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalTotalPrice = myAcCusDebitNoteD.ItemTotalPrice * myAcCusDebitNoteD.ItemCurrencyRate
                    ' The full remark is kept here, while the e-invoice description below is cut
                    ' to 300 characters.
                    myAcCusDebitNoteD.ItemRemark1 = parRemark
                    myAcCusDebitNoteD.ItemRemark2 = String.Empty
                    ' No match to another document is set for an imported line.
                    myAcCusDebitNoteD.MatchIsActive = "N"
                    myAcCusDebitNoteD.MatchType = String.Empty
                    myAcCusDebitNoteD.MatchDocumentNo = String.Empty
                    myAcCusDebitNoteD.MatchItemNo = 0
                    ' The line uses the same user and timestamp as the header.
                    myAcCusDebitNoteD.CreateBy = CreateBy
                    myAcCusDebitNoteD.CreateDate = CreateAndEditDate
                    myAcCusDebitNoteD.EditBy = CreateBy
                    myAcCusDebitNoteD.EditDate = CreateAndEditDate
                    myAcCusDebitNoteD.Stamp = 0
                    ' The tax code is stored as given in the sheet, after trimming.
                    myAcCusDebitNoteD.AcTaxID = parableAcTaxID
                    ' Lines are marked as tax-exclusive, and the with-GST figures below add tax on
                    ' top of the unit price.
                    myAcCusDebitNoteD.ItemIsGSTInclusive = "N"
                    myAcCusDebitNoteD.ItemIsCapitalGoods = "N"
                    ' The rate is the TaxPercent found in AcTax for this line's code.
                    myAcCusDebitNoteD.ItemGSTPercent = parTaxPercent
                    ' The input price is the same unit price, without tax.
                    myAcCusDebitNoteD.ItemUnitPriceInput = myAcCusDebitNoteD.ItemUnitPrice
                    ' With TaxPercent 6, a unit price of 50, quantity 2, discount 10 and a sheet
                    ' TaxAmt of 5.40: unit with GST is 53, gross with GST is 106, discount with
                    ' GST is 10.60, and total with GST is 90 + 5.40 = 95.40. Gross with GST minus
                    ' discount with GST (106 - 10.60 = 95.40) equals the total with GST only when
                    ' the sheet's TaxAmt is exactly 6 percent of 90.
                    myAcCusDebitNoteD.ItemUnitPriceWithGST = myAcCusDebitNoteD.ItemUnitPrice + ((myAcCusDebitNoteD.ItemUnitPrice * parTaxPercent) / 100)
                    myAcCusDebitNoteD.ItemUnitPriceWithoutGST = myAcCusDebitNoteD.ItemUnitPrice
                    myAcCusDebitNoteD.ItemGrossTotalWithGST = myAcCusDebitNoteD.ItemGrossTotal + ((myAcCusDebitNoteD.ItemGrossTotal * parTaxPercent) / 100)
                    myAcCusDebitNoteD.ItemGrossTotalWithoutGST = myAcCusDebitNoteD.ItemGrossTotal
                    myAcCusDebitNoteD.ItemDiscountAmountWithGST = myAcCusDebitNoteD.ItemDiscountAmount + ((myAcCusDebitNoteD.ItemDiscountAmount * parTaxPercent) / 100)
                    myAcCusDebitNoteD.ItemDiscountAmountWithoutGST = myAcCusDebitNoteD.ItemDiscountAmount
                    myAcCusDebitNoteD.ItemTotalPriceWithGST = myAcCusDebitNoteD.ItemTotalPrice + parTaxAmount
                    myAcCusDebitNoteD.ItemTotalPriceWithoutGST = myAcCusDebitNoteD.ItemTotalPrice
                    myAcCusDebitNoteD.ItemGSTAmount = parTaxAmount
                    myAcCusDebitNoteD.ItemLocalGSTAmount = parTaxAmount * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalGrossTotalWithGST = myAcCusDebitNoteD.ItemGrossTotalWithGST * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalGrossTotalWithoutGST = myAcCusDebitNoteD.ItemGrossTotalWithoutGST * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalDiscountAmountWithGST = myAcCusDebitNoteD.ItemDiscountAmountWithGST * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalDiscountAmountWithoutGST = myAcCusDebitNoteD.ItemDiscountAmountWithoutGST * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalTotalPriceWithGST = myAcCusDebitNoteD.ItemTotalPriceWithGST * myAcCusDebitNoteD.ItemCurrencyRate
                    myAcCusDebitNoteD.ItemLocalTotalPriceWithoutGST = myAcCusDebitNoteD.ItemTotalPriceWithoutGST * myAcCusDebitNoteD.ItemCurrencyRate
                    ' Line accounts, department and job come from the company settings, as the
                    ' header's do.
                    myAcCusDebitNoteD.AccountNoItem = mySmartCompanySystemSetting.AccountNoSales
                    myAcCusDebitNoteD.AccountNoGST = mySmartCompanySystemSetting.AccountNoGSTOutputControl
                    myAcCusDebitNoteD.AcAccountDepartmentID = mySmartCompanySystemSetting.AcAccountDepartmentID
                    myAcCusDebitNoteD.AcAccountJobID = mySmartCompanySystemSetting.AcAccountJobID
                    myAcCusDebitNoteD.AcTariffID = String.Empty
                    myAcCusDebitNoteD.StockBarcode = String.Empty
                    myAcCusDebitNoteD.ItemRemark3 = String.Empty
                    ' The sheet classification goes to the e-invoice classification field
                    ' unchanged.
                    myAcCusDebitNoteD.AcEInvoiceItemClassificationID = einvoiceClassificationID
                    ' The e-invoice description is cut to the first 300 characters of the remark,
                    ' while ItemRemark1 keeps the full text.
                    If Not myAcCusDebitNoteD.ItemRemark1.Length > 300 Then
                        myAcCusDebitNoteD.EInvoiceItemDescription = myAcCusDebitNoteD.ItemRemark1
                    Else
                        myAcCusDebitNoteD.EInvoiceItemDescription = myAcCusDebitNoteD.ItemRemark1.Substring(0, 300)
                    End If

                    ' The e-invoice unit price excludes tax.
                    myAcCusDebitNoteD.EInvoiceItemUnitPrice = myAcCusDebitNoteD.ItemUnitPriceWithoutGST
                    myAcCusDebitNoteD.AcEInvoiceItemTaxTypeID = einvoiceTaxTypeID 'Tax Type needs to declare in the templace of Excel Import File.

                    ' The e-invoice rate is the AcTax percent, while the e-invoice tax amount
                    ' below is the sheet's TaxAmt.
                    myAcCusDebitNoteD.EInvoiceItemTaxRate = myAcCusDebitNoteD.ItemGSTPercent

                    '13 Mar 2024
                    myAcCusDebitNoteD.EInvoiceItemTaxAmount = myAcCusDebitNoteD.ItemGSTAmount

                    ' No tax exemption is recorded for imported lines.
                    myAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails = String.Empty
                    myAcCusDebitNoteD.EInvoiceItemAmountExemptedFromTax = 0
                    ' The subtotal is taken before the discount and the total excluding tax after
                    ' it. With a gross of 100 and a discount of 10 they are 100 and 90.
                    myAcCusDebitNoteD.EInvoiceItemSubTotal = myAcCusDebitNoteD.ItemGrossTotalWithoutGST
                    myAcCusDebitNoteD.EInvoiceItemTotalExcludingTax = myAcCusDebitNoteD.ItemTotalPriceWithoutGST
                    ' The e-invoice quantity equals the stored quantity.
                    myAcCusDebitNoteD.EInvoiceItemQuantity = myAcCusDebitNoteD.ItemQuantity
                    ' The e-invoice measurement is cut to the first 5 characters of the UOM, so
                    ' "PIECES" becomes "PIECE". AcStockUOMID keeps the full value.
                    If Not myAcCusDebitNoteD.AcStockUOMID.Length > 5 Then
                        myAcCusDebitNoteD.EInvoiceItemMeasurement = myAcCusDebitNoteD.AcStockUOMID
                    Else
                        myAcCusDebitNoteD.EInvoiceItemMeasurement = myAcCusDebitNoteD.AcStockUOMID.Substring(0, 5)
                    End If

                    ' The discount is carried as an amount with a rate of 0, matching the sheet's
                    ' amount-based Discount column.
                    myAcCusDebitNoteD.EInvoiceItemDiscountRate = 0
                    myAcCusDebitNoteD.EInvoiceItemDiscountAmount = myAcCusDebitNoteD.ItemDiscountAmount
                    ' No fee or charge is added to any line.
                    myAcCusDebitNoteD.EInvoiceItemFeeChargeRate = 0
                    myAcCusDebitNoteD.EInvoiceItemFeeChargeAmount = 0
                    ' No tariff code or origin country is set for imported lines.
                    myAcCusDebitNoteD.EInvoiceItemProductTariffCode = String.Empty
                    myAcCusDebitNoteD.AcEInvoiceItemOriginCountryID = String.Empty

                    ' Lines are added in sheet order, so the list order matches ItemNo.
                    myAcCusDebitNoteDList.Add(myAcCusDebitNoteD)

                Next

                'Calculation
                myAcCusDebitNoteM.DocumentItemGrossTotal = myAcCusDebitNoteDList.Sum(Function(x) x.ItemGrossTotal)
                ' These are plain sums over the lines. A document with no lines gets 0.
                myAcCusDebitNoteM.DocumentItemDiscountTotal = myAcCusDebitNoteDList.Sum(Function(x) x.ItemDiscountAmount)
                myAcCusDebitNoteM.DocumentItemTotalPrice = myAcCusDebitNoteDList.Sum(Function(x) x.ItemTotalPrice)


                ' No document-level discount is used, and DocumentDiscountAmount stays 0.
                myAcCusDebitNoteM.DocumentDiscountType = String.Empty

                '13 Mar 2024
                myAcCusDebitNoteM.DocumentDiscountAmount = 0

                'Updated 20 Jun 2024
                myAcCusDebitNoteM.DocumentNetAmount = myAcCusDebitNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST)

                ' With no rounding the cent balance is 0, so the final amount equals the net
                ' amount.
                myAcCusDebitNoteM.DocumentCentBalance = 0

                ' The final amount is DocumentNetAmount, the sum of the line totals plus the
                ' sheet's TaxAmt values.
                myAcCusDebitNoteM.DocumentFinalAmount = myAcCusDebitNoteM.DocumentNetAmount


                '13 Mar 2024
                myAcCusDebitNoteM.DocumentLocalItemTotalPrice = myAcCusDebitNoteDList.Sum(Function(x) x.ItemLocalTotalPrice)
                ' There is no local document discount either.
                myAcCusDebitNoteM.DocumentLocalDiscountAmount = 0

                ' With a rate of 1 the local net and final amounts equal the net amount.
                myAcCusDebitNoteM.DocumentLocalNetAmount = myAcCusDebitNoteM.DocumentNetAmount

                myAcCusDebitNoteM.DocumentLocalCentBalance = 0
                myAcCusDebitNoteM.DocumentLocalFinalAmount = myAcCusDebitNoteM.DocumentNetAmount

                'Updated 3 Jan 2023

                myAcCusDebitNoteM.DocumentItemGrossTotalWithGST = myAcCusDebitNoteDList.Sum(Function(x) x.ItemGrossTotalWithGST)
                ' Each of these is a plain sum of the matching line field. For two lines of 90 and
                ' 45 without GST, DocumentItemTotalPriceWithoutGST is 135.
                myAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST = myAcCusDebitNoteDList.Sum(Function(x) x.ItemGrossTotalWithoutGST)
                myAcCusDebitNoteM.DocumentItemDiscountAmountWithGST = myAcCusDebitNoteDList.Sum(Function(x) x.ItemDiscountAmountWithGST)
                myAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST = myAcCusDebitNoteDList.Sum(Function(x) x.ItemDiscountAmountWithoutGST)
                myAcCusDebitNoteM.DocumentItemTotalPriceWithGST = myAcCusDebitNoteDList.Sum(Function(x) x.ItemTotalPriceWithGST)
                myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST = myAcCusDebitNoteDList.Sum(Function(x) x.ItemTotalPriceWithoutGST)
                ' The document GST amount is the sum of the sheet's TaxAmt values, not a rate
                ' applied to the document total.
                myAcCusDebitNoteM.DocumentItemGSTAmount = myAcCusDebitNoteDList.Sum(Function(x) x.ItemGSTAmount)
                myAcCusDebitNoteM.DocumentItemLocalGSTAmount = myAcCusDebitNoteDList.Sum(Function(x) x.ItemLocalGSTAmount)
                myAcCusDebitNoteM.DocumentLocalItemGrossTotal = myAcCusDebitNoteDList.Sum(Function(x) x.ItemLocalGrossTotal)
                myAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST = myAcCusDebitNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithGST)
                myAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST = myAcCusDebitNoteDList.Sum(Function(x) x.ItemLocalGrossTotalWithoutGST)
                myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST = myAcCusDebitNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithGST)
                myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST = myAcCusDebitNoteDList.Sum(Function(x) x.ItemLocalDiscountAmountWithoutGST)
                'End of Update 3 Jan 2023

                '23 Nov 2022
                myAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType = 0
                ' The tax figures are not split by tax type, so these stay 0.
                myAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType = 0
                ' An empty string replaces the Nothing set earlier for this field.
                myAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails = String.Empty
                myAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax = 0
                ' With one line of total 90 and TaxAmt 5.40, the e-invoice figures are: net 90,
                ' excluding tax 90 - 0 = 90, tax 5.40, including tax 95.40, payable 95.40.
                ' Including tax equals payable as long as the document discount, cent balance and
                ' rounding stay 0, since both come from the same line totals and sheet tax.
                myAcCusDebitNoteM.EInvoiceTotalDiscountValue = myAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
                ' Fees and rounding are 0, which keeps the amount including tax equal to the
                ' amount payable.
                myAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount = 0
                myAcCusDebitNoteM.EInvoiceRoundingAmount = 0
                myAcCusDebitNoteM.EInvoiceTotalTaxAmount = myAcCusDebitNoteM.DocumentItemGSTAmount
                myAcCusDebitNoteM.EInvoiceTotalNetAmount = myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                myAcCusDebitNoteM.EInvoiceTotalExcludingTax = myAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST - myAcCusDebitNoteM.DocumentDiscountAmount
                myAcCusDebitNoteM.EInvoiceTotalIncludingTax = myAcCusDebitNoteM.EInvoiceTotalExcludingTax + myAcCusDebitNoteM.DocumentItemGSTAmount
                ' The payable amount is taken from DocumentFinalAmount rather than computed again
                ' here.
                myAcCusDebitNoteM.EInvoiceTotalPayableAmount = myAcCusDebitNoteM.DocumentFinalAmount
                'End of 23 Nov 2022

                paramAcCusDebitNoteM = myAcCusDebitNoteM
                ' Both outputs are assigned together at the end of the pass, so the caller gets a
                ' header and a line list that belong to the same document.
                paramAcCusDebitNoteD = myAcCusDebitNoteDList

            Next

            ' Reached after the loop. With an empty header table, True is returned and the outputs
            ' stay as they came in, so only a one-row header table produces a document.
            myResult = True

        Catch ex As Exception
            ' Only the message is kept, so the exception the caller throws carries neither the
            ' type nor the stack of the original.
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Writes one header and all its lines to AcCusDebitNoteM and AcCusDebitNoteD. Any exception,
    ''' such as a duplicate key or a value too long for a column, returns False with paramError set.
    ''' The caller then throws, which ends the run.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCusDebitNoteM As ValbeRo.EldeNix.DynaMod.Models.AcCusDebitNoteM,
                                  ByRef paramMyAcCusDebitNoteD As List(Of ValbeRo.EldeNix.DynaMod.Models.AcCusDebitNoteD),
                                  ByRef paramError As String,
                                  ByRef paramAcCusDebitNoteMFromExcel As DataTable) As Boolean
        ' Stays False unless both tables are written and the transaction commits.
        Dim myResult As Boolean = False

        '1. Define your variables and objects here
        Try
            'Execute query
            Dim mySQL As String = "SELECT * FROM AcCusDebitNoteM WHERE 1 = 2"
            ' The condition 1 = 2 matches no row, so Fill returns only the column layout. The
            ' command builders derive their INSERT statements from these two selects.
            Dim mySQLD As String = "SELECT * FROM AcCusDebitNoteD WHERE 1 = 2"

            ' This local connection hides the class field of the same name. Fill opens a closed
            ' connection and closes it again; it is opened before the two Update calls so that
            ' both run in one transaction.
            Using myConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' Only new rows are added to these tables below, so Update issues INSERT commands
                ' only.
                Dim daMaster As New SqlClient.SqlDataAdapter(mySQL, myConnection)
                Dim cbMaster As New SqlClient.SqlCommandBuilder(daMaster)

                Dim daDetail As New SqlClient.SqlDataAdapter(mySQLD, myConnection)
                Dim cbDetail As New SqlClient.SqlCommandBuilder(daDetail)

                Dim dtMaster As New DataTable("AcCusDebitNoteM")
                ' Fill opens the closed connection for the query and closes it again. The
                ' connection stays closed until the explicit Open further down.
                daMaster.Fill(dtMaster)

                Dim dtDetail As New DataTable("AcCusDebitNoteD")
                daDetail.Fill(dtDetail)

                ' The new row starts with the table's column defaults and is filled column by
                ' column below.
                Dim drMaster As DataRow = dtMaster.NewRow

                ' Each name must be a column of AcCusDebitNoteM. A name the table lacks throws
                ' ArgumentException, and this method then returns False with that message.
                drMaster("AcCusDebitNoteMID") = paramMyAcCusDebitNoteM.AcCusDebitNoteMID
                drMaster("AcCustomerID") = paramMyAcCusDebitNoteM.AcCustomerID
                drMaster("AcLocationID") = paramMyAcCusDebitNoteM.AcLocationID
                ' DocumentDate holds the sheet date at midnight.
                drMaster("DocumentDate") = paramMyAcCusDebitNoteM.DocumentDate

                ' A blank term is saved as "CASH" and a blank salesperson as "NA". The defaults
                ' apply only to the saved row, and the model object keeps its blank values.
                If Not String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcTermID) Then
                    drMaster("AcTermID") = paramMyAcCusDebitNoteM.AcTermID
                Else
                    drMaster("AcTermID") = "CASH"
                End If

                If Not String.IsNullOrEmpty(paramMyAcCusDebitNoteM.AcSalesmanID) Then
                    drMaster("AcSalesmanID") = paramMyAcCusDebitNoteM.AcSalesmanID
                Else
                    drMaster("AcSalesmanID") = "NA"
                End If

                ' Totals are stored exactly as DoCalculate computed them, and nothing is
                ' recalculated here.
                drMaster("DocumentItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentItemGrossTotal
                drMaster("DocumentItemDiscountTotal") = paramMyAcCusDebitNoteM.DocumentItemDiscountTotal
                drMaster("DocumentItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentItemTotalPrice
                drMaster("DocumentDiscountType") = paramMyAcCusDebitNoteM.DocumentDiscountType
                drMaster("DocumentDiscountAmount") = paramMyAcCusDebitNoteM.DocumentDiscountAmount
                drMaster("DocumentNetAmount") = paramMyAcCusDebitNoteM.DocumentNetAmount
                drMaster("DocumentCentBalance") = paramMyAcCusDebitNoteM.DocumentCentBalance
                drMaster("DocumentFinalAmount") = paramMyAcCusDebitNoteM.DocumentFinalAmount
                ' The fixed currency and the rate of 1 set by DoCalculate.
                drMaster("AcCurrencyID") = paramMyAcCusDebitNoteM.AcCurrencyID
                drMaster("CurrencyRate") = paramMyAcCusDebitNoteM.CurrencyRate
                drMaster("DocumentLocalItemTotalPrice") = paramMyAcCusDebitNoteM.DocumentLocalItemTotalPrice
                drMaster("DocumentLocalDiscountAmount") = paramMyAcCusDebitNoteM.DocumentLocalDiscountAmount
                drMaster("DocumentLocalNetAmount") = paramMyAcCusDebitNoteM.DocumentLocalNetAmount
                drMaster("DocumentLocalCentBalance") = paramMyAcCusDebitNoteM.DocumentLocalCentBalance
                drMaster("DocumentLocalFinalAmount") = paramMyAcCusDebitNoteM.DocumentLocalFinalAmount

                ' Holds the sheet's Document Number Orig, or "NA" when that cell was blank.
                drMaster("AcCusInvoiceMID") = paramMyAcCusDebitNoteM.AcCusInvoiceMID

                drMaster("DocumentReason") = paramMyAcCusDebitNoteM.DocumentReason
                drMaster("RefDocumentNo") = paramMyAcCusDebitNoteM.RefDocumentNo
                drMaster("DocumentRemark") = paramMyAcCusDebitNoteM.DocumentRemark
                drMaster("ExtraRemark1") = paramMyAcCusDebitNoteM.ExtraRemark1
                drMaster("ExtraRemark2") = paramMyAcCusDebitNoteM.ExtraRemark2
                drMaster("ExtraRemark3") = paramMyAcCusDebitNoteM.ExtraRemark3
                drMaster("ExtraRemark4") = paramMyAcCusDebitNoteM.ExtraRemark4
                drMaster("DocumentNote") = paramMyAcCusDebitNoteM.DocumentNote
                ' N for a new document.
                drMaster("IsCancel") = paramMyAcCusDebitNoteM.IsCancel
                drMaster("DocumentYourReference") = paramMyAcCusDebitNoteM.DocumentYourReference
                drMaster("ShipToRemark") = paramMyAcCusDebitNoteM.ShipToRemark
                drMaster("ShipToShipVia") = paramMyAcCusDebitNoteM.ShipToShipVia
                drMaster("ShipToAddress1") = paramMyAcCusDebitNoteM.ShipToAddress1
                drMaster("ShipToAddress2") = paramMyAcCusDebitNoteM.ShipToAddress2
                drMaster("ShipToAddress3") = paramMyAcCusDebitNoteM.ShipToAddress3
                drMaster("ShipToAddress4") = paramMyAcCusDebitNoteM.ShipToAddress4
                drMaster("ShipToPhone1") = paramMyAcCusDebitNoteM.ShipToPhone1
                drMaster("ShipToPhone2") = paramMyAcCusDebitNoteM.ShipToPhone2
                drMaster("ShipToFax") = paramMyAcCusDebitNoteM.ShipToFax
                drMaster("ShipToContact1") = paramMyAcCusDebitNoteM.ShipToContact1
                drMaster("ShipToContact2") = paramMyAcCusDebitNoteM.ShipToContact2
                drMaster("ShipToAttention") = paramMyAcCusDebitNoteM.ShipToAttention
                ' Creator and editor are the same fixed user with the same timestamp.
                drMaster("CreateBy") = paramMyAcCusDebitNoteM.CreateBy
                drMaster("CreateDate") = paramMyAcCusDebitNoteM.CreateDate
                drMaster("EditBy") = paramMyAcCusDebitNoteM.EditBy
                drMaster("EditDate") = paramMyAcCusDebitNoteM.EditDate
                drMaster("Stamp") = paramMyAcCusDebitNoteM.Stamp
                drMaster("AcCountryID") = paramMyAcCusDebitNoteM.AcCountryID
                ' Ties the row to the company the task runs for.
                drMaster("AcCompanyID") = paramMyAcCusDebitNoteM.AcCompanyID
                drMaster("IsEnableGST") = paramMyAcCusDebitNoteM.IsEnableGST
                drMaster("DocumentItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithGST
                drMaster("DocumentItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemGrossTotalWithoutGST
                drMaster("DocumentItemDiscountAmountWithGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithGST
                drMaster("DocumentItemDiscountAmountWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemDiscountAmountWithoutGST
                drMaster("DocumentItemTotalPriceWithGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithGST
                drMaster("DocumentItemTotalPriceWithoutGST") = paramMyAcCusDebitNoteM.DocumentItemTotalPriceWithoutGST
                drMaster("DocumentItemGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemGSTAmount
                drMaster("DocumentItemLocalGSTAmount") = paramMyAcCusDebitNoteM.DocumentItemLocalGSTAmount
                drMaster("DocumentLocalItemGrossTotal") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotal
                drMaster("DocumentLocalItemGrossTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithGST
                drMaster("DocumentLocalItemGrossTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemGrossTotalWithoutGST
                drMaster("DocumentLocalItemDiscountTotalWithGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithGST
                drMaster("DocumentLocalItemDiscountTotalWithoutGST") = paramMyAcCusDebitNoteM.DocumentLocalItemDiscountTotalWithoutGST
                ' Account numbers from the company settings, as captured by DoCalculate.
                drMaster("AccountNoTrade") = paramMyAcCusDebitNoteM.AccountNoTrade
                drMaster("AcAccountDepartmentID") = paramMyAcCusDebitNoteM.AcAccountDepartmentID
                drMaster("AcAccountJobID") = paramMyAcCusDebitNoteM.AcAccountJobID
                drMaster("AccountNoDiscount") = paramMyAcCusDebitNoteM.AccountNoDiscount
                drMaster("AccountNoTax") = paramMyAcCusDebitNoteM.AccountNoTax
                drMaster("IsRoundCent") = paramMyAcCusDebitNoteM.IsRoundCent
                drMaster("ExportDeclarationNumber") = paramMyAcCusDebitNoteM.ExportDeclarationNumber
                drMaster("IsEnableSVT") = paramMyAcCusDebitNoteM.IsEnableSVT
                drMaster("IsEnableSLT") = paramMyAcCusDebitNoteM.IsEnableSLT
                drMaster("SSTExemptionCertNumber") = paramMyAcCusDebitNoteM.SSTExemptionCertNumber
                drMaster("AcShippingMethodID") = paramMyAcCusDebitNoteM.AcShippingMethodID

                ' Y or N, as DoCalculate decided from the document date.
                drMaster("IsEnableEInvoiceMYS") = paramMyAcCusDebitNoteM.IsEnableEInvoiceMYS
                drMaster("AcEInvoiceDocumentFlowID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentFlowID
                drMaster("AcEInvoiceDocumentStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentStatusID
                drMaster("AcEInvoiceDocumentOverallStatusID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentOverallStatusID

                ' A DataRow date column does not accept Nothing; an unset value must be
                ' DBNull.Value, or the assignment throws. Each nullable date below follows the
                ' same pattern.
                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drMaster("ConsolidatedEInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drMaster("ConsolidatedEInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo Is Nothing Then
                    drMaster("ConsolidatedEInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drMaster("ConsolidatedEInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate Is Nothing Then
                    drMaster("ConsolidatedEInvoiceScheduledSubmitDate") = DBNull.Value
                Else
                    drMaster("ConsolidatedEInvoiceScheduledSubmitDate") = paramMyAcCusDebitNoteM.ConsolidatedEInvoiceScheduledSubmitDate
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom Is Nothing Then
                    drMaster("EInvoiceEligibleSubmitDateFrom") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleSubmitDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateFrom
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo Is Nothing Then
                    drMaster("EInvoiceEligibleSubmitDateTo") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleSubmitDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleSubmitDateTo
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate Is Nothing Then
                    drMaster("EInvoiceEligibleScheduledSubmitDate") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleScheduledSubmitDate") = paramMyAcCusDebitNoteM.EInvoiceEligibleScheduledSubmitDate
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom Is Nothing Then
                    drMaster("EInvoiceEligibleRequestRejectDateFrom") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleRequestRejectDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateFrom
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo Is Nothing Then
                    drMaster("EInvoiceEligibleRequestRejectDateTo") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleRequestRejectDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleRequestRejectDateTo
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom Is Nothing Then
                    drMaster("EInvoiceEligibleCancelDateFrom") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleCancelDateFrom") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateFrom
                End If

                If paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo Is Nothing Then
                    drMaster("EInvoiceEligibleCancelDateTo") = DBNull.Value
                Else
                    drMaster("EInvoiceEligibleCancelDateTo") = paramMyAcCusDebitNoteM.EInvoiceEligibleCancelDateTo
                End If

                ' Imported documents are stored as not consolidated.
                drMaster("IsConsolidatedEInvoice") = paramMyAcCusDebitNoteM.IsConsolidatedEInvoice
                drMaster("EInvoiceDocumentNumber_Consolidated") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber_Consolidated
                ' Supplier fields carry the company settings captured by DoCalculate, and buyer
                ' fields carry the customer record. Both are copied without change.
                drMaster("EInvoiceRegName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegName_Supplier
                drMaster("EInvoiceRegName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegName_Buyer
                drMaster("EInvoiceRegTIN_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Supplier
                drMaster("EInvoiceRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Supplier
                drMaster("EInvoiceSupplierIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceSupplierIsMalaysian
                drMaster("EInvoiceSupplierRegType") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegType
                drMaster("EInvoiceSupplierRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_NRIC
                drMaster("EInvoiceSupplierRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_PASSPORT
                drMaster("EInvoiceSupplierRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_BRN
                drMaster("EInvoiceSupplierRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceSupplierRegNumber_ARMY
                drMaster("EInvoiceRegSSTNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Supplier
                drMaster("EInvoiceRegTourismTaxRegNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegTourismTaxRegNumber_Supplier
                drMaster("EInvoiceRegEmail_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Supplier
                drMaster("AcEInvoiceSupplierMSICID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceSupplierMSICID_Supplier
                drMaster("EInvoiceRegBusinessActivityDescription_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegBusinessActivityDescription_Supplier
                drMaster("EInvoiceRegTIN_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegTIN_Buyer
                drMaster("EInvoiceRegNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegNumber_Buyer
                drMaster("EInvoiceBuyerIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceBuyerIsMalaysian
                drMaster("EInvoiceBuyerRegType") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegType
                drMaster("EInvoiceBuyerRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_NRIC
                drMaster("EInvoiceBuyerRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_PASSPORT
                drMaster("EInvoiceBuyerRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_BRN
                drMaster("EInvoiceBuyerRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceBuyerRegNumber_ARMY
                drMaster("EInvoiceRegSSTNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegSSTNumber_Buyer
                drMaster("EInvoiceRegEmail_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegEmail_Buyer
                drMaster("EInvoiceAddressLine0_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Supplier
                drMaster("EInvoiceAddressLine1_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Supplier
                drMaster("EInvoiceAddressLine2_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Supplier
                drMaster("EInvoiceAddressPostalZone_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Supplier
                drMaster("EInvoiceAddressCityName_Supplier") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Supplier
                drMaster("AcEInvoiceAddressStateID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Supplier
                drMaster("AcEInvoiceAddressCountryID_Supplier") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Supplier
                drMaster("EInvoiceAddressLine0_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine0_Buyer
                drMaster("EInvoiceAddressLine1_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine1_Buyer
                drMaster("EInvoiceAddressLine2_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressLine2_Buyer
                drMaster("EInvoiceAddressPostalZone_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressPostalZone_Buyer
                drMaster("EInvoiceAddressCityName_Buyer") = paramMyAcCusDebitNoteM.EInvoiceAddressCityName_Buyer
                drMaster("AcEInvoiceAddressStateID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_Buyer
                drMaster("AcEInvoiceAddressCountryID_Buyer") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_Buyer
                drMaster("EInvoiceRegContactNumber_Supplier") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Supplier
                drMaster("EInvoiceRegContactNumber_Buyer") = paramMyAcCusDebitNoteM.EInvoiceRegContactNumber_Buyer

                ' The version read from the e-invoice client when the run began.
                drMaster("EInvoiceVersion") = paramMyAcCusDebitNoteM.EInvoiceVersion

                ' The fixed type code set by DoCalculate.
                drMaster("AcEInvoiceDocumentTypeID") = paramMyAcCusDebitNoteM.AcEInvoiceDocumentTypeID
                drMaster("EInvoiceDocumentNumber") = paramMyAcCusDebitNoteM.EInvoiceDocumentNumber
                drMaster("EInvoiceValidationUUID_Original") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID_Original
                drMaster("EInvoiceCancelReason") = paramMyAcCusDebitNoteM.EInvoiceCancelReason
                ' EInvoiceDate holds the document date, and EInvoiceDateTime adds the clock time
                ' of the import to that same day.
                drMaster("EInvoiceDate") = paramMyAcCusDebitNoteM.EInvoiceDate
                drMaster("EInvoiceDateTime") = paramMyAcCusDebitNoteM.EInvoiceDateTime
                drMaster("EInvoiceIssuerDigitalSignature") = paramMyAcCusDebitNoteM.EInvoiceIssuerDigitalSignature
                ' The company's currency with a rate of 1.
                drMaster("AcEInvoiceCurrencyID") = paramMyAcCusDebitNoteM.AcEInvoiceCurrencyID
                drMaster("EInvoiceCurrencyRate") = paramMyAcCusDebitNoteM.EInvoiceCurrencyRate
                drMaster("AcEInvoiceBillingFrequencyID") = paramMyAcCusDebitNoteM.AcEInvoiceBillingFrequencyID

                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate Is Nothing Then
                    drMaster("EInvoiceBillingPeriodStartDate") = DBNull.Value
                Else
                    drMaster("EInvoiceBillingPeriodStartDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodStartDate
                End If

                If paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate Is Nothing Then
                    drMaster("EInvoiceBillingPeriodEndDate") = DBNull.Value
                Else
                    drMaster("EInvoiceBillingPeriodEndDate") = paramMyAcCusDebitNoteM.EInvoiceBillingPeriodEndDate
                End If

                ' The document tax type as set by DoCalculate, with the per-type figures at 0.
                drMaster("AcEInvoiceItemTaxTypeID_Document") = paramMyAcCusDebitNoteM.AcEInvoiceItemTaxTypeID_Document
                drMaster("EInvoiceDocumentTaxAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxAmountPerTaxType
                drMaster("EInvoiceDocumentTotalTaxableAmountPerTaxType") = paramMyAcCusDebitNoteM.EInvoiceDocumentTotalTaxableAmountPerTaxType
                drMaster("EInvoiceDocumentTaxExemptionDetails") = paramMyAcCusDebitNoteM.EInvoiceDocumentTaxExemptionDetails
                drMaster("EInvoiceDocumentAmountExemptedFromTax") = paramMyAcCusDebitNoteM.EInvoiceDocumentAmountExemptedFromTax
                ' These totals were derived in DoCalculate from the line sums. Any change to how
                ' they are computed belongs there, not here.
                drMaster("EInvoiceTotalExcludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalExcludingTax
                drMaster("EInvoiceTotalIncludingTax") = paramMyAcCusDebitNoteM.EInvoiceTotalIncludingTax
                drMaster("EInvoiceTotalNetAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalNetAmount
                drMaster("EInvoiceTotalDiscountValue") = paramMyAcCusDebitNoteM.EInvoiceTotalDiscountValue
                drMaster("EInvoiceTotalFeeChargeAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalFeeChargeAmount
                drMaster("EInvoiceTotalTaxAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalTaxAmount
                drMaster("EInvoiceTotalPayableAmount") = paramMyAcCusDebitNoteM.EInvoiceTotalPayableAmount
                drMaster("EInvoiceRoundingAmount") = paramMyAcCusDebitNoteM.EInvoiceRoundingAmount
                ' Payment fields are stored empty, as DoCalculate set them.
                drMaster("AcEInvoicePaymentModeID") = paramMyAcCusDebitNoteM.AcEInvoicePaymentModeID
                drMaster("EInvoiceSupplierBankAccountNumber") = paramMyAcCusDebitNoteM.EInvoiceSupplierBankAccountNumber
                drMaster("EInvoicePaymentTerms") = paramMyAcCusDebitNoteM.EInvoicePaymentTerms
                drMaster("EInvoicePrePaymentAmount") = paramMyAcCusDebitNoteM.EInvoicePrePaymentAmount

                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDate Is Nothing Then
                    drMaster("EInvoicePrePaymentDate") = DBNull.Value
                Else
                    drMaster("EInvoicePrePaymentDate") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDate
                End If


                If paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime Is Nothing Then
                    drMaster("EInvoicePrePaymentDateTime") = DBNull.Value
                Else
                    drMaster("EInvoicePrePaymentDateTime") = paramMyAcCusDebitNoteM.EInvoicePrePaymentDateTime
                End If

                drMaster("EInvoicePrePaymentReferenceNumber") = paramMyAcCusDebitNoteM.EInvoicePrePaymentReferenceNumber
                drMaster("EInvoiceBillReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceBillReferenceNumber
                ' Shipping recipient flags and empty recipient details, as set by DoCalculate.
                drMaster("EInvoiceIsShippingRecipientApplicable") = paramMyAcCusDebitNoteM.EInvoiceIsShippingRecipientApplicable
                drMaster("EInvoiceIsBillingSameAsShipping") = paramMyAcCusDebitNoteM.EInvoiceIsBillingSameAsShipping
                drMaster("EInvoiceShippingRecipientName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientName
                drMaster("EInvoiceShippingRecipientAddressLine0") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine0
                drMaster("EInvoiceShippingRecipientAddressLine1") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine1
                drMaster("EInvoiceShippingRecipientAddressLine2") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressLine2
                drMaster("EInvoiceShippingRecipientAddressPostalZone") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressPostalZone
                drMaster("EInvoiceShippingRecipientAddressCityName") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientAddressCityName
                drMaster("AcEInvoiceAddressStateID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressStateID_ShippingRecipient
                drMaster("AcEInvoiceAddressCountryID_ShippingRecipient") = paramMyAcCusDebitNoteM.AcEInvoiceAddressCountryID_ShippingRecipient
                drMaster("EInvoiceShippingRecipientTIN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientTIN
                drMaster("EInvoiceShippingRecipientRegNumber") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber
                drMaster("EInvoiceShippingRecipientIsMalaysian") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientIsMalaysian
                drMaster("EInvoiceShippingRecipientRegType") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegType
                drMaster("EInvoiceShippingRecipientRegNumber_NRIC") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_NRIC
                drMaster("EInvoiceShippingRecipientRegNumber_PASSPORT") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_PASSPORT
                drMaster("EInvoiceShippingRecipientRegNumber_BRN") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_BRN
                drMaster("EInvoiceShippingRecipientRegNumber_ARMY") = paramMyAcCusDebitNoteM.EInvoiceShippingRecipientRegNumber_ARMY
                drMaster("EInvoiceCustomsFormReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormReferenceNumber
                drMaster("EInvoiceIncoterms") = paramMyAcCusDebitNoteM.EInvoiceIncoterms
                drMaster("EInvoiceFreeTradeAgreement") = paramMyAcCusDebitNoteM.EInvoiceFreeTradeAgreement
                drMaster("EInvoiceAuthorisationNumberForCertifiedExporter") = paramMyAcCusDebitNoteM.EInvoiceAuthorisationNumberForCertifiedExporter
                drMaster("EInvoiceCustomsFormNo2ReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceCustomsFormNo2ReferenceNumber
                ' Additional amounts are 0 and other charges are disabled.
                drMaster("EInvoiceAdditionalDiscountAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalDiscountAmount
                drMaster("EInvoiceAdditionalFeeAmount") = paramMyAcCusDebitNoteM.EInvoiceAdditionalFeeAmount
                drMaster("EInvoiceOtherChargesIsEnabled") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesIsEnabled
                drMaster("EInvoiceOtherChargesAmount") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesAmount
                drMaster("EInvoiceOtherChargesReason") = paramMyAcCusDebitNoteM.EInvoiceOtherChargesReason
                ' Submission and validation IDs start empty for a new document.
                drMaster("EInvoiceSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionUUID
                drMaster("EInvoiceValidationUUID") = paramMyAcCusDebitNoteM.EInvoiceValidationUUID

                If paramMyAcCusDebitNoteM.EInvoiceValidationDateTime Is Nothing Then
                    drMaster("EInvoiceValidationDateTime") = DBNull.Value
                Else
                    drMaster("EInvoiceValidationDateTime") = paramMyAcCusDebitNoteM.EInvoiceValidationDateTime
                End If

                If paramMyAcCusDebitNoteM.EInvoiceValidationDate Is Nothing Then
                    drMaster("EInvoiceValidationDate") = DBNull.Value
                Else
                    drMaster("EInvoiceValidationDate") = paramMyAcCusDebitNoteM.EInvoiceValidationDate
                End If

                ' The validation link and the submission document fields are empty for a new
                ' document.
                drMaster("EInvoiceValidationLink") = paramMyAcCusDebitNoteM.EInvoiceValidationLink
                drMaster("EInvoiceSubmissionDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentUUID
                drMaster("EInvoiceSubmissionDocumentInvoiceCodeNumber") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentInvoiceCodeNumber
                drMaster("EInvoiceSubmissionDocumentIsRejected") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentIsRejected
                drMaster("EInvoiceSubmissionDocumentRejectedErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorCode
                drMaster("EInvoiceSubmissionDocumentRejectedErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorMessage
                drMaster("EInvoiceSubmissionDocumentRejectedErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorTarget
                drMaster("EInvoiceSubmissionDocumentRejectedErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionDocumentRejectedErrorDetails

                If paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate Is Nothing Then
                    drMaster("EInvoiceSubmissionRequestDate") = DBNull.Value
                Else
                    drMaster("EInvoiceSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestDate
                End If

                ' Request and response details of the submission start empty, with the error flag
                ' at N.
                drMaster("EInvoiceSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBy
                drMaster("EInvoiceSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionRequestBody

                If paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate Is Nothing Then
                    drMaster("EInvoiceSubmissionResponseDate") = DBNull.Value
                Else
                    drMaster("EInvoiceSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseDate
                End If

                drMaster("EInvoiceSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBy
                drMaster("EInvoiceSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseBody
                drMaster("EInvoiceSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseIsError
                drMaster("EInvoiceSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorHttpStatusCode
                drMaster("EInvoiceSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorCode
                drMaster("EInvoiceSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorMessage
                drMaster("EInvoiceSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorTarget
                drMaster("EInvoiceSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceSubmissionResponseErrorDetails


                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate Is Nothing Then
                    drMaster("EInvoiceGetSubmissionRequestDate") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionRequestDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestDate
                End If

                ' Query request and response fields start empty, with the error flag at N.
                drMaster("EInvoiceGetSubmissionRequestBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBy
                drMaster("EInvoiceGetSubmissionRequestBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionRequestBody

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate Is Nothing Then
                    drMaster("EInvoiceGetSubmissionResponseDate") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionResponseDate") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseDate
                End If

                drMaster("EInvoiceGetSubmissionResponseBy") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBy
                drMaster("EInvoiceGetSubmissionResponseBody") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseBody
                drMaster("EInvoiceGetSubmissionResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseIsError
                drMaster("EInvoiceGetSubmissionResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorHttpStatusCode
                drMaster("EInvoiceGetSubmissionResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorCode
                drMaster("EInvoiceGetSubmissionResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorMessage
                drMaster("EInvoiceGetSubmissionResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorTarget
                drMaster("EInvoiceGetSubmissionResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionResponseErrorDetails


                ' The query output starts with no submission ID and a document count of 0.
                drMaster("EInvoiceGetSubmissionOutputSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputSubmissionUUID
                drMaster("EInvoiceGetSubmissionOutputDocumentCount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCount

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived Is Nothing Then
                    drMaster("EInvoiceGetSubmissionOutputDateTimeReceived") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionOutputDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDateTimeReceived
                End If

                ' Query output text fields start empty.
                drMaster("EInvoiceGetSubmissionOutputOverallStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputOverallStatus
                drMaster("EInvoiceGetSubmissionOutputDocumentUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentUUID
                drMaster("EInvoiceGetSubmissionOutputDocumentSubmissionUUID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentSubmissionUUID
                drMaster("EInvoiceGetSubmissionOutputDocumentLongID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentLongID
                drMaster("EInvoiceGetSubmissionOutputDocumentInternalID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentInternalID
                drMaster("EInvoiceGetSubmissionOutputDocumentTypeName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeName
                drMaster("EInvoiceGetSubmissionOutputDocumentTypeVersionName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTypeVersionName
                drMaster("EInvoiceGetSubmissionOutputDocumentIssuerTIN") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerTIN
                drMaster("EInvoiceGetSubmissionOutputDocumentIssuerName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentIssuerName
                drMaster("EInvoiceGetSubmissionOutputDocumentReceiverID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverID
                drMaster("EInvoiceGetSubmissionOutputDocumentReceiverName") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentReceiverName

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued Is Nothing Then
                    drMaster("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionOutputDocumentDateTimeIssued") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeIssued
                End If

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived Is Nothing Then
                    drMaster("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionOutputDocumentDateTimeReceived") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeReceived
                End If

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated Is Nothing Then
                    drMaster("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionOutputDocumentDateTimeValidated") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentDateTimeValidated
                End If

                ' Query output amounts start at 0.
                drMaster("EInvoiceGetSubmissionOutputDocumentTotalSales") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalSales
                drMaster("EInvoiceGetSubmissionOutputDocumentTotalDiscount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotalDiscount
                drMaster("EInvoiceGetSubmissionOutputDocumentNetAmount") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentNetAmount
                drMaster("EInvoiceGetSubmissionOutputDocumentTotal") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentTotal
                drMaster("EInvoiceGetSubmissionOutputDocumentStatus") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatus

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime Is Nothing Then
                    drMaster("EInvoiceGetSubmissionOutputCancelDateTime") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionOutputCancelDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputCancelDateTime
                End If

                If paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime Is Nothing Then
                    drMaster("EInvoiceGetSubmissionOutputRejectRequestDateTime") = DBNull.Value
                Else
                    drMaster("EInvoiceGetSubmissionOutputRejectRequestDateTime") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputRejectRequestDateTime
                End If

                ' Status reason and creator start empty.
                drMaster("EInvoiceGetSubmissionOutputDocumentStatusReason") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentStatusReason
                drMaster("EInvoiceGetSubmissionOutputDocumentCreatedByUserID") = paramMyAcCusDebitNoteM.EInvoiceGetSubmissionOutputDocumentCreatedByUserID

                If paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate Is Nothing Then
                    drMaster("EInvoiceCancelRequestDate") = DBNull.Value
                Else
                    drMaster("EInvoiceCancelRequestDate") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestDate
                End If

                ' Cancel request and response fields start empty, with the error flag at N.
                drMaster("EInvoiceCancelRequestBy") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBy
                drMaster("EInvoiceCancelRequestBody") = paramMyAcCusDebitNoteM.EInvoiceCancelRequestBody

                If paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate Is Nothing Then
                    drMaster("EInvoiceCancelResponseDate") = DBNull.Value
                Else
                    drMaster("EInvoiceCancelResponseDate") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseDate
                End If

                drMaster("EInvoiceCancelResponseBy") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBy
                drMaster("EInvoiceCancelResponseBody") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseBody
                drMaster("EInvoiceCancelResponseIsError") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseIsError
                drMaster("EInvoiceCancelResponseErrorHttpStatusCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorHttpStatusCode
                drMaster("EInvoiceCancelResponseErrorCode") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorCode
                drMaster("EInvoiceCancelResponseErrorMessage") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorMessage
                drMaster("EInvoiceCancelResponseErrorTarget") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorTarget
                drMaster("EInvoiceCancelResponseErrorDetails") = paramMyAcCusDebitNoteM.EInvoiceCancelResponseErrorDetails
                ' The process stamp starts at 0, with an empty name and user.
                drMaster("EInvoiceProcessStamp") = paramMyAcCusDebitNoteM.EInvoiceProcessStamp
                drMaster("EInvoiceProcessName") = paramMyAcCusDebitNoteM.EInvoiceProcessName
                drMaster("EInvoiceProcessBy") = paramMyAcCusDebitNoteM.EInvoiceProcessBy

                If paramMyAcCusDebitNoteM.EInvoiceProcessStartDate Is Nothing Then
                    drMaster("EInvoiceProcessStartDate") = DBNull.Value
                Else
                    drMaster("EInvoiceProcessStartDate") = paramMyAcCusDebitNoteM.EInvoiceProcessStartDate
                End If

                If paramMyAcCusDebitNoteM.EInvoiceProcessEndDate Is Nothing Then
                    drMaster("EInvoiceProcessEndDate") = DBNull.Value
                Else
                    drMaster("EInvoiceProcessEndDate") = paramMyAcCusDebitNoteM.EInvoiceProcessEndDate
                End If

                ' The log, self-service link and match fields are empty for a new document.
                drMaster("EInvoiceProcessLog") = paramMyAcCusDebitNoteM.EInvoiceProcessLog
                drMaster("EInvoiceSEPSelfServiceUrl") = paramMyAcCusDebitNoteM.EInvoiceSEPSelfServiceUrl
                drMaster("EInvoiceMatchType") = paramMyAcCusDebitNoteM.EInvoiceMatchType
                drMaster("EInvoiceMatchDocumentNo") = paramMyAcCusDebitNoteM.EInvoiceMatchDocumentNo
                drMaster("EInvoiceMatchReferenceNumber") = paramMyAcCusDebitNoteM.EInvoiceMatchReferenceNumber

                ' The header row is added to its table before the lines, to match the write order
                ' below.
                dtMaster.Rows.Add(drMaster)

                ' Each model line becomes one new detail row. An empty list saves a header with no
                ' lines and with totals of 0.
                For Each myAcCusDebitNoteD As ValbeRo.EldeNix.DynaMod.Models.AcCusDebitNoteD In paramMyAcCusDebitNoteD

                    Dim drDetail As DataRow = dtDetail.NewRow
                    ' The line's random key and the header's ID. ItemNo restarts at 1 for each
                    ' document.
                    drDetail("AcCusDebitNoteDID") = myAcCusDebitNoteD.AcCusDebitNoteDID
                    drDetail("AcCusDebitNoteMID") = myAcCusDebitNoteD.AcCusDebitNoteMID
                    drDetail("ItemNo") = myAcCusDebitNoteD.ItemNo
                    drDetail("ItemDisplaySeq") = myAcCusDebitNoteD.ItemDisplaySeq
                    drDetail("AcCompanyID") = myAcCusDebitNoteD.AcCompanyID
                    drDetail("AcStockID") = myAcCusDebitNoteD.AcStockID
                    drDetail("AcStockUOMID") = myAcCusDebitNoteD.AcStockUOMID
                    ' Prices and totals are stored exactly as DoCalculate computed them.
                    drDetail("ItemUnitPrice") = myAcCusDebitNoteD.ItemUnitPrice
                    drDetail("ItemQuantity") = myAcCusDebitNoteD.ItemQuantity
                    drDetail("ItemGrossTotal") = myAcCusDebitNoteD.ItemGrossTotal

                    ' Nothing strings go in as DBNull.Value. An empty string is kept as an empty
                    ' string, not as NULL.
                    If myAcCusDebitNoteD.ItemDiscountType Is Nothing Then
                        drDetail("ItemDiscountType") = DBNull.Value
                    Else
                        drDetail("ItemDiscountType") = myAcCusDebitNoteD.ItemDiscountType
                    End If


                    ' The discount and local figures follow the rate of 1 set on the line.
                    drDetail("ItemDiscountAmount") = myAcCusDebitNoteD.ItemDiscountAmount
                    drDetail("ItemTotalPrice") = myAcCusDebitNoteD.ItemTotalPrice
                    drDetail("ItemCurrencyRate") = myAcCusDebitNoteD.ItemCurrencyRate
                    drDetail("ItemLocalGrossTotal") = myAcCusDebitNoteD.ItemLocalGrossTotal
                    drDetail("ItemLocalDiscountAmount") = myAcCusDebitNoteD.ItemLocalDiscountAmount
                    drDetail("ItemLocalTotalPrice") = myAcCusDebitNoteD.ItemLocalTotalPrice

                    If myAcCusDebitNoteD.ItemRemark1 Is Nothing Then
                        drDetail("ItemRemark1") = DBNull.Value
                    Else
                        drDetail("ItemRemark1") = myAcCusDebitNoteD.ItemRemark1
                    End If

                    If myAcCusDebitNoteD.ItemRemark2 Is Nothing Then
                        drDetail("ItemRemark2") = DBNull.Value
                    Else
                        drDetail("ItemRemark2") = myAcCusDebitNoteD.ItemRemark2
                    End If

                    ' N for imported lines, with an empty match type, an empty match document and
                    ' MatchItemNo 0.
                    drDetail("MatchIsActive") = myAcCusDebitNoteD.MatchIsActive
                    If myAcCusDebitNoteD.MatchType Is Nothing Then
                        drDetail("MatchType") = DBNull.Value
                    Else
                        drDetail("MatchType") = myAcCusDebitNoteD.MatchType
                    End If

                    If myAcCusDebitNoteD.MatchDocumentNo Is Nothing Then
                        drDetail("MatchDocumentNo") = DBNull.Value
                    Else
                        drDetail("MatchDocumentNo") = myAcCusDebitNoteD.MatchDocumentNo
                    End If

                    drDetail("MatchItemNo") = myAcCusDebitNoteD.MatchItemNo

                    If myAcCusDebitNoteD.CreateBy Is Nothing Then
                        drDetail("CreateBy") = DBNull.Value
                    Else
                        drDetail("CreateBy") = myAcCusDebitNoteD.CreateBy
                    End If

                    If myAcCusDebitNoteD.CreateDate Is Nothing Then
                        drDetail("CreateDate") = DBNull.Value
                    Else
                        drDetail("CreateDate") = myAcCusDebitNoteD.CreateDate
                    End If

                    If myAcCusDebitNoteD.EditBy Is Nothing Then
                        drDetail("EditBy") = DBNull.Value
                    Else
                        drDetail("EditBy") = myAcCusDebitNoteD.EditBy
                    End If

                    If myAcCusDebitNoteD.EditDate Is Nothing Then
                        drDetail("EditDate") = DBNull.Value
                    Else
                        drDetail("EditDate") = myAcCusDebitNoteD.EditDate
                    End If

                    ' New lines start with Stamp 0.
                    drDetail("Stamp") = myAcCusDebitNoteD.Stamp

                    If myAcCusDebitNoteD.AcTaxID Is Nothing Then
                        drDetail("AcTaxID") = DBNull.Value
                    Else
                        drDetail("AcTaxID") = myAcCusDebitNoteD.AcTaxID
                    End If

                    ' Both flags are N for every imported line.
                    drDetail("ItemIsGSTInclusive") = myAcCusDebitNoteD.ItemIsGSTInclusive
                    drDetail("ItemIsCapitalGoods") = myAcCusDebitNoteD.ItemIsCapitalGoods
                    ' The rate comes from AcTax, and the with-GST and without-GST figures are as
                    ' computed in DoCalculate.
                    drDetail("ItemGSTPercent") = myAcCusDebitNoteD.ItemGSTPercent
                    drDetail("ItemUnitPriceInput") = myAcCusDebitNoteD.ItemUnitPriceInput
                    drDetail("ItemUnitPriceWithGST") = myAcCusDebitNoteD.ItemUnitPriceWithGST
                    drDetail("ItemUnitPriceWithoutGST") = myAcCusDebitNoteD.ItemUnitPriceWithoutGST
                    drDetail("ItemGrossTotalWithGST") = myAcCusDebitNoteD.ItemGrossTotalWithGST
                    drDetail("ItemGrossTotalWithoutGST") = myAcCusDebitNoteD.ItemGrossTotalWithoutGST
                    drDetail("ItemDiscountAmountWithGST") = myAcCusDebitNoteD.ItemDiscountAmountWithGST
                    drDetail("ItemDiscountAmountWithoutGST") = myAcCusDebitNoteD.ItemDiscountAmountWithoutGST
                    drDetail("ItemTotalPriceWithGST") = myAcCusDebitNoteD.ItemTotalPriceWithGST
                    drDetail("ItemTotalPriceWithoutGST") = myAcCusDebitNoteD.ItemTotalPriceWithoutGST
                    drDetail("ItemGSTAmount") = myAcCusDebitNoteD.ItemGSTAmount
                    drDetail("ItemLocalGSTAmount") = myAcCusDebitNoteD.ItemLocalGSTAmount
                    drDetail("ItemLocalGrossTotalWithGST") = myAcCusDebitNoteD.ItemLocalGrossTotalWithGST
                    drDetail("ItemLocalGrossTotalWithoutGST") = myAcCusDebitNoteD.ItemLocalGrossTotalWithoutGST
                    drDetail("ItemLocalDiscountAmountWithGST") = myAcCusDebitNoteD.ItemLocalDiscountAmountWithGST
                    drDetail("ItemLocalDiscountAmountWithoutGST") = myAcCusDebitNoteD.ItemLocalDiscountAmountWithoutGST
                    drDetail("ItemLocalTotalPriceWithGST") = myAcCusDebitNoteD.ItemLocalTotalPriceWithGST
                    drDetail("ItemLocalTotalPriceWithoutGST") = myAcCusDebitNoteD.ItemLocalTotalPriceWithoutGST
                    ' Accounts, department and job from the company settings.
                    drDetail("AccountNoItem") = myAcCusDebitNoteD.AccountNoItem
                    drDetail("AccountNoGST") = myAcCusDebitNoteD.AccountNoGST
                    drDetail("AcAccountDepartmentID") = myAcCusDebitNoteD.AcAccountDepartmentID
                    drDetail("AcAccountJobID") = myAcCusDebitNoteD.AcAccountJobID

                    If myAcCusDebitNoteD.AcTariffID Is Nothing Then
                        drDetail("AcTariffID") = DBNull.Value
                    Else
                        drDetail("AcTariffID") = myAcCusDebitNoteD.AcTariffID
                    End If

                    If myAcCusDebitNoteD.StockBarcode Is Nothing Then
                        drDetail("StockBarcode") = DBNull.Value
                    Else
                        drDetail("StockBarcode") = myAcCusDebitNoteD.StockBarcode
                    End If


                    If myAcCusDebitNoteD.ItemRemark3 Is Nothing Then
                        drDetail("ItemRemark3") = DBNull.Value
                    Else
                        drDetail("ItemRemark3") = myAcCusDebitNoteD.ItemRemark3
                    End If

                    If myAcCusDebitNoteD.AcEInvoiceItemClassificationID Is Nothing Then
                        drDetail("AcEInvoiceItemClassificationID") = DBNull.Value
                    Else
                        drDetail("AcEInvoiceItemClassificationID") = myAcCusDebitNoteD.AcEInvoiceItemClassificationID
                    End If

                    ' DoCalculate fills the description from the remark text, cut to at most 300
                    ' characters.
                    drDetail("EInvoiceItemDescription") = myAcCusDebitNoteD.EInvoiceItemDescription
                    drDetail("EInvoiceItemUnitPrice") = myAcCusDebitNoteD.EInvoiceItemUnitPrice
                    drDetail("AcEInvoiceItemTaxTypeID") = myAcCusDebitNoteD.AcEInvoiceItemTaxTypeID
                    ' The rate comes from AcTax and the amount from the sheet's TaxAmt, as set in
                    ' DoCalculate.
                    drDetail("EInvoiceItemTaxRate") = myAcCusDebitNoteD.EInvoiceItemTaxRate
                    drDetail("EInvoiceItemTaxAmount") = myAcCusDebitNoteD.EInvoiceItemTaxAmount

                    If myAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails Is Nothing Then
                        drDetail("EInvoiceItemTaxExemptionDetails") = DBNull.Value
                    Else
                        drDetail("EInvoiceItemTaxExemptionDetails") = myAcCusDebitNoteD.EInvoiceItemTaxExemptionDetails
                    End If


                    ' No amount is exempted from tax.
                    drDetail("EInvoiceItemAmountExemptedFromTax") = myAcCusDebitNoteD.EInvoiceItemAmountExemptedFromTax
                    ' Subtotal before discount and total excluding tax after it, for example 100
                    ' and 90.
                    drDetail("EInvoiceItemSubTotal") = myAcCusDebitNoteD.EInvoiceItemSubTotal
                    drDetail("EInvoiceItemTotalExcludingTax") = myAcCusDebitNoteD.EInvoiceItemTotalExcludingTax
                    drDetail("EInvoiceItemQuantity") = myAcCusDebitNoteD.EInvoiceItemQuantity

                    If myAcCusDebitNoteD.EInvoiceItemMeasurement Is Nothing Then
                        drDetail("EInvoiceItemMeasurement") = DBNull.Value
                    Else
                        drDetail("EInvoiceItemMeasurement") = myAcCusDebitNoteD.EInvoiceItemMeasurement
                    End If

                    ' The discount is an amount with a rate of 0, and the fee rate and fee amount
                    ' are 0.
                    drDetail("EInvoiceItemDiscountRate") = myAcCusDebitNoteD.EInvoiceItemDiscountRate
                    drDetail("EInvoiceItemDiscountAmount") = myAcCusDebitNoteD.EInvoiceItemDiscountAmount
                    drDetail("EInvoiceItemFeeChargeRate") = myAcCusDebitNoteD.EInvoiceItemFeeChargeRate
                    drDetail("EInvoiceItemFeeChargeAmount") = myAcCusDebitNoteD.EInvoiceItemFeeChargeAmount

                    If myAcCusDebitNoteD.EInvoiceItemProductTariffCode Is Nothing Then
                        drDetail("EInvoiceItemProductTariffCode") = DBNull.Value
                    Else
                        drDetail("EInvoiceItemProductTariffCode") = myAcCusDebitNoteD.EInvoiceItemProductTariffCode
                    End If

                    If myAcCusDebitNoteD.AcEInvoiceItemOriginCountryID Is Nothing Then
                        drDetail("AcEInvoiceItemOriginCountryID") = DBNull.Value
                    Else
                        drDetail("AcEInvoiceItemOriginCountryID") = myAcCusDebitNoteD.AcEInvoiceItemOriginCountryID
                    End If

                    ' Rows are added in list order, so the inserts follow ItemNo.
                    dtDetail.Rows.Add(drDetail)
                Next

                ' The master row is written before the detail rows, so the header already exists
                ' when its lines, which carry the same AcCusDebitNoteMID, are inserted.
                myConnection.Open()
                ' Disposing the transaction without a Commit rolls it back. If the detail insert
                ' throws, the header insert is undone with it, and the document number stays free
                ' for the next run.
                Using myTransaction As SqlClient.SqlTransaction = myConnection.BeginTransaction()
                    ' The command builders create their INSERT commands from these select
                    ' commands, so the transaction is attached here, before either Update runs.
                    daMaster.SelectCommand.Transaction = myTransaction
                    daDetail.SelectCommand.Transaction = myTransaction
                    daMaster.Update(dtMaster)
                    daDetail.Update(dtDetail)
                    ' Commit runs only after both Updates have returned. Leaving the Using
                    ' afterwards disposes a finished transaction.
                    myTransaction.Commit()
                End Using

            End Using

            ' Reached only after Commit.
            myResult = True

        Catch ex As Exception
            ' Only the message is returned, and the caller throws it as a new exception.
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' Runs pfPostCusDebitNoteEInvoice for one saved document on a connection of its own. It
    ''' returns True when the procedure completes and False with paramError set when it throws or
    ''' times out.
    ''' </summary>
    Private Function DoPostingTransaction(ByVal paramMyAcCusDebitNoteM As ValbeRo.EldeNix.DynaMod.Models.AcCusDebitNoteM,
                                      ByRef paramError As String) As Boolean
        ' Stays False unless the procedure runs to the end without throwing.
        Dim myResult As Boolean = False

        '1. Define your variables and objects here
        Try
            'Execute stored procedure
            Using sqlCon As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
                ' A separate connection, opened here apart from the one DoSaveToDatabase used. The
                ' posting therefore runs after the save has been committed.
                sqlCon.Open()

                ' The procedure is called by name in command text with a single parameter, the
                ' document ID.
                Dim myCmd As New SqlClient.SqlCommand("EXEC pfPostCusDebitNoteEInvoice @AcCusDebitNoteMID", sqlCon)
                ' Text is the right command type because the statement is an EXEC with a
                ' parameter, not a bare procedure name.
                myCmd.CommandType = CommandType.Text
                ' The timeout is counted in seconds, so a posting that runs longer than 600
                ' seconds throws and returns False.
                myCmd.CommandTimeout = 600 '10 mins of timeout

                'Add parameters for store procedure here:
                myCmd.Parameters.AddWithValue("AcCusDebitNoteMID", paramMyAcCusDebitNoteM.AcCusDebitNoteMID)

                'Execute command using executenonquery
                myCmd.ExecuteNonQuery()

                sqlCon.Close()
            End Using

            ' No result or message from the procedure is examined here. Finishing without an
            ' exception counts as success.
            myResult = True

        Catch ex As Exception
            ' The message goes back to the caller, which throws it.
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult

    End Function

    ''' <summary>
    ''' These are the names IsValidExcelColumns requires in the sheet. Each call appends them again
    ''' to the same list. The check only tests for presence, so repeats do not change its result,
    ''' although a missing name is then reported once per repeat.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' Clear runs first, so each call leaves exactly one copy of every name, even though
        ' DoSyncData calls this once per run.
        With FExpectedColumnList
            .Clear()
            ' Header columns. Together with the line columns below, they cover every column that
            ' DoSyncData reads from the sheet by name.
            .Add("Document Date")
            .Add("Document Number")
            .Add("Customer ID")
            .Add("CompanyName")

            ' SEQ is required like the other names, so a sheet without it goes to Error.
            .Add("SEQ")
            .Add("Stock ID")
            .Add("Item Remark 1")
            .Add("Quantity")
            .Add("UOM ID")
            .Add("Unit Price")
            .Add("Discount")
            .Add("Amount")

            ' Location ID is required because every location is checked before any document is
            ' built.
            .Add("Location ID")

            .Add("Classification")

            ' Salesman ID and TERMS must exist as columns, but blank cells are allowed. Blanks are
            ' saved as NA and CASH.
            .Add("Salesman ID")
            .Add("TERMS")
            .Add("Document Reference")
            .Add("Document Remark")
            .Add("Document Number Orig")
            ' The three tax columns must exist even when their cells are blank. A blank TaxAmt
            ' counts as 0, while a blank Tax code is looked up in AcTax as an empty ID.
            .Add("Tax")
            .Add("TaxInclusive")
            .Add("TaxAmt")

        End With
    End Sub

    ''' <summary>
    ''' Returns True only when every expected name is a column of the first table. Each missing name
    ''' is appended to paramColumnsNotFound in list order. A DataSet with no tables throws inside
    ''' the Try and returns False.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        ' Starts False, so any exception leaves the result False.
        Dim isValid As Boolean = False

        Try

            ' Counts the missing names, while the list passed in receives the same names.
            Dim myColumnNotFoundCount As Integer = 0

            ' Every expected name is tested, and the loop does not stop at the first miss, so the
            ' report lists them all.
            For Each colName As String In FExpectedColumnList
                ' A Nothing dataset, or one with no tables, throws here on the first name, before
                ' any name has been added to the list.
                Dim index As Integer = dsExcelImported.Tables(0).Columns.IndexOf(colName)
                If index < 0 Then
                    myColumnNotFoundCount += 1
                    paramColumnsNotFound.Add(colName)
                End If
            Next

            ' Zero missing names means the sheet is valid. For a sheet missing Tax and TaxAmt the
            ' count is 2 and the result is False.
            If myColumnNotFoundCount = 0 Then
                isValid = True
            Else
                isValid = False
            End If

        Catch ex As Exception
            ' In this case paramColumnsNotFound stays empty, so the Error report for such a file
            ' shows the heading with no column names under it.
            isValid = False
        End Try

        Return isValid

    End Function

End Class
