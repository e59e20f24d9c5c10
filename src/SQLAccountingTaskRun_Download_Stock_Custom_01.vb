''' <summary>
''' Copies stock items into the local SQL Server database with one stored-procedure call per unit of
''' measure rather than per item. Rows come from the accounting package through the COM server's
''' DBManager dataset, and the writes go over a separate SqlConnection. RunProcess only forwards to
''' the base, and the constructor sets the task ID. Two locals carried across loop iterations
''' remember the current item's base UOM. When a row fails, the error is logged with its item code
''' and UOM, and the loop goes on.
''' </summary>
Public Class SQLAccountingTaskRun_Download_Stock_Custom_01
    Inherits SQLAccountingTaskBase

    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()

        AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_CUSTOM_01

    End Sub

    ''' <summary>
    ''' Like SQLAccountingTaskRun_Download_Stock, but every UOM of an item is downloaded, each with
    ''' its own rate, cost and price, and with the item's base UOM alongside.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Within an item the base UOM comes first, so its code is known before the other UOMs.
        Dim SQL_Select As String = "SELECT s.Code, s.Description, s.Description2, s.StockGroup, s.IsActive, u.UOM, u.Rate, u.RefCost, u.RefPrice, u.IsBase FROM ST_ITEM s INNER JOIN ST_ITEM_UOM u ON s.CODE = u.CODE ORDER BY s.Code, u.IsBase DESC, u.UOM"
        Dim dbDataSet As Object = Nothing
        ' Recorded as the user on every write of this run.
        Dim strAcUserID As String = "PROCESS MANAGER"

        SetProgressText("Download Stock...")

        Dim dbConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            dbConn.Open()

            dbDataSet = MyComServer.DBManager.NewDataSet(SQL_Select)

            Dim RowCount As Integer = 0
            Dim TotalRows As Integer = dbDataSet.RecordCount

            pbarMaster.Properties.Maximum = TotalRows
            pbarMaster.Position = 0

            dbDataSet.DisableControls()

            dbDataSet.First()

            ' Hold the item code whose base UOM is known, and that UOM. They persist across rows
            ' so the non-base rows of the same item reuse them.
            Dim StCodeOfBaseUOM As String = String.Empty
            Dim StBaseUOM As String = String.Empty

            Do Until dbDataSet.eof
                RowCount += 1
                SetProgressText(String.Format("Download Stock [{0} / {1}]...", RowCount.ToString, TotalRows.ToString))
                pbarMaster.Position += 1
                Application.DoEvents()

                Dim StCode As String = dbDataSet.FindField("Code").AsString
                Dim StUOM As String = dbDataSet.FindField("UOM").AsString
                ' Example: rows A/PCS/1, A/BOX/0 and A/CTN/0 give base PCS to all three. For an
                ' item B with no base row, its first row B/BOX/0 differs from the remembered code
                ' A, so BOX becomes B's base and B/CTN reuses it. The UOM sort makes that the
                ' alphabetically first UOM.
                If dbDataSet.FindField("IsBase").AsString = "1" OrElse StCode <> StCodeOfBaseUOM Then
                    StCodeOfBaseUOM = StCode
                    StBaseUOM = StUOM
                End If
                Dim StActive As String = dbDataSet.FindField("IsActive").AsString

                Try
                    Using dbCmd As New SqlClient.SqlCommand("pfSyncSQLAccAcStockAddNewUpdateExists", dbConn)
                        dbCmd.CommandType = CommandType.StoredProcedure
                        dbCmd.CommandTimeout = 600

                        With dbCmd.Parameters
                            .AddWithValue("AcStockID", StCode)
                            .AddWithValue("AcStockUOMID", StUOM)
                            .AddWithValue("AcCompanyID", AcCompanyID)
                            .AddWithValue("StockDescription1", dbDataSet.FindField("Description").AsString)
                            .AddWithValue("StockDescription2", dbDataSet.FindField("Description2").AsString)
                            .AddWithValue("AcStockGroupID", dbDataSet.FindField("StockGroup").AsString)
                            .AddWithValue("StockUOMRate", CDec(dbDataSet.FindField("Rate").AsFloat))
                            .AddWithValue("StockCost", CDec(dbDataSet.FindField("RefCost").AsFloat))
                            .AddWithValue("StockPrice1", CDec(dbDataSet.FindField("RefPrice").AsFloat))
                            If StActive.Equals(SQLAccounting_TrueValue, StringComparison.OrdinalIgnoreCase) Then
                                .AddWithValue("StockIsActive", "Y")
                            Else
                                .AddWithValue("StockIsActive", "N")
                            End If
                            ' Sent with every row, including the base row itself, where it equals
                            ' AcStockUOMID.
                            .AddWithValue("AcStockUOMIDBaseID", StBaseUOM)
                            .AddWithValue("AcUserID", strAcUserID)
                            dbCmd.ExecuteNonQuery()
                        End With
                    End Using

                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    ' The code and UOM prefix, for example "A BOX: message", shows which row
                    ' failed, since one item spans several calls.
                    SyncErrorLog.AppendLine(String.Format("{0} {1}: {2}", StCode, StUOM, ex.Message))

                End Try

                ' Outside the per-row Try, so a failed row still advances the cursor.
                dbDataSet.Next()
            Loop

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            dbConn.Close()
            ' EnableControls undoes the DisableControls call whenever a dataset was created.
            If dbDataSet IsNot Nothing Then dbDataSet.EnableControls()

        End Try

    End Sub

End Class
