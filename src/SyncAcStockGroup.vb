' Copies stock group records from the parent database into the local database. DoSyncData fetches
' changed groups through a parent stored procedure into a DataTable. It then sends each row to a
' local procedure on one open connection while updating the progress text and the master progress
' bar. Errors mark SyncStatus as Failed and append to SyncErrorLog.
Imports System.Data.SqlClient

Public Class SyncAcStockGroup
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(ByVal paramAcDBConnection As AcDBConnection, ByVal paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Selects the StockGroup sync type for the base class.
        Me.AcClientSocketSyncID = SmartSyncBase.AcClientSocketSyncIDEnum.StockGroup

    End Sub

#Region "Sync Master Method (Specific)"

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim myDTStockGroup As New DataTable
        Dim myDBParent As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            myDBParent.Open()
            Using SqlDA As New SqlClient.SqlDataAdapter("pfSyncIMSAcStockGroupSelect", myDBParent)
                SqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlDA.SelectCommand.CommandTimeout = 600
                With SqlDA.SelectCommand.Parameters
                    ' The subsidiary ID goes in under the name AcClientSocketID; together with
                    ' IsUpdateOnly "Y" and the last sync date for this type it forms the whole
                    ' filter.
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With
                SqlDA.Fill(myDTStockGroup)
            End Using
        Catch ex As Exception
            ' No early return here: the write phase still runs on the rows filled so far and does
            ' nothing when the table is empty.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            myDBParent.Close()
        End Try

        Dim myDBLocal As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            Me.SetProgressText("Sync Stock Group...")

            Dim RowsProcessed As Integer = 0
            Dim RowsSum As Integer = myDTStockGroup.Rows.Count
            pbarMaster.Properties.Maximum = RowsSum
            pbarMaster.Position = 0

            myDBLocal.Open()
            For Each MyRow As DataRow In myDTStockGroup.Rows
                RowsProcessed += 1
                Me.SetProgressText(String.Format("Sync Stock Group [{0} / {1}]...", RowsProcessed.ToString, RowsSum.ToString))

                pbarMaster.Position += 1
                ' Processes pending window messages so progress updates show during the loop.
                Application.DoEvents()
                Using SQLCMD As New SqlClient.SqlCommand("pfSyncIMSAcStockGroupAddNewUpdateExists", myDBLocal)
                    SQLCMD.CommandType = CommandType.StoredProcedure
                    SQLCMD.CommandTimeout = 600

                    With SQLCMD.Parameters
                        .AddWithValue("AcStockGroupID", MyRow("AcStockGroupID").ToString)
                        .AddWithValue("AcStockGroupDesc", MyRow("AcStockGroupDesc").ToString)
                        .AddWithValue("CreateBy", MyRow("CreateBy").ToString)
                        ' DBNull in CreateDate, EditDate or Stamp makes the conversion throw and
                        ' ends the loop, while null matrix and text columns become empty strings.
                        .AddWithValue("CreateDate", Convert.ToDateTime(MyRow("CreateDate")))
                        .AddWithValue("EditBy", MyRow("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(MyRow("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(MyRow("Stamp")))
                        .AddWithValue("MatrixGroupStockID", MyRow("MatrixGroupStockID").ToString)
                        .AddWithValue("MatrixGroupBarcode", MyRow("MatrixGroupBarcode").ToString)

                    End With

                    ' No transaction wraps the loop, so rows written before an error are kept.
                    SQLCMD.ExecuteNonQuery()
                End Using
            Next

        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

            Exit Sub
        Finally
            myDBLocal.Close()
        End Try

    End Sub


#End Region
End Class
