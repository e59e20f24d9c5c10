Imports System.Data.SqlClient
Imports System.IO
Imports System.Text

''' <summary>
''' Import task that reads every file matching FileFormatFileName in ImportPath. It adds suppliers
''' not yet in the database through pfImportAcSupplierAddNewUpdateExists, then moves each file to
''' the Processed or Error folder under the import folder. The supplier twin of
''' SmartIntegrationTaskRun_DALLETOR_IMPORT_CUSTOMER, filling an ImportSupplier.
''' </summary>
Public Class SmartIntegrationTaskRun_DALLETOR_IMPORT_SUPPLIER
    Inherits SmartIntegrationTaskBase

#Region "Constructor"

    ''' <summary>
    ''' Column names every import file must contain. DoInit_ExpectedColumnList refills it at the
    ''' start of each run, and IsValidExcelColumns reads it to accept or reject each file.
    ''' </summary>
    Private FExpectedColumnList As New List(Of String)

    Public Sub New()
        MyBase.New()

        ' The constructor only sets this task kind. The column list, company settings and folders
        ' are all built per run inside DoSyncData.
        AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_SUPPLIER
    End Sub

    Public Overloads Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' The order of steps matters here: the base run logic first, then the expected columns, then
    ''' the company settings, and only then the file loop that depends on both.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Must run before the first IsValidExcelColumns call. Clear comes first so a second run on
        ' the same instance does not add every name twice.
        DoInit_ExpectedColumnList()

        ' Supplies the fallback AcCurrencyID used in DoCalculate.
        Dim mySmartCompanySystemSetting = New SmartCompanySystemSetting(AcCompanyID, New SqlConnection(myDBConnection.DBConnectionString))
        ' This Try spans the whole run. Any exception not caught by one of the two move blocks
        ' ends processing of the current file and of all later files at once.
        Try
            ' Set True when a file is rejected for its columns or cannot be moved to Processed.
            ' Either case turns the final status into Failed, even if every other file went
            ' through.
            Dim isMoveFailed As Boolean = False
            'Variable Progress Bar
            Dim number As Integer = 0
            Dim counter As Integer = 0

            ' Both target folders sit inside the import folder itself. For example,
            ' ImportPath\Error and ImportPath\Processed, created on first need.
            Dim SourcePath As String = ImportPath
            Dim errorDir As String = Path.Combine(SourcePath, "Error")
            Dim processedDir As String = Path.Combine(SourcePath, "Processed")

            ' TopDirectoryOnly keeps the Error and Processed subfolders out of the scan.
            Dim myFiles As String() = Directory.GetFiles(SourcePath, FileFormatFileName, SearchOption.TopDirectoryOnly)
            ' Files are handled in sorted path order, not in the order the file system returns
            ' them. Suppliers from an earlier-sorted file are therefore saved first.
            Array.Sort(Of String)(myFiles)

            ' The bar's maximum is the file count and it advances once per file before that file
            ' is read. With 4 files the bar shows 1 of 4 while the first file is still being
            ' parsed.
            counter = myFiles.Length
            pbarMaster.Properties.Maximum = counter
            pbarMaster.Position = 0

            For Each FoundFile As String In myFiles
                ' Reset for each file, but the block after the loop sets the final status from
                ' isMoveFailed, so this value only matters while the loop is running.
                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
                number += 1
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", FoundFile, number.ToString("n0"), counter.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                ' Lets the form repaint the label and progress bar between files. Without it, the
                ' window would not update until the whole import ends.
                Application.DoEvents()

                ' Collects the log text for this one file only. A new builder is made for each
                ' file, so messages from earlier files are not logged again.
                Dim Steps As New StringBuilder
                Dim myExcel As New SmartExcelLib
                myExcel.DoImportFile(FoundFile, True)

                ' Only Tables(0) of this dataset is used from here on. The column check, the
                ' supplier ID list and the row filter all read that first table.
                Dim myImportedDataset As DataSet = myExcel.DatasetForProcessing

                ' Every expected column must exist. A single missing one rejects the whole file.
                Dim ColumnsNotFound As New List(Of String)
                ' ColumnsNotFound starts empty for each file, so the list written below names only
                ' the columns this file lacks.
                If IsValidExcelColumns(myImportedDataset, ColumnsNotFound) = False Then
                    Steps.AppendLine()
                    Steps.AppendLine($"Invalid File Format: {FoundFile}{vbCrLf}Columns must exists for:")

                    ' The same message goes to two places: Steps feeds the on-screen log, and
                    ' SyncErrorLog holds the text kept as the run's error report.
                    Me.SyncErrorLog.AppendLine()
                    Me.SyncErrorLog.AppendLine($"Invalid File Format: {FoundFile}{vbCrLf}Columns must exists for:")
                    For Each columnMissing In ColumnsNotFound
                        Steps.AppendLine($"{columnMissing}")
                        Me.SyncErrorLog.AppendLine($"{columnMissing}")
                    Next
                    DoAddLog(Steps.ToString)

                    ' The move is done as a copy with overwrite followed by a delete. A file with
                    ' the same name already in Error is replaced by the new one.
                    If Not Directory.Exists(errorDir) Then Directory.CreateDirectory(errorDir)
                    Try
                        File.Copy(FoundFile, Path.Combine(errorDir, Path.GetFileName(FoundFile)), True)
                        File.Delete(FoundFile)
                    Catch ex As Exception
                        ' A failed move is only logged. If the copy succeeded but the delete
                        ' failed, the file stays in ImportPath and is read again on the next run.
                        Me.SyncErrorLog.AppendLine($"Failed to move file to {errorDir}. {ex.Message}")
                    End Try
                    ' Set even when the move to Error succeeded, so a single badly formatted file
                    ' makes the whole run end as Failed.
                    isMoveFailed = True
                    Continue For
                End If

                ' Builds the unique supplier IDs in first-seen order, using the untrimmed cell
                ' text. For example, rows S1, S2, S1 give the list [S1, S2]. An empty cell becomes
                ' an empty string.
                Dim mySupplierIDList = myImportedDataset.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row("AcSupplierID").ToString).Distinct().ToList()

                Dim counterSup As Integer = 0
                ' Each distinct ID is handled once, however many rows share it. counterSup drives
                ' only the progress text.
                For Each item In mySupplierIDList
                    counterSup += 1
                    lblProgress.Text = $"Processing document: {item} [{counterSup.ToString("n0")}/{mySupplierIDList.Count.ToString("n0")} documents]"
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    ' Suppliers already in the database are skipped.
                    If SmartIntegrationLib.IsSupplierExists(item, Me.myDBConnection) Then Continue For

                    ' mySelector builds the row filter text with item bound to the AcSupplierID
                    ' placeholder. ToTable then copies only the matching rows, so DoCalculate
                    ' never sees other suppliers.
                    Dim myDataViewSup = New DataView(myImportedDataset.Tables(0))
                    Dim mySelector As New SymeTra("[AcSupplierID] = @AcSupplierID#s")
                    mySelector.SetParameter("AcSupplierID", item, True)
                    myDataViewSup.RowFilter = mySelector.GenerateScript(False)

                    ' The supplier built from the last row of this ID is saved.
                    Dim myAcSupplier As New ImportSupplier
                    Dim Error1 As String = String.Empty
                    ' The thrown exception is not caught inside the loop. It reaches the outer
                    ' Catch, which stops the run and leaves this file in ImportPath unmoved, while
                    ' suppliers already saved from it stay saved.
                    If DoCalculate(myDataViewSup.ToTable, myAcSupplier, mySmartCompanySystemSetting, Error1) = False Then
                        Throw New Exception(Error1)
                    End If

                    lblProgress.Text = $"Saving supplier: {item}..."
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    Dim Error2 As String = String.Empty
                    ' Reached only for IDs not found by the exists check. On a rerun of the same
                    ' file, suppliers saved before a failure are skipped rather than sent again.
                    If DoSaveToDatabase(myAcSupplier, Error2) = False Then
                        Throw New Exception(Error2)
                    End If
                Next

                ' A file reaches this point only after every one of its new suppliers has been
                ' mapped and saved without error. Any failure would already have jumped to the
                ' outer Catch.
                If Not Directory.Exists(processedDir) Then Directory.CreateDirectory(processedDir)
                Try
                    File.Copy(FoundFile, Path.Combine(processedDir, Path.GetFileName(FoundFile)), True)
                    File.Delete(FoundFile)
                Catch ex As Exception
                    DoAddLog(ex.Message)
                    Me.SyncErrorLog.AppendLine($"Failed to move file to {processedDir}. {ex.Message}")
                    ' Marks the run Failed right away. isMoveFailed keeps that result when the
                    ' final status is chosen after the loop.
                    Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                    isMoveFailed = True
                    Application.DoEvents()
                End Try
            Next

            ' isMoveFailed alone picks the final status. A run with zero matching files leaves it
            ' False and ends as Success.
            If isMoveFailed = False Then
                lblProgress.Text = "Process completed."
                Application.DoEvents()
                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
            Else
                lblProgress.Text = "Process completed with errors."
                Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
                Application.DoEvents()
            End If

        Catch ex As Exception
            ' Catches errors from the mapping and saving steps, from listing a missing ImportPath,
            ' or from reading a file. Files after the current one stay untouched in ImportPath for
            ' the next run.
            lblProgress.Text = "Process completed with errors."
            Me.SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Maps the rows of paramSupplier into an ImportSupplier. An absent column, or a value that fails
    ''' its check, leaves the property at its ImportSupplier default unless a fallback is given.
    ''' Returns False with the message in paramError if any step throws.
    ''' </summary>
    Private Function DoCalculate(ByVal paramSupplier As DataTable, ByRef paramAcSupplier As ImportSupplier, ByVal paramCompanySetting As SmartCompanySystemSetting, ByRef paramError As String) As Boolean
        ' The function returns True whenever the loop completes, including when paramSupplier has
        ' no rows. In that case paramAcSupplier keeps the object the caller passed in.
        Dim myResult As Boolean = False
        Try
            ' Each row builds a fresh ImportSupplier, so no values carry over between rows. Only
            ' the object from the final row reaches the caller.
            For Each row As DataRow In paramSupplier.Rows
                Dim myAcSupplier As New ImportSupplier
                With myAcSupplier
                    ' These two columns are read without an IndexOf check because
                    ' IsValidExcelColumns has already required them. Trimming turns " S001 " into
                    ' "S001" in the saved record.
                    .AcSupplierID = row("AcSupplierID").ToString.Trim
                    .AcSupplierName = row("AcSupplierName").ToString.Trim

                    ' Columns on the expected list always pass this IndexOf check. The check only
                    ' matters for columns outside that list, such as AcCurrencyID, AcSupUDGroupID,
                    ' Notes, the GST fields and AcEInvoiceSupplierMSICID.
                    If paramSupplier.Columns.IndexOf("AcSupplierNickName") >= 0 Then .AcSupplierNickName = row("AcSupplierNickName").ToString.Trim
                    ' Unlike AcSupplierNickName just above, a blank cell here is ignored, so
                    ' AcTermID keeps its ImportSupplier default instead of becoming an empty
                    ' string.
                    If paramSupplier.Columns.IndexOf("AcTermID") >= 0 AndAlso row("AcTermID").ToString.Trim.Length > 0 Then .AcTermID = row("AcTermID").ToString.Trim
                    ' An empty cell and a missing column both fall back to the company currency.
                    If paramSupplier.Columns.IndexOf("AcCurrencyID") >= 0 AndAlso row("AcCurrencyID").ToString.Length > 0 Then
                        ' The length test runs on the untrimmed text. A cell holding only spaces
                        ' therefore takes this branch and stores an empty string after Trim.
                        .AcCurrencyID = row("AcCurrencyID").ToString.Trim()
                    Else
                        ' Uses the company currency taken from the settings object built once per
                        ' run, so every supplier in the run gets the same fallback.
                        .AcCurrencyID = paramCompanySetting.AcCurrencyID
                    End If
                    If paramSupplier.Columns.IndexOf("AcSupGroupID") >= 0 AndAlso row("AcSupGroupID").ToString.Trim.Length > 0 Then .AcSupGroupID = row("AcSupGroupID").ToString.Trim
                    If paramSupplier.Columns.IndexOf("AcSupUDGroupID") >= 0 AndAlso row("AcSupUDGroupID").ToString.Trim.Length > 0 Then .AcSupUDGroupID = row("AcSupUDGroupID").ToString.Trim
                    ' Address and contact columns are copied even when blank. An empty cell stores
                    ' an empty string over the default.
                    If paramSupplier.Columns.IndexOf("BillingAddress1") >= 0 Then .BillingAddress1 = row("BillingAddress1").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BillingAddress2") >= 0 Then .BillingAddress2 = row("BillingAddress2").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BillingAddress3") >= 0 Then .BillingAddress3 = row("BillingAddress3").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BillingAddress4") >= 0 Then .BillingAddress4 = row("BillingAddress4").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BillingTel1") >= 0 Then .BillingTel1 = row("BillingTel1").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BillingTel2") >= 0 Then .BillingTel2 = row("BillingTel2").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BillingFax1") >= 0 Then .BillingFax1 = row("BillingFax1").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BillingFax2") >= 0 Then .BillingFax2 = row("BillingFax2").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BillingPostalCode") >= 0 Then .BillingPostalCode = row("BillingPostalCode").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BillingContact1") >= 0 Then .BillingContact1 = row("BillingContact1").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BillingContact2") >= 0 Then .BillingContact2 = row("BillingContact2").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BillingEmail") >= 0 Then .BillingEmail = row("BillingEmail").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BillingHomePage") >= 0 Then .BillingHomePage = row("BillingHomePage").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BillingBankAccountInfo") >= 0 Then .BillingBankAccountInfo = row("BillingBankAccountInfo").ToString.Trim
                    ' Y/N flags are compared after Trim and ToUpper, so " y " is stored as "Y".
                    ' Any other text, such as "Yes", leaves the property at its default.
                    If paramSupplier.Columns.IndexOf("IsActive") >= 0 Then
                        Dim myIsActive As String = row("IsActive").ToString.Trim.ToUpper
                        If myIsActive = "Y" Or myIsActive = "N" Then .IsActive = myIsActive
                    End If
                    If paramSupplier.Columns.IndexOf("Notes") >= 0 Then .Notes = row("Notes").ToString.Trim
                    If paramSupplier.Columns.IndexOf("IsGSTRegister") >= 0 Then
                        Dim myIsGSTRegister As String = row("IsGSTRegister").ToString.Trim.ToUpper
                        If myIsGSTRegister = "Y" Or myIsGSTRegister = "N" Then .IsGSTRegister = myIsGSTRegister
                    End If
                    If paramSupplier.Columns.IndexOf("GSTRegisterNumber") >= 0 Then .GSTRegisterNumber = row("GSTRegisterNumber").ToString.Trim
                    If paramSupplier.Columns.IndexOf("BusinessRegisterNumber") >= 0 Then .BusinessRegisterNumber = row("BusinessRegisterNumber").ToString.Trim
                    If paramSupplier.Columns.IndexOf("IsGSTSelfBilled") >= 0 Then
                        Dim myIsGSTSelfBilled As String = row("IsGSTSelfBilled").ToString.Trim.ToUpper
                        If myIsGSTSelfBilled = "Y" Or myIsGSTSelfBilled = "N" Then .IsGSTSelfBilled = myIsGSTSelfBilled
                    End If
                    If paramSupplier.Columns.IndexOf("AcTaxID") >= 0 Then .AcTaxID = row("AcTaxID").ToString.Trim
                    If paramSupplier.Columns.IndexOf("PurchasePriceIsGSTInclusive") >= 0 Then
                        Dim myPurchasePriceIsGSTInclusive As String = row("PurchasePriceIsGSTInclusive").ToString.Trim.ToUpper
                        If myPurchasePriceIsGSTInclusive = "Y" Or myPurchasePriceIsGSTInclusive = "N" Then .PurchasePriceIsGSTInclusive = myPurchasePriceIsGSTInclusive
                    End If
                    If paramSupplier.Columns.IndexOf("TaxSLTRegistrationNo") >= 0 Then .TaxSLTRegistrationNo = row("TaxSLTRegistrationNo").ToString.Trim
                    If paramSupplier.Columns.IndexOf("TaxSVTRegistrationNo") >= 0 Then .TaxSVTRegistrationNo = row("TaxSVTRegistrationNo").ToString.Trim
                    If paramSupplier.Columns.IndexOf("SSTExemptionCertNumber") >= 0 Then .SSTExemptionCertNumber = row("SSTExemptionCertNumber").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceRegName") >= 0 Then .EInvoiceRegName = row("EInvoiceRegName").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceRegTIN") >= 0 Then .EInvoiceRegTIN = row("EInvoiceRegTIN").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceRegNumber") >= 0 Then .EInvoiceRegNumber = row("EInvoiceRegNumber").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceIsMalaysian") >= 0 Then
                        Dim myEInvoiceIsMalaysian As String = row("EInvoiceIsMalaysian").ToString.Trim.ToUpper
                        If myEInvoiceIsMalaysian = "Y" Or myEInvoiceIsMalaysian = "N" Then .EInvoiceIsMalaysian = myEInvoiceIsMalaysian
                    End If
                    If paramSupplier.Columns.IndexOf("EInvoiceRegType") >= 0 Then
                        Dim myEInvoiceRegType As String = row("EInvoiceRegType").ToString.Trim.ToUpper
                        ' Only these four registration types are kept, compared in upper case. For
                        ' example, "passport" is stored as "PASSPORT", while an unknown type
                        ' leaves the default in place.
                        If myEInvoiceRegType = "NRIC" Or myEInvoiceRegType = "PASSPORT" Or myEInvoiceRegType = "BRN" Or myEInvoiceRegType = "ARMY" Then .EInvoiceRegType = myEInvoiceRegType
                    End If
                    If paramSupplier.Columns.IndexOf("EInvoiceRegNumber_NRIC") >= 0 Then .EInvoiceRegNumber_NRIC = row("EInvoiceRegNumber_NRIC").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceRegNumber_PASSPORT") >= 0 Then .EInvoiceRegNumber_PASSPORT = row("EInvoiceRegNumber_PASSPORT").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceRegNumber_BRN") >= 0 Then .EInvoiceRegNumber_BRN = row("EInvoiceRegNumber_BRN").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceRegNumber_ARMY") >= 0 Then .EInvoiceRegNumber_ARMY = row("EInvoiceRegNumber_ARMY").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceRegSSTNumber") >= 0 Then .EInvoiceRegSSTNumber = row("EInvoiceRegSSTNumber").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceRegTourismTaxRegNumber") >= 0 Then .EInvoiceRegTourismTaxRegNumber = row("EInvoiceRegTourismTaxRegNumber").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceRegEmail") >= 0 Then .EInvoiceRegEmail = row("EInvoiceRegEmail").ToString.Trim
                    If paramSupplier.Columns.IndexOf("AcEInvoiceSupplierMSICID") >= 0 Then .AcEInvoiceSupplierMSICID = row("AcEInvoiceSupplierMSICID").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceRegBusinessActivityDescription") >= 0 Then .EInvoiceRegBusinessActivityDescription = row("EInvoiceRegBusinessActivityDescription").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceRegContactNumber") >= 0 Then .EInvoiceRegContactNumber = row("EInvoiceRegContactNumber").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceAddressLine0") >= 0 Then .EInvoiceAddressLine0 = row("EInvoiceAddressLine0").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceAddressLine1") >= 0 Then .EInvoiceAddressLine1 = row("EInvoiceAddressLine1").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceAddressLine2") >= 0 Then .EInvoiceAddressLine2 = row("EInvoiceAddressLine2").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceAddressPostalZone") >= 0 Then .EInvoiceAddressPostalZone = row("EInvoiceAddressPostalZone").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceAddressCityName") >= 0 Then .EInvoiceAddressCityName = row("EInvoiceAddressCityName").ToString.Trim
                    ' ToUpper does not change digits, so only the text range check below decides.
                    ' "05" is kept, while "18" leaves the default in place.
                    If paramSupplier.Columns.IndexOf("AcEInvoiceAddressStateID") >= 0 Then
                        Dim myAcEInvoiceAddressStateID As String = row("AcEInvoiceAddressStateID").ToString.Trim.ToUpper
                        ' Compared as text: "00" through "17" pass, as in the customer import.
                        If myAcEInvoiceAddressStateID >= "00" And myAcEInvoiceAddressStateID <= "17" Then .AcEInvoiceAddressStateID = myAcEInvoiceAddressStateID
                    End If
                    If paramSupplier.Columns.IndexOf("AcEInvoiceAddressCountryID") >= 0 Then .AcEInvoiceAddressCountryID = row("AcEInvoiceAddressCountryID").ToString.Trim
                    If paramSupplier.Columns.IndexOf("EInvoiceIsEnabledTINValidation") >= 0 Then
                        Dim myEInvoiceIsEnabledTINValidation As String = row("EInvoiceIsEnabledTINValidation").ToString.Trim.ToUpper
                        If myEInvoiceIsEnabledTINValidation = "Y" Or myEInvoiceIsEnabledTINValidation = "N" Then .EInvoiceIsEnabledTINValidation = myEInvoiceIsEnabledTINValidation
                    End If
                    If paramSupplier.Columns.IndexOf("EInvoiceIsEnabledAutoTINValidation") >= 0 Then
                        Dim myEInvoiceIsEnabledAutoTINValidation As String = row("EInvoiceIsEnabledAutoTINValidation").ToString.Trim.ToUpper
                        If myEInvoiceIsEnabledAutoTINValidation = "Y" Or myEInvoiceIsEnabledAutoTINValidation = "N" Then .EInvoiceIsEnabledAutoTINValidation = myEInvoiceIsEnabledAutoTINValidation
                    End If
                    If paramSupplier.Columns.IndexOf("EInvoiceIsSelfBilledSupplier") >= 0 Then
                        Dim myEInvoiceIsSelfBilledSupplier As String = row("EInvoiceIsSelfBilledSupplier").ToString.Trim.ToUpper
                        If myEInvoiceIsSelfBilledSupplier = "Y" Or myEInvoiceIsSelfBilledSupplier = "N" Then .EInvoiceIsSelfBilledSupplier = myEInvoiceIsSelfBilledSupplier
                    End If
                End With
                ' Assigned on every pass, which overwrites the caller's object. Values from an
                ' earlier row survive only if the last row holds the same ones.
                paramAcSupplier = myAcSupplier
            Next
            myResult = True
        Catch ex As Exception
            ' The first exception stops the mapping. The caller then throws this message, which
            ' ends the whole run.
            paramError = ex.Message
            myResult = False
        End Try
        Return myResult
    End Function

    ''' <summary>
    ''' Sends every property to the stored procedure in one call. Returns False with the message in
    ''' paramError on failure, and the caller turns that into an exception.
    ''' </summary>
    Private Function DoSaveToDatabase(ByVal paramMyAcSupplier As ImportSupplier, ByRef paramError As String) As Boolean
        ' Stays False unless ExecuteNonQuery returns without throwing, so a connection failure and
        ' a procedure error are reported the same way.
        Dim myResult As Boolean = False
        Try
            ' Each save opens its own connection, and Using closes it even when the call throws.
            ' No transaction spans several suppliers, so each save stands alone.
            Using SQLConn As New SqlConnection(myDBConnection.DBConnectionString)
                SQLConn.Open()
                ' The procedure receives every ImportSupplier property by name, so parameter names
                ' here must match its parameter list.
                Dim SQLCmd As New SqlCommand("dbo.pfImportAcSupplierAddNewUpdateExists", SQLConn)
                SQLCmd.CommandType = CommandType.StoredProcedure
                ' Allows up to 600 seconds per supplier before the command times out and the save
                ' fails.
                SQLCmd.CommandTimeout = 600
                SQLCmd.Parameters.AddWithValue("AcSupplierID", paramMyAcSupplier.AcSupplierID)
                SQLCmd.Parameters.AddWithValue("AcSupplierName", paramMyAcSupplier.AcSupplierName)
                SQLCmd.Parameters.AddWithValue("AcSupplierNickName", paramMyAcSupplier.AcSupplierNickName)
                SQLCmd.Parameters.AddWithValue("AcTermID", paramMyAcSupplier.AcTermID)
                SQLCmd.Parameters.AddWithValue("AcCurrencyID", paramMyAcSupplier.AcCurrencyID)
                SQLCmd.Parameters.AddWithValue("AcSupGroupID", paramMyAcSupplier.AcSupGroupID)
                SQLCmd.Parameters.AddWithValue("AcSupUDGroupID", paramMyAcSupplier.AcSupUDGroupID)
                SQLCmd.Parameters.AddWithValue("BillingAddress1", paramMyAcSupplier.BillingAddress1)
                SQLCmd.Parameters.AddWithValue("BillingAddress2", paramMyAcSupplier.BillingAddress2)
                SQLCmd.Parameters.AddWithValue("BillingAddress3", paramMyAcSupplier.BillingAddress3)
                SQLCmd.Parameters.AddWithValue("BillingAddress4", paramMyAcSupplier.BillingAddress4)
                SQLCmd.Parameters.AddWithValue("BillingTel1", paramMyAcSupplier.BillingTel1)
                SQLCmd.Parameters.AddWithValue("BillingTel2", paramMyAcSupplier.BillingTel2)
                SQLCmd.Parameters.AddWithValue("BillingFax1", paramMyAcSupplier.BillingFax1)
                SQLCmd.Parameters.AddWithValue("BillingFax2", paramMyAcSupplier.BillingFax2)
                SQLCmd.Parameters.AddWithValue("BillingPostalCode", paramMyAcSupplier.BillingPostalCode)
                SQLCmd.Parameters.AddWithValue("BillingContact1", paramMyAcSupplier.BillingContact1)
                SQLCmd.Parameters.AddWithValue("BillingContact2", paramMyAcSupplier.BillingContact2)
                SQLCmd.Parameters.AddWithValue("BillingEmail", paramMyAcSupplier.BillingEmail)
                SQLCmd.Parameters.AddWithValue("BillingHomePage", paramMyAcSupplier.BillingHomePage)
                SQLCmd.Parameters.AddWithValue("BillingBankAccountInfo", paramMyAcSupplier.BillingBankAccountInfo)
                SQLCmd.Parameters.AddWithValue("IsActive", paramMyAcSupplier.IsActive)
                SQLCmd.Parameters.AddWithValue("Notes", paramMyAcSupplier.Notes)
                SQLCmd.Parameters.AddWithValue("IsGSTRegister", paramMyAcSupplier.IsGSTRegister)
                SQLCmd.Parameters.AddWithValue("GSTRegisterNumber", paramMyAcSupplier.GSTRegisterNumber)
                SQLCmd.Parameters.AddWithValue("BusinessRegisterNumber", paramMyAcSupplier.BusinessRegisterNumber)
                SQLCmd.Parameters.AddWithValue("IsGSTSelfBilled", paramMyAcSupplier.IsGSTSelfBilled)
                ' GSTSelfBilledApprovalNumber, AcUserID, AcTaxIDSST and FastOrderDataSource are
                ' never set by DoCalculate, so whatever ImportSupplier holds by default is sent
                ' for them.
                SQLCmd.Parameters.AddWithValue("GSTSelfBilledApprovalNumber", paramMyAcSupplier.GSTSelfBilledApprovalNumber)
                SQLCmd.Parameters.AddWithValue("AcTaxID", paramMyAcSupplier.AcTaxID)
                SQLCmd.Parameters.AddWithValue("PurchasePriceIsGSTInclusive", paramMyAcSupplier.PurchasePriceIsGSTInclusive)
                SQLCmd.Parameters.AddWithValue("AcUserID", paramMyAcSupplier.AcUserID)
                SQLCmd.Parameters.AddWithValue("TaxSLTRegistrationNo", paramMyAcSupplier.TaxSLTRegistrationNo)
                SQLCmd.Parameters.AddWithValue("TaxSVTRegistrationNo", paramMyAcSupplier.TaxSVTRegistrationNo)
                SQLCmd.Parameters.AddWithValue("AcTaxIDSST", paramMyAcSupplier.AcTaxIDSST)
                SQLCmd.Parameters.AddWithValue("SSTExemptionCertNumber", paramMyAcSupplier.SSTExemptionCertNumber)
                SQLCmd.Parameters.AddWithValue("FastOrderDataSource", paramMyAcSupplier.FastOrderDataSource)
                SQLCmd.Parameters.AddWithValue("EInvoiceRegName", paramMyAcSupplier.EInvoiceRegName)
                SQLCmd.Parameters.AddWithValue("EInvoiceRegTIN", paramMyAcSupplier.EInvoiceRegTIN)
                SQLCmd.Parameters.AddWithValue("EInvoiceRegNumber", paramMyAcSupplier.EInvoiceRegNumber)
                SQLCmd.Parameters.AddWithValue("EInvoiceIsMalaysian", paramMyAcSupplier.EInvoiceIsMalaysian)
                SQLCmd.Parameters.AddWithValue("EInvoiceRegType", paramMyAcSupplier.EInvoiceRegType)
                SQLCmd.Parameters.AddWithValue("EInvoiceRegNumber_NRIC", paramMyAcSupplier.EInvoiceRegNumber_NRIC)
                SQLCmd.Parameters.AddWithValue("EInvoiceRegNumber_PASSPORT", paramMyAcSupplier.EInvoiceRegNumber_PASSPORT)
                SQLCmd.Parameters.AddWithValue("EInvoiceRegNumber_BRN", paramMyAcSupplier.EInvoiceRegNumber_BRN)
                SQLCmd.Parameters.AddWithValue("EInvoiceRegNumber_ARMY", paramMyAcSupplier.EInvoiceRegNumber_ARMY)
                SQLCmd.Parameters.AddWithValue("EInvoiceRegSSTNumber", paramMyAcSupplier.EInvoiceRegSSTNumber)
                SQLCmd.Parameters.AddWithValue("EInvoiceRegTourismTaxRegNumber", paramMyAcSupplier.EInvoiceRegTourismTaxRegNumber)
                SQLCmd.Parameters.AddWithValue("EInvoiceRegEmail", paramMyAcSupplier.EInvoiceRegEmail)
                SQLCmd.Parameters.AddWithValue("AcEInvoiceSupplierMSICID", paramMyAcSupplier.AcEInvoiceSupplierMSICID)
                SQLCmd.Parameters.AddWithValue("EInvoiceRegBusinessActivityDescription", paramMyAcSupplier.EInvoiceRegBusinessActivityDescription)
                SQLCmd.Parameters.AddWithValue("EInvoiceRegContactNumber", paramMyAcSupplier.EInvoiceRegContactNumber)
                SQLCmd.Parameters.AddWithValue("EInvoiceAddressLine0", paramMyAcSupplier.EInvoiceAddressLine0)
                SQLCmd.Parameters.AddWithValue("EInvoiceAddressLine1", paramMyAcSupplier.EInvoiceAddressLine1)
                SQLCmd.Parameters.AddWithValue("EInvoiceAddressLine2", paramMyAcSupplier.EInvoiceAddressLine2)
                SQLCmd.Parameters.AddWithValue("EInvoiceAddressPostalZone", paramMyAcSupplier.EInvoiceAddressPostalZone)
                SQLCmd.Parameters.AddWithValue("EInvoiceAddressCityName", paramMyAcSupplier.EInvoiceAddressCityName)
                SQLCmd.Parameters.AddWithValue("AcEInvoiceAddressStateID", paramMyAcSupplier.AcEInvoiceAddressStateID)
                SQLCmd.Parameters.AddWithValue("AcEInvoiceAddressCountryID", paramMyAcSupplier.AcEInvoiceAddressCountryID)
                SQLCmd.Parameters.AddWithValue("EInvoiceIsEnabledTINValidation", paramMyAcSupplier.EInvoiceIsEnabledTINValidation)
                SQLCmd.Parameters.AddWithValue("EInvoiceIsEnabledAutoTINValidation", paramMyAcSupplier.EInvoiceIsEnabledAutoTINValidation)
                SQLCmd.Parameters.AddWithValue("EInvoiceIsSelfBilledSupplier", paramMyAcSupplier.EInvoiceIsSelfBilledSupplier)
                ' The row count returned is ignored. Success means only that the procedure ran
                ' without raising an error.
                SQLCmd.ExecuteNonQuery()
            End Using
            myResult = True
        Catch ex As Exception
            paramError = ex.Message
            myResult = False
        End Try
        Return myResult
    End Function

    ''' <summary>
    ''' The columns a file must contain.
    ''' </summary>
    Private Sub DoInit_ExpectedColumnList()
        ' Clearing first makes the method safe to call at the start of every run without piling up
        ' duplicate names.
        FExpectedColumnList.Clear()
        ' Every name here is mandatory. Adding a name rejects any file that lacks that column, and
        ' removing one makes DoCalculate's IndexOf check for it start to matter.
        FExpectedColumnList.AddRange({"AcSupplierID", "AcSupplierName", "AcTermID", "AcSupGroupID", "AcSupplierNickName", "IsActive",
                                      "BillingAddress1", "BillingAddress2", "BillingAddress3", "BillingAddress4", "BillingTel1", "BillingTel2", "BillingFax1", "BillingFax2",
                                      "BillingPostalCode", "BillingContact1", "BillingContact2", "BillingEmail", "BillingHomePage",
                                      "EInvoiceRegName", "EInvoiceRegTIN", "EInvoiceRegNumber", "EInvoiceIsMalaysian", "EInvoiceRegType",
                                      "EInvoiceRegNumber_NRIC", "EInvoiceRegNumber_PASSPORT", "EInvoiceRegNumber_BRN", "EInvoiceRegNumber_ARMY",
                                      "EInvoiceRegSSTNumber", "EInvoiceRegEmail", "EInvoiceRegContactNumber", "EInvoiceAddressLine0", "EInvoiceAddressLine1",
                                      "EInvoiceAddressLine2", "EInvoiceAddressPostalZone", "EInvoiceAddressCityName", "AcEInvoiceAddressStateID", "AcEInvoiceAddressCountryID"})
    End Sub

    ''' <summary>
    ''' Adds each expected column missing from the first table to paramColumnsNotFound. Returns True
    ''' only when none is missing; any exception counts as invalid.
    ''' </summary>
    Private Function IsValidExcelColumns(ByVal dsExcelImported As DataSet, ByRef paramColumnsNotFound As List(Of String)) As Boolean
        ' The caller passes in an empty list, and each missing name is added to it. The caller
        ' then prints that list under the error heading.
        Try
            For Each item In FExpectedColumnList
                ' Checks only the first table. A file whose sheet lacks just one of these columns
                ' fails, while extra columns are allowed and ignored.
                If dsExcelImported.Tables(0).Columns.IndexOf(item) < 0 Then paramColumnsNotFound.Add(item)
            Next
            ' For example, if BillingFax2 and EInvoiceRegEmail are missing, the list holds those
            ' two names and the result is False.
            Return paramColumnsNotFound.Count = 0
        Catch ex As Exception
            ' A dataset with no tables, or one that is Nothing, ends up here. The file is then
            ' rejected with an empty list of missing columns.
            Return False
        End Try
    End Function

#End Region

End Class
