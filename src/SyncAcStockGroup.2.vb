' Copies stock group records from the parent database into this connection's own database. A
' stored procedure on the parent connection selects rows for this sub-company and the last sync
' date into a DataTable. Then one add-or-update procedure call per row writes them locally, with
' progress shown as a count. Errors from either phase set SyncStatus to Failed and append to
' SyncErrorLog without stopping the method.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports DynamodLibrary

Public Class SyncAcStockGroup
    Inherits SmartSyncBase
    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockGroup
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dt As New DataTable
        Dim MyConn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            MyConn.Open()
            Using myadp As New SqlClient.SqlDataAdapter("pfSyncIMSAcStockGroupSelect", MyConn)
                myadp.SelectCommand.CommandType = CommandType.StoredProcedure
                myadp.SelectCommand.CommandTimeout = 600
                With myadp.SelectCommand.Parameters
                    ' The sub-company ID is sent under the AcClientSocketID parameter name.
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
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
            SetProgressText("Sync Stock Group...")
            Dim numLoop As Integer = 0
            Dim total As Integer = dt.Rows.Count
            ' The bar's Maximum matches the row count, so for 3 rows Position ends at exactly 3.
            pbarMaster.Properties.Maximum = total
            pbarMaster.Position = 0
            MyConn1.Open()
            For Each row As DataRow In dt.Rows
                numLoop += 1
                SetProgressText(String.Format("Sync Stock Group [{0} / {1}]...", numLoop.ToString, total.ToString))

                pbarMaster.Position += 1
                ' Keeps the form responsive while the loop blocks the calling thread.
                Application.DoEvents()
                Using myCmd As New SqlClient.SqlCommand("pfSyncIMSAcStockGroupAddNewUpdateExists", MyConn1)
                    myCmd.CommandType = CommandType.StoredProcedure
                    myCmd.CommandTimeout = 600
                    With myCmd.Parameters
                        ' No company ID is passed to this procedure, unlike the GL posting sync.
                        .AddWithValue("AcStockGroupID", row("AcStockGroupID").ToString)
                        .AddWithValue("AcStockGroupDesc", row("AcStockGroupDesc").ToString)
                        .AddWithValue("CreateBy", row("CreateBy").ToString)
                        .AddWithValue("CreateDate", Convert.ToDateTime(row("CreateDate")))
                        .AddWithValue("EditBy", row("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(row("EditDate")))
                        ' DBNull or non-integer Stamp values make Convert.ToInt32 throw, which
                        ' ends the loop for the rest of the rows.
                        .AddWithValue("Stamp", Convert.ToInt32(row("Stamp")))
                        .AddWithValue("MatrixGroupStockID", row("MatrixGroupStockID").ToString)
                        .AddWithValue("MatrixGroupBarcode", row("MatrixGroupBarcode").ToString)
                    End With
                    ' There is no transaction, so rows already written are kept if a later row
                    ' fails.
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
