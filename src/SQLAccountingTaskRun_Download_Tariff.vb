''' <summary>
''' Copies tariff records from the accounting COM server into the local SQL database, one
''' stored-procedure call per record. DoSyncData reads Code, Description and IsActive from a server
''' dataset and sends each tariff to pfSyncSQLAccAcTariffAddNewUpdateExists over a single
''' connection, updating the progress bar as it goes. If one record fails, the sync is marked
''' Failed, the message is logged and the loop continues. A failure outside the loop ends the run.
''' The Finally block then closes the connection and re-enables the dataset controls.
''' </summary>
Public Class SQLAccountingTaskRun_Download_Tariff
    Inherits SQLAccountingTaskBase

    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.AcSQLAccTaskID = SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_TARIFF
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base class setup runs first, before any data is read.
        MyBase.DoSyncData()

        Dim sqlCmd As String = "SELECT Code, Description, IsActive FROM Tariff ORDER BY Code"
        Dim dBSDB As Object = Nothing
        SetProgressText("Download Tariff...")

        ' One connection is shared by every record; it is opened once and closed only in Finally.
        Dim nSQL As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            nSQL.Open()

            dBSDB = MyComServer.DBManager.NewDataSet(sqlCmd)
            Dim nCounter As Integer = 0
            Dim nTotalRec As Integer = dBSDB.RecordCount
            ' The bar's maximum equals the record count, so with zero records the loop never runs
            ' and the bar stays at 0.
            pbarMaster.Properties.Maximum = nTotalRec
            pbarMaster.Position = 0
            dBSDB.DisableControls()
            dBSDB.First()
            While Not dBSDB.eof

                nCounter += 1
                SetProgressText(String.Format("Download Tariff [{0} / {1}]...", nCounter.ToString, nTotalRec.ToString))
                pbarMaster.Position += 1

                ' Lets the UI repaint the progress text and bar during a long loop.
                Application.DoEvents()

                Dim Code As String = dBSDB.FindField("Code").AsString
                Dim Description As String = dBSDB.FindField("Description").AsString
                Dim IsActive As String = dBSDB.FindField("IsActive").AsString

                Try

                    Using sqlSave As New SqlClient.SqlCommand("pfSyncSQLAccAcTariffAddNewUpdateExists", nSQL)
                        sqlSave.CommandType = CommandType.StoredProcedure
                        sqlSave.CommandTimeout = 600

                        With sqlSave.Parameters
                            .AddWithValue("AcTariffID", Code)
                            .AddWithValue("AcTariffDesc", Description)
                            ' Every row is saved under the fixed user ID "SMART".
                            .AddWithValue("AcUserID", "SMART")
                        End With

                        sqlSave.ExecuteNonQuery()

                    End Using

                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)
                End Try

                ' This sits outside the inner Try, so the cursor still advances after a failed
                ' save and the loop can reach EOF.
                dBSDB.Next()

            End While

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            nSQL.Close()
            ' dBSDB stays Nothing if opening the connection or creating the dataset failed.
            If dBSDB IsNot Nothing Then
                dBSDB.EnableControls()
            End If
        End Try

    End Sub


End Class
