' Syncs per-customer company settings, namely the trade debtor control and bad-debt control
' account numbers, from the parent database into the local branch database. DoSyncData fills a
' DataTable from a parent select procedure, then calls a local add-or-update procedure once per
' row with the customer ID, both account numbers, audit fields and the branch company ID. Each
' phase traps its own exceptions, logging them to SyncErrorLog and setting SyncStatus to Failed,
' so the save phase runs even after a failed fetch.
Imports System.Data.SqlClient

Public Class SyncAcCusCompanySetting
    Inherits SmartSyncBase

    Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        ' Just forwards to the base class.
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub
    Public Sub New()
        MyBase.New()
        ' Identifies this instance as the customer company setting sync.
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcCusCompanySetting
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtData As New DataTable
        Dim strParentAcCompanyID As String
        ' Used to scope the parent query; rows are written locally under BranchAcCompanyID
        ' instead.
        strParentAcCompanyID = GetParentCompanyID()

        Dim SqlConParent As New SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            SqlConParent.Open()
            Using SqlDA As New SqlDataAdapter("pfSyncIMSAcCusCompanySettingSelect", SqlConParent)
                SqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlDA.SelectCommand.CommandTimeout = 600
                With SqlDA.SelectCommand.Parameters
                    ' The parent procedure's parameter here is named AcClientSocketID, yet it is
                    ' given the sub-company ID, the same value the other syncs pass as
                    ' AcClientSocketSubCompID.
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcCompanyID", strParentAcCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The last sync date for this type goes in with IsUpdateOnly "Y"; any
                    ' filtering on them is done by the procedure.
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                End With
                SqlDA.Fill(dtData)
            End Using
        Catch ex As Exception
            ' Not rethrown, so control continues to the local save with whatever dtData holds,
            ' which may be nothing.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlConParent.Close()
        End Try

        'save to local db

        Dim SqlCon As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Customer Trade Debtor Control Account...")
            Dim intShowRecord As Integer = 0
            Dim intTotalRow As Integer = dtData.Rows.Count
            ' The bar tracks rows one-to-one: for 4 rows, Maximum is 4 and Position steps from 1
            ' to 4.
            pbarMaster.Properties.Maximum = intTotalRow
            pbarMaster.Position = 0

            ' The parent connection is not reopened in this phase, so the Finally block below
            ' closes only the local connection.
            SqlCon.Open()
            For Each drData As DataRow In dtData.Rows
                intShowRecord += 1
                SetProgressText(String.Format("Sync Customer Trade Debtor Control Account [{0} / {1}]...", intShowRecord.ToString, intTotalRow.ToString))
                pbarMaster.Position += 1
                ' Keeps the UI responsive and repainting while the loop runs on the calling
                ' thread.
                Application.DoEvents()
                ' One command per row on the open local connection, with no transaction, so each
                ' row is committed as it is sent.
                Using SqlComm As New SqlCommand("pfSyncIMSAcCusCompanySettingAddNewUpdateExists", SqlCon)
                    SqlComm.CommandType = Data.CommandType.StoredProcedure
                    SqlComm.CommandTimeout = 600
                    With SqlComm.Parameters
                        .AddWithValue("AcCusCompanySettingID", drData("AcCusCompanySettingID").ToString)
                        ' Ties the setting to a customer; a null customer ID arrives as an empty
                        ' string through ToString.
                        .AddWithValue("AcCustomerID", drData("AcCustomerID").ToString)
                        .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                        .AddWithValue("AccountNoTradeDebtorControl", drData("AccountNoTradeDebtorControl").ToString)
                        .AddWithValue("AccountNoTradeDebtorBadDebtControl", drData("AccountNoTradeDebtorBadDebtControl").ToString)
                        .AddWithValue("CreateBy", drData("CreateBy").ToString)
                        ' DBNull in CreateDate, EditDate or Stamp makes Convert throw, which ends
                        ' the loop at that row.
                        .AddWithValue("CreateDate", Convert.ToDateTime(drData("CreateDate")))
                        .AddWithValue("EditBy", drData("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(drData("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(drData("Stamp")))
                    End With
                    SqlComm.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ' Rows written before the failure remain; the rest are skipped until the next sync.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlCon.Close()
        End Try
    End Sub
End Class
