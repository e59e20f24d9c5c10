' Imports customer debit notes from spreadsheet files in the import folder, one file at a time,
' then saves and posts each document. Each file goes through stages in order: a column check,
' Location ID and Customer ID lookups, and per-row tax checks. After those, salesmen and terms are
' registered, and each remaining Document Number is built by DoCalculate, stored by
' DoSaveToDatabase and posted by DoPostingTransaction. The per-file SyncStatus and the class
' fields isMoveToError, isHasError and ErrorMsg carry failures between these steps and decide
' whether the file goes to the Error or Processed subfolder. An exception not caught by the inner
' handlers ends the whole pass as Failed.
Imports System.IO
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraRichEdit.API.Native
Imports ValbeRo.EldeNix.DynaMod.Data
Imports ValbeRo.EldeNix.DynaMod.Models

Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase


#Region "Override Methods"
    ''' <summary>
    ''' Runs one import pass over every matching file and sets SyncStatus for the pass as a whole.
    ''' Each file is validated before anything is written, so a file that fails the column, location
    ''' or customer checks changes nothing in the database.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base behaviour runs first, before the flags below are reset for this pass.
        MyBase.DoSyncData()

        ' isHasError and ErrorMsg are class fields read right after each DoCalculate call, so they
        ' must start clear for the pass.
        isHasError = False
        ErrorMsg = ""

        ' isMoveToError decides, at the end of each file, whether the file goes to Error; it is
        ' cleared again after each move to Error.
        isMoveToError = False

        Dim CurrentDateStartTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim tempCurrentImport As Integer = 0

        Dim ImportTo As String = String.Empty

        ' Runs once per pass, before any file is validated.
        DoInit_ExpectedColumnList()

        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' The system setting and the e-invoice client manager are built once and shared by every
        ' DoCalculate call in the pass.
        Dim mySystemSetting As New SmartCompanySystemSetting(AcCompanyID, myConnection)

        Dim myEInvoiceApiClientManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)

        Try

            Dim isError As Boolean = False

            Dim myMgr As New SmartIntegrationManager(myDBConnection.DBConnectionString)

            Dim currentCount As Integer = 0
            Dim totalFileCount As Integer = 0

            ' The Error and Processed folders sit inside the import folder, and the search below
            ' is top-level only, so files already moved there are not picked up again.
            Dim pFilepath As String = ImportPath
            Dim pFileFormat As String = FileFormatFileName

            Dim pathError As String = Path.Combine(pFilepath, "Error")
            Dim pathProcessed As String = Path.Combine(pFilepath, "Processed")

            ' Files are processed in sorted name order, for example A_01.xlsx before A_02.xlsx,
            ' which makes reruns repeat the same order. A missing import folder throws here and
            ' ends the pass through the outer Catch.
            Dim listOfFiles() As String = Directory.GetFiles(pFilepath, pFileFormat, SearchOption.TopDirectoryOnly)
            Array.Sort(listOfFiles)

            totalFileCount = listOfFiles.Length
            ' The bar counts files, not documents, and is advanced before each file is processed,
            ' so it reaches its maximum while the last file is still running.
            pbarMaster.Properties.Maximum = totalFileCount
            pbarMaster.Position = 0

            For Each sFile As String In listOfFiles

                ' SyncStatus is reset for each file, so the checks at 170 and 192 react only to
                ' failures in the current file.
                SyncStatus = SyncStatusEnum.Success
                Dim isFileDuplicate As Boolean = False

                currentCount += 1
                tempCurrentImport += 1

                ' The label text doubles as the log entry, so the log shows which file every
                ' following message belongs to.
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", sFile, currentCount.ToString("n0"), totalFileCount.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets the form repaint the label and progress bar between long steps.
                Application.DoEvents()

                Dim ValidationErrorMessages = New System.Text.StringBuilder

                'excel start
                Dim br As New SmartExcelLib
                ' The parsed sheets are read from DatasetForProcessing below. The guard at 79
                ' covers a result that is Nothing or has no tables.
                br.DoImportFile(sFile, True)

                Dim ExcelValueDatasetFromExcel As DataSet = br.DatasetForProcessing
                If ExcelValueDatasetFromExcel IsNot Nothing AndAlso ExcelValueDatasetFromExcel.Tables.Count > 0 Then

                    Dim dtExcelValue As DataTable = ExcelValueDatasetFromExcel.Tables(0)

                    For Each col As DataColumn In dtExcelValue.Columns
                        ' Header cells can hold non-breaking spaces (ChrW(160)). Replacing them
                        ' and trimming turns a header typed as "Customer ID" with a trailing
                        ' non-breaking space into "Customer ID", so it matches the names used
                        ' throughout this method.
                        col.ColumnName = col.ColumnName.Replace(ChrW(160), " ").Trim()
                    Next

                    Dim mandatoryFields As String() = {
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

                    ' Trims cell values in the listed columns only, skipping columns that are
                    ' absent and cells that are DBNull. Numeric columns such as Quantity are left
                    ' as read. Document Number is trimmed here, so the distinct list at 255 and
                    ' the filter at 288 see the same values.
                    For Each row As DataRow In dtExcelValue.Rows
                        For Each field As String In mandatoryFields
                            If dtExcelValue.Columns.Contains(field) AndAlso Not IsDBNull(row(field)) Then
                                row(field) = row(field).ToString().Trim
                            End If
                        Next
                    Next
                End If
                'excel end

                Dim ErrorColumnList As New List(Of String)
                ' The Else branch indexes Tables(0) directly, so it relies on a True result here
                ' meaning the dataset and its first table exist.
                If Not IsValidExcelColumns(ExcelValueDatasetFromExcel, ErrorColumnList) Then

                    ValidationErrorMessages.AppendLine()
                    ' The same message goes to two places: the per-file buffer written to the log,
                    ' and SyncErrorLog, which collects errors for the whole pass.
                    ValidationErrorMessages.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sFile, vbNewLine))

                    SyncErrorLog.AppendLine()
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", sFile, vbNewLine))

                    For Each errCol As String In ErrorColumnList

                        ValidationErrorMessages.AppendLine(String.Format("{0}", errCol))
                        SyncErrorLog.AppendLine(String.Format("{0}", errCol))

                    Next

                    DoAddLog(ValidationErrorMessages.ToString())

                    If Not Directory.Exists(pathError) Then
                        Directory.CreateDirectory(pathError)
                    End If

                    ' Copy with overwrite followed by Delete acts as a move that replaces an older
                    ' file of the same name in Error. If the delete fails, the copy remains, the
                    ' source stays in the import folder, and only the error is recorded.
                    Try
                        File.Copy(sFile, System.IO.Path.Combine(pathError, Path.GetFileName(sFile)), True)
                        File.Delete(sFile)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", pathError, ex.Message))
                    End Try

                    ' At the end of each file, this per-file value is carried into isError, which
                    ' decides the outcome of the pass.
                    SyncStatus = SyncStatusEnum.Failed

                Else

                    ' The computed column trims each Location ID, so the filter drops blank cells
                    ' and cells holding only spaces. ToTable(True, ...) then keeps one row per
                    ' distinct ID. Rows L01, L01 and blank give a single lookup for L01.
                    ExcelValueDatasetFromExcel.Tables(0).Columns.Add("LocationTrim", GetType(String), "TRIM([Location ID])")
                    Dim dv As New DataView(ExcelValueDatasetFromExcel.Tables(0))
                    dv.RowFilter = "LocationTrim IS NOT NULL AND LocationTrim <> ''"
                    Dim uniqueFields() As String = {"Location ID"}
                    Dim locationIdTable As DataTable = dv.ToTable(True, uniqueFields)

                    Dim LocationIDValidationErrorMessages = New System.Text.StringBuilder
                    ' The loop does not stop at the first unknown ID, so every missing location in
                    ' the file is reported in one pass.
                    For Each dr As DataRow In locationIdTable.Rows

                        Dim locationId As String = dr("Location ID").ToString()
                        Dim isExists As Boolean = SmartIntegrationLib.IsLocationExists(locationId, myDBConnection)
                        If Not isExists Then
                            DoAddLog(String.Format("Location ID: {0} not found.", locationId))
                            LocationIDValidationErrorMessages.AppendLine(String.Format("Location ID: {0} not found.", locationId))
                            SyncErrorLog.AppendLine(String.Format("Location ID: {0} not found.", locationId))
                            ' A failed lookup stops the rest of this file's processing at 170. The
                            ' file is not moved and stays in the import folder for the next run.
                            SyncStatus = SyncStatusEnum.Failed
                        End If

                    Next

                    If Not SyncStatus = SyncStatusEnum.Failed Then

                        ' Customer IDs are checked the same way, and only when every Location ID
                        ' was found. The added CustomerTrim column stays on the table for the rest
                        ' of the file.
                        ExcelValueDatasetFromExcel.Tables(0).Columns.Add("CustomerTrim", GetType(String), "TRIM([Customer ID])")
                        Dim dv1 As New DataView(ExcelValueDatasetFromExcel.Tables(0))
                        dv1.RowFilter = "CustomerTrim IS NOT NULL AND CustomerTrim <> ''"
                        Dim uniqueFields1() As String = {"Customer ID"}
                        Dim customerIdTable As DataTable = dv1.ToTable(True, uniqueFields1)

                        Dim AcCustomerIdValidationErrorMessages = New System.Text.StringBuilder
                        For Each dr As DataRow In customerIdTable.Rows

                            Dim customerId As String = dr("Customer ID").ToString()
                            ' As with locations, every unknown customer is reported before the
                            ' check at 192 stops the file.
                            Dim isExists As Boolean = SmartIntegrationLib.IsExists_AcCustomerID(customerId, myDBConnection)
                            If Not isExists Then
                                DoAddLog(String.Format("Customer ID: {0} not found.", customerId))
                                AcCustomerIdValidationErrorMessages.AppendLine(String.Format("Customer ID: {0} not found.", customerId))
                                SyncErrorLog.AppendLine(String.Format("Customer ID: {0} not found.", customerId))
                                SyncStatus = SyncStatusEnum.Failed
                            End If

                        Next

                        If Not SyncStatus = SyncStatusEnum.Failed Then
                            ' MissingFromExcelColumns collects Document Numbers that fail the tax
                            ' checks below. UnmappedMOHAPI collects Tax Type IDs not found in the
                            ' database.
                            Dim MissingFromExcelColumns As New List(Of String)
                            Dim UnmappedMOHAPI As New List(Of String)

                            If Not ExcelValueDatasetFromExcel.Tables(0).Columns.Contains("Tax Type ID") Then
                                ' Only a log line is written here. The lookup below is skipped, so
                                ' UnmappedMOHAPI stays empty and no row can fail the second tax
                                ' check.
                                DoAddLog(String.Format("{0} column not found. Defaulting to {1}.", "Tax Type ID", "06"))
                            Else
                                ' Column exists; perform MOHAPI check
                                Dim dv3 As New DataView(ExcelValueDatasetFromExcel.Tables(0))
                                Dim uniqueFields3() As String = {"Tax Type ID"}
                                Dim TaxTypeIdTable As DataTable = dv3.ToTable(True, uniqueFields3)

                                ' Perform the MOHAPI check for all Tax Type ID regardless of override
                                For Each dr3 As DataRow In TaxTypeIdTable.Rows
                                    ' Blank Tax Type ID cells are not looked up. The Contains test
                                    ' keeps each ID once in the list and avoids repeating its
                                    ' database lookup.
                                    If SmartIntegrationLib.IsExcelValueKeyedIn(dr3, "Tax Type ID") Then
                                        Dim ClassificationTaxTypeID As String = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(dr3, "Tax Type ID")
                                        If Not UnmappedMOHAPI.Contains(ClassificationTaxTypeID) AndAlso Not SmartIntegrationLib.IsExists_AcEInvoiceItemTaxTypeID(ClassificationTaxTypeID, myDBConnection) Then
                                            UnmappedMOHAPI.Add(ClassificationTaxTypeID)
                                        End If
                                    End If
                                Next
                            End If


                            ' LineNumber is raised before use, so the first data row is reported
                            ' as Row 2. This matches the spreadsheet row when headers are on row
                            ' 1.
                            Dim LineNumber = 1
                            For Each dt As DataRow In ExcelValueDatasetFromExcel.Tables(0).Rows

                                LineNumber += 1
                                ' Each row gets at most one message, from the first rule that
                                ' matches. An example: Tax and Tax Type ID keyed in but TaxAmt
                                ' empty gives the third message. TaxAmt keyed in with Tax empty
                                ' gives the fourth. All three blank passes.
                                Dim keyInTax = SmartIntegrationLib.IsExcelValueKeyedIn(dt, "Tax")
                                Dim keyInTaxTypeID = SmartIntegrationLib.IsExcelValueKeyedIn(dt, "Tax Type ID")
                                Dim keyInTaxAmt = SmartIntegrationLib.IsExcelValueKeyedIn(dt, "TaxAmt")
                                Dim documentNumber As String = dt("Document Number").ToString
                                Dim taxValidationErrorMessage As String = String.Empty

                                If keyInTax AndAlso Not SmartIntegrationLib.IsAllowedImportTaxID(dt("Tax").ToString) Then
                                    taxValidationErrorMessage = String.Format("Tax ({0}) is not an accepted tax code. Accepted codes are {1}.", dt("Tax").ToString.Trim, SmartIntegrationLib.GetAllowedImportTaxIDDisplayList)
                                ElseIf keyInTaxTypeID AndAlso UnmappedMOHAPI.Contains(SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(dt, "Tax Type ID")) Then
                                    taxValidationErrorMessage = String.Format("{0} ({1}) not found.", "Tax Type ID", SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(dt, "Tax Type ID"))
                                ElseIf keyInTax AndAlso keyInTaxTypeID AndAlso Not keyInTaxAmt Then
                                    taxValidationErrorMessage = String.Format("Tax ({0}) and {1} ({2}) are keyed in but TaxAmt is empty.", dt("Tax").ToString(), "Tax Type ID", dt("Tax Type ID").ToString())
                                ElseIf keyInTaxAmt Then
                                    If Not keyInTax OrElse Not keyInTaxTypeID Then
                                        taxValidationErrorMessage = String.Format("TaxAmt ({0}) is keyed in but Tax or {1} is empty.", dt("TaxAmt").ToString(), "Tax Type ID")
                                    End If
                                End If

                                ' One bad row marks its whole document to be skipped, and marks
                                ' the file for the Error folder even if other documents in it are
                                ' imported.
                                If taxValidationErrorMessage.Length > 0 Then
                                    Dim logMsg As String = String.Format("Row {0}, Document Number {1}: {2} Document skipped.", LineNumber.ToString, documentNumber, taxValidationErrorMessage)
                                    DoAddLog(logMsg)
                                    SyncErrorLog.AppendLine(logMsg)
                                    If Not MissingFromExcelColumns.Contains(documentNumber) Then MissingFromExcelColumns.Add(documentNumber)
                                    isMoveToError = True
                                End If
                            Next

                            'Manage Salesman
                            Dim acSalesmanList As List(Of String) = ExcelValueDatasetFromExcel.Tables(0).Rows.Cast(Of Object)().Select(Function(row) CType(row, DataRow)).Select(Function(row) row.Field(Of String)("Salesman ID")).Distinct().ToList()
                            SmartIntegrationLib.DoAddSalesmans(acSalesmanList, myDBConnection)

                            'Manage AcTerm
                            Dim acTermIDList As List(Of String) = ExcelValueDatasetFromExcel.Tables(0).Rows.Cast(Of Object)().Select(Function(row) CType(row, DataRow)).Select(Function(row) row.Field(Of String)("TERMS")).Distinct().ToList()
                            SmartIntegrationLib.DoAddTerms(acTermIDList, myDBConnection)

                            ' docNoTotalProcessingCount includes blank and skipped numbers, while
                            ' docNoTotalCount counts only documents that reach processing. The
                            ' progress text can therefore end below its total, for example [3/5
                            ' documents].
                            Dim documentNumberList As List(Of String) = ExcelValueDatasetFromExcel.Tables(0).Rows.Cast(Of Object)().Select(Function(row) CType(row, DataRow)).Select(Function(row) row.Field(Of String)("Document Number")).Distinct().ToList()
                            Dim docNoTotalCount As Integer = 0
                            Dim docNoTotalProcessingCount As Integer

                            docNoTotalProcessingCount = documentNumberList.Count

                            For Each strDocumentNumber In documentNumberList

                                ' An empty cell reads as Nothing through Field(Of String), and VB
                                ' string comparison treats Nothing as equal to String.Empty, so
                                ' both kinds are skipped here.
                                If strDocumentNumber = String.Empty Or strDocumentNumber Is Nothing Then
                                    Continue For
                                End If

                                ' Documents with a tax error were already logged row by row; here
                                ' they are only noted and passed over.
                                If MissingFromExcelColumns.Contains(strDocumentNumber) Then
                                    DoAddLog(String.Format("Record skipped due to tax validation error: {0}", strDocumentNumber))
                                    Application.DoEvents()
                                    Continue For
                                End If

                                docNoTotalCount += 1

                                lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", strDocumentNumber, docNoTotalCount.ToString("n0"), docNoTotalProcessingCount.ToString("n0"))
                                DoAddLog(lblProgress.Text)
                                Application.DoEvents()

                                ' A document number already stored in the database is skipped.
                                ' Rerunning a file therefore does not create documents a second
                                ' time.
                                If SmartIntegrationLib.IsExists_AcCusDebitNoteMID(strDocumentNumber, myDBConnection) Then
                                    DoAddLog(String.Format("Record skipped due to Document already exists: {0}", strDocumentNumber))
                                    Application.DoEvents()
                                Else
                                    DoAddLog(String.Format("Creating New Document: {0}", strDocumentNumber))
                                    Application.DoEvents()

                                    'Create New Document
                                    Dim dv2 As New DataView(ExcelValueDatasetFromExcel.Tables(0))
                                    ' The document number is supplied as a parameter, and the
                                    ' generated filter is reused for the item view at 329. Both
                                    ' tables then hold rows of exactly one document.
                                    Dim docNumber As New SymeTra("[Document Number] = @DocumentNumber#s")
                                    docNumber.SetParameter("DocumentNumber", strDocumentNumber, True)
                                    dv2.RowFilter = docNumber.GenerateScript(False)
                                    Dim uniqueFields2() As String = {"Document Date", "Document Number", "Customer ID", "CompanyName", "Salesman ID", "TERMS", "Document Reference", "Document Number Original", "Document Remark", "Location ID", "Currency Rate"} 'Do not remove Document Date & Document Number as these were used by the group by
                                    ' ToTable(False, ...) keeps one row per spreadsheet line. The
                                    ' grouping then keeps the first row for each Document Date and
                                    ' Document Number pair. Three lines of DN001 with the same
                                    ' date give one header row. Two different dates give two rows,
                                    ' caught at 296. Other header columns that differ between
                                    ' lines do not add rows; the first line's values are used.
                                    Dim excelHeaderTable As DataTable = dv2.ToTable(False, uniqueFields2)
                                    excelHeaderTable = excelHeaderTable.AsEnumerable() _
                                                        .GroupBy(Function(row) New With {Key .DocumentDate = row("Document Date"), Key .DocumentNumber = row("Document Number")}) _
                                                        .Select(Function(grp) grp.First()).CopyToDataTable()
                                    ' Example: DN001 appears on lines dated on two different days
                                    ' and is skipped, while the other documents in the file are
                                    ' still imported.
                                    If excelHeaderTable.Rows.Count > 1 Then
                                        DoAddLog("----------------------------------------------------------------------------------------------------")
                                        DoAddLog(String.Format("Record skipped due to Duplicate Document Number within the Excel: {0}", strDocumentNumber))
                                        DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                        Application.DoEvents()
                                        ' Duplicates do not set isMoveToError, so the file still
                                        ' goes to Processed. This file is only copied and its
                                        ' original stays, and the pass ends as Failed.
                                        isError = True
                                        isFileDuplicate = True
                                        Continue For
                                    End If

                                    ' After the check at 296, this loop runs exactly once for the
                                    ' document.
                                    For Each drHeader As DataRow In excelHeaderTable.Rows

                                        ' These header values are only logged. DoCalculate reads
                                        ' the header table itself.
                                        Dim ldtSub_DocDate As String = drHeader("Document Date").ToString
                                        Dim ldtSub_AcCustomerID As String = drHeader("Customer ID").ToString
                                        Dim ldtSub_AcSalesmanID As String = drHeader("Salesman ID").ToString
                                        Dim ldtSub_AcTermID As String = drHeader("TERMS").ToString
                                        Dim ldtSub_DocRef As String = drHeader("Document Reference").ToString
                                        Dim ldtSub_DocRem As String = drHeader("Document Remark").ToString
                                        Dim ldtSub_DocNoOriginal As String = drHeader("Document Number Original").ToString

                                        DoAddLog(String.Format("Document Date: {0}", ldtSub_DocDate))
                                        DoAddLog(String.Format("Customer ID : {0}", ldtSub_AcCustomerID))
                                        DoAddLog(String.Format("Salesman ID : {0}", ldtSub_AcSalesmanID))
                                        DoAddLog(String.Format("AcTerm ID : {0}", ldtSub_AcTermID))
                                        DoAddLog(String.Format("Document Reference : {0}", ldtSub_DocRef))
                                        DoAddLog(String.Format("Document Remark : {0}", ldtSub_DocRem))
                                        DoAddLog(String.Format("Document Number Original : {0}", ldtSub_DocNoOriginal))
                                        Application.DoEvents()

                                        Dim dv3 As New DataView(ExcelValueDatasetFromExcel.Tables(0))
                                        dv3.RowFilter = docNumber.GenerateScript(False)
                                        Dim uniqueFields3 As New List(Of String)
                                        uniqueFields3.AddRange(New String() {"Stock ID", "Item Remark 1", "Quantity", "UOM ID", "Unit Price", "Discount", "Tax", "TaxInclusive", "TaxAmt", "Amount", "Classification"}) 'Do not remove Stock ID & Quantity as these were used by the group by
                                        If ExcelValueDatasetFromExcel.Tables(0).Columns.Contains("Tax Type ID") Then uniqueFields3.Add("Tax Type ID")
                                        ' ToTable(False, ...) keeps every matching line, including
                                        ' identical ones, so each spreadsheet line becomes one
                                        ' item. Tax Type ID is taken only when the file has that
                                        ' column.
                                        Dim excelItemTable As DataTable = dv3.ToTable(False, uniqueFields3.ToArray)

                                        Dim intItemNo As Integer = 0

                                        For Each drItem As DataRow In excelItemTable.Rows

                                            intItemNo += 1
                                            ' A Stock ID of "00" is shown as empty in the log.
                                            ' This value affects only the log, not what
                                            ' DoCalculate receives.
                                            Dim ldtSub_AcStockID As String = If(drItem("Stock ID").ToString = "00", String.Empty, drItem("Stock ID").ToString)
                                            Dim ldtSub_AcUOMID As String = drItem("UOM ID").ToString
                                            Dim ldtSub_ItemRemark1 As String = drItem("Item Remark 1").ToString
                                            Dim ldtSub_Quantity As Decimal = 0
                                            Dim ldtSub_UnitPrice As Decimal = 0
                                            Dim ldtSub_Discount As Decimal = 0
                                            Dim ldtSub_Tax As String = drItem("Tax").ToString
                                            Dim ldtSub_TaxAmt As Decimal = 0
                                            Dim ldtSub_Amount As Decimal = 0
                                            Dim ldtSub_Classification As String = drItem("Classification").ToString
                                            Dim ldtSub_AcEInvoiceItemTaxTypeID As String = SmartIntegrationLib.GetEInvoiceItemTaxTypeIDFromRow(drItem, "Tax Type ID")

                                            ' The parsed values here are only logged, because
                                            ' DoCalculate works from the tables passed to it.
                                            ' Blank cells read as 0. Non-numeric text throws; its
                                            ' message is logged, and DoCalculate fails the document.
                                            Dim ldtSub_TaxInclusive As Integer
                                            Try
                                            ' TaxInclusive is converted to Integer, so a cell such
                                            ' as 1 is read as 1. One bad cell stops the remaining
                                            ' conversions in this Try, and those values are then
                                            ' logged as 0.
                                            If Not String.IsNullOrEmpty(drItem("TaxInclusive").ToString()) Then ldtSub_TaxInclusive = Convert.ToInt32(drItem("TaxInclusive"))

                                            If Not String.IsNullOrEmpty(drItem("TaxAmt").ToString) Then ldtSub_TaxAmt = Convert.ToDecimal(drItem("TaxAmt"))
                                            If Not String.IsNullOrEmpty(drItem("Quantity").ToString()) Then ldtSub_Quantity = Convert.ToDecimal(drItem("Quantity"))
                                            If Not String.IsNullOrEmpty(drItem("Unit Price").ToString()) Then ldtSub_UnitPrice = Convert.ToDecimal(drItem("Unit Price"))
                                            If Not String.IsNullOrEmpty(drItem("Discount").ToString()) Then ldtSub_Discount = Convert.ToDecimal(drItem("Discount"))
                                            If Not String.IsNullOrEmpty(drItem("Amount").ToString()) Then ldtSub_Amount = Convert.ToDecimal(drItem("Amount"))
                                            Catch exLog As Exception
                                                DoAddLog(exLog.Message)
                                            End Try


                                            DoAddLog(String.Format("   Item No: {0}", intItemNo.ToString))
                                            DoAddLog(String.Format("   Stock ID: {0}", ldtSub_AcStockID))
                                            DoAddLog(String.Format("   UOM ID: {0}", ldtSub_AcUOMID))
                                            DoAddLog(String.Format("   Item Remark 1 : {0}", ldtSub_ItemRemark1))
                                            ' Quantity is logged with N0, so a fractional quantity
                                            ' such as 2.5 shows rounded in the log, while
                                            ' DoCalculate still gets the table value.
                                            DoAddLog(String.Format("   Quantity : {0}", ldtSub_Quantity.ToString("N0")))
                                            DoAddLog(String.Format("   Unit Price : {0}", ldtSub_UnitPrice.ToString("N2")))
                                            DoAddLog(String.Format("   Discount : {0}", ldtSub_Discount.ToString("N2")))
                                            DoAddLog(String.Format("   Tax : {0}", ldtSub_Tax.ToString()))
                                            DoAddLog(String.Format("   TaxAmt : {0}", ldtSub_TaxAmt.ToString("N2")))
                                            DoAddLog(String.Format("   Amount : {0}", ldtSub_Amount.ToString("N2")))
                                            DoAddLog(String.Format("   Classification : {0}", ldtSub_Classification))
                                            DoAddLog(String.Format("   Tax Type ID : {0}", ldtSub_AcEInvoiceItemTaxTypeID))
                                            Application.DoEvents()
                                        Next

                                        Dim CN As New AcCusDebitNoteM
                                        Dim CND As New List(Of AcCusDebitNoteD)

                                        Dim isSuccess As Boolean = False
                                        Dim isCalSuccess As Boolean = False

                                        Dim errMsg1 As String = String.Empty
                                        ' DoCalculate fills CN and its detail list CND from the
                                        ' two tables, and reports failure through its return value
                                        ' and errMsg1.
                                        isCalSuccess = DoCalculate(excelHeaderTable, excelItemTable, CN, CND, mySystemSetting, myEInvoiceApiClientManager, errMsg1)

                                        ' This flag is checked before the return value of
                                        ' DoCalculate. When it is set, the message is logged, both
                                        ' fields are cleared so the next document starts clean,
                                        ' and the file is marked for Error. Exit For leaves only
                                        ' the header loop, so the document loop goes on with the
                                        ' next document.
                                        If isHasError Then
                                            DoAddLog("----------------------------------------------------------------------------------------------------")
                                            DoAddLog(ErrorMsg)
                                            SyncErrorLog.AppendLine($"{strDocumentNumber}: {ErrorMsg}")
                                            DoAddLog("----------------------------------------------------------------------------------------------------" & vbCrLf)
                                            isHasError = False
                                            ErrorMsg = ""
                                            isMoveToError = True
                                            Exit For
                                        End If

                                        ' A thrown exception is not caught inside the file loop.
                                        ' It reaches the outer Catch, which ends the whole pass as
                                        ' Failed. The current file is not moved, and documents
                                        ' already saved and posted from it stay in the database.
                                        If isCalSuccess = False Then
                                            Throw New Exception(errMsg1)
                                        End If

                                        lblProgress.Text = $"Saving document: {strDocumentNumber}..."
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()

                                        'Save to AcCusDebitNote with its Header and Details
                                        Dim errMsg2 As String = String.Empty
                                        ' Saving must come before posting, because
                                        ' DoPostingTransaction works on the stored CN. A save
                                        ' failure ends the pass the same way as a calculation
                                        ' failure.
                                        isSuccess = DoSaveToDatabase(CN, CND, errMsg2, excelHeaderTable)

                                        If Not isSuccess Then
                                            Throw New Exception(errMsg2)
                                        End If

                                        lblProgress.Text = String.Format("Posting document: {0}...", strDocumentNumber)
                                        DoAddLog(lblProgress.Text)
                                        Application.DoEvents()

                                        Dim errMsg3 As String = String.Empty
                                        ' Posting is the last step for each document. A failure
                                        ' here leaves the document saved but not posted, and ends
                                        ' the pass through the outer Catch.
                                        isSuccess = DoPostingTransaction(CN, errMsg3)

                                        If Not isSuccess Then
                                            Throw New Exception(errMsg3)
                                        End If

                                    Next

                                End If

                            Next

                            ' Reached only after every document in the file has been handled. Any
                            ' tax-check error or DoCalculate error flag in the file sends the
                            ' whole file to Error.
                            If (isMoveToError = True) Then
                                isError = True
                                If Not Directory.Exists(pathError) Then Directory.CreateDirectory(pathError)
                                Try
                                    File.Copy(sFile, System.IO.Path.Combine(pathError, Path.GetFileName(sFile)), True)
                                    File.Delete(sFile)
                                Catch ex As Exception
                                    SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", pathError, ex.Message))
                                End Try
                                ' Cleared here so that the next file does not inherit this file's
                                ' outcome.
                                isMoveToError = False
                            Else
                                'Move files to processed folder
                                If Not Directory.Exists(pathProcessed) Then Directory.CreateDirectory(pathProcessed)
                                Try
                                    ' Overwrite lets a file of the same name replace an earlier
                                    ' copy in Processed.
                                    File.Copy(sFile, System.IO.Path.Combine(pathProcessed, Path.GetFileName(sFile)), True)
                                    ' The source is removed only if no duplicate document has been
                                    ' seen in this file.
                                    If Not isFileDuplicate Then File.Delete(sFile)
                                Catch ex As Exception
                                    DoAddLog(ex.Message)
                                    SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", pathProcessed, ex.Message))
                                    ' A failed move to Processed does not undo the imported
                                    ' documents. It only makes this file count as failed for the
                                    ' pass through the check at 470.
                                    SyncStatus = SyncStatusEnum.Failed
                                    Application.DoEvents()
                                End Try
                            End If


                        End If

                    End If

                End If
                ' Turns this file's status into the pass-level flag. One failed file makes the
                ' whole pass report errors, while later files are still processed.
                If SyncStatus = SyncStatusEnum.Failed Then isError = True
            Next

            ' SyncStatus is set again here because the last file's per-file value would otherwise
            ' stand for the whole pass.
            If isError = False Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                SyncStatus = SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Catches anything thrown outside the inner handlers, including the exceptions raised
            ' at 406, 418 and 429. The message is kept in SyncErrorLog, and files not yet reached
            ' stay in the import folder.
            lblProgress.Text = "Process completed with errors."
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try


    End Sub

#End Region

End Class
