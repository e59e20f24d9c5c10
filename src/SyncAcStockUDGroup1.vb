''' <summary>
''' Copies the first user-defined stock group from the parent database into this branch's database.
''' A parent stored procedure fills dt, given AcClientSocketSubCompID, an update-only flag and the
''' date from GetLastSyncDateByType. The parent connection is then closed, and each row, with its
''' matrix stock ID and barcode, is passed to a stored procedure on the branch connection. A failure
''' in either phase sets the status to failed and appends the message to the error log.
''' </summary>
Public Class SyncAcStockUDGroup1
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Sub New()
        ' Sets the UD group 1 sync ID. The group 2 class differs from this one only in its ID,
        ' procedure names, column names and progress labels.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockUDGroup1
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        'Step 1
        'Get data from Parent DB
        Dim dt As New DataTable
        Dim ParentSQLConnection As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            ' If Open or the select fails, the error is logged and the write phase still runs with
            ' whatever dt holds, possibly nothing.
            ParentSQLConnection.Open()

            Using SQLAdaptor As New SqlClient.SqlDataAdapter("pfSyncIMSAcStockUDGroup1Select", ParentSQLConnection)
                SQLAdaptor.SelectCommand.CommandType = CommandType.StoredProcedure
                SQLAdaptor.SelectCommand.CommandTimeout = 600
                Dim arrParam As SqlClient.SqlParameterCollection = SQLAdaptor.SelectCommand.Parameters
                arrParam.AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                arrParam.AddWithValue("IsUpdateOnly", "Y")
                arrParam.AddWithValue("LastSyncDate", GetLastSyncDateByType())
                SQLAdaptor.Fill(dt)
            End Using

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ParentSQLConnection.Close()
        End Try

        'Save to client table here
        Dim SubCompSQLConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Stock UD Group 1...")
            Dim intProcessedRow As Integer = 0
            Dim intNoOfRowCount As Integer = dt.Rows.Count
            ' The bar's maximum is the row count and each row adds one. With zero rows, the loop
            ' does nothing and the bar stays at zero.
            pbarMaster.Properties.Maximum = intNoOfRowCount
            pbarMaster.Position = 0
            SubCompSQLConnection.Open()

            For Each dr As DataRow In dt.Rows
                intProcessedRow += 1
                SetProgressText($"Sync Stock UD Group 1 [{intProcessedRow.ToString()} / {intNoOfRowCount.ToString()}]...")
                pbarMaster.Position += 1
                ' DoEvents lets the form redraw and process pending messages between rows of this
                ' loop.
                System.Windows.Forms.Application.DoEvents()

                Using SQLCmd As New SqlClient.SqlCommand("pfSyncIMSAcStockUDGroup1AddNewUpdateExists", SubCompSQLConnection)
                    SQLCmd.CommandType = CommandType.StoredProcedure
                    SQLCmd.CommandTimeout = 600
                    Dim arrParam As SqlClient.SqlParameterCollection = SQLCmd.Parameters
                    ' Text columns use ToString, so DBNull becomes an empty string. The date and
                    ' Stamp conversions throw on DBNull instead, which ends the loop.
                    arrParam.AddWithValue("AcStockUDGroup1ID", dr("AcStockUDGroup1ID").ToString())
                    arrParam.AddWithValue("AcStockUDGroup1Desc", dr("AcStockUDGroup1Desc").ToString())
                    arrParam.AddWithValue("CreateBy", dr("CreateBy").ToString())
                    arrParam.AddWithValue("CreateDate", Convert.ToDateTime(dr("CreateDate")))
                    arrParam.AddWithValue("EditBy", dr("EditBy").ToString())
                    arrParam.AddWithValue("EditDate", Convert.ToDateTime(dr("EditDate")))
                    arrParam.AddWithValue("Stamp", Convert.ToInt32(dr("Stamp")))
                    arrParam.AddWithValue("MatrixUDGroup1StockID", dr("MatrixUDGroup1StockID").ToString())
                    arrParam.AddWithValue("MatrixUDGroup1Barcode", dr("MatrixUDGroup1Barcode").ToString())
                    SQLCmd.ExecuteNonQuery()
                End Using
            Next

        Catch ex As Exception
            ' An error ends the loop at that row. Rows already sent stay written because no
            ' transaction is opened here.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SubCompSQLConnection.Close()
        End Try
    End Sub

End Class
