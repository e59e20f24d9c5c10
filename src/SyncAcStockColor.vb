''' <summary>
''' Copies stock color records changed since the last sync from the parent database into the local
''' one, following the same load-then-save pattern as the stock category sync. DoSyncData calls the
''' base step and fills a DataTable through a parent select procedure given the sub-company ID, the
''' flag "Y" and the last sync date. It then opens one local connection and runs an add-or-update
''' procedure for each row while advancing pbarMaster and the progress text. Failures in either
''' phase set SyncStatus to Failed and append to SyncErrorLog, and each Finally closes its
''' connection.
''' </summary>
Public Class SyncAcStockColor
    Inherits SmartSyncBase

    'Note:- pbarMaster is progress bar

    Public Overrides Sub RunProcess(ByVal paramAcDBConnection As AcDBConnection, ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' Set at construction so the StockColor sync ID is in place before RunProcess is called.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockColor
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        'Set the Data Table
        Dim dtbSR As New DataTable

        'Load the records from the parent database
        Dim SqlParentCon As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            SqlParentCon.Open()
            Using adapter As New SqlClient.SqlDataAdapter("pfSyncIMSAcStockColorSelect", SqlParentCon)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is in seconds, so 600 gives the parent select up to ten minutes.
                adapter.SelectCommand.CommandTimeout = 600
                With adapter.SelectCommand.Parameters
                    'Input Parameter
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)

                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType()) 'Latest date time of the sync
                End With
                adapter.Fill(dtbSR)
            End Using
        Catch ex As Exception
            ' The error is logged, not rethrown, so the save phase below still runs over whatever
            ' dtbSR holds, often zero rows.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SqlParentCon.Close()
        End Try

        'Save the records to the local database
        Dim SqlCon As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try

            '*** Update you process progress text here
            SetProgressText("Sync Stock Color...")
            '*******************************************************

            '*************Progress Bar********************
            Dim progressCount As Integer = 0
            'Progress bar follows the DB record count total
            Dim ProgressBarMaximum As Integer = dtbSR.Rows.Count
            ' With zero rows the maximum is 0 and the loop body never runs, so only the initial
            ' text is shown.
            pbarMaster.Properties.Maximum = ProgressBarMaximum
            pbarMaster.Position = 0
            '*************Progress Bar********************

            SqlCon.Open() ' Open database 

            For Each SRRow As DataRow In dtbSR.Rows

                '*************Progress Bar********************
                progressCount += 1
                '*** Update you process progress text here
                SetProgressText(String.Format("Sync Stock Color [{0} / {1}]...", progressCount.ToString, ProgressBarMaximum.ToString))
                '*******************************************************
                pbarMaster.Position += 1
                ' Pumps pending UI messages so the bar and text repaint during this loop.
                Application.DoEvents()
                '*************Progress Bar********************

                Using SqlComd As New SqlClient.SqlCommand("pfSyncIMSAcStockColorAddNewUpdateExists", SqlCon)   'sp to add new record or update existing record
                    SqlComd.CommandType = CommandType.StoredProcedure
                    SqlComd.CommandTimeout = 600

                    With SqlComd.Parameters
                        'Add in the all the field
                        'Input Parameter
                        .AddWithValue("AcStockColorID", SRRow("AcStockColorID").ToString)
                        .AddWithValue("AcStockColorDesc", SRRow("AcStockColorDesc").ToString)
                        .AddWithValue("CreateBy", SRRow("CreateBy").ToString)
                        ' Convert.ToDateTime throws on a DBNull value. That exception skips every
                        ' later row but leaves earlier writes in place.
                        .AddWithValue("CreateDate", Convert.ToDateTime(SRRow("CreateDate")))
                        .AddWithValue("EditBy", SRRow("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(SRRow("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(SRRow("Stamp")))
                        .AddWithValue("MatrixColorStockID", SRRow("MatrixColorStockID").ToString)
                        .AddWithValue("MatrixColorBarcode", SRRow("MatrixColorBarcode").ToString)
                        ' Unlike the category sync, this procedure also receives a display
                        ' sequence converted to Decimal. A non-numeric value throws here.
                        .AddWithValue("ItemDisplaySeq", Convert.ToDecimal(SRRow("ItemDisplaySeq")))
                    End With

                    ' Runs once per row on the connection opened before the loop, without a
                    ' transaction.
                    SqlComd.ExecuteNonQuery() 'run sp database

                End Using

            Next

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Closes the connection whether the loop finished or failed part way.
            SqlCon.Close()
        End Try

    End Sub
End Class
