''' <summary>
''' Copies stock size records from the parent database into this branch's database. A parent stored
''' procedure fills dt, given AcClientSocketSubCompID, an update-only flag and the date from
''' GetLastSyncDateByType. The parent connection is then closed, and each row in dt is sent to a
''' stored procedure on the branch connection. An error in either phase is logged and marks the sync
''' as failed. If the parent connection cannot be opened, dt stays empty and nothing is written.
''' </summary>
Public Class SyncAcStockSize
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Sub New()
        ' Sets the stock size sync ID. RunProcess above only forwards to the base class.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockSize
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        'Step 1
        'Get data from Parent DB
        Dim dt As New DataTable
        Dim ParentSQLConnection As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            ParentSQLConnection.Open()

            Using SQLAdaptor As New SqlClient.SqlDataAdapter("pfSyncIMSAcStockSizeSelect", ParentSQLConnection)
                SQLAdaptor.SelectCommand.CommandType = CommandType.StoredProcedure
                SQLAdaptor.SelectCommand.CommandTimeout = 600
                Dim arrParam As SqlClient.SqlParameterCollection = SQLAdaptor.SelectCommand.Parameters
                arrParam.AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                ' IsUpdateOnly is sent as the text "Y", not as a Boolean.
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
            SetProgressText("Sync Stock Size...")
            Dim intProcessedRow As Integer = 0
            Dim intNoOfRowCount As Integer = dt.Rows.Count
            ' Progress counts one step per row. With 40 rows, the text runs from [1 / 40] to [40 /
            ' 40] and the bar ends at its maximum.
            pbarMaster.Properties.Maximum = intNoOfRowCount
            pbarMaster.Position = 0
            SubCompSQLConnection.Open()

            For Each dr As DataRow In dt.Rows
                intProcessedRow += 1
                SetProgressText($"Sync Stock Size [{intProcessedRow.ToString()} / {intNoOfRowCount.ToString()}]...")
                pbarMaster.Position += 1
                System.Windows.Forms.Application.DoEvents()

                Using SQLCmd As New SqlClient.SqlCommand("pfSyncIMSAcStockSizeAddNewUpdateExists", SubCompSQLConnection)
                    SQLCmd.CommandType = CommandType.StoredProcedure
                    SQLCmd.CommandTimeout = 600
                    Dim arrParam As SqlClient.SqlParameterCollection = SQLCmd.Parameters
                    ' Text columns go through ToString, so a DBNull value becomes an empty string.
                    ' The Convert calls for the dates, Stamp and ItemDisplaySeq throw on DBNull
                    ' instead, which ends the loop at that row.
                    arrParam.AddWithValue("AcStockSizeID", dr("AcStockSizeID").ToString())
                    arrParam.AddWithValue("AcStockSizeDesc", dr("AcStockSizeDesc").ToString())
                    arrParam.AddWithValue("CreateBy", dr("CreateBy").ToString())
                    arrParam.AddWithValue("CreateDate", Convert.ToDateTime(dr("CreateDate")))
                    arrParam.AddWithValue("EditBy", dr("EditBy").ToString())
                    arrParam.AddWithValue("EditDate", Convert.ToDateTime(dr("EditDate")))
                    arrParam.AddWithValue("Stamp", Convert.ToInt32(dr("Stamp")))
                    arrParam.AddWithValue("MatrixSizeStockID", dr("MatrixSizeStockID").ToString())
                    arrParam.AddWithValue("MatrixSizeBarcode", dr("MatrixSizeBarcode").ToString())
                    ' ItemDisplaySeq is sent as Decimal, so a value such as 2.5 keeps its
                    ' fraction.
                    arrParam.AddWithValue("ItemDisplaySeq", Convert.ToDecimal(dr("ItemDisplaySeq")))
                    SQLCmd.ExecuteNonQuery()
                End Using
            Next

        Catch ex As Exception
            ' A failed row stops the remaining rows. Earlier rows stay written because no
            ' transaction is used here.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SubCompSQLConnection.Close()
        End Try
    End Sub

End Class
