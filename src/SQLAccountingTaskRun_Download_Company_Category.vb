''' <summary>
''' Copies company categories from the accounting system's CompanyCategory table, read through the
''' late-bound COM server, into the local database as customer groups. DoSyncData opens one
''' SqlConnection, reads the categories ordered by Code, and for each row calls
''' pfSyncSQLAccAcCusGroupAddNewUpdateExists, passing the category code as AcCusGroupID, its
''' description as AcCusGroupDesc and a fixed user ID. Progress is shown as "Sync Customer/Company
''' Category [N / total]", and errors set SyncStatus to Failed and are appended to SyncErrorLog
''' without stopping the run.
''' </summary>
Public Class SQLAccountingTaskRun_Download_Company_Category
    Inherits SQLAccountingTaskBase

    Public Overrides Sub RunProcess(ByRef paramComServer As Object,
                                    ByVal paramSyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum)

        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' Tags the instance with its task enum member; each download class sets a different member
        ' here.
        AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_DOWNLOAD_COMPANY_CATEGORY

    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step runs before any connection or data set is opened here.
        MyBase.DoSyncData()

        Dim strSQLAccountingSQL As String
        strSQLAccountingSQL = "SELECT Code, Description, IsActive FROM CompanyCategory ORDER BY Code"
        Dim xRecordSet As Object = Nothing

        SetProgressText("Sync Customer/Company Category...")

        Dim dbConnection As New System.Data.SqlClient.SqlConnection(myDBConnection.DBConnectionString)


        Try
            dbConnection.Open()

            xRecordSet = MyComServer.DBManager.NewDataSet(strSQLAccountingSQL)

            Dim lRecNo As Integer = 0
            ' The total becomes the bar maximum, so 8 categories end with Position at 8.
            Dim lRecTotal As Integer = xRecordSet.RecordCount
            pbarMaster.Properties.Maximum = lRecTotal
            pbarMaster.Position = 0

            ' Re-enabled in Finally, even when the loop exits early through the outer handler.
            xRecordSet.DisableControls()

            xRecordSet.First()
            Do While Not xRecordSet.eof
                lRecNo = lRecNo + 1
                SetProgressText(String.Format("Sync Customer/Company Category [{0} / {1}]...",
                                              lRecNo.ToString, lRecTotal.ToString))
                pbarMaster.Position += 1
                ' Lets the form repaint the progress text and bar while the loop runs on the UI
                ' thread.
                Application.DoEvents()

                Dim strAcID As String = xRecordSet.FindField("Code").AsString
                Dim strAcName As String = xRecordSet.FindField("Description").AsString

                ' A failed call sets the sync to Failed and logs the message, then the loop goes
                ' on to the next category; later successes do not clear the Failed status.
                Try
                    Using objCmd As New System.Data.SqlClient.SqlCommand("pfSyncSQLAccAcCusGroupAddNewUpdateExists", dbConnection)
                        With objCmd
                            .CommandType = CommandType.StoredProcedure
                            ' 600 seconds per procedure call.
                            .CommandTimeout = 10 * 60
                            With .Parameters
                                .AddWithValue("AcCusGroupID", strAcID)
                                .AddWithValue("AcCusGroupDesc", strAcName)
                                .AddWithValue("AcUserID", "SMART")
                            End With
                            .ExecuteNonQuery()
                        End With
                    End Using 'objCmd

                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)
                End Try

                ' Kept outside the inner Try so that a failed call still advances to the next row.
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
