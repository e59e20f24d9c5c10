' Imports customer records from spreadsheet files in a configured folder into the database.
' DoSyncData lists the matching files in name order and, for each one, loads its first sheet
' through SmartExcelLib, cleans the headers and trims key cells. It then checks the required
' headers with IsValidExcelColumns against the list built by DoInit_ExpectedColumnList. Rejected
' files move to an Error subfolder. Otherwise DoCalculate maps each new customer ID into an
' ImportCustomer, DoSaveToDatabase writes it through a stored procedure, and the file moves to a
' Processed subfolder. A thrown mapping or save error ends the whole run and marks the sync as
' failed.
Imports System.IO

''' <summary>
''' The progress controls (lblProgress, pbarMaster) and the SyncStatus and SyncErrorLog results used
''' throughout come from the base class. Every step here reports progress through the controls, and
''' the outcome of a run is left in SyncStatus and SyncErrorLog.
''' </summary>
Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_CUSTOMER
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' Connection shared within a run. DoSyncData recreates it from the task's connection string,
    ''' then hands it to SmartCompanySystemSetting and uses it in DoCalculate for the SST tax
    ''' lookup. It is never opened explicitly here, because SqlDataAdapter.Fill opens a closed
    ''' connection and closes it again afterwards.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Header names a sheet must contain before any of its rows are imported.
    ''' DoInit_ExpectedColumnList fills it and IsValidExcelColumns reads it.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)
    ''' <summary>
    ''' Adds nothing to the base run; the trigger method is passed straight through.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New()
        ' Sets the task identifier on the base class as soon as the object exists, before any run
        ' starts.
        MyBase.AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_CUSTOMER

    End Sub

    ''' <summary>
    ''' Runs the import loop. For each file it loads, normalises, validates, imports new customers
    ''' and moves the file. Headers are cleaned before validation, so a header padded with spaces or
    ''' non-breaking spaces still counts as present.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim xStartTime = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim xTotalSaved As Integer = 0
        Dim result = String.Empty

        ' Must run before IsValidExcelColumns is called. The list starts empty, and an empty list
        ' would let every sheet pass the header check.
        DoInit_ExpectedColumnList()

        myConnection = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
        ' Company settings read over the run's connection. DoCalculate falls back to their
        ' PriceCode and AcCurrencyID when the sheet gives none.
        Dim myConnectionSetting As New SmartCompanySystemSetting(Me.AcCompanyID, myConnection)
        Dim myApiClient As New SmartEInvoiceRestApiClientManager(Me.AcCompanyID, Me.myDBConnection)

        Try
            Dim myManager As New SmartIntegrationManager(Me.myDBConnection.DBConnectionString)

            Dim FileCount As Integer = 0
            Dim totalFiles As Integer = 0

            ' The file filter is a wildcard pattern handed to Directory.GetFiles, for example
            ' "*.xlsx", so only matching names in the import folder are picked up.
            Dim pathSource As String = Me.ImportPath
            Dim xApprovedFileFilter As String = Me.FileFormatFileName
            ' Both target folders sit inside the import folder. Only its top level is searched
            ' below, so files already moved there are never picked up again.
            Dim pathError As String = Path.Combine(pathSource, "Error")
            Dim pathProcessed As String = Path.Combine(pathSource, "Processed")

            Dim files As String() = Directory.GetFiles(pathSource, xApprovedFileFilter, SearchOption.TopDirectoryOnly)
            ' Sorting makes files run in name order, for example cust_01.xlsx before cust_02.xlsx.
            ' It also fixes the order in which customers from different files are saved.
            Array.Sort(files)
            totalFiles = files.Length
            ' The bar's maximum equals the file count, and its position goes up once per file.
            ' With 4 files it reaches 4 after the last file starts.
            pbarMaster.Properties.Maximum = totalFiles
            pbarMaster.Position = 0
            For Each xfile As String In files
                ' The status is reset to Success at the start of each file, and only the outer
                ' Catch sets Failed. A sheet rejected for missing headers therefore still leaves
                ' the status at Success.
                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
                FileCount = FileCount + 1
                xTotalSaved = xTotalSaved + 1
                ' The same label text is written to the log, so the log shows which file and
                ' position, e.g. [2/4 files], was being worked on.
                Me.lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", xfile, FileCount.ToString("n0"), totalFiles.ToString("n0"))
                DoAddLog(Me.lblProgress.Text)
                Me.pbarMaster.Position += 1
                ' DoEvents lets the window repaint the label and bar while this long loop keeps
                ' the UI thread busy.
                Application.DoEvents()

                Dim xExcelHasError As New System.Text.StringBuilder
                Dim xSmartExcel As New SmartExcelLib
                xSmartExcel.DoImportFile(xfile, True)



                ' The parsed sheet is read back from DatasetForProcessing; only its first table is
                ' used anywhere below.
                Dim xds = xSmartExcel.DatasetForProcessing
                ' When there is no dataset or no table, cleaning is skipped. IsValidExcelColumns
                ' then fails on Tables(0) and returns False, so the file goes to Error with an
                ' empty missing-column list.
                If (xds IsNot Nothing) AndAlso (xds.Tables.Count > 0) Then
                    Dim dt = xds.Tables(0)
                    For Each col As System.Data.DataColumn In dt.Columns
                        ' ChrW(160) is the non-breaking space. Replacing it and then trimming
                        ' turns a header like "AcCustomerID" followed by one into exactly
                        ' "AcCustomerID", so the Contains and IndexOf lookups below match.
                        col.ColumnName = col.ColumnName.Replace(ChrW(160), " ").Trim()
                    Next
                    ' Cells in these columns are trimmed in place. Columns the sheet lacks are
                    ' skipped by the Contains check.
                    Dim xTrimColumnsList As String() = {"AcCustomerID",
                                                        "AcCustomerName",
                                                        "EInvoiceRegName",
                                                        "EInvoiceRegTIN",
                                                        "EInvoiceRegNumber",
                                                        "EInvoiceRegType",
                                                        "EInvoiceRegSSTNumber",
                                                        "EInvoiceRegEmail",
                                                        "EInvoiceRegContactNumber",
                                                        "EInvoiceAddressLine0",
                                                        "EInvoiceAddressLine1",
                                                        "EInvoiceAddressLine2",
                                                        "EInvoiceAddressPostalZone",
                                                        "EInvoiceAddressCityName",
                                                        "AcEInvoiceAddressStateID",
                                                        "AcEInvoiceAddressCountryID",
                                                        "AcCurrencyID"
                                                        }
                    ' Loop each row and trim the values
                    For Each dr As DataRow In dt.Rows
                        For Each colName In xTrimColumnsList
                            If dt.Columns.Contains(colName) Then
                                ' DBNull cells stay DBNull rather than turning into empty strings.
                                ' The mapping later reads them through ToString, which gives an
                                ' empty string.
                                If IsDBNull(dr(colName)) = False Then
                                    ' The cell gets back a trimmed string, so "  C001 " becomes
                                    ' "C001". Two cells that differ only by padding then count as
                                    ' one ID in the distinct list below.
                                    dr(colName) = dr(colName).ToString.Trim
                                End If
                            End If
                        Next
                    Next
                End If

                Dim xInvalidExcelColumn As New List(Of String)
                ' The list collects every missing expected header, so one message names them all
                ' rather than stopping at the first.
                If IsValidExcelColumns(xds, xInvalidExcelColumn) = False Then
                    xExcelHasError.AppendLine()
                    xExcelHasError.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", xfile, vbCrLf))

                    SyncErrorLog.AppendLine()
                    ' The same text goes to SyncErrorLog, which keeps the failure after the run,
                    ' while the on-screen log gets it through DoAddLog.
                    SyncErrorLog.AppendLine(String.Format("Invalid File Format: {0}{1}Columns must exists for:", xfile, vbCrLf))

                    For Each col In xInvalidExcelColumn
                        xExcelHasError.AppendLine(String.Format("{0}", col))
                        SyncErrorLog.AppendLine(String.Format("{0}", col))
                    Next
                    DoAddLog(xExcelHasError.ToString)

                    ' The Error folder is created the first time a file is rejected.
                    If Not Directory.Exists(pathError) Then
                        Directory.CreateDirectory(pathError)
                    End If

                    Try
                        ' Copy with overwrite followed by delete works as a move that replaces any
                        ' earlier file of the same name in Error. If either step throws, the
                        ' message goes to SyncErrorLog, the original stays in the import folder
                        ' and the loop still goes on.
                        File.Copy(xfile, Path.Combine(pathError, Path.GetFileName(xfile)), True)

                        ' Delete Original Copy once done
                        File.Delete(xfile)
                    Catch ex As Exception
                        SyncErrorLog.AppendLine(String.Format("Failed to move file to {0}. {1}", pathError, ex.Message))
                    End Try

                    ' Skips the customer import and the move to Processed for this file.
                    Continue For
                End If

                ' Builds one entry per distinct AcCustomerID value. Field(Of String) turns a
                ' DBNull cell into Nothing, so all blank IDs collapse into a single entry. For
                ' example, IDs C001, C002, C001 give a list of two.
                Dim xListDistinctDocumentNo = (From row In xds.Tables(0).Rows
                                               Select DirectCast(row, DataRow)).
                                               Select(Function(row) row.Field(Of String)("AcCustomerID")).
                                               Distinct.ToList
                Dim xTotalDocumentNo As Integer = 0
                Dim xTotalDocumentCount = xListDistinctDocumentNo.Count
                For Each xDocumentNo In xListDistinctDocumentNo
                    xTotalDocumentNo += 1
                    Me.lblProgress.Text = String.Format("Processing document: {0} [{1}/{2} documents]", xDocumentNo, xTotalDocumentNo.ToString("n0"), xTotalDocumentCount.ToString("n0"))
                    DoAddLog(Me.lblProgress.Text)
                    Application.DoEvents()

                    ' Only IDs not yet in the database are imported. Existing customers are
                    ' neither updated nor reported, and the file still moves to Processed.
                    If SmartIntegrationLib.IsCustomerExists(xDocumentNo, myDBConnection) = False Then
                        Dim dvFile1 = New DataView(xds.Tables(0))
                        ' The row filter is built from the same placeholder template style used
                        ' for SQL below, with the current ID bound to @AcCustomerID.
                        Dim xFilterScript As New SymeTra("[AcCustomerID] = @AcCustomerID#s")

                        xFilterScript.SetParameter("AcCustomerID", xDocumentNo, True)

                        ' After filtering, the view holds every sheet row with this ID, for
                        ' example two rows when C001 appears twice.
                        dvFile1.RowFilter = xFilterScript.GenerateScript(False)
                        Dim xColSelect() As String = {"AcCustomerID",
                    "AcCustomerName",
                    "EInvoiceRegName",
                    "EInvoiceRegTIN",
                    "EInvoiceRegNumber",
                    "EInvoiceRegType",
                    "EInvoiceRegSSTNumber",
                    "EInvoiceRegEmail",
                    "EInvoiceRegContactNumber",
                    "EInvoiceAddressLine0",
                    "EInvoiceAddressLine1",
                    "EInvoiceAddressLine2",
                    "EInvoiceAddressPostalZone",
                    "EInvoiceAddressCityName",
                    "AcEInvoiceAddressStateID",
                    "AcEInvoiceAddressCountryID",
                    "AcCurrencyID"}
                        ' ToTable(False, ...) keeps duplicate rows and copies only the listed
                        ' columns. The table DoCalculate receives has just these seventeen
                        ' columns, so its checks for any other column, such as PriceCode or
                        ' AcAreaID, take their column-absent path.
                        Dim xtbl = dvFile1.ToTable(False, xColSelect)
                        ' Runs once per filtered row, but each DoCalculate call maps the whole
                        ' table and hands back the customer built from its last row. With two C001
                        ' rows, both passes save the second row's values.
                        For Each dr As DataRow In xtbl.Rows
                            Dim myAcCustomer As New ImportCustomer
                            Dim xSaveError As String = String.Empty

                            'Map data
                            If DoCalculate(xtbl, myAcCustomer, myConnectionSetting, myApiClient, xSaveError) = False Then
                                ' A mapping failure is rethrown so the outer Catch ends the run.
                                ' The current file stays in the import folder and later files are
                                ' not reached.
                                Throw New Exception(xSaveError)
                            End If

                            ' Shown only after mapping succeeds, so the log shows whether a
                            ' failure came from mapping or from saving.
                            Me.lblProgress.Text = String.Format("Saving customer: {0}...", xDocumentNo)
                            DoAddLog(Me.lblProgress.Text)
                            Application.DoEvents()

                            Dim rawError As String = String.Empty
                            ' A failed save ends the run the same way. Customers already saved
                            ' from this file stay saved, because each save uses its own connection
                            ' and command.
                            If DoSaveToDatabase(myAcCustomer, rawError) = False Then
                                Throw New Exception(rawError)
                            End If
                        Next
                    End If
                Next


                ' Create Directory if not present
                If Not Directory.Exists(pathProcessed) Then
                    ' The Processed folder is created the first time a file finishes.
                    Directory.CreateDirectory(pathProcessed)
                End If

                ' The same copy-then-delete move as for rejected files. A failure here is only
                ' logged on screen, not in SyncErrorLog, and the status stays Success.
                Try
                    ' Copy to path if success
                    File.Copy(xfile, Path.Combine(pathProcessed, Path.GetFileName(xfile)), True)

                    ' Delete Original Copy once done
                    File.Delete(xfile)
                Catch ex As Exception
                    DoAddLog(ex.Message)
                    Application.DoEvents()
                End Try

            Next

            Me.lblProgress.Text = "Process completed."
            Application.DoEvents()
            ' Reached only when no file raised a mapping or save error; rejected files and failed
            ' moves do not prevent it.
            SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success


        Catch ex As Exception
            ' Catches failures rethrown from DoCalculate or DoSaveToDatabase, and errors such as
            ' an unreadable import folder. The message becomes the last SyncErrorLog entry, and
            ' the status becomes Failed.
            Me.lblProgress.Text = "Process completed with errors."
            SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub
    ''' <summary>
    ''' Maps every row of paramCustomer into a fresh ImportCustomer and assigns each one to
    ''' paramAcCustomer in turn, so the caller ends up with the customer built from the last row.
    ''' Optional columns are read only when present; company settings fill PriceCode and
    ''' AcCurrencyID when the sheet does not. Any exception, including an unknown SST tax code,
    ''' returns False with its message in paramError.
    ''' </summary>
    Private Function DoCalculate(paramCustomer As DataTable, ByRef paramAcCustomer As ImportCustomer, paramCompanySetting As SmartCompanySystemSetting, paramEInvoiceApiClient As SmartEInvoiceRestApiClientManager, ByRef paramError As String) As Boolean

        DoCalculate = False

        Dim myCompanySetting = paramCompanySetting

        Try
            Dim xDateLastModified As Date = Now

            For Each dr As DataRow In paramCustomer.Rows
                Dim myAcCustomer As New ImportCustomer
                With myAcCustomer

                    ' These two columns are read without a presence check, and DoSyncData only
                    ' calls this method after the header check has required both. A DBNull cell
                    ' becomes an empty string through ToString.
                    .AcCustomerID = dr.Item("AcCustomerID").ToString.Trim
                    .AcCustomerName = dr.Item("AcCustomerName").ToString.Trim

                    ' The parent falls back to the customer's own ID when the column is absent or
                    ' the cell is empty, so C001 with no parent becomes its own parent, C001.
                    ' AndAlso keeps the cell from being read when the column is missing.
                    If paramCustomer.Columns.IndexOf("AcCustomerIDParentID") >= 0 AndAlso dr.Item("AcCustomerIDParentID").ToString.Length > 0 Then
                        .AcCustomerIDParentID = dr.Item("AcCustomerIDParentID").ToString.Trim
                    Else
                        .AcCustomerIDParentID = .AcCustomerID.Trim
                    End If

                    ' Code fields like area and group are set only from non-empty cells, so a
                    ' blank cell keeps the ImportCustomer default. Plain text fields such as the
                    ' billing lines below copy even a blank cell as an empty string.
                    If paramCustomer.Columns.IndexOf("AcAreaID") >= 0 Then
                        If dr.Item("AcAreaID").ToString.Length > 0 Then
                            .AcAreaID = dr.Item("AcAreaID").ToString.Trim
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("AcCusGroupID") >= 0 Then
                        If dr.Item("AcCusGroupID").ToString.Length > 0 Then
                            .AcCusGroupID = dr.Item("AcCusGroupID").ToString.Trim
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("AcCusUDGroupID") >= 0 Then
                        If dr.Item("AcCusUDGroupID").ToString.Length > 0 Then
                            .AcCusUDGroupID = dr.Item("AcCusUDGroupID").ToString.Trim
                        End If
                    End If

                    ' The billing fields only check that the column exists; a blank cell writes an
                    ' empty string over the default.
                    If paramCustomer.Columns.IndexOf("BillingAddress1") >= 0 Then _
                        .BillingAddress1 = dr.Item("BillingAddress1").ToString.Trim

                    If paramCustomer.Columns.IndexOf("BillingAddress2") >= 0 Then _
                        .BillingAddress2 = dr.Item("BillingAddress2").ToString.Trim

                    If paramCustomer.Columns.IndexOf("BillingAddress3") >= 0 Then _
                        .BillingAddress3 = dr.Item("BillingAddress3").ToString.Trim

                    If paramCustomer.Columns.IndexOf("BillingAddress4") >= 0 Then _
                        .BillingAddress4 = dr.Item("BillingAddress4").ToString.Trim

                    If paramCustomer.Columns.IndexOf("BillingTel1") >= 0 Then _
                        .BillingTel1 = dr.Item("BillingTel1").ToString.Trim

                    If paramCustomer.Columns.IndexOf("BillingTel2") >= 0 Then _
                        .BillingTel2 = dr.Item("BillingTel2").ToString.Trim

                    If paramCustomer.Columns.IndexOf("BillingFax1") >= 0 Then _
                        .BillingFax1 = dr.Item("BillingFax1").ToString.Trim

                    If paramCustomer.Columns.IndexOf("BillingFax2") >= 0 Then _
                        .BillingFax2 = dr.Item("BillingFax2").ToString.Trim

                    If paramCustomer.Columns.IndexOf("BillingPostalCode") >= 0 Then _
                        .BillingPostalCode = dr.Item("BillingPostalCode").ToString.Trim

                    If paramCustomer.Columns.IndexOf("BillingContact1") >= 0 Then _
                        .BillingContact1 = dr.Item("BillingContact1").ToString.Trim

                    If paramCustomer.Columns.IndexOf("BillingContact2") >= 0 Then _
                        .BillingContact2 = dr.Item("BillingContact2").ToString.Trim

                    If paramCustomer.Columns.IndexOf("BillingEmail") >= 0 Then _
                        .BillingEmail = dr.Item("BillingEmail").ToString.Trim

                    If paramCustomer.Columns.IndexOf("BillingHomePage") >= 0 Then _
                        .BillingHomePage = dr.Item("BillingHomePage").ToString.Trim

                    ' Only "Y" or "N", in either case, is accepted; anything else leaves the
                    ' ImportCustomer default.
                    If paramCustomer.Columns.IndexOf("IsActive") >= 0 Then
                        Dim xValue = dr.Item("IsActive").ToString.Trim.ToUpper
                        If xValue = "Y" Or xValue = "N" Then
                            .IsActive = xValue
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("Notes") >= 0 Then
                        .Notes = dr.Item("Notes").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("AcCustomerNickName") >= 0 Then
                        .AcCustomerNickName = dr.Item("AcCustomerNickName").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("DateOfBirth") >= 0 Then
                        ' IsDate guards the conversion, so an unreadable date such as "31/31/2020"
                        ' leaves the default instead of throwing. Convert.ToDateTime then reads
                        ' the original cell value.
                        If IsDate(dr.Item("DateOfBirth").ToString) Then
                            .DateOfBirth = Convert.ToDateTime(dr.Item("DateOfBirth"))
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("IsMember") >= 0 Then
                        Dim xValue = dr.Item("IsMember").ToString.Trim.ToUpper
                        If xValue = "Y" Or xValue = "N" Then
                            .IsMember = xValue
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("Gender") >= 0 Then
                        Dim xValue = dr.Item("Gender").ToString.Trim.ToUpper
                        ' Gender keeps only M or F after upper-casing, so "f" becomes "F" and
                        ' "Female" is dropped.
                        If xValue = "M" Or xValue = "F" Then
                            .Gender = xValue
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("MemberNo") >= 0 Then _
                            .MemberNo = dr.Item("MemberNo").ToString.Trim

                    If paramCustomer.Columns.IndexOf("MobileNo") >= 0 Then _
                            .MobileNo = dr.Item("MobileNo").ToString.Trim

                    If paramCustomer.Columns.IndexOf("IdentityNo") >= 0 Then _
                            .IdentityNo = dr.Item("IdentityNo").ToString.Trim

                    If paramCustomer.Columns.IndexOf("MemberJoinDate") >= 0 Then
                        If IsDate(dr.Item("MemberJoinDate").ToString) Then
                            .MemberJoinDate = Convert.ToDateTime(dr.Item("MemberJoinDate"))
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("MemberExpireDate") >= 0 Then
                        If IsDate(dr.Item("MemberExpireDate").ToString) Then
                            .MemberExpireDate = Convert.ToDateTime(dr.Item("MemberExpireDate"))
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("MemberMarriageDate") >= 0 Then
                        If IsDate(dr.Item("MemberMarriageDate").ToString) Then
                            .MemberMarriageDate = Convert.ToDateTime(dr.Item("MemberMarriageDate"))
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("AcMemberEthnicID") >= 0 Then
                        If dr.Item("AcMemberEthnicID").ToString.Length > 0 Then
                            .AcMemberEthnicID = dr.Item("AcMemberEthnicID").ToString.Trim
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("AcMemberIncomeID") >= 0 Then
                        If dr.Item("AcMemberIncomeID").ToString.Length > 0 Then
                            .AcMemberIncomeID = dr.Item("AcMemberIncomeID").ToString.Trim
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("AcMemberOccupationID") >= 0 Then
                        If dr.Item("AcMemberOccupationID").ToString.Length > 0 Then
                            .AcMemberOccupationID = dr.Item("AcMemberOccupationID").ToString.Trim
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("MemberPointBalance") >= 0 Then
                        ' The sheet's value is never read here; the column being present just
                        ' resets the balance to zero. The accumulated points below follow the same
                        ' rule.
                        .MemberPointBalance = 0
                    End If


                    If paramCustomer.Columns.IndexOf("MemberPointAccumulated") >= 0 Then
                        .MemberPointAccumulated = 0
                    End If

                    ' When the column is present, only "1" to "5" is accepted: "3" is stored and
                    ' "6" leaves the ImportCustomer default. When the column is absent, the
                    ' company's PriceCode is used.
                    If paramCustomer.Columns.IndexOf("PriceCode") >= 0 Then
                        Dim xValue = dr.Item("PriceCode").ToString.Trim.ToUpper
                        If xValue = "1" Or xValue = "2" Or xValue = "3" Or xValue = "4" Or xValue = "5" Then
                            .PriceCode = xValue
                        End If
                    Else
                        .PriceCode = myCompanySetting.PriceCode
                    End If

                    If paramCustomer.Columns.IndexOf("AcSalesmanID") >= 0 Then
                        .AcSalesmanID = dr.Item("AcSalesmanID").ToString.Trim
                    End If

                    ' The currency comes from the cell when it is non-empty, otherwise from the
                    ' company setting. For example, a blank cell takes the company's AcCurrencyID.
                    If paramCustomer.Columns.IndexOf("AcCurrencyID") >= 0 AndAlso dr.Item("AcCurrencyID").ToString.Length > 0 Then
                        .AcCurrencyID = dr.Item("AcCurrencyID").ToString.Trim
                    Else
                        .AcCurrencyID = myCompanySetting.AcCurrencyID
                    End If


                    If paramCustomer.Columns.IndexOf("IsAllowPrintStatement") >= 0 Then
                        Dim xValue = dr.Item("IsAllowPrintStatement").ToString.Trim.ToUpper
                        If xValue = "Y" Or xValue = "N" Then
                            .IsAllowPrintStatement = xValue
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("IsAllowCreditSalesForPOS") >= 0 Then
                        Dim xValue = dr.Item("IsAllowCreditSalesForPOS").ToString.Trim.ToUpper
                        If xValue = "Y" Or xValue = "N" Then
                            .IsAllowCreditSalesForPOS = xValue
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("IsAllowExceedCreditTerm") >= 0 Then
                        Dim xValue = dr.Item("IsAllowExceedCreditTerm").ToString.Trim.ToUpper
                        If xValue = "Y" Or xValue = "N" Then
                            .IsAllowExceedCreditTerm = xValue
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("IsAllowExceedCreditLimit") >= 0 Then
                        Dim xValue = dr.Item("IsAllowExceedCreditLimit").ToString.Trim.ToUpper
                        If xValue = "Y" Or xValue = "N" Then
                            .IsAllowExceedCreditLimit = xValue
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("LocalCreditLimit") >= 0 Then
                        ' IsNumeric comes before Convert.ToDecimal so text like "N/A" leaves the
                        ' default instead of throwing.
                        If IsNumeric(dr.Item("LocalCreditLimit").ToString) Then
                            .LocalCreditLimit = Convert.ToDecimal(dr.Item("LocalCreditLimit"))
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("LocalBalanceAmount") >= 0 Then
                        ' A numeric cell only resets the balance to zero; the sheet's figure
                        ' itself is never stored.
                        If IsNumeric(dr.Item("LocalBalanceAmount").ToString) Then
                            .LocalBalanceAmount = 0
                        End If

                    End If

                    If paramCustomer.Columns.IndexOf("IsGSTRegister") >= 0 Then
                        Dim xValue = dr.Item("IsGSTRegister").ToString.Trim.ToUpper
                        If xValue = "Y" Or xValue = "N" Then
                            .IsGSTRegister = xValue
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("GSTRegisterNumber") >= 0 Then
                        .GSTRegisterNumber = dr.Item("GSTRegisterNumber").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("BusinessRegisterNumber") >= 0 Then
                        .BusinessRegisterNumber = dr.Item("BusinessRegisterNumber").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("AcTaxID") >= 0 Then
                        .AcTaxID = dr.Item("AcTaxID").ToString.Trim
                    End If


                    If paramCustomer.Columns.IndexOf("MemberNotes") >= 0 Then
                        .MemberNotes = dr.Item("MemberNotes").ToString.Trim
                    End If


                    'account 2023 edition
                    If paramCustomer.Columns.IndexOf("TaxSLTRegistrationNo") >= 0 Then
                        .TaxSLTRegistrationNo = dr.Item("TaxSLTRegistrationNo").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("TaxSVTRegistrationNo") >= 0 Then
                        .TaxSVTRegistrationNo = dr.Item("TaxSVTRegistrationNo").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("AcTaxIDSST") >= 0 Then
                        ' An empty cell leaves AcTaxIDSST unset. Any other value must exist in
                        ' AcTax before it is kept.
                        If dr.Item("AcTaxIDSST").ToString = String.Empty Then
                        Else
                            Dim xtbl As New DataTable
                            Dim xScript As New SymeTra("SELECT 1 AS Result FROM AcTax WHERE AcTaxID=@AcTaxIDSST#s")
                            xScript.SetParameter("AcTaxIDSST", dr.Item("AcTaxIDSST").ToString, True)
                            Dim xSQL As String = xScript.GenerateScript(False)
                            ' Runs on the shared myConnection. The adapter opens it if closed and
                            ' closes it again, so no explicit open is needed here.
                            Using daTemp = New SqlClient.SqlDataAdapter(xSQL, myConnection)
                                daTemp.Fill(xtbl)
                                Application.DoEvents()
                            End Using

                            ' An unknown code fails the mapping, so the caller saves no customer
                            ' from this row and ends the run with this message.
                            If xtbl.Rows.Count = 0 Then
                                ' Tax codes not found in the database are not imported; add them through the UI first.
                                Throw New Exception(String.Format("SST Tax ID: {0} not found.", dr.Item("AcTaxIDSST")))
                            Else
                                .AcTaxIDSST = dr.Item("AcTaxIDSST").ToString.Trim
                            End If

                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("SSTExemptionCertNumber") >= 0 Then
                        .SSTExemptionCertNumber = dr.Item("SSTExemptionCertNumber").ToString.Trim
                    End If

                    'EInvoice
                    If paramCustomer.Columns.IndexOf("EInvoiceRegName") >= 0 Then
                        .EInvoiceRegName = dr.Item("EInvoiceRegName").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("EInvoiceRegTIN") >= 0 Then
                        .EInvoiceRegTIN = dr.Item("EInvoiceRegTIN").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber") >= 0 Then
                        .EInvoiceRegNumber = dr.Item("EInvoiceRegNumber").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("EInvoiceRegType") >= 0 Then
                        Dim xValue = dr.Item("EInvoiceRegType").ToString.Trim.ToUpper
                        ' Only these four types are kept after upper-casing. For example,
                        ' "passport" is stored as "PASSPORT", while "ID" is dropped and the
                        ' default remains.
                        If xValue = "NRIC" Or xValue = "PASSPORT" Or xValue = "BRN" Or xValue = "ARMY" Then

                            .EInvoiceRegType = xValue
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber_NRIC") >= 0 Then
                        .EInvoiceRegNumber_NRIC = dr.Item("EInvoiceRegNumber_NRIC").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber_PASSPORT") >= 0 Then
                        .EInvoiceRegNumber_PASSPORT = dr.Item("EInvoiceRegNumber_PASSPORT").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber_BRN") >= 0 Then
                        .EInvoiceRegNumber_BRN = dr.Item("EInvoiceRegNumber_BRN").ToString.Trim
                    End If
                    If paramCustomer.Columns.IndexOf("EInvoiceRegNumber_ARMY") >= 0 Then
                        .EInvoiceRegNumber_ARMY = dr.Item("EInvoiceRegNumber_ARMY").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("EInvoiceRegSSTNumber") >= 0 Then
                        .EInvoiceRegSSTNumber = dr.Item("EInvoiceRegSSTNumber").ToString.Trim
                    End If

                    ' An absent column gives "NA", while a present but blank cell gives an empty
                    ' string.
                    If paramCustomer.Columns.IndexOf("EInvoiceRegEmail") >= 0 Then
                        .EInvoiceRegEmail = dr.Item("EInvoiceRegEmail").ToString.Trim
                    Else
                        .EInvoiceRegEmail = "NA"
                    End If

                    If paramCustomer.Columns.IndexOf("EInvoiceRegContactNumber") >= 0 Then
                        ' Only hyphens are stripped, so "03-1234-5678" becomes "0312345678";
                        ' spaces are kept.
                        .EInvoiceRegContactNumber = dr.Item("EInvoiceRegContactNumber").ToString.Replace("-", "").Trim
                    End If

                    If paramCustomer.Columns.IndexOf("EInvoiceAddressLine0") >= 0 Then
                        .EInvoiceAddressLine0 = dr.Item("EInvoiceAddressLine0").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("EInvoiceAddressLine1") >= 0 Then
                        .EInvoiceAddressLine1 = dr.Item("EInvoiceAddressLine1").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("EInvoiceAddressLine2") >= 0 Then
                        .EInvoiceAddressLine2 = dr.Item("EInvoiceAddressLine2").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("EInvoiceAddressPostalZone") >= 0 Then
                        .EInvoiceAddressPostalZone = dr.Item("EInvoiceAddressPostalZone").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("EInvoiceAddressCityName") >= 0 Then
                        .EInvoiceAddressCityName = dr.Item("EInvoiceAddressCityName").ToString.Trim
                    End If

                    If paramCustomer.Columns.IndexOf("AcEInvoiceAddressStateID") >= 0 Then
                        ' The state code is compared as text, not as a number. "05" and "17" pass,
                        ' while "5" fails because it sorts after "17"; a failing value leaves the
                        ' default.
                        Dim xValue = dr.Item("AcEInvoiceAddressStateID").ToString.Trim.ToUpper
                        If xValue >= "00" And xValue <= "17" Then
                            .AcEInvoiceAddressStateID = xValue
                        End If
                    End If

                    If paramCustomer.Columns.IndexOf("AcEInvoiceAddressCountryID") >= 0 Then
                        .AcEInvoiceAddressCountryID = dr.Item("AcEInvoiceAddressCountryID").ToString.Trim
                    End If

                    ' Both TIN validation flags are set to "Y" for every mapped customer, whatever
                    ' the sheet holds.
                    .EInvoiceIsEnabledTINValidation = "Y"
                    .EInvoiceIsEnabledAutoTINValidation = "Y"

                End With
                ' Assigned again on each row, so only the final row's customer reaches the caller.
                paramAcCustomer = myAcCustomer
            Next

            DoCalculate = True

        Catch ex As Exception
            ' The message is returned as text rather than propagated; DoSyncData turns it back
            ' into an exception.
            paramError = ex.Message
            DoCalculate = False
        End Try

    End Function
    ''' <summary>
    ''' Writes one customer through pfImportAcCustomerAddNewUpdateExists and returns True once
    ''' ExecuteNonQuery finishes; any exception returns False with its message in paramError. Fields
    ''' DoCalculate never sets, such as AcTermID, AcUserID, EInvoiceIsMalaysian and
    ''' EInvoiceIsNotApplicable, are sent with whatever ImportCustomer holds by default.
    ''' </summary>
    Private Function DoSaveToDatabase(ByRef paramMyAcCustomer As ImportCustomer, ByRef paramError As String) As Boolean

        DoSaveToDatabase = False

        With paramMyAcCustomer
            Try

                ' The exec statement passes values by position, so placeholder order must match
                ' the procedure's parameter order. The suffix after # marks the kind of value
                ' bound: #s for text, #d for the date fields and #n for amounts and points.
                Dim xScript As New SymeTra("exec dbo.pfImportAcCustomerAddNewUpdateExists @AcCustomerID#s,@AcCustomerName#s,@AcTermID#s,@AcAreaID#s,@AcCusGroupID#s,@AcCusUDGroupID#s," &
                                                "@BillingAddress1#s,@BillingAddress2#s,@BillingAddress3#s,@BillingAddress4#s,@BillingTel1#s,@BillingTel2#s,@BillingFax1#s,@BillingFax2#s," &
                                                "@BillingPostalCode#s,@BillingContact1#s,@BillingContact2#s,@BillingEmail#s,@BillingHomePage#s,@IsActive#s,@Notes#s,@AcCustomerNickName#s," &
                                                "@DateOfBirth#d,@IsMember#s,@Gender#s,@MemberNo#s,@MobileNo#s,@IdentityNo#s,@MemberJoinDate#d,@MemberExpireDate#d,@MemberMarriageDate#d," &
                                                "@AcMemberEthnicID#s,@AcMemberIncomeID#s,@AcMemberOccupationID#s,@MemberPointBalance#n,@MemberPointAccumulated#n,@PriceCode#s,@AcSalesmanID#s,@AcCurrencyID#s," &
                                                "@IsAllowPrintStatement#s, @IsAllowCreditSalesForPOS#s,@IsAllowExceedCreditTerm#s,@IsAllowExceedCreditLimit#s,@LocalCreditLimit#n,@LocalBalanceAmount#n," &
                                                "@IsGSTRegister#s,@GSTRegisterNumber#s,@BusinessRegisterNumber#s,@AcTaxID#s,@AcUserID#s,@MemberNotes#s, @AcCustomerIDParentID#s," &
                                                "@TaxSLTRegistrationNo#s,@TaxSVTRegistrationNo#s,@AcTaxIDSST#s,@SSTExemptionCertNumber#s" &
                                                " ,@EInvoiceRegName#s ,@EInvoiceRegTIN#s ,@EInvoiceRegNumber#s ,@EInvoiceIsMalaysian#s ,@EInvoiceRegType#s" &
                                                " ,@EInvoiceRegNumber_NRIC#s ,@EInvoiceRegNumber_PASSPORT#s ,@EInvoiceRegNumber_BRN#s ,@EInvoiceRegNumber_ARMY#s" &
                                                " ,@EInvoiceRegSSTNumber#s ,@EInvoiceRegTourismTaxRegNumber#s ,@EInvoiceRegEmail#s ,@AcEInvoiceSupplierMSICID#s ,@EInvoiceRegBusinessActivityDescription#s" &
                                                " ,@EInvoiceRegContactNumber#s ,@EInvoiceAddressLine0#s ,@EInvoiceAddressLine1#s ,@EInvoiceAddressLine2#s ,@EInvoiceAddressPostalZone#s" &
                                                " ,@EInvoiceAddressCityName#s ,@AcEInvoiceAddressStateID#s ,@AcEInvoiceAddressCountryID#s" &
                                                " ,@EInvoiceIsEnabledTINValidation#s ,@EInvoiceIsEnabledAutoTINValidation#s ,@EInvoiceIsNotApplicable#s")

                ' Text values are bound with True as the third argument, while the date and number
                ' values below use the two-argument form.
                xScript.SetParameter("AcCustomerID", .AcCustomerID, True)
                xScript.SetParameter("AcCustomerName", .AcCustomerName, True)

                xScript.SetParameter("AcTermID", .AcTermID, True)
                xScript.SetParameter("AcAreaID", .AcAreaID, True)
                xScript.SetParameter("AcCusGroupID", .AcCusGroupID, True)
                xScript.SetParameter("AcCusUDGroupID", .AcCusUDGroupID, True)
                xScript.SetParameter("BillingAddress1", .BillingAddress1, True)

                xScript.SetParameter("BillingAddress2", .BillingAddress2, True)
                xScript.SetParameter("BillingAddress3", .BillingAddress3, True)
                xScript.SetParameter("BillingAddress4", .BillingAddress4, True)
                xScript.SetParameter("BillingTel1", .BillingTel1, True)
                xScript.SetParameter("BillingTel2", .BillingTel2, True)
                xScript.SetParameter("BillingFax1", .BillingFax1, True)
                xScript.SetParameter("BillingFax2", .BillingFax2, True)
                xScript.SetParameter("BillingPostalCode", .BillingPostalCode, True)
                xScript.SetParameter("BillingContact1", .BillingContact1, True)
                xScript.SetParameter("BillingContact2", .BillingContact2, True)
                xScript.SetParameter("BillingEmail", .BillingEmail, True)
                xScript.SetParameter("BillingHomePage", .BillingHomePage, True)

                xScript.SetParameter("IsActive", .IsActive, True)

                xScript.SetParameter("Notes", .Notes, True)

                xScript.SetParameter("AcCustomerNickName", .AcCustomerNickName, True)
                xScript.SetParameter("DateOfBirth", .DateOfBirth)
                xScript.SetParameter("IsMember", .IsMember, True)
                xScript.SetParameter("Gender", .Gender, True)
                xScript.SetParameter("MemberNo", .MemberNo, True)
                xScript.SetParameter("MobileNo", .MobileNo, True)
                xScript.SetParameter("IdentityNo", .IdentityNo, True)

                xScript.SetParameter("MemberJoinDate", .MemberJoinDate)
                xScript.SetParameter("MemberExpireDate", .MemberExpireDate)
                xScript.SetParameter("MemberMarriageDate", .MemberMarriageDate)
                xScript.SetParameter("AcMemberEthnicID", .AcMemberEthnicID, True)
                xScript.SetParameter("AcMemberIncomeID", .AcMemberIncomeID, True)
                xScript.SetParameter("AcMemberOccupationID", .AcMemberOccupationID, True)

                xScript.SetParameter("MemberPointBalance", .MemberPointBalance)
                xScript.SetParameter("MemberPointAccumulated", .MemberPointAccumulated)

                xScript.SetParameter("PriceCode", .PriceCode, True)
                xScript.SetParameter("AcSalesmanID", .AcSalesmanID, True)
                xScript.SetParameter("AcCurrencyID", .AcCurrencyID, True)
                xScript.SetParameter("IsAllowPrintStatement", .IsAllowPrintStatement, True)
                xScript.SetParameter("IsAllowCreditSalesForPOS", .IsAllowCreditSalesForPOS, True)
                xScript.SetParameter("IsAllowExceedCreditTerm", .IsAllowExceedCreditTerm, True)
                xScript.SetParameter("IsAllowExceedCreditLimit", .IsAllowExceedCreditLimit, True)

                xScript.SetParameter("LocalCreditLimit", .LocalCreditLimit)
                xScript.SetParameter("LocalBalanceAmount", .LocalBalanceAmount)

                xScript.SetParameter("IsGSTRegister", .IsGSTRegister, True)
                xScript.SetParameter("GSTRegisterNumber", .GSTRegisterNumber, True)
                xScript.SetParameter("BusinessRegisterNumber", .BusinessRegisterNumber, True)

                xScript.SetParameter("AcTaxID", .AcTaxID, True)
                xScript.SetParameter("AcUserID", .AcUserID, True)

                xScript.SetParameter("MemberNotes", .MemberNotes, True)
                xScript.SetParameter("AcCustomerIDParentID", .AcCustomerIDParentID, True)

                'account 2023 edition
                xScript.SetParameter("TaxSLTRegistrationNo", .TaxSLTRegistrationNo, True)
                xScript.SetParameter("TaxSVTRegistrationNo", .TaxSVTRegistrationNo, True)
                xScript.SetParameter("AcTaxIDSST", .AcTaxIDSST, True)
                xScript.SetParameter("SSTExemptionCertNumber", .SSTExemptionCertNumber, True)

                'EInvoice
                xScript.SetParameter("EInvoiceRegName", .EInvoiceRegName, True)
                xScript.SetParameter("EInvoiceRegTIN", .EInvoiceRegTIN, True)
                xScript.SetParameter("EInvoiceRegNumber", .EInvoiceRegNumber, True)
                xScript.SetParameter("EInvoiceIsMalaysian", .EInvoiceIsMalaysian, True)
                xScript.SetParameter("EInvoiceRegType", .EInvoiceRegType, True)

                xScript.SetParameter("EInvoiceRegNumber_NRIC", .EInvoiceRegNumber_NRIC, True)
                xScript.SetParameter("EInvoiceRegNumber_PASSPORT", .EInvoiceRegNumber_PASSPORT, True)
                xScript.SetParameter("EInvoiceRegNumber_BRN", .EInvoiceRegNumber_BRN, True)
                xScript.SetParameter("EInvoiceRegNumber_ARMY", .EInvoiceRegNumber_ARMY, True)

                xScript.SetParameter("EInvoiceRegSSTNumber", .EInvoiceRegSSTNumber, True)
                xScript.SetParameter("EInvoiceRegTourismTaxRegNumber", .EInvoiceRegTourismTaxRegNumber, True)
                xScript.SetParameter("EInvoiceRegEmail", .EInvoiceRegEmail, True)

                xScript.SetParameter("AcEInvoiceSupplierMSICID", .AcEInvoiceSupplierMSICID, True)
                xScript.SetParameter("EInvoiceRegBusinessActivityDescription", .EInvoiceRegBusinessActivityDescription, True)

                xScript.SetParameter("EInvoiceRegContactNumber", .EInvoiceRegContactNumber, True)
                xScript.SetParameter("EInvoiceAddressLine0", .EInvoiceAddressLine0, True)
                xScript.SetParameter("EInvoiceAddressLine1", .EInvoiceAddressLine1, True)
                xScript.SetParameter("EInvoiceAddressLine2", .EInvoiceAddressLine2, True)
                xScript.SetParameter("EInvoiceAddressPostalZone", .EInvoiceAddressPostalZone, True)
                xScript.SetParameter("EInvoiceAddressCityName", .EInvoiceAddressCityName, True)
                xScript.SetParameter("AcEInvoiceAddressStateID", .AcEInvoiceAddressStateID, True)
                xScript.SetParameter("AcEInvoiceAddressCountryID", .AcEInvoiceAddressCountryID, True)
                xScript.SetParameter("EInvoiceIsEnabledTINValidation", .EInvoiceIsEnabledTINValidation, True)
                xScript.SetParameter("EInvoiceIsEnabledAutoTINValidation", .EInvoiceIsEnabledAutoTINValidation, True)
                xScript.SetParameter("EInvoiceIsNotApplicable", .EInvoiceIsNotApplicable, True)


                ' Each save opens its own connection, separate from myConnection, and Using
                ' disposes of it even when ExecuteNonQuery throws.
                Using SQLconn = New SqlClient.SqlConnection(Me.myDBConnection.DBConnectionString)
                    SQLconn.Open()
                    ' The 600-second timeout lets the procedure run for up to ten minutes before
                    ' the command fails.
                    Dim cmd = New SqlClient.SqlCommand(xScript.GenerateScript(False), SQLconn) With {.CommandType = System.Data.CommandType.Text, .CommandTimeout = 600}
                    cmd.ExecuteNonQuery()
                    SQLconn.Close()
                End Using

                DoSaveToDatabase = True

            Catch ex As Exception
                paramError = ex.Message
                DoSaveToDatabase = False
            End Try

        End With

    End Function

    ''' <summary>
    ''' Adds thirteen required headers, fewer than the seventeen columns trimmed and selected in
    ''' DoSyncData. EInvoiceRegEmail and the EInvoiceAddressLine1, EInvoiceAddressLine2 and
    ''' EInvoiceAddressPostalZone columns are not demanded by this check. Names are appended to
    ''' FExpectedColumnList without clearing it first.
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
    ''' Returns True only when every expected header is found, and adds each missing one to
    ''' paramColumnsNotFound, which the caller must pass in already created. Any exception, such as
    ''' a null dataset or one without tables, returns False with the list as filled so far.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        IsValidExcelColumns = False
        Try
            Dim xCount As Integer = 0

            For Each it In FExpectedColumnList
                ' Relies on the headers cleaned in DoSyncData, so a trailing space or non-breaking
                ' space has already been removed before this lookup.
                If dsExcelImported.Tables(0).Columns.IndexOf(it) < 0 Then
                    xCount = xCount + 1
                    paramColumnsNotFound.Add(it)
                End If
            Next

            ' xCount rises with each name added to the list. A sheet missing AcCurrencyID and
            ' EInvoiceRegTIN gives xCount 2 and both names in the list, so False is returned.
            If xCount = 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
