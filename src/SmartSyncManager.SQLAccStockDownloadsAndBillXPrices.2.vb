' Runs scheduled sync jobs for SmartSyncManager. Three methods share one pattern. A stored
' procedure lists the active auto-task rows for one task ID. For each row, a SQLAccountingManager
' connects with that row's settings, a SQLAccountingTaskManager takes the shared progress controls
' and SyncErrorLog and runs the task, and the connection is released. The fourth method reads the
' enabled BillX stores, posts each changed product price through BillXAPIManager, and writes each
' outcome back to AcBillXProductAs over the same open connection. Each method returns True only
' when its outer loop completes without an exception reaching its outer Catch.
Imports System.Data.SqlClient
Imports System.Text
Imports Newtonsoft

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Runs the stock-download task once for every company/project row the stored procedure returns
    ''' for this task ID. It returns False if any row fails, and stops at that row.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_STOCK() As Boolean
        Dim lrestate As Boolean = False

        Dim ldt As New DataTable
        Dim lcon As New System.Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            lcon.Open()

            ' The enum member's ToString gives its name, for example "SQLACC_DOWNLOAD_STOCK",
            ' which becomes the AcSQLAccTaskID parameter value.
            Dim lSQLStr As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using ldadp As New System.Data.SqlClient.SqlDataAdapter(lSQLStr, lcon)
                ldadp.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is in seconds, so 600 allows the procedure ten minutes before Fill
                ' throws into the outer Catch.
                ldadp.SelectCommand.CommandTimeout = 600

                With ldadp.SelectCommand.Parameters
                    .AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK.ToString)
                End With
                ldadp.Fill(ldt)
            End Using

            ' If the procedure returns no rows, the loop body never runs and the method still
            ' returns True.
            For Each drow As DataRow In ldt.Rows
                Dim lcAcCompanyID As String = drow.Item("AcCompanyID").ToString
                Dim lcAcSQLAccProjectMID As String = drow.Item("AcSQLAccProjectMID").ToString
                Dim lcSQLAccDCFFullName As String = drow.Item("SQLAccDCFFullName").ToString
                Dim lcSQLAccDBName As String = drow.Item("SQLAccDBName").ToString
                Dim lcSQLAccUserName As String = drow.Item("SQLAccUserName").ToString
                Dim lcSQLAccUserPassword As String = drow.Item("SQLAccUserPassword").ToString

                ' Each row gets its own manager built from that row's connection settings, so rows
                ' can point at different databases and user accounts.
                Dim lcSQLAccountingManager As New SQLAccountingManager(lcSQLAccDCFFullName, lcSQLAccDBName, lcSQLAccUserName, lcSQLAccUserPassword)

                Try
                    ' Initialization must succeed before the task manager is built, because the
                    ' task manager takes its MyComServer from this manager.
                    If lcSQLAccountingManager.DoInitializeConnection(True) = True Then

                        ' The task manager receives FAcDBConnection rather than lcon. lcon is used
                        ' here only to read the task list.
                        Dim lcSQLAccountingTaskManager As New SQLAccountingTaskManager(FAcDBConnection)
                        lcSQLAccountingTaskManager.AcCompanyID = lcAcCompanyID
                        lcSQLAccountingTaskManager.AcSQLAccProjectMID = lcAcSQLAccProjectMID

                        ' The trigger method, label, progress bar and error log are the caller's
                        ' own references, so the task can update the same UI and log that this
                        ' class uses.
                        lcSQLAccountingTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                        lcSQLAccountingTaskManager.lblProgress = lblProgress
                        lcSQLAccountingTaskManager.pbarMaster = pbarMaster
                        lcSQLAccountingTaskManager.SyncErrorLog = SyncErrorLog
                        ' Marks work done by this scheduled path, as opposed to other callers of
                        ' the task manager.
                        lcSQLAccountingTaskManager.SyncBy = "PROCESS MANAGER"

                        lcSQLAccountingTaskManager.MyComServer = lcSQLAccountingManager.MyComServer
                        lcSQLAccountingTaskManager.MySQLAccountingManager = lcSQLAccountingManager

                        lcSQLAccountingTaskManager.DoTask_DOWNLOAD_STOCK()
                        ' The log is read back after the task, so if the task manager replaced its
                        ' StringBuilder, the next row and the caller keep the new one.
                        SyncErrorLog = lcSQLAccountingTaskManager.SyncErrorLog

                        lcSQLAccountingTaskManager = Nothing

                    Else
                        Dim lcText = "Failed to connect to SQL Accounting."
                        SyncErrorLog.AppendLine(lcText)
                        ' This throw leaves the For Each, so later rows are not processed for this
                        ' run. The Finally below still releases the connection first.
                        Throw New Exception(lcText)
                    End If

                Finally
                    ' Runs on success, on a failed initialization and when the task itself throws,
                    ' so every manager created in the loop is released.
                    lcSQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            lrestate = True
        Catch ex As Exception
            ' Only the result flag is set here. On a failed connection the text is already in
            ' SyncErrorLog. Exceptions from the task or the procedure add nothing to the log here.
            lrestate = False
        Finally
            ' Closes the list connection whether or not the loop finished.
            lcon.Close()
        End Try

        Return lrestate
    End Function

    ''' <summary>
    ''' Same flow as DoProcess_SQLACC_DOWNLOAD_STOCK. Only the task ID passed to the procedure and
    ''' the task method called on each row differ.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01() As Boolean
        Dim lrestate As Boolean = False

        Dim ldt As New DataTable
        Dim lcon As New System.Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            lcon.Open()

            Dim lSQLStr As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using ldadp As New System.Data.SqlClient.SqlDataAdapter(lSQLStr, lcon)
                ldadp.SelectCommand.CommandType = CommandType.StoredProcedure
                ldadp.SelectCommand.CommandTimeout = 600

                With ldadp.SelectCommand.Parameters
                    .AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_CUSTOM_01.ToString)
                End With
                ldadp.Fill(ldt)
            End Using

            For Each drow As DataRow In ldt.Rows
                Dim lcAcCompanyID As String = drow.Item("AcCompanyID").ToString
                Dim lcAcSQLAccProjectMID As String = drow.Item("AcSQLAccProjectMID").ToString
                Dim lcSQLAccDCFFullName As String = drow.Item("SQLAccDCFFullName").ToString
                Dim lcSQLAccDBName As String = drow.Item("SQLAccDBName").ToString
                Dim lcSQLAccUserName As String = drow.Item("SQLAccUserName").ToString
                Dim lcSQLAccUserPassword As String = drow.Item("SQLAccUserPassword").ToString

                Dim lcSQLAccountingManager As New SQLAccountingManager(lcSQLAccDCFFullName, lcSQLAccDBName, lcSQLAccUserName, lcSQLAccUserPassword)

                Try
                    If lcSQLAccountingManager.DoInitializeConnection(True) = True Then

                        Dim lcSQLAccountingTaskManager As New SQLAccountingTaskManager(FAcDBConnection)
                        lcSQLAccountingTaskManager.AcCompanyID = lcAcCompanyID
                        lcSQLAccountingTaskManager.AcSQLAccProjectMID = lcAcSQLAccProjectMID

                        lcSQLAccountingTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                        lcSQLAccountingTaskManager.lblProgress = lblProgress
                        lcSQLAccountingTaskManager.pbarMaster = pbarMaster
                        lcSQLAccountingTaskManager.SyncErrorLog = SyncErrorLog
                        lcSQLAccountingTaskManager.SyncBy = "PROCESS MANAGER"

                        lcSQLAccountingTaskManager.MyComServer = lcSQLAccountingManager.MyComServer
                        lcSQLAccountingTaskManager.MySQLAccountingManager = lcSQLAccountingManager

                        lcSQLAccountingTaskManager.DoTask_DOWNLOAD_STOCK_CUSTOM_01()
                        SyncErrorLog = lcSQLAccountingTaskManager.SyncErrorLog

                        lcSQLAccountingTaskManager = Nothing

                    Else
                        Dim lcText = "Failed to connect to SQL Accounting."
                        SyncErrorLog.AppendLine(lcText)
                        Throw New Exception(lcText)
                    End If

                Finally
                    lcSQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            lrestate = True
        Catch ex As Exception
            lrestate = False
        Finally
            lcon.Close()
        End Try

        Return lrestate
    End Function

    ''' <summary>
    ''' Same flow again, for the stock-balance task ID and its task method.
    ''' </summary>
    Public Function DoProcess_SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01() As Boolean
        Dim lrestate As Boolean = False

        Dim ldt As New DataTable
        Dim lcon As New System.Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            lcon.Open()

            Dim lSQLStr As String = "pfGetAcSQLAccProjectTaskAsForActiveAutoTask"
            Using ldadp As New System.Data.SqlClient.SqlDataAdapter(lSQLStr, lcon)
                ldadp.SelectCommand.CommandType = CommandType.StoredProcedure
                ldadp.SelectCommand.CommandTimeout = 600

                With ldadp.SelectCommand.Parameters
                    .AddWithValue("AcSQLAccTaskID", SQLAccountingTaskBase.SQLAccountingTaskEnum.SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01.ToString)
                End With
                ldadp.Fill(ldt)
            End Using

            For Each drow As DataRow In ldt.Rows
                Dim lcAcCompanyID As String = drow.Item("AcCompanyID").ToString
                Dim lcAcSQLAccProjectMID As String = drow.Item("AcSQLAccProjectMID").ToString
                Dim lcSQLAccDCFFullName As String = drow.Item("SQLAccDCFFullName").ToString
                Dim lcSQLAccDBName As String = drow.Item("SQLAccDBName").ToString
                Dim lcSQLAccUserName As String = drow.Item("SQLAccUserName").ToString
                Dim lcSQLAccUserPassword As String = drow.Item("SQLAccUserPassword").ToString

                Dim lcSQLAccountingManager As New SQLAccountingManager(lcSQLAccDCFFullName, lcSQLAccDBName, lcSQLAccUserName, lcSQLAccUserPassword)

                Try
                    If lcSQLAccountingManager.DoInitializeConnection(True) = True Then

                        Dim lcSQLAccountingTaskManager As New SQLAccountingTaskManager(FAcDBConnection)
                        lcSQLAccountingTaskManager.AcCompanyID = lcAcCompanyID
                        lcSQLAccountingTaskManager.AcSQLAccProjectMID = lcAcSQLAccProjectMID

                        lcSQLAccountingTaskManager.MySyncTriggerMethod = MySyncTriggerMethod
                        lcSQLAccountingTaskManager.lblProgress = lblProgress
                        lcSQLAccountingTaskManager.pbarMaster = pbarMaster
                        lcSQLAccountingTaskManager.SyncErrorLog = SyncErrorLog
                        lcSQLAccountingTaskManager.SyncBy = "PROCESS MANAGER"

                        lcSQLAccountingTaskManager.MyComServer = lcSQLAccountingManager.MyComServer
                        lcSQLAccountingTaskManager.MySQLAccountingManager = lcSQLAccountingManager

                        lcSQLAccountingTaskManager.DoTask_DOWNLOAD_STOCK_BALANCE_CUSTOM_01()
                        SyncErrorLog = lcSQLAccountingTaskManager.SyncErrorLog

                        lcSQLAccountingTaskManager = Nothing

                    Else
                        Dim lcText = "Failed to connect to SQL Accounting."
                        SyncErrorLog.AppendLine(lcText)
                        Throw New Exception(lcText)
                    End If

                Finally
                    lcSQLAccountingManager.DoReleaseConnection()
                End Try
            Next

            lrestate = True
        Catch ex As Exception
            lrestate = False
        Finally
            lcon.Close()
        End Try

        Return lrestate
    End Function

    ''' <summary>
    ''' For each enabled store, uploads every product/UOM whose current prices differ from the last
    ''' stored prices, one API call per row. It then updates that row with the result. Success
    ''' stores the uploaded prices; failure keeps the old ones, so the row is selected again next
    ''' run.
    ''' </summary>
    Public Function DoProcess_BILLX_Upload_New_Price_Products() As Boolean
        Dim lrestate As Boolean = False

        Dim ldt As New DataTable
        Dim lcon As New System.Data.SqlClient.SqlConnection(FAcDBConnection.DBConnectionString)
        Try
            lcon.Open()

            ' The 'Y' flags pick stores that are active and have price upload enabled. A store
            ' with either flag set to anything else is skipped.
            Dim lSQLStr As String = "SELECT AcBillXStoreID, BillXMerchantID, BillXAPIUrl, BillXAPIAccessToken, AcCompanyID FROM AcBillXStore WHERE IsActive = 'Y' AND IsEnableUploadNewPriceProducts = 'Y'"
            Using ldadp As New System.Data.SqlClient.SqlDataAdapter(lSQLStr, lcon)
                ldadp.SelectCommand.CommandType = CommandType.Text
                ldadp.SelectCommand.CommandTimeout = 600

                ldadp.Fill(ldt)
            End Using

            For Each drstore As DataRow In ldt.Rows
                Dim AcBillXStoreID As String = drstore.Item("AcBillXStoreID").ToString
                Dim AcCompanyID As String = drstore.Item("AcCompanyID").ToString

                Dim BillXMerchantID As String = drstore.Item("BillXMerchantID").ToString
                Dim BillXAPIUrl As String = drstore.Item("BillXAPIUrl").ToString
                Dim BillXAPIAccessToken As String = drstore.Item("BillXAPIAccessToken").ToString

                ' get all uom with price diff

                Dim tblProduct As New DataTable

                ' SQL <> gives unknown when either side is NULL. Example: StockPrice1 NULL and
                ' CurrentStockPrice1 12.50 does not by itself select the row. The row is picked
                ' only if some other price pair differs with both values present.
                Dim lcSQLSelect As String = "SELECT a.AcBillXStoreID, a.AcStockID, a.AcStockUOMID, a.AcStockUOMDesc, a.StockDescription1, a.CurrentStockPrice1, a.StockPrice1, a.CurrentStockPrice2, a.StockPrice2, a.CurrentStockPrice3, a.StockPrice3, a.CurrentStockPrice4, a.StockPrice4, a.CurrentStockPrice5, a.StockPrice5, a.AcBillXCategoryID, a.AcStockColorID, a.AcStockSizeID, a.StockArticleNo, a.StockIsActive, a.StockBarcode, a.AcStockBrandID, a.AcStockBrandDesc, a.AcStockCategoryID, a.StockNotes FROM Acvw_AcBillXProductAs a WHERE a.AcBillXStoreID = @AcBillXStoreID AND a.AcCompanyID = @AcCompanyID AND ((a.StockPrice1 <> a.CurrentStockPrice1) OR (a.StockPrice2 <> a.CurrentStockPrice2) OR (a.StockPrice3 <> a.CurrentStockPrice3) OR (a.StockPrice4 <> a.CurrentStockPrice4) OR (a.StockPrice5 <> a.CurrentStockPrice5)) AND a.AcBillXCategoryID <> @AcBillXCategoryID ORDER BY a.AcStockID, a.AcStockUOMID"
                Using lcadp As New System.Data.SqlClient.SqlDataAdapter(lcSQLSelect, lcon)
                    lcadp.SelectCommand.CommandType = CommandType.Text
                    lcadp.SelectCommand.CommandTimeout = 600

                    With lcadp.SelectCommand.Parameters
                        .AddWithValue("AcBillXStoreID", AcBillXStoreID)
                        .AddWithValue("AcCompanyID", AcCompanyID)
                        ' Rows whose AcBillXCategoryID is "-99" are excluded from the upload.
                        .AddWithValue("AcBillXCategoryID", "-99")
                    End With
                    lcadp.Fill(tblProduct)
                End Using

                ' The counters restart for each store, so the label shows progress within the
                ' current store only.
                Dim iProcessCount As Integer = 0
                Dim iTotalCount As Integer = tblProduct.Rows.Count

                ' The bar is reset per store to that store's row count. Skipped rows never advance
                ' it, so it can stop short of Maximum.
                pbarMaster.Position = 0
                pbarMaster.Properties.Maximum = iTotalCount

                For Each dr As DataRow In tblProduct.Rows
                    Dim AcStockID As String = dr.Item("AcStockID").ToString
                    Dim AcStockUOMID As String = dr.Item("AcStockUOMID").ToString

                    ' A NULL price would make Convert.ToDecimal throw here, outside the per-item
                    ' Try, so such an item is logged and skipped.
                    If IsDBNull(dr.Item("CurrentStockPrice1")) OrElse IsDBNull(dr.Item("CurrentStockPrice2")) OrElse IsDBNull(dr.Item("CurrentStockPrice3")) OrElse IsDBNull(dr.Item("CurrentStockPrice4")) OrElse IsDBNull(dr.Item("CurrentStockPrice5")) Then
                        SyncErrorLog.AppendLine(String.Format("Stock ID: {0} UOM {1} skipped: current price is empty.", AcStockID, AcStockUOMID))
                        Continue For
                    End If
                    Dim CurrentStockPrice1 As Decimal = Convert.ToDecimal(dr.Item("CurrentStockPrice1"))
                    Dim CurrentStockPrice2 As Decimal = Convert.ToDecimal(dr.Item("CurrentStockPrice2"))
                    Dim CurrentStockPrice3 As Decimal = Convert.ToDecimal(dr.Item("CurrentStockPrice3"))
                    Dim CurrentStockPrice4 As Decimal = Convert.ToDecimal(dr.Item("CurrentStockPrice4"))
                    Dim CurrentStockPrice5 As Decimal = Convert.ToDecimal(dr.Item("CurrentStockPrice5"))

                    ' Counted after the NULL check, so with 10 rows and 2 skipped, the label ends
                    ' at [8/10].
                    iProcessCount += 1
                    lblProgress.Text = String.Format("Uploading Stock ID: {0} UOM {1}...[{2}/{3}]", AcStockID, AcStockUOMID, iProcessCount.ToString, iTotalCount.ToString)
                    pbarMaster.Position += 1
                    ' Lets the UI repaint the label and bar between API calls during this loop.
                    Application.DoEvents()

                    ' call API to upload
                    Dim lcBillX_POST_ApiUploadProductPrice_Request As New BillX_POST_ApiUploadProductPrice_Request
                    ' The request carries the current prices, which are the values being pushed to
                    ' the store.
                    lcBillX_POST_ApiUploadProductPrice_Request.AcStockID = AcStockID
                    lcBillX_POST_ApiUploadProductPrice_Request.AcStockUOMID = AcStockUOMID
                    lcBillX_POST_ApiUploadProductPrice_Request.StockPrice1 = CurrentStockPrice1
                    lcBillX_POST_ApiUploadProductPrice_Request.StockPrice2 = CurrentStockPrice2
                    lcBillX_POST_ApiUploadProductPrice_Request.StockPrice3 = CurrentStockPrice3
                    lcBillX_POST_ApiUploadProductPrice_Request.StockPrice4 = CurrentStockPrice4
                    lcBillX_POST_ApiUploadProductPrice_Request.StockPrice5 = CurrentStockPrice5

                    ' A new API manager is built per row from the store's URL, token and merchant
                    ' ID.
                    Dim lcBillXAPIManager As New BillXAPIManager(BillXAPIUrl, BillXAPIAccessToken, BillXMerchantID)
                    Dim lcIsUploadedSuccess As Boolean = False
                    Dim iSBError As New StringBuilder
                    Dim ErrorMsg As String = String.Empty

                    Try
                        Dim lcBillX_POST_Upload_Result As BillX_POST_Upload_Result = lcBillXAPIManager.UploadProductPrice(lcBillX_POST_ApiUploadProductPrice_Request, ErrorMsg)
                        ' Only success = 1 counts as uploaded. Any other value leaves the row
                        ' marked as an error, although the serialized result is still logged.
                        If lcBillX_POST_Upload_Result.success = 1 Then
                            lcIsUploadedSuccess = True
                        End If
                        Dim strJSON As String = Newtonsoft.Json.JsonConvert.SerializeObject(lcBillX_POST_Upload_Result)
                        iSBError.AppendLine(strJSON)
                    Catch ex As System.Net.WebException
                        lcIsUploadedSuccess = False
                        iSBError.AppendLine(ex.Message)
                        Try
                            ' ex.Response can be Nothing when no reply was received. The
                            ' NullReferenceException is then swallowed by the inner Catch, leaving
                            ' only ex.Message in the log. A body is read only when the reply
                            ' declares a positive length.
                            If ex.Response.ContentLength > 0 Then
                                iSBError.AppendLine(String.Format("Status: {0}", ex.Status.ToString()))
                                Dim strMessage As String = String.Empty

                                Using response As System.IO.StreamReader = New System.IO.StreamReader(ex.Response.GetResponseStream())
                                    strMessage = response.ReadToEnd()
                                End Using
                                iSBError.AppendLine(strMessage)
                            End If
                        Catch exL As Exception

                        End Try
                    Catch ex As Exception
                        ' Also covers a Nothing result from UploadProductPrice, since reading
                        ' .success then throws.
                        lcIsUploadedSuccess = False
                        iSBError.AppendLine(ex.Message)
                    End Try

                    ' update isuploaded of the tblProduct row (AcBillXProductAs)
                    Dim strAcBillX_POST_ApiUploadProductPrice_Request As String = String.Empty
                    Dim IsUploaded As String = "N"
                    Dim IsProcessError As String = "N"
                    Dim ProcessLog As String = ""
                    Dim ProcessBy As String = ""
                    ' These defaults are overwritten in the Try below before the UPDATE uses them.
                    Dim ProcessDate As Date = Now
                    Dim EditBy As String = ""
                    Dim EditDate As Date = Now

                    ' On success the StockPrice values are set to the uploaded current prices.
                    ' Example: CurrentStockPrice1 12.50 and StockPrice1 10.00 upload 12.50 and
                    ' store StockPrice1 = 12.50, so the row no longer differs on the next run
                    ' unless another price changes.
                    If lcIsUploadedSuccess = True Then
                        IsUploaded = "Y"
                        IsProcessError = "N"

                        ' update the current price to LINE TABLE PRICE FROM API (CURRENT PRICES)
                        CurrentStockPrice1 = Convert.ToDecimal(dr.Item("CurrentStockPrice1"))
                        CurrentStockPrice2 = Convert.ToDecimal(dr.Item("CurrentStockPrice2"))
                        CurrentStockPrice3 = Convert.ToDecimal(dr.Item("CurrentStockPrice3"))
                        CurrentStockPrice4 = Convert.ToDecimal(dr.Item("CurrentStockPrice4"))
                        CurrentStockPrice5 = Convert.ToDecimal(dr.Item("CurrentStockPrice5"))

                    Else
                        iSBError.Append(ErrorMsg)
                        IsUploaded = "N"
                        IsProcessError = "Y"
                        ' On failure the old stored prices are written back unchanged, so the
                        ' difference remains and the row is retried next run. A NULL column keeps
                        ' the current price in the variable but is written as NULL below.
                        If Not IsDBNull(dr.Item("StockPrice1")) Then CurrentStockPrice1 = Convert.ToDecimal(dr.Item("StockPrice1"))
                        If Not IsDBNull(dr.Item("StockPrice2")) Then CurrentStockPrice2 = Convert.ToDecimal(dr.Item("StockPrice2"))
                        If Not IsDBNull(dr.Item("StockPrice3")) Then CurrentStockPrice3 = Convert.ToDecimal(dr.Item("StockPrice3"))
                        If Not IsDBNull(dr.Item("StockPrice4")) Then CurrentStockPrice4 = Convert.ToDecimal(dr.Item("StockPrice4"))
                        If Not IsDBNull(dr.Item("StockPrice5")) Then CurrentStockPrice5 = Convert.ToDecimal(dr.Item("StockPrice5"))
                    End If

                    Try
                        ' The request JSON follows two blank lines, so the log shows the API
                        ' result or error first and then the exact values sent.
                        strAcBillX_POST_ApiUploadProductPrice_Request = Newtonsoft.Json.JsonConvert.SerializeObject(lcBillX_POST_ApiUploadProductPrice_Request)
                        iSBError.AppendLine()
                        iSBError.AppendLine()
                        iSBError.AppendLine(strAcBillX_POST_ApiUploadProductPrice_Request)

                    Catch ex As Exception

                    End Try

                    ' Only failures reach SyncErrorLog. The full log text, success or not, goes to
                    ' ProcessLog in the row update.
                    If lcIsUploadedSuccess = False Then
                        SyncErrorLog.AppendLine(iSBError.ToString)
                    End If

                    Try
                        ProcessLog = iSBError.ToString
                        ProcessBy = "PROCESS MANAGER"
                        ProcessDate = Now
                        EditBy = "PROCESS MANAGER"
                        EditDate = Now

                        ' Keyed by store, company, stock and UOM, matching one row of the
                        ' selection. Stamp is incremented on every update, whatever the outcome.
                        Using lcSQLCmd As New SqlCommand("UPDATE AcBillXProductAs SET StockPrice1 = @StockPrice1, StockPrice2 = @StockPrice2, StockPrice3 = @StockPrice3, StockPrice4 = @StockPrice4, StockPrice5 = @StockPrice5, IsUploaded = @IsUploaded, IsProcessError = @IsProcessError, ProcessLog = @ProcessLog, ProcessBy = @ProcessBy, ProcessDate = @ProcessDate, EditBy = @EditBy, EditDate = @EditDate, Stamp = Stamp + 1 WHERE AcBillXStoreID = @AcBillXStoreID AND AcCompanyID = @AcCompanyID AND AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID", lcon)
                            lcSQLCmd.CommandTimeout = 600
                            lcSQLCmd.CommandType = CommandType.Text

                            With lcSQLCmd.Parameters
                                .AddWithValue("AcBillXStoreID", AcBillXStoreID)
                                .AddWithValue("AcCompanyID", AcCompanyID)
                                .AddWithValue("AcStockID", AcStockID)
                                .AddWithValue("AcStockUOMID", AcStockUOMID)

                                ' Example: on failure with StockPrice2 NULL, the parameter is
                                ' DBNull.Value, so the column stays NULL. On success it becomes
                                ' CurrentStockPrice2.
                                .AddWithValue("StockPrice1", If(Not lcIsUploadedSuccess AndAlso IsDBNull(dr.Item("StockPrice1")), CObj(DBNull.Value), CurrentStockPrice1))
                                .AddWithValue("StockPrice2", If(Not lcIsUploadedSuccess AndAlso IsDBNull(dr.Item("StockPrice2")), CObj(DBNull.Value), CurrentStockPrice2))
                                .AddWithValue("StockPrice3", If(Not lcIsUploadedSuccess AndAlso IsDBNull(dr.Item("StockPrice3")), CObj(DBNull.Value), CurrentStockPrice3))
                                .AddWithValue("StockPrice4", If(Not lcIsUploadedSuccess AndAlso IsDBNull(dr.Item("StockPrice4")), CObj(DBNull.Value), CurrentStockPrice4))
                                .AddWithValue("StockPrice5", If(Not lcIsUploadedSuccess AndAlso IsDBNull(dr.Item("StockPrice5")), CObj(DBNull.Value), CurrentStockPrice5))

                                .AddWithValue("IsUploaded", IsUploaded)
                                .AddWithValue("IsProcessError", IsProcessError)
                                .AddWithValue("ProcessLog", ProcessLog)
                                .AddWithValue("ProcessBy", ProcessBy)
                                .AddWithValue("ProcessDate", ProcessDate)
                                .AddWithValue("EditBy", EditBy)
                                .AddWithValue("EditDate", EditDate)
                            End With

                            lcSQLCmd.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        ' A failed update is logged and the loop moves to the next row. The upload
                        ' result for this row is then not recorded in the table.
                        SyncErrorLog.AppendLine(String.Format("Failed to update Stock ID: {0} UOM {1}. {2}", AcStockID, AcStockUOMID, ex.Message))
                    End Try

                Next

            Next

            ' Reached only after every store has been processed. Per-row upload and update
            ' failures do not make the method return False.
            lrestate = True
        Catch ex As Exception
            lrestate = False

            ' Unlike the three task methods, this Catch logs the message. It also ends processing
            ' for all remaining stores.
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            lcon.Close()
            ' Resets the progress label whether the run finished or failed.
            lblProgress.Text = "-"

        End Try

        Return lrestate
    End Function

End Class
