' Copies stock department records from the parent database into the local database, but only when
' the local schema has the AcStockDepartment table and the AcStockCompany.AcStockDepartmentID
' column. DoSyncData works in three phases, each on its own connection. First it probes the local
' schema. Then it fetches changed rows from the parent through a stored procedure. Last, it writes
' them row by row into the local database through a second stored procedure. Any failure sets
' SyncStatus to Failed and appends the message to SyncErrorLog, and progress text and the master
' progress bar advance once per row.
Imports System.Data.SqlClient

Public Class SyncAcStockDepartment
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(ByVal paramAcDBConnection As AcDBConnection, ByVal paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Tags this instance with the StockDepartment sync type for the base class.
        Me.AcClientSocketSyncID = SmartSyncBase.AcClientSocketSyncIDEnum.StockDepartment


    End Sub

#Region "Sync Master Method (Specific)"

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim IsStockDepartmentSchemaExist As Boolean = False


        Dim myDBLocal As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            myDBLocal.Open()
            ' Yields 1 only when both the table and the column exist; a missing table or a missing
            ' column each gives 0, and the sync is then skipped instead of attempted.
            Dim SQLString As String = "SELECT CASE WHEN OBJECT_ID('AcStockDepartment') IS NOT NULL AND COL_LENGTH('AcStockCompany','AcStockDepartmentID') IS NOT NULL THEN 1 ELSE 0 END"
            Using SQLCmd As New SqlCommand(SQLString, myDBLocal)
                SQLCmd.CommandType = CommandType.Text
                IsStockDepartmentSchemaExist = Convert.ToInt32(SQLCmd.ExecuteScalar) = 1
            End Using
        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

            ' A failed probe ends the run here, so nothing is fetched from the parent.
            Exit Sub
        Finally
            myDBLocal.Close()
        End Try

        If IsStockDepartmentSchemaExist = False Then
            Me.SetProgressText("Skip Sync Stock Department (subsidiary has no AcStockDepartment schema)...")
            Exit Sub
        End If


        Dim myDTStockDepartment As New DataTable
        Dim myDBParent As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            myDBParent.Open()
            Using SqlDA As New SqlClient.SqlDataAdapter("pfSyncIMSAcStockDepartmentSelect", myDBParent)
                SqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlDA.SelectCommand.CommandTimeout = 600
                With SqlDA.SelectCommand.Parameters
                    ' The subsidiary ID, the flag "Y" and the last sync date for this sync type
                    ' are the only filters sent to the selecting procedure.
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With
                SqlDA.Fill(myDTStockDepartment)
            End Using
        Catch ex As Exception
            ' Unlike the probe, a fetch failure does not return: the write phase still runs over
            ' whatever rows the table holds, which is none if Fill never started.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            myDBParent.Close()
        End Try

        Dim myDBLocalSync As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            Me.SetProgressText("Sync Stock Department...")

            Dim RowsProcessed As Integer = 0
            Dim RowsSum As Integer = myDTStockDepartment.Rows.Count
            ' The bar's range equals the row count, so Position reaches Maximum on the last row;
            ' for 3 rows the text runs [1 / 3], [2 / 3], [3 / 3].
            pbarMaster.Properties.Maximum = RowsSum
            pbarMaster.Position = 0

            myDBLocalSync.Open()
            For Each MyRow As DataRow In myDTStockDepartment.Rows
                RowsProcessed += 1
                Me.SetProgressText(String.Format("Sync Stock Department [{0} / {1}]...", RowsProcessed.ToString, RowsSum.ToString))

                pbarMaster.Position += 1
                ' Processes pending window messages so progress updates appear during the loop.
                Application.DoEvents()
                Using SQLCMD As New SqlClient.SqlCommand("pfSyncIMSAcStockDepartmentAddNewUpdateExists", myDBLocalSync)
                    SQLCMD.CommandType = CommandType.StoredProcedure
                    SQLCMD.CommandTimeout = 600

                    With SQLCMD.Parameters
                        ' Columns passed through ToString turn DBNull into an empty string, while
                        ' the node description, create/edit and level-2 parent columns are passed
                        ' as raw objects, so their nulls reach the procedure as DBNull.
                        .AddWithValue("AcStockDepartmentID", MyRow("AcStockDepartmentID").ToString)
                        .AddWithValue("AcStockDepartmentDesc", MyRow("AcStockDepartmentDesc").ToString)
                        .AddWithValue("AcStockDepartmentIDParentID", MyRow("AcStockDepartmentIDParentID").ToString)
                        .AddWithValue("IsActive", MyRow("IsActive").ToString)
                        ' Convert.ToDecimal and Convert.ToInt32 throw on DBNull, so a null
                        ' NodeOrderNo, NodeLevel or Stamp stops the loop at that row.
                        .AddWithValue("NodeOrderNo", Convert.ToDecimal(MyRow("NodeOrderNo")))
                        .AddWithValue("NodeLevel", Convert.ToInt32(MyRow("NodeLevel")))
                        .AddWithValue("NodeLevelType", MyRow("NodeLevelType").ToString)
                        .AddWithValue("NodeLevelDescription", MyRow("NodeLevelDescription"))
                        .AddWithValue("NodeLevelFullDescription", MyRow("NodeLevelFullDescription"))
                        .AddWithValue("CreateBy", MyRow("CreateBy"))
                        .AddWithValue("CreateDate", MyRow("CreateDate"))
                        .AddWithValue("EditBy", MyRow("EditBy"))
                        .AddWithValue("EditDate", MyRow("EditDate"))
                        .AddWithValue("Stamp", Convert.ToInt32(MyRow("Stamp")))
                        .AddWithValue("IsLeafNode", MyRow("IsLeafNode").ToString)
                        .AddWithValue("AcStockDepartmentIDParentIDLevel2", MyRow("AcStockDepartmentIDParentIDLevel2"))
                        .AddWithValue("IsEnableStockSelectionControl", MyRow("IsEnableStockSelectionControl").ToString)

                    End With

                    ' Each row is a separate call with no transaction, so rows written before an
                    ' error remain in the local database and later rows are not written.
                    SQLCMD.ExecuteNonQuery()
                End Using
            Next

        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

            Exit Sub
        Finally
            myDBLocalSync.Close()
        End Try

    End Sub


#End Region
End Class
