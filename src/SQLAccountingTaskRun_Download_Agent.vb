''' <summary>
''' Copies salesman records from the accounting system's Agent table, read through the late-bound
''' COM server, into the local SQL Server database one row at a time. DoSyncData opens one
''' SqlConnection, asks MyComServer.DBManager for a data set ordered by Code, and walks it from
''' First until eof. For each row it calls the pfSyncSQLAccAcSalesmanAddNewUpdateExists procedure
''' with the code, the description, a Y/N active flag and a fixed user ID. Progress text and
''' pbarMaster advance per row, and errors go into SyncStatus and SyncErrorLog instead of being
''' thrown.
''' </summary>
Public Class SQLAccountingTaskRun_Download_Agent
    Inherits SQLAccountingTaskBase

    Public Overrides Sub RunProcess(ByRef paramComServer As Object,
                                    ByVal paramSyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum)

        ' ByRef lets the base implementation replace the caller's COM server reference; this
        ' override only forwards both arguments.
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_DOWNLOAD_AGENT

    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step runs before this class opens its connection or reads any record.
        MyBase.DoSyncData()

        Dim strSQLAccountingSQL As String
        strSQLAccountingSQL = "SELECT Code, Description, IsActive FROM Agent ORDER BY Code"
        Dim xRecordSet As Object = Nothing

        SetProgressText("Download Salesman...")

        Dim dbConnection As New System.Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)


        Try
            dbConnection.Open()

            xRecordSet = MyComServer.DBManager.NewDataSet(strSQLAccountingSQL)

            Dim lRecNo As Integer = 0
            ' The total is also the progress bar maximum, so 12 records move Position from 1 to 12
            ' and end exactly at the maximum.
            Dim lRecTotal As Integer = xRecordSet.RecordCount
            pbarMaster.Properties.Maximum = lRecTotal
            pbarMaster.Position = 0

            ' Paired with EnableControls in Finally, which still runs when the loop exits through
            ' an exception; if NewDataSet failed, xRecordSet stays Nothing and that call is
            ' skipped.
            xRecordSet.DisableControls()

            xRecordSet.First()
            Do While Not xRecordSet.eof
                lRecNo = lRecNo + 1
                SetProgressText(String.Format("Download Salesman [{0} / {1}]...", lRecNo.ToString, lRecTotal.ToString))
                pbarMaster.Position += 1
                ' Lets the form repaint the progress text and bar during this synchronous loop.
                Application.DoEvents()

                Dim strAcID As String = xRecordSet.FindField("Code").AsString
                Dim strAcName As String = xRecordSet.FindField("Description").AsString
                Dim strAcActive As String = xRecordSet.FindField("IsActive").AsString

                ' A failed call marks the whole sync Failed but the loop continues, so later
                ' records are still sent and a later success does not reset the status.
                Try
                    Using objCmd As New System.Data.SqlClient.SqlCommand("pfSyncSQLAccAcSalesmanAddNewUpdateExists", dbConnection)
                        With objCmd
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 10 * 60
                            With .Parameters
                                .AddWithValue("AcSalesmanID", strAcID)
                                .AddWithValue("AcSalesmanName", strAcName)
                                ' ToUpper makes the test case-insensitive: "T" or "t" gives "Y",
                                ' and any other value gives "N".
                                If strAcActive.ToUpper.Equals("T") Then
                                    .AddWithValue("Active", "Y")
                                Else
                                    .AddWithValue("Active", "N")
                                End If
                                .AddWithValue("AcUserID", "SMART")
                            End With
                            .ExecuteNonQuery()
                        End With
                    End Using 'objCmd

                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)
                End Try

                ' This is outside the inner Try, so it still runs after a failed call; an error
                ' while reading the fields above instead ends the loop through the outer handler.
                xRecordSet.Next()
            Loop

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            If xRecordSet IsNot Nothing Then
                xRecordSet.EnableControls()
            End If
            dbConnection.Close()

        End Try

    End Sub

End Class
