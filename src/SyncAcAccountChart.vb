' Copies the account chart from the parent database into the branch database, as one sync step
' built on SmartSyncBase. DoSyncData first runs the base DoSyncData. It then reads the rows
' returned by a parent-side procedure into a table and closes that connection. Finally it passes
' each row to a branch-side procedure, putting the branch's company ID in place of the parent's
' and advancing the progress bar. A failure in either phase marks the sync Failed and appends its
' message to SyncErrorLog.
Imports System.Data.SqlClient

Public Class SyncAcAccountChart
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Each sync class sets its own AcClientSocketSyncID in the constructor, so the value is in
    ''' place before RunProcess is called.
    ''' </summary>
    Sub New()
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.AccountChart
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

            ' Retrieve IMS Account Chart.
            Using da As New SqlClient.SqlDataAdapter("pfSyncIMSAcAccountChartSelect", parentCn)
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
            ' After a failed read, dtParent stays empty, so the branch loop below writes nothing,
            ' while the status already shows Failed.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            parentCn.Close()
        End Try

        ' Open connection to child
        Dim cn As New SqlConnection(Me.myDBConnection.DBConnectionString)
        Try
            Call SetProgressText("Sync Account Chart...")

            Dim intCount As Integer = 0 : Dim intTotalRows As Integer = dtParent.Rows.Count
            ' pbarMaster is used without a Nothing check, so it must be assigned before
            ' RunProcess; otherwise this line throws and the catch marks the sync Failed before
            ' any row is written.
            pbarMaster.Properties.Maximum = intTotalRows : pbarMaster.Position = 0
            cn.Open()
            parentCn.Open()

            For Each dr As DataRow In dtParent.Rows
                intCount = intCount + 1
                Call SetProgressText(String.Format("Sync Account Chart [{0} / {1}]...", intCount.ToString, intTotalRows.ToString))
                Me.pbarMaster.Position += 1 : Application.DoEvents()

                Using cmd As New SqlCommand("pfSyncIMSAcAccountChartAddNewUpdateExists", cn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600
                    With cmd.Parameters
                        .AddWithValue("AcAccountChartID", dr.Item("AcAccountChartID").ToString)
                        ' The parent row's company ID is not copied; every row is written under
                        ' the branch's own company ID.
                        .AddWithValue("AcCompanyID", Me.myDBConnection.BranchAcCompanyID)
                        .AddWithValue("AccountNo", dr.Item("AccountNo").ToString)
                        .AddWithValue("AccountDesc", dr.Item("AccountDesc").ToString)
                        .AddWithValue("ParentAccountNo", dr.Item("ParentAccountNo").ToString)
                        .AddWithValue("AcAccountTypeID", dr.Item("AcAccountTypeID").ToString)
                        .AddWithValue("AcAccountSpecialTypeID", dr.Item("AcAccountSpecialTypeID").ToString)
                        ' Text columns become empty strings when null, but Convert throws on a
                        ' null in NodeOrderNo, the two dates or Stamp. That ends the loop through
                        ' the catch, keeping the rows already written.
                        .AddWithValue("NodeOrderNo", Convert.ToDecimal(dr.Item("NodeOrderNo")))
                        .AddWithValue("CreateBy", dr.Item("CreateBy").ToString)
                        .AddWithValue("CreateDate", Convert.ToDateTime(dr.Item("CreateDate")))
                        .AddWithValue("EditBy", dr.Item("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(dr.Item("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(dr.Item("Stamp")))
                        .AddWithValue("AcTaxID", dr.Item("AcTaxID").ToString)
                        .AddWithValue("AcCurrencyID", dr.Item("AcCurrencyID").ToString)
                        .AddWithValue("AcTaxIDSST", dr.Item("AcTaxIDSST").ToString)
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
