' Copies account fixed-asset link records from the parent database into the local branch database.
' DoSyncData works in two phases. First it fills an in-memory DataTable from a parent stored
' procedure. Then it replays each row through a local add-or-update procedure, writing the branch
' company ID in place of the parent's. Each phase catches its own exceptions, sets SyncStatus to
' Failed and appends the message to SyncErrorLog, so a failed fetch does not stop the write phase
' from running over whatever the table holds.
Imports System.Data.SqlClient

Public Class SyncAcAccountFixedAssetLink
    Inherits SmartSyncBase

    Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        ' Only forwards to the base implementation; this class adds nothing here.
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New()
        ' Tags this instance with the fixed-asset-link sync ID before any sync runs.
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.AccountFixAssetLink
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtData As New DataTable
        Dim strSessionID As String = Guid.NewGuid.ToString
        Dim strParentAcCompanyID As String
        ' The fetch is scoped to the parent company, while each write below uses
        ' BranchAcCompanyID, so the records are re-homed under the branch.
        strParentAcCompanyID = GetParentCompanyID()

        Dim SqlConParent As New SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            SqlConParent.Open()
            Using SqlDA As New SqlDataAdapter("pfSyncIMSAcAccountFixedAssetLinkSelect", SqlConParent)
                SqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is in seconds: 600 allows up to ten minutes for the parent query.
                SqlDA.SelectCommand.CommandTimeout = 600
                With SqlDA.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketSubCompID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcCompanyID", strParentAcCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                End With
                SqlDA.Fill(dtData)
            End Using
        Catch ex As Exception
            ' The exception is logged and not rethrown, so control still reaches the local save
            ' below with dtData possibly empty.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlConParent.Close()
        End Try

        'save to local db

        Dim SqlCon As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Account Fixed Asset Link...")
            Dim intShowRecord As Integer = 0
            Dim intTotalRow As Integer = dtData.Rows.Count
            ' With N rows the bar runs from 0 to N, one step per row; with 0 rows the loop body
            ' never runs and only the bar reset and first progress text happen.
            pbarMaster.Properties.Maximum = intTotalRow
            pbarMaster.Position = 0

            SqlCon.Open()
            SqlConParent.Open()

            For Each drData As DataRow In dtData.Rows
                intShowRecord += 1
                SetProgressText(String.Format("Sync Account Fixed Asset Link [{0} / {1}]...", intShowRecord.ToString, intTotalRow.ToString))
                pbarMaster.Position += 1
                ' Lets the form repaint the progress text and bar between rows, because this loop
                ' runs on the calling thread.
                Application.DoEvents()

                ' Each row gets its own command on the one open local connection, and no
                ' transaction wraps them, so rows written before a failure stay written.
                Using SqlComm As New SqlCommand("pfSyncIMSAcAccountFixedAssetLinkAddNewUpdateExists", SqlCon)
                    SqlComm.CommandType = Data.CommandType.StoredProcedure
                    SqlComm.CommandTimeout = 600
                    With SqlComm.Parameters
                        .AddWithValue("AcAccountFixedAssetLinkID", drData("AcAccountFixedAssetLinkID").ToString)
                        .AddWithValue("AcAccountFixedAssetLinkDesc", drData("AcAccountFixedAssetLinkDesc").ToString)
                        .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                        .AddWithValue("AccountNoFixedAsset", drData("AccountNoFixedAsset").ToString)
                        .AddWithValue("AccountNoDeprnAccum", drData("AccountNoDeprnAccum").ToString)
                        .AddWithValue("CreateBy", drData("CreateBy").ToString)
                        ' Convert.ToDateTime and Convert.ToInt32 throw on DBNull, so a row lacking
                        ' CreateDate, EditDate or Stamp ends the loop at that row; text columns
                        ' instead turn a null into an empty string through ToString.
                        .AddWithValue("CreateDate", Convert.ToDateTime(drData("CreateDate")))
                        .AddWithValue("EditBy", drData("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(drData("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(drData("Stamp")))
                    End With
                    SqlComm.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ' Reaching here skips all remaining rows but does not undo earlier ones.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlCon.Close()
            SqlConParent.Close()
        End Try
    End Sub
End Class
