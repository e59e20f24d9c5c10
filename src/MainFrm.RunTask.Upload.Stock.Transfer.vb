''' <summary>
''' Uploads stock transfer documents from the local SQL Server database into the accounting system
''' as ST_XF documents. It first reads the document headers through a stored procedure, closes the
''' connection, then reopens it for the per-document work. For each header it reads the detail lines
''' and deletes any ST_XF with the same DocNo. It then creates the header and its lines, saves them,
''' and calls a procedure that records the upload for this project and user. Each document has its
''' own error handler, so a failing document is logged, its upload record is deleted and the loop
''' goes on. It relies on the inherited MyComServer, progress bar, SyncStatus and SyncErrorLog.
''' </summary>
Public Class SQLAccountingTaskRun_Upload_Stock_Transfer
    Inherits SQLAccountingTaskBase
    Public Overrides Sub RunProcess(ByRef paramComServer As Object, ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub
    Public Sub New()
        ' The header query sends this ID as AcSQLAccTaskID, so the constructor must set it first.
        Me.AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_UPLOAD_STOCK_TRANSFER
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtSelect As New DataTable
        Dim Con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            Con.Open()
            Using da As New SqlClient.SqlDataAdapter("pfSyncSQLAccAcStockTransferMSelect", Con)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                With da.SelectCommand.Parameters
                    .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                    .AddWithValue("AcSQLAccTaskID", Me.AcSQLAccTaskID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType())
                End With
                da.Fill(dtSelect)
            End Using
        Catch ex As Exception
            ' A failed header select leaves dtSelect empty, so the loop below uploads nothing.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            Con.Close()
        End Try

        Try
            ' The connection is reopened because the Finally block above closed it. Every detail
            ' query and command in the loop shares it until the outer Finally.
            Con.Open()
            Call SetProgressText("Sync Stock Transfer...")
            Dim counter As Integer = 0
            Dim count As Integer = dtSelect.Rows.Count
            pbarMaster.Properties.Maximum = count
            pbarMaster.Position = 0
            For Each dr As DataRow In dtSelect.Rows
                counter += 1
                Me.SetProgressText(String.Format("Sync Stock Transfer [{0} / {1}]...", counter.ToString(), count.ToString()))
                pbarMaster.Position += 1
                Application.DoEvents()

                ' Each document gets its own Try, so an error in one document is logged and the
                ' loop moves on to the next.
                Try
                    Dim strDocNo As String = dr("AcStockTransferMID").ToString
                    Dim strLocationFrom As String = dr("AcLocationIDFrom").ToString
                    Dim strLocationTo As String = dr("AcLocationIDTo").ToString
                    Dim strCompanyCode As String = dr("AcCompanyID").ToString

                    ' Convert.ToDateTime throws on DBNull, and that error lands in this document's
                    ' Catch.
                    Dim dtDocumentDate As Date = Convert.ToDateTime(dr("DocumentDate"))
                    Dim DocumentRemark As String = dr("DocumentRemark").ToString()

                    Call SetProgressText(String.Format("Sync Stock Transfer: {0} [{1} / {2}]...", strDocNo, counter.ToString, count.ToString))
                    Application.DoEvents()

                    Dim dtDtl As New DataTable
                    ' Sorting by ItemNo keeps the detail rows in source order, and each ItemNo
                    ' becomes the line's Seq.
                    Using da As New SqlClient.SqlDataAdapter("SELECT * FROM AcStockTransferD WHERE AcStockTransferMID = @DocumentNo ORDER BY ItemNo", Con)
                        da.SelectCommand.CommandType = CommandType.Text
                        da.SelectCommand.CommandTimeout = 600
                        da.SelectCommand.Parameters.AddWithValue("DocumentNo", strDocNo)
                        da.Fill(dtDtl)
                    End Using

                    'Delete Exists Document
                    Call DoDeleteTransactionByDocumentNo(strDocNo)

                    ' The existing document is deleted before this point, so a re-upload is
                    ' rebuilt from the current detail lines and does not merge with old ones.
                    Dim STXF = MyComServer.BizObjects.Find("ST_XF")
                    Dim cds = STXF.DataSets.Find("MainDataSet")
                    Dim cdsDocDetail = STXF.DataSets.Find("cdsDocDetail")

                    ' If a document with this DocNo is still found, nothing is written to it, but
                    ' the tracking procedure below still runs.
                    Dim key As Object = STXF.FindKeyByRef("DocNo", strDocNo)
                    If IsDBNull(key) Then
                        STXF.[New]()
                        cds.FindField("DocKey").value = -1
                        cds.FindField("DocNo").AsString = strDocNo
                        cds.FindField("DocDate").value = dtDocumentDate
                        ' PostDate is given the same value as DocDate.
                        cds.FindField("PostDate").value = dtDocumentDate
                        cds.FindField("Description").AsString = DocumentRemark

                        For Each drDtl As DataRow In dtDtl.Rows
                            cdsDocDetail.Append()
                            cdsDocDetail.FindField("DtlKey").value = -1
                            cdsDocDetail.FindField("DocKey").value = -1
                            cdsDocDetail.FindField("Seq").value = Convert.ToInt32(drDtl("ItemNo"))
                            cdsDocDetail.FindField("Description").AsString = drDtl("ItemRemark1").ToString
                            cdsDocDetail.FindField("Qty").AsFloat = Convert.ToDecimal(drDtl("ItemQuantity"))
                            cdsDocDetail.FindField("ItemCode").AsString = drDtl("AcStockID").ToString
                            cdsDocDetail.FindField("UOM").AsString = drDtl("AcStockUOMID").ToString
                            ' Every line takes its From and To locations from the header row, so
                            ' all lines of one document move stock between the same pair of
                            ' locations.
                            cdsDocDetail.FindField("FromLocation").AsString = strLocationFrom
                            cdsDocDetail.FindField("ToLocation").AsString = strLocationTo
                            cdsDocDetail.post()
                        Next
                        ' The header is saved even when dtDtl has no rows.
                        STXF.Save()
                        STXF.close()
                    Else
                        'Do Nothing
                    End If

                    ' Runs for both new and found documents and records the upload against
                    ' DocumentNo, the project and SyncBy.
                    Using cmd As New SqlClient.SqlCommand("pfSyncSQLAccAcSQLAccUploadStockTransferAddNewUpdateExists", Con)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = 600
                        With cmd.Parameters
                            .AddWithValue("DocumentNo", strDocNo)
                            .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                            .AddWithValue("AcUserID", Me.SyncBy)
                        End With
                        cmd.ExecuteNonQuery()
                    End Using

                Catch ex As Exception
                    ' The whole task is marked Failed, but the loop continues with the next
                    ' document.
                    Me.SyncStatus = SyncStatusEnum.Failed
                    Me.SyncErrorLog.AppendLine(String.Format("Failed to upload document: {0}", dr("AcStockTransferMID").ToString))
                    Me.SyncErrorLog.AppendLine(ex.Message)

                    ' Removes this document's upload record for the project. An exception thrown
                    ' here escapes to the outer Catch and ends the loop.
                    Using oCmd As New SqlClient.SqlCommand("DELETE AcSQLAccUploadStockTransfer WHERE DocumentNo = @DocumentNo AND AcSQLAccProjectMID = @AcSQLAccProjectMID", Con)
                        oCmd.CommandType = CommandType.Text
                        oCmd.CommandTimeout = 600
                        With oCmd.Parameters
                            .AddWithValue("DocumentNo", dr("DocumentNo").ToString)
                            .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                        End With
                        oCmd.ExecuteNonQuery()
                    End Using

                End Try
            Next
        Catch ex As Exception
            ' Errors outside a single document, such as failing to reopen the connection, stop all
            ' remaining documents.
            Me.SyncStatus = SyncStatusEnum.Failed
            Me.SyncErrorLog.AppendLine(ex.Message)
        Finally
            Con.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Delegates to DoDelete_ST_XF, which is the only deletion performed here.
    ''' </summary>
    Private Sub DoDeleteTransactionByDocumentNo(strDocumentNo As String)
        Call DoDelete_ST_XF(strDocumentNo) 'Stock Transfer (XF)
    End Sub

    Private Sub DoDelete_ST_XF(strDocumentNo As String)
        Dim dt As DataTable = Nothing
        Dim strSQL As String = String.Empty
        Dim errMsg As String = String.Empty
        ' Builds the DocKey lookup with the document number bound as a parameter, then runs the
        ' generated script through MySQLAccountingManager.
        Dim scmd As New SymeTra("SELECT DocKey FROM ST_XF WHERE DocNo = @DocumentNo#s")
        scmd.SetParameter("DocumentNo", strDocumentNo, True)

        strSQL = scmd.GenerateScript(False)
        dt = MySQLAccountingManager.DoQueryToDatatable(strSQL, errMsg)
        ' Opens and deletes every DocKey returned, so all ST_XF documents sharing this DocNo are
        ' removed.
        For Each dr As DataRow In dt.Rows
            Dim BO = MyComServer.BizObjects.Find("ST_XF")
            BO.Params.Find("DocKey").Value = dr("DocKey").ToString
            BO.Open()
            BO.Delete()
            BO.Close()
        Next
        dt = Nothing
    End Sub

End Class
