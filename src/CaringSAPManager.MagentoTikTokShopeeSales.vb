' Reads TikTok and Shopee sales waiting for upload, and writes sync results back for Magento,
' TikTok and Shopee sales records and for the Magento push to POS. Each method opens its own
' connection from the class-level FDBConnectionString and runs one stored procedure with
' COMMAND_TIME_OUT. It then reports the outcome only through its Boolean result, because every
' exception is caught inside the method. The readers return rows for one ID, and the writers take
' that same kind of ID, so a caller can pass values from a fetched row to the status and response
' writers. No state is kept between calls.
Option Explicit On
Option Strict On
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Net.Mail
Imports Newtonsoft.Json
Partial Public Class CaringSAPManager

    ''' <summary>
    ''' Records the outcome of one Magento sales sync attempt on its master record by passing the
    ''' timing, status, log, trigger and caller details to pfAcCARMagentoSalesMUpdateSyncStatus. It
    ''' also passes the summary of the remote response and the JSON request that was sent. It
    ''' returns True only when ExecuteNonQuery finishes without an exception.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_Magento_Sales_Sync_Status(paramAcCARMagentoSalesMID As String, paramLastSyncDate As Date, paramSyncStartTime As Date, paramSyncEndTime As Date, paramSyncStatus As String, paramSyncLog As String, paramSyncTriggerMethod As String, paramSyncBy As String,
                                                                 paramResponseStatus As String, paramResponseMessage As String, paramCARResponseCount As Integer, paramCARResponseMsgTyp As String, paramCARResponseMsgNo As String, paramCARResponseMsgId As String, paramCARResponseMessage As String, paramCARResponseMessageV1 As String, paramCARResponseMessageV2 As String, paramCARResponseMessageV3 As String, paramCARResponseMessageV4 As String, paramRequestMessageJson As String) As Boolean

        Dim vSuccess As Boolean = False
        ' Any string argument that arrives as Nothing is replaced with String.Empty before it is
        ' bound. SqlClient treats a parameter whose Value is Nothing as not supplied, so without
        ' this step the procedure would report a missing argument and the method would return
        ' False. For example, a null paramCARResponseMsgTyp is sent as an empty string. The sync
        ' fields above this line (status, log, trigger, caller) and paramRequestMessageJson are
        ' not mapped and are bound as given.
        If paramResponseStatus Is Nothing Then paramResponseStatus = String.Empty
        If paramResponseMessage Is Nothing Then paramResponseMessage = String.Empty
        If paramCARResponseMsgTyp Is Nothing Then paramCARResponseMsgTyp = String.Empty
        If paramCARResponseMsgNo Is Nothing Then paramCARResponseMsgNo = String.Empty
        If paramCARResponseMsgId Is Nothing Then paramCARResponseMsgId = String.Empty
        If paramCARResponseMessage Is Nothing Then paramCARResponseMessage = String.Empty
        If paramCARResponseMessageV1 Is Nothing Then paramCARResponseMessageV1 = String.Empty
        If paramCARResponseMessageV2 Is Nothing Then paramCARResponseMessageV2 = String.Empty
        If paramCARResponseMessageV3 Is Nothing Then paramCARResponseMessageV3 = String.Empty
        If paramCARResponseMessageV4 Is Nothing Then paramCARResponseMessageV4 = String.Empty

        ' A new connection is opened and disposed within this call. Each call therefore stands
        ' alone, and two of these writes never share a transaction.
        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open
                Dim vSQLCommand As New SqlCommand("pfAcCARMagentoSalesMUpdateSyncStatus", vConnection)
                vSQLCommand.Parameters.AddWithValue("AcCARMagentoSalesMID", paramAcCARMagentoSalesMID)
                ' AddWithValue infers SqlDbType.DateTime from a Date argument. An unset Date
                ' (Date.MinValue) is earlier than that type allows, so execution fails, the
                ' exception is caught, and the method returns False.
                vSQLCommand.Parameters.AddWithValue("LastSyncDate", paramLastSyncDate)
                vSQLCommand.Parameters.AddWithValue("SyncStartTime", paramSyncStartTime)
                vSQLCommand.Parameters.AddWithValue("SyncEndTime", paramSyncEndTime)
                vSQLCommand.Parameters.AddWithValue("SyncStatus", paramSyncStatus)
                vSQLCommand.Parameters.AddWithValue("SyncLog", paramSyncLog)
                vSQLCommand.Parameters.AddWithValue("SyncTriggerMethod", paramSyncTriggerMethod)
                vSQLCommand.Parameters.AddWithValue("SyncBy", paramSyncBy)

                vSQLCommand.Parameters.AddWithValue("ResponseMessage", paramResponseMessage)
                ' The count is an Integer value type and can never be Nothing, which is why it has
                ' no empty-string mapping above. Passing 0 sends 0.
                vSQLCommand.Parameters.AddWithValue("CARResponseCount", paramCARResponseCount)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgTyp", paramCARResponseMsgTyp)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgNo", paramCARResponseMsgNo)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgId", paramCARResponseMsgId)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessage", paramCARResponseMessage)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV1", paramCARResponseMessageV1)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV2", paramCARResponseMessageV2)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV3", paramCARResponseMessageV3)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV4", paramCARResponseMessageV4)

                vSQLCommand.Parameters.AddWithValue("RequestMessageJson", paramRequestMessageJson)

                ' CommandType can be set after the parameters are added because nothing reaches
                ' the server until ExecuteNonQuery runs.
                vSQLCommand.CommandType = CommandType.StoredProcedure
                vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                ' The affected-row count is not checked. If the ID matches no record, the call
                ' still counts as a success.
                vSQLCommand.ExecuteNonQuery()

                vSuccess = True
            Catch ex As Exception
                ' The exception is discarded without being logged or returned, so a False result
                ' does not say whether opening, binding or executing failed.
                vSuccess = False
            Finally
                ' Close runs on both the success and the failure path, before the Using block
                ' disposes the same connection.
                vConnection.Close()
            End Try
        End Using

        ' Assigning to the function name sets the return value, which is True only when every step
        ' in the Try block completed.
        DoSaveToDatabase_Update_Magento_Sales_Sync_Status = vSuccess
    End Function

    ''' <summary>
    ''' Inserts one response line for a Magento sales record through
    ''' pfAcCARMagentoSalesResponseInsert. A caller that received several messages calls it once per
    ''' message, with ItemNo telling them apart. It returns False on any exception.
    ''' </summary>
    Public Function DoSaveToDatabase_Add_Magento_Sales_WebService_Response(paramAcCARMagentoSalesMID As String, paramItemNo As Integer, paramCARResponseMsgTyp As String, paramCARResponseMsgNo As String,
paramCARResponseMsgId As String, paramCARResponseMessage As String, paramCARResponseMessageV1 As String, paramCARResponseMessageV2 As String, paramCARResponseMessageV3 As String, paramCARResponseMessageV4 As String) As Boolean

        Dim vSuccess As Boolean = False

        ' The response text fields get the same Nothing-to-empty mapping as the sync-status
        ' writers, so each stored-procedure parameter is always given a value.
        If paramCARResponseMsgTyp Is Nothing Then paramCARResponseMsgTyp = String.Empty
        If paramCARResponseMsgNo Is Nothing Then paramCARResponseMsgNo = String.Empty
        If paramCARResponseMsgId Is Nothing Then paramCARResponseMsgId = String.Empty
        If paramCARResponseMessage Is Nothing Then paramCARResponseMessage = String.Empty
        If paramCARResponseMessageV1 Is Nothing Then paramCARResponseMessageV1 = String.Empty
        If paramCARResponseMessageV2 Is Nothing Then paramCARResponseMessageV2 = String.Empty
        If paramCARResponseMessageV3 Is Nothing Then paramCARResponseMessageV3 = String.Empty
        If paramCARResponseMessageV4 Is Nothing Then paramCARResponseMessageV4 = String.Empty

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open
                Dim vSQLCommand As New SqlCommand("pfAcCARMagentoSalesResponseInsert", vConnection)
                vSQLCommand.Parameters.AddWithValue("AcCARShopeeSalesMID", paramAcCARMagentoSalesMID)
                ' ItemNo is an Integer and is passed as given. This method does not check it for
                ' uniqueness or range, so any such rule lives in the stored procedure.
                vSQLCommand.Parameters.AddWithValue("ItemNo", paramItemNo)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgTyp", paramCARResponseMsgTyp)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgNo", paramCARResponseMsgNo)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgId", paramCARResponseMsgId)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessage", paramCARResponseMessage)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV1", paramCARResponseMessageV1)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV2", paramCARResponseMessageV2)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV3", paramCARResponseMessageV3)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV4", paramCARResponseMessageV4)

                vSQLCommand.CommandType = CommandType.StoredProcedure
                vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                vSQLCommand.ExecuteNonQuery()

                ' Success only means the insert ran without an exception. Inserting the same
                ' ItemNo twice has whatever effect the stored procedure gives it.
                vSuccess = True
            Catch ex As Exception
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        DoSaveToDatabase_Add_Magento_Sales_WebService_Response = vSuccess
    End Function

    Public Function DoSaveToDatabase_Update_Magento_Sales_Push_To_POS_Sync_Status(paramAcCARMagentoSalesMID As String, paramPosLastSyncDate As Date, paramPosSyncStartTime As Date, paramPosSyncEndTime As Date, paramPosSyncStatus As String, paramPosSyncLog As String, paramPosSyncTriggerMethod As String, paramPosSyncBy As String,
                                                                                                       paramResponseStatus As String, paramRequestMessageJson As String) As Boolean
        ' Unlike the other writers in this file, it does not map any strings from Nothing to
        ' empty, so each string argument is bound exactly as passed in.
        Dim vSuccess As Boolean = False

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open
                Dim vSQLCommand As New SqlCommand("pfAcCARMagentoSalesMUpdatePushToPOSSyncStatus", vConnection)
                vSQLCommand.Parameters.AddWithValue("AcCARMagentoSalesMID", paramAcCARMagentoSalesMID)
                ' As with the other Date arguments, a Date earlier than the SqlDbType.DateTime
                ' range makes execution fail, and the method then returns False.
                vSQLCommand.Parameters.AddWithValue("PosLastSyncDate", paramPosLastSyncDate)
                vSQLCommand.Parameters.AddWithValue("PosSyncStartTime", paramPosSyncStartTime)
                vSQLCommand.Parameters.AddWithValue("PosSyncEndTime", paramPosSyncEndTime)
                vSQLCommand.Parameters.AddWithValue("PosSyncStatus", paramPosSyncStatus)
                vSQLCommand.Parameters.AddWithValue("PosSyncLog", paramPosSyncLog)
                vSQLCommand.Parameters.AddWithValue("PosSyncTriggerMethod", paramPosSyncTriggerMethod)
                vSQLCommand.Parameters.AddWithValue("PosSyncBy", paramPosSyncBy)
                vSQLCommand.Parameters.AddWithValue("PosResponseMessage", paramResponseStatus)
                vSQLCommand.Parameters.AddWithValue("PosRequestMessageJson", paramRequestMessageJson)
                vSQLCommand.CommandType = CommandType.StoredProcedure
                vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                vSQLCommand.ExecuteNonQuery()
                ' The flag is set only after ExecuteNonQuery returns, so an exception from Open,
                ' binding or execution leaves it False.
                vSuccess = True
            Catch ex As Exception
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        DoSaveToDatabase_Update_Magento_Sales_Push_To_POS_Sync_Status = vSuccess
    End Function

