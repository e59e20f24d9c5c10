' Pulls account job records from the parent database and writes them into the local branch
' database. DoSyncData first fills a DataTable from a parent stored procedure, using the parent
' company ID and the last sync date for this sync type. It then calls a local add-or-update
' procedure once per row, substituting the branch company ID. Both phases log failures to
' SyncErrorLog and set SyncStatus to Failed without rethrowing.
Imports System.Data.SqlClient

Public Class SyncAcAccountJob
    Inherits SmartSyncBase

    Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        ' Only passes through to the base implementation.
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New()
        ' Marks this instance as the account job sync.
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.AccountJob
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtData As New DataTable
        Dim strSessionID As String = Guid.NewGuid.ToString
        Dim strParentAcCompanyID As String
        ' Used only for the parent query; the local write uses the branch company ID instead.
        strParentAcCompanyID = GetParentCompanyID()

        Dim SqlConParent As New SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            SqlConParent.Open()
            Using SqlDA As New SqlDataAdapter("pfSyncIMSAcAccountJobSelect", SqlConParent)
                SqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlDA.SelectCommand.CommandTimeout = 600
                With SqlDA.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketSubCompID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcCompanyID", strParentAcCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The cut-off comes from GetLastSyncDateByType and is sent together with
                    ' IsUpdateOnly set to "Y".
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                End With
                SqlDA.Fill(dtData)
            End Using
        Catch ex As Exception
            ' The failure is recorded, but the method goes on to the save phase. If no rows were
            ' filled, that phase only resets the progress bar.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlConParent.Close()
        End Try

        'save to local db

        Dim SqlCon As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Account Job...")
            Dim intShowRecord As Integer = 0
            Dim intTotalRow As Integer = dtData.Rows.Count
            ' The bar's maximum equals the row count: for 5 rows it is set to 5, and each pass
            ' adds 1 until Position reaches 5.
            pbarMaster.Properties.Maximum = intTotalRow
            pbarMaster.Position = 0

            SqlCon.Open()
            SqlConParent.Open()

            For Each drData As DataRow In dtData.Rows
                intShowRecord += 1
                ' The counter is 1-based, so the first row shows "[1 / N]" and the last shows "[N
                ' / N]".
                SetProgressText(String.Format("Sync Account Job [{0} / {1}]...", intShowRecord.ToString, intTotalRow.ToString))
                pbarMaster.Position += 1
                Application.DoEvents()

                ' Each job row is written by its own command on the shared local connection, with
                ' no enclosing transaction.
                Using SqlComm As New SqlCommand("pfSyncIMSAcAccountJobAddNewUpdateExists", SqlCon)
                    SqlComm.CommandType = Data.CommandType.StoredProcedure
                    SqlComm.CommandTimeout = 600
                    With SqlComm.Parameters
                        .AddWithValue("AcAccountJobID", drData("AcAccountJobID").ToString)
                        .AddWithValue("AcAccountJobDesc", drData("AcAccountJobDesc").ToString)
                        .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                        .AddWithValue("CreateBy", drData("CreateBy").ToString)
                        ' A DBNull date or stamp makes Convert throw here, which jumps to the
                        ' catch below and leaves later rows unwritten.
                        .AddWithValue("CreateDate", Convert.ToDateTime(drData("CreateDate")))
                        .AddWithValue("EditBy", drData("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(drData("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(drData("Stamp")))
                    End With
                    SqlComm.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ' Rows already sent before the error remain in the local database.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlCon.Close()
            SqlConParent.Close()
        End Try
    End Sub
End Class
