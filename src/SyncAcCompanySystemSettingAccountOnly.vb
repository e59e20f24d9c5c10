' Copies the company's default account settings from the parent database into the local branch
' database. DoSyncData first fills a DataTable from a parent select procedure, keyed by the
' sub-company, the parent company ID and the last sync date for this type. It then passes each
' returned row to a local add-or-update procedure. That procedure receives roughly forty account
' numbers, the branch company ID and a user taken from the row's EditBy. Unlike record-level
' syncs, no row ID, create or edit dates or stamp are sent. Failures in either phase are logged to
' SyncErrorLog and set SyncStatus to Failed without stopping the method.
Imports System.Data.SqlClient
Public Class SyncAcCompanySystemSettingAccountOnly
    Inherits SmartSyncBase

    Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        ' Delegates entirely to the base class.
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New
        ' Tags this instance as the account default setup sync, which is the ID that drives this
        ' settings copy.
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.AccountDefaultSetup
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtData As New DataTable
        Dim strSessionID As String = Guid.NewGuid.ToString
        Dim strParentAcCompanyID As String
        ' Scopes only the parent fetch; the local save substitutes BranchAcCompanyID.
        strParentAcCompanyID = GetParentCompanyID()

        Dim SqlConParent As New SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            SqlConParent.Open()
            Using SqlDA As New SqlDataAdapter("pfSyncIMSAcCompanySystemSettingAccountOnlySelect", SqlConParent)
                SqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                ' A 600-second timeout gives the parent query up to ten minutes.
                SqlDA.SelectCommand.CommandTimeout = 600
                With SqlDA.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketSubCompID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcCompanyID", strParentAcCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The last sync date for this type is sent with IsUpdateOnly "Y"; any
                    ' filtering on them happens inside the procedure.
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                End With
                SqlDA.Fill(dtData)
            End Using
        Catch ex As Exception
            ' Logged and not rethrown, so the save phase below still runs, possibly over an empty
            ' table.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlConParent.Close()
        End Try

        'save to local db

        Dim SqlCon As New SqlConnection(myDBConnection.DBConnectionString)
        Try

            ' Sets the initial label before the row count is known; with zero rows, this text and
            ' a bar of 0 of 0 are all that happen.
            SetProgressText("Sync Account Default Setting...")
            Dim intShowRecord As Integer = 0
            Dim intTotalRow As Integer = dtData.Rows.Count
            ' Maximum equals the row count, so each pass advances the bar by one. For 2 rows,
            ' Position goes 0, 1, 2.
            pbarMaster.Properties.Maximum = intTotalRow
            pbarMaster.Position = 0

            SqlCon.Open()
            SqlConParent.Open()

            For Each drData As DataRow In dtData.Rows
                intShowRecord += 1
                SetProgressText(String.Format("Sync Account Default Setting [{0} / {1}]...", intShowRecord.ToString, intTotalRow.ToString))
                pbarMaster.Position += 1
                ' Gives the form a chance to repaint between rows, since the loop holds the
                ' calling thread.
                Application.DoEvents()

                ' No key column from the row is passed. Among the values sent, only the branch
                ' company ID and the account numbers identify what is updated, so each returned
                ' row is applied against the same company.
                Using SqlComm As New SqlCommand("pfSyncIMSAcCompanySystemSettingAccountOnlyAddNewUpdateExists", SqlCon)
                    SqlComm.CommandType = Data.CommandType.StoredProcedure
                    SqlComm.CommandTimeout = 600
                    With SqlComm.Parameters
                        ' Every account number goes through ToString. A null column therefore
                        ' arrives as an empty string rather than DBNull, and a column missing from
                        ' the result throws and ends the loop.
                        .AddWithValue("AccountNoTradeDebtorControl", drData("AccountNoTradeDebtorControl").ToString)
                        .AddWithValue("AccountNoSales", drData("AccountNoSales").ToString)
                        .AddWithValue("AccountNoSalesReturn", drData("AccountNoSalesReturn").ToString)
                        .AddWithValue("AccountNoSalesTax", drData("AccountNoSalesTax").ToString)
                        .AddWithValue("AccountNoSalesDiscount", drData("AccountNoSalesDiscount").ToString)
                        .AddWithValue("AccountNoServiceCharge", drData("AccountNoServiceCharge").ToString)
                        .AddWithValue("AccountNoBankCharge", drData("AccountNoBankCharge").ToString)
                        .AddWithValue("AccountNoTradeCreditorControl", drData("AccountNoTradeCreditorControl").ToString)
                        .AddWithValue("AccountNoPurchase", drData("AccountNoPurchase").ToString)
                        .AddWithValue("AccountNoPurchaseReturn", drData("AccountNoPurchaseReturn").ToString)
                        .AddWithValue("AccountNoPurchaseTax", drData("AccountNoPurchaseTax").ToString)
                        .AddWithValue("AccountNoPurchaseDiscount", drData("AccountNoPurchaseDiscount").ToString)
                        ' The sales-side round-cent account is sent here; the purchase-side one is
                        ' a separate parameter further down.
                        .AddWithValue("AccountNoRoundCent", drData("AccountNoRoundCent").ToString)
                        .AddWithValue("AccountNoGainOnExchange", drData("AccountNoGainOnExchange").ToString)
                        .AddWithValue("AccountNoLossOnExchange", drData("AccountNoLossOnExchange").ToString)
                        .AddWithValue("AccountNoOtherBalance", drData("AccountNoOtherBalance").ToString)
                        .AddWithValue("AccountNoSalesCashCollect", drData("AccountNoSalesCashCollect").ToString)
                        ' The GST accounts from here down are copied one-to-one by name, so the
                        ' local procedure must declare a parameter for each name.
                        .AddWithValue("AccountNoServiceChargeGST", drData("AccountNoServiceChargeGST").ToString)
                        .AddWithValue("AccountNoGSTDeposit", drData("AccountNoGSTDeposit").ToString)
                        .AddWithValue("AccountNoGSTInputControl", drData("AccountNoGSTInputControl").ToString)
                        .AddWithValue("AccountNoGSTOutputControl", drData("AccountNoGSTOutputControl").ToString)
                        .AddWithValue("AccountNoGSTInputBadDebtControl", drData("AccountNoGSTInputBadDebtControl").ToString)
                        .AddWithValue("AccountNoGSTOutputBadDebtControl", drData("AccountNoGSTOutputBadDebtControl").ToString)
                        .AddWithValue("AccountNoGSTReceivable", drData("AccountNoGSTReceivable").ToString)
                        .AddWithValue("AccountNoGSTPayable", drData("AccountNoGSTPayable").ToString)
                        .AddWithValue("AccountNoTradeDebtorBadDebtControl", drData("AccountNoTradeDebtorBadDebtControl").ToString)
                        .AddWithValue("AccountNoTradeCreditorBadDebtControl", drData("AccountNoTradeCreditorBadDebtControl").ToString)
                        ' The bad-debt account is separate from the two trade bad-debt control
                        ' accounts sent just above it.
                        .AddWithValue("AccountNoBadDebt", drData("AccountNoBadDebt").ToString)
                        .AddWithValue("AccountNoPurchaseRoundCent", drData("AccountNoPurchaseRoundCent").ToString)
                        .AddWithValue("AccountNoGiftRuleGST", drData("AccountNoGiftRuleGST").ToString)
                        .AddWithValue("AccountNoDeferredGSTInput", drData("AccountNoDeferredGSTInput").ToString)
                        .AddWithValue("AccountNoGSTExpenses", drData("AccountNoGSTExpenses").ToString)
                        .AddWithValue("AccountNoGSTNoClaimedExpenses", drData("AccountNoGSTNoClaimedExpenses").ToString)
                        '----------- SVT SST Parameters ------------
                        .AddWithValue("AccountNoSVTOutputControl", drData("AccountNoSVTOutputControl").ToString)
                        ' SLT output control is sent alongside the SVT accounts, and both have
                        ' their own payable and receivable accounts below.
                        .AddWithValue("AccountNoSLTOutputControl", drData("AccountNoSLTOutputControl").ToString)
                        .AddWithValue("AccountNoServiceChargeSVT", drData("AccountNoServiceChargeSVT").ToString)
                        .AddWithValue("AccountNoSVTPayable", drData("AccountNoSVTPayable").ToString)
                        .AddWithValue("AccountNoSVTReceivable", drData("AccountNoSVTReceivable").ToString)
                        .AddWithValue("AccountNoSLTPayable", drData("AccountNoSLTPayable").ToString)
                        .AddWithValue("AccountNoSLTReceivable", drData("AccountNoSLTReceivable").ToString)
                        '----------- SVT SST Parameters ------------
                        .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                        ' The user recorded locally is the source row's EditBy. If EditBy is null,
                        ' AcUserID becomes an empty string.
                        .AddWithValue("AcUserID", drData("EditBy").ToString)
                    End With
                    ' Commits this row on its own; no transaction ties the rows together.
                    SqlComm.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ' An exception from any row stops the rest, but rows already saved are kept.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlCon.Close()
            SqlConParent.Close()
        End Try
    End Sub
End Class
