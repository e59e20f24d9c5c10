' Reads sales documents and card-voucher plans from a SQL Server database, and writes back sync
' outcomes, web-service responses and voucher batch updates. Every method opens its own connection
' from FDBConnectionString, runs exactly one stored procedure or text command under
' COMMAND_TIME_OUT, and reports success only through its Boolean result. Most methods hand an
' exception's message back through a ByRef paramErrorLog, but the two detail readers and the two
' sales writers drop it. The methods share no state beyond the connection string and timeout, so
' any call order is up to the caller. Readers that take no argument return the full ready list,
' while the rest are keyed by a document or plan ID that is passed in.
Imports System.Data.SqlClient
Imports Atp.FileSystem.FtpFileSystem
Imports SmartAccLibrary.FunctionClass
Imports SmartAccLibrary.ModuleClass

Imports System.Data
Imports SmartAccLibrary.SMTPClass
Imports CsvHelper

Partial Public Class CaringSAPManager

    ''' <summary>
    ''' Fills a new DataTable from a parameterless procedure and hands it to the caller. On success
    ''' paramResult is replaced and paramErrorLog is left untouched. On failure paramErrorLog
    ''' receives the exception message and paramResult keeps whatever the caller passed in. A query
    ''' that matches nothing still returns True with a zero-row table, so callers must test
    ''' Rows.Count rather than the result to learn whether any work is pending.
    ''' </summary>
    Public Function DoGetMagentoSalesReadyPushToPOS_Header(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        ' The function name serves as the result variable. Starting at False means that any path
        ' that skips the success assignment reports failure.
        DoGetMagentoSalesReadyPushToPOS_Header = False

        ' A fresh connection is opened per call and nothing is held between calls. By default
        ' SqlClient pools physical connections, so repeated calls stay cheap.
        Using ObjConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(FDBConnectionString)
            Try
                ObjConn.Open()

                Using ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfGetAcCARMagentoSalesMReadyPushToPOS", ObjConn)
                    ObjCmd.CommandType = CommandType.StoredProcedure
                    ' COMMAND_TIME_OUT is a shared setting used by every command in this file, so
                    ' changing it affects all of them at once.
                    ObjCmd.CommandTimeout = COMMAND_TIME_OUT

                    Using ObjDA As SqlDataAdapter = New SqlDataAdapter(ObjCmd)
                        Using ObjDT As DataTable = New DataTable

                            ' The connection is already open, so Fill leaves it open afterward, as
                            ' it found it, and the Finally block below closes it.
                            ObjDA.Fill(ObjDT)

                            paramResult = ObjDT

                        End Using
                    End Using
                End Using

                ' This is reached only if Fill finished without throwing. An exception anywhere
                ' inside the nested Using blocks jumps straight to the Catch block.
                DoGetMagentoSalesReadyPushToPOS_Header = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                DoGetMagentoSalesReadyPushToPOS_Header = False

            Finally
                ' Close runs on both the success and failure paths. The enclosing Using then
                ' disposes the connection, and closing an already-closed SqlConnection has no
                ' effect.
                ObjConn.Close()
            End Try
        End Using

        Return DoGetMagentoSalesReadyPushToPOS_Header
    End Function

    ''' <summary>
    ''' Loads every result set the procedure returns for one document into a DataSet, one DataTable
    ''' per set, named Table, Table1 and so on in return order. Unlike the header reader, it gives
    ''' no error text: a failure shows only as False, with paramResult unchanged.
    ''' </summary>
    Public Function DoGetMagentoSalesReadyPushToPOS_Details(paramDocumentNo As String, ByRef paramResult As DataSet) As Boolean
        DoGetMagentoSalesReadyPushToPOS_Details = False

        Using ObjConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(FDBConnectionString)
            Try
                ObjConn.Open()

                Using ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfGetAcCARMagentoSalesDetailsReadyPushToPOSByDocumentNo", ObjConn)
                    ' AddWithValue infers the parameter type from the .NET String, so the ID is
                    ' sent as Unicode text whatever its column type in the database.
                    ObjCmd.Parameters.AddWithValue("AcCARMagentoSalesMID", paramDocumentNo)
                    ObjCmd.CommandType = CommandType.StoredProcedure
                    ObjCmd.CommandTimeout = COMMAND_TIME_OUT

                    Using ObjDA As SqlDataAdapter = New SqlDataAdapter(ObjCmd)
                        Using ObjDS As DataSet = New DataSet

                            ObjDA.Fill(ObjDS)

                            paramResult = ObjDS

                        End Using
                    End Using
                End Using

                DoGetMagentoSalesReadyPushToPOS_Details = True

            Catch ex As Exception
                ' The exception is discarded here, so the caller cannot tell a connection failure
                ' from a procedure error.
                DoGetMagentoSalesReadyPushToPOS_Details = False

            Finally
                ObjConn.Close()
            End Try
        End Using

        Return DoGetMagentoSalesReadyPushToPOS_Details
    End Function

    ''' <summary>
    ''' Follows the same pattern as the first header reader, against the second channel's
    ''' ready-for-upload procedure. Empty results, error text and the Boolean result behave the same
    ''' way.
    ''' </summary>
    Public Function DoGetLazadaSalesReadyUploadHeader(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        DoGetLazadaSalesReadyUploadHeader = False

        Using ObjConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(FDBConnectionString)
            Try
                ObjConn.Open()

                Using ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfGetAcCARLazadaSalesMReadyUpload", ObjConn)
                    ObjCmd.CommandType = CommandType.StoredProcedure
                    ObjCmd.CommandTimeout = COMMAND_TIME_OUT

                    Using ObjDA As SqlDataAdapter = New SqlDataAdapter(ObjCmd)
                        Using ObjDT As DataTable = New DataTable

                            ObjDA.Fill(ObjDT)

                            paramResult = ObjDT

                        End Using
                    End Using
                End Using

                DoGetLazadaSalesReadyUploadHeader = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                DoGetLazadaSalesReadyUploadHeader = False

            Finally
                ObjConn.Close()
            End Try
        End Using

        Return DoGetLazadaSalesReadyUploadHeader
    End Function

    ''' <summary>
    ''' Mirrors the first detail reader: one ID in, every result set out as a DataSet, and False
    ''' with no message on any exception.
    ''' </summary>
    Public Function DoGetLazadaSalesReadyUploadDetails(paramDocumentNo As String, ByRef paramResult As DataSet) As Boolean
        DoGetLazadaSalesReadyUploadDetails = False

        Using ObjConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(FDBConnectionString)
            Try
                ObjConn.Open()

                Using ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfGetAcCARLazadaSalesDetailsReadyUploadByDocumentNo", ObjConn)
                    ObjCmd.Parameters.AddWithValue("AcCARLazadaSalesMID", paramDocumentNo)
                    ObjCmd.CommandType = CommandType.StoredProcedure
                    ObjCmd.CommandTimeout = COMMAND_TIME_OUT

                    Using ObjDA As SqlDataAdapter = New SqlDataAdapter(ObjCmd)
                        Using ObjDS As DataSet = New DataSet

                            ObjDA.Fill(ObjDS)

                            paramResult = ObjDS

                        End Using
                    End Using
                End Using

                DoGetLazadaSalesReadyUploadDetails = True

            Catch ex As Exception
                DoGetLazadaSalesReadyUploadDetails = False

            Finally
                ObjConn.Close()
            End Try
        End Using

        Return DoGetLazadaSalesReadyUploadDetails
    End Function

    ''' <summary>
    ''' Writes the outcome of one sync attempt onto the sales record that paramAcCARLazadaSalesMID
    ''' identifies. It sends nineteen named values to the update procedure, covering timing, status,
    ''' who or what triggered the sync, the response fields split into type, number, ID, text and
    ''' four variable parts, and the request JSON. Exceptions are swallowed and surface only as
    ''' False.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(paramAcCARLazadaSalesMID As String, paramLastSyncDate As Date, paramSyncStartTime As Date, paramSyncEndTime As Date, paramSyncStatus As String, paramSyncLog As String, paramSyncTriggerMethod As String, paramSyncBy As String, paramResponseStatus As String, paramResponseMessage As String, paramCARResponseCount As Integer, paramCARResponseMsgTyp As String, paramCARResponseMsgNo As String, paramCARResponseMsgId As String, paramCARResponseMessage As String, paramCARResponseMessageV1 As String, paramCARResponseMessageV2 As String, paramCARResponseMessageV3 As String, paramCARResponseMessageV4 As String, paramRequestMessageJson As String) As Boolean
        DoSaveToDatabase_Update_Lazada_Sales_Sync_Status = False

        ' A parameter whose Value is Nothing is not sent to SQL Server, so the procedure would
        ' treat it as not supplied. Replacing these response fields with an empty string stores
        ' blank text instead.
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

        Using ObjConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(FDBConnectionString)
            Try
                ObjConn.Open()

                ' Parameters may be added before CommandType is set. Only their names matter for a
                ' stored procedure call, and all settings need to be in place only before
                ' ExecuteNonQuery.
                Dim ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfAcCARLazadaSalesMUpdateSyncStatus", ObjConn)
                ObjCmd.Parameters.AddWithValue("AcCARLazadaSalesMID", paramAcCARLazadaSalesMID)
                ' The three Date values pass through unchanged as DateTime, so any time-zone
                ' handling has to happen in the caller.
                ObjCmd.Parameters.AddWithValue("LastSyncDate", paramLastSyncDate)
                ObjCmd.Parameters.AddWithValue("SyncStartTime", paramSyncStartTime)
                ObjCmd.Parameters.AddWithValue("SyncEndTime", paramSyncEndTime)
                ObjCmd.Parameters.AddWithValue("SyncStatus", paramSyncStatus)
                ObjCmd.Parameters.AddWithValue("SyncLog", paramSyncLog)
                ObjCmd.Parameters.AddWithValue("SyncTriggerMethod", paramSyncTriggerMethod)
                ObjCmd.Parameters.AddWithValue("SyncBy", paramSyncBy)
                ObjCmd.Parameters.AddWithValue("ResponseMessage", paramResponseMessage)
                ' The count goes in as an integer, independent of the message fields, so the
                ' method does not check it against how many response rows are stored elsewhere.
                ObjCmd.Parameters.AddWithValue("CARResponseCount", paramCARResponseCount)
                ObjCmd.Parameters.AddWithValue("CARResponseMsgTyp", paramCARResponseMsgTyp)
                ObjCmd.Parameters.AddWithValue("CARResponseMsgNo", paramCARResponseMsgNo)
                ObjCmd.Parameters.AddWithValue("CARResponseMsgId", paramCARResponseMsgId)
                ObjCmd.Parameters.AddWithValue("CARResponseMessage", paramCARResponseMessage)
                ObjCmd.Parameters.AddWithValue("CARResponseMessageV1", paramCARResponseMessageV1)
                ObjCmd.Parameters.AddWithValue("CARResponseMessageV2", paramCARResponseMessageV2)
                ObjCmd.Parameters.AddWithValue("CARResponseMessageV3", paramCARResponseMessageV3)
                ObjCmd.Parameters.AddWithValue("CARResponseMessageV4", paramCARResponseMessageV4)
                ObjCmd.Parameters.AddWithValue("RequestMessageJson", paramRequestMessageJson)
                ObjCmd.CommandType = CommandType.StoredProcedure
                ObjCmd.CommandTimeout = COMMAND_TIME_OUT
                ' The affected-row count is ignored. The method returns True whenever the
                ' procedure runs without error, even if no row matched the ID.
                ObjCmd.ExecuteNonQuery()

                DoSaveToDatabase_Update_Lazada_Sales_Sync_Status = True

            Catch ex As Exception
                DoSaveToDatabase_Update_Lazada_Sales_Sync_Status = False

            Finally
                ObjConn.Close()
            End Try
        End Using

        Return DoSaveToDatabase_Update_Lazada_Sales_Sync_Status
    End Function

    ''' <summary>
    ''' Inserts one response row for a sales document, identified by the sales ID and ItemNo, with
    ''' the same null-to-empty handling for the message fields. Exceptions are swallowed and surface
    ''' only as False.
    ''' </summary>
    Public Function DoSaveToDatabase_Add_Lazada_Sales_WebService_Response(paramAcCARLazadaSalesMID As String, paramItemNo As Integer, paramCARResponseMsgTyp As String, paramCARResponseMsgNo As String, paramCARResponseMsgId As String, paramCARResponseMessage As String, paramCARResponseMessageV1 As String, paramCARResponseMessageV2 As String, paramCARResponseMessageV3 As String, paramCARResponseMessageV4 As String) As Boolean
        DoSaveToDatabase_Add_Lazada_Sales_WebService_Response = False

        If paramCARResponseMsgTyp Is Nothing Then paramCARResponseMsgTyp = String.Empty
        If paramCARResponseMsgNo Is Nothing Then paramCARResponseMsgNo = String.Empty
        If paramCARResponseMsgId Is Nothing Then paramCARResponseMsgId = String.Empty
        If paramCARResponseMessage Is Nothing Then paramCARResponseMessage = String.Empty
        If paramCARResponseMessageV1 Is Nothing Then paramCARResponseMessageV1 = String.Empty
        If paramCARResponseMessageV2 Is Nothing Then paramCARResponseMessageV2 = String.Empty
        If paramCARResponseMessageV3 Is Nothing Then paramCARResponseMessageV3 = String.Empty
        If paramCARResponseMessageV4 Is Nothing Then paramCARResponseMessageV4 = String.Empty

        Using ObjConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(FDBConnectionString)
            Try
                ObjConn.Open()

                Dim ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfAcCARLazadaSalesResponseInsert", ObjConn)
                ObjCmd.Parameters.AddWithValue("AcCARLazadaSalesMID", paramAcCARLazadaSalesMID)
                ' ItemNo is passed through as given. This method neither generates nor checks it,
                ' so distinct values for several responses on one document must come from the
                ' caller.
                ObjCmd.Parameters.AddWithValue("ItemNo", paramItemNo)
                ObjCmd.Parameters.AddWithValue("CARResponseMsgTyp", paramCARResponseMsgTyp)
                ObjCmd.Parameters.AddWithValue("CARResponseMsgNo", paramCARResponseMsgNo)
                ObjCmd.Parameters.AddWithValue("CARResponseMsgId", paramCARResponseMsgId)
                ObjCmd.Parameters.AddWithValue("CARResponseMessage", paramCARResponseMessage)
                ObjCmd.Parameters.AddWithValue("CARResponseMessageV1", paramCARResponseMessageV1)
                ObjCmd.Parameters.AddWithValue("CARResponseMessageV2", paramCARResponseMessageV2)
                ObjCmd.Parameters.AddWithValue("CARResponseMessageV3", paramCARResponseMessageV3)
                ObjCmd.Parameters.AddWithValue("CARResponseMessageV4", paramCARResponseMessageV4)
                ObjCmd.CommandType = CommandType.StoredProcedure
                ObjCmd.CommandTimeout = COMMAND_TIME_OUT
                ObjCmd.ExecuteNonQuery()

                DoSaveToDatabase_Add_Lazada_Sales_WebService_Response = True

            Catch ex As Exception
                DoSaveToDatabase_Add_Lazada_Sales_WebService_Response = False

            Finally
                ObjConn.Close()
            End Try
        End Using

        Return DoSaveToDatabase_Add_Lazada_Sales_WebService_Response
    End Function


    ''' <summary>
    ''' Returns all voucher plans that the procedure reports as ready to upload, with the same
    ''' empty-table, error-text and Boolean behaviour as the other header readers.
    ''' </summary>
    Public Function DoGetINCardVoucherPlanMReadyUploadHeader(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        DoGetINCardVoucherPlanMReadyUploadHeader = False

        Using ObjConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(FDBConnectionString)
            Try
                ObjConn.Open()

                Using ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfGetAcINCardVoucherPlanMReadyUpload", ObjConn)
                    ObjCmd.CommandType = CommandType.StoredProcedure
                    ObjCmd.CommandTimeout = COMMAND_TIME_OUT

                    Using ObjDA As SqlDataAdapter = New SqlDataAdapter(ObjCmd)
                        Using ObjDT As DataTable = New DataTable

                            ObjDA.Fill(ObjDT)

                            paramResult = ObjDT

                        End Using
                    End Using
                End Using

                DoGetINCardVoucherPlanMReadyUploadHeader = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                DoGetINCardVoucherPlanMReadyUploadHeader = False

            Finally
                ObjConn.Close()
            End Try
        End Using

        Return DoGetINCardVoucherPlanMReadyUploadHeader
    End Function

    ''' <summary>
    ''' Returns the location rows tied to one voucher plan through the award procedure. An unknown
    ''' plan ID gives an empty table and True, not False.
    ''' </summary>
    Public Function DoGetINCardVoucherPlanM_LocationAwardAs(ByVal paramAcINCardVoucherPlanMID As String, ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        DoGetINCardVoucherPlanM_LocationAwardAs = False

        Using ObjConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(FDBConnectionString)
            Try
                ObjConn.Open()

                Using ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfGetAcINCardVoucherPlanM_LocationAwardAs", ObjConn)
                    ObjCmd.CommandType = CommandType.StoredProcedure
                    ' Here the parameter is added after CommandType. The order differs from the
                    ' sales readers but has no effect on the call.
                    ObjCmd.Parameters.AddWithValue("AcINCardVoucherPlanMID", paramAcINCardVoucherPlanMID)
                    ObjCmd.CommandTimeout = COMMAND_TIME_OUT

                    Using ObjDA As SqlDataAdapter = New SqlDataAdapter(ObjCmd)
                        Using ObjDT As DataTable = New DataTable

                            ObjDA.Fill(ObjDT)
                            paramResult = ObjDT
                        End Using
                    End Using
                End Using

                DoGetINCardVoucherPlanM_LocationAwardAs = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                DoGetINCardVoucherPlanM_LocationAwardAs = False

            Finally
                ObjConn.Close()
            End Try
        End Using

        Return DoGetINCardVoucherPlanM_LocationAwardAs
    End Function

    ''' <summary>
    ''' Same shape as the award-location reader but calls the redeem procedure. Both take the same
    ''' plan ID, so a caller can fetch the two lists for one plan independently.
    ''' </summary>
    Public Function DoGetINCardVoucherPlanM_LocationRedeemAs(ByVal paramAcINCardVoucherPlanMID As String, ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        DoGetINCardVoucherPlanM_LocationRedeemAs = False

        Using ObjConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(FDBConnectionString)
            Try
                ObjConn.Open()

                Using ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfGetAcINCardVoucherPlanM_LocationRedeemAs", ObjConn)
                    ObjCmd.CommandType = CommandType.StoredProcedure
                    ObjCmd.Parameters.AddWithValue("AcINCardVoucherPlanMID", paramAcINCardVoucherPlanMID)
                    ObjCmd.CommandTimeout = COMMAND_TIME_OUT

                    Using ObjDA As SqlDataAdapter = New SqlDataAdapter(ObjCmd)
                        Using ObjDT As DataTable = New DataTable

                            ObjDA.Fill(ObjDT)
                            paramResult = ObjDT
                        End Using
                    End Using
                End Using

                DoGetINCardVoucherPlanM_LocationRedeemAs = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                DoGetINCardVoucherPlanM_LocationRedeemAs = False

            Finally
                ObjConn.Close()
            End Try
        End Using

        Return DoGetINCardVoucherPlanM_LocationRedeemAs
    End Function

    ''' <summary>
    ''' Returns at most one merchant store row, chosen by an inline query rather than a procedure.
    ''' If no store is active, the table is empty and the result is still True.
    ''' </summary>
    Public Function DoGetAcINCardMerchantStore(ByRef paramResult As DataTable, ByRef paramErrorLog As String) As Boolean
        DoGetAcINCardMerchantStore = False

        Using FDBConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(FDBConnectionString)
            Try
                FDBConnection.Open()

                ' TOP 1 with ORDER BY picks the active store that sorts first by ID. For example,
                ' active stores 3 and 5 yield only store 3, and rows whose IsActive is anything
                ' other than 'Y' are never considered.
                Using ObjCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT TOP 1 * FROM AcINCardMerchantStore WHERE IsActive = 'Y' ORDER BY AcINCardMerchantStoreID", FDBConnection)
                    ObjCmd.CommandType = CommandType.Text
                    ObjCmd.CommandTimeout = COMMAND_TIME_OUT

                    Using ObjDA As SqlDataAdapter = New SqlDataAdapter(ObjCmd)
                        Using ObjDT As DataTable = New DataTable

                            ObjDA.Fill(ObjDT)
                            paramResult = ObjDT
                        End Using
                    End Using
                End Using

                DoGetAcINCardMerchantStore = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                DoGetAcINCardMerchantStore = False

            Finally
                FDBConnection.Close()
            End Try
        End Using

        Return DoGetAcINCardMerchantStore
    End Function

    ''' <summary>
    ''' Runs the plan-detail add-or-update procedure for one plan, batch and user, and reports any
    ''' exception text through paramErrorLog.
    ''' </summary>
    Public Function DoINCardVoucherBatchUpdate(paramAcINCardVoucherPlanMID As String, paramAcINCardVoucherBatchID As String, paramAcUserID As String, ByRef paramErrorLog As String) As Boolean
        DoINCardVoucherBatchUpdate = False

        Using FDBConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(FDBConnectionString)
            Try
                FDBConnection.Open()

                ' The procedure is called through a text EXEC, so the placeholder order in the
                ' string decides which procedure parameter receives each value. The three values
                ' added below are bound to those placeholders by name.
                Using FDBCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("EXEC pfAcINCardVoucherPlanDAddNewUpdateExists @AcINCardVoucherPlanMID, @AcINCardVoucherBatchID, @AcUserID", FDBConnection)
                    FDBCmd.CommandType = CommandType.Text
                    FDBCmd.Parameters.AddWithValue("AcINCardVoucherPlanMID", paramAcINCardVoucherPlanMID)
                    FDBCmd.Parameters.AddWithValue("AcINCardVoucherBatchID", paramAcINCardVoucherBatchID)
                    FDBCmd.Parameters.AddWithValue("AcUserID", paramAcUserID)
                    FDBCmd.CommandTimeout = COMMAND_TIME_OUT
                    ' Like the other writers, it treats any run without an exception as success
                    ' and ignores how many rows changed.
                    FDBCmd.ExecuteNonQuery()
                End Using

                DoINCardVoucherBatchUpdate = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                DoINCardVoucherBatchUpdate = False

            Finally
                FDBConnection.Close()
            End Try
        End Using

        Return DoINCardVoucherBatchUpdate
    End Function

    ''' <summary>
    ''' Records the result of an update attempt on one voucher plan: the success flag, who performed
    ''' it, and the raw request and response messages. Any failure comes back as False with the
    ''' exception message in paramErrorLog.
    ''' </summary>
    Public Function DoINCardVoucher_UpdateResponse(ByVal paramAcINCardVoucherPlanMID As String, paramUpdateIsSuccess As Boolean, ByVal paramINCardUpdateBy As String, ByVal paramINCardUpdateRequestMessage As String, ByVal paramINCardUpdateResponseMessage As String, ByRef paramErrorLog As String) As Boolean
        DoINCardVoucher_UpdateResponse = False

        Using FDBConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(FDBConnectionString)
            Try
                FDBConnection.Open()

                Using FDBCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfSetAcINCardVoucherPlanM_UpdateResponse", FDBConnection)
                    FDBCmd.CommandType = CommandType.StoredProcedure
                    FDBCmd.Parameters.AddWithValue("AcINCardVoucherPlanMID", paramAcINCardVoucherPlanMID)

                    ' The Boolean is stored as a 'Y' or 'N' text flag, the same convention the
                    ' merchant-store query uses for IsActive.
                    If paramUpdateIsSuccess = True Then
                        FDBCmd.Parameters.AddWithValue("UpdateIsSuccess", "Y")
                    Else
                        FDBCmd.Parameters.AddWithValue("UpdateIsSuccess", "N")
                    End If

                    FDBCmd.Parameters.AddWithValue("INCardUpdateBy", paramINCardUpdateBy)
                    ' The request and response messages pass through without the null-to-empty
                    ' handling used by the sales writers, so the caller decides what to send when
                    ' a message is absent.
                    FDBCmd.Parameters.AddWithValue("INCardUpdateRequestMessage", paramINCardUpdateRequestMessage)
                    FDBCmd.Parameters.AddWithValue("INCardUpdateResponseMessage", paramINCardUpdateResponseMessage)

                    FDBCmd.CommandTimeout = COMMAND_TIME_OUT
                    FDBCmd.ExecuteNonQuery()
                End Using

                DoINCardVoucher_UpdateResponse = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                DoINCardVoucher_UpdateResponse = False

            Finally
                FDBConnection.Close()
            End Try
        End Using

        Return DoINCardVoucher_UpdateResponse
    End Function

    ''' <summary>
    ''' Executes the whole SQL text the caller supplies, as-is and with no parameters, so every
    ''' value must already be written into paramQuery. The text may hold several statements, which
    ''' SQL Server runs as one batch. True means the batch ran without raising an error, regardless
    ''' of how many rows it touched.
    ''' </summary>
    Public Function DoINCardVoucher_UpdateCouponBatchInfo(paramQuery As String, ByRef paramErrorLog As String) As Boolean
        DoINCardVoucher_UpdateCouponBatchInfo = False

        Using FDBConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(FDBConnectionString)
            Try
                FDBConnection.Open()

                ' Since CommandType is Text, paramQuery may also be an EXEC of any procedure. The
                ' same timeout applies to the whole batch.
                Using FDBCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(paramQuery, FDBConnection)
                    FDBCmd.CommandType = CommandType.Text
                    FDBCmd.CommandTimeout = COMMAND_TIME_OUT
                    FDBCmd.ExecuteNonQuery()
                End Using

                DoINCardVoucher_UpdateCouponBatchInfo = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                DoINCardVoucher_UpdateCouponBatchInfo = False

            Finally
                FDBConnection.Close()
            End Try
        End Using

        Return DoINCardVoucher_UpdateCouponBatchInfo
    End Function

End Class
