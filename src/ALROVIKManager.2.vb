' Moves point-of-sale sales documents and point-redemption documents from SQL Server to a remote
' JSON API, and writes each outcome back. Header procedures list the documents ready to upload.
' Detail procedures load one document's rows by document number. Sync-status procedures store the
' times, status, log, response and request JSON for a document, and a separate text update stamps
' a store's sales-recon sync date. The Async methods post serialized request objects: the
' access-token call sends no auth header, and the others send the caller's token in an
' X-Auth-Token header. Only the connection string is kept between calls, and each method opens and
' disposes its own connection or HttpClient.
Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json

Public Class ALROVIKManager

    ''' <summary>
    ''' Set once by the constructor and read by every database method. Each method builds a new
    ''' SqlConnection from it, so a malformed string fails at that point, outside the methods' Try
    ''' blocks.
    ''' </summary>
    Private FDBConnectionString As String
    Private Const BATCH_COMMIT_COUNT As Integer = 5000
    ''' <summary>
    ''' SqlCommand.CommandTimeout is in seconds, so 3600 lets each procedure or update run for up to
    ''' one hour. After that the command is abandoned with a timeout error, which the method's Catch
    ''' turns into a False return.
    ''' </summary>
    Private Const COMMAND_TIME_OUT As Integer = 3600

    ''' <summary>
    ''' Stores the connection string without opening or checking it; nothing touches the database
    ''' until a Do method runs.
    ''' </summary>
    Public Sub New(ByVal paramDBConnectionString As String)
        FDBConnectionString = paramDBConnectionString
    End Sub


    ''' <summary>
    ''' Runs the POS sales ready-upload header procedure with no parameters and hands back its first
    ''' result set. On success it returns True with paramResult set. On failure it returns False
    ''' with the exception message in paramErrorLog and paramResult left as the caller passed it, so
    ''' callers should test the return value before reading the table.
    ''' </summary>
    Public Function DoGetPosSalesReadyUploadHeader(ByRef paramResult As DataTable,
                                                    ByRef paramErrorLog As String) As Boolean

        Dim vResult As Boolean = False

        Using vConn As New SqlConnection(FDBConnectionString)
            Try
                vConn.Open()


                Using vCmd As New SqlClient.SqlCommand("pfGetAcACMMPOSSalesMReadyUpload", vConn)

                    vCmd.CommandType = CommandType.StoredProcedure
                    vCmd.CommandTimeout = COMMAND_TIME_OUT

                    Using vDataAdapter As New SqlClient.SqlDataAdapter(vCmd)

                        Using vDataTable As New DataTable
                            ' Filling a DataTable keeps only the first result set the procedure
                            ' returns. An empty result still succeeds and gives a table with zero
                            ' rows.
                            vDataAdapter.Fill(vDataTable)

                            paramResult = vDataTable

                        End Using

                    End Using

                End Using

                ' Reached only when opening, executing and filling have all completed; any
                ' exception before it skips this line and lands in the Catch.
                vResult = True

            Catch ex As Exception
                ' Only the message is kept, so the caller gets text such as a SQL error or timeout
                ' description, without the exception type or stack.
                paramErrorLog = ex.Message
                vResult = False
            Finally
                ' Runs on both paths. Close on a connection that never opened does nothing, and
                ' the enclosing Using disposes it afterwards.
                vConn.Close()
            End Try
        End Using

        Return vResult

    End Function

    ''' <summary>
    ''' Loads every result set that the per-document detail procedure returns for paramDocumentNo
    ''' into one DataSet. There is no error-log parameter, so a failure shows only as a False
    ''' return, and paramResult keeps its prior value.
    ''' </summary>
    Public Function DoGetPosSalesReadyUploadDetails(ByVal paramDocumentNo As String,
                                                    ByRef paramResult As DataSet) As Boolean

        Dim vResult As Boolean = False

        Using vConn As New SqlConnection(FDBConnectionString)
            Try
                vConn.Open()


                Using vCmd As New SqlClient.SqlCommand("pfGetAcACMMPOSSalesDetailsReadyUploadByDocumentNo", vConn)

                    ' AddWithValue infers the SQL type from the .NET String and sends it as
                    ' nvarchar. If paramDocumentNo is Nothing, the value is null rather than
                    ' DBNull, which SqlClient treats as an omitted parameter.
                    vCmd.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                    vCmd.CommandType = CommandType.StoredProcedure
                    vCmd.CommandTimeout = COMMAND_TIME_OUT

                    Using vDataAdapter As New SqlClient.SqlDataAdapter(vCmd)

                        Using vDataSet As New DataSet
                            ' With a DataSet, each result set becomes its own table in order,
                            ' named Table, Table1 and so on. For example, a procedure returning a
                            ' header set and then a line set gives Tables(0) and Tables(1).
                            vDataAdapter.Fill(vDataSet)

                            paramResult = vDataSet

                        End Using

                    End Using

                End Using

                vResult = True

            Catch ex As Exception
                vResult = False
            Finally
                vConn.Close()
            End Try
        End Using

        Return vResult

    End Function

    ''' <summary>
    ''' Writes one POS sales document's sync outcome through a stored procedure: the sync date,
    ''' start and end times, status, log text, trigger method, user, API response status and message
    ''' id, and the request JSON that was sent. Returns True once the procedure has run without
    ''' raising an error.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_POS_Sales_Sync_Status(ByVal paramDocumentNo As String,
                                                                          ByVal paramLastSyncDate As Date,
                                                                          ByVal paramSyncStartTime As DateTime,
                                                                          ByVal paramSyncEndTime As DateTime,
                                                                          ByVal paramSyncStatus As String,
                                                                          ByVal paramSyncLog As String,
                                                                          ByVal paramSyncTriggerMethod As String,
                                                                          ByVal paramSyncBy As String,
                                                                          ByVal paramResponseStatus As String,
                                                                          ByVal paramResponseMessageID As String,
                                                                          ByVal paramRequestMessageJson As String,
                                                                          ByRef paramErrorLog As String) As Boolean

        Dim vResult As Boolean = False

        Using vConn As New SqlConnection(FDBConnectionString)
            Try
                vConn.Open()

                Dim vCmd As New SqlClient.SqlCommand("pfAcACMMPOSSalesMUpdateSyncStatus", vConn)
                ' Parameter names are given without the @ prefix, which SqlClient accepts for
                ' stored procedure calls. Each name must match a parameter the procedure declares,
                ' and any Nothing argument arrives as not supplied.
                vCmd.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                ' LastSyncDate is a Date and the start and end times are DateTime, which are the
                ' same type in VB. AddWithValue sends all three as datetime values, time parts
                ' included.
                vCmd.Parameters.AddWithValue("LastSyncDate", paramLastSyncDate)
                vCmd.Parameters.AddWithValue("SyncStartTime", paramSyncStartTime)
                vCmd.Parameters.AddWithValue("SyncEndTime", paramSyncEndTime)
                vCmd.Parameters.AddWithValue("SyncStatus", paramSyncStatus)
                vCmd.Parameters.AddWithValue("SyncLog", paramSyncLog)
                vCmd.Parameters.AddWithValue("SyncTriggerMethod", paramSyncTriggerMethod)
                vCmd.Parameters.AddWithValue("SyncBy", paramSyncBy)

                vCmd.Parameters.AddWithValue("ResponseStatus", paramResponseStatus)
                vCmd.Parameters.AddWithValue("ResponseMessageID", paramResponseMessageID)

                vCmd.Parameters.AddWithValue("RequestMessageJson", paramRequestMessageJson)

                vCmd.CommandType = CommandType.StoredProcedure
                vCmd.CommandTimeout = COMMAND_TIME_OUT
                ' The affected-row count is discarded, so the True result does not depend on how
                ' many rows the procedure changes.
                vCmd.ExecuteNonQuery()

                vResult = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                vResult = False
            Finally
                vConn.Close()
            End Try
        End Using

        Return vResult

    End Function

    ''' <summary>
    ''' Stamps SalesReconSyncDate on the AcALROVIKStore row whose id equals paramStoreID, using
    ''' inline parameterized SQL rather than a procedure. Errors become a False return with no
    ''' message passed back.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_Sales_Recon_Sync_Date(ByVal paramStoreID As String,
                                                               ByVal paramLastSyncDate As Date) As Boolean

        Dim vResult As Boolean = False

        Using vConn As New SqlConnection(FDBConnectionString)
            Try
                vConn.Open()

                ' The values travel as @StoreID and @LastSyncDate parameters, not concatenated
                ' text, so a store id containing quotes is compared literally. An id that matches
                ' no row updates nothing and still returns True, because ExecuteNonQuery's count
                ' is ignored.
                Dim vCmd As New SqlClient.SqlCommand("UPDATE AcALROVIKStore SET SalesReconSyncDate = @LastSyncDate WHERE AcALROVIKStoreID = @StoreID", vConn)
                vCmd.Parameters.AddWithValue("@StoreID", paramStoreID)
                vCmd.Parameters.AddWithValue("@LastSyncDate", paramLastSyncDate)

                vCmd.CommandType = CommandType.Text
                vCmd.CommandTimeout = COMMAND_TIME_OUT
                vCmd.ExecuteNonQuery()

                vResult = True

            Catch ex As Exception
                vResult = False
            Finally
                vConn.Close()
            End Try
        End Using

        Return vResult

    End Function

    ''' <summary>
    ''' Point-redemption counterpart of DoGetPosSalesReadyUploadHeader. It makes the same
    ''' no-parameter procedure call, keeps only the first result set and uses the same True/False
    ''' plus error-message contract.
    ''' </summary>
    Public Function DoGetPointRedemptionReadyUploadHeader(ByRef paramResult As DataTable,
                                                    ByRef paramErrorLog As String) As Boolean

        Dim vResult As Boolean = False

        Using vConn As New SqlConnection(FDBConnectionString)
            Try
                vConn.Open()


                Using vCmd As New SqlClient.SqlCommand("pfGetAcALROVIKPointRedemptionMReadyUpload", vConn)

                    vCmd.CommandType = CommandType.StoredProcedure
                    vCmd.CommandTimeout = COMMAND_TIME_OUT

                    Using vDataAdapter As New SqlClient.SqlDataAdapter(vCmd)

                        Using vDataTable As New DataTable
                            vDataAdapter.Fill(vDataTable)

                            paramResult = vDataTable

                        End Using

                    End Using

                End Using

                vResult = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                vResult = False
            Finally
                vConn.Close()
            End Try
        End Using

        Return vResult

    End Function

    ''' <summary>
    ''' Point-redemption counterpart of the POS detail loader. It returns every result set for
    ''' paramDocumentNo in one DataSet, and with no error-log parameter it reports failure only by
    ''' returning False.
    ''' </summary>
    Public Function DoGetPointRedemptionReadyUploadDetails(ByVal paramDocumentNo As String,
                                                    ByRef paramResult As DataSet) As Boolean

        Dim vResult As Boolean = False

        Using vConn As New SqlConnection(FDBConnectionString)
            Try
                vConn.Open()


                Using vCmd As New SqlClient.SqlCommand("pfGetAcALROVIKPointRedemptionDetailsReadyUploadByDocumentNo", vConn)

                    vCmd.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                    vCmd.CommandType = CommandType.StoredProcedure
                    vCmd.CommandTimeout = COMMAND_TIME_OUT

                    Using vDataAdapter As New SqlClient.SqlDataAdapter(vCmd)

                        Using vDataSet As New DataSet
                            ' Tables appear in the order the procedure returns them, so the
                            ' caller's table indexes must follow that procedure's SELECT order.
                            vDataAdapter.Fill(vDataSet)

                            paramResult = vDataSet

                        End Using

                    End Using

                End Using

                vResult = True

            Catch ex As Exception
                vResult = False
            Finally
                vConn.Close()
            End Try
        End Using

        Return vResult

    End Function

    ''' <summary>
    ''' Records one point-redemption document's sync outcome with the same eleven values as the POS
    ''' sales status update, sent to the point-redemption status procedure. True means the procedure
    ''' ran without raising an error.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_Point_Redemption_Sync_Status(ByVal paramDocumentNo As String,
                                                                          ByVal paramLastSyncDate As Date,
                                                                          ByVal paramSyncStartTime As DateTime,
                                                                          ByVal paramSyncEndTime As DateTime,
                                                                          ByVal paramSyncStatus As String,
                                                                          ByVal paramSyncLog As String,
                                                                          ByVal paramSyncTriggerMethod As String,
                                                                          ByVal paramSyncBy As String,
                                                                          ByVal paramResponseStatus As String,
                                                                          ByVal paramResponseMessageID As String,
                                                                          ByVal paramRequestMessageJson As String,
                                                                          ByRef paramErrorLog As String) As Boolean

        Dim vResult As Boolean = False

        Using vConn As New SqlConnection(FDBConnectionString)
            Try
                vConn.Open()

                Dim vCmd As New SqlClient.SqlCommand("pfAcALROVIKPointRedemptionMUpdateSyncStatus", vConn)
                vCmd.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                vCmd.Parameters.AddWithValue("LastSyncDate", paramLastSyncDate)
                vCmd.Parameters.AddWithValue("SyncStartTime", paramSyncStartTime)
                vCmd.Parameters.AddWithValue("SyncEndTime", paramSyncEndTime)
                vCmd.Parameters.AddWithValue("SyncStatus", paramSyncStatus)
                vCmd.Parameters.AddWithValue("SyncLog", paramSyncLog)
                vCmd.Parameters.AddWithValue("SyncTriggerMethod", paramSyncTriggerMethod)
                vCmd.Parameters.AddWithValue("SyncBy", paramSyncBy)

                vCmd.Parameters.AddWithValue("ResponseStatus", paramResponseStatus)
                vCmd.Parameters.AddWithValue("ResponseMessageID", paramResponseMessageID)

                vCmd.Parameters.AddWithValue("RequestMessageJson", paramRequestMessageJson)

                vCmd.CommandType = CommandType.StoredProcedure
                vCmd.CommandTimeout = COMMAND_TIME_OUT
                ' As in the POS variant, only an exception makes this method return False; the
                ' number of rows changed is not examined.
                vCmd.ExecuteNonQuery()

                vResult = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                vResult = False
            Finally
                vConn.Close()
            End Try
        End Using

        Return vResult

    End Function

    ''' <summary>
    ''' Returns (success, payload). The payload is a ALROVIK_API_Response whenever the server
    ''' answered, whatever the status, and the exception message as a String when sending, reading
    ''' or parsing failed. Callers must check the type of the second item before using it.
    ''' </summary>
    Public Async Function CallApiGetAccessTokenAsync(ByVal paramRequestDto As ALROVIK_GetAccessToken, ByVal paramEndPoint As String) As Task(Of (Boolean, Object))

        ' Used only when reading the response. NullValueHandling.Ignore keeps JSON nulls from
        ' overwriting property defaults, and MissingMemberHandling.Ignore lets the server send
        ' fields that ALROVIK_API_Response lacks without failing the parse.
        Dim vJsonSetting As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
        ' Serialized with default settings, so null request properties are written as JSON null,
        ' unlike in the other calls. This runs before the Try, so a serialization failure faults
        ' the returned Task instead of producing (False, message).
        Dim vJsonString As String = JsonConvert.SerializeObject(paramRequestDto)
        Dim vContent As New StringContent(vJsonString, Encoding.UTF8, "application/json")

        Using vClient As New HttpClient

            Try

                ' A new HttpClient is used for each call. A network failure, an invalid endpoint
                ' URI or a timeout throws here and is caught below.
                Dim vResponse As HttpResponseMessage = Await vClient.PostAsync(paramEndPoint, vContent)
                ' The body is read as text for every status code, so error responses are parsed as
                ' well.
                Dim vResponseContent As String = Await vResponse.Content.ReadAsStringAsync()

                ' IsSuccessStatusCode covers statuses 200 through 299. Anything else, such as 401
                ' or 500, takes the Else branch and is still parsed as ALROVIK_API_Response.
                If vResponse.IsSuccessStatusCode Then
                    Dim vCallApiResponse As ALROVIK_API_Response = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(vResponseContent, vJsonSetting)
                    Return (True, vCallApiResponse)
                Else
                    ' If an error body is not JSON, for example an HTML page from a proxy,
                    ' deserialization throws, and the Catch returns the parser's message instead
                    ' of a response object.
                    Dim vErrorResponse As ALROVIK_API_Response = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(vResponseContent, vJsonSetting)
                    Return (False, vErrorResponse)
                End If

            Catch ex As Exception
                ' A String payload marks a transport or parse failure, while an HTTP error carries
                ' an ALROVIK_API_Response; both have False as the first item.
                Return (False, ex.Message)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Posts a sales order with the access token and returns the same (success, payload) shape as
    ''' the token call.
    ''' </summary>
    Public Async Function CallApiSalesOrderAsync(ByVal paramRequestDto As ALROVIK_POS_C1_SalesOrder,
                                                            ByVal paramEndPoint As String,
                                                            ByVal paramAccessToken As String) As Task(Of (Boolean, Object))

        Dim vJsonSetting As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
        ' Here the request is serialized with vJsonSetting, so properties holding Nothing are left
        ' out of the JSON entirely rather than sent as null.
        Dim vJsonString As String = JsonConvert.SerializeObject(paramRequestDto, vJsonSetting)
        Dim vContent As New StringContent(vJsonString, Encoding.UTF8, "application/json")

        Using vClient As New HttpClient

            Try

                ' The token goes in a custom X-Auth-Token header, not Authorization. Add checks
                ' the value, so a token containing a bare line break throws, and the call returns
                ' (False, message).
                vClient.DefaultRequestHeaders.Add("X-Auth-Token", paramAccessToken)

                Dim vResponse As HttpResponseMessage = Await vClient.PostAsync(paramEndPoint, vContent)
                Dim vResponseContent As String = Await vResponse.Content.ReadAsStringAsync()

                ' The Boolean reflects only the HTTP status; anything the body itself says about
                ' the outcome is left for the caller to inspect in the response object.
                If vResponse.IsSuccessStatusCode Then
                    Dim vCallApiResponse As ALROVIK_API_Response = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(vResponseContent, vJsonSetting)
                    Return (True, vCallApiResponse)
                Else
                    Dim vErrorResponse As ALROVIK_API_Response = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(vResponseContent, vJsonSetting)
                    Return (False, vErrorResponse)
                End If

            Catch ex As Exception
                Return (False, ex.Message)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Posts an ALROVIK_POS_C2_CreateDirectSales request. Apart from the DTO type it matches
    ''' CallApiSalesOrderAsync step for step, so a change to headers or response handling has to be
    ''' repeated in each Call method.
    ''' </summary>
    Public Async Function CallApiCreateDirectSalesAsync(ByVal paramRequestDto As ALROVIK_POS_C2_CreateDirectSales,
                                                            ByVal paramEndPoint As String,
                                                            ByVal paramAccessToken As String) As Task(Of (Boolean, Object))

        Dim vJsonSetting As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
        Dim vJsonString As String = JsonConvert.SerializeObject(paramRequestDto, vJsonSetting)
        Dim vContent As New StringContent(vJsonString, Encoding.UTF8, "application/json")

        Using vClient As New HttpClient

            Try

                ' The header is added to the client's defaults, but the client is created and
                ' disposed inside this call, so the token never carries over to another request.
                vClient.DefaultRequestHeaders.Add("X-Auth-Token", paramAccessToken)

                Dim vResponse As HttpResponseMessage = Await vClient.PostAsync(paramEndPoint, vContent)
                Dim vResponseContent As String = Await vResponse.Content.ReadAsStringAsync()

                If vResponse.IsSuccessStatusCode Then
                    Dim vCallApiResponse As ALROVIK_API_Response = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(vResponseContent, vJsonSetting)
                    Return (True, vCallApiResponse)
                Else
                    Dim vErrorResponse As ALROVIK_API_Response = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(vResponseContent, vJsonSetting)
                    Return (False, vErrorResponse)
                End If

            Catch ex As Exception
                Return (False, ex.Message)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Posts an ALROVIK_POS_C3_RefundVoidSales request. The flow, the X-Auth-Token header and the
    ''' (success, payload) contract are the same as in the sales order call.
    ''' </summary>
    Public Async Function CallApiRefundVoidSalesAsync(ByVal paramRequestDto As ALROVIK_POS_C3_RefundVoidSales,
                                                            ByVal paramEndPoint As String,
                                                            ByVal paramAccessToken As String) As Task(Of (Boolean, Object))

        Dim vJsonSetting As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
        Dim vJsonString As String = JsonConvert.SerializeObject(paramRequestDto, vJsonSetting)
        Dim vContent As New StringContent(vJsonString, Encoding.UTF8, "application/json")

        Using vClient As New HttpClient

            Try

                vClient.DefaultRequestHeaders.Add("X-Auth-Token", paramAccessToken)

                Dim vResponse As HttpResponseMessage = Await vClient.PostAsync(paramEndPoint, vContent)
                Dim vResponseContent As String = Await vResponse.Content.ReadAsStringAsync()

                If vResponse.IsSuccessStatusCode Then
                    Dim vCallApiResponse As ALROVIK_API_Response = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(vResponseContent, vJsonSetting)
                    Return (True, vCallApiResponse)
                Else
                    Dim vErrorResponse As ALROVIK_API_Response = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(vResponseContent, vJsonSetting)
                    Return (False, vErrorResponse)
                End If

            Catch ex As Exception
                Return (False, ex.Message)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Posts an ALROVIK_RequestSalesRecon request with the access token. A successful call does not
    ''' itself change SalesReconSyncDate; that happens only through
    ''' DoSaveToDatabase_Update_Sales_Recon_Sync_Date.
    ''' </summary>
    Public Async Function CallApiRequestSalesReconAsync(ByVal paramRequestDto As ALROVIK_RequestSalesRecon,
                                                            ByVal paramEndPoint As String,
                                                            ByVal paramAccessToken As String) As Task(Of (Boolean, Object))

        Dim vJsonSetting As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
        Dim vJsonString As String = JsonConvert.SerializeObject(paramRequestDto, vJsonSetting)
        Dim vContent As New StringContent(vJsonString, Encoding.UTF8, "application/json")

        Using vClient As New HttpClient

            Try

                vClient.DefaultRequestHeaders.Add("X-Auth-Token", paramAccessToken)

                Dim vResponse As HttpResponseMessage = Await vClient.PostAsync(paramEndPoint, vContent)
                Dim vResponseContent As String = Await vResponse.Content.ReadAsStringAsync()

                If vResponse.IsSuccessStatusCode Then
                    Dim vCallApiResponse As ALROVIK_API_Response = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(vResponseContent, vJsonSetting)
                    Return (True, vCallApiResponse)
                Else
                    Dim vErrorResponse As ALROVIK_API_Response = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(vResponseContent, vJsonSetting)
                    Return (False, vErrorResponse)
                End If

            Catch ex As Exception
                ' On this path the second item is a String, so a DirectCast of it to
                ' ALROVIK_API_Response would throw InvalidCastException.
                Return (False, ex.Message)
            End Try
        End Using
    End Function

End Class
