''' <summary>
''' Downloads the stock transfers (ST_XF) of the accounting package and books each one as a stock
''' receive into the location its lines transfer to, then posts the receive.
''' </summary>
Public Class SQLAccountingTaskRun_Download_Stock_Transfer_As_Receive
    Inherits SQLAccountingTaskBase

    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' There is no explicit MyBase.New call; Visual Basic calls the base class's parameterless
        ' constructor implicitly before this line.
        Me.AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Recorded as the user on the header and on every line written.
        Dim strAcUserID As String = "PROCESS MANAGER"
        ' Transfers dated from the day of the last run on. Before the first run the base returns
        ' 1 Jan 3000, so the first run books nothing and the receives start from that day.
        Dim dtFromDate As Date = GetLastSyncDateByType().Date

        ' SetParameter fills the @FromDate#d and @DocKey#n placeholders, and GenerateScript(False)
        ' renders them into the text that NewDataSet runs. Documents come in DocNo order.
        Dim scmdMaster As New SymeTra("SELECT DocKey, DocNo, DocDate, Description FROM ST_XF WHERE DocDate >= @FromDate#d ORDER BY DocNo")
        scmdMaster.SetParameter("FromDate", dtFromDate)
        Dim objMasterRecordSet As Object = Nothing

        Me.SetProgressText("Download Stock Transfer As Stock Receive...")
        Dim sqlconn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            sqlconn.Open()

            objMasterRecordSet = MyComServer.DBManager.NewDataSet(scmdMaster.GenerateScript(False))
            Dim n As Integer = 0
            Dim nCount As Integer = objMasterRecordSet.RecordCount
            pbarMaster.Properties.Maximum = nCount
            pbarMaster.Position = 0

            ' Paired with EnableControls in the Finally block. The per-document detail datasets
            ' are not wrapped this way.
            objMasterRecordSet.DisableControls()
            objMasterRecordSet.First()
            While Not objMasterRecordSet.eof
                Dim strDocNo As String = objMasterRecordSet.FindField("DocNo").AsString
                ' Read before the inner Try, so a value that cannot convert to a date ends the
                ' whole run through the outer Catch instead of skipping one document.
                Dim dtDocumentDate As Date = Convert.ToDateTime(objMasterRecordSet.FindField("DocDate").Value)

                n = n + 1
                Me.SetProgressText($"Download Stock Transfer: {strDocNo} [{n.ToString} / {nCount.ToString}]...")
                pbarMaster.Position += 1
                Application.DoEvents()

                ' One failed document is logged and the run goes on with the next.
                Try
                    Dim scmdDetail As New SymeTra("SELECT Seq, ItemCode, Description, Qty, UOM, ToLocation FROM ST_XFDTL WHERE DocKey = @DocKey#n ORDER BY Seq")
                    ' DocKey links the transfer to its ST_XFDTL lines and is converted to Int32
                    ' for the numeric placeholder.
                    scmdDetail.SetParameter("DocKey", Convert.ToInt32(objMasterRecordSet.FindField("DocKey").Value))
                    Dim objRecordSet As Object = MyComServer.DBManager.NewDataSet(scmdDetail.GenerateScript(False))

                    Dim nItemNumber As Integer = 0
                    objRecordSet.First()
                    While Not objRecordSet.eof
                        nItemNumber = nItemNumber + 1

                        ' The header is written with the first line, which gives the receiving
                        ' location.
                        If nItemNumber = 1 Then
                            ' Each line call below refers to this header by the same document
                            ' number. A transfer whose lines name different ToLocation values
                            ' still lands in the first line's location.
                            Using sqlcmd As New SqlClient.SqlCommand("pfSyncSQLAccAcStockReceiveMAddNewUpdateExists", sqlconn)
                                sqlcmd.CommandType = CommandType.StoredProcedure
                                sqlcmd.CommandTimeout = 600
                                With sqlcmd.Parameters
                                    ' The transfer's DocNo serves as both the receive ID and its
                                    ' reference number, so a rerun over the same dates sends the
                                    ' same ID again.
                                    .AddWithValue("AcStockReceiveMID", strDocNo)
                                    .AddWithValue("AcCompanyID", AcCompanyID)
                                    .AddWithValue("AcLocationID", objRecordSet.FindField("ToLocation").AsString)
                                    .AddWithValue("DocumentDate", dtDocumentDate)
                                    .AddWithValue("RefDocumentNo", strDocNo)
                                    .AddWithValue("DocumentRemark", objMasterRecordSet.FindField("Description").AsString)
                                    .AddWithValue("AcUserID", strAcUserID)
                                End With
                                sqlcmd.ExecuteNonQuery()
                            End Using
                        End If

                        Using sqlcmd As New SqlClient.SqlCommand("pfSyncSQLAccAcStockReceiveDAddNewUpdateExists", sqlconn)
                            sqlcmd.CommandType = CommandType.StoredProcedure
                            sqlcmd.CommandTimeout = 600
                            With sqlcmd.Parameters
                                .AddWithValue("AcStockReceiveMID", strDocNo)
                                ' ItemNo and the display order are the running count, not
                                ' ST_XFDTL.Seq: Seq values 10, 20 and 30 become 1, 2 and 3.
                                .AddWithValue("ItemNo", nItemNumber)
                                .AddWithValue("ItemDisplaySeq", nItemNumber)
                                .AddWithValue("AcCompanyID", AcCompanyID)
                                .AddWithValue("AcStockID", objRecordSet.FindField("ItemCode").AsString)
                                .AddWithValue("AcStockUOMID", objRecordSet.FindField("UOM").AsString)
                                .AddWithValue("ItemQuantity", CDec(objRecordSet.FindField("Qty").AsFloat))
                                .AddWithValue("ItemRemark1", objRecordSet.FindField("Description").AsString)
                                .AddWithValue("AcUserID", strAcUserID)
                            End With
                            sqlcmd.ExecuteNonQuery()
                        End Using

                        objRecordSet.Next()
                    End While

                    ' A transfer without lines books nothing.
                    If nItemNumber > 0 Then
                        ' Posting runs only after every line has been written. An exception on any
                        ' line jumps to the Catch and leaves that document unposted, though the
                        ' header and the earlier lines stay written.
                        Using sqlcmd As New SqlClient.SqlCommand("EXEC pfPostStockReceive @DocumentNo", sqlconn)
                            sqlcmd.CommandType = CommandType.Text
                            sqlcmd.CommandTimeout = 600
                            sqlcmd.Parameters.AddWithValue("DocumentNo", strDocNo)
                            sqlcmd.ExecuteNonQuery()
                        End Using
                    End If
                Catch ex As Exception
                    Me.SyncStatus = SyncStatusEnum.Failed
                    ' Each failed document gets two log lines: its number, then the message.
                    Me.SyncErrorLog.AppendLine(String.Format("Failed to download document: {0}", strDocNo))
                    Me.SyncErrorLog.AppendLine(ex.Message)
                End Try

                ' Outside the inner Try, so a failed document still moves the cursor on.
                objMasterRecordSet.Next()
            End While
        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            sqlconn.Close()
            If objMasterRecordSet IsNot Nothing Then
                objMasterRecordSet.EnableControls()
            End If
        End Try
    End Sub

End Class
