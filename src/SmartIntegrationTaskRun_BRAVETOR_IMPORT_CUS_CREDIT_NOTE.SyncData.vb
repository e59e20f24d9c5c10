' Imports credit notes from spreadsheet files in the configured import folder, one file at a time
' in name order, and turns each distinct document number into a saved and posted customer credit
' note. Each file passes through stages that must run in order: column-name and value cleanup, a
' column-layout check, existence checks for every Location ID and then every Customer ID, per-row
' tax validation, and then per-document calculation, saving and posting. SyncStatus and
' isMoveToError carry state for the current file, while bError builds up across files and decides
' the final status. Depending on its outcome, a file is copied to the Processed or Error subfolder
' and deleted, or left in place. An exception thrown anywhere stops the whole run inside the outer
' Catch.
Imports System.IO
Imports DevExpress.Spreadsheet
Imports FlexCel.Core
Imports System.Security.Cryptography
Imports System.Text
Imports FlexCel.Render
Imports SmartAccLibrary
Imports SmartEInvoiceRestClient
Imports SmartAccLibrary.FileParser
Imports ValbeRo.EldeNix.DynaMod.Models
Imports Newtonsoft.Json.Linq
Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_CREDIT_NOTE
Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Processes every matching file and sets SyncStatus to Success only when no file raised
    ''' bError. Any exception ends the loop, so files after the failing one are not touched in that
    ''' run.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Reset before the first file because the document loop reads isHasError and ErrorMsg
        ' after each DoCalculate call and must not act on values left from a previous run;
        ' isMoveToError is likewise reset after each file that goes to Error.
        Me.isHasError = False
        Me.ErrorMsg = ""
        Me.isMoveToError = False

        Dim intSuccessCount As Integer = 0
        Dim strTimeStamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim strErrorLogTempPath As String = String.Empty


        ' Prepares the expected column list that IsValidExcelColumns compares each file against
        ' further down, so it has to run before the file loop.
        DoInit_ExpectedColumnList()

        ' A new connection is built from the stored connection string. The system settings object
        ' and the e-invoice client manager are created once here and shared by every DoCalculate
        ' call across all files.
        Me.myConnection = New System.Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Dim objAcSystemSetting As New SmartCompanySystemSetting(Me.AcCompanyID, Me.myConnection)
        Dim objSmartEInvoiceRestApiClientManager As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)

        Try
            ' Run-wide failure flag. Once any file sets it, it stays set, so the final status is
            ' Failed even if later files import cleanly.
            Dim bError As Boolean = False

            Dim objSmartIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)


            Dim Cnt As Integer = 0
            Dim TotalFile As Integer = 0

            'Sub Folder
            Dim strImportPath As String = Me.ImportPath
            Dim strFormatName As String = Me.FileFormatFileName

            ' Both subfolders live inside the import folder and are only created on first use,
            ' just before a file is moved into them.
            Dim strErrorPath As String = System.IO.Path.Combine(strImportPath, "Error")
            Dim strProcessedPath As String = System.IO.Path.Combine(strImportPath, "Processed")

            ' FileFormatFileName is used as a search pattern, so wildcards can select several
            ' files. Only the top folder is scanned, which keeps the Error and Processed
            ' subfolders out of the list, and sorting makes processing follow file name order.
            Dim arrImportFiles() As String = System.IO.Directory.GetFiles(strImportPath, strFormatName, SearchOption.TopDirectoryOnly)
            Array.Sort(arrImportFiles)
            TotalFile = arrImportFiles.Length

            ' One progress step per file. Position advances at the start of each file, so it
            ' reaches the maximum when the last file begins.
            Me.pbarMaster.Properties.Maximum = TotalFile
            Me.pbarMaster.Position = 0

            ' The progress text for each file is also written to the log, so the log shows which
            ' file each later message belongs to.
            For Each strFile In arrImportFiles
                ' SyncStatus is per file: it is reset here, turned Failed by a missing location or
                ' customer or by a failed move to Processed, and folded into bError at the end of
                ' the iteration.
                SyncStatus = SyncStatusEnum.Success
                ' Marks that this file held a document number with more than one document date;
                ' such a file is copied to Processed but not deleted from the import folder.
                Dim bFileDuplicate As Boolean = False

                Cnt += 1
                intSuccessCount += 1

                Me.lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", strFile, Cnt.ToString("n0"), TotalFile.ToString("n0"))
                DoAddLog(Me.lblProgress.Text)

                With Me.pbarMaster
                    .Position = .Position + 1
                End With
                ' DoEvents processes pending window messages so that the label and progress bar
                ' updates appear while the loop keeps working.
                Application.DoEvents()

                ' Collects only the column-format error text for this file; every other error goes
                ' straight to SyncErrorLog.
                Dim SbErrorLog As New System.Text.StringBuilder

                Dim objSmartExcelLib As New SmartExcelLib()
                ' DatasetForProcessing holds what the import read. Its first table is treated as
                ' the sheet, and every later step reads only Tables(0).
                objSmartExcelLib.DoImportFile(strFile, True)

                Dim ds As DataSet = objSmartExcelLib.DatasetForProcessing
                If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                    Dim dt As DataTable = ds.Tables(0)
                    For Each dt_Col As DataColumn In dt.Columns
                        ' Non-breaking spaces (Chr(160)) become ordinary spaces and the name is
                        ' trimmed. This lets a header typed with a non-breaking space between its
                        ' words still match the column names used below.
                        dt_Col.ColumnName = dt_Col.ColumnName.Replace(Chr(160), " ").Trim
                    Next

                    'trim the values of the accepted columns
                    Dim AcceptedColumns() As String = {
                        "Document Number",
                        "Customer ID",
                        "CompanyName",
                        "Salesman ID",
                        "TERMS",
                        "Document Reference",
                        "Document Number Original",
                        "Document Remark",
                        "Stock ID",
                        "Item Remark 1",
                        "UOM ID",
                        "Tax",
                        "Location ID",
                        "Classification",
                        "Tax Type ID"
                        }
                    ' Values in these text columns are trimmed in place so that the existence
                    ' checks, the distinct lists and the Document Number filter all compare the
                    ' same text; for example, a cell " CN01 " becomes "CN01". Columns absent from
                    ' the sheet are skipped.
                    For Each dr As DataRow In dt.Rows
                        For Each columnName As String In AcceptedColumns
                            ' The IsDBNull check keeps null cells null rather than turning them
                            ' into empty strings; the blank filters below exclude both alike.
                            If dt.Columns.Contains(columnName) AndAlso Not IsDBNull(dr(columnName)) Then
                                dr(columnName) = dr(columnName).ToString.Trim
                            End If
                        Next
                    Next
                End If

                Dim invalidColumnNameList As New List(Of String)
                ' IsValidExcelColumns fills invalidColumnNameList with the expected columns it did
                ' not find. Each name is written under the heading in both this file's log text
                ' and SyncErrorLog.
                If Not IsValidExcelColumns(ds, invalidColumnNameList) Then
                    SbErrorLog.AppendLine()
                    SbErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", strFile, vbCrLf))
                    Me.SyncErrorLog.AppendLine()
                    Me.SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", strFile, vbCrLf))

                    For Each Data As String In invalidColumnNameList
                        SbErrorLog.AppendLine(String.Format("{0}", Data))
                        Me.SyncErrorLog.AppendLine(String.Format("{0}", Data))
                    Next

                    DoAddLog(SbErrorLog.ToString)

                    ' Copy with overwrite followed by delete acts as a move that replaces any
                    ' same-named file already in Error. If either step throws, the reason is
                    ' recorded and the file may remain in the import folder.
                    If Not Directory.Exists(strErrorPath) Then
                        Directory.CreateDirectory(strErrorPath)
                    End If
                    Try
                        File.Copy(strFile, Path.Combine(strErrorPath, Path.GetFileName(strFile)), True)
                        File.Delete(strFile)
                    Catch ex As Exception
                        Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", strErrorPath, ex.Message))
                    End Try
                    ' The file counts as failed, and the loop goes on to the next file without
                    ' doing any location, customer or document work.
                    SyncStatus = SyncStatusEnum.Failed
                    bError = True

                    Continue For
                End If

                Dim dvLocationID As DataView
                Dim dtLocationID As DataTable
                ' An expression column computes the trimmed Location ID so the row filter can drop
                ' blank and null locations. The column stays in Tables(0) for the rest of this
                ' file but is not picked by the later ToTable calls, which name their columns.
                ds.Tables(0).Columns.Add("LocationTrim", GetType(String), "TRIM([Location ID])")
                dvLocationID = New DataView(ds.Tables(0))
                dvLocationID.RowFilter = "LocationTrim IS NOT NULL AND LocationTrim <> ''"
                Dim arrColStrLocationID() As String = {"Location ID"}
                ' Passing True to ToTable keeps distinct values only, so each location is looked
                ' up once. For example, rows with L1, L1, L2 and a blank give two lookups.
                dtLocationID = dvLocationID.ToTable(True, arrColStrLocationID)

                Dim ErrorLocationIDMsg As New StringBuilder
                ' Every missing location is logged rather than stopping at the first, so one run
                ' reports all of them; any miss marks the file Failed.
                For Each drLocationID As DataRow In dtLocationID.Rows


                    Dim LocationID As String = drLocationID.Item("Location ID").ToString()

                    Dim isExists As Boolean = SmartIntegrationLib.IsLocationExists(LocationID, Me.myDBConnection)
                    If isExists = False Then
                        DoAddLog(String.Format("Location ID: {0} not found.", LocationID))
                        ErrorLocationIDMsg.AppendLine(String.Format("Location ID: {0} not found.", LocationID))
                        Me.SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", LocationID))
                        Me.SyncStatus = SyncStatusEnum.Failed
                    End If
                Next

                ' Customer checks run only if every location exists. When either check fails, the
                ' file is neither imported nor moved, so it stays in the import folder and matches
                ' the search pattern again on the next run.
                If Me.SyncStatus <> SyncStatusEnum.Failed Then
                    Dim dvCustomerID As DataView
                    Dim dtCustomerID As DataTable
                    ' Uses the same pattern as for locations: a trimmed expression column, a
                    ' non-blank filter, distinct Customer IDs and one lookup each.
                    ds.Tables(0).Columns.Add("CustomerTrim", GetType(String), "TRIM([Customer ID])")
                    dvCustomerID = New DataView(ds.Tables(0))
                    dvCustomerID.RowFilter = "CustomerTrim IS NOT NULL AND CustomerTrim <> ''"
                    Dim ArrayStringsCustomerID() As String = {"Customer ID"}
                    dtCustomerID = dvCustomerID.ToTable(True, ArrayStringsCustomerID)

                    Dim ErrorCustomerIDMsg As New StringBuilder
                    For Each drCustomerID As DataRow In dtCustomerID.Rows
                        Dim CustomerID As String = drCustomerID.Item("Customer ID").ToString()

                        Dim isExists As Boolean = SmartIntegrationLib.IsExists_AcCustomerID(CustomerID, myDBConnection)
                        If isExists = False Then
                            DoAddLog(String.Format("Customer ID: {0} not found.", CustomerID))
                            ErrorCustomerIDMsg.AppendLine(String.Format("Customer ID: {0} not found.", CustomerID))
                            Me.SyncErrorLog.AppendLine(String.Format("Customer ID: {0} not found.", CustomerID))
                            Me.SyncStatus = SyncStatusEnum.Failed
                        End If
                    Next

                    ' From here on the file is valid at header level. The remaining errors are per
                    ' document and send the file to Error without stopping the other documents.
                    If Me.SyncStatus <> SyncStatusEnum.Failed Then

                        ' Holds document numbers whose rows failed tax validation; every one of
                        ' these is skipped in the document loop below.
                        Dim ErrorRecordDocumentListEN As New List(Of String)
                        Dim eInvoiceItemTaxTypeNotFoundList As New List(Of String)
                        ' When the sheet lacks a Tax Type ID column, only a notice naming the
                        ' default is logged, and the column is also left out of the line columns
                        ' passed to DoCalculate.
                        If Not ds.Tables(0).Columns.Contains("Tax Type ID") Then
                            DoAddLog(String.Format("{0} column not found. Defaulting to {1}.", "Tax Type ID", "06"))
                        Else
                            Dim _dv As New DataView(ds.Tables(0))
                            Dim ColArrayStrings() As String = {"Tax Type ID"}
                            Dim _dt As DataTable = _dv.ToTable(True, ColArrayStrings)

                            ' Each distinct keyed-in Tax Type ID is checked against the database
                            ' once, and unknown ones are collected so that the row loop can match
                            ' against them without another query.
                            For Each drAcEInvoiceItemTaxTypeID As DataRow In _dt.Rows
                                Dim _dataValue As String
                                If SmartIntegrationLib.IsExcelValueKeyedIn(drAcEInvoiceItemTaxTypeID, "Tax Type ID") Then
                                    _dataValue = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(drAcEInvoiceItemTaxTypeID, "Tax Type ID")
                                    ' The list also works as a guard, so a value already known to
                                    ' be missing is not queried again.
                                    If Not eInvoiceItemTaxTypeNotFoundList.Contains(_dataValue) AndAlso Not SmartIntegrationLib.IsExists_AcEInvoiceItemTaxTypeID(_dataValue, myDBConnection) Then
                                        eInvoiceItemTaxTypeNotFoundList.Add(_dataValue)
                                    End If
                                End If
                            Next
                        End If

                        ' Starts at 1 for the header row and is incremented before use, so the
                        ' first data row is reported as row 2, matching the sheet's own row
                        ' numbers.
                        Dim rowIndex As Integer = 1 'skip excel header
                        For Each drRow As DataRow In ds.Tables(0).Rows
                            rowIndex = rowIndex + 1

                            ' The three flags drive the tax rules below, which are checked in a
                            ' fixed order; only the first failing rule is reported for a row.
                            Dim has_Tax As Boolean = SmartIntegrationLib.IsExcelValueKeyedIn(drRow, "Tax")
                            Dim has_AcBaseTaxTypeId As Boolean = SmartIntegrationLib.IsExcelValueKeyedIn(drRow, "Tax Type ID")
                            Dim has_TaxAmt As Boolean = SmartIntegrationLib.IsExcelValueKeyedIn(drRow, "TaxAmt")

                            Dim documentNumber As String = drRow.Item("Document Number").ToString()

                            Dim _errMessage As String = String.Empty
                            ' Rule order: Tax must be an allowed code; a keyed-in Tax Type ID must
                            ' exist; Tax together with Tax Type ID needs TaxAmt; TaxAmt needs
                            ' both. For example, Tax and Tax Type ID filled with TaxAmt empty
                            ' fails the third rule, only TaxAmt filled fails the fourth, and all
                            ' three empty passes.
                            If has_Tax AndAlso Not SmartIntegrationLib.IsAllowedImportTaxID(drRow.Item("Tax").ToString()) Then
                                _errMessage = String.Format("Tax ({0}) is not an accepted tax code. Accepted codes are {1}.", drRow.Item("Tax").ToString.Trim, SmartIntegrationLib.GetAllowedImportTaxIDDisplayList())
                            ElseIf has_AcBaseTaxTypeId AndAlso eInvoiceItemTaxTypeNotFoundList.Contains(SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(drRow, "Tax Type ID")) Then
                                _errMessage = String.Format("{0} ({1}) not found.", "Tax Type ID", SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(drRow, "Tax Type ID"))
                            ElseIf has_Tax AndAlso has_AcBaseTaxTypeId AndAlso Not has_TaxAmt Then
                                _errMessage = String.Format("Tax ({0}) and {1} ({2}) are keyed in but TaxAmt is empty.", drRow.Item("Tax").ToString, "Tax Type ID", drRow.Item("Tax Type ID").ToString)
                            ElseIf has_TaxAmt Then
                                If Not has_Tax OrElse Not has_AcBaseTaxTypeId Then
                                    _errMessage = String.Format("TaxAmt ({0}) is keyed in but Tax or {1} is empty.", drRow.Item("TaxAmt").ToString, "Tax Type ID")
                                End If
                            End If

                            ' A failing row excludes its whole document, because the number is
                            ' recorded and every row with it is skipped later. The file is flagged
                            ' for the Error folder, but the other documents still import.
                            If _errMessage.Length > 0 Then
                                Dim _mLine As String = $"Row {rowIndex.ToString}, Document Number {documentNumber}: {_errMessage} Document skipped."
                                DoAddLog(_mLine)
                                SyncErrorLog.AppendLine(_mLine)
                                ' Each document number is stored once, however many of its rows
                                ' fail.
                                If Not ErrorRecordDocumentListEN.Contains(documentNumber) Then
                                    ErrorRecordDocumentListEN.Add(documentNumber)
                                End If
                                Me.isMoveToError = True
                            End If
                        Next

                        ' Distinct Salesman IDs and Terms from all rows, including rows of skipped
                        ' documents, are passed to these helpers before any document is saved. A
                        ' null cell shows up in the list as Nothing, because Field(Of String)
                        ' returns Nothing for DBNull.
                        SmartIntegrationLib.DoAddSalesmans(ds.Tables(0).AsEnumerable().Select(Function(row) row.Field(Of String)("Salesman ID")).Distinct().ToList(), Me.myDBConnection)
                        SmartIntegrationLib.DoAddTerms(ds.Tables(0).AsEnumerable().Select(Function(row) row.Field(Of String)("TERMS")).Distinct().ToList(), Me.myDBConnection)

                        ' Distinct document numbers in first-appearance order. The total includes
                        ' skipped and blank numbers, so the counter shown in progress may end
                        ' below it.
                        Dim lstDocumentNumber As List(Of String) = ds.Tables(0).AsEnumerable().Select(Function(row) row.Field(Of String)("Document Number")).Distinct().ToList()
                        Dim SuccessCnt As Integer = 0
                        Dim TotalSuccessCnt As Integer = lstDocumentNumber.Count
                        For Each DocumentNumber As String In lstDocumentNumber
                            ' Blank or null numbers are skipped without a log entry; in Visual
                            ' Basic a Nothing string already compares equal to String.Empty here.
                            If DocumentNumber = String.Empty Or DocumentNumber Is Nothing Then Continue For

                            ' Documents listed by the tax check are not imported; the flag set
                            ' during that check already sends the file to Error.
                            If ErrorRecordDocumentListEN.Contains(DocumentNumber) Then
                                DoAddLog(String.Format("Record skipped due to tax validation error: {0}", DocumentNumber))
                                Application.DoEvents()

                                Continue For
                            End If

                            SuccessCnt += 1

                            Me.lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", DocumentNumber, SuccessCnt.ToString("n0"), TotalSuccessCnt.ToString("n0"))
                            DoAddLog(Me.lblProgress.Text)
                            Application.DoEvents()

                            ' A document number already in the database is left untouched and only
                            ' logged, which does not fail the file. Only new numbers are built,
                            ' saved and posted.
                            If Not SmartIntegrationLib.IsExists_AcCusCreditNoteMID(DocumentNumber, Me.myDBConnection) Then
                                DoAddLog(String.Format("Creating New Document: {0}", DocumentNumber))
                                Application.DoEvents()


                                Dim dv As DataView
                                Dim dt As DataTable
                                dv = New DataView(ds.Tables(0))
                                ' The filter is built from a parameterised pattern with the
                                ' document number bound in. The generated text serves as RowFilter
                                ' for both the header view and the line view of the same document.
                                Dim objSymeTra As New SymeTra("[Document Number] = @DocumentNumber#s")
                                objSymeTra.SetParameter("DocumentNumber", DocumentNumber, True)
                                dv.RowFilter = objSymeTra.GenerateScript(False)
                                Dim arrColStr() As String = {
                                    "Document Date",
                                    "Document Number",
                                    "Customer ID",
                                    "CompanyName",
                                    "Salesman ID",
                                    "TERMS",
                                    "Document Reference",
                                    "Document Number Original",
                                    "Document Remark",
                                    "Location ID",
                                    "Currency Rate"
                            }

                                ' ToTable with False keeps one header row for each sheet row of
                                ' this document, so the grouping below can compare them.
                                dt = dv.ToTable(False, arrColStr)

                                ' Grouping on Key fields compares by value, collapsing rows that
                                ' share both Document Date and Document Number into the first one.
                                ' For example, three CN01 rows with the same date give one header
                                ' row, while CN01 rows on two different dates give two rows and
                                ' are treated as a duplicate number. Other header fields, such as
                                ' Customer ID, come from the first row only.
                                dt = dt.AsEnumerable().GroupBy(Function(row) New With {Key .DocumentDate = row("Document Date"), Key .DocumentNumber = row("Document Number")}).Select(Function(grp) grp.First()).CopyToDataTable()
                                If dt.Rows.Count > 1 Then
                                    DoAddLog("----------------------------------------------------------------------------------------------------")
                                    DoAddLog(String.Format("Record skipped due to Duplicate Document Number within the Excel: {0}", DocumentNumber))
                                    DoAddLog("----------------------------------------------------------------------------------------------------" + vbCrLf)
                                    Application.DoEvents()
                                    ' bError makes the final status Failed; this file is left in
                                    ' the import folder after its copy to Processed.
                                    bError = True
                                    bFileDuplicate = True
                                    Continue For
                                End If

                                ' After the duplicate check, this loop sees a single header row.
                                For Each drRecord As DataRow In dt.Rows
                                    Dim DocumentDate As String = drRecord.Item("Document Date").ToString()
                                    Dim CustomerID As String = drRecord.Item("Customer ID").ToString()
                                    Dim SalesmanID As String = drRecord.Item("Salesman ID").ToString()
                                    Dim TermID As String = drRecord.Item("TERMS").ToString()
                                    Dim DocumentReference As String = drRecord.Item("Document Reference").ToString()
                                    Dim DocumentRemark As String = drRecord.Item("Document Remark").ToString()
                                    Dim DocumentNumberOriginal As String = drRecord.Item("Document Number Original").ToString()


                                    DoAddLog(String.Format("Document Date: {0}", DocumentDate))
                                    DoAddLog(String.Format("Customer ID : {0}", CustomerID))
                                    DoAddLog(String.Format("Salesman ID : {0}", SalesmanID))
                                    DoAddLog(String.Format("AcTerm ID : {0}", TermID))
                                    DoAddLog(String.Format("Document Reference : {0}", DocumentReference))
                                    DoAddLog(String.Format("Document Remark : {0}", DocumentRemark))
                                    DoAddLog(String.Format("Document Number Original : {0}", DocumentNumberOriginal))
                                    Application.DoEvents()

                                    ' The line view uses the same filter as the header, so every
                                    ' sheet row of the document becomes one line item.
                                    Dim dv1 As DataView
                                    dv1 = New DataView(ds.Tables(0))


                                    dv1.RowFilter = objSymeTra.GenerateScript(False)
                                    Dim arrColStr1 As New List(Of String)
                                    arrColStr1.AddRange({
                                        "Stock ID",
                                        "Item Remark 1",
                                        "Quantity",
                                        "UOM ID",
                                        "Unit Price",
                                        "Discount",
                                        "Tax",
                                        "TaxInclusive",
                                        "TaxAmt",
                                        "Amount",
                                        "Classification"
                                    })

                                    ' Tax Type ID is requested only when the sheet has it, because
                                    ' ToTable throws on a column name the table lacks.
                                    If ds.Tables(0).Columns.Contains("Tax Type ID") Then
                                        arrColStr1.Add("Tax Type ID")

                                    End If

                                    Dim dt1 As DataTable
                                    dt1 = dv1.ToTable(False, arrColStr1.ToArray())
                                    Dim itemNumber As Integer = 0
                                    ' This loop only parses and logs each line. The values read
                                    ' here are not passed on; DoCalculate receives dt1 itself.
                                    For Each drRecord1 As DataRow In dt1.Rows

                                        itemNumber += 1
                                        ' A Stock ID of "00" is logged as empty.
                                        Dim StockID As String = If(drRecord1.Item("Stock ID").ToString() = "00", String.Empty, drRecord1.Item("Stock ID").ToString())
                                        Dim UOMID As String = drRecord1.Item("UOM ID").ToString()
                                        Dim ItemRemark As String = drRecord1.Item("Item Remark 1").ToString()
                                        Dim Quantity As Decimal = 0
                                        Dim UnitPrice As Decimal = 0
                                        Dim Discount As Decimal = 0
                                        Dim TaxID As String = drRecord1.Item("Tax").ToString()
                                        Dim TaxAmt As Decimal = 0
                                        Dim Amount As Decimal = 0
                                        Dim Classification As String = drRecord1.Item("Classification").ToString()
                                        Dim EInvoiceItemTaxTypeID As String = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(drRecord1, "Tax Type ID")

                                        Try
                                        If Not String.IsNullOrEmpty(drRecord1.Item("TaxInclusive").ToString()) Then
                                            Dim dum_TaxInclusive As Integer = Convert.ToInt32(drRecord1.Item("TaxInclusive"))

                                        End If
                                        ' An empty cell leaves the value at 0. Non-numeric text
                                        ' makes Convert throw; its message is logged, and
                                        ' DoCalculate fails the document on the same value.
                                        If Not String.IsNullOrEmpty(drRecord1.Item("TaxAmt").ToString()) Then
                                            TaxAmt = Convert.ToDecimal(drRecord1.Item("TaxAmt"))
                                        End If
                                        If Not String.IsNullOrEmpty(drRecord1.Item("Quantity").ToString()) Then
                                            Quantity = Convert.ToDecimal(drRecord1.Item("Quantity"))
                                        End If
                                        If Not String.IsNullOrEmpty(drRecord1.Item("Unit Price").ToString()) Then
                                            UnitPrice = Convert.ToDecimal(drRecord1.Item("Unit Price"))
                                        End If
                                        If Not String.IsNullOrEmpty(drRecord1.Item("Discount").ToString()) Then
                                            Discount = Convert.ToDecimal(drRecord1.Item("Discount"))
                                        End If
                                        If Not String.IsNullOrEmpty(drRecord1.Item("Amount").ToString()) Then
                                            Amount = Convert.ToDecimal(drRecord1.Item("Amount"))
                                        End If
                                        Catch exLog As Exception
                                            DoAddLog(exLog.Message)
                                        End Try

                                        DoAddLog(String.Format("   Item No: {0}", itemNumber.ToString()))
                                        DoAddLog(String.Format("   Stock ID: {0}", StockID))
                                        DoAddLog(String.Format("   UOM ID: {0}", UOMID))
                                        DoAddLog(String.Format("   Item Remark 1 : {0}", ItemRemark))
                                        ' Quantity is logged without decimals, so 1.5 appears
                                        ' rounded in the log while dt1 keeps the full value.
                                        DoAddLog(String.Format("   Quantity : {0}", Quantity.ToString("N0")))
                                        DoAddLog(String.Format("   Unit Price : {0}", UnitPrice.ToString("N2")))
                                        DoAddLog(String.Format("   Discount : {0}", Discount.ToString("N2")))
                                        DoAddLog(String.Format("   Tax : {0}", TaxID))
                                        DoAddLog(String.Format("   TaxAmt : {0}", TaxAmt.ToString("N2")))
                                        DoAddLog(String.Format("   Amount : {0}", Amount.ToString("N2")))
                                        DoAddLog(String.Format("   Classification : {0}", Classification))
                                        DoAddLog(String.Format("   Tax Type ID : {0}", EInvoiceItemTaxTypeID))

                                        Application.DoEvents()
                                    Next

                                    ' DoCalculate fills these empty header and detail objects from
                                    ' dt and dt1, and the same objects are then passed on to
                                    ' saving and posting.
                                    Dim objAcCusCreditNoteM As New AcCusCreditNoteM
                                    Dim lstAcCusCreditNoteD As New List(Of AcCusCreditNoteD)

                                    Dim blnIsSuccess As Boolean = False
                                    Dim ErrorMsg As String = String.Empty

                                    ' The local ErrorMsg here is separate from the Me.ErrorMsg
                                    ' field; the two report different outcomes, which are handled
                                    ' below.
                                    blnIsSuccess = Me.DoCalculate(dt, dt1, objAcCusCreditNoteM, lstAcCusCreditNoteD, objAcSystemSetting, objSmartEInvoiceRestApiClientManager, ErrorMsg)

                                    ' isHasError marks a failure for this document only. It is
                                    ' logged with the document number and then cleared so the next
                                    ' document starts clean, and the file is sent to Error. Exit
                                    ' For leaves the header loop, which has a single row.
                                    If Me.isHasError = True Then
                                        DoAddLog("----------------------------------------------------------------------------------------------------")
                                        DoAddLog(Me.ErrorMsg)
                                        Me.SyncErrorLog.AppendLine(String.Format("{0}: {1}", DocumentNumber, Me.ErrorMsg))
                                        DoAddLog("----------------------------------------------------------------------------------------------------" + vbCrLf)

                                        Me.isHasError = False
                                        Me.ErrorMsg = ""
                                        Me.isMoveToError = True

                                        Exit For
                                    Else
                                        ' A False result without isHasError is thrown, which ends
                                        ' the whole run in the outer Catch and leaves this file
                                        ' and all later files in the import folder. Save and
                                        ' posting failures below take the same path.
                                        If blnIsSuccess = False Then
                                            Throw New Exception(ErrorMsg)
                                        Else
                                            Me.lblProgress.Text = String.Format("Saving document: {0}...", DocumentNumber)
                                            DoAddLog(lblProgress.Text)
                                            Application.DoEvents()

                                            Dim strSaveError As String = String.Empty
                                            ' Saving must succeed before posting is attempted;
                                            ' DoSaveToDatabase also receives the header table dt.
                                            If DoSaveToDatabase(objAcCusCreditNoteM, lstAcCusCreditNoteD, strSaveError, dt) = False Then
                                                Throw New Exception(strSaveError)
                                            End If

                                            Me.lblProgress.Text = String.Format("Posting document: {0}...", DocumentNumber)
                                            DoAddLog(lblProgress.Text)
                                            Application.DoEvents()

                                            Dim strPostingError As String = String.Empty
                                            If DoPostingTransaction(objAcCusCreditNoteM, strPostingError) = False Then
                                                Throw New Exception(strPostingError)
                                            End If
                                        End If
                                    End If
                                Next
                            Else
                                DoAddLog(String.Format("Record skipped due to Document already exists: {0}", DocumentNumber))
                                Application.DoEvents()

                                Continue For

                            End If
                        Next

                        ' This is the file's outcome: a tax-rule failure or a DoCalculate error
                        ' sends it to Error, even when other documents in it were saved and
                        ' posted.
                        If Me.isMoveToError Then
                            bError = True
                            If Not Directory.Exists(strErrorPath) Then
                                Directory.CreateDirectory(strErrorPath)
                            End If
                            Try
                                File.Copy(strFile, Path.Combine(strErrorPath, Path.GetFileName(strFile)), True)
                                File.Delete(strFile)
                            Catch ex As Exception
                                Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", strErrorPath, ex.Message))
                            End Try

                            ' Reset so the next file is judged only on its own rows.
                            Me.isMoveToError = False
                        Else
                            ' Otherwise the file goes to Processed. A failed copy or delete marks
                            ' only this file Failed and does not stop the run.
                            If Not Directory.Exists(strProcessedPath) Then
                                Directory.CreateDirectory(strProcessedPath)
                            End If
                            Try
                                File.Copy(strFile, Path.Combine(strProcessedPath, Path.GetFileName(strFile)), True)
                                ' If a duplicate has been found in this file, the file is copied
                                ' to Processed but also left in the import folder.
                                If bFileDuplicate = False Then
                                    File.Delete(strFile)
                                End If
                            Catch ex As Exception
                                DoAddLog(ex.Message)
                                Me.SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", strProcessedPath, ex.Message))
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Application.DoEvents()
                            End Try
                        End If
                    End If
                End If
                ' Folds the per-file status into the run-wide flag before the next file resets
                ' SyncStatus.
                If Me.SyncStatus = SyncStatusEnum.Failed Then bError = True
            Next

            ' bError is set by a duplicate document number and by any file that fails its checks or
            ' goes to Error.
            If bError = False Then
                Me.lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                Me.lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Reached by any exception, including the thrown calculation, save and posting errors.
            ' Only the message is kept in SyncErrorLog, and no file is moved here.
            Me.lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub
End Class
