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

    Private FExpectedColumnList As New List(Of String)

    ''' <summary>
    ''' Text columns copied as they are (trimmed) into the ImportSupplier property of the same name
    ''' when the file has them.
    ''' </summary>
    Private Shared ReadOnly FTextColumns As String() = {"AcSupplierNickName", "BillingAddress1", "BillingAddress2", "BillingAddress3", "BillingAddress4", "BillingTel1", "BillingTel2", "BillingFax1", "BillingFax2", "BillingPostalCode", "BillingContact1", "BillingContact2", "BillingEmail", "BillingHomePage", "BillingBankAccountInfo", "Notes", "GSTRegisterNumber", "BusinessRegisterNumber", "AcTaxID", "TaxSLTRegistrationNo", "TaxSVTRegistrationNo", "SSTExemptionCertNumber", "EInvoiceRegName", "EInvoiceRegTIN", "EInvoiceRegNumber", "EInvoiceRegNumber_NRIC", "EInvoiceRegNumber_PASSPORT", "EInvoiceRegNumber_BRN", "EInvoiceRegNumber_ARMY", "EInvoiceRegSSTNumber", "EInvoiceRegTourismTaxRegNumber", "EInvoiceRegEmail", "AcEInvoiceSupplierMSICID", "EInvoiceRegBusinessActivityDescription", "EInvoiceRegContactNumber", "EInvoiceAddressLine0", "EInvoiceAddressLine1", "EInvoiceAddressLine2", "EInvoiceAddressPostalZone", "EInvoiceAddressCityName", "AcEInvoiceAddressCountryID"}

    ''' <summary>
    ''' Y/N columns: only Y or N (any case) is kept, anything else leaves the ImportSupplier default.
    ''' </summary>
    Private Shared ReadOnly FFlagColumns As String() = {"IsActive", "IsGSTRegister", "IsGSTSelfBilled", "PurchasePriceIsGSTInclusive", "EInvoiceIsMalaysian", "EInvoiceIsEnabledTINValidation", "EInvoiceIsEnabledAutoTINValidation", "EInvoiceIsSelfBilledSupplier"}

    ''' <summary>
    ''' Code columns: an empty cell leaves the ImportSupplier default ("CASH", "NA").
    ''' </summary>
    Private Shared ReadOnly FCodeColumns As String() = {"AcTermID", "AcSupGroupID", "AcSupUDGroupID"}

    Public Sub New()
        MyBase.New()

        AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.DALLETOR_IMPORT_SUPPLIER
    End Sub

    Public Overloads Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        DoInit_ExpectedColumnList()

        ' Supplies the fallback AcCurrencyID used in DoCalculate.
        Dim mySmartCompanySystemSetting = New SmartCompanySystemSetting(AcCompanyID, New SqlConnection(myDBConnection.DBConnectionString))
        Try
            'Variable Progress Bar
            Dim number As Integer = 0
            Dim counter As Integer = 0

            Dim SourcePath As String = ImportPath
            Dim errorDir As String = Path.Combine(SourcePath, "Error")
            Dim processedDir As String = Path.Combine(SourcePath, "Processed")

            ' TopDirectoryOnly keeps the Error and Processed subfolders out of the scan.
            Dim myFiles As String() = Directory.GetFiles(SourcePath, FileFormatFileName, SearchOption.TopDirectoryOnly)
            Array.Sort(Of String)(myFiles)

            counter = myFiles.Length
            pbarMaster.Properties.Maximum = counter
            pbarMaster.Position = 0

            For Each FoundFile As String In myFiles
                SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success
                number += 1
                lblProgress.Text = String.Format("Processing file: {0} [{1}/{2} files]", FoundFile, number.ToString("n0"), counter.ToString("n0"))
                DoAddLog(lblProgress.Text)
                pbarMaster.Position += 1
                Application.DoEvents()

                Dim Steps As New StringBuilder
                Dim myExcel As New SmartExcelLib
                myExcel.DoImportFile(FoundFile, True)

                Dim myImportedDataset As DataSet = myExcel.DatasetForProcessing

                ' Every expected column must exist. A single missing one rejects the whole file.
                Dim ColumnsNotFound As New List(Of String)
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
                        File.Copy(FoundFile, Path.Combine(errorDir, Path.GetFileName(FoundFile)), True)
                        File.Delete(FoundFile)
                    Catch ex As Exception
                        Me.SyncErrorLog.AppendLine($"Failed to move file to {errorDir}. {ex.Message}")
                    End Try
                    Continue For
                End If

                Dim mySupplierIDList = myImportedDataset.Tables(0).Rows.Cast(Of DataRow)().Select(Function(row) row("AcSupplierID").ToString).Distinct().ToList()

                Dim counterSup As Integer = 0
                For Each item In mySupplierIDList
                    counterSup += 1
                    lblProgress.Text = $"Processing document: {item} [{counterSup.ToString("n0")}/{mySupplierIDList.Count.ToString("n0")} documents]"
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    ' Suppliers already in the database are skipped.
                    If SmartIntegrationLib.IsSupplierExists(item, Me.myDBConnection) Then Continue For

                    Dim myDataViewSup = New DataView(myImportedDataset.Tables(0))
                    Dim mySelector As New SymeTra("[AcSupplierID] = @AcSupplierID#s")
                    mySelector.SetParameter("AcSupplierID", item, True)
                    myDataViewSup.RowFilter = mySelector.GenerateScript(False)

                    ' The supplier built from the last row of this ID is saved.
                    Dim myAcSupplier As New ImportSupplier
                    Dim Error1 As String = String.Empty
                    If DoCalculate(myDataViewSup.ToTable, myAcSupplier, mySmartCompanySystemSetting, Error1) = False Then
                        Throw New Exception(Error1)
                    End If

                    lblProgress.Text = $"Saving supplier: {item}..."
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    Dim Error2 As String = String.Empty
                    If DoSaveToDatabase(myAcSupplier, Error2) = False Then
                        Throw New Exception(Error2)
                    End If
                Next

                If Not Directory.Exists(processedDir) Then Directory.CreateDirectory(processedDir)
                Try
                    File.Copy(FoundFile, Path.Combine(processedDir, Path.GetFileName(FoundFile)), True)
                    File.Delete(FoundFile)
                Catch ex As Exception
                    DoAddLog(ex.Message)
                    Application.DoEvents()
                End Try
            Next

            lblProgress.Text = "Process completed."
            Application.DoEvents()
            SyncStatus = SmartIntegrationTaskBase.SyncStatusEnum.Success

        Catch ex As Exception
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
        Dim myResult As Boolean = False
        Try
            For Each row As DataRow In paramSupplier.Rows
                Dim myAcSupplier As New ImportSupplier
                With myAcSupplier
                    .AcSupplierID = row("AcSupplierID").ToString.Trim
                    .AcSupplierName = row("AcSupplierName").ToString.Trim

                    For Each myColumn As String In FTextColumns
                        If paramSupplier.Columns.IndexOf(myColumn) >= 0 Then CallByName(myAcSupplier, myColumn, CallType.Let, row(myColumn).ToString.Trim)
                    Next
                    For Each myColumn As String In FCodeColumns
                        If paramSupplier.Columns.IndexOf(myColumn) >= 0 AndAlso row(myColumn).ToString.Trim.Length > 0 Then CallByName(myAcSupplier, myColumn, CallType.Let, row(myColumn).ToString.Trim)
                    Next
                    For Each myColumn As String In FFlagColumns
                        If paramSupplier.Columns.IndexOf(myColumn) >= 0 Then
                            Dim myFlag As String = row(myColumn).ToString.Trim.ToUpper
                            If myFlag = "Y" Or myFlag = "N" Then CallByName(myAcSupplier, myColumn, CallType.Let, myFlag)
                        End If
                    Next

                    ' An empty cell and a missing column both fall back to the company currency.
                    If paramSupplier.Columns.IndexOf("AcCurrencyID") >= 0 AndAlso row("AcCurrencyID").ToString.Length > 0 Then
                        .AcCurrencyID = row("AcCurrencyID").ToString.Trim()
                    Else
                        .AcCurrencyID = paramCompanySetting.AcCurrencyID
                    End If

                    If paramSupplier.Columns.IndexOf("EInvoiceRegType") >= 0 Then
                        Dim myEInvoiceRegType As String = row("EInvoiceRegType").ToString.Trim.ToUpper
                        If myEInvoiceRegType = "NRIC" Or myEInvoiceRegType = "PASSPORT" Or myEInvoiceRegType = "BRN" Or myEInvoiceRegType = "ARMY" Then .EInvoiceRegType = myEInvoiceRegType
                    End If
                    If paramSupplier.Columns.IndexOf("AcEInvoiceAddressStateID") >= 0 Then
                        Dim myAcEInvoiceAddressStateID As String = row("AcEInvoiceAddressStateID").ToString.Trim.ToUpper
                        ' Compared as text: "00" through "17" pass, as in the customer import.
                        If myAcEInvoiceAddressStateID >= "00" And myAcEInvoiceAddressStateID <= "17" Then .AcEInvoiceAddressStateID = myAcEInvoiceAddressStateID
                    End If
                End With
                paramAcSupplier = myAcSupplier
            Next
            myResult = True
        Catch ex As Exception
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
        Dim myResult As Boolean = False
        Dim myParams As String() = {"AcSupplierID", "AcSupplierName", "AcSupplierNickName", "AcTermID", "AcCurrencyID", "AcSupGroupID", "AcSupUDGroupID", "BillingAddress1", "BillingAddress2", "BillingAddress3", "BillingAddress4", "BillingTel1", "BillingTel2", "BillingFax1", "BillingFax2", "BillingPostalCode", "BillingContact1", "BillingContact2", "BillingEmail", "BillingHomePage", "BillingBankAccountInfo", "IsActive", "Notes", "IsGSTRegister", "GSTRegisterNumber", "BusinessRegisterNumber", "IsGSTSelfBilled", "GSTSelfBilledApprovalNumber", "AcTaxID", "PurchasePriceIsGSTInclusive", "AcUserID", "TaxSLTRegistrationNo", "TaxSVTRegistrationNo", "AcTaxIDSST", "SSTExemptionCertNumber", "FastOrderDataSource", "EInvoiceRegName", "EInvoiceRegTIN", "EInvoiceRegNumber", "EInvoiceIsMalaysian", "EInvoiceRegType", "EInvoiceRegNumber_NRIC", "EInvoiceRegNumber_PASSPORT", "EInvoiceRegNumber_BRN", "EInvoiceRegNumber_ARMY", "EInvoiceRegSSTNumber", "EInvoiceRegTourismTaxRegNumber", "EInvoiceRegEmail", "AcEInvoiceSupplierMSICID", "EInvoiceRegBusinessActivityDescription", "EInvoiceRegContactNumber", "EInvoiceAddressLine0", "EInvoiceAddressLine1", "EInvoiceAddressLine2", "EInvoiceAddressPostalZone", "EInvoiceAddressCityName", "AcEInvoiceAddressStateID", "AcEInvoiceAddressCountryID", "EInvoiceIsEnabledTINValidation", "EInvoiceIsEnabledAutoTINValidation", "EInvoiceIsSelfBilledSupplier"}
        Try
            Using SQLConn As New SqlConnection(myDBConnection.DBConnectionString)
                SQLConn.Open()
                Dim SQLCmd As New SqlCommand("dbo.pfImportAcSupplierAddNewUpdateExists", SQLConn)
                SQLCmd.CommandType = CommandType.StoredProcedure
                SQLCmd.CommandTimeout = 600
                For Each myParam As String In myParams
                    SQLCmd.Parameters.AddWithValue(myParam, CStr(CallByName(paramMyAcSupplier, myParam, CallType.Get)))
                Next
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
        FExpectedColumnList.Clear()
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
        Try
            For Each item In FExpectedColumnList
                If dsExcelImported.Tables(0).Columns.IndexOf(item) < 0 Then paramColumnsNotFound.Add(item)
            Next
            Return paramColumnsNotFound.Count = 0
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

End Class
