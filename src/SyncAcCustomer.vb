''' <summary>
''' Copies customer records, including membership, credit, tax and e-invoice fields, from the parent
''' database into the local database. DoSyncData first calls the base DoSyncData, then fills a
''' DataTable on the parent connection and writes each row on the local connection. Both the select
''' and the write procedure names can be swapped for configured ones when the matching flag on
''' myDBConnection is "Y". Null optional dates are replaced with fixed dates before sending. Errors
''' in either phase set SyncStatus to Failed and go to SyncErrorLog instead of being thrown.
''' </summary>
Public Class SyncAcCustomer
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Sub New()
        ' Shares the Customer sync ID with the ship-to address sync.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.Customer
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtSource As New DataTable

        Dim SqlConnection1 As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            SqlConnection1.Open()

            Dim strSelectProc As String = String.Empty
            ' The configured name is still run with CommandType.StoredProcedure below, so it must
            ' name a procedure that accepts the same three parameters as the default one.
            If myDBConnection.IsEnableCustomizeCustomerSelectScript = "Y" Then
                strSelectProc = myDBConnection.CustomizeCustomerSelectScript
            Else
                strSelectProc = "pfSyncIMSAcCustomerSelect"
            End If

            Using SqlDataAdapter1 As New SqlClient.SqlDataAdapter(strSelectProc, SqlConnection1)
                SqlDataAdapter1.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlDataAdapter1.SelectCommand.CommandTimeout = 600

                With SqlDataAdapter1.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With

                ' The parent connection is closed in Finally before the local one opens, so at
                ' most one of the two is open at a time.
                SqlDataAdapter1.Fill(dtSource)
            End Using

        Catch ex As Exception
            ' The error is recorded rather than thrown, so the write phase still runs with
            ' whatever dtSource holds.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlConnection1.Close()
        End Try

        Dim SqlConnection2 As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Customer...")
            Dim iPos As Integer = 0
            Dim iMax As Integer = dtSource.Rows.Count
            ' The bar's Maximum is the row count, and Position rises by one per row, so with 120
            ' rows the text runs from [1 / 120] to [120 / 120].
            Me.pbarMaster.Properties.Maximum = iMax
            Me.pbarMaster.Position = 0

            SqlConnection2.Open()

            Dim strInsertScript As String = String.Empty
            ' The write procedure name is chosen once before the loop, so every row goes through
            ' the same procedure; a configured one must accept every parameter added below.
            If myDBConnection.IsEnableCustomizeCustomerInsertScript = "Y" Then
                strInsertScript = myDBConnection.CustomizeCustomerInsertScript
            Else
                strInsertScript = "pfSyncIMSAcCustomerAddNewUpdateExists"
            End If

            For Each R As DataRow In dtSource.Rows

                iPos += 1
                SetProgressText($"Sync Customer [{iPos.ToString } / {iMax.ToString }]...")
                Me.pbarMaster.Position += 1
                ' DoEvents lets pending window messages, such as repainting the progress bar, run
                ' between rows.
                Application.DoEvents()

                ' A new command is built for each row, but all of them share the one open local
                ' connection, and no transaction is opened here.
                Using SqlCommand1 As New SqlClient.SqlCommand(strInsertScript, SqlConnection2)
                    SqlCommand1.CommandType = CommandType.StoredProcedure
                    SqlCommand1.CommandTimeout = 600

                    With SqlCommand1.Parameters
                        .AddWithValue("AcCustomerID", R.Item("AcCustomerID").ToString)
                        .AddWithValue("AcCustomerName", R.Item("AcCustomerName").ToString)
                        .AddWithValue("AcTermID", R.Item("AcTermID").ToString)
                        .AddWithValue("AcAreaID", R.Item("AcAreaID").ToString)
                        .AddWithValue("AcCusGroupID", R.Item("AcCusGroupID").ToString)
                        .AddWithValue("AcCusUDGroupID", R.Item("AcCusUDGroupID").ToString)
                        .AddWithValue("BillingAddress1", R.Item("BillingAddress1").ToString)
                        .AddWithValue("BillingAddress2", R.Item("BillingAddress2").ToString)
                        .AddWithValue("BillingAddress3", R.Item("BillingAddress3").ToString)
                        .AddWithValue("BillingAddress4", R.Item("BillingAddress4").ToString)
                        .AddWithValue("BillingTel1", R.Item("BillingTel1").ToString)
                        .AddWithValue("BillingTel2", R.Item("BillingTel2").ToString)
                        .AddWithValue("BillingFax1", R.Item("BillingFax1").ToString)
                        .AddWithValue("BillingFax2", R.Item("BillingFax2").ToString)
                        .AddWithValue("BillingPostalCode", R.Item("BillingPostalCode").ToString)
                        .AddWithValue("BillingContact1", R.Item("BillingContact1").ToString)
                        .AddWithValue("BillingContact2", R.Item("BillingContact2").ToString)
                        .AddWithValue("BillingEmail", R.Item("BillingEmail").ToString)
                        .AddWithValue("BillingHomePage", R.Item("BillingHomePage").ToString)
                        .AddWithValue("IsActive", R.Item("IsActive").ToString)
                        .AddWithValue("Notes", R.Item("Notes").ToString)
                        .AddWithValue("CreateBy", R.Item("CreateBy").ToString)
                        ' Convert.ToDateTime throws on DBNull, so CreateDate and EditDate must be
                        ' present; a null there ends the loop through the catch.
                        .AddWithValue("CreateDate", Convert.ToDateTime(R.Item("CreateDate")))
                        .AddWithValue("EditBy", R.Item("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(R.Item("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(R.Item("Stamp")))
                        .AddWithValue("AcCustomerNickName", R.Item("AcCustomerNickName").ToString)
                        ' DBNull.ToString returns an empty string, so this test catches both null
                        ' and empty values, which are sent as the fixed date on the next line
                        ' instead of failing in Convert.ToDateTime.
                        If R.Item("DateOfBirth").ToString = String.Empty Then
                            .AddWithValue("DateOfBirth", New Date(1899, 1, 1))
                        Else
                            .AddWithValue("DateOfBirth", Convert.ToDateTime(R.Item("DateOfBirth")))
                        End If
                        .AddWithValue("IsMember", R.Item("IsMember").ToString)
                        .AddWithValue("Gender", R.Item("Gender").ToString)
                        .AddWithValue("MemberNo", R.Item("MemberNo").ToString)
                        .AddWithValue("MobileNo", R.Item("MobileNo").ToString)
                        .AddWithValue("IdentityNo", R.Item("IdentityNo").ToString)
                        If R.Item("MemberJoinDate").ToString = String.Empty Then
                            .AddWithValue("MemberJoinDate", New Date(1899, 1, 1))
                        Else
                            .AddWithValue("MemberJoinDate", Convert.ToDateTime(R.Item("MemberJoinDate")))
                        End If
                        If R.Item("MemberExpireDate").ToString = String.Empty Then
                            ' The expiry fallback is the year-3000 date, unlike the year-1899
                            ' dates used for the other optional dates.
                            .AddWithValue("MemberExpireDate", New Date(3000, 1, 1))
                        Else
                            .AddWithValue("MemberExpireDate", Convert.ToDateTime(R.Item("MemberExpireDate")))
                        End If
                        If R.Item("MemberMarriageDate").ToString = String.Empty Then
                            .AddWithValue("MemberMarriageDate", New Date(1899, 1, 1))
                        Else
                            .AddWithValue("MemberMarriageDate", Convert.ToDateTime(R.Item("MemberMarriageDate")))
                        End If
                        .AddWithValue("AcMemberEthnicID", R.Item("AcMemberEthnicID").ToString)
                        .AddWithValue("AcMemberIncomeID", R.Item("AcMemberIncomeID").ToString)
                        .AddWithValue("AcMemberOccupationID", R.Item("AcMemberOccupationID").ToString)
                        ' Both point values go through Convert.ToDecimal, which throws on DBNull,
                        ' so a null point balance stops the loop like a null date does.
                        .AddWithValue("MemberPointBalance", Convert.ToDecimal(R.Item("MemberPointBalance")))
                        .AddWithValue("MemberPointAccumulated", Convert.ToDecimal(R.Item("MemberPointAccumulated")))
                        .AddWithValue("PriceCode", R.Item("PriceCode").ToString)
                        .AddWithValue("AcSalesmanID", R.Item("AcSalesmanID").ToString)
                        .AddWithValue("AcCurrencyID", R.Item("AcCurrencyID").ToString)
                        .AddWithValue("IsAllowPrintStatement", R.Item("IsAllowPrintStatement").ToString)
                        .AddWithValue("IsAllowExceedCreditTerm", R.Item("IsAllowExceedCreditTerm").ToString)
                        .AddWithValue("IsAllowExceedCreditLimit", R.Item("IsAllowExceedCreditLimit").ToString)
                        ' The credit limit and balance are sent as text, so converting them to
                        ' numbers is left to the procedure.
                        .AddWithValue("LocalCreditLimit", R.Item("LocalCreditLimit").ToString)
                        .AddWithValue("LocalBalanceAmount", R.Item("LocalBalanceAmount").ToString)
                        .AddWithValue("IsGSTRegister", R.Item("IsGSTRegister").ToString)
                        .AddWithValue("GSTRegisterNumber", R.Item("GSTRegisterNumber").ToString)
                        .AddWithValue("BusinessRegisterNumber", R.Item("BusinessRegisterNumber").ToString)
                        .AddWithValue("AcTaxID", R.Item("AcTaxID").ToString)
                        .AddWithValue("IsAllowCreditSalesForPOS", R.Item("IsAllowCreditSalesForPOS").ToString)
                        .AddWithValue("AcCustomerIDParentID", R.Item("AcCustomerIDParentID").ToString)
                        .AddWithValue("MemberNotes", R.Item("MemberNotes").ToString)
                        .AddWithValue("AcINCardPackageID", R.Item("AcINCardPackageID").ToString)
                        .AddWithValue("TaxSLTRegistrationNo", R.Item("TaxSLTRegistrationNo").ToString)
                        .AddWithValue("TaxSVTRegistrationNo", R.Item("TaxSVTRegistrationNo").ToString)
                        .AddWithValue("AcTaxIDSST", R.Item("AcTaxIDSST").ToString)
                        .AddWithValue("SSTExemptionCertNumber", R.Item("SSTExemptionCertNumber").ToString)
                        .AddWithValue("EInvoiceRegName", R.Item("EInvoiceRegName").ToString)
                        .AddWithValue("EInvoiceRegTIN", R.Item("EInvoiceRegTIN").ToString)
                        .AddWithValue("EInvoiceRegNumber", R.Item("EInvoiceRegNumber").ToString)
                        .AddWithValue("EInvoiceIsMalaysian", R.Item("EInvoiceIsMalaysian").ToString)
                        .AddWithValue("EInvoiceRegType", R.Item("EInvoiceRegType").ToString)
                        .AddWithValue("EInvoiceRegNumber_NRIC", R.Item("EInvoiceRegNumber_NRIC").ToString)
                        .AddWithValue("EInvoiceRegNumber_PASSPORT", R.Item("EInvoiceRegNumber_PASSPORT").ToString)
                        .AddWithValue("EInvoiceRegNumber_BRN", R.Item("EInvoiceRegNumber_BRN").ToString)
                        .AddWithValue("EInvoiceRegNumber_ARMY", R.Item("EInvoiceRegNumber_ARMY").ToString)
                        .AddWithValue("EInvoiceRegSSTNumber", R.Item("EInvoiceRegSSTNumber").ToString)
                        .AddWithValue("EInvoiceRegTourismTaxRegNumber", R.Item("EInvoiceRegTourismTaxRegNumber").ToString)
                        .AddWithValue("EInvoiceRegEmail", R.Item("EInvoiceRegEmail").ToString)
                        .AddWithValue("AcEInvoiceSupplierMSICID", R.Item("AcEInvoiceSupplierMSICID").ToString)
                        .AddWithValue("EInvoiceRegBusinessActivityDescription", R.Item("EInvoiceRegBusinessActivityDescription").ToString)
                        .AddWithValue("EInvoiceRegContactNumber", R.Item("EInvoiceRegContactNumber").ToString)
                        .AddWithValue("EInvoiceAddressLine0", R.Item("EInvoiceAddressLine0").ToString)
                        .AddWithValue("EInvoiceAddressLine1", R.Item("EInvoiceAddressLine1").ToString)
                        .AddWithValue("EInvoiceAddressLine2", R.Item("EInvoiceAddressLine2").ToString)
                        .AddWithValue("EInvoiceAddressPostalZone", R.Item("EInvoiceAddressPostalZone").ToString)
                        .AddWithValue("EInvoiceAddressCityName", R.Item("EInvoiceAddressCityName").ToString)
                        .AddWithValue("AcEInvoiceAddressStateID", R.Item("AcEInvoiceAddressStateID").ToString)
                        .AddWithValue("AcEInvoiceAddressCountryID", R.Item("AcEInvoiceAddressCountryID").ToString)
                        .AddWithValue("EInvoiceIsEnabledTINValidation", R.Item("EInvoiceIsEnabledTINValidation").ToString)
                        .AddWithValue("EInvoiceIsEnabledAutoTINValidation", R.Item("EInvoiceIsEnabledAutoTINValidation").ToString)
                        .AddWithValue("EInvoiceIsTINValidateSuccess", R.Item("EInvoiceIsTINValidateSuccess").ToString)
                        ' This value is passed as the raw column object rather than a string, so a
                        ' DBNull goes to the procedure as a database null.
                        .AddWithValue("EInvoiceTINValidateDateTime", R.Item("EInvoiceTINValidateDateTime"))
                        .AddWithValue("EInvoiceTINValidateBy", R.Item("EInvoiceTINValidateBy").ToString)
                        .AddWithValue("EInvoiceTINValidateRequestBody", R.Item("EInvoiceTINValidateRequestBody").ToString)
                        .AddWithValue("EInvoiceTINValidateResponseBody", R.Item("EInvoiceTINValidateResponseBody").ToString)
                        .AddWithValue("EInvoiceTINValidateResponseStatus", R.Item("EInvoiceTINValidateResponseStatus").ToString)
                        .AddWithValue("EInvoiceTINValidateProcessLog", R.Item("EInvoiceTINValidateProcessLog").ToString)
                        .AddWithValue("EInvoiceIsNotApplicable", R.Item("EInvoiceIsNotApplicable").ToString)
                    End With
                    SqlCommand1.ExecuteNonQuery()
                End Using

            Next

        Catch ex As Exception
            ' Because the catch wraps the whole loop, the first failing row skips every later row,
            ' and rows already written are not rolled back here.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlConnection2.Close()
        End Try

    End Sub


End Class
