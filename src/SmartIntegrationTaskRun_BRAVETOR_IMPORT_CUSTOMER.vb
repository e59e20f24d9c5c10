' Imports customer records from spreadsheet files in a folder, and adds only those customers whose
' IDs are not yet in the database. DoSyncData lists and sorts the files and loads each one into a
' DataSet. It cleans the headers, trims the key cells, and checks the headers with
' IsValidExcelColumns against the names that DoInit_ExpectedColumnList supplies. For each distinct
' new customer ID, DoCalculate maps the matching rows into an ImportCustomer, and DoSaveToDatabase
' sends it in one stored-procedure call on a connection of its own. Rejected files move to an
' Error subfolder and finished ones to Processed, while SyncStatus, SyncErrorLog and the progress
' label record the outcome.
Imports System.IO
Imports System.Data.SqlClient

''' <summary>
''' SyncStatus and SyncErrorLog carry the result of DoSyncData out of this class, and lblProgress
''' and pbarMaster show its progress while it runs.
''' </summary>
Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUSTOMER : Inherits SmartIntegrationTaskBase
    ''' <summary>
    ''' Replaced at the start of every DoSyncData. The company setting and the SST tax lookup in
    ''' DoCalculate both use this object, while DoSaveToDatabase opens a separate connection under
    ''' the same local name.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Header names that a sheet must contain. DoInit_ExpectedColumnList fills it and
    ''' IsValidExcelColumns reads it, so it has to be filled before the first file is checked.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Passes the trigger method straight to the base run and adds nothing of its own.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' Sets the task identifier from IntegrationTaskEnum at construction, before any run can
        ' start.
        AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_CUSTOMER
    End Sub
    ''' <summary>
    ''' Handles every file matching FileFormatFileName directly inside ImportPath, one at a time in
    ''' sorted order, and groups each file's rows by AcCustomerID. A file missing required columns
    ''' is skipped and marks the run failed, but the loop goes on. An exception anywhere, including
    ''' the Throw after a failed DoCalculate or DoSaveToDatabase, jumps to the outer Catch and ends
    ''' the whole run at once.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        Dim MyNow As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim MyMaxRecord = 0
        Dim MyMessage = String.Empty
        ' Must run before any file is checked, because IsValidExcelColumns reports no missing
        ' column while FExpectedColumnList is still empty.
        Me.DoInit_ExpectedColumnList()

        Me.myConnection = New SqlConnection(Me.myDBConnection.DBConnectionString)
        ' Company defaults come from this object. DoCalculate uses its PriceCode when the sheet
        ' has no PriceCode column, and its AcCurrencyID when the currency column is missing or
        ' blank.
        Dim MyCompanySetting As New SmartCompanySystemSetting(Me.AcCompanyID, Me.myConnection)
        Dim myEInvoiceRestApiClient = New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)

        'Executing
        Try
            Dim MyIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            Dim isRunHasError As Boolean = False
            Dim MyExcelImporter As SmartExcelLib
            Dim MyTotal = 0
            Dim MyIndex = 0
            ' ImportPath is both the source folder and the parent of the Error and Processed
            ' folders built below. TopDirectoryOnly keeps files already moved into those
            ' subfolders out of later runs. A missing ImportPath makes GetFiles throw, which the
            ' outer Catch turns into a failed run.
            Dim MyPath = Me.ImportPath
            Dim MyFilesSearchPattern = Me.FileFormatFileName
            Dim MySearchOption = SearchOption.TopDirectoryOnly
            Dim MyErrorPath As String = Path.Combine(MyPath, "Error")
            Dim MyProcessedPath As String = Path.Combine(MyPath, "Processed")
            Dim MyExcelFileNameList = Directory.GetFiles(MyPath, MyFilesSearchPattern, MySearchOption)

            'Sort for sequence importing
            Array.Sort(MyExcelFileNameList)

            ' Array.Sort compares whole path strings, not the numbers inside them. So cust_10.xlsx
            ' is imported before cust_2.xlsx, while padded names such as cust_02 keep numeric
            ' order.
            MyTotal = MyExcelFileNameList.Length
            ' The bar advances one step per file, so its maximum is the file count. With zero
            ' files nothing is imported and the run still ends as Success.
            Me.pbarMaster.Properties.Maximum = MyTotal
            Me.pbarMaster.Position = 0

            'Loop files
            For Each MyFileName In MyExcelFileNameList
                ' The status is reset per file. A Failed file is carried into isRunHasError, which
                ' sets the final value after the loop; the Catch sets it too.
                Me.SyncStatus = SyncStatusEnum.Success

                MyIndex += 1 : MyMaxRecord += 1
                ' The "n0" format adds group separators, so under a culture that groups with
                ' commas, file 1234 of 2000 shows as 1,234/2,000.
                Me.lblProgress.Text = $"Processing file: {MyFileName} [{MyIndex.ToString("n0")}/{MyTotal.ToString("n0")} files]"

                Me.DoAddLog(Me.lblProgress.Text)
                Me.pbarMaster.Position += 1
                ' The whole import runs on the calling thread. DoEvents lets the form repaint the
                ' label and the bar between steps; without it, the window would show nothing new
                ' until the run ends.
                Global.System.Windows.Forms.Application.DoEvents()

                'Do cleansing process before save
                'Start
                Dim MyCleansingErrorLogs As New Text.StringBuilder

                'Import Excel data into dataset
                MyExcelImporter = New SmartExcelLib
                ' Only the first table of DatasetForProcessing is read below, so any further
                ' tables the importer builds are ignored.
                MyExcelImporter.DoImportFile(MyFileName, True)
                Dim MyImportCustomerDataset = MyExcelImporter.DatasetForProcessing
                'RenameColumnNames - replace special unicodeChar(160) to space(32)
                If MyImportCustomerDataset IsNot Nothing AndAlso MyImportCustomerDataset.Tables.Count > 0 Then
                    Dim myDataTable = MyImportCustomerDataset.Tables(0)
                    For Each col As DataColumn In myDataTable.Columns
                        ' Header cleanup runs before validation. A header typed with a trailing
                        ' non-breaking space thus becomes exactly AcCustomerID and matches the
                        ' required name; a non-breaking space inside a header becomes an ordinary
                        ' space.
                        col.ColumnName = col.ColumnName.Replace(ChrW(160), " ").Trim()
                    Next

                    'Trim for special chars
                    Dim MyListOfColumnString = {"AcCustomerID", "AcCustomerName",
                                                                           "EInvoiceRegName", "EInvoiceRegTIN", "EInvoiceRegNumber", "EInvoiceRegType", "EInvoiceRegSSTNumber", "EInvoiceRegEmail", "EInvoiceRegContactNumber", "EInvoiceAddressLine0", "EInvoiceAddressLine1", "EInvoiceAddressLine2", "EInvoiceAddressPostalZone", "EInvoiceAddressCityName", "AcEInvoiceAddressStateID", "AcEInvoiceAddressCountryID",
                                                                           "AcCurrencyID"}

                    ' Trims the cells of the seventeen known columns in every row, skipping DBNull
                    ' cells and columns the sheet lacks. This runs before grouping, so " C001" and
                    ' "C001 " both become C001 and are imported as one customer.
                    For Each myDataRow As DataRow In myDataTable.Rows
                        For Each ColumnName As String In MyListOfColumnString
                            If myDataTable.Columns.Contains(ColumnName) Then
                                If IsDBNull(myDataRow(ColumnName)) = False Then
                                    myDataRow(ColumnName) = myDataRow(ColumnName).ToString.Trim
                                End If
                            End If
                        Next
                    Next

                End If

                'validate - must be done to validate before saving
                Dim columnsNotFound As List(Of String) = New List(Of String)
                ' Also runs when the dataset is Nothing or has no tables. IsValidExcelColumns then
                ' fails inside its own Try and returns False, so such a file goes to Error,
                ' possibly with an empty list of missing columns.
                If Me.IsValidExcelColumns(MyImportCustomerDataset, columnsNotFound) = False Then
                    MyCleansingErrorLogs.AppendLine()
                    ' The same text goes to the per-file builder, which feeds the on-screen log
                    ' once, and to SyncErrorLog, which keeps collecting across all files of the
                    ' run.
                    MyCleansingErrorLogs.AppendLine($"Invalid File Format: {MyFileName}{vbCrLf}Columns must exists for:")
                    Me.SyncErrorLog.AppendLine()
                    Me.SyncErrorLog.AppendLine($"Invalid File Format: {MyFileName}{vbCrLf}Columns must exists for:")

                    ' Names appear in FExpectedColumnList order. A sheet lacking both AcCurrencyID
                    ' and EInvoiceRegTIN lists EInvoiceRegTIN first, then AcCurrencyID.
                    For Each item In columnsNotFound
                        MyCleansingErrorLogs.AppendLine($"{item}")
                        Me.SyncErrorLog.AppendLine($"{item}")
                    Next
                    Me.DoAddLog(MyCleansingErrorLogs.ToString)

                    'Move file to error path
                    If Directory.Exists(MyErrorPath) = False Then
                        Directory.CreateDirectory(MyErrorPath)
                    End If
                    Try
                        Dim MyErrorFileName = Path.Combine(MyErrorPath, Path.GetFileName(MyFileName))
                        ' A copy with overwrite followed by a delete, rather than a move. A
                        ' same-named file already in Error is replaced, and if Copy throws, Delete
                        ' never runs, so the source file stays in place and is read again next
                        ' run.
                        File.Copy(MyFileName, MyErrorFileName, True)
                        File.Delete(MyFileName)
                    Catch ex As Exception
                        ' A failed move is logged; the file is skipped either way.
                        Me.SyncErrorLog.AppendLine($"Failed to move file to {MyErrorPath}. {ex.Message}")
                    End Try
                    ' A rejected file does not stop the loop; it only makes the final status
                    ' Failed.
                    isRunHasError = True
                    ' Skips both the customer loop and the move to Processed for this file.
                    Continue For
                End If
                'End

                Dim MyImportCustomerList = (From row As DataRow In MyImportCustomerDataset.Tables(0).Rows Select row.Field(Of String)("AcCustomerID") Distinct).ToList

                Dim MyIndexInvoice = 0
                ' MyImportCustomerList holds each distinct AcCustomerID of the sheet after
                ' trimming. So this count and the label count customers, not rows: a five-row
                ' sheet with two IDs shows 1/2 and 2/2.
                Dim MyTotalInvoice = MyImportCustomerList.Count
                For Each MyAcCustomerID As String In MyImportCustomerList
                    MyIndexInvoice += 1
                    Me.lblProgress.Text = $"Processing document: {MyAcCustomerID} [{MyIndexInvoice.ToString("n0")}/{MyTotalInvoice.ToString("n0")} documents]"

                    ' The log gets the same text as the label, giving one line per file and one
                    ' per customer ID.
                    Me.DoAddLog(Me.lblProgress.Text)
                    Global.System.Windows.Forms.Application.DoEvents()

                    'Validate customer
                    If SmartIntegrationLib.IsCustomerExists(MyAcCustomerID, Me.myDBConnection) = False Then 'Customer not found - insert only then
                        ' Reached only for IDs that IsCustomerExists reports absent. An existing
                        ' ID gets no DoCalculate or DoSaveToDatabase call, so customers already in
                        ' the database are left as they are.
                        Dim rowFilter = New DataView(MyImportCustomerDataset.Tables(0))

                        Dim strCommand As New SymeTra("[AcCustomerID] = @AcCustomerID#s")
                        strCommand.SetParameter("AcCustomerID", MyAcCustomerID, True)
                        ' SymeTra fills the @AcCustomerID#s placeholder to build the filter text,
                        ' so the view keeps only this customer's rows. The same helper builds the
                        ' SQL in DoCalculate and DoSaveToDatabase.
                        rowFilter.RowFilter = strCommand.GenerateScript(False)

                        Dim MyColumn = {"AcCustomerID", "AcCustomerName",
                                                                           "EInvoiceRegName", "EInvoiceRegTIN", "EInvoiceRegNumber", "EInvoiceRegType", "EInvoiceRegSSTNumber", "EInvoiceRegEmail", "EInvoiceRegContactNumber", "EInvoiceAddressLine0", "EInvoiceAddressLine1", "EInvoiceAddressLine2", "EInvoiceAddressPostalZone", "EInvoiceAddressCityName", "AcEInvoiceAddressStateID", "AcEInvoiceAddressCountryID",
                                                                           "AcCurrencyID"}
                        ' ToTable copies only those columns named in MyColumn that the sheet has.
                        ' EInvoiceRegEmail, EInvoiceAddressLine1, EInvoiceAddressLine2 and
                        ' EInvoiceAddressPostalZone are not in the required list, and DoCalculate
                        ' reads each of them only when present. All other sheet columns are
                        ' dropped, so DoCalculate finds at most these seventeen.
                        Dim MyCustomerDataTable = rowFilter.ToTable(False, MyColumn.Where(Function(c) MyImportCustomerDataset.Tables(0).Columns.Contains(c)).ToArray)

                        ' Runs once per row with this ID. Each pass hands DoCalculate the whole
                        ' filtered table, and DoCalculate returns the customer mapped from that
                        ' table's last row.
                        For Each row As DataRow In MyCustomerDataTable.Rows

                            Dim MyAcCustomer As New ImportCustomer
                            ' Filled only when DoCalculate fails. The Throw then carries the text
                            ' to the outer Catch, which writes it to SyncErrorLog and fails the
                            ' run.
                            Dim MyError As String = String.Empty

                            If Me.DoCalculate(MyCustomerDataTable, MyAcCustomer, MyCompanySetting, myEInvoiceRestApiClient, MyError) = False Then
                                Throw New Exception(MyError)
                            End If

                            Me.lblProgress.Text = $"Saving customer: {MyAcCustomerID}..." : Me.DoAddLog(Me.lblProgress.Text)
                            Global.System.Windows.Forms.Application.DoEvents()

                            Dim MySaveError As String = String.Empty
                            ' Each customer is saved with its own statement on its own connection,
                            ' and no transaction here spans several customers. Customers saved
                            ' before a later failure therefore stay saved, and a rerun skips them
                            ' as existing.
                            If Me.DoSaveToDatabase(MyAcCustomer, MySaveError) = False Then
                                Throw New Exception(MySaveError)
                            End If
                        Next
                    End If
                Next

                'Move file to processed path
                If Directory.Exists(MyProcessedPath) = False Then
                    Directory.CreateDirectory(MyProcessedPath)
                End If
                Try
                    Dim MyProcessedFileName = Path.Combine(MyProcessedPath, Path.GetFileName(MyFileName))
                    ' The same copy-then-delete move as for Error. The overwrite replaces a
                    ' same-named file that was processed earlier.
                    File.Copy(MyFileName, MyProcessedFileName, True)
                    File.Delete(MyFileName)
                Catch ex As Exception
                    ' A failed move to Processed is logged and fails the file. The customers were
                    ' already saved, so the file would be read again next run, and its customers
                    ' would then be skipped as existing.
                    Me.DoAddLog(ex.Message)
                    Me.SyncErrorLog.AppendLine($"Failed to move file to {MyProcessedPath}. {ex.Message}")
                    Me.SyncStatus = SyncStatusEnum.Failed
                    Global.System.Windows.Forms.Application.DoEvents()
                End Try
                If Me.SyncStatus = SyncStatusEnum.Failed Then isRunHasError = True
            Next

            'Done
            ' Success here means no exception was raised and no file was rejected for missing
            ' columns or failed its move to Processed.
            If isRunHasError = False Then
                Me.lblProgress.Text = "Process completed."
                Global.System.Windows.Forms.Application.DoEvents()
                Me.SyncStatus = SyncStatusEnum.Success
            Else
                Me.lblProgress.Text = "Process completed with errors."
                Me.SyncStatus = SyncStatusEnum.Failed
                Global.System.Windows.Forms.Application.DoEvents()
            End If
        Catch ex As Exception
            ' Catches any exception from the try block, such as GetFiles on a missing folder or
            ' the Throws after DoCalculate and DoSaveToDatabase. The file being processed stays in
            ' ImportPath, and the files after it are not opened in this run.
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
            Global.System.Windows.Forms.Application.DoEvents()
        End Try
    End Sub
    ''' <summary>
    ''' Maps DataTable rows onto ImportCustomer fields. It returns True with paramAcCustomer set, or
    ''' False with paramError holding the exception text. Each row is mapped into a fresh
    ''' ImportCustomer that replaces paramAcCustomer, so the last row wins; an empty table leaves
    ''' paramAcCustomer as passed and still returns True. Optional columns are read only when
    ''' present, and coded fields keep a value only if it is in an allowed set. Otherwise the field
    ''' keeps whatever a new ImportCustomer starts with.
    ''' </summary>
    Private Function DoCalculate(paramCustomer As DataTable, ByRef paramAcCustomer As ImportCustomer, paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        Dim Result As Boolean = False
        Dim MyAcCompanySystemSetting As SmartCompanySystemSetting = paramCompanySetting
        Try
            Dim MyStartDate As Date = Now


            'Process - fillup Temp data
            For Each MyDataRow As DataRow In paramCustomer.Rows
                ' When called from DoSyncData, the table holds only the seventeen columns ToTable
                ' kept, so most branches below find their column absent. For example,
                ' AcCustomerIDParentID then always falls back to AcCustomerID, and PriceCode to
                ' the company setting.
                Dim MyAcCustomer As New ImportCustomer
                With MyAcCustomer
                    'Put all paramCustomer data to Temp paramCustomer

                    .AcCustomerID = MyDataRow("AcCustomerID").ToString.Trim
                    ' AcCustomerID and AcCustomerName are read without a column check. Both are
                    ' required headers, and a table lacking either throws here, so DoCalculate
                    ' returns False.
                    .AcCustomerName = MyDataRow("AcCustomerName").ToString.Trim

                    ' Length is tested before Trim, so a cell holding only spaces counts as given
                    ' and stores an empty parent ID. An empty or DBNull cell falls back to the
                    ' customer's own ID, so customer C001 becomes its own parent.
                    If paramCustomer.Columns.IndexOf("AcCustomerIDParentID") >= 0 AndAlso MyDataRow("AcCustomerIDParentID").ToString.Length > 0 Then
                        .AcCustomerIDParentID = MyDataRow("AcCustomerIDParentID").ToString.Trim
                    Else
                        .AcCustomerIDParentID = .AcCustomerID.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("AcAreaID") >= 0 AndAlso MyDataRow("AcAreaID").ToString.Length > 0 Then
                        .AcAreaID = MyDataRow("AcAreaID").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("AcCusGroupID") >= 0 AndAlso MyDataRow("AcCusGroupID").ToString.Length > 0 Then
                        .AcCusGroupID = MyDataRow("AcCusGroupID").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("AcCusUDGroupID") >= 0 AndAlso MyDataRow("AcCusUDGroupID").ToString.Length > 0 Then
                        .AcCusUDGroupID = MyDataRow("AcCusUDGroupID").ToString.Trim
                    End If
                    ' Free-text fields like this one are copied whenever their column exists,
                    ' blank cells included. A blank cell therefore stores an empty string rather
                    ' than leaving the field unset.
                    If paramCustomer.Columns.IndexOf("BillingAddress1") >= 0 Then
                        .BillingAddress1 = MyDataRow("BillingAddress1").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("BillingAddress2") >= 0 Then
                        .BillingAddress2 = MyDataRow("BillingAddress2").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("BillingAddress3") >= 0 Then
                        .BillingAddress3 = MyDataRow("BillingAddress3").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("BillingAddress4") >= 0 Then
                        .BillingAddress4 = MyDataRow("BillingAddress4").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("BillingTel1") >= 0 Then
                        .BillingTel1 = MyDataRow("BillingTel1").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("BillingTel2") >= 0 Then
                        .BillingTel2 = MyDataRow("BillingTel2").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("BillingFax1") >= 0 Then
                        .BillingFax1 = MyDataRow("BillingFax1").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("BillingFax2") >= 0 Then
                        .BillingFax2 = MyDataRow("BillingFax2").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("BillingPostalCode") >= 0 Then
                        .BillingPostalCode = MyDataRow("BillingPostalCode").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("BillingContact1") >= 0 Then
                        .BillingContact1 = MyDataRow("BillingContact1").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("BillingContact2") >= 0 Then
                        .BillingContact2 = MyDataRow("BillingContact2").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("BillingEmail") >= 0 Then
                        .BillingEmail = MyDataRow("BillingEmail").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("BillingHomePage") >= 0 Then
                        .BillingHomePage = MyDataRow("BillingHomePage").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("IsActive") >= 0 Then
                        ' Flags accept only Y or N after trimming and upper-casing: " y " is
                        ' stored as Y, while Yes or 1 is dropped and the field keeps its default.
                        ' IsMember, the IsAllow flags and IsGSTRegister follow the same rule, and
                        ' Gender follows it with M and F.
                        Select Case MyDataRow("IsActive").ToString.Trim.ToUpper
                            Case "Y", "N"
                                .IsActive = MyDataRow("IsActive").ToString.Trim.ToUpper
                        End Select
                    End If
                    If paramCustomer.Columns.IndexOf("Notes") >= 0 Then
                        .Notes = MyDataRow("Notes").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("AcCustomerNickName") >= 0 Then
                        .AcCustomerNickName = MyDataRow("AcCustomerNickName").ToString.Trim
                    End If
                    ' IsDate screens the text, so Convert.ToDateTime is reached only for text that
                    ' IsDate accepts, and a value like n/a leaves the field unset instead of
                    ' failing the row. Both calls follow the current culture, so 03/04/2020 is
                    ' read day-first or month-first depending on it.
                    If paramCustomer.Columns.IndexOf("DateOfBirth") >= 0 AndAlso IsDate(MyDataRow("DateOfBirth").ToString) Then
                        .DateOfBirth = Convert.ToDateTime(MyDataRow("DateOfBirth"))
                    End If
                    If paramCustomer.Columns.IndexOf("IsMember") >= 0 Then
                        Select Case MyDataRow("IsMember").ToString.Trim.ToUpper
                            Case "Y", "N"
                                .IsMember = MyDataRow("IsMember").ToString.Trim.ToUpper
                        End Select
                    End If
                    If paramCustomer.Columns.IndexOf("Gender") >= 0 Then
                        Select Case MyDataRow("Gender").ToString.Trim.ToUpper
                            Case "M", "F"
                                .Gender = MyDataRow("Gender").ToString.Trim.ToUpper
                        End Select
                    End If
                    If paramCustomer.Columns.IndexOf("MemberNo") >= 0 Then
                        .MemberNo = MyDataRow("MemberNo").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("MobileNo") >= 0 Then
                        .MobileNo = MyDataRow("MobileNo").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("IdentityNo") >= 0 Then
                        .IdentityNo = MyDataRow("IdentityNo").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("MemberJoinDate") >= 0 AndAlso IsDate(MyDataRow("MemberJoinDate").ToString) Then
                        .MemberJoinDate = Convert.ToDateTime(MyDataRow("MemberJoinDate"))
                    End If
                    If paramCustomer.Columns.IndexOf("MemberExpireDate") >= 0 AndAlso IsDate(MyDataRow("MemberExpireDate").ToString) Then
                        .MemberExpireDate = Convert.ToDateTime(MyDataRow("MemberExpireDate"))
                    End If
                    If paramCustomer.Columns.IndexOf("MemberMarriageDate") >= 0 AndAlso IsDate(MyDataRow("MemberMarriageDate").ToString) Then
                        .MemberMarriageDate = Convert.ToDateTime(MyDataRow("MemberMarriageDate"))
                    End If
                    If paramCustomer.Columns.IndexOf("AcMemberEthnicID") >= 0 AndAlso MyDataRow("AcMemberEthnicID").ToString.Length > 0 Then
                        .AcMemberEthnicID = MyDataRow("AcMemberEthnicID").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("AcMemberIncomeID") >= 0 AndAlso MyDataRow("AcMemberIncomeID").ToString.Length > 0 Then
                        .AcMemberIncomeID = MyDataRow("AcMemberIncomeID").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("AcMemberOccupationID") >= 0 AndAlso MyDataRow("AcMemberOccupationID").ToString.Length > 0 Then
                        .AcMemberOccupationID = MyDataRow("AcMemberOccupationID").ToString.Trim
                    End If
                    ' Both member point fields are set to zero whenever their column exists; the
                    ' cell values are never read.
                    If paramCustomer.Columns.IndexOf("MemberPointBalance") >= 0 Then
                        .MemberPointBalance = 0
                    End If
                    If paramCustomer.Columns.IndexOf("MemberPointAccumulated") >= 0 Then
                        .MemberPointAccumulated = 0
                    End If
                    If paramCustomer.Columns.IndexOf("PriceCode") >= 0 Then
                        Select Case MyDataRow("PriceCode").ToString.Trim.ToUpper
                            ' PriceCode keeps only 1 to 5. If the column is present but holds 7 or
                            ' a blank, the field is left unset and the company PriceCode is not
                            ' used, because that fallback applies only when the column is missing.
                            Case "1", "2", "3", "4", "5"
                                .PriceCode = MyDataRow("PriceCode").ToString.Trim.ToUpper
                        End Select
                    Else
                        .PriceCode = MyAcCompanySystemSetting.PriceCode
                    End If
                    If paramCustomer.Columns.IndexOf("AcSalesmanID") >= 0 Then
                        .AcSalesmanID = MyDataRow("AcSalesmanID").ToString.Trim
                    End If
                    ' Unlike PriceCode, the currency falls back to the company value both when the
                    ' column is missing and when the cell is empty. DoSyncData has already trimmed
                    ' this column, so a cell of spaces falls back too.
                    If paramCustomer.Columns.IndexOf("AcCurrencyID") >= 0 AndAlso MyDataRow("AcCurrencyID").ToString.Length > 0 Then
                        .AcCurrencyID = MyDataRow("AcCurrencyID").ToString.Trim
                    Else
                        .AcCurrencyID = MyAcCompanySystemSetting.AcCurrencyID
                    End If
                    If paramCustomer.Columns.IndexOf("IsAllowPrintStatement") >= 0 Then
                        Select Case MyDataRow("IsAllowPrintStatement").ToString.Trim.ToUpper
                            Case "Y", "N"
                                .IsAllowPrintStatement = MyDataRow("IsAllowPrintStatement").ToString.Trim.ToUpper
                        End Select
                    End If
                    If paramCustomer.Columns.IndexOf("IsAllowCreditSalesForPOS") >= 0 Then
                        Select Case MyDataRow("IsAllowCreditSalesForPOS").ToString.Trim.ToUpper
                            Case "Y", "N"
                                .IsAllowCreditSalesForPOS = MyDataRow("IsAllowCreditSalesForPOS").ToString.Trim.ToUpper
                        End Select
                    End If
                    If paramCustomer.Columns.IndexOf("IsAllowExceedCreditTerm") >= 0 Then
                        Select Case MyDataRow("IsAllowExceedCreditTerm").ToString.Trim.ToUpper
                            Case "Y", "N"
                                .IsAllowExceedCreditTerm = MyDataRow("IsAllowExceedCreditTerm").ToString.Trim.ToUpper
                        End Select
                    End If
                    If paramCustomer.Columns.IndexOf("IsAllowExceedCreditLimit") >= 0 Then
                        Select Case MyDataRow("IsAllowExceedCreditLimit").ToString.Trim.ToUpper
                            Case "Y", "N"
                                .IsAllowExceedCreditLimit = MyDataRow("IsAllowExceedCreditLimit").ToString.Trim.ToUpper
                        End Select
                    End If
                    ' IsNumeric screens the text, so Convert.ToDecimal is reached only for numbers
                    ' such as 5000.50; text like none leaves the limit unset.
                    If paramCustomer.Columns.IndexOf("LocalCreditLimit") >= 0 AndAlso IsNumeric(MyDataRow("LocalCreditLimit").ToString) Then
                        .LocalCreditLimit = Convert.ToDecimal(MyDataRow("LocalCreditLimit"))
                    End If
                    If paramCustomer.Columns.IndexOf("LocalBalanceAmount") >= 0 AndAlso IsNumeric(MyDataRow("LocalBalanceAmount").ToString) Then
                        ' Forced to zero whenever the cell is numeric, and left unset otherwise;
                        ' the sheet's balance figure itself is never stored.
                        .LocalBalanceAmount = 0
                    End If
                    If paramCustomer.Columns.IndexOf("IsGSTRegister") >= 0 Then
                        Select Case MyDataRow("IsGSTRegister").ToString.Trim.ToUpper
                            Case "Y", "N"
                                .IsGSTRegister = MyDataRow("IsGSTRegister").ToString.Trim.ToUpper
                        End Select
                    End If
                    If paramCustomer.Columns.IndexOf("GSTRegisterNumber") >= 0 Then
                        .GSTRegisterNumber = MyDataRow("GSTRegisterNumber").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("BusinessRegisterNumber") >= 0 Then
                        .BusinessRegisterNumber = MyDataRow("BusinessRegisterNumber").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("AcTaxID") >= 0 Then
                        .AcTaxID = MyDataRow("AcTaxID").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("MemberNotes") >= 0 Then
                        .MemberNotes = MyDataRow("MemberNotes").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("TaxSLTRegistrationNo") >= 0 Then
                        .TaxSLTRegistrationNo = MyDataRow("TaxSLTRegistrationNo").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("TaxSVTRegistrationNo") >= 0 Then
                        .TaxSVTRegistrationNo = MyDataRow("TaxSVTRegistrationNo").ToString.Trim
                    End If
                    'Start validate AcTaxIDSST
                    If paramCustomer.Columns.IndexOf("AcTaxIDSST") >= 0 AndAlso MyDataRow("AcTaxIDSST").ToString <> String.Empty Then
                        Dim MyTaxResult As DataTable = New DataTable
                        ' Checks the SST code against the AcTax table before accepting it. The
                        ' adapter uses the shared myConnection; Fill opens it if closed and closes
                        ' it again afterwards, so no explicit Open is needed.
                        Dim cmd As New SymeTra("SELECT 1 AS Result FROM AcTax WHERE AcTaxID=@AcTaxIDSST#s")
                        cmd.SetParameter("AcTaxIDSST", MyDataRow("AcTaxIDSST").ToString(), True)
                        Dim cmdScript = cmd.GenerateScript(False)

                        Using MyTaxAdapter As New SqlClient.SqlDataAdapter(cmdScript, myConnection)
                            MyTaxAdapter.Fill(MyTaxResult)
                            Global.System.Windows.Forms.Application.DoEvents()
                        End Using
                        If MyTaxResult.Rows.Count = 0 Then
                            ' An unknown SST tax code fails the mapping, so the caller saves no
                            ' customer from this row and ends the run with this message.
                            Throw New Exception($"SST Tax ID: {MyDataRow("AcTaxIDSST")} not found.")
                        End If
                        .AcTaxIDSST = MyDataRow("AcTaxIDSST").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("SSTExemptionCertNumber") >= 0 Then
                        .SSTExemptionCertNumber = MyDataRow("SSTExemptionCertNumber").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegName") >= 0 Then
                        .EInvoiceRegName = MyDataRow("EInvoiceRegName").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegTIN") >= 0 Then
                        .EInvoiceRegTIN = MyDataRow("EInvoiceRegTIN").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber") >= 0 Then
                        .EInvoiceRegNumber = MyDataRow("EInvoiceRegNumber").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegType") >= 0 Then
                        Select Case MyDataRow("EInvoiceRegType").ToString.Trim.ToUpper
                            ' Keeps only NRIC, PASSPORT, BRN or ARMY, upper-cased, so brn is
                            ' stored as BRN and any other text is dropped. The per-type number
                            ' columns below are copied separately and are not checked against the
                            ' chosen type.
                            Case "NRIC", "PASSPORT", "BRN", "ARMY"
                                .EInvoiceRegType = MyDataRow("EInvoiceRegType").ToString.Trim.ToUpper
                        End Select
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber_NRIC") >= 0 Then
                        .EInvoiceRegNumber_NRIC = MyDataRow("EInvoiceRegNumber_NRIC").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber_PASSPORT") >= 0 Then
                        .EInvoiceRegNumber_PASSPORT = MyDataRow("EInvoiceRegNumber_PASSPORT").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber_BRN") >= 0 Then
                        .EInvoiceRegNumber_BRN = MyDataRow("EInvoiceRegNumber_BRN").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber_ARMY") >= 0 Then
                        .EInvoiceRegNumber_ARMY = MyDataRow("EInvoiceRegNumber_ARMY").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegSSTNumber") >= 0 Then
                        .EInvoiceRegSSTNumber = MyDataRow("EInvoiceRegSSTNumber").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegEmail") >= 0 Then
                        .EInvoiceRegEmail = MyDataRow("EInvoiceRegEmail").ToString.Trim
                    Else
                        ' With no EInvoiceRegEmail column the field becomes NA. A present but
                        ' empty cell stores an empty string instead.
                        .EInvoiceRegEmail = "NA"
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegContactNumber") >= 0 Then
                        ' Hyphens are removed before trimming, so 012-3456789 is stored as
                        ' 0123456789. Spaces inside the number stay.
                        .EInvoiceRegContactNumber = MyDataRow("EInvoiceRegContactNumber").ToString.Replace("-", "").Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceAddressLine0") >= 0 Then
                        .EInvoiceAddressLine0 = MyDataRow("EInvoiceAddressLine0").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceAddressLine1") >= 0 Then
                        .EInvoiceAddressLine1 = MyDataRow("EInvoiceAddressLine1").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceAddressLine2") >= 0 Then
                        .EInvoiceAddressLine2 = MyDataRow("EInvoiceAddressLine2").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceAddressPostalZone") >= 0 Then
                        .EInvoiceAddressPostalZone = MyDataRow("EInvoiceAddressPostalZone").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceAddressCityName") >= 0 Then
                        .EInvoiceAddressCityName = MyDataRow("EInvoiceAddressCityName").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("AcEInvoiceAddressStateID") >= 0 Then
                        Select Case MyDataRow("AcEInvoiceAddressStateID").ToString.Trim.ToUpper
                            ' The range compares strings, not numbers. So 05 and 17 pass, but 5 is
                            ' dropped because the text 5 sorts after 17; single-digit state codes
                            ' need a leading zero to be kept.
                            Case "00" To "17"
                                .AcEInvoiceAddressStateID = MyDataRow("AcEInvoiceAddressStateID").ToString.Trim.ToUpper
                        End Select
                    End If
                    If paramCustomer.Columns.IndexOf("AcEInvoiceAddressCountryID") >= 0 Then
                        ' The country code is copied as given, with no check against a list.
                        .AcEInvoiceAddressCountryID = MyDataRow("AcEInvoiceAddressCountryID").ToString.Trim
                    End If
                    'default for now
                    .EInvoiceIsEnabledTINValidation = "Y"
                    ' Both TIN validation flags are Y for every imported customer, whatever the
                    ' sheet holds.
                    .EInvoiceIsEnabledAutoTINValidation = "Y"
                End With
                paramAcCustomer = MyAcCustomer
            Next

            'End
            Result = True
        Catch ex As Exception
            ' This text is all the caller receives; DoSyncData throws it as a new exception, so it
            ' ends up in SyncErrorLog.
            paramError = ex.Message
            Result = False
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Sends one customer to dbo.pfImportAcCustomerAddNewUpdateExists, with each ImportCustomer
    ''' field as a named placeholder that SymeTra fills. It returns True once the statement runs, or
    ''' False with paramError set; nothing is retried. Fields that DoCalculate never sets, such as
    ''' AcTermID, AcUserID, EInvoiceIsMalaysian and EInvoiceIsNotApplicable, are sent with whatever
    ''' the ImportCustomer holds.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCustomer As ImportCustomer, ByRef paramError As String) As Boolean
        Dim Result = False
        Dim MyAcCustomer As ImportCustomer = paramMyAcCustomer
        Try
            ' The exec passes its values by position, so the placeholder order must follow the
            ' procedure's parameter list. Each placeholder takes its value from the SetParameter
            ' call of the same name below.
            Dim cmdInsertSalesProduct As New SymeTra("exec dbo.pfImportAcCustomerAddNewUpdateExists @AcCustomerID#s,@AcCustomerName#s,@AcTermID#s,@AcAreaID#s,@AcCusGroupID#s,@AcCusUDGroupID#s,@BillingAddress1#s,@BillingAddress2#s,@BillingAddress3#s,@BillingAddress4#s,@BillingTel1#s,@BillingTel2#s,@BillingFax1#s,@BillingFax2#s,@BillingPostalCode#s,@BillingContact1#s,@BillingContact2#s,@BillingEmail#s,@BillingHomePage#s,@IsActive#s,@Notes#s,@AcCustomerNickName#s,@DateOfBirth#d,@IsMember#s,@Gender#s,@MemberNo#s,@MobileNo#s,@IdentityNo#s,@MemberJoinDate#d,@MemberExpireDate#d,@MemberMarriageDate#d,@AcMemberEthnicID#s,@AcMemberIncomeID#s,@AcMemberOccupationID#s,@MemberPointBalance#n,@MemberPointAccumulated#n,@PriceCode#s,@AcSalesmanID#s,@AcCurrencyID#s,@IsAllowPrintStatement#s, @IsAllowCreditSalesForPOS#s,@IsAllowExceedCreditTerm#s,@IsAllowExceedCreditLimit#s,@LocalCreditLimit#n,@LocalBalanceAmount#n,@IsGSTRegister#s,@GSTRegisterNumber#s,@BusinessRegisterNumber#s,@AcTaxID#s,@AcUserID#s,@MemberNotes#s, @AcCustomerIDParentID#s,@TaxSLTRegistrationNo#s,@TaxSVTRegistrationNo#s,@AcTaxIDSST#s,@SSTExemptionCertNumber#s ,@EInvoiceRegName#s ,@EInvoiceRegTIN#s ,@EInvoiceRegNumber#s ,@EInvoiceIsMalaysian#s ,@EInvoiceRegType#s ,@EInvoiceRegNumber_NRIC#s ,@EInvoiceRegNumber_PASSPORT#s ,@EInvoiceRegNumber_BRN#s ,@EInvoiceRegNumber_ARMY#s ,@EInvoiceRegSSTNumber#s ,@EInvoiceRegTourismTaxRegNumber#s ,@EInvoiceRegEmail#s ,@AcEInvoiceSupplierMSICID#s ,@EInvoiceRegBusinessActivityDescription#s ,@EInvoiceRegContactNumber#s ,@EInvoiceAddressLine0#s ,@EInvoiceAddressLine1#s ,@EInvoiceAddressLine2#s ,@EInvoiceAddressPostalZone#s ,@EInvoiceAddressCityName#s ,@AcEInvoiceAddressStateID#s ,@AcEInvoiceAddressCountryID#s ,@EInvoiceIsEnabledTINValidation#s ,@EInvoiceIsEnabledAutoTINValidation#s ,@EInvoiceIsNotApplicable#s")
            With cmdInsertSalesProduct
                .SetParameter("AcCustomerID", MyAcCustomer.AcCustomerID, True)
                .SetParameter("AcCustomerName", MyAcCustomer.AcCustomerName, True)
                .SetParameter("AcTermID", MyAcCustomer.AcTermID, True)
                .SetParameter("AcAreaID", MyAcCustomer.AcAreaID, True)
                .SetParameter("AcCusGroupID", MyAcCustomer.AcCusGroupID, True)
                .SetParameter("AcCusUDGroupID", MyAcCustomer.AcCusUDGroupID, True)
                .SetParameter("BillingAddress1", MyAcCustomer.BillingAddress1, True)
                .SetParameter("BillingAddress2", MyAcCustomer.BillingAddress2, True)
                .SetParameter("BillingAddress3", MyAcCustomer.BillingAddress3, True)
                .SetParameter("BillingAddress4", MyAcCustomer.BillingAddress4, True)
                .SetParameter("BillingTel1", MyAcCustomer.BillingTel1, True)
                .SetParameter("BillingTel2", MyAcCustomer.BillingTel2, True)
                .SetParameter("BillingFax1", MyAcCustomer.BillingFax1, True)
                .SetParameter("BillingFax2", MyAcCustomer.BillingFax2, True)
                .SetParameter("BillingPostalCode", MyAcCustomer.BillingPostalCode, True)
                .SetParameter("BillingContact1", MyAcCustomer.BillingContact1, True)
                .SetParameter("BillingContact2", MyAcCustomer.BillingContact2, True)
                .SetParameter("BillingEmail", MyAcCustomer.BillingEmail, True)
                .SetParameter("BillingHomePage", MyAcCustomer.BillingHomePage, True)
                .SetParameter("IsActive", MyAcCustomer.IsActive, True)
                .SetParameter("Notes", MyAcCustomer.Notes, True)
                .SetParameter("AcCustomerNickName", MyAcCustomer.AcCustomerNickName, True)
                ' Dates and numbers use the two-argument SetParameter, matching their #d and #n
                ' placeholders, while text fields pass True as a third argument for their #s
                ' placeholders.
                .SetParameter("DateOfBirth", MyAcCustomer.DateOfBirth)
                .SetParameter("IsMember", MyAcCustomer.IsMember, True)
                .SetParameter("Gender", MyAcCustomer.Gender, True)
                .SetParameter("MemberNo", MyAcCustomer.MemberNo, True)
                .SetParameter("MobileNo", MyAcCustomer.MobileNo, True)
                .SetParameter("IdentityNo", MyAcCustomer.IdentityNo, True)
                .SetParameter("MemberJoinDate", MyAcCustomer.MemberJoinDate)
                .SetParameter("MemberExpireDate", MyAcCustomer.MemberExpireDate)
                .SetParameter("MemberMarriageDate", MyAcCustomer.MemberMarriageDate)
                .SetParameter("AcMemberEthnicID", MyAcCustomer.AcMemberEthnicID, True)
                .SetParameter("AcMemberIncomeID", MyAcCustomer.AcMemberIncomeID, True)
                .SetParameter("AcMemberOccupationID", MyAcCustomer.AcMemberOccupationID, True)
                .SetParameter("MemberPointBalance", MyAcCustomer.MemberPointBalance)
                .SetParameter("MemberPointAccumulated", MyAcCustomer.MemberPointAccumulated)
                .SetParameter("PriceCode", MyAcCustomer.PriceCode, True)
                .SetParameter("AcSalesmanID", MyAcCustomer.AcSalesmanID, True)
                .SetParameter("AcCurrencyID", MyAcCustomer.AcCurrencyID, True)
                .SetParameter("IsAllowPrintStatement", MyAcCustomer.IsAllowPrintStatement, True)
                .SetParameter("IsAllowCreditSalesForPOS", MyAcCustomer.IsAllowCreditSalesForPOS, True)
                .SetParameter("IsAllowExceedCreditTerm", MyAcCustomer.IsAllowExceedCreditTerm, True)
                .SetParameter("IsAllowExceedCreditLimit", MyAcCustomer.IsAllowExceedCreditLimit, True)
                .SetParameter("LocalCreditLimit", MyAcCustomer.LocalCreditLimit)
                .SetParameter("LocalBalanceAmount", MyAcCustomer.LocalBalanceAmount)
                .SetParameter("IsGSTRegister", MyAcCustomer.IsGSTRegister, True)
                .SetParameter("GSTRegisterNumber", MyAcCustomer.GSTRegisterNumber, True)
                .SetParameter("BusinessRegisterNumber", MyAcCustomer.BusinessRegisterNumber, True)
                .SetParameter("AcTaxID", MyAcCustomer.AcTaxID, True)
                .SetParameter("AcUserID", MyAcCustomer.AcUserID, True)
                .SetParameter("MemberNotes", MyAcCustomer.MemberNotes, True)
                .SetParameter("AcCustomerIDParentID", MyAcCustomer.AcCustomerIDParentID, True)
                .SetParameter("TaxSLTRegistrationNo", MyAcCustomer.TaxSLTRegistrationNo, True)
                .SetParameter("TaxSVTRegistrationNo", MyAcCustomer.TaxSVTRegistrationNo, True)
                .SetParameter("AcTaxIDSST", MyAcCustomer.AcTaxIDSST, True)
                .SetParameter("SSTExemptionCertNumber", MyAcCustomer.SSTExemptionCertNumber, True)
                .SetParameter("EInvoiceRegName", MyAcCustomer.EInvoiceRegName, True)
                .SetParameter("EInvoiceRegTIN", MyAcCustomer.EInvoiceRegTIN, True)
                .SetParameter("EInvoiceRegNumber", MyAcCustomer.EInvoiceRegNumber, True)
                .SetParameter("EInvoiceIsMalaysian", MyAcCustomer.EInvoiceIsMalaysian, True)
                .SetParameter("EInvoiceRegType", MyAcCustomer.EInvoiceRegType, True)
                .SetParameter("EInvoiceRegNumber_NRIC", MyAcCustomer.EInvoiceRegNumber_NRIC, True)
                .SetParameter("EInvoiceRegNumber_PASSPORT", MyAcCustomer.EInvoiceRegNumber_PASSPORT, True)
                .SetParameter("EInvoiceRegNumber_BRN", MyAcCustomer.EInvoiceRegNumber_BRN, True)
                .SetParameter("EInvoiceRegNumber_ARMY", MyAcCustomer.EInvoiceRegNumber_ARMY, True)
                .SetParameter("EInvoiceRegSSTNumber", MyAcCustomer.EInvoiceRegSSTNumber, True)
                .SetParameter("EInvoiceRegTourismTaxRegNumber", MyAcCustomer.EInvoiceRegTourismTaxRegNumber, True)
                .SetParameter("EInvoiceRegEmail", MyAcCustomer.EInvoiceRegEmail, True)
                .SetParameter("AcEInvoiceSupplierMSICID", MyAcCustomer.AcEInvoiceSupplierMSICID, True)
                .SetParameter("EInvoiceRegBusinessActivityDescription", MyAcCustomer.EInvoiceRegBusinessActivityDescription, True)
                .SetParameter("EInvoiceRegContactNumber", MyAcCustomer.EInvoiceRegContactNumber, True)
                .SetParameter("EInvoiceAddressLine0", MyAcCustomer.EInvoiceAddressLine0, True)
                .SetParameter("EInvoiceAddressLine1", MyAcCustomer.EInvoiceAddressLine1, True)
                .SetParameter("EInvoiceAddressLine2", MyAcCustomer.EInvoiceAddressLine2, True)
                .SetParameter("EInvoiceAddressPostalZone", MyAcCustomer.EInvoiceAddressPostalZone, True)
                .SetParameter("EInvoiceAddressCityName", MyAcCustomer.EInvoiceAddressCityName, True)
                .SetParameter("AcEInvoiceAddressStateID", MyAcCustomer.AcEInvoiceAddressStateID, True)
                .SetParameter("AcEInvoiceAddressCountryID", MyAcCustomer.AcEInvoiceAddressCountryID, True)
                .SetParameter("EInvoiceIsEnabledTINValidation", MyAcCustomer.EInvoiceIsEnabledTINValidation, True)
                .SetParameter("EInvoiceIsEnabledAutoTINValidation", MyAcCustomer.EInvoiceIsEnabledAutoTINValidation, True)
                .SetParameter("EInvoiceIsNotApplicable", MyAcCustomer.EInvoiceIsNotApplicable, True)

                ' A fresh connection for every customer. Using closes it even when ExecuteNonQuery
                ' throws, and this local hides the myConnection field inside the block.
                Using myConnection As New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
                    myConnection.Open()
                    Dim cmd As New SqlCommand(cmdInsertSalesProduct.GenerateScript(False), myConnection)
                    cmd.CommandType = CommandType.Text
                    ' CommandTimeout is in seconds, so 10 * 60 gives the procedure up to ten
                    ' minutes.
                    cmd.CommandTimeout = 10 * 60

                    cmd.ExecuteNonQuery()
                    myConnection.Close()
                End Using
                ' Set only after ExecuteNonQuery returns; the count of affected rows is not
                ' checked.
                Result = True
            End With
        Catch ex As Exception
            paramError = ex.Message
            Result = False
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Lists the thirteen headers a sheet must have. A sheet may carry more columns, and the four
    ''' optional ones among the seventeen that DoSyncData copies are not listed here.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            .Add("AcCustomerID")
            .Add("AcCustomerName")
            .Add("EInvoiceRegName")
            .Add("EInvoiceRegTIN")
            .Add("EInvoiceRegNumber")
            .Add("EInvoiceRegType")
            .Add("EInvoiceRegSSTNumber")
            .Add("EInvoiceRegContactNumber")
            .Add("EInvoiceAddressLine0")
            .Add("EInvoiceAddressCityName")
            .Add("AcEInvoiceAddressStateID")
            .Add("AcEInvoiceAddressCountryID")
            .Add("AcCurrencyID")
        End With
    End Sub
    ''' <summary>
    ''' Returns True only when every name in FExpectedColumnList is among the first table's columns,
    ''' in any position. Each missing name is appended to paramColumnsNotFound in list order. A
    ''' Nothing dataset, or one with no tables, raises inside the Try and yields False, with the
    ''' list holding only the names added before the failure.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim result As Boolean = False

        Try
            Dim cnt As Integer = 0
            For Each ExpectedColumn As String In FExpectedColumnList
                'Does not care about column sequence order - only care if column name not found
                Dim ExcelColumnIndex = dsExcelImported.Tables(0).Columns.IndexOf(ExpectedColumn)
                ' IndexOf gives -1 for a name the table lacks. Extra sheet columns never reach
                ' this test, so they do not affect the result.
                If ExcelColumnIndex < 0 Then
                    cnt += 1
                    paramColumnsNotFound.Add(ExpectedColumn)
                End If
            Next
            If cnt = 0 Then
                result = True
            Else
                result = False
            End If
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function
End Class
