''' <summary>
''' Copies supplier user-defined group rows from the parent database to the branch database. A
''' select procedure on the parent connection fills DtSync, filtered by the sub-company socket ID
''' and the date from GetLastSyncDateByType. One write procedure call per buffered row then runs on
''' the branch connection while a progress label and bar advance. Each phase logs its exception
''' message and sets SyncStatus to Failed without rethrowing, so a failed read still lets the write
''' phase run over whatever rows arrived.
''' </summary>
Public Class SyncAcSupUDGroup
    Inherits SmartSyncBase

    ''' <summary>
    ''' Only forwards both arguments to the base run.
    ''' </summary>
    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcSupUDGroup
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim DtSync As New DataTable

        Dim ParentSqlConnect As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)

        Try
            ParentSqlConnect.Open()

            Using SqlAdapter As New SqlClient.SqlDataAdapter("pfSyncIMSAcSupUDGroupSelect", ParentSqlConnect)
                SqlAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlAdapter.SelectCommand.CommandTimeout = 600

                With SqlAdapter.SelectCommand.Parameters
                    ' The parameter named AcClientSocketID receives the connection's
                    ' AcClientSocketSubCompID value.
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The LastSyncDate filter takes the value from GetLastSyncDateByType; nothing
                    ' in this method changes that date after the copy.
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With

                SqlAdapter.Fill(DtSync)
            End Using

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            ' Runs whether or not Open succeeded, and closing an unopened connection does not
            ' throw.
            ParentSqlConnect.Close()

        End Try

        Dim SqlConnect As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Supplier UD Group...")

            Dim mySyncCount As Integer = 0
            Dim myTotalSyncCount As Integer = DtSync.Rows.Count
            ' The bar's range is set to the row count before the loop, so a run of 4 rows steps
            ' the position 1, 2, 3, 4 and ends at Maximum.
            pbarMaster.Properties.Maximum = myTotalSyncCount
            pbarMaster.Position = 0

            SqlConnect.Open()
            ' No transaction wraps the loop, so an exception on row 5 of 10 leaves rows 1 to 4
            ' applied and skips rows 6 to 10.
            For Each DR As DataRow In DtSync.Rows

                mySyncCount += 1
                SetProgressText(String.Format("Sync Supplier UD Group [{0} / {1}]...", mySyncCount.ToString, myTotalSyncCount.ToString))
                pbarMaster.Position += 1
                ' Pumps pending window messages so progress repaints while this loop holds the
                ' thread.
                Application.DoEvents()

                Using SqlCmd As New SqlClient.SqlCommand("pfSyncIMSAcSupUDGroupAddNewUpdateExists", SqlConnect)
                    SqlCmd.CommandType = CommandType.StoredProcedure
                    SqlCmd.CommandTimeout = 600

                    With SqlCmd.Parameters
                        .AddWithValue("AcSupUDGroupID", DR("AcSupUDGroupID").ToString)
                        .AddWithValue("AcSupUDGroupDesc", DR("AcSupUDGroupDesc").ToString)
                        .AddWithValue("CreateBy", DR("CreateBy").ToString)
                        ' The date and Stamp conversions throw on DBNull and end the loop, while
                        ' ToString columns turn DBNull into empty strings.
                        .AddWithValue("CreateDate", Convert.ToDateTime(DR("CreateDate")))
                        .AddWithValue("EditBy", DR("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(DR("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(DR("Stamp")))
                    End With

                    SqlCmd.ExecuteNonQuery()
                End Using

            Next

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            SqlConnect.Close()

        End Try

    End Sub

End Class
