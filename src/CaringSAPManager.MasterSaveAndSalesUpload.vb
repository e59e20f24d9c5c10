' Moves data between the in-memory DataTables held by this class and SQL Server, and returns a
' Boolean for success or failure. Four master or delta tables are replaced wholesale: each is
' truncated and then reloaded by SqlBulkCopy from the matching Fdt field. Other methods run
' parameterless or flag-driven stored procedures that work entirely on the server. A set of read
' methods fetch POS, deposit, cash-bank-in and Magento rows that are ready to upload, and matching
' methods write the sync outcome back. Every method opens and closes its own connection from
' FDBConnectionString and shares no transaction with the others, so the order in which they are
' called is decided entirely by the caller.
Imports System.Data.SqlClient
Partial Public Class CaringSAPManager

    ''' <summary>
    ''' Replaces the contents of the AcCARPromoGetItemsDelta table with the rows in
    ''' FdtAcCARPromoGetItemsDelta. It returns True only if the connection opens, the truncate runs
    ''' and the bulk copy completes. Otherwise it returns False and puts the exception message in
    ''' paramErrorLog; on success paramErrorLog is left as the caller passed it.
    ''' </summary>
    Public Function DoSaveToDatabase_AcCARPromoGetItemsDelta(ByRef paramErrorLog As String) As Boolean

        Dim mySccuess As Boolean = False
        ' A fresh connection per call means the caller needs no open connection, and nothing here
        ' depends on state left by another DoSaveToDatabase method.
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try

                mySqlConn.Open()

                Dim vSQL As New System.Text.StringBuilder
                ' AcceptChanges commits pending edits and removes rows marked Deleted, so every
                ' remaining row is in the Unchanged state before the table is copied below.
                FdtAcCARPromoGetItemsDelta.AcceptChanges()

                ' The batch size follows the row count, so a non-empty table is sent as a single
                ' batch. For example, 4,200 rows give a BatchSize of 4,200, and the server
                ' receives them all in one batch.
                Dim vTableRowCount As Integer = FdtAcCARPromoGetItemsDelta.Rows.Count
                If vTableRowCount = 0 Then
                    ' A count of 0 is replaced by BATCH_COMMIT_COUNT so that BatchSize is never
                    ' set from an empty table. No rows are copied in that case, and the net effect
                    ' of the call is an emptied table.
                    vTableRowCount = BATCH_COMMIT_COUNT
                End If

                '👐TRUNCATE TABLE 👀👐 mySheetName_insert=[AcCARPromoGetItemsDelta]
                Dim vTRUNCATETableCommand = New SqlCommand("TRUNCATE TABLE AcCARPromoGetItemsDelta", mySqlConn)
                vTRUNCATETableCommand.CommandType = CommandType.Text
                vTRUNCATETableCommand.CommandTimeout = COMMAND_TIME_OUT
                ' The truncate and the bulk copy are not in a transaction. If WriteToServer fails
                ' after this point, the table stays empty until a later call succeeds.
                vTRUNCATETableCommand.ExecuteNonQuery()

                ' No ColumnMappings are added, so SqlBulkCopy matches columns by ordinal position.
                ' The column order of FdtAcCARPromoGetItemsDelta must therefore line up with the
                ' destination table.
                Dim vLBulkSQLC As New SqlBulkCopy(mySqlConn)
                vLBulkSQLC.DestinationTableName = "AcCARPromoGetItemsDelta"
                vLBulkSQLC.BulkCopyTimeout = COMMAND_TIME_OUT
                vLBulkSQLC.BatchSize = vTableRowCount

                ' Every remaining row of the DataTable is sent to the server, in the batch size
                ' chosen above and within BulkCopyTimeout seconds.
                vLBulkSQLC.WriteToServer(FdtAcCARPromoGetItemsDelta)

                vLBulkSQLC.Close()

                mySccuess = True

            Catch ex As Exception
                ' Any failure lands here, whether in Open, the truncate or the copy. The error
                ' text is the only detail handed back to the caller.
                paramErrorLog = ex.Message
                mySccuess = False
            Finally
                ' This runs on both the success and the failure path, and the enclosing Using then
                ' disposes the connection.
                mySqlConn.Close()
            End Try
        End Using

        Return mySccuess

    End Function


    ''' <summary>
    ''' Performs the same truncate-then-bulk-load as the promo delta method, this time rebuilding
    ''' AcCARSiteMaster from FdtAcCARSiteMaster. It returns True on success; on failure it returns
    ''' False and sets paramErrorLog.
    ''' </summary>
    Public Function DoSaveToDatabase_AcCARSiteMaster(ByRef paramErrorLog As String) As Boolean

        Dim mySccuess As Boolean = False
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try

                mySqlConn.Open()

                Dim vSQL As New System.Text.StringBuilder
                ' Rows deleted in the DataTable are dropped here, so deletions are reflected only
                ' because the whole table is rebuilt, not by any delete on the server.
                FdtAcCARSiteMaster.AcceptChanges()

                Dim vTableRowCount As Integer = FdtAcCARSiteMaster.Rows.Count
                ' An empty FdtAcCARSiteMaster still truncates the server table, leaving
                ' AcCARSiteMaster with no rows.
                If vTableRowCount = 0 Then
                    vTableRowCount = BATCH_COMMIT_COUNT
                End If

                '👐TRUNCATE TABLE 👀👐 mySheetName_insert=[AcCARSiteMaster]
                Dim vTRUNCATETableCommand = New SqlCommand("TRUNCATE TABLE AcCARSiteMaster", mySqlConn)
                vTRUNCATETableCommand.CommandType = CommandType.Text
                vTRUNCATETableCommand.CommandTimeout = COMMAND_TIME_OUT
                ' This clears AcCARSiteMaster completely, so the load below is a full replacement
                ' rather than an append.
                vTRUNCATETableCommand.ExecuteNonQuery()

                Dim vLBulkSQLC As New SqlBulkCopy(mySqlConn)
                vLBulkSQLC.DestinationTableName = "AcCARSiteMaster"
                vLBulkSQLC.BulkCopyTimeout = COMMAND_TIME_OUT
                vLBulkSQLC.BatchSize = vTableRowCount

                ' The copy relies on FdtAcCARSiteMaster having its columns in the same ordinal
                ' order as the server table.
                vLBulkSQLC.WriteToServer(FdtAcCARSiteMaster)

                vLBulkSQLC.Close()

                mySccuess = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                mySccuess = False
            Finally
                mySqlConn.Close()
            End Try
        End Using

        Return mySccuess

    End Function

    ''' <summary>
    ''' Rebuilds AcCARBrandMaster from FdtAcCARBrandMaster by the same steps: accept changes,
    ''' truncate, then bulk-copy everything. The result is True only when every step finishes.
    ''' </summary>
    Public Function DoSaveToDatabase_AcCARBrandMaster(ByRef paramErrorLog As String) As Boolean

        Dim mySccuess As Boolean = False
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try

                mySqlConn.Open()

                Dim vSQL As New System.Text.StringBuilder
                FdtAcCARBrandMaster.AcceptChanges()

                ' For example, a table of 350 brand rows yields a BatchSize of 350. A table of 0
                ' rows falls back to BATCH_COMMIT_COUNT.
                Dim vTableRowCount As Integer = FdtAcCARBrandMaster.Rows.Count
                If vTableRowCount = 0 Then
                    vTableRowCount = BATCH_COMMIT_COUNT
                End If

                '👐TRUNCATE TABLE 👀👐 mySheetName_insert=[AcCARBrandMaster]
                Dim vTRUNCATETableCommand = New SqlCommand("TRUNCATE TABLE AcCARBrandMaster", mySqlConn)
                vTRUNCATETableCommand.CommandType = CommandType.Text
                vTRUNCATETableCommand.CommandTimeout = COMMAND_TIME_OUT
                ' The table is cleared before the copy starts, so a copy that fails part-way can
                ' leave it empty or partly filled.
                vTRUNCATETableCommand.ExecuteNonQuery()

                Dim vLBulkSQLC As New SqlBulkCopy(mySqlConn)
                vLBulkSQLC.DestinationTableName = "AcCARBrandMaster"
                vLBulkSQLC.BulkCopyTimeout = COMMAND_TIME_OUT
                vLBulkSQLC.BatchSize = vTableRowCount

                ' The DataTable columns are mapped by position onto AcCARBrandMaster.
                vLBulkSQLC.WriteToServer(FdtAcCARBrandMaster)

                vLBulkSQLC.Close()

                mySccuess = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                mySccuess = False
            Finally
                mySqlConn.Close()
            End Try
        End Using

        Return mySccuess

    End Function

    ''' <summary>
    ''' Rebuilds AcCARCategoryMaster from FdtAcCARCategoryMaster using the same
    ''' truncate-and-bulk-copy pattern, reporting failure through paramErrorLog.
    ''' </summary>
    Public Function DoSaveToDatabase_AcCARCategoryMaster(ByRef paramErrorLog As String) As Boolean

        Dim mySccuess As Boolean = False
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try

                mySqlConn.Open()

                Dim vSQL As New System.Text.StringBuilder
                FdtAcCARCategoryMaster.AcceptChanges()

                ' The same sizing rule applies here: the row count becomes the batch size, and
                ' BATCH_COMMIT_COUNT is used when there are no rows.
                Dim vTableRowCount As Integer = FdtAcCARCategoryMaster.Rows.Count
                If vTableRowCount = 0 Then
                    vTableRowCount = BATCH_COMMIT_COUNT
                End If

                '👐TRUNCATE TABLE 👀👐 mySheetName_insert=[AcCARCategoryMaster]
                Dim vTRUNCATETableCommand = New SqlCommand("TRUNCATE TABLE AcCARCategoryMaster", mySqlConn)
                vTRUNCATETableCommand.CommandType = CommandType.Text
                vTRUNCATETableCommand.CommandTimeout = COMMAND_TIME_OUT
                vTRUNCATETableCommand.ExecuteNonQuery()

                Dim vLBulkSQLC As New SqlBulkCopy(mySqlConn)
                vLBulkSQLC.DestinationTableName = "AcCARCategoryMaster"
                vLBulkSQLC.BulkCopyTimeout = COMMAND_TIME_OUT
                vLBulkSQLC.BatchSize = vTableRowCount

                ' This copies every row left after AcceptChanges, with columns matched by
                ' position.
                vLBulkSQLC.WriteToServer(FdtAcCARCategoryMaster)

                vLBulkSQLC.Close()

                mySccuess = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                mySccuess = False
            Finally
                mySqlConn.Close()
            End Try
        End Using

        Return mySccuess

    End Function

    ''' <summary>
    ''' Runs the stored procedure pfImportCARPromotion_CopyFromBulk with no parameters; all the work
    ''' happens on the server. True means only that the procedure returned without raising an error,
    ''' since no result or row count is read.
    ''' </summary>
    Public Function DoSaveToDatabase_ApplyNewOrChanges_Promotions(ByRef paramErrorLog As String) As Boolean

        Dim mySccuess As Boolean = False
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try

                mySqlConn.Open()

                Dim pfGenAcINCardStampStockAsCmd As SqlCommand = New SqlCommand("pfImportCARPromotion_CopyFromBulk", mySqlConn)
                pfGenAcINCardStampStockAsCmd.CommandType = CommandType.StoredProcedure
                ' The timeout is 3 * 3600 = 10,800 seconds, which is three hours, instead of
                ' COMMAND_TIME_OUT. A slower run is cancelled and reported as False.
                pfGenAcINCardStampStockAsCmd.CommandTimeout = 3 * 3600
                pfGenAcINCardStampStockAsCmd.ExecuteNonQuery()

                mySccuess = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                mySccuess = False
            Finally
                mySqlConn.Close()
            End Try
        End Using

        Return mySccuess

    End Function

    ''' <summary>
    ''' Runs pfImportCARPromotion_CopyFromDelta with no parameters and the same three-hour timeout.
    ''' Apart from the procedure name, it behaves identically to the CopyFromBulk method.
    ''' </summary>
    Public Function DoSaveToDatabase_ApplyNewOrChanges_Promotions_Delta(ByRef paramErrorLog As String) As Boolean

        Dim mySccuess As Boolean = False
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try

                mySqlConn.Open()

                Dim pfGenAcINCardStampStockAsCmd As SqlCommand = New SqlCommand("pfImportCARPromotion_CopyFromDelta", mySqlConn)
                pfGenAcINCardStampStockAsCmd.CommandType = CommandType.StoredProcedure
                pfGenAcINCardStampStockAsCmd.CommandTimeout = 3 * 3600
                ' The outcome of the procedure is not inspected; only an exception turns the
                ' result into False.
                pfGenAcINCardStampStockAsCmd.ExecuteNonQuery()

                mySccuess = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                mySccuess = False
            Finally
                mySqlConn.Close()
            End Try
        End Using

        Return mySccuess

    End Function

    ''' <summary>
    ''' Runs pfGenAcINCardStampStockAs with no parameters. Unlike the two promotion copy methods, it
    ''' uses COMMAND_TIME_OUT rather than three hours.
    ''' </summary>
    Public Function DoSaveToDatabase_ApplyNewOrChanges_Promotions_Stamp(ByRef paramErrorLog As String) As Boolean

        Dim mySccuess As Boolean = False
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try

                mySqlConn.Open()

                Dim pfGenAcINCardStampStockAsCmd As SqlCommand = New SqlCommand("pfGenAcINCardStampStockAs", mySqlConn)
                pfGenAcINCardStampStockAsCmd.CommandType = CommandType.StoredProcedure
                pfGenAcINCardStampStockAsCmd.CommandTimeout = COMMAND_TIME_OUT
                ' Any error raised by the procedure surfaces here as an exception, and its message
                ' is written to paramErrorLog.
                pfGenAcINCardStampStockAsCmd.ExecuteNonQuery()

                mySccuess = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                mySccuess = False
            Finally
                mySqlConn.Close()
            End Try
        End Using

        Return mySccuess

    End Function


    ''' <summary>
    ''' Despite the reused variable name, the procedure run here is pfGenAcINCardVoucherPlanMByZ007,
    ''' called with no parameters and COMMAND_TIME_OUT.
    ''' </summary>
    Public Function DoSaveToDatabase_ApplyNewOrChanges_Promotions_Coupon(ByRef paramErrorLog As String) As Boolean

        Dim mySccuess As Boolean = False
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try

                mySqlConn.Open()

                Dim pfGenAcINCardStampStockAsCmd As SqlCommand = New SqlCommand("pfGenAcINCardVoucherPlanMByZ007", mySqlConn)
                pfGenAcINCardStampStockAsCmd.CommandType = CommandType.StoredProcedure
                pfGenAcINCardStampStockAsCmd.CommandTimeout = COMMAND_TIME_OUT
                pfGenAcINCardStampStockAsCmd.ExecuteNonQuery()

                mySccuess = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                mySccuess = False
            Finally
                mySqlConn.Close()
            End Try
        End Using

        Return mySccuess

    End Function

    ''' <summary>
    ''' Runs pfGenAcMagentoProductBalanceLocation, passing the Boolean paramIsFullDump as a
    ''' one-character flag. It returns True when the procedure completes and False with the error
    ''' message otherwise.
    ''' </summary>
    Public Function DoSaveToDatabase_ApplyNewOrChanges_Magento_Quantity(ByVal paramIsFullDump As Boolean, ByRef paramErrorLog As String) As Boolean

        Dim mySccuess As Boolean = False
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try

                mySqlConn.Open()

                Dim toExecSelectCmd As SqlCommand
                toExecSelectCmd = New SqlCommand("pfGenAcMagentoProductBalanceLocation", mySqlConn)

                ' The flag is sent as a string: True becomes "Y" and False becomes "N".
                ' AddWithValue infers a string SQL type from the value.
                If paramIsFullDump = True Then
                    toExecSelectCmd.Parameters.AddWithValue("IsFullDump", "Y")
                Else
                    toExecSelectCmd.Parameters.AddWithValue("IsFullDump", "N")
                End If

                toExecSelectCmd.CommandType = CommandType.StoredProcedure
                toExecSelectCmd.CommandTimeout = COMMAND_TIME_OUT

                toExecSelectCmd.ExecuteNonQuery()
                ' Clearing the reference only drops it; the connection is still closed by the
                ' Finally block.
                toExecSelectCmd = Nothing

                mySccuess = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                mySccuess = False
            Finally
                mySqlConn.Close()
            End Try
        End Using

        Return mySccuess

    End Function

    ''' <summary>
    ''' Runs pfUpdateAcStockLocationByCaringArticleMAP using the same "Y"/"N" IsFullDump convention
    ''' as the Magento quantity method.
    ''' </summary>
    Public Function DoSaveToDatabase_ApplyNewOrChanges_AcStockLocation(ByVal paramIsFullDump As Boolean, ByRef paramErrorLog As String) As Boolean

        Dim mySccuess As Boolean = False
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try

                mySqlConn.Open()

                Dim toExecSelectCmd As SqlCommand
                toExecSelectCmd = New SqlCommand("pfUpdateAcStockLocationByCaringArticleMAP", mySqlConn)

                ' For example, a call with paramIsFullDump = False sends IsFullDump = "N".
                If paramIsFullDump = True Then
                    toExecSelectCmd.Parameters.AddWithValue("IsFullDump", "Y")
                Else
                    toExecSelectCmd.Parameters.AddWithValue("IsFullDump", "N")
                End If

                toExecSelectCmd.CommandType = CommandType.StoredProcedure
                toExecSelectCmd.CommandTimeout = COMMAND_TIME_OUT

                toExecSelectCmd.ExecuteNonQuery()
                toExecSelectCmd = Nothing

                mySccuess = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                mySccuess = False
            Finally
                mySqlConn.Close()
            End Try
        End Using

        Return mySccuess

    End Function

    ''' <summary>
    ''' Fetches the header rows returned by pfGetAcCARPOSSalesMReadyUpload into a new DataTable and
    ''' hands it back through paramResult. If any step fails, paramResult keeps whatever the caller
    ''' passed in, paramErrorLog receives the message, and the result is False.
    ''' </summary>
    Public Function DoGetPosSalesReadyUploadHeader(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean

        ' The result is not initialised, so it starts as False and becomes True only after the
        ' fill completes.
        Dim myResult As Boolean
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try
                mySqlConn.Open()

                Using SqlCommand As New SqlClient.SqlCommand("pfGetAcCARPOSSalesMReadyUpload", mySqlConn)
                    SqlCommand.CommandType = CommandType.StoredProcedure
                    SqlCommand.CommandTimeout = COMMAND_TIME_OUT

                    Using SqlDataAdapter As New System.Data.SqlClient.SqlDataAdapter(SqlCommand)
                        Using dt As New DataTable()
                            ' Fill opens no connection of its own here because the connection is
                            ' already open. It loads the first result set of the procedure into
                            ' dt.
                            SqlDataAdapter.Fill(dt)
                            paramResult = dt
                        End Using
                    End Using
                End Using

                myResult = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                myResult = False
            Finally
                mySqlConn.Close()
            End Try
        End Using
        Return myResult
    End Function

    ''' <summary>
    ''' Loads every result set of pfGetAcCARPOSSalesDetailsReadyUploadByDocumentNo for one document.
    ''' Unlike the header method, it has no error-log parameter, so a failure yields only False and
    ''' the exception message is discarded.
    ''' </summary>
    Public Function DoGetPosSalesReadyUploadDetails(ByVal paramDocumentNo As String, ByRef paramResult As DataSet) As Boolean

        Dim myResult As Boolean
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try
                mySqlConn.Open()

                Using SqlCommand As New SqlClient.SqlCommand("pfGetAcCARPOSSalesDetailsReadyUploadByDocumentNo", mySqlConn)
                    ' The document number is passed unchanged as the DocumentNo parameter.
                    SqlCommand.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                    SqlCommand.CommandType = CommandType.StoredProcedure
                    SqlCommand.CommandTimeout = COMMAND_TIME_OUT

                    Using SqlDataAdapter As New System.Data.SqlClient.SqlDataAdapter(SqlCommand)
                        Using ds As New DataSet()
                            ' Each result set becomes its own table in the DataSet, named Table,
                            ' Table1, Table2 and so on in the order the procedure returns them, so
                            ' callers must rely on that order.
                            SqlDataAdapter.Fill(ds)
                            paramResult = ds
                        End Using
                    End Using
                End Using

                myResult = True
            Catch ex As Exception
                myResult = False
            Finally
                mySqlConn.Close()
            End Try
        End Using
        Return myResult

    End Function

    ''' <summary>
    ''' Records the outcome of one POS sales sync by passing all eleven values to
    ''' pfAcCARPOSSalesMUpdateSyncStatus. It returns True if the procedure runs; any exception is
    ''' swallowed and reported only as False.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_POS_Sales_Sync_Status(ByVal paramDocumentNo As String, ByVal paramLastSyncDate As Date, ByVal paramSyncStartTime As Date, ByVal paramSyncEndTime As Date, ByVal paramSyncStatus As String, ByVal paramSyncLog As String, ByVal paramSyncTriggerMethod As String, ByVal paramSyncBy As String, ByVal paramResponseStatus As String, ByVal paramResponseMessageID As String, ByVal paramRequestMessageJson As String) As Boolean

        Dim mySuccess As Boolean = False
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try

                mySqlConn.Open()

                Dim pfUpdateSOInDBCMD As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfAcCARPOSSalesMUpdateSyncStatus", mySqlConn)
                ' Each parameter is named without an "@" prefix and typed by AddWithValue from its
                ' .NET value. The Date arguments are sent as date-time values, and the strings,
                ' including the request JSON, are sent as text.
                pfUpdateSOInDBCMD.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("LastSyncDate", paramLastSyncDate)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncStartTime", paramSyncStartTime)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncEndTime", paramSyncEndTime)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncStatus", paramSyncStatus)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncLog", paramSyncLog)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncTriggerMethod", paramSyncTriggerMethod)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncBy", paramSyncBy)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("ResponseStatus", paramResponseStatus)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("ResponseMessageID", paramResponseMessageID)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("RequestMessageJson", paramRequestMessageJson)
                pfUpdateSOInDBCMD.CommandType = CommandType.StoredProcedure
                pfUpdateSOInDBCMD.CommandTimeout = COMMAND_TIME_OUT
                pfUpdateSOInDBCMD.ExecuteNonQuery()
                mySuccess = True

            Catch ex As Exception
                ' No message is kept, so callers cannot tell a connection failure from a procedure
                ' error.
                mySuccess = False
            Finally
                mySqlConn.Close()
            End Try
        End Using
        Return mySuccess

    End Function

    ''' <summary>
    ''' Deposit, refund and forfeit counterpart of the POS header fetch. It fills one DataTable from
    ''' pfGetAcCARPOSSalesDepositMReadyUpload and reports failures through paramErrorLog.
    ''' </summary>
    Public Function DoGetPosDepositRefundAndForfeitSalesReadyUploadHeader(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean

        Dim myResult As Boolean
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try
                mySqlConn.Open()

                Using SqlCommand As New SqlClient.SqlCommand("pfGetAcCARPOSSalesDepositMReadyUpload", mySqlConn)
                    SqlCommand.CommandType = CommandType.StoredProcedure
                    SqlCommand.CommandTimeout = COMMAND_TIME_OUT

                    Using SqlDataAdapter As New System.Data.SqlClient.SqlDataAdapter(SqlCommand)
                        Using dt As New DataTable()
                            ' Only the first result set returned by the procedure reaches
                            ' paramResult.
                            SqlDataAdapter.Fill(dt)
                            paramResult = dt
                        End Using
                    End Using
                End Using

                myResult = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                myResult = False
            Finally
                mySqlConn.Close()
            End Try
        End Using
        Return myResult
    End Function

    ''' <summary>
    ''' Loads the detail result sets for one deposit document from
    ''' pfGetAcCARPOSSalesDepositDetailsReadyUploadByDocumentNo. As with the POS details method,
    ''' failure returns False without a message.
    ''' </summary>
    Public Function DoGetPosDepositRefundAndForfeitSalesReadyUploadDetails(ByVal paramDocumentNo As String, ByRef paramResult As DataSet) As Boolean

        Dim myResult As Boolean
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try
                mySqlConn.Open()

                Using SqlCommand As New SqlClient.SqlCommand("pfGetAcCARPOSSalesDepositDetailsReadyUploadByDocumentNo", mySqlConn)
                    SqlCommand.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                    SqlCommand.CommandType = CommandType.StoredProcedure
                    SqlCommand.CommandTimeout = COMMAND_TIME_OUT

                    Using SqlDataAdapter As New System.Data.SqlClient.SqlDataAdapter(SqlCommand)
                        Using ds As New DataSet()
                            SqlDataAdapter.Fill(ds)
                            ' The tables in the DataSet follow the order of the procedure's result
                            ' sets.
                            paramResult = ds
                        End Using
                    End Using
                End Using

                myResult = True
            Catch ex As Exception
                myResult = False
            Finally
                mySqlConn.Close()
            End Try
        End Using
        Return myResult

    End Function

    ''' <summary>
    ''' Writes the sync outcome for one deposit document through
    ''' pfAcCARPOSSalesDepositMUpdateSyncStatus, using the same eleven parameters as the POS sales
    ''' version.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_POS_Deposit_Refund_And_Forfeit_Sales_Sync_Status(ByVal paramDocumentNo As String, ByVal paramLastSyncDate As Date, ByVal paramSyncStartTime As Date, ByVal paramSyncEndTime As Date, ByVal paramSyncStatus As String, ByVal paramSyncLog As String, ByVal paramSyncTriggerMethod As String, ByVal paramSyncBy As String, ByVal paramResponseStatus As String, ByVal paramResponseMessageID As String, ByVal paramRequestMessageJson As String) As Boolean

        Dim mySuccess As Boolean = False
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try

                mySqlConn.Open()

                Dim pfUpdateSOInDBCMD As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfAcCARPOSSalesDepositMUpdateSyncStatus", mySqlConn)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("LastSyncDate", paramLastSyncDate)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncStartTime", paramSyncStartTime)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncEndTime", paramSyncEndTime)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncStatus", paramSyncStatus)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncLog", paramSyncLog)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncTriggerMethod", paramSyncTriggerMethod)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncBy", paramSyncBy)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("ResponseStatus", paramResponseStatus)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("ResponseMessageID", paramResponseMessageID)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("RequestMessageJson", paramRequestMessageJson)
                pfUpdateSOInDBCMD.CommandType = CommandType.StoredProcedure
                pfUpdateSOInDBCMD.CommandTimeout = COMMAND_TIME_OUT
                ' Exceptions are caught below and turned into False, with no message kept.
                pfUpdateSOInDBCMD.ExecuteNonQuery()
                mySuccess = True

            Catch ex As Exception
                mySuccess = False
            Finally
                mySqlConn.Close()
            End Try
        End Using
        Return mySuccess

    End Function

    ''' <summary>
    ''' Fills a DataTable with the cash-bank-in rows from pfGetAcCARPOSCashBankInMReadyUpload. On
    ''' failure it returns False and sets paramErrorLog.
    ''' </summary>
    Public Function DoGetPosCashBankInReadyUploadHeader(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean

        Dim myResult As Boolean
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try
                mySqlConn.Open()

                Using SqlCommand As New SqlClient.SqlCommand("pfGetAcCARPOSCashBankInMReadyUpload", mySqlConn)
                    SqlCommand.CommandType = CommandType.StoredProcedure
                    SqlCommand.CommandTimeout = COMMAND_TIME_OUT

                    Using SqlDataAdapter As New System.Data.SqlClient.SqlDataAdapter(SqlCommand)
                        Using dt As New DataTable()
                            SqlDataAdapter.Fill(dt)
                            paramResult = dt
                        End Using
                    End Using
                End Using

                myResult = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                myResult = False
            Finally
                mySqlConn.Close()
            End Try
        End Using
        Return myResult
    End Function


    ''' <summary>
    ''' Records the sync outcome of one cash-bank-in entry through
    ''' pfAcCARPOSCashBankInMUpdateSyncStatus. The entry is identified by AcCARPOSCashBankInMID
    ''' rather than by a document number, and that identifier is passed as a string.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_POS_Cash_Bank_In_Sync_Status(ByVal paramAcCARPOSCashBankInMID As String, ByVal paramLastSyncDate As Date, ByVal paramSyncStartTime As Date, ByVal paramSyncEndTime As Date, ByVal paramSyncStatus As String, ByVal paramSyncLog As String, ByVal paramSyncTriggerMethod As String, ByVal paramSyncBy As String, ByVal paramResponseStatus As String, ByVal paramResponseMessageID As String, ByVal paramRequestMessageJson As String) As Boolean

        Dim mySuccess As Boolean = False
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try

                mySqlConn.Open()

                Dim pfUpdateSOInDBCMD As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfAcCARPOSCashBankInMUpdateSyncStatus", mySqlConn)
                ' This is the only sync-status update keyed on AcCARPOSCashBankInMID; the other
                ' ten parameters match the POS sales version.
                pfUpdateSOInDBCMD.Parameters.AddWithValue("AcCARPOSCashBankInMID", paramAcCARPOSCashBankInMID)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("LastSyncDate", paramLastSyncDate)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncStartTime", paramSyncStartTime)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncEndTime", paramSyncEndTime)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncStatus", paramSyncStatus)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncLog", paramSyncLog)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncTriggerMethod", paramSyncTriggerMethod)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("SyncBy", paramSyncBy)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("ResponseStatus", paramResponseStatus)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("ResponseMessageID", paramResponseMessageID)
                pfUpdateSOInDBCMD.Parameters.AddWithValue("RequestMessageJson", paramRequestMessageJson)
                pfUpdateSOInDBCMD.CommandType = CommandType.StoredProcedure
                pfUpdateSOInDBCMD.CommandTimeout = COMMAND_TIME_OUT
                pfUpdateSOInDBCMD.ExecuteNonQuery()
                mySuccess = True

            Catch ex As Exception
                mySuccess = False
            Finally
                mySqlConn.Close()
            End Try
        End Using
        Return mySuccess

    End Function

    ''' <summary>
    ''' Fills a DataTable with the Magento sales headers from pfGetAcCARMagentoSalesMReadyUpload,
    ''' returning False and the error message if anything fails.
    ''' </summary>
    Public Function DoGetMagentoSalesReadyUploadHeader(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean

        Dim myResult As Boolean
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try
                mySqlConn.Open()

                Using SqlCommand As New SqlClient.SqlCommand("pfGetAcCARMagentoSalesMReadyUpload", mySqlConn)
                    SqlCommand.CommandType = CommandType.StoredProcedure
                    SqlCommand.CommandTimeout = COMMAND_TIME_OUT

                    Using SqlDataAdapter As New System.Data.SqlClient.SqlDataAdapter(SqlCommand)
                        Using dt As New DataTable()
                            SqlDataAdapter.Fill(dt)
                            paramResult = dt
                        End Using
                    End Using
                End Using

                myResult = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                myResult = False
            Finally
                mySqlConn.Close()
            End Try
        End Using
        Return myResult
    End Function

    ''' <summary>
    ''' Loads every result set of pfGetAcCARMagentoSalesDetailsReadyUploadByDocumentNo into a
    ''' DataSet. Failure returns False and no message.
    ''' </summary>
    Public Function DoGetMagentoSalesReadyUploadDetails(ByVal paramDocumentNo As String, ByRef paramResult As DataSet) As Boolean

        Dim myResult As Boolean
        Dim mySqlConn As New SqlConnection(FDBConnectionString)
        Using mySqlConn
            Try
                mySqlConn.Open()

                Using SqlCommand As New SqlClient.SqlCommand("pfGetAcCARMagentoSalesDetailsReadyUploadByDocumentNo", mySqlConn)
                    ' The value received as paramDocumentNo is bound to the procedure parameter
                    ' AcCARMagentoSalesMID, so callers must pass that identifier in this argument.
                    SqlCommand.Parameters.AddWithValue("AcCARMagentoSalesMID", paramDocumentNo)
                    SqlCommand.CommandType = CommandType.StoredProcedure
                    SqlCommand.CommandTimeout = COMMAND_TIME_OUT

                    Using SqlDataAdapter As New System.Data.SqlClient.SqlDataAdapter(SqlCommand)
                        Using ds As New DataSet()
                            SqlDataAdapter.Fill(ds)
                            paramResult = ds
                        End Using
                    End Using
                End Using

                myResult = True
            Catch ex As Exception
                myResult = False
            Finally
                mySqlConn.Close()
            End Try
        End Using
        Return myResult

    End Function

End Class
