''' <summary>
''' Downloads the customers of the accounting package (AR_CUSTOMER with its BILLING branch, the
''' branch that SQLAccountingTaskRun_Upload_Customer writes) into the company database.
''' </summary>
Public Class SQLAccountingTaskRun_Download_Customer_Custom_01
    Inherits SQLAccountingTaskBase

    ''' <summary>
    ''' Passes the accounting server through ByRef to the base run, which reaches the DoSyncData
    ''' below.
    ''' </summary>
    Public Overrides Sub RunProcess(ByRef paramComServer As Object, ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' The task ID tells the base run which task this is.
        Me.AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' The LEFT JOIN keeps customers that have no BILLING branch. A customer with two BILLING
        ' rows appears twice, and ORDER BY Code keeps those rows next to each other, so its second
        ' row is sent right after the first.
        Dim strSQL As New System.Text.StringBuilder
        With strSQL
            .AppendLine("SELECT c.Code, c.CompanyName, c.CompanyName2, c.Status, c.CompanyCategory, c.Area, c.Agent, c.CreditTerm, c.CreditLimit, c.CurrencyCode, c.AllowExceedCreditLimit, c.BRN, c.TaxExemptNo, c.GSTNo, c.Remark,")
            .AppendLine(" b.Address1, b.Address2, b.Address3, b.Address4, b.Attention, b.Phone1, b.Phone2, b.Fax1, b.Fax2, b.Email")
            .AppendLine("FROM AR_CUSTOMER c")
            .AppendLine("LEFT JOIN AR_CUSTOMERBRANCH b")
            .AppendLine("ON c.Code = b.Code AND b.BranchName = 'BILLING'")
            .AppendLine("ORDER BY c.Code")
        End With
        ' Declared outside the Try, so the Finally block can tell whether the record set was ever
        ' created.
        Dim xRecordSet As Object = Nothing

        SetProgressText("Download Customer...")

        ' One connection is opened once and reused for every customer's command.
        Dim dbConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            dbConnection.Open()

            ' A late-bound call to the accounting server that runs the query there and returns its
            ' record set.
            xRecordSet = MyComServer.DBManager.NewDataSet(strSQL.ToString)

            Dim lRecNo As Integer = 0
            ' The record count becomes the progress bar maximum; for example, 250 customers move
            ' the bar one step per customer up to 250.
            Dim lRecTotal As Integer = xRecordSet.RecordCount
            pbarMaster.Properties.Maximum = lRecTotal
            pbarMaster.Position = 0

            ' Turns off the record set's controls while it is walked; the Finally block turns them
            ' back on.
            xRecordSet.DisableControls()

            xRecordSet.First()
            Do While Not xRecordSet.eof
                lRecNo = lRecNo + 1
                SetProgressText(String.Format("Download Customer [{0} / {1}]...", lRecNo.ToString, lRecTotal.ToString))
                pbarMaster.Position += 1
                ' Lets the form repaint the progress text and bar on each step of this long loop.
                Application.DoEvents()

                ' Read before the inner Try, so the error message of a failed customer can name
                ' its code.
                Dim strAcCustomerID As String = xRecordSet.FindField("Code").AsString

                ' One failed customer marks the run Failed and the loop moves on.
                Try
                    Using objCmd As New SqlClient.SqlCommand("pfSyncSQLAccAcCustomerAddNewUpdateExists", dbConnection)
                        objCmd.CommandType = CommandType.StoredProcedure
                        ' Ten minutes, in seconds.
                        objCmd.CommandTimeout = 10 * 60
                        With objCmd.Parameters
                            .AddWithValue("AcCustomerID", strAcCustomerID)
                            .AddWithValue("AcCustomerName", xRecordSet.FindField("CompanyName").AsString)
                            .AddWithValue("AcCustomerNickName", xRecordSet.FindField("CompanyName2").AsString)
                            .AddWithValue("AcCompanyID", AcCompanyID)
                            .AddWithValue("AcCusGroupID", xRecordSet.FindField("CompanyCategory").AsString)
                            .AddWithValue("AcAreaID", xRecordSet.FindField("Area").AsString)
                            .AddWithValue("AcSalesmanID", xRecordSet.FindField("Agent").AsString)
                            .AddWithValue("AcTermID", xRecordSet.FindField("CreditTerm").AsString)
                            .AddWithValue("AcCurrencyID", xRecordSet.FindField("CurrencyCode").AsString)
                            .AddWithValue("LocalCreditLimit", CDec(xRecordSet.FindField("CreditLimit").AsFloat))
                            ' Status "A" is active and AllowExceedCreditLimit is a T/F boolean, the
                            ' values SQLAccountingTaskRun_Upload_Customer writes.
                            .AddWithValue("IsAllowExceedCreditLimit", If(xRecordSet.FindField("AllowExceedCreditLimit").AsString.Equals(SQLAccounting_TrueValue, StringComparison.OrdinalIgnoreCase), "Y", "N"))
                            ' The comparison is case-sensitive, so only "A" counts as active,
                            ' while "a" or an empty status gives "N".
                            .AddWithValue("IsActive", If(xRecordSet.FindField("Status").AsString.Equals("A"), "Y", "N"))
                            .AddWithValue("BusinessRegisterNumber", xRecordSet.FindField("BRN").AsString)
                            .AddWithValue("SSTExemptionCertNumber", xRecordSet.FindField("TaxExemptNo").AsString)
                            .AddWithValue("GSTRegisterNumber", xRecordSet.FindField("GSTNo").AsString)
                            .AddWithValue("MemberNotes", xRecordSet.FindField("Remark").AsString)
                            .AddWithValue("BillingAddress1", xRecordSet.FindField("Address1").AsString)
                            .AddWithValue("BillingAddress2", xRecordSet.FindField("Address2").AsString)
                            .AddWithValue("BillingAddress3", xRecordSet.FindField("Address3").AsString)
                            .AddWithValue("BillingAddress4", xRecordSet.FindField("Address4").AsString)
                            .AddWithValue("BillingContact1", xRecordSet.FindField("Attention").AsString)
                            .AddWithValue("BillingTel1", xRecordSet.FindField("Phone1").AsString)
                            .AddWithValue("BillingTel2", xRecordSet.FindField("Phone2").AsString)
                            .AddWithValue("BillingFax1", xRecordSet.FindField("Fax1").AsString)
                            .AddWithValue("BillingFax2", xRecordSet.FindField("Fax2").AsString)
                            .AddWithValue("BillingEmail", xRecordSet.FindField("Email").AsString)
                            ' Every downloaded customer is stored under this fixed user ID.
                            .AddWithValue("AcUserID", "SMART")
                        End With
                        objCmd.ExecuteNonQuery()
                    End Using

                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(String.Format("{0}: {1}", strAcCustomerID, ex.Message))
                End Try

                ' Placed outside the inner Try, so the cursor still advances after a failed
                ' customer.
                xRecordSet.Next()
            Loop

        Catch ex As Exception
            ' Reached when opening the connection, running the query or reading the record set
            ' fails, which ends the whole download.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            ' If the query failed, the record set is still Nothing and there is nothing to turn
            ' back on.
            If xRecordSet IsNot Nothing Then
                xRecordSet.EnableControls()
            End If
            ' Closed here rather than in a Using block, because the connection has to stay open
            ' across the whole loop.
            dbConnection.Close()

        End Try

    End Sub

End Class
