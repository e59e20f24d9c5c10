' Copies account departments from the parent database into the branch database, in the same two
' phases as the account chart sync. Rows from a parent-side procedure are read into a table and
' that connection is closed. Each row is then passed to a branch-side procedure under the branch's
' company ID, and the progress bar and label are advanced per row. A failure in either phase sets
' the status to Failed and appends its message to SyncErrorLog.
Imports System.Data.SqlClient

Public Class SyncAcAccountDepartment
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Sub New()
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.AccountDepartment
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtParent As New DataTable
        Dim guidNo As String = Guid.NewGuid.ToString
        Dim strParentCompanyID As String = GetParentCompanyID()

        ' Open connection to parent
        Dim parentCn As New SqlConnection(Me.myDBConnection.ParentDBConnectionString)
        Try
            parentCn.Open()

            ' Retrieve IMS Account Department.
            Using da As New SqlClient.SqlDataAdapter("pfSyncIMSAcAccountDepartmentSelect", parentCn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                With da.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketSubCompID", Me.myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcCompanyID", strParentCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With
                da.Fill(dtParent)
            End Using
        Catch ex As Exception
            ' After a failed read, dtParent stays empty, so the loop below writes nothing while
            ' the status already shows Failed.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            parentCn.Close()
        End Try

        ' Open connection to child
        Dim cn As New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            Call SetProgressText("Sync Account Department...")

            Dim intCount As Integer = 0 : Dim intTotalRows As Integer = dtParent.Rows.Count
            ' Requires pbarMaster to be assigned; otherwise the catch marks the sync Failed before
            ' any row is written.
            pbarMaster.Properties.Maximum = intTotalRows : pbarMaster.Position = 0
            cn.Open()
            parentCn.Open()

            For Each dr As DataRow In dtParent.Rows
                intCount = intCount + 1
                Call SetProgressText(String.Format("Sync Account Department [{0} / {1}]...", intCount.ToString, intTotalRows.ToString))
                Me.pbarMaster.Position += 1 : Application.DoEvents()

                Using cmd As New SqlCommand("pfSyncIMSAcAccountDepartmentAddNewUpdateExists", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600
                    With cmd.Parameters
                        .AddWithValue("AcAccountDepartmentID", dr.Item("AcAccountDepartmentID").ToString)
                        .AddWithValue("AcAccountDepartmentDesc", dr.Item("AcAccountDepartmentDesc").ToString)
                        ' Every row is written under the branch's own company ID rather than the
                        ' parent's.
                        .AddWithValue("AcCompanyID", Me.myDBConnection.BranchAcCompanyID)
                        .AddWithValue("CreateBy", dr.Item("CreateBy").ToString)
                        ' A null date or Stamp makes Convert throw, which stops the loop through
                        ' the catch and keeps the rows already written.
                        .AddWithValue("CreateDate", Convert.ToDateTime(dr.Item("CreateDate")))
                        .AddWithValue("EditBy", dr.Item("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(dr.Item("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(dr.Item("Stamp")))
                    End With
                    cmd.ExecuteNonQuery()
                End Using

            Next

        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            cn.Close()
            parentCn.Close()
        End Try

    End Sub


End Class
