' Uploads stock transfer documents from the local SQL Server database into SQL Accounting through
' its COM server object. DoSyncData first fetches the master rows due for upload with a stored
' procedure. For each row it then reads the detail lines, deletes any ST_XF document with the same
' number, rebuilds the header and lines through the ST_XF business object, and records the upload
' with a second procedure. One connection is opened, closed and reopened across the two phases.
' Each document has its own error handler, so a failure marks the sync Failed, is logged, and the
' loop moves on.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors

Public Class SQLAccountingTaskRun_Upload_Stock_Transfer_Custom_01
    Inherits SQLAccountingTaskBase

    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' The task ID set here is also passed to the select procedure, so the rows it returns depend
    ''' on it.
    ''' </summary>
    Public Sub New()
        MyBase.AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01
    End Sub

    ''' <summary>
    ''' The base work runs first, then a fetch phase and an upload phase, each with its own Try
    ''' block.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' If the fetch fails, this table stays empty and the upload loop runs zero times, while
        ' the status is already Failed.
        Dim dtChk As New DataTable
        Dim cnChk As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            cnChk.Open()

            Using da As New SqlDataAdapter("pfSyncSQLAccAcStockTransferMSelect", cnChk)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                With da.SelectCommand.Parameters
                    .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                    .AddWithValue("AcSQLAccTaskID", Me.AcSQLAccTaskID)
                    .AddWithValue("IsUpdateOnly", "Y") ' "Y|N"
                    ' Together with the project and task IDs, these values decide which master
                    ' rows come back.
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                    da.Fill(dtChk)
                End With
            End Using

        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            cnChk.Close()
        End Try

        Try
            ' This reopens the same connection closed in the first Finally; it is disposed only at
            ' the very end.
            cnChk.Open()

            SetProgressText("Sync Stock Transfer...")
            Dim cnt As Integer = 0
            Dim totcnt As Integer = dtChk.Rows.Count
            ' With 3 rows the bar's maximum is 3, and it reaches 3 as the text moves from "[1 /
            ' 3]" to "[3 / 3]".
            pbarMaster.Properties.Maximum = totcnt
            pbarMaster.Position = 0

            For Each dr As DataRow In dtChk.Rows
                cnt += 1
                SetProgressText(String.Format("Sync Stock Transfer [{0} / {1}]...", cnt.ToString(), totcnt.ToString()))
                pbarMaster.Position += 1
                ' This lets the form repaint the progress text and bar during the long loop.
                Application.DoEvents()

                ' A failure here affects only the current document; the loop continues with the
                ' next row.
                Try

                    Dim strDocumentNo As String
                    Dim strAcLocationIDFrom As String
                    Dim strAcLocationIDTo As String
                    Dim strAcCompanyID As String
                    Dim DocumentDate As Date
                    Dim DocumentRemark As String

                    ' The master ID is used both as the SQL Accounting DocNo and as the key for
                    ' the detail lookup.
                    strDocumentNo = dr("AcStockTransferMID").ToString()
                    strAcLocationIDFrom = dr("AcLocationIDFrom").ToString()
                    strAcLocationIDTo = dr("AcLocationIDTo").ToString()
                    strAcCompanyID = dr("AcCompanyID").ToString()
                    DocumentDate = Convert.ToDateTime(dr("DocumentDate"))
                    DocumentRemark = dr("DocumentRemark").ToString

                    SetProgressText(String.Format("Sync Stock Transfer: {0} [{1} / {2}]...", strDocumentNo, cnt.ToString(), totcnt.ToString()))
                    Application.DoEvents()

                    ' Get StockTransferD
                    Dim dtChildChk As New DataTable
                    ' Ordering by ItemNo keeps the lines in sequence, since ItemNo also becomes
                    ' each line's Seq.
                    Using da As New SqlDataAdapter("SELECT * FROM AcStockTransferD WHERE AcStockTransferMID = @DocumentNo ORDER BY ItemNo", cnChk)
                        da.SelectCommand.CommandType = CommandType.Text
                        da.SelectCommand.CommandTimeout = 600
                        da.SelectCommand.Parameters.AddWithValue("DocumentNo", strDocumentNo)
                        da.Fill(dtChildChk)
                    End Using

                    ' Deleted All In SQL Acc
                    Me.DoDeleteTransactionByDocumentNo(strDocumentNo)

                    ' At this point any existing ST_XF document with this number has already been
                    ' deleted.
                    Dim MyBizObj = MyComServer.BizObjects.Find("ST_XF")
                    Dim MyDataSet = MyBizObj.DataSets.Find("MainDataSet")
                    Dim MyDetailDataSet = MyBizObj.DataSets.Find("cdsDocDetail")

                    ' The code treats a DBNull key as meaning no document with this DocNo exists.
                    ' If one still exists, creation is skipped, but the upload is still recorded
                    ' below.
                    Dim KeyByRef = MyBizObj.FindKeyByRef("DocNo", strDocumentNo)

                    If IsDBNull(KeyByRef) Then

                        Call MyBizObj.[New]()
                        MyDataSet.FindField("DocKey").value = -1
                        MyDataSet.FindField("DocNo").AsString = strDocumentNo
                        MyDataSet.FindField("DocDate").value = DocumentDate
                        MyDataSet.FindField("PostDate").value = DocumentDate
                        MyDataSet.FindField("Description").AsString = DocumentRemark

                        ' Insert Child 
                        For Each drChild As DataRow In dtChildChk.Rows
                            Call MyDetailDataSet.Append
                            MyDetailDataSet.FindField("DtlKey").value = -1
                            ' Each line gets the same -1 DocKey as the header being built.
                            MyDetailDataSet.FindField("DocKey").value = -1
                            MyDetailDataSet.FindField("Seq").value = Convert.ToInt32(drChild("ItemNo"))
                            MyDetailDataSet.FindField("Description").AsString = drChild("ItemRemark1").ToString
                            MyDetailDataSet.FindField("Qty").AsFloat = Convert.ToDecimal(drChild("ItemQuantity"))
                            MyDetailDataSet.FindField("ItemCode").AsString = drChild("AcStockID").ToString
                            MyDetailDataSet.FindField("UOM").AsString = drChild("AcStockUOMID").ToString
                            ' Every line takes the header's from and to locations; the detail rows
                            ' supply no locations of their own.
                            MyDetailDataSet.FindField("FromLocation").AsString = strAcLocationIDFrom
                            MyDetailDataSet.FindField("ToLocation").AsString = strAcLocationIDTo

                            ' Each line is posted before the next Append starts a new one.
                            Call MyDetailDataSet.Post()
                        Next

                        ' The header and all posted lines are saved together; Close follows only
                        ' on success.
                        Call MyBizObj.Save()
                        MyBizObj.close()
                    End If

                    ' This runs whether the document was created or skipped.
                    Using cmd As New SqlCommand("pfSyncSQLAccAcSQLAccUploadStockTransferAddNewUpdateExists", cnChk)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = 600
                        With cmd.Parameters
                            .AddWithValue("DocumentNo", strDocumentNo)
                            .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                            .AddWithValue("AcUserID", Me.SyncBy)
                            cmd.ExecuteNonQuery()
                        End With
                    End Using

                Catch ex As Exception
                    Me.SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(String.Format("Failed to upload document: {0}", dr("AcStockTransferMID").ToString()))
                    SyncErrorLog.AppendLine(ex.Message)
                    ' On failure, any AcSQLAccUploadStockTransfer row for this document and
                    ' project is removed.
                    Using cmd As New SqlCommand("DELETE AcSQLAccUploadStockTransfer WHERE DocumentNo = @DocumentNo AND AcSQLAccProjectMID = @AcSQLAccProjectMID", cnChk)
                        cmd.CommandType = CommandType.Text
                        cmd.CommandTimeout = 600
                        With cmd.Parameters
                            .AddWithValue("DocumentNo", dr("DocumentNo").ToString)
                            .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                            cmd.ExecuteNonQuery()
                        End With
                    End Using
                End Try

            Next

        Catch ex As Exception
            ' This catches errors outside the per-document handler, such as failing to reopen the
            ' connection.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            cnChk.Close()
            cnChk.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Deletion is routed through this wrapper, which only clears ST_XF documents.
    ''' </summary>
    Private Sub DoDeleteTransactionByDocumentNo(ByVal strDocumentNo As String)
        Call DoDelete_ST_XF(strDocumentNo)
    End Sub

    Private Sub DoDelete_ST_XF(ByVal strDocumentNo As String)

        Dim dt As DataTable = Nothing
        Dim sm As String = String.Empty

        ' This looks up every DocKey in SQL Accounting's ST_XF table with the given document
        ' number.
        Dim sc As New SymeTra("SELECT DocKey FROM ST_XF WHERE DocNo = @DocumentNo#s")
        sc.SetParameter("DocumentNo", strDocumentNo, True)
        dt = MySQLAccountingManager.DoQueryToDatatable(sc.GenerateScript(False), sm)

        ' With zero matches nothing is deleted; with several matches, each one is opened and
        ' deleted in turn.
        For Each dr As DataRow In dt.Rows
            Dim MyBizObj = MyComServer.BizObjects.Find("ST_XF")
            ' The DocKey parameter selects which document Open loads, and Delete removes that
            ' document.
            MyBizObj.Params.Find("DocKey").Value = dr("DocKey").ToString
            MyBizObj.Open()
            MyBizObj.Delete()
            MyBizObj.Close()
        Next

    End Sub

End Class
