' Imports customers from spreadsheet files in the configured import folder into the database, one
' file at a time. DoSyncData drives the run. It fills FExpectedColumnList first, and
' IsValidExcelColumns then checks each file against it; a file that fails is moved to an Error
' subfolder. For a file that passes, each AcCustomerID not yet in the database is mapped into an
' ImportCustomer by DoCalculate and written by DoSaveToDatabase, and the file then moves to
' Processed. The myConnection field is set at the start of the run and used by the company
' settings and by DoCalculate's tax lookup, while each save opens its own connection. An exception
' from mapping or saving ends the whole run as failed.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text

''' <summary>
''' Runs as one integration task. The constructor tags it with its task ID, and DoSyncData holds all
''' of the import work, with the other private members serving it.
''' </summary>
Public Class SmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER
    Inherits SmartIntegrationTaskBase

#Region "Constructor"

    ''' <summary>
    ''' Replaced with a connection on the task's connection string at the start of each DoSyncData.
    ''' DoCalculate runs its AcTax query through it, so it is only usable after DoSyncData has set
    ''' it.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Column names that the first table of every input file must contain.
    ''' DoInit_ExpectedColumnList fills it and IsValidExcelColumns reads it.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    Public Sub New()
        MyBase.New()

        ' Identifies this instance to the base class as the customer import task.
        AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_CUSTOMER
    End Sub

    ''' <summary>
    ''' Only forwards to the base implementation, passing the trigger method through unchanged.
    ''' </summary>
    Public Overloads Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Walks every matching file in the import folder and sets SyncStatus for the run. Failures are
    ''' written to SyncErrorLog and the status instead of leaving the method as exceptions.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        ' The base step runs before the column list, connections and folders below are prepared.
        MyBase.DoSyncData()

        Dim DocumentDateTimeStart As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myTotalFileImport As Integer = 0
        Dim OldAcCustomerIDParent As String = String.Empty

        ' Must come before the file loop, because IsValidExcelColumns compares each file against
        ' the list filled here.
        DoInit_ExpectedColumnList()

        ' Kept in the field so that DoCalculate can check SST tax codes through it.
        ' SqlDataAdapter.Fill opens and closes a connection that is closed when it is called.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        Dim mySmartCompanySystemSetting = New SmartCompanySystemSetting(AcCompanyID, myConnection)

        ' Built once per run and handed to DoCalculate for every customer row.
        Dim myEInvoiceRestApiClientManager As New SmartEInvoiceRestApiClientManager(AcCompanyID, myDBConnection)
        ' Everything up to the final status sits inside this Try. An exception from any file,
        ' mapping or save skips the remaining files and goes straight to the Catch at the end.
        Try
            ' Set when a file is rejected for missing columns, or when a file cannot be moved to
            ' Processed. After the loop it decides between the two final labels and statuses.
            Dim isMoveFailed As Boolean = False
            Dim myIntegrationManager As New SmartIntegrationManager(myDBConnection.DBConnectionString)
            'Variable Progress Bar
            Dim number As Integer = 0
            Dim counter As Integer = 0

            Dim SourcePath As String = ImportPath
            Dim _FileFormatFileName As String = FileFormatFileName


            ' Rejected and finished files are moved into these subfolders of the import folder.
            ' Each folder is created the first time a file needs it.
            Dim errorDir As String = Path.Combine(SourcePath, "Error")
            Dim processedDir As String = Path.Combine(SourcePath, "Processed")

            ' Only the top folder is searched, so files already moved into Error or Processed are
            ' never picked up again. FileFormatFileName is the search pattern that selects which
            ' files count.
            Dim myFiles As String() = Directory.GetFiles(SourcePath, _FileFormatFileName, SearchOption.TopDirectoryOnly)
            ' Directory.GetFiles returns files in no guaranteed order, so sorting by full path
            ' gives a repeatable processing order.
            Array.Sort(Of String)(myFiles)

            ' The bar advances by one per file, so its maximum is the file count. With no files
            ' the loop never runs, and the run ends as completed with Success.
            counter = myFiles.Length
            'Set progress bar maximum
            pbarMaster.Properties.Maximum = counter
            pbarMaster.Position = 0

            For Each FoundFile As String In myFiles
                ' Reset at the start of each file. The final value is settled after the loop from
                ' isMoveFailed, or by the outer Catch.
                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
                number += 1
                myTotalFileImport += 1
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", FoundFile, number.ToString("n0"), counter.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Processes pending window messages so the label and the bar repaint while the
                ' import keeps the thread busy.
                Application.DoEvents()


                Dim Steps As New StringBuilder
                '------------------------------------------------
                ' Data Retrieval
                '------------------------------------------------
                Dim myExcel As New SmartExcelLib
                ' Only the first table of DatasetForProcessing is used below, both for the column
                ' check and for the customer rows.
                myExcel.DoImportFile(FoundFile, True)

                Dim myImportedDataset As DataSet = myExcel.DatasetForProcessing

                ' check ALL EXCEL REQUIRED COLUMNS MUST EXISTS !! IF NOT ALERT (MUST INFORM ERROR HANDLE !)
                Dim ColumnsNotFound As New List(Of String)
                ' A file missing any expected column is logged with the missing names, once to the
                ' on-screen log and once to SyncErrorLog. It is then moved to Error and skipped
                ' before any customer in it is examined.
                If IsValidExcelColumns(myImportedDataset, ColumnsNotFound) = False Then
                    Steps.AppendLine()
                    Steps.AppendLine($"Invalid File Format: {FoundFile}{vbCrLf}Columns must exists for:")

                    Me.SyncErrorLog.AppendLine()
                    Me.SyncErrorLog.AppendLine($"Invalid File Format: {FoundFile}{vbCrLf}Columns must exists for:")
                    For Each columnMissing In ColumnsNotFound
                        Steps.AppendLine($"{columnMissing}")
                        Me.SyncErrorLog.AppendLine($"{columnMissing}")
                    Next
                    DoAddLog(Steps.ToString)

                    If Not Directory.Exists(errorDir) Then Directory.CreateDirectory(errorDir)

                    Try
                        ' Copy with overwrite followed by delete acts as a move, replacing a file
                        ' of the same name already in Error. If either step throws, the message
                        ' goes to SyncErrorLog and the file may stay in the import folder, where
                        ' the next run reads it again.
                        File.Copy(FoundFile, Path.Combine(errorDir, Path.GetFileName(FoundFile)), True)
                        File.Delete(FoundFile)
                    Catch ex As Exception
                        Me.SyncErrorLog.AppendLine($"Failed to move file to {errorDir}. {ex.Message}")
                    End Try

                    ' The file is rejected before any of its customers is saved, and fails the run.
                    isMoveFailed = True
                    Continue For
                End If

                'Step 1 - Cust
                Dim ExcelDistinctValueBasedOnColumn = (From row In myImportedDataset.Tables(0).Rows.Cast(Of Object)() Select CType(row, DataRow)).Select(Of String)(Function(row) row.Field(Of String)("AcCustomerID")).Distinct().ToList()

                ' ExcelDistinctValueBasedOnColumn holds each AcCustomerID once, in order of first
                ' appearance. For example, three rows for C001 and one for C002 give two entries.
                ' Field(Of String) throws if the column is not held as text, which ends the run
                ' through the outer Catch.
                Dim counterCust As Integer = 0
                ' The number of distinct IDs, shown as the document total in the progress label.
                Dim TotalDocCount As Integer = ExcelDistinctValueBasedOnColumn.Count
                For Each item In ExcelDistinctValueBasedOnColumn

                    counterCust += 1

                    'Variable Progress Bar
                    lblProgress.Text = $"Processing document: {item} [{counterCust.ToString("n0")}/{TotalDocCount.ToString("n0")} documents]"
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    'Are you exist ?
                    If SmartIntegrationLib.IsCustomerExists(item, Me.myDBConnection) = True Then

                    Else

                        ' Cust
                        Dim myDataViewCust = New DataView(myImportedDataset.Tables(0))
                        ' Reached only for IDs not yet in the database; IDs that already exist are
                        ' left untouched. The filter text is generated from the @AcCustomerID#s
                        ' template with the ID supplied through SetParameter. RowFilter then keeps
                        ' only this customer's rows.
                        Dim mySelector As New SymeTra("[AcCustomerID] = @AcCustomerID#s")
                        mySelector.SetParameter("AcCustomerID", item, True)
                        myDataViewCust.RowFilter = mySelector.GenerateScript(False)

                        ' Holds the same names as FExpectedColumnList. Once IsValidExcelColumns
                        ' has passed the file, ToTable below cannot fail on a missing column.
                        Dim myTableName As String() = {"AcCustomerID", "AcCustomerName", "AcTermID", "AcAreaID", "AcCusGroupID", "AcCustomerNickName", "IsActive", "IsMember", "Gender", "BillingAddress1", "BillingAddress2", "BillingAddress3", "BillingAddress4", "BillingTel1", "BillingTel2", "BillingFax1", "BillingFax2", "BillingPostalCode", "BillingContact1", "BillingContact2", "BillingEmail", "BillingHomePage", "MobileNo", "EInvoiceRegName", "EInvoiceRegTIN", "EInvoiceRegNumber", "EInvoiceIsMalaysian", "EInvoiceRegType", "EInvoiceRegNumber_NRIC", "EInvoiceRegNumber_PASSPORT", "EInvoiceRegNumber_BRN", "EInvoiceRegNumber_ARMY", "EInvoiceRegSSTNumber", "EInvoiceRegEmail", "EInvoiceRegContactNumber", "EInvoiceAddressLine0", "EInvoiceAddressLine1", "EInvoiceAddressLine2", "EInvoiceAddressPostalZone", "EInvoiceAddressCityName", "AcEInvoiceAddressStateID", "AcEInvoiceAddressCountryID"}

                        'TO DEFINE WHAT COLUMN YOU WANT....
                        Dim myDistinctDataTable As DataTable = myDataViewCust.ToTable(False, myTableName)

                        ' ToTable(False, ...) keeps duplicate rows, so an ID that appears on two
                        ' rows runs this loop twice. The table holds only the columns listed
                        ' above, and that decides which optional branches in DoCalculate can
                        ' apply.
                        For Each rowCust As DataRow In myDistinctDataTable.Rows
                            ' A fresh object for each pass, which DoCalculate replaces through its
                            ' ByRef parameter.
                            Dim myAcCustomer As New ImportCustomer
                            ' Calculation
                            Dim Error1 As String = String.Empty
                            ' DoCalculate walks the whole filtered table, not just rowCust, and
                            ' returns the customer built from its last row. A False result is
                            ' turned into an exception carrying DoCalculate's message. That ends
                            ' the run through the outer Catch and leaves this file in the import
                            ' folder.
                            If DoCalculate(myDistinctDataTable, myAcCustomer, mySmartCompanySystemSetting, myEInvoiceRestApiClientManager, Error1) = False Then
                                Throw New Exception(Error1)
                            End If

                            ' Shows the customer ID before each save. With duplicate rows, the
                            ' same ID is shown once per row.
                            lblProgress.Text = $"Saving customer: {item}..."
                            DoAddLog(lblProgress.Text)
                            Application.DoEvents()

                            ' Save
                            Dim Error2 As String = String.Empty
                            ' A failed save also ends the run. Customers saved earlier in the file
                            ' stay in the database, and because the file is not moved, the next
                            ' run skips them as existing and retries the rest.
                            If DoSaveToDatabase(myAcCustomer, Error2) = False Then
                                Throw New Exception(Error2)
                            End If

                        Next

                    End If

                Next

                ' Only reached after every distinct ID in the file has been either skipped as
                ' existing or saved.
                If Not Directory.Exists(processedDir) Then Directory.CreateDirectory(processedDir)

                Try
                    ' Same move, into Processed. A failure here is logged, also to SyncErrorLog,
                    ' and fails the run. The file remains in the import folder and is read again
                    ' next run, where its customers are skipped as already existing.
                    File.Copy(FoundFile, Path.Combine(processedDir, Path.GetFileName(FoundFile)), True)
                    File.Delete(FoundFile)
                Catch ex As Exception
                    DoAddLog(ex.Message)
                    Me.SyncErrorLog.AppendLine($"Failed to move file to {processedDir}. {ex.Message}")
                    Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                    isMoveFailed = True
                    Application.DoEvents()
                End Try
            Next

            ' Reached only when every file finished without an exception. A file rejected for
            ' missing columns or a failed move to Processed fails the run.
            If isMoveFailed = False Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
            Else
                ' Reached when at least one file went to Error or could not be moved to Processed.
                ' The customers from every other file are still saved.
                lblProgress.Text = "Process completed with errors."
                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Any exception from the loop lands here. Its message is appended to SyncErrorLog and
            ' the run is marked failed. Files not yet reached stay in the import folder for the
            ' next run.
            lblProgress.Text = "Process completed with errors."
            Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()

        End Try

    End Sub

    ''' <summary>
    ''' Maps the rows of paramCustomer into one ImportCustomer. Text is trimmed, flags and codes are
    ''' kept only when they normalise to an allowed value, and absent columns leave properties
    ''' unassigned. On any exception, such as an unknown SST tax code, it returns False with the
    ''' message in paramError.
    ''' </summary>
    Private Function DoCalculate(ByVal paramCustomer As DataTable, ByRef paramAcCustomer As ImportCustomer, ByVal paramCompanySetting As SmartCompanySystemSetting, ByVal paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean
        Dim myResult As Boolean = False
        Dim myCompanySetting As SmartCompanySystemSetting = paramCompanySetting

        Try
            Dim DocumentDateTimeStart As DateTime = Now


            ' Each row is mapped into a new object that then replaces paramAcCustomer, so when
            ' several rows are present the last row's values are the ones returned.
            For Each row As DataRow In paramCustomer.Rows
                Dim myAcCustomer As New ImportCustomer
                With myAcCustomer

                    .AcCustomerID = row("AcCustomerID").ToString.Trim
                    .AcCustomerName = row("AcCustomerName").ToString.Trim()
                    ' Each optional column is tested with IndexOf first, because reading an absent
                    ' column by name throws. The parent ID falls back to the customer's own ID.
                    ' This column is not among those DoSyncData passes in, so the fallback applies
                    ' to every customer it imports.
                    If paramCustomer.Columns.IndexOf("AcCustomerIDParentID") >= 0 AndAlso row("AcCustomerIDParentID").ToString.Length > 0 Then
                        .AcCustomerIDParentID = row("AcCustomerIDParentID").ToString.Trim()
                    Else
                        .AcCustomerIDParentID = .AcCustomerID.Trim
                    End If
                    ' ID columns are copied only when the cell is non-empty, so a blank cell
                    ' leaves the property unassigned instead of setting an empty string.
                    If paramCustomer.Columns.IndexOf("AcTermID") >= 0 AndAlso row("AcTermID").ToString.Length > 0 Then
                        .AcTermID = row("AcTermID").ToString.Trim()
                    End If
                    If paramCustomer.Columns.IndexOf("AcAreaID") >= 0 AndAlso row("AcAreaID").ToString.Length > 0 Then
                        .AcAreaID = row("AcAreaID").ToString.Trim()
                    End If
                    If paramCustomer.Columns.IndexOf("AcCusGroupID") >= 0 AndAlso row("AcCusGroupID").ToString.Length > 0 Then
                        .AcCusGroupID = row("AcCusGroupID").ToString.Trim()
                    End If

                    If paramCustomer.Columns.IndexOf("AcCusUDGroupID") >= 0 AndAlso row("AcCusUDGroupID").ToString.Length > 0 Then
                        .AcCusUDGroupID = row("AcCusUDGroupID").ToString.Trim()
                    End If
                    ' Plain text columns are copied whenever the column exists, even when empty. A
                    ' blank cell therefore becomes an empty string after trimming.
                    If paramCustomer.Columns.IndexOf("BillingAddress1") >= 0 Then .BillingAddress1 = row("BillingAddress1").ToString.Trim
                    If paramCustomer.Columns.IndexOf("BillingAddress2") >= 0 Then .BillingAddress2 = row("BillingAddress2").ToString.Trim
                    If paramCustomer.Columns.IndexOf("BillingAddress3") >= 0 Then .BillingAddress3 = row("BillingAddress3").ToString.Trim
                    If paramCustomer.Columns.IndexOf("BillingAddress4") >= 0 Then .BillingAddress4 = row("BillingAddress4").ToString.Trim
                    If paramCustomer.Columns.IndexOf("BillingTel1") >= 0 Then .BillingTel1 = row("BillingTel1").ToString.Trim
                    If paramCustomer.Columns.IndexOf("BillingTel2") >= 0 Then .BillingTel2 = row("BillingTel2").ToString.Trim
                    If paramCustomer.Columns.IndexOf("BillingFax1") >= 0 Then .BillingFax1 = row("BillingFax1").ToString.Trim
                    If paramCustomer.Columns.IndexOf("BillingFax2") >= 0 Then .BillingFax2 = row("BillingFax2").ToString.Trim
                    If paramCustomer.Columns.IndexOf("BillingPostalCode") >= 0 Then .BillingPostalCode = row("BillingPostalCode").ToString.Trim
                    If paramCustomer.Columns.IndexOf("BillingContact1") >= 0 Then .BillingContact1 = row("BillingContact1").ToString.Trim
                    If paramCustomer.Columns.IndexOf("BillingContact2") >= 0 Then .BillingContact2 = row("BillingContact2").ToString.Trim
                    If paramCustomer.Columns.IndexOf("BillingEmail") >= 0 Then .BillingEmail = row("BillingEmail").ToString.Trim
                    If paramCustomer.Columns.IndexOf("BillingHomePage") >= 0 Then .BillingHomePage = row("BillingHomePage").ToString.Trim


                    ' Y/N flags are trimmed and upper-cased before the check. For example, " y "
                    ' is stored as "Y", while "Yes" or a blank cell leaves the property
                    ' unassigned.
                    If paramCustomer.Columns.IndexOf("IsActive") >= 0 Then
                        Dim myIsActive As String = row("IsActive").ToString.Trim.ToUpper
                        If myIsActive = "Y" Or myIsActive = "N" Then
                            .IsActive = myIsActive
                        End If
                    End If
                    If paramCustomer.Columns.IndexOf("Notes") >= 0 Then .Notes = row("Notes").ToString.Trim


                    '-------------------------------------------------------------------------------------
                    ' D, General
                    '-------------------------------------------------------------------------------------
                    If paramCustomer.Columns.IndexOf("AcCustomerNickName") >= 0 Then .AcCustomerNickName = row("AcCustomerNickName").ToString.Trim()
                    ' A date is read only when IsDate accepts the cell text. Otherwise the
                    ' property stays unassigned and is saved with whatever ImportCustomer holds by
                    ' default.
                    If paramCustomer.Columns.IndexOf("DateOfBirth") >= 0 AndAlso IsDate(row("DateOfBirth").ToString) Then .DateOfBirth = Convert.ToDateTime(row("DateOfBirth"))

                    If paramCustomer.Columns.IndexOf("IsMember") >= 0 Then
                        Dim myIsMember As String = row("IsMember").ToString.Trim.ToUpper
                        If myIsMember = "Y" Or myIsMember = "N" Then
                            .IsMember = myIsMember
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("Gender") >= 0 Then
                        Dim myGender As String = row("Gender").ToString.Trim.ToUpper
                        ' Only M or F survive after trimming and upper-casing. For example, "f"
                        ' becomes "F", while "male" leaves Gender unassigned.
                        If myGender = "M" Or myGender = "F" Then
                            .Gender = myGender
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("MemberNo") >= 0 Then .MemberNo = row("MemberNo").ToString.Trim()
                    If paramCustomer.Columns.IndexOf("MobileNo") >= 0 Then .MobileNo = row("MobileNo").ToString.Trim()
                    If paramCustomer.Columns.IndexOf("IdentityNo") >= 0 Then .IdentityNo = row("IdentityNo").ToString.Trim()
                    If paramCustomer.Columns.IndexOf("MemberJoinDate") >= 0 AndAlso IsDate(row("MemberJoinDate").ToString) Then .MemberJoinDate = Convert.ToDateTime(row("MemberJoinDate"))
                    If paramCustomer.Columns.IndexOf("MemberExpireDate") >= 0 AndAlso IsDate(row("MemberExpireDate").ToString) Then .MemberExpireDate = Convert.ToDateTime(row("MemberExpireDate"))
                    If paramCustomer.Columns.IndexOf("MemberMarriageDate") >= 0 AndAlso IsDate(row("MemberMarriageDate").ToString) Then .MemberMarriageDate = Convert.ToDateTime(row("MemberMarriageDate"))
                    If paramCustomer.Columns.IndexOf("AcMemberEthnicID") >= 0 AndAlso row("AcMemberEthnicID").ToString.Length > 0 Then
                        .AcMemberEthnicID = row("AcMemberEthnicID").ToString().Trim()
                    End If
                    If paramCustomer.Columns.IndexOf("AcMemberIncomeID") >= 0 AndAlso row("AcMemberIncomeID").ToString.Length > 0 Then
                        .AcMemberIncomeID = row("AcMemberIncomeID").ToString().Trim()
                    End If
                    If paramCustomer.Columns.IndexOf("AcMemberOccupationID") >= 0 AndAlso row("AcMemberOccupationID").ToString.Length > 0 Then
                        .AcMemberOccupationID = row("AcMemberOccupationID").ToString().Trim()
                    End If

                    ' Point totals are set to 0 whenever the column exists, whatever the cell
                    ' holds, so this import never carries point values across.
                    If paramCustomer.Columns.IndexOf("MemberPointBalance") >= 0 Then .MemberPointBalance = 0

                    If paramCustomer.Columns.IndexOf("MemberPointAccumulated") >= 0 Then .MemberPointAccumulated = 0


                    '-------------------------------------------------------------------------------------
                    ' B, Credit
                    '-------------------------------------------------------------------------------------
                    If paramCustomer.Columns.IndexOf("PriceCode") >= 0 Then
                        ' With the column present, only the codes 1 to 5 are kept, and any other
                        ' value such as 6 leaves PriceCode unassigned. Without the column the
                        ' company's PriceCode is used, which is the case for every call from
                        ' DoSyncData.
                        Dim myPriceCode As String = row("PriceCode").ToString.Trim.ToUpper
                        If myPriceCode = "1" Or myPriceCode = "2" Or myPriceCode = "3" Or myPriceCode = "4" Or myPriceCode = "5" Then .PriceCode = myPriceCode
                    Else
                        .PriceCode = myCompanySetting.PriceCode
                    End If
                    If paramCustomer.Columns.IndexOf("AcSalesmanID") >= 0 Then .AcSalesmanID = row("AcSalesmanID").ToString.Trim()

                    ' A blank or absent currency falls back to the company currency. DoSyncData
                    ' never passes this column, so its customers always get the company value.
                    If paramCustomer.Columns.IndexOf("AcCurrencyID") >= 0 AndAlso row("AcCurrencyID").ToString.Length > 0 Then
                        .AcCurrencyID = row("AcCurrencyID").ToString.Trim()
                    Else
                        .AcCurrencyID = myCompanySetting.AcCurrencyID
                    End If

                    If paramCustomer.Columns.IndexOf("IsAllowPrintStatement") >= 0 Then
                        Dim myIsAllowPrintStatement As String = row("IsAllowPrintStatement").ToString.Trim.ToUpper
                        If myIsAllowPrintStatement = "Y" Or myIsAllowPrintStatement = "N" Then .IsAllowPrintStatement = myIsAllowPrintStatement
                    End If

                    If paramCustomer.Columns.IndexOf("IsAllowCreditSalesForPOS") >= 0 Then
                        Dim myIsAllowCreditSalesForPOS As String = row("IsAllowCreditSalesForPOS").ToString.Trim.ToUpper
                        If myIsAllowCreditSalesForPOS = "Y" Or myIsAllowCreditSalesForPOS = "N" Then .IsAllowCreditSalesForPOS = myIsAllowCreditSalesForPOS
                    End If

                    If paramCustomer.Columns.IndexOf("IsAllowExceedCreditTerm") >= 0 Then
                        Dim myIsAllowExceedCreditTerm As String = row("IsAllowExceedCreditTerm").ToString.Trim.ToUpper
                        If myIsAllowExceedCreditTerm = "Y" Or myIsAllowExceedCreditTerm = "N" Then .IsAllowExceedCreditTerm = myIsAllowExceedCreditTerm
                    End If

                    If paramCustomer.Columns.IndexOf("IsAllowExceedCreditLimit") >= 0 Then
                        Dim myIsAllowExceedCreditLimit As String = row("IsAllowExceedCreditLimit").ToString.Trim.ToUpper
                        If myIsAllowExceedCreditLimit = "Y" Or myIsAllowExceedCreditLimit = "N" Then .IsAllowExceedCreditLimit = myIsAllowExceedCreditLimit
                    End If

                    ' The credit limit is converted only when IsNumeric accepts the text. For
                    ' example, "5000.00" becomes 5000.00, while "n/a" leaves it unassigned.
                    If paramCustomer.Columns.IndexOf("LocalCreditLimit") >= 0 AndAlso IsNumeric(row("LocalCreditLimit").ToString) Then .LocalCreditLimit = Convert.ToDecimal(row("LocalCreditLimit"))

                    ' The balance is set to 0 when the cell is numeric, whatever its value, and
                    ' stays unassigned otherwise.
                    If paramCustomer.Columns.IndexOf("LocalBalanceAmount") >= 0 AndAlso IsNumeric(row("LocalBalanceAmount").ToString) Then .LocalBalanceAmount = 0


                    '-------------------------------------------------------------------------------------
                    ' C, Other Detail
                    '-------------------------------------------------------------------------------------
                    If paramCustomer.Columns.IndexOf("IsGSTRegister") >= 0 Then
                        Dim myIsGSTRegister2 As String = row("IsGSTRegister").ToString.Trim.ToUpper
                        If myIsGSTRegister2 = "Y" Or myIsGSTRegister2 = "N" Then
                            .IsGSTRegister = myIsGSTRegister2
                        End If
                    End If
                    If paramCustomer.Columns.IndexOf("GSTRegisterNumber") >= 0 Then .GSTRegisterNumber = row("GSTRegisterNumber").ToString.Trim
                    If paramCustomer.Columns.IndexOf("BusinessRegisterNumber") >= 0 Then .BusinessRegisterNumber = row("BusinessRegisterNumber").ToString.Trim
                    If paramCustomer.Columns.IndexOf("AcTaxID") >= 0 Then .AcTaxID = row("AcTaxID").ToString.Trim
                    If paramCustomer.Columns.IndexOf("MemberNotes") >= 0 Then .MemberNotes = row("MemberNotes").ToString.Trim
                    If paramCustomer.Columns.IndexOf("TaxSLTRegistrationNo") >= 0 Then .TaxSLTRegistrationNo = row("TaxSLTRegistrationNo").ToString.Trim
                    If paramCustomer.Columns.IndexOf("TaxSVTRegistrationNo") >= 0 Then .TaxSVTRegistrationNo = row("TaxSVTRegistrationNo").ToString.Trim
                    ' A non-empty SST code is checked against AcTax before it is stored. The check
                    ' runs one query per row through the shared myConnection, and the adapter
                    ' opens and closes that connection itself.
                    If paramCustomer.Columns.IndexOf("AcTaxIDSST") >= 0 AndAlso row("AcTaxIDSST").ToString <> String.Empty Then
                        Dim myDTNewTaxID As New DataTable
                        Dim sqlSelect2 As String = "SELECT 1 AS Result FROM AcTax WHERE AcTaxID=@AcTaxIDSST#s"
                        Dim CommandNewTaxID As New SymeTra(sqlSelect2)
                        CommandNewTaxID.SetParameter("AcTaxIDSST", row("AcTaxIDSST").ToString(), True)
                        Dim myScriptNewTaxID As String = CommandNewTaxID.GenerateScript(False)

                        Using myDANewTaxID As New SqlDataAdapter(myScriptNewTaxID, myConnection)
                            myDANewTaxID.Fill(myDTNewTaxID)
                            Application.DoEvents()
                        End Using

                        ' The SST tax code is kept only if AcTax has it. Otherwise the mapping
                        ' fails, so the caller saves no customer from this row and ends the run.
                        If myDTNewTaxID.Rows.Count = 0 Then
                            Throw New Exception($"SST Tax ID: {row("AcTaxIDSST")} not found.")
                        End If
                        .AcTaxIDSST = row("AcTaxIDSST").ToString.Trim

                    End If
                    If paramCustomer.Columns.IndexOf("SSTExemptionCertNumber") >= 0 Then .SSTExemptionCertNumber = row("SSTExemptionCertNumber").ToString.Trim


                    '-------------------------------------------------------------------------------------
                    ' E, E-Invoice
                    '-------------------------------------------------------------------------------------
                    If paramCustomer.Columns.IndexOf("EInvoiceRegName") >= 0 Then .EInvoiceRegName = row("EInvoiceRegName").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceRegTIN") >= 0 Then .EInvoiceRegTIN = row("EInvoiceRegTIN").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber") >= 0 Then .EInvoiceRegNumber = row("EInvoiceRegNumber").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceIsMalaysian") >= 0 Then
                        Dim myEInvoiceIsMalaysian As String = row("EInvoiceIsMalaysian").ToString.Trim.ToUpper
                        If myEInvoiceIsMalaysian = "Y" Or myEInvoiceIsMalaysian = "N" Then .EInvoiceIsMalaysian = myEInvoiceIsMalaysian
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegType") >= 0 Then
                        Dim myEInoiceRegType As String = row("EInvoiceRegType").ToString.Trim.ToUpper
                        ' The registration type is kept only when, after upper-casing, it is one
                        ' of the four listed codes. For example, "nric" becomes "NRIC", while "ID"
                        ' leaves it unassigned.
                        If myEInoiceRegType = "NRIC" Or myEInoiceRegType = "PASSPORT" Or myEInoiceRegType = "BRN" Or myEInoiceRegType = "ARMY" Then .EInvoiceRegType = myEInoiceRegType
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber_NRIC") >= 0 Then .EInvoiceRegNumber_NRIC = row("EInvoiceRegNumber_NRIC").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber_PASSPORT") >= 0 Then .EInvoiceRegNumber_PASSPORT = row("EInvoiceRegNumber_PASSPORT").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber_BRN") >= 0 Then .EInvoiceRegNumber_BRN = row("EInvoiceRegNumber_BRN").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber_ARMY") >= 0 Then .EInvoiceRegNumber_ARMY = row("EInvoiceRegNumber_ARMY").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceRegSSTNumber") >= 0 Then .EInvoiceRegSSTNumber = row("EInvoiceRegSSTNumber").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceRegTourismTaxRegNumber") >= 0 Then .EInvoiceRegTourismTaxRegNumber = row("EInvoiceRegTourismTaxRegNumber").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceRegEmail") >= 0 Then .EInvoiceRegEmail = row("EInvoiceRegEmail").ToString.Trim
                    If paramCustomer.Columns.IndexOf("AcEInvoiceSupplierMSICID") >= 0 Then .AcEInvoiceSupplierMSICID = row("AcEInvoiceSupplierMSICID").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceRegBusinessActivityDescription") >= 0 Then .EInvoiceRegBusinessActivityDescription = row("EInvoiceRegBusinessActivityDescription").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceRegContactNumber") >= 0 Then .EInvoiceRegContactNumber = row("EInvoiceRegContactNumber").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceAddressLine0") >= 0 Then .EInvoiceAddressLine0 = row("EInvoiceAddressLine0").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceAddressLine1") >= 0 Then .EInvoiceAddressLine1 = row("EInvoiceAddressLine1").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceAddressLine2") >= 0 Then .EInvoiceAddressLine2 = row("EInvoiceAddressLine2").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceAddressPostalZone") >= 0 Then .EInvoiceAddressPostalZone = row("EInvoiceAddressPostalZone").ToString.Trim
                    If paramCustomer.Columns.IndexOf("EInvoiceAddressCityName") >= 0 Then .EInvoiceAddressCityName = row("EInvoiceAddressCityName").ToString.Trim

                    If paramCustomer.Columns.IndexOf("AcEInvoiceAddressStateID") >= 0 Then
                        Dim myAcEInvoiceAddressStateID As String = row("AcEInvoiceAddressStateID").ToString.Trim.ToUpper
                        ' This is a string comparison, so only two-character codes inside the
                        ' range pass. For example, "05" and "17" are kept, while "5" (which sorts
                        ' after "17"), "18" and an empty cell are dropped.
                        If myAcEInvoiceAddressStateID >= "00" And myAcEInvoiceAddressStateID <= "17" Then .AcEInvoiceAddressStateID = myAcEInvoiceAddressStateID
                    End If
                    If paramCustomer.Columns.IndexOf("AcEInvoiceAddressCountryID") >= 0 Then .AcEInvoiceAddressCountryID = row("AcEInvoiceAddressCountryID").ToString.Trim
                    ' The TIN validation flags and the not-applicable flag follow the same Y/N
                    ' rule. These three columns are not in the table DoSyncData passes, so they
                    ' stay unassigned for its customers.
                    If paramCustomer.Columns.IndexOf("EInvoiceIsEnabledTINValidation") >= 0 Then
                        Dim myEInvoiceIsEnabledTINValidation As String = row("EInvoiceIsEnabledTINValidation").ToString.Trim.ToUpper
                        If myEInvoiceIsEnabledTINValidation = "Y" Or myEInvoiceIsEnabledTINValidation = "N" Then .EInvoiceIsEnabledTINValidation = myEInvoiceIsEnabledTINValidation
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceIsEnabledAutoTINValidation") >= 0 Then
                        Dim myEInvoiceIsEnabledAutoTINValidation As String = row("EInvoiceIsEnabledAutoTINValidation").ToString.Trim.ToUpper
                        If myEInvoiceIsEnabledAutoTINValidation = "Y" Or myEInvoiceIsEnabledAutoTINValidation = "N" Then .EInvoiceIsEnabledAutoTINValidation = myEInvoiceIsEnabledAutoTINValidation
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceIsNotApplicable") >= 0 Then
                        Dim myEInvoiceIsNotApplicable As String = row("EInvoiceIsNotApplicable").ToString.Trim.ToUpper
                        If myEInvoiceIsNotApplicable = "Y" Or myEInvoiceIsNotApplicable = "N" Then .EInvoiceIsNotApplicable = myEInvoiceIsNotApplicable
                    End If

                End With

                ' Replaces the caller's object on each row. With an empty table the loop never
                ' runs, the result is True and the caller's object is left as it came in.
                paramAcCustomer = myAcCustomer

            Next

            myResult = True
        Catch ex As Exception
            ' Only the message is kept. DoSyncData wraps it in a new exception, so this text is
            ' what ends up in SyncErrorLog.
            paramError = ex.Message
            myResult = False
        End Try

        Return myResult
    End Function

    ''' <summary>
    ''' Sends every ImportCustomer property to the import procedure in one statement on a new
    ''' connection. It returns False with the error message when building or running the statement
    ''' throws.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCustomer As ImportCustomer, ByRef paramError As String) As Boolean
        Dim myResult As Boolean = False


        With paramMyAcCustomer
            Try

                ' if exists, skip....
                Dim mySQL As New SymeTra("exec dbo.pfImportAcCustomerAddNewUpdateExists @AcCustomerID#s,@AcCustomerName#s,@AcTermID#s,@AcAreaID#s,@AcCusGroupID#s,@AcCusUDGroupID#s,@BillingAddress1#s,@BillingAddress2#s,@BillingAddress3#s,@BillingAddress4#s,@BillingTel1#s,@BillingTel2#s,@BillingFax1#s,@BillingFax2#s,@BillingPostalCode#s,@BillingContact1#s,@BillingContact2#s,@BillingEmail#s,@BillingHomePage#s,@IsActive#s,@Notes#s,@AcCustomerNickName#s,@DateOfBirth#d,@IsMember#s,@Gender#s,@MemberNo#s,@MobileNo#s,@IdentityNo#s,@MemberJoinDate#d,@MemberExpireDate#d,@MemberMarriageDate#d,@AcMemberEthnicID#s,@AcMemberIncomeID#s,@AcMemberOccupationID#s,@MemberPointBalance#n,@MemberPointAccumulated#n,@PriceCode#s,@AcSalesmanID#s,@AcCurrencyID#s,@IsAllowPrintStatement#s, @IsAllowCreditSalesForPOS#s,@IsAllowExceedCreditTerm#s,@IsAllowExceedCreditLimit#s,@LocalCreditLimit#n,@LocalBalanceAmount#n,@IsGSTRegister#s,@GSTRegisterNumber#s,@BusinessRegisterNumber#s,@AcTaxID#s,@AcUserID#s,@MemberNotes#s, @AcCustomerIDParentID#s,@TaxSLTRegistrationNo#s,@TaxSVTRegistrationNo#s,@AcTaxIDSST#s,@SSTExemptionCertNumber#s ,@EInvoiceRegName#s ,@EInvoiceRegTIN#s ,@EInvoiceRegNumber#s ,@EInvoiceIsMalaysian#s ,@EInvoiceRegType#s ,@EInvoiceRegNumber_NRIC#s ,@EInvoiceRegNumber_PASSPORT#s ,@EInvoiceRegNumber_BRN#s ,@EInvoiceRegNumber_ARMY#s ,@EInvoiceRegSSTNumber#s ,@EInvoiceRegTourismTaxRegNumber#s ,@EInvoiceRegEmail#s ,@AcEInvoiceSupplierMSICID#s ,@EInvoiceRegBusinessActivityDescription#s ,@EInvoiceRegContactNumber#s ,@EInvoiceAddressLine0#s ,@EInvoiceAddressLine1#s ,@EInvoiceAddressLine2#s ,@EInvoiceAddressPostalZone#s ,@EInvoiceAddressCityName#s ,@AcEInvoiceAddressStateID#s ,@AcEInvoiceAddressCountryID#s ,@EInvoiceIsEnabledTINValidation#s ,@EInvoiceIsEnabledAutoTINValidation#s ,@EInvoiceIsNotApplicable#s")

                ' The placeholder suffixes line up with the value kinds: #d for the date fields,
                ' #n for the numeric ones and #s for text. Each SetParameter below names one
                ' placeholder of the template.
                With mySQL

                    .SetParameter("AcCustomerID", paramMyAcCustomer.AcCustomerID, True)
                    .SetParameter("AcCustomerName", paramMyAcCustomer.AcCustomerName, True)
                    .SetParameter("AcTermID", paramMyAcCustomer.AcTermID, True)
                    .SetParameter("AcAreaID", paramMyAcCustomer.AcAreaID, True)
                    .SetParameter("AcCusGroupID", paramMyAcCustomer.AcCusGroupID, True)
                    .SetParameter("AcCusUDGroupID", paramMyAcCustomer.AcCusUDGroupID, True)
                    .SetParameter("BillingAddress1", paramMyAcCustomer.BillingAddress1, True)
                    .SetParameter("BillingAddress2", paramMyAcCustomer.BillingAddress2, True)
                    .SetParameter("BillingAddress3", paramMyAcCustomer.BillingAddress3, True)
                    .SetParameter("BillingAddress4", paramMyAcCustomer.BillingAddress4, True)
                    .SetParameter("BillingTel1", paramMyAcCustomer.BillingTel1, True)
                    .SetParameter("BillingTel2", paramMyAcCustomer.BillingTel2, True)
                    .SetParameter("BillingFax1", paramMyAcCustomer.BillingFax1, True)
                    .SetParameter("BillingFax2", paramMyAcCustomer.BillingFax2, True)
                    .SetParameter("BillingPostalCode", paramMyAcCustomer.BillingPostalCode, True)
                    .SetParameter("BillingContact1", paramMyAcCustomer.BillingContact1, True)
                    .SetParameter("BillingContact2", paramMyAcCustomer.BillingContact2, True)
                    .SetParameter("BillingEmail", paramMyAcCustomer.BillingEmail, True)
                    .SetParameter("BillingHomePage", paramMyAcCustomer.BillingHomePage, True)
                    .SetParameter("IsActive", paramMyAcCustomer.IsActive, True)
                    .SetParameter("Notes", paramMyAcCustomer.Notes, True)
                    .SetParameter("AcCustomerNickName", paramMyAcCustomer.AcCustomerNickName, True)
                    .SetParameter("DateOfBirth", paramMyAcCustomer.DateOfBirth)
                    .SetParameter("IsMember", paramMyAcCustomer.IsMember, True)
                    .SetParameter("Gender", paramMyAcCustomer.Gender, True)
                    .SetParameter("MemberNo", paramMyAcCustomer.MemberNo, True)
                    .SetParameter("MobileNo", paramMyAcCustomer.MobileNo, True)
                    .SetParameter("IdentityNo", paramMyAcCustomer.IdentityNo, True)
                    .SetParameter("MemberJoinDate", paramMyAcCustomer.MemberJoinDate)
                    .SetParameter("MemberExpireDate", paramMyAcCustomer.MemberExpireDate)
                    .SetParameter("MemberMarriageDate", paramMyAcCustomer.MemberMarriageDate)
                    .SetParameter("AcMemberEthnicID", paramMyAcCustomer.AcMemberEthnicID, True)
                    .SetParameter("AcMemberIncomeID", paramMyAcCustomer.AcMemberIncomeID, True)
                    .SetParameter("AcMemberOccupationID", paramMyAcCustomer.AcMemberOccupationID, True)
                    .SetParameter("MemberPointBalance", paramMyAcCustomer.MemberPointBalance)
                    .SetParameter("MemberPointAccumulated", paramMyAcCustomer.MemberPointAccumulated)

                    .SetParameter("PriceCode", paramMyAcCustomer.PriceCode, True)
                    .SetParameter("AcSalesmanID", paramMyAcCustomer.AcSalesmanID, True)
                    .SetParameter("AcCurrencyID", paramMyAcCustomer.AcCurrencyID, True)
                    .SetParameter("IsAllowPrintStatement", paramMyAcCustomer.IsAllowPrintStatement, True)
                    .SetParameter("IsAllowCreditSalesForPOS", paramMyAcCustomer.IsAllowCreditSalesForPOS, True)
                    .SetParameter("IsAllowExceedCreditTerm", paramMyAcCustomer.IsAllowExceedCreditTerm, True)
                    .SetParameter("IsAllowExceedCreditLimit", paramMyAcCustomer.IsAllowExceedCreditLimit, True)
                    .SetParameter("LocalCreditLimit", paramMyAcCustomer.LocalCreditLimit)
                    .SetParameter("LocalBalanceAmount", paramMyAcCustomer.LocalBalanceAmount)

                    .SetParameter("IsGSTRegister", paramMyAcCustomer.IsGSTRegister, True)
                    .SetParameter("GSTRegisterNumber", paramMyAcCustomer.GSTRegisterNumber, True)
                    .SetParameter("BusinessRegisterNumber", paramMyAcCustomer.BusinessRegisterNumber, True)
                    .SetParameter("AcTaxID", paramMyAcCustomer.AcTaxID, True)
                    ' DoCalculate never sets AcUserID, so it is sent as whatever ImportCustomer
                    ' holds by default.
                    .SetParameter("AcUserID", paramMyAcCustomer.AcUserID, True)
                    .SetParameter("MemberNotes", paramMyAcCustomer.MemberNotes, True)
                    .SetParameter("AcCustomerIDParentID", paramMyAcCustomer.AcCustomerIDParentID, True)
                    .SetParameter("TaxSLTRegistrationNo", paramMyAcCustomer.TaxSLTRegistrationNo, True)
                    .SetParameter("TaxSVTRegistrationNo", paramMyAcCustomer.TaxSVTRegistrationNo, True)
                    .SetParameter("AcTaxIDSST", paramMyAcCustomer.AcTaxIDSST, True)
                    .SetParameter("SSTExemptionCertNumber", paramMyAcCustomer.SSTExemptionCertNumber, True)
                    .SetParameter("EInvoiceRegName", paramMyAcCustomer.EInvoiceRegName, True)
                    .SetParameter("EInvoiceRegTIN", paramMyAcCustomer.EInvoiceRegTIN, True)
                    .SetParameter("EInvoiceRegNumber", paramMyAcCustomer.EInvoiceRegNumber, True)
                    .SetParameter("EInvoiceIsMalaysian", paramMyAcCustomer.EInvoiceIsMalaysian, True)
                    .SetParameter("EInvoiceRegType", paramMyAcCustomer.EInvoiceRegType, True)
                    .SetParameter("EInvoiceRegNumber_NRIC", paramMyAcCustomer.EInvoiceRegNumber_NRIC, True)
                    .SetParameter("EInvoiceRegNumber_PASSPORT", paramMyAcCustomer.EInvoiceRegNumber_PASSPORT, True)
                    .SetParameter("EInvoiceRegNumber_BRN", paramMyAcCustomer.EInvoiceRegNumber_BRN, True)
                    .SetParameter("EInvoiceRegNumber_ARMY", paramMyAcCustomer.EInvoiceRegNumber_ARMY, True)
                    .SetParameter("EInvoiceRegSSTNumber", paramMyAcCustomer.EInvoiceRegSSTNumber, True)
                    .SetParameter("EInvoiceRegTourismTaxRegNumber", paramMyAcCustomer.EInvoiceRegTourismTaxRegNumber, True)
                    .SetParameter("EInvoiceRegEmail", paramMyAcCustomer.EInvoiceRegEmail, True)
                    .SetParameter("AcEInvoiceSupplierMSICID", paramMyAcCustomer.AcEInvoiceSupplierMSICID, True)
                    .SetParameter("EInvoiceRegBusinessActivityDescription", paramMyAcCustomer.EInvoiceRegBusinessActivityDescription, True)
                    .SetParameter("EInvoiceRegContactNumber", paramMyAcCustomer.EInvoiceRegContactNumber, True)
                    .SetParameter("EInvoiceAddressLine0", paramMyAcCustomer.EInvoiceAddressLine0, True)
                    .SetParameter("EInvoiceAddressLine1", paramMyAcCustomer.EInvoiceAddressLine1, True)
                    .SetParameter("EInvoiceAddressLine2", paramMyAcCustomer.EInvoiceAddressLine2, True)
                    .SetParameter("EInvoiceAddressPostalZone", paramMyAcCustomer.EInvoiceAddressPostalZone, True)
                    .SetParameter("EInvoiceAddressCityName", paramMyAcCustomer.EInvoiceAddressCityName, True)
                    .SetParameter("AcEInvoiceAddressStateID", paramMyAcCustomer.AcEInvoiceAddressStateID, True)
                    .SetParameter("AcEInvoiceAddressCountryID", paramMyAcCustomer.AcEInvoiceAddressCountryID, True)
                    .SetParameter("EInvoiceIsEnabledTINValidation", paramMyAcCustomer.EInvoiceIsEnabledTINValidation, True)
                    .SetParameter("EInvoiceIsEnabledAutoTINValidation", paramMyAcCustomer.EInvoiceIsEnabledAutoTINValidation, True)
                    .SetParameter("EInvoiceIsNotApplicable", paramMyAcCustomer.EInvoiceIsNotApplicable, True)
                End With

                ' Each save opens its own connection, separate from myConnection. The Using block
                ' disposes it even when ExecuteNonQuery throws.
                Using SQLConn As New SqlConnection(myDBConnection.DBConnectionString)
                    SQLConn.Open()
                    ' No SqlParameters are added to the command, so the text returned by
                    ' GenerateScript is all that the server receives.
                    Dim SQLCmd As New SqlCommand(mySQL.GenerateScript(False), SQLConn)
                    SQLCmd.CommandType = CommandType.Text
                    ' Set to 600 seconds, well above the 30-second default, so a slow procedure
                    ' call does not time out in the middle of an import.
                    SQLCmd.CommandTimeout = 600
                    SQLCmd.ExecuteNonQuery()
                    SQLConn.Close()
                End Using

                myResult = True

            Catch ex As Exception
                paramError = ex.Message
                myResult = False
            End Try
        End With

        Return myResult

    End Function

    ''' <summary>
    ''' Appends the required column names, and IsValidExcelColumns treats every one as mandatory.
    ''' The same names make up myTableName in DoSyncData, so a change here should be matched there,
    ''' or ToTable or the check will reject files.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        With FExpectedColumnList
            .Add("AcCustomerID")
            .Add("AcCustomerName")

            .Add("AcTermID")
            .Add("AcAreaID")
            .Add("AcCusGroupID")
            .Add("AcCustomerNickName")
            .Add("IsActive")
            .Add("IsMember")
            .Add("Gender")

            .Add("BillingAddress1")
            .Add("BillingAddress2")
            .Add("BillingAddress3")
            .Add("BillingAddress4")
            .Add("BillingTel1")
            .Add("BillingTel2")
            .Add("BillingFax1")
            .Add("BillingFax2")
            .Add("BillingPostalCode")
            .Add("BillingContact1")
            .Add("BillingContact2")
            .Add("BillingEmail")
            .Add("BillingHomePage")
            .Add("MobileNo")

            ' The E-invoice columns must be present in the file even though DoCalculate accepts
            ' empty values in them.
            .Add("EInvoiceRegName")
            .Add("EInvoiceRegTIN")
            .Add("EInvoiceRegNumber")
            .Add("EInvoiceIsMalaysian")
            .Add("EInvoiceRegType")
            .Add("EInvoiceRegNumber_NRIC")
            .Add("EInvoiceRegNumber_PASSPORT")
            .Add("EInvoiceRegNumber_BRN")
            .Add("EInvoiceRegNumber_ARMY")
            .Add("EInvoiceRegSSTNumber")
            .Add("EInvoiceRegEmail")
            .Add("EInvoiceRegContactNumber")
            .Add("EInvoiceAddressLine0")
            .Add("EInvoiceAddressLine1")
            .Add("EInvoiceAddressLine2")
            .Add("EInvoiceAddressPostalZone")
            .Add("EInvoiceAddressCityName")
            .Add("AcEInvoiceAddressStateID")
            .Add("AcEInvoiceAddressCountryID")


        End With

    End Sub

    ''' <summary>
    ''' Reports whether the first table of dsExcelImported has every name in FExpectedColumnList.
    ''' Each missing name is added to paramColumnsNotFound in list order. For example, a sheet
    ''' lacking Gender and MobileNo returns False with those two names.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        Dim myResult As Boolean = False
        Try


            Dim myMissingFieldCount As Integer = 0

            '' check all columns exists....
            For Each item In FExpectedColumnList

                ' DataColumnCollection.IndexOf returns -1 for a name the table does not have.
                If dsExcelImported.Tables(0).Columns.IndexOf(item) < 0 Then
                    myMissingFieldCount += 1

                    paramColumnsNotFound.Add(item)
                End If
            Next

            If myMissingFieldCount = 0 Then
                myResult = True
            Else
                myResult = False
            End If

        Catch ex As Exception
            ' A dataset with no tables throws on Tables(0) and ends up here with an empty list of
            ' missing names. The caller still rejects the file, logging the header without any
            ' column names.
            myResult = False
        End Try

        Return myResult

    End Function

#End Region

End Class
