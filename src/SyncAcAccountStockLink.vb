' Brings account stock link records from the parent database into the local branch database.
' DoSyncData reads the parent rows into a DataTable through a select procedure. It then sends each
' row to a local add-or-update procedure, replacing the company ID with the branch's. Each row
' carries three account numbers, for stock open, close and balance, along with audit fields.
' Errors in either phase are appended to SyncErrorLog and flip SyncStatus to Failed, and the
' method carries on rather than throwing.
Imports System.Data.SqlClient

Public Class SyncAcAccountStockLink
    Inherits SmartSyncBase

    Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        ' Passes the call straight to the base class.
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New()
        ' Identifies this instance as the account stock link sync.
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.AccountStockLink
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtData As New DataTable
        Dim strSessionID As String = Guid.NewGuid.ToString
        Dim strParentAcCompanyID As String
        ' This company ID scopes the parent fetch only; rows are saved locally under
        ' BranchAcCompanyID.
        strParentAcCompanyID = GetParentCompanyID()

        Dim SqlConParent As New SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            SqlConParent.Open()
            Using SqlDA As New SqlDataAdapter("pfSyncIMSAcAccountStockLinkSelect", SqlConParent)
                SqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlDA.SelectCommand.CommandTimeout = 600
                With SqlDA.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketSubCompID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcCompanyID", strParentAcCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The value returned by GetLastSyncDateByType is passed with IsUpdateOnly "Y";
                    ' how they filter rows is up to the procedure.
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                End With
                SqlDA.Fill(dtData)
            End Using
        Catch ex As Exception
            ' Logging without rethrowing lets execution fall through to the local save, which then
            ' works on whatever dtData holds.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlConParent.Close()
        End Try

        'save to local db

        Dim SqlCon As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Account Stock Link...")
            Dim intShowRecord As Integer = 0
            Dim intTotalRow As Integer = dtData.Rows.Count
            ' Maximum tracks the row count, so the bar fills one step per row and a zero-row fetch
            ' leaves it at 0 of 0.
            pbarMaster.Properties.Maximum = intTotalRow
            pbarMaster.Position = 0

            SqlCon.Open()
            SqlConParent.Open()

            For Each drData As DataRow In dtData.Rows
                intShowRecord += 1
                SetProgressText(String.Format("Sync Account Stock Link [{0} / {1}]...", intShowRecord.ToString, intTotalRow.ToString))
                pbarMaster.Position += 1
                ' Pumps pending window messages so the progress label and bar update while this
                ' loop keeps the thread busy.
                Application.DoEvents()

                ' A fresh command per row reuses the one open local connection; without a
                ' transaction, each row commits on its own.
                Using SqlComm As New SqlCommand("pfSyncIMSAcAccountStockLinkAddNewUpdateExists", SqlCon)
                    SqlComm.CommandType = Data.CommandType.StoredProcedure
                    SqlComm.CommandTimeout = 600
                    With SqlComm.Parameters
                        .AddWithValue("AcAccountStockLinkID", drData("AcAccountStockLinkID").ToString)
                        .AddWithValue("AcAccountStockLinkDesc", drData("AcAccountStockLinkDesc").ToString)
                        .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                        ' The three stock account numbers are sent as strings, and a null column
                        ' becomes an empty string through ToString.
                        .AddWithValue("AccountNoStockOpen", drData("AccountNoStockOpen").ToString)
                        .AddWithValue("AccountNoStockClose", drData("AccountNoStockClose").ToString)
                        .AddWithValue("AccountNoStockBalance", drData("AccountNoStockBalance").ToString)
                        .AddWithValue("CreateBy", drData("CreateBy").ToString)
                        ' Null CreateDate, EditDate or Stamp values throw in Convert, and that
                        ' ends the loop for every remaining row.
                        .AddWithValue("CreateDate", Convert.ToDateTime(drData("CreateDate")))
                        .AddWithValue("EditBy", drData("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(drData("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(drData("Stamp")))
                    End With
                    SqlComm.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ' Earlier rows stay saved; only the failing row and those after it are skipped.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlCon.Close()
            SqlConParent.Close()
        End Try
    End Sub
End Class
