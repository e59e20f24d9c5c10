''' <summary>
''' Copies stock groups from the accounting COM server's ST_GROUP table into the local SQL Server
''' database, with one stored procedure call per row. Each class pairs a constructor that sets its
''' task ID with a DoSyncData override. DoSyncData opens a SqlConnection, reads the rows through
''' MyComServer.DBManager, advances the progress bar and upserts each group. The first class sends
''' only code and description. The second also sends the group's four sales and purchase account
''' numbers plus two discount accounts that it reads once for AcCompanyID. A failed row or step sets
''' SyncStatus to Failed and appends its message to SyncErrorLog.
''' </summary>
Public Class SQLAccountingTaskRun_Download_Stock_Group
    Inherits SQLAccountingTaskBase

    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()

        ' Sets the task ID for the plain stock group download; the GL posting class below sets a
        ' different enum value.
        AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_GROUP


    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base DoSyncData runs before this class opens its own connection and dataset.
        MyBase.DoSyncData()

        ' ORDER BY Code makes rows, and so the progress counter, advance in code order; this class
        ' reads only Code and Description.
        Dim SQL_Select As String = "SELECT Code, Description, Sales, SalesReturned, Purchase, PurchaseReturned, COSTINGMETHOD, ISACTIVE, LASTMODIFIED FROM ST_GROUP ORDER BY Code"
        Dim dbDataSet As Object = Nothing
        Dim ExistAcStockGroupID As String = Nothing

        SetProgressText("Download Stock Group...")

        'Open Connection
        Dim dbConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            dbConn.Open()

            'Open DataSet
            dbDataSet = MyComServer.DBManager.NewDataSet(SQL_Select)

            'Loop DataSet
            Dim RowCount As Integer = 0
            ' RecordCount sets the progress bar maximum, so an empty table gives a maximum of 0
            ' and the progress text never shows a row count.
            Dim TotalRows As Integer = dbDataSet.RecordCount

            pbarMaster.Properties.Maximum = TotalRows
            pbarMaster.Position = 0

            ' Controls are disabled for the whole loop; the Finally block re-enables them even
            ' when an error interrupts the loop.
            dbDataSet.DisableControls()

            dbDataSet.First()

            Do Until dbDataSet.eof
                RowCount += 1
                SetProgressText(String.Format("Download Stock Group [{0} / {1}]...", RowCount.ToString, TotalRows.ToString))
                pbarMaster.Position += 1
                ' Lets the UI repaint the progress text and bar between rows, since the loop runs
                ' on the calling thread.
                Application.DoEvents()

                Dim SgCode As String = dbDataSet.FindField("Code").AsString
                Dim SgDescription As String = dbDataSet.FindField("Description").AsString

                ' The per-row Try lets one failed upsert mark the sync as Failed while the
                ' remaining rows are still processed.
                Try
                    'Update / Insert Record
                    Using dbCmd As New SqlClient.SqlCommand("pfSyncSQLAccAcStockGroupAddNewUpdateExists", dbConn)
                        dbCmd.CommandType = CommandType.StoredProcedure
                        ' 600 seconds, so a slow stored procedure call is not cut off at the
                        ' default timeout.
                        dbCmd.CommandTimeout = 600

                        With dbCmd.Parameters
                            .AddWithValue("AcStockGroupID", SgCode)
                            .AddWithValue("AcStockGroupDesc", SgDescription)
                            .AddWithValue("AcUserID", "SMART") 'If process run automatically
                            dbCmd.ExecuteNonQuery()
                        End With
                    End Using

                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)

                End Try

                ' Sits after the inner Try, so the cursor still advances when a row fails; inside
                ' the Try, a failing row would repeat forever.
                dbDataSet.Next()
            Loop

        Catch ex As Exception
            ' Reached when opening the connection, creating the dataset or reading a field fails,
            ' and this ends the remaining loop.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            dbConn.Close()
            ' The null check covers a failure before NewDataSet returned, when there is no dataset
            ' to re-enable.
            If dbDataSet IsNot Nothing Then dbDataSet.EnableControls()

        End Try

    End Sub


End Class


Public Class SQLAccountingTaskRun_Download_Stock_Group_As_GLPost
    Inherits SQLAccountingTaskBase

    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()

        ' Sets the task ID for the GL posting variant of the stock group download.
        AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST

    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim SQL_Select As String = "SELECT Code, Description, Sales, SalesReturned, Purchase, PurchaseReturned, COSTINGMETHOD, ISACTIVE, LASTMODIFIED FROM ST_GROUP ORDER BY Code"
        Dim dbDataSet As Object = Nothing
        Dim ExistAcStockGroupID As String = Nothing

        SetProgressText("Download Stock Group As GL Post...")

        'Open Sql Connection
        Dim dbConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        ' Captured before the loop; the stored procedure call below passes AcCompanyID directly,
        ' with the same value.
        Dim ConnectedCompanyID As String = AcCompanyID

        'Get Discount Accounts from Acc Comp Syst Setting
        Dim ExistAcCompanyID As String = Nothing

        ' These stay empty strings when the company has no row in AcCompanySystemSetting, and they
        ' are sent as empty strings.
        Dim AccountNoSalesDiscount As String = String.Empty
        Dim AccountNoPurchaseDiscount As String = String.Empty

        Try
            dbConn.Open()

            Dim dt As New DataTable

            ' Read once before the loop, because every stock group gets the same company-level
            ' discount accounts.
            Using dbCommand As New SqlClient.SqlDataAdapter("SELECT AccountNoSalesDiscount, AccountNoPurchaseDiscount FROM AcCompanySystemSetting WHERE AcCompanyID = @AcCompanyID", dbConn)

                dbCommand.SelectCommand.CommandType = CommandType.Text
                dbCommand.SelectCommand.CommandTimeout = 600
                dbCommand.SelectCommand.Parameters.AddWithValue("AcCompanyID", ConnectedCompanyID)
                dbCommand.Fill(dt)


            End Using

            If dt.Rows.Count > 0 Then

                ' Only the first row is used if several match, and ToString turns a DBNull value
                ' into an empty string.
                AccountNoSalesDiscount = dt.Rows(0)("AccountNoSalesDiscount").ToString()
                AccountNoPurchaseDiscount = dt.Rows(0)("AccountNoPurchaseDiscount").ToString()

            End If

            'Open DataSet
            dbDataSet = MyComServer.DBManager.NewDataSet(SQL_Select)

            'Loop DataSet
            Dim RowCount As Integer = 0
            Dim TotalRows As Integer = dbDataSet.RecordCount

            pbarMaster.Properties.Maximum = TotalRows
            pbarMaster.Position = 0

            dbDataSet.DisableControls()

            dbDataSet.First()

            Do Until dbDataSet.eof
                RowCount += 1
                SetProgressText(String.Format("Download Stock Group [{0} / {1}]...", RowCount.ToString, TotalRows.ToString))
                pbarMaster.Position += 1
                Application.DoEvents()

                Dim SgCode As String = dbDataSet.FindField("Code").AsString
                Dim SgDescription As String = dbDataSet.FindField("Description").AsString
                ' The four account columns are sent unchanged as the posting's sales, sales
                ' return, purchase and purchase return accounts.
                Dim SgSales As String = dbDataSet.FindField("Sales").AsString
                Dim SgSalesReturned As String = dbDataSet.FindField("SalesReturned").AsString
                Dim SgPurchase As String = dbDataSet.FindField("Purchase").AsString
                Dim SgPurchaseReturned As String = dbDataSet.FindField("PurchaseReturned").AsString
                'save Sales, Sales Return, Purchase, Purchase Return



                Try
                    'Update / Insert Record
                    Using dbCmd As New SqlClient.SqlCommand("pfSyncSQLAccAcStockGLPostingAddNewUpdateExists", dbConn)
                        dbCmd.CommandType = CommandType.StoredProcedure
                        dbCmd.CommandTimeout = 600

                        With dbCmd.Parameters
                            ' The stock group code becomes the GL posting ID, so each group maps
                            ' to one posting record per upsert.
                            .AddWithValue("AcStockGLPostingID", SgCode)
                            .AddWithValue("AcStockGLPostingDesc", SgDescription)
                            .AddWithValue("AcCompanyID", AcCompanyID)
                            .AddWithValue("AccountNoSales", SgSales)
                            .AddWithValue("AccountNoSalesReturn", SgSalesReturned)
                            .AddWithValue("AccountNoPurchase", SgPurchase)
                            .AddWithValue("AccountNoPurchaseReturn", SgPurchaseReturned)
                            .AddWithValue("AccountNoSalesDiscount", AccountNoSalesDiscount)
                            .AddWithValue("AccountNoPurchaseDiscount", AccountNoPurchaseDiscount)
                            .AddWithValue("AcUserID", "SMART") 'If process run automatically
                            dbCmd.ExecuteNonQuery()
                        End With
                    End Using

                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)

                End Try

                ' Advances the cursor whether or not the upsert succeeded, which keeps a failing
                ' row from looping forever.
                dbDataSet.Next()
            Loop

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            dbConn.Close()
            ' Runs even when the settings query failed, in which case dbDataSet is still Nothing
            ' and is skipped.
            If dbDataSet IsNot Nothing Then dbDataSet.EnableControls()
        End Try

    End Sub
End Class
