' Copies stock GL posting records from the parent database into this connection's own database in
' two phases. The first phase calls a selecting stored procedure on the parent connection,
' filtered by sub-company, parent company and the last sync date, and buffers the result in a
' DataTable. The second phase opens the local connection and calls an add-or-update procedure once
' per buffered row, moving the progress bar as it goes. A failure in either phase is recorded in
' SyncStatus and SyncErrorLog rather than thrown to the caller.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Public Class SyncAcStockGLPosting
    Inherits SmartSyncBase
    Public Overrides Sub RunProcess(paramAcDBConnection As DynamodLibrary.AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' Marks this job as the stock GL posting sync for the shared base class.
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockGLPosting
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' If the fetch fails, this table stays empty, so the write phase loops zero times and
        ' shows a total of 0.
        Dim dt As New DataTable
        Dim SyncDateJoin As String = Guid.NewGuid.ToString
        ' The parent company ID only filters the read; the write below uses the branch company ID
        ' instead.
        Dim myCompanyID As String = GetParentCompanyID()
        Dim MyConn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            MyConn.Open()
            Using myadp As New SqlClient.SqlDataAdapter("pfSyncIMSAcStockGLPostingSelect", MyConn)
                myadp.SelectCommand.CommandType = CommandType.StoredProcedure
                myadp.SelectCommand.CommandTimeout = 600
                With myadp.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketSubCompID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcCompanyID", myCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                End With
                myadp.Fill(dt)
            End Using
        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            MyConn.Close()
        End Try

        Dim MyConn1 As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Stock GL Posting...")
            Dim numLoop As Integer = 0
            Dim total As Integer = dt.Rows.Count
            ' With 3 rows, Maximum is 3 and each pass moves Position to 1, 2 and then 3, while the
            ' text reads [1 / 3] through [3 / 3].
            pbarMaster.Properties.Maximum = total
            pbarMaster.Position = 0
            MyConn1.Open()
            For Each row As DataRow In dt.Rows
                numLoop += 1
                SetProgressText(String.Format("Sync Stock GL Posting [{0} / {1}]...", numLoop.ToString, total.ToString))

                pbarMaster.Position += 1
                ' The loop runs on the calling thread, so this lets the form repaint and handle
                ' input between rows.
                Application.DoEvents()
                Using myCmd As New SqlClient.SqlCommand("pfSyncIMSAcStockGLPostingAddNewUpdateExists", MyConn1)
                    myCmd.CommandType = CommandType.StoredProcedure
                    myCmd.CommandTimeout = 600
                    With myCmd.Parameters
                        .AddWithValue("AcStockGLPostingGUID", row("AcStockGLPostingGUID").ToString)
                        ' The row's own company value is not forwarded, so every record is written
                        ' under the branch company ID.
                        .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                        .AddWithValue("AcStockGLPostingID", row("AcStockGLPostingID").ToString)
                        .AddWithValue("AcStockGLPostingDesc", row("AcStockGLPostingDesc").ToString)
                        .AddWithValue("AccountNoSales", row("AccountNoSales").ToString)
                        .AddWithValue("AccountNoSalesReturn", row("AccountNoSalesReturn").ToString)
                        .AddWithValue("AccountNoPurchase", row("AccountNoPurchase").ToString)
                        .AddWithValue("AccountNoPurchaseReturn", row("AccountNoPurchaseReturn").ToString)
                        .AddWithValue("CreateBy", row("CreateBy").ToString)
                        ' Convert.ToDateTime throws on a DBNull date, and that exception skips
                        ' every remaining row.
                        .AddWithValue("CreateDate", Convert.ToDateTime(row("CreateDate")))
                        .AddWithValue("EditBy", row("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(row("EditDate")))
                        .AddWithValue("AccountNoSalesDiscount", row("AccountNoSalesDiscount").ToString)
                        .AddWithValue("AccountNoPurchaseDiscount", row("AccountNoPurchaseDiscount").ToString)
                    End With
                    ' Each row is committed on its own with no transaction, so rows written before
                    ' a failure stay written.
                    myCmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            MyConn1.Close()
        End Try

    End Sub
End Class
