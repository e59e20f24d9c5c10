''' <summary>
''' Copies the accounting package's stock items into the local SQL Server database, with one
''' stored-procedure call per item. The constructor only sets the task ID, and RunProcess only
''' forwards to the base. DoSyncData reads the rows through the COM server's DBManager dataset and
''' writes them over a separate SqlConnection. The progress text and the master bar advance once per
''' row. A failure, whether for one row or for the whole run, sets SyncStatus to Failed and appends
''' the exception message to SyncErrorLog instead of propagating.
''' </summary>
Public Class SQLAccountingTaskRun_Download_Stock
    Inherits SQLAccountingTaskBase

    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()

        ' The task ID is the only thing this constructor adds to the base. It marks this instance
        ' as the stock download among the SQLAccountingTaskEnum values.
        AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK

    End Sub

    ''' <summary>
    ''' Pulls every stock item with its base UOM from the accounting package in Code order and
    ''' passes each one to the add-or-update procedure.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Only base-UOM rows pass the filter, so each item normally yields one row. An item with
        ' no base row in ST_ITEM_UOM drops out of the inner join and is not downloaded.
        Dim SQL_Select As String = "SELECT s.Code, s.Description, s.Description2, s.StockGroup, s.IsActive, u.UOM, u.Rate, u.RefCost, u.RefPrice FROM ST_ITEM s INNER JOIN ST_ITEM_UOM u ON s.CODE = u.CODE WHERE u.IsBase = '1' ORDER BY s.Code"
        Dim dbDataSet As Object = Nothing

        SetProgressText("Download Stock...")

        'Open Connection
        Dim dbConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        ' Failures outside the per-row Try, such as opening the connection or the dataset, end the
        ' whole run through the outer Catch.
        Try
            dbConn.Open()

            'Open DataSet
            dbDataSet = MyComServer.DBManager.NewDataSet(SQL_Select)

            'Loop DataSet
            Dim RowCount As Integer = 0
            ' The count is taken before the loop to size the progress bar, so the bar reaches its
            ' maximum when the last row is handled.
            Dim TotalRows As Integer = dbDataSet.RecordCount

            pbarMaster.Properties.Maximum = TotalRows
            pbarMaster.Position = 0

            ' Suspends the dataset's control updates while the rows are walked. The Finally block
            ' re-enables them even if the loop throws.
            dbDataSet.DisableControls()

            dbDataSet.First()

            Do Until dbDataSet.eof
                RowCount += 1
                SetProgressText(String.Format("Download Stock [{0} / {1}]...", RowCount.ToString, TotalRows.ToString))
                pbarMaster.Position += 1
                ' Lets the UI repaint the progress text and bar, because the loop runs on the
                ' calling thread.
                Application.DoEvents()

                Dim StCode As String = dbDataSet.FindField("Code").AsString
                Dim StDescription As String = dbDataSet.FindField("Description").AsString
                Dim StDescription2 As String = dbDataSet.FindField("Description2").AsString
                Dim StGroup As String = dbDataSet.FindField("StockGroup").AsString
                Dim StActive As String = dbDataSet.FindField("IsActive").AsString
                Dim StUOM As String = dbDataSet.FindField("UOM").AsString
                ' AsFloat yields a floating value, and CDec turns it into the Decimal the
                ' procedure parameters receive.
                Dim StRate As Decimal = CDec(dbDataSet.FindField("Rate").AsFloat)
                Dim StRefCost As Decimal = CDec(dbDataSet.FindField("RefCost").AsFloat)
                Dim StRefPrice As Decimal = CDec(dbDataSet.FindField("RefPrice").AsFloat)

                ' A failing row marks the whole sync as failed and logs its message, but the
                ' remaining rows are still saved.
                Try
                    'Update / Insert Record
                    Using dbCmd As New SqlClient.SqlCommand("pfSyncSQLAccAcStockAddNewUpdateExists", dbConn)
                        dbCmd.CommandType = CommandType.StoredProcedure
                        ' Each call may run for up to 600 seconds before the command times out.
                        dbCmd.CommandTimeout = 600

                        With dbCmd.Parameters
                            .AddWithValue("AcStockID", StCode)
                            .AddWithValue("AcStockUOMID", StUOM)
                            .AddWithValue("AcCompanyID", AcCompanyID)
                            .AddWithValue("StockDescription1", StDescription)
                            .AddWithValue("StockDescription2", StDescription2)
                            .AddWithValue("AcStockGroupID", StGroup)
                            .AddWithValue("StockUOMRate", StRate)
                            .AddWithValue("StockCost", StRefCost)
                            .AddWithValue("StockPrice1", StRefPrice)
                            ' The accounting package writes booleans as T/F or True/False (see
                            ' SQLAccounting_TrueValue).
                            If StActive.Equals(SQLAccounting_TrueValue, StringComparison.OrdinalIgnoreCase) Then
                                .AddWithValue("StockIsActive", "Y")
                            Else
                                .AddWithValue("StockIsActive", "N")
                            End If
                            .AddWithValue("AcUserID", "SMART") 'If process run automatically
                            dbCmd.ExecuteNonQuery()
                        End With
                    End Using

                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)

                End Try

                ' Advancing sits outside the per-row Try, so a failed row still moves the cursor
                ' on. Without this the loop would retry the same row endlessly.
                dbDataSet.Next()
            Loop

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Runs whether or not Open succeeded. EnableControls is skipped only when NewDataSet
            ' produced no dataset.
            dbConn.Close()
            If dbDataSet IsNot Nothing Then dbDataSet.EnableControls()

        End Try

    End Sub

End Class
