''' <summary>
''' Pulls stock category records changed since the last sync from the parent database and writes
''' them into the local database. DoSyncData runs the base step, then fills a DataTable from a
''' parent stored procedure given the sub-company ID, an update-only flag and the last sync date. It
''' then calls an add-or-update stored procedure once per row over one open local connection,
''' advancing the progress text and pbarMaster as it goes. Each phase catches its own exceptions,
''' sets SyncStatus to Failed and appends the message to SyncErrorLog without rethrowing.
''' </summary>
Public Class SyncAcStockCategory
    Inherits SmartSyncBase

    'Note:- pbarMaster is progress bar

    Public Overrides Sub RunProcess(ByVal paramAcDBConnection As AcDBConnection, ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockCategory
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        'Set the Data Table
        Dim dtbSR As New DataTable

        'Load the records from the parent database
        Dim SqlParentCon As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            SqlParentCon.Open()
            Using adapter As New SqlClient.SqlDataAdapter("pfSyncIMSAcStockCategorySelect", SqlParentCon)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is in seconds, so 600 gives a large changed set up to ten minutes
                ' before the select gives up.
                adapter.SelectCommand.CommandTimeout = 600
                With adapter.SelectCommand.Parameters
                    'Input Parameter
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)

                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType()) 'Latest date time of the sync
                End With
                ' The save loop reads columns by name, so the procedure's result must include
                ' every column used below.
                adapter.Fill(dtbSR)
            End Using
        Catch ex As Exception
            ' A load failure is logged but not rethrown, and dtbSR keeps only the rows loaded
            ' before it, often none. The save phase still runs over them.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlParentCon.Close()
        End Try

        'Save the records to the local database
        Dim SqlCon As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try

            '*** Update you process progress text here
            SetProgressText("Sync Stock Category...")
            '*******************************************************

            '*************Progress Bar********************
            Dim progressCount As Integer = 0
            'Progress bar follows the DB record count total
            Dim ProgressBarMaximum As Integer = dtbSR.Rows.Count
            ' The maximum equals the row count. With 3 rows the loop shows [1 / 3] to [3 / 3], and
            ' Position ends at 3, the maximum.
            pbarMaster.Properties.Maximum = ProgressBarMaximum
            pbarMaster.Position = 0
            '*************Progress Bar********************

            SqlCon.Open() ' Open database 

            For Each SRRow As DataRow In dtbSR.Rows

                '*************Progress Bar********************
                progressCount += 1
                '*** Update you process progress text here
                SetProgressText(String.Format("Sync Stock Category [{0} / {1}]...", progressCount.ToString, ProgressBarMaximum.ToString))
                '*******************************************************
                pbarMaster.Position += 1
                ' Lets the UI handle pending messages so the text and bar repaint while this
                ' synchronous loop runs.
                Application.DoEvents()
                '*************Progress Bar********************

                Using SqlComd As New SqlClient.SqlCommand("pfSyncIMSAcStockCategoryAddNewUpdateExists", SqlCon)   'sp to add new record or update existing record
                    SqlComd.CommandType = CommandType.StoredProcedure
                    SqlComd.CommandTimeout = 600

                    With SqlComd.Parameters
                        'Add in the all the field 
                        'Input Parameter
                        .AddWithValue("AcStockCategoryID", SRRow("AcStockCategoryID").ToString)
                        .AddWithValue("AcStockCategoryDesc", SRRow("AcStockCategoryDesc").ToString)
                        .AddWithValue("CreateBy", SRRow("CreateBy").ToString)
                        ' Convert.ToDateTime throws on a DBNull value, which ends the whole loop
                        ' at that row. Rows already executed stay written.
                        .AddWithValue("CreateDate", Convert.ToDateTime(SRRow("CreateDate")))
                        .AddWithValue("EditBy", SRRow("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(SRRow("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(SRRow("Stamp")))
                        .AddWithValue("MatrixCategoryStockID", SRRow("MatrixCategoryStockID").ToString)
                        .AddWithValue("MatrixCategoryBarcode", SRRow("MatrixCategoryBarcode").ToString)

                    End With

                    ' Each row is written by its own call with no enclosing transaction, and the
                    ' procedure decides whether to insert or update.
                    SqlComd.ExecuteNonQuery() 'run sp database

                End Using

            Next

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlCon.Close()
        End Try

    End Sub
End Class
