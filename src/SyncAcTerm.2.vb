''' <summary>
''' Copies payment term rows from the parent database into the branch database. The parent-side
''' select procedure is filtered by the sub-company socket ID and GetLastSyncDateByType, and it
''' buffers rows in DtSync. The branch connection then runs the write procedure once per row,
''' including the integer TermDays column, and updates progress text and the bar each time. Errors
''' in either phase mark SyncStatus as Failed and append the message to SyncErrorLog instead of
''' propagating. The read failing does not stop the write phase.
''' </summary>
Public Class SyncAcTerm
    Inherits SmartSyncBase

    ''' <summary>
    ''' Forwards to the base run unchanged.
    ''' </summary>
    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcTerm
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim DtSync As New DataTable

        Dim ParentSqlConnect As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)

        Try
            ParentSqlConnect.Open()

            Using SqlAdapter As New SqlClient.SqlDataAdapter("pfSyncIMSAcTermSelect", ParentSqlConnect)
                SqlAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' Allows ten minutes (600 seconds) before the select is abandoned.
                SqlAdapter.SelectCommand.CommandTimeout = 600

                With SqlAdapter.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The date from GetLastSyncDateByType limits the select; this method never
                    ' moves it forward itself.
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With

                SqlAdapter.Fill(DtSync)
            End Using

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            ' Safe to reach after a failed Open, since closing an unopened SqlConnection does not
            ' throw.
            ParentSqlConnect.Close()

        End Try

        Dim SqlConnect As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Term...")

            Dim mySyncCount As Integer = 0
            Dim myTotalSyncCount As Integer = DtSync.Rows.Count
            ' The bar spans exactly the row count, so 2 rows show [1 / 2] then [2 / 2] and fill
            ' it. With 0 rows nothing runs, but the branch connection is still opened.
            pbarMaster.Properties.Maximum = myTotalSyncCount
            pbarMaster.Position = 0

            SqlConnect.Open()
            ' Each row commits on its own with no transaction, so a failure partway leaves earlier
            ' rows applied and later ones skipped.
            For Each DR As DataRow In DtSync.Rows

                mySyncCount += 1
                SetProgressText(String.Format("Sync Term [{0} / {1}]...", mySyncCount.ToString, myTotalSyncCount.ToString))
                pbarMaster.Position += 1
                ' Processes queued window messages so the label and bar redraw mid-loop.
                Application.DoEvents()

                Using SqlCmd As New SqlClient.SqlCommand("pfSyncIMSAcTermAddNewUpdateExists", SqlConnect)
                    SqlCmd.CommandType = CommandType.StoredProcedure
                    SqlCmd.CommandTimeout = 600

                    With SqlCmd.Parameters
                        .AddWithValue("AcTermID", DR("AcTermID").ToString)
                        .AddWithValue("AcTermDesc", DR("AcTermDesc").ToString)
                        ' TermDays must convert to an Int32. DBNull or non-numeric text throws and
                        ' ends the loop, while text columns become empty strings on DBNull.
                        .AddWithValue("TermDays", Convert.ToInt32(DR("TermDays")))
                        .AddWithValue("CreateBy", DR("CreateBy").ToString)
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