#Region "TikTok Create Sales Order"
    ''' <summary>
    ''' Loads the TikTok sales master rows that pfGetAcCARTikTokSalesMReadyUpload returns as ready
    ''' to upload. Each row can then drive a call to DoGetTikTokSalesReadyUploadDetails and the
    ''' TikTok writers. On failure, paramErrorLog receives the exception message.
    ''' </summary>
    Public Function DoGetTikTokSalesReadyUploadHeader(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        Dim vSuccess As Boolean = False

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open

                ' The procedure takes no parameters, so the stored procedure alone decides which
                ' rows count as ready.
                Using vSQLCommand As New SqlCommand("pfGetAcCARTikTokSalesMReadyUpload", vConnection)
                    vSQLCommand.CommandType = CommandType.StoredProcedure
                    vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                    Using vSQLDataAdapter As New SqlDataAdapter(vSQLCommand)
                        Using vDataTable As New DataTable
                            ' Fill(DataTable) loads only the first result set, and an empty result
                            ' gives a table with columns but no rows. Success with zero rows means
                            ' nothing is pending, not an error.
                            vSQLDataAdapter.Fill(vDataTable)
                            ' paramResult is set only after Fill succeeds. If Fill throws, the
                            ' caller's table is left unchanged.
                            paramResult = vDataTable
                        End Using
                    End Using
                End Using

                vSuccess = True
            Catch ex As Exception
                ' Only the header readers fill paramErrorLog. On success it is left untouched, so
                ' a value the caller set earlier remains.
                paramErrorLog = ex.Message
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        DoGetTikTokSalesReadyUploadHeader = vSuccess
    End Function

    ''' <summary>
    ''' Fetches all result sets for one TikTok sales record from
    ''' pfGetAcCARTikTokSalesDetailsReadyUploadByDocumentNo into a DataSet. It binds paramDocumentNo
    ''' as AcCARTikTokSalesMID.
    ''' </summary>
    Public Function DoGetTikTokSalesReadyUploadDetails(paramDocumentNo As String, ByRef paramResult As DataSet) As Boolean
        Dim vSuccess As Boolean = False

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open

                Using vSQLCommand As New SqlCommand("pfGetAcCARTikTokSalesDetailsReadyUploadByDocumentNo", vConnection)
                    ' The document number is bound as the master ID, so the caller passes the same
                    ' ID value it later gives to the TikTok status and response writers.
                    vSQLCommand.Parameters.AddWithValue("AcCARTikTokSalesMID", paramDocumentNo)
                    vSQLCommand.CommandType = CommandType.StoredProcedure
                    vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                    Using vSQLDataAdapter As New SqlDataAdapter(vSQLCommand)
                        Using vDataSet As New DataSet
                            ' Fill(DataSet) creates one table per result set, named Table, Table1
                            ' and so on. For example, a procedure that returns a header set and a
                            ' line set gives two tables, and callers must index them by that
                            ' order.
                            vSQLDataAdapter.Fill(vDataSet)
                            paramResult = vDataSet
                        End Using
                    End Using
                End Using

                vSuccess = True
            Catch ex As Exception
                ' No error text is reported on this path. A False result is the only sign of
                ' failure, and paramResult keeps whatever the caller passed in.
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        DoGetTikTokSalesReadyUploadDetails = vSuccess
    End Function

    ''' <summary>
    ''' Writes the outcome of one TikTok sales sync to pfAcCARTikTokSalesMUpdateSyncStatus. It takes
    ''' the same arguments as the Magento version and applies the same null mapping, and it keys the
    ''' row by AcCARTikTokSalesMID.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_TikTok_Sales_Sync_Status(paramAcCARTikTokSalesMID As String, paramLastSyncDate As Date, paramSyncStartTime As Date, paramSyncEndTime As Date, paramSyncStatus As String, paramSyncLog As String, paramSyncTriggerMethod As String, paramSyncBy As String,
                                                                 paramResponseStatus As String, paramResponseMessage As String, paramCARResponseCount As Integer, paramCARResponseMsgTyp As String, paramCARResponseMsgNo As String, paramCARResponseMsgId As String, paramCARResponseMessage As String, paramCARResponseMessageV1 As String, paramCARResponseMessageV2 As String, paramCARResponseMessageV3 As String, paramCARResponseMessageV4 As String, paramRequestMessageJson As String) As Boolean

        Dim vSuccess As Boolean = False
        ' Each response string set to Nothing becomes String.Empty, so every bound parameter has a
        ' value. A call with only the sync fields filled in sends empty strings for all the
        ' response text.
        If paramResponseStatus Is Nothing Then paramResponseStatus = String.Empty
        If paramResponseMessage Is Nothing Then paramResponseMessage = String.Empty
        If paramCARResponseMsgTyp Is Nothing Then paramCARResponseMsgTyp = String.Empty
        If paramCARResponseMsgNo Is Nothing Then paramCARResponseMsgNo = String.Empty
        If paramCARResponseMsgId Is Nothing Then paramCARResponseMsgId = String.Empty
        If paramCARResponseMessage Is Nothing Then paramCARResponseMessage = String.Empty
        If paramCARResponseMessageV1 Is Nothing Then paramCARResponseMessageV1 = String.Empty
        If paramCARResponseMessageV2 Is Nothing Then paramCARResponseMessageV2 = String.Empty
        If paramCARResponseMessageV3 Is Nothing Then paramCARResponseMessageV3 = String.Empty
        If paramCARResponseMessageV4 Is Nothing Then paramCARResponseMessageV4 = String.Empty

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open
                ' The command is tied to the connection opened just above and runs in its own
                ' implicit scope, so it is not combined with the response-line inserts.
                Dim vSQLCommand As New SqlCommand("pfAcCARTikTokSalesMUpdateSyncStatus", vConnection)
                vSQLCommand.Parameters.AddWithValue("AcCARTikTokSalesMID", paramAcCARTikTokSalesMID)
                vSQLCommand.Parameters.AddWithValue("LastSyncDate", paramLastSyncDate)
                vSQLCommand.Parameters.AddWithValue("SyncStartTime", paramSyncStartTime)
                vSQLCommand.Parameters.AddWithValue("SyncEndTime", paramSyncEndTime)
                vSQLCommand.Parameters.AddWithValue("SyncStatus", paramSyncStatus)
                vSQLCommand.Parameters.AddWithValue("SyncLog", paramSyncLog)
                vSQLCommand.Parameters.AddWithValue("SyncTriggerMethod", paramSyncTriggerMethod)
                vSQLCommand.Parameters.AddWithValue("SyncBy", paramSyncBy)

                vSQLCommand.Parameters.AddWithValue("ResponseMessage", paramResponseMessage)
                ' The response count is sent as an Integer, and nothing here checks it against how
                ' many response lines were actually inserted.
                vSQLCommand.Parameters.AddWithValue("CARResponseCount", paramCARResponseCount)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgTyp", paramCARResponseMsgTyp)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgNo", paramCARResponseMsgNo)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgId", paramCARResponseMsgId)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessage", paramCARResponseMessage)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV1", paramCARResponseMessageV1)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV2", paramCARResponseMessageV2)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV3", paramCARResponseMessageV3)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV4", paramCARResponseMessageV4)

                vSQLCommand.Parameters.AddWithValue("RequestMessageJson", paramRequestMessageJson)

                vSQLCommand.CommandType = CommandType.StoredProcedure
                vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                ' A missing master ID or unmatched row still returns True, because only exceptions
                ' are treated as failures.
                vSQLCommand.ExecuteNonQuery()

                vSuccess = True
            Catch ex As Exception
                ' Failure details are dropped, so callers that need a reason must rely on their
                ' own logging around this call.
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        DoSaveToDatabase_Update_TikTok_Sales_Sync_Status = vSuccess
    End Function

    ''' <summary>
    ''' Inserts a single TikTok response line with its ItemNo through
    ''' pfAcCARTikTokSalesResponseInsert. Callers repeat the call for each message in the remote
    ''' response.
    ''' </summary>
    Public Function DoSaveToDatabase_Add_TikTok_Sales_WebService_Response(paramAcCARTikTokSalesMID As String, paramItemNo As Integer, paramCARResponseMsgTyp As String, paramCARResponseMsgNo As String,
paramCARResponseMsgId As String, paramCARResponseMessage As String, paramCARResponseMessageV1 As String, paramCARResponseMessageV2 As String, paramCARResponseMessageV3 As String, paramCARResponseMessageV4 As String) As Boolean

        Dim vSuccess As Boolean = False

        ' The same Nothing-to-empty mapping means a message that has only a type and text is
        ' stored with empty V1 to V4 values.
        If paramCARResponseMsgTyp Is Nothing Then paramCARResponseMsgTyp = String.Empty
        If paramCARResponseMsgNo Is Nothing Then paramCARResponseMsgNo = String.Empty
        If paramCARResponseMsgId Is Nothing Then paramCARResponseMsgId = String.Empty
        If paramCARResponseMessage Is Nothing Then paramCARResponseMessage = String.Empty
        If paramCARResponseMessageV1 Is Nothing Then paramCARResponseMessageV1 = String.Empty
        If paramCARResponseMessageV2 Is Nothing Then paramCARResponseMessageV2 = String.Empty
        If paramCARResponseMessageV3 Is Nothing Then paramCARResponseMessageV3 = String.Empty
        If paramCARResponseMessageV4 Is Nothing Then paramCARResponseMessageV4 = String.Empty

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open
                Dim vSQLCommand As New SqlCommand("pfAcCARTikTokSalesResponseInsert", vConnection)
                vSQLCommand.Parameters.AddWithValue("AcCARTikTokSalesMID", paramAcCARTikTokSalesMID)
                ' ItemNo is passed through unchanged. Numbering, for example 1, 2, 3 for three
                ' messages, is up to the caller.
                vSQLCommand.Parameters.AddWithValue("ItemNo", paramItemNo)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgTyp", paramCARResponseMsgTyp)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgNo", paramCARResponseMsgNo)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgId", paramCARResponseMsgId)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessage", paramCARResponseMessage)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV1", paramCARResponseMessageV1)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV2", paramCARResponseMessageV2)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV3", paramCARResponseMessageV3)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV4", paramCARResponseMessageV4)

                vSQLCommand.CommandType = CommandType.StoredProcedure
                vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                vSQLCommand.ExecuteNonQuery()

                ' True means the insert statement ran, not that a new row is visible to other
                ' readers yet. The procedure's own logic decides that.
                vSuccess = True
            Catch ex As Exception
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        DoSaveToDatabase_Add_TikTok_Sales_WebService_Response = vSuccess
    End Function
#End Region

#Region "Shopee Create Sales Order"
    ''' <summary>
    ''' Loads the Shopee sales master rows that pfGetAcCARShopeeSalesMReadyUpload marks as ready. It
    ''' behaves the same way as the TikTok header reader, including filling paramErrorLog on
    ''' failure.
    ''' </summary>
    Public Function DoGetShopeeSalesReadyUploadHeader(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        Dim vSuccess As Boolean = False

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open

                ' No filter is sent, so which rows are returned is decided entirely by the stored
                ' procedure.
                Using vSQLCommand As New SqlCommand("pfGetAcCARShopeeSalesMReadyUpload", vConnection)
                    vSQLCommand.CommandType = CommandType.StoredProcedure
                    vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                    Using vSQLDataAdapter As New SqlDataAdapter(vSQLCommand)
                        Using vDataTable As New DataTable
                            vSQLDataAdapter.Fill(vDataTable)
                            ' The table reference is handed to the caller only after Fill has
                            ' completed.
                            paramResult = vDataTable
                        End Using
                    End Using
                End Using

                vSuccess = True
            Catch ex As Exception
                ' The exception message is the only diagnostic. The stack trace and any inner
                ' exceptions are not kept.
                paramErrorLog = ex.Message
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        DoGetShopeeSalesReadyUploadHeader = vSuccess
    End Function

    ''' <summary>
    ''' Retrieves every result set for one Shopee sales record, keyed by AcCARShopeeSalesMID, into a
    ''' DataSet.
    ''' </summary>
    Public Function DoGetShopeeSalesReadyUploadDetails(paramDocumentNo As String, ByRef paramResult As DataSet) As Boolean
        Dim vSuccess As Boolean = False

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open

                Using vSQLCommand As New SqlCommand("pfGetAcCARShopeeSalesDetailsReadyUploadByDocumentNo", vConnection)
                    ' paramDocumentNo is sent as the master ID. An ID that matches nothing gives
                    ' empty tables and still returns True.
                    vSQLCommand.Parameters.AddWithValue("AcCARShopeeSalesMID", paramDocumentNo)
                    vSQLCommand.CommandType = CommandType.StoredProcedure
                    vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                    Using vSQLDataAdapter As New SqlDataAdapter(vSQLCommand)
                        Using vDataSet As New DataSet
                            vSQLDataAdapter.Fill(vDataSet)
                            ' The tables are named by position, Table, Table1 and so on, not by
                            ' content, so callers depend on the order in which the procedure
                            ' returns its result sets.
                            paramResult = vDataSet
                        End Using
                    End Using
                End Using

                vSuccess = True
            Catch ex As Exception
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        DoGetShopeeSalesReadyUploadDetails = vSuccess
    End Function

    ''' <summary>
    ''' Writes the Shopee sync outcome to pfAcCARShopeeSalesMUpdateSyncStatus. It uses the same
    ''' argument list and null mapping as the TikTok and Magento sync-status writers.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(paramAcCARShopeeSalesMID As String, paramLastSyncDate As Date, paramSyncStartTime As Date, paramSyncEndTime As Date, paramSyncStatus As String, paramSyncLog As String, paramSyncTriggerMethod As String, paramSyncBy As String,
                                                                 paramResponseStatus As String, paramResponseMessage As String, paramCARResponseCount As Integer, paramCARResponseMsgTyp As String, paramCARResponseMsgNo As String, paramCARResponseMsgId As String, paramCARResponseMessage As String, paramCARResponseMessageV1 As String, paramCARResponseMessageV2 As String, paramCARResponseMessageV3 As String, paramCARResponseMessageV4 As String, paramRequestMessageJson As String) As Boolean

        Dim vSuccess As Boolean = False
        If paramResponseStatus Is Nothing Then paramResponseStatus = String.Empty
        If paramResponseMessage Is Nothing Then paramResponseMessage = String.Empty
        If paramCARResponseMsgTyp Is Nothing Then paramCARResponseMsgTyp = String.Empty
        If paramCARResponseMsgNo Is Nothing Then paramCARResponseMsgNo = String.Empty
        If paramCARResponseMsgId Is Nothing Then paramCARResponseMsgId = String.Empty
        If paramCARResponseMessage Is Nothing Then paramCARResponseMessage = String.Empty
        If paramCARResponseMessageV1 Is Nothing Then paramCARResponseMessageV1 = String.Empty
        If paramCARResponseMessageV2 Is Nothing Then paramCARResponseMessageV2 = String.Empty
        If paramCARResponseMessageV3 Is Nothing Then paramCARResponseMessageV3 = String.Empty
        If paramCARResponseMessageV4 Is Nothing Then paramCARResponseMessageV4 = String.Empty

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open
                ' The Shopee master ID is bound under AcCARShopeeSalesMID, the same name the
                ' Shopee detail reader uses.
                Dim vSQLCommand As New SqlCommand("pfAcCARShopeeSalesMUpdateSyncStatus", vConnection)
                vSQLCommand.Parameters.AddWithValue("AcCARShopeeSalesMID", paramAcCARShopeeSalesMID)
                vSQLCommand.Parameters.AddWithValue("LastSyncDate", paramLastSyncDate)
                vSQLCommand.Parameters.AddWithValue("SyncStartTime", paramSyncStartTime)
                vSQLCommand.Parameters.AddWithValue("SyncEndTime", paramSyncEndTime)
                vSQLCommand.Parameters.AddWithValue("SyncStatus", paramSyncStatus)
                vSQLCommand.Parameters.AddWithValue("SyncLog", paramSyncLog)
                vSQLCommand.Parameters.AddWithValue("SyncTriggerMethod", paramSyncTriggerMethod)
                vSQLCommand.Parameters.AddWithValue("SyncBy", paramSyncBy)

                vSQLCommand.Parameters.AddWithValue("ResponseMessage", paramResponseMessage)
                vSQLCommand.Parameters.AddWithValue("CARResponseCount", paramCARResponseCount)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgTyp", paramCARResponseMsgTyp)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgNo", paramCARResponseMsgNo)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgId", paramCARResponseMsgId)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessage", paramCARResponseMessage)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV1", paramCARResponseMessageV1)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV2", paramCARResponseMessageV2)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV3", paramCARResponseMessageV3)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV4", paramCARResponseMessageV4)

                vSQLCommand.Parameters.AddWithValue("RequestMessageJson", paramRequestMessageJson)

                vSQLCommand.CommandType = CommandType.StoredProcedure
                vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                vSQLCommand.ExecuteNonQuery()

                ' Reaching this line means ExecuteNonQuery completed. The number of rows it
                ' updated is not checked.
                vSuccess = True
            Catch ex As Exception
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        DoSaveToDatabase_Update_Shopee_Sales_Sync_Status = vSuccess
    End Function

    ''' <summary>
    ''' Adds one Shopee response line through pfAcCARShopeeSalesResponseInsert. It returns False
    ''' only when opening, binding or executing throws.
    ''' </summary>
    Public Function DoSaveToDatabase_Add_Shopee_Sales_WebService_Response(paramAcCARShopeeSalesMID As String, paramItemNo As Integer, paramCARResponseMsgTyp As String, paramCARResponseMsgNo As String,
paramCARResponseMsgId As String, paramCARResponseMessage As String, paramCARResponseMessageV1 As String, paramCARResponseMessageV2 As String, paramCARResponseMessageV3 As String, paramCARResponseMessageV4 As String) As Boolean

        Dim vSuccess As Boolean = False

        If paramCARResponseMsgTyp Is Nothing Then paramCARResponseMsgTyp = String.Empty
        If paramCARResponseMsgNo Is Nothing Then paramCARResponseMsgNo = String.Empty
        If paramCARResponseMsgId Is Nothing Then paramCARResponseMsgId = String.Empty
        If paramCARResponseMessage Is Nothing Then paramCARResponseMessage = String.Empty
        If paramCARResponseMessageV1 Is Nothing Then paramCARResponseMessageV1 = String.Empty
        If paramCARResponseMessageV2 Is Nothing Then paramCARResponseMessageV2 = String.Empty
        If paramCARResponseMessageV3 Is Nothing Then paramCARResponseMessageV3 = String.Empty
        If paramCARResponseMessageV4 Is Nothing Then paramCARResponseMessageV4 = String.Empty

        Using vConnection As New SqlConnection(FDBConnectionString)
            Try
                vConnection.Open
                ' Like every writer here, it does not wrap the insert in a transaction with the
                ' sync-status update, so a failed insert leaves any earlier status write in place.
                Dim vSQLCommand As New SqlCommand("pfAcCARShopeeSalesResponseInsert", vConnection)
                vSQLCommand.Parameters.AddWithValue("AcCARShopeeSalesMID", paramAcCARShopeeSalesMID)
                vSQLCommand.Parameters.AddWithValue("ItemNo", paramItemNo)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgTyp", paramCARResponseMsgTyp)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgNo", paramCARResponseMsgNo)
                vSQLCommand.Parameters.AddWithValue("CARResponseMsgId", paramCARResponseMsgId)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessage", paramCARResponseMessage)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV1", paramCARResponseMessageV1)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV2", paramCARResponseMessageV2)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV3", paramCARResponseMessageV3)
                vSQLCommand.Parameters.AddWithValue("CARResponseMessageV4", paramCARResponseMessageV4)

                vSQLCommand.CommandType = CommandType.StoredProcedure
                vSQLCommand.CommandTimeout = COMMAND_TIME_OUT
                vSQLCommand.ExecuteNonQuery()

                ' As elsewhere in this file, the return value is the only signal of success, and a
                ' swallowed exception leaves it False.
                vSuccess = True
            Catch ex As Exception
                vSuccess = False
            Finally
                vConnection.Close()
            End Try
        End Using

        DoSaveToDatabase_Add_Shopee_Sales_WebService_Response = vSuccess
    End Function
#End Region
End Class
