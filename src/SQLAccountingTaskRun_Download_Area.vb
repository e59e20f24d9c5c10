''' <summary>
''' Copies area codes and descriptions from the accounting system's Area table, read through the
''' late-bound COM server, into the local SQL Server database. DoSyncData reads all areas ordered by
''' Code, then for each row calls pfSyncSQLAccAcAreaAddNewUpdateExists over one shared SqlConnection
''' with the code, description and a fixed user ID. Progress text and pbarMaster report row N of the
''' total, and per-row and overall errors are recorded in SyncStatus and SyncErrorLog rather than
''' raised.
''' </summary>
Public Class SQLAccountingTaskRun_Download_Area
    Inherits SQLAccountingTaskBase

    Public Overrides Sub RunProcess(ByRef paramComServer As Object,
                                    ByVal paramSyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum)

        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' Tags the instance with its task enum member; each download class sets a different member
        ' here.
        AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_DOWNLOAD_AREA

    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step runs before the connection is opened or the data set is requested.
        MyBase.DoSyncData()

        Dim strSQLAccountingSQL As String
        strSQLAccountingSQL = "SELECT Code, Description FROM Area ORDER BY Code"
        Dim xRecordSet As Object = Nothing

        SetProgressText("Download Area...")

        ' A single connection serves every per-record procedure call and is closed only in
        ' Finally.
        Dim dbConnection As New System.Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)


        Try
            dbConnection.Open()

            xRecordSet = MyComServer.DBManager.NewDataSet(strSQLAccountingSQL)

            Dim lRecNo As Integer = 0
            ' With 5 areas the bar maximum is 5 and Position ends at 5 after the fifth row.
            Dim lRecTotal As Integer = xRecordSet.RecordCount
            pbarMaster.Properties.Maximum = lRecTotal
            pbarMaster.Position = 0

            xRecordSet.DisableControls()

            xRecordSet.First()
            Do While Not xRecordSet.eof
                lRecNo = lRecNo + 1
                SetProgressText(String.Format("Download Area [{0} / {1}]...", lRecNo.ToString, lRecTotal.ToString))
                pbarMaster.Position += 1
                Application.DoEvents()

                Dim strAcID As String = xRecordSet.FindField("Code").AsString
                Dim strAcName As String = xRecordSet.FindField("Description").AsString

                ' Each call gets its own command, disposed by Using; a failure marks the sync
                ' Failed but the remaining areas are still processed.
                Try
                    Using objCmd As New System.Data.SqlClient.SqlCommand("pfSyncSQLAccAcAreaAddNewUpdateExists", dbConnection)
                        With objCmd
                            .CommandType = CommandType.StoredProcedure
                            ' 600 seconds per procedure call.
                            .CommandTimeout = 10 * 60
                            With .Parameters
                                .AddWithValue("AcAreaID", strAcID)
                                .AddWithValue("AcAreaDesc", strAcName)
                                .AddWithValue("AcUserID", "SMART")
                            End With
                            .ExecuteNonQuery()
                        End With
                    End Using 'objCmd

                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)
                End Try

                ' Runs whether or not the call above failed, so one bad row cannot stall the loop.
                xRecordSet.Next()
            Loop

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            ' Here the connection is closed before the data set's controls are re-enabled; the two
            ' steps do not depend on each other.
            dbConnection.Close()

            If xRecordSet IsNot Nothing Then
                xRecordSet.EnableControls()
            End If

        End Try

    End Sub

End Class
