' Moves POS sales and point-redemption documents between a SQL Server database and a remote HTTP
' API. On the database side, header methods list the documents ready for upload, detail methods
' load one document's result sets by its number, and status methods record how a sync went. Each
' database method opens its own connection from the string given to the constructor and reports
' failure by returning False rather than throwing. On the API side, the token call posts a request
' and returns the parsed reply, and the POS calls post a request object with a token string in the
' X-Auth-Token header. Every API method returns a tuple of a success flag and an Object, so
' callers must check the flag and the Object's type.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Threading.Tasks
Imports System.Net.Http
Imports System.Data.Common
Imports System.Text


''' <summary>
''' The class keeps no state beyond the connection string. Every method builds and disposes its own
''' connection, command or HttpClient, so calls do not depend on one another.
''' </summary>
Public Class ALROVIKManager


    ''' <summary>
    ''' Set once by the constructor and used to open a new SqlConnection in every database method.
    ''' </summary>
    Private FDBConnectionString As String
    Private Const BATCH_COMMIT_COUNT As Integer = 5000
    ''' <summary>
    ''' SqlCommand.CommandTimeout is in seconds, so 3600 lets each stored procedure or update run
    ''' for up to one hour before the call fails into the Catch block.
    ''' </summary>
    Private Const COMMAND_TIME_OUT As Integer = 3600

    ''' <summary>
    ''' The string is not checked here. A bad value only shows up when a method calls Open inside
    ''' its Try, and that method then returns False.
    ''' </summary>
    Public Sub New(ByVal paramDBConnectionString As String)
        FDBConnectionString = paramDBConnectionString
    End Sub

#Region "ALROVIK POS Sales"

#Region "Get Retail Sales(POS) Ready Upload"
    ''' <summary>
    ''' Retrieves ALROVIK POS Sales ready for upload from the database.
    ''' </summary>
    ''' <param name="paramResult"></param>
    ''' <param name="paramErrorLog"></param>
    ''' <param name="paramSalesItemTypeID"></param>
    ''' <param name="paramPrepareMissingDocuments"></param>
    ''' <returns></returns>
    Public Function DoGetPosSalesReadyUploadHeader(ByRef paramResult As DataTable,
                                                    ByRef paramErrorLog As String,
                                                    Optional ByVal paramSalesItemTypeID As String = Nothing,
                                                    Optional ByVal paramPrepareMissingDocuments As Boolean = True) As Boolean


        ' Returns True only when the procedure ran and the table was filled. On failure,
        ' paramResult keeps whatever the caller passed in and paramErrorLog receives the exception
        ' message.
        Dim mySuccess As Boolean = False

        Using myDBConnect As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                ' Open sits inside the Try so that connection failures, such as an unreachable
                ' server or a bad login, end in the same False result as query errors.
                myDBConnect.Open()

                Using myCommand As New SqlClient.SqlCommand("pfGetAcACMMPOSSalesMReadyUpload", myDBConnect)
                    myCommand.CommandType = CommandType.StoredProcedure
                    myCommand.CommandTimeout = COMMAND_TIME_OUT

                    ' A type ID that is Nothing, empty or only whitespace, such as " ", is sent as
                    ' DBNull. Any other value is passed unchanged, and the parameter is declared
                    ' as NVarChar with length 2.
                    myCommand.Parameters.Add("@AcALROVIKSalesItemTypeID", SqlDbType.NVarChar, 2).Value = If(Not String.IsNullOrWhiteSpace(paramSalesItemTypeID), paramSalesItemTypeID, DBNull.Value)
                    ' The Boolean is sent as a SQL bit, 1 for True and 0 for False, and defaults
                    ' to True when the caller omits it.
                    myCommand.Parameters.Add("@PrepareMissingDocuments", SqlDbType.Bit).Value = paramPrepareMissingDocuments        ' Add new Flag

                    Using myAdapter As New SqlClient.SqlDataAdapter(myCommand)
                        Using myTable As New DataTable()
                            ' Fill loads the first result set returned by the procedure. If no
                            ' document is ready, the table still gets its columns but has zero
                            ' rows, and the method still returns True.
                            myAdapter.Fill(myTable)
                            ' paramResult is assigned only after Fill finishes, so a caller never
                            ' receives a partly loaded table from a failed call.
                            paramResult = myTable
                        End Using
                    End Using
                End Using

                mySuccess = True

            Catch ex As Exception
                ' The error text is written only on failure and is never cleared on success, so
                ' callers should reset it before each call if they reuse the variable.
                paramErrorLog = ex.Message
                mySuccess = False
            Finally
                ' Close runs whether or not an exception occurred. The enclosing Using then
                ' disposes the same connection, and closing an already closed connection does
                ' nothing.
                myDBConnect.Close()
            End Try
        End Using

        Return mySuccess

    End Function

    ''' <summary>
    ''' Retrieves all ALROVIK POS Sales ready for upload from the database.
    ''' </summary>
    ''' <param name="paramResult"></param>
    ''' <returns></returns>
    Public Function DoGetPosSalesReadyUploadDetails(ByVal paramDocumentNo As String,
                                                    ByRef paramResult As DataSet) As Boolean
        ' Unlike the header method, this method has no error-log parameter. A failure only shows
        ' as a False return.
        Dim mySuccess As Boolean = False
        Using myDBConnect As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                myDBConnect.Open()

                Using myCommand As New SqlClient.SqlCommand("pfGetAcACMMPOSSalesDetailsReadyUploadByDocumentNo", myDBConnect)
                    ' The document number picks the single document whose details are read.
                    ' Callers normally take it from a row returned by the header method.
                    myCommand.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                    myCommand.CommandType = CommandType.StoredProcedure
                    myCommand.CommandTimeout = COMMAND_TIME_OUT

                    Using myAdapter As New SqlClient.SqlDataAdapter(myCommand)
                        Using myDataSet As New DataSet()
                            ' Filling a DataSet creates one table for each result set the
                            ' procedure returns, named Table, Table1, Table2 and so on. For
                            ' example, a procedure that returns lines and payments yields two
                            ' tables in that order.
                            myAdapter.Fill(myDataSet)
                            paramResult = myDataSet
                        End Using
                    End Using
                End Using
                mySuccess = True

            Catch ex As Exception
                ' The exception is discarded here, and paramResult stays as the caller passed it.
                mySuccess = False

            Finally
                myDBConnect.Close()
            End Try
        End Using
        Return mySuccess

    End Function
#End Region


#Region "POS Sales Update Sync Status"
    ''' <summary>
    ''' Writes the outcome of one document's upload back to the database: timings, status, trigger
    ''' and sync user, and the API's response and the request JSON. Success means the procedure ran
    ''' without raising an error.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_POS_Sales_Sync_Status(ByVal paramDocumentNo As String,
                                                                  ByVal paramLastSyncDate As Date,
                                                                  ByVal paramSyncStartTime As Date,
                                                                  ByVal paramSyncEndTime As Date,
                                                                  ByVal paramSyncStatus As String,
                                                                  ByVal paramSyncLog As String,
                                                                  ByVal paramSyncTriggerMethod As String,
                                                                  ByVal paramSyncBy As String,
                                                                  ByVal paramResponseStatus As String,
                                                                  ByVal paramResponseMessageID As String,
                                                                  ByVal paramResponseResultJson As String,
                                                                  ByVal paramRequestMessageJson As String,
                                                                  ByRef paramErrorLog As String) As Boolean
        Dim mySuccess As Boolean = False

        Using myDBConnect As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                myDBConnect.Open()

                Dim myCommand As New SqlClient.SqlCommand("pfAcACMMPOSSalesMUpdateSyncStatus", myDBConnect)
                ' AddWithValue infers each SQL type from the .NET value, so the Date arguments go
                ' as DateTime and the strings as NVarChar. A Nothing string is passed as is and is
                ' not turned into DBNull here.
                myCommand.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                myCommand.Parameters.AddWithValue("LastSyncDate", paramLastSyncDate)
                myCommand.Parameters.AddWithValue("SyncStartTime", paramSyncStartTime)
                myCommand.Parameters.AddWithValue("SyncEndTime", paramSyncEndTime)
                myCommand.Parameters.AddWithValue("SyncStatus", paramSyncStatus)
                myCommand.Parameters.AddWithValue("SyncLog", paramSyncLog)
                myCommand.Parameters.AddWithValue("SyncTriggerMethod", paramSyncTriggerMethod)
                myCommand.Parameters.AddWithValue("SyncBy", paramSyncBy)
                myCommand.Parameters.AddWithValue("ResponseStatus", paramResponseStatus)
                myCommand.Parameters.AddWithValue("ResponseMessageID", paramResponseMessageID)
                myCommand.Parameters.AddWithValue("ResponseResultJson", paramResponseResultJson)
                myCommand.Parameters.AddWithValue("RequestMessageJson", paramRequestMessageJson)

                myCommand.CommandType = CommandType.StoredProcedure
                myCommand.CommandTimeout = COMMAND_TIME_OUT

                ' The affected-row count is ignored. A document number that matches nothing still
                ' returns True as long as the procedure does not raise an error.
                myCommand.ExecuteNonQuery()

                ' Set success flag
                mySuccess = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                mySuccess = False
            Finally
                myDBConnect.Close()
            End Try
        End Using

        Return mySuccess
    End Function

#End Region

#Region "ALROVIK Sync Update Last Sales Recon Sync Date"
    ''' <summary>
    ''' Stores the date up to which sales reconciliation has been synced for one store. There is no
    ''' error-log parameter, so failures show only as False.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_Sales_Recon_Sync_Date(ByVal paramStoreID As String,
                                                                  ByVal paramLastSyncDate As Date) As Boolean
        Dim mySuccess As Boolean = False

        Using myDBConnect As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                myDBConnect.Open()

                ' This is plain parameterized SQL rather than a stored procedure. The store ID and
                ' the date travel as parameters, never spliced into the text.
                Dim myCommand As New SqlClient.SqlCommand("UPDATE AcALROVIKStore SET SalesReconSyncDate = @LastSyncDate WHERE AcALROVIKStoreID = @StoreID", myDBConnect)
                myCommand.Parameters.AddWithValue("@StoreID", paramStoreID)
                myCommand.Parameters.AddWithValue("@LastSyncDate", paramLastSyncDate)
                myCommand.CommandType = CommandType.Text
                myCommand.CommandTimeout = COMMAND_TIME_OUT

                ' If no store row has that ID, zero rows are updated and the method still returns
                ' True.
                myCommand.ExecuteNonQuery()

                ' Set success flag
                mySuccess = True
            Catch ex As Exception
                ' The exception message is discarded. Callers learn only that the update did not
                ' complete.
                mySuccess = False
            Finally
                myDBConnect.Close()
            End Try
        End Using

        Return mySuccess
    End Function
#End Region

#End Region '==== ALROVIK POS Sales



#Region "ALROVIK POS Point Redemption"

#Region "Get Point Redemption Ready Upload"
    ''' <summary>
    ''' Retrieves ALROVIK Point Redemption ready for upload from the database.
    ''' </summary>
    ''' <param name="paramResult"></param>
    ''' <param name="paramErrorLog"></param>
    ''' <returns></returns>
    Public Function DoGetPointRedemptionReadyUploadHeader(ByRef paramResult As DataTable,
                                                    ByRef paramErrorLog As String) As Boolean


        ' Same pattern as the POS sales header method, but with no filter parameters. The
        ' procedure decides on its own which redemption documents are ready.
        Dim mySuccess As Boolean = False

        Using myDBConnect As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                myDBConnect.Open()

                Using myCommand As New SqlClient.SqlCommand("pfGetAcALROVIKPointRedemptionMReadyUpload", myDBConnect)
                    myCommand.CommandType = CommandType.StoredProcedure
                    myCommand.CommandTimeout = COMMAND_TIME_OUT

                    Using myAdapter As New SqlClient.SqlDataAdapter(myCommand)
                        Using myTable As New DataTable()
                            myAdapter.Fill(myTable)
                            ' As with sales, paramResult changes only after Fill completes without
                            ' an exception.
                            paramResult = myTable
                        End Using
                    End Using
                End Using

                mySuccess = True

            Catch ex As Exception
                paramErrorLog = ex.Message
                mySuccess = False
            Finally
                myDBConnect.Close()
            End Try
        End Using

        Return mySuccess

    End Function

    ''' <summary>
    ''' Retrieves all ALROVIK Point Redemption ready for uploa by Document No from the database.
    ''' </summary>
    ''' <param name="paramResult"></param>
    ''' <returns></returns>
    Public Function DoGetPointRedemptionReadyUploadDetails(ByVal paramDocumentNo As String,
                                                    ByRef paramResult As DataSet) As Boolean
        ' Reads one redemption document's result sets into a DataSet, one table per result set. A
        ' failure returns False with no message.
        Dim mySuccess As Boolean = False
        Using myDBConnect As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                myDBConnect.Open()

                Using myCommand As New SqlClient.SqlCommand("pfGetAcALROVIKPointRedemptionDetailsReadyUploadByDocumentNo", myDBConnect)
                    myCommand.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                    myCommand.CommandType = CommandType.StoredProcedure
                    myCommand.CommandTimeout = COMMAND_TIME_OUT

                    Using myAdapter As New SqlClient.SqlDataAdapter(myCommand)
                        Using myDataSet As New DataSet()
                            myAdapter.Fill(myDataSet)
                            paramResult = myDataSet
                        End Using
                    End Using
                End Using
                mySuccess = True

            Catch ex As Exception
                mySuccess = False

            Finally
                myDBConnect.Close()
            End Try
        End Using
        Return mySuccess

    End Function
#End Region


#Region "POS Point Redemption Update Sync Status"
    ''' <summary>
    ''' Mirrors the POS sales status writer but sends no response-result JSON. Only the response
    ''' status, the message ID and the request JSON are stored from the API exchange.
    ''' </summary>
    Public Function DoSaveToDatabase_Update_Point_Redemption_Sync_Status(ByVal paramDocumentNo As String,
                                                                  ByVal paramLastSyncDate As Date,
                                                                  ByVal paramSyncStartTime As Date,
                                                                  ByVal paramSyncEndTime As Date,
                                                                  ByVal paramSyncStatus As String,
                                                                  ByVal paramSyncLog As String,
                                                                  ByVal paramSyncTriggerMethod As String,
                                                                  ByVal paramSyncBy As String,
                                                                  ByVal paramResponseStatus As String,
                                                                  ByVal paramResponseMessageID As String,
                                                                  ByVal paramRequestMessageJson As String,
                                                                  ByRef paramErrorLog As String) As Boolean
        Dim mySuccess As Boolean = False

        Using myDBConnect As New SqlClient.SqlConnection(FDBConnectionString)
            Try
                myDBConnect.Open()

                Dim myCommand As New SqlClient.SqlCommand("pfAcALROVIKPointRedemptionMUpdateSyncStatus", myDBConnect)
                ' Parameter types are inferred by AddWithValue, as in the sales status writer, so
                ' the three Date values are sent as DateTime.
                myCommand.Parameters.AddWithValue("DocumentNo", paramDocumentNo)
                myCommand.Parameters.AddWithValue("LastSyncDate", paramLastSyncDate)
                myCommand.Parameters.AddWithValue("SyncStartTime", paramSyncStartTime)
                myCommand.Parameters.AddWithValue("SyncEndTime", paramSyncEndTime)
                myCommand.Parameters.AddWithValue("SyncStatus", paramSyncStatus)
                myCommand.Parameters.AddWithValue("SyncLog", paramSyncLog)
                myCommand.Parameters.AddWithValue("SyncTriggerMethod", paramSyncTriggerMethod)
                myCommand.Parameters.AddWithValue("SyncBy", paramSyncBy)
                myCommand.Parameters.AddWithValue("ResponseStatus", paramResponseStatus)
                myCommand.Parameters.AddWithValue("ResponseMessageID", paramResponseMessageID)
                myCommand.Parameters.AddWithValue("RequestMessageJson", paramRequestMessageJson)

                myCommand.CommandType = CommandType.StoredProcedure
                myCommand.CommandTimeout = COMMAND_TIME_OUT

                ' As with sales, the row count is not checked. True only means the procedure call
                ' did not throw.
                myCommand.ExecuteNonQuery()

                ' Set success flag
                mySuccess = True
            Catch ex As Exception
                paramErrorLog = ex.Message
                mySuccess = False
            Finally
                myDBConnect.Close()
            End Try
        End Using

        Return mySuccess
    End Function

#End Region
#End Region '==== ALROVIK POS Point Redemption


#Region "ALROVIK Access Token Api Call"
    ''' <summary>
    ''' Posts the token request as JSON and returns the HTTP success status as the flag. The
    ''' access-token string that the POS calls need is read by the caller from the returned object.
    ''' </summary>
    Public Async Function CallApiGetAccessTokenAsync(ByVal paramRequestDto As ALROVIK_GetAccessToken, ByVal paramEndPoint As String) As Task(Of (Boolean, Object))

        Dim jsonSerializerSetting As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
        ' The request is serialized with default settings, so null properties are written as JSON
        ' null. The settings object is used only when reading the reply.
        Dim mySerializedJsonString As String = JsonConvert.SerializeObject(paramRequestDto)
        Dim myContentToSend As New StringContent(mySerializedJsonString, Encoding.UTF8, "application/json")
        ' A new HttpClient is created for each call and disposed when the method returns, so no
        ' headers or state carry over between calls.
        Using myHttpClient As New Net.Http.HttpClient
            Try
                ' ConfigureAwait(False) lets the rest of the method continue on a thread-pool
                ' thread rather than the caller's synchronization context.
                Dim myHttpResponse As Net.Http.HttpResponseMessage = Await myHttpClient.PostAsync(paramEndPoint, myContentToSend).ConfigureAwait(False)
                Dim myResponseString As String = Await myHttpResponse.Content.ReadAsStringAsync().ConfigureAwait(False)
                ' Both branches parse the body as ALROVIK_API_Response. On any HTTP reply the Object
                ' is that response, or Nothing for an empty body. If the post or the parsing
                ' throws, the Object is the exception message String. Callers must check the type
                ' before casting.
                If myHttpResponse.IsSuccessStatusCode Then
                    Dim myResponseObject = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(myResponseString, jsonSerializerSetting)
                    Return (True, myResponseObject)
                Else
                    Dim myResponseObject = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(myResponseString, jsonSerializerSetting)
                    Return (False, myResponseObject)
                End If
            Catch ex As Exception

                Return (False, ex.Message)
            End Try
        End Using
    End Function
#End Region

#Region "ALROVIK POS Api calls"
    ''' <summary>
    ''' Posts a sales order using the access token. The flag is the response's success field, and
    ''' the Object is always an ALROVIK_API_Response or Nothing.
    ''' </summary>
    Public Async Function CallApiSalesOrderAsync(ByVal paramRequestDto As ALROVIK_POS_C1_SalesOrder, ByVal paramEndPoint As String, ByVal paramAccessToken As String) As Task(Of (Boolean, Object))
        ' The same settings are used in both directions here. Null request properties are left out
        ' of the JSON, and reply fields with no matching member are ignored.
        Dim jsonSerializerSetting As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
        Dim mySerializedJsonString As String = JsonConvert.SerializeObject(paramRequestDto, jsonSerializerSetting)
        Dim myContentToSend As New StringContent(mySerializedJsonString, Encoding.UTF8, "application/json")
        Using myHttpClient As New Net.Http.HttpClient
            ' The token is added to this client's default headers, so it goes with the single POST
            ' this client makes.
            myHttpClient.DefaultRequestHeaders.Add("X-Auth-Token", paramAccessToken) ' Set X-Auth-Token header
            Try
                Dim myHttpResponse As Net.Http.HttpResponseMessage = Await myHttpClient.PostAsync(paramEndPoint, myContentToSend).ConfigureAwait(False)
                Dim myResponseString As String = Await myHttpResponse.Content.ReadAsStringAsync().ConfigureAwait(False)
                ' Try to deserialize, but handle error case gracefully
                Dim myResponseObject As ALROVIK_API_Response = Nothing
                ' The flag starts False and becomes True only when the reply parses and its
                ' success field is True. For example, HTTP 200 with {"success":false} gives
                ' (False, response), and an empty body parses to Nothing and gives (False,
                ' Nothing).
                Dim mySuccessFlag As Boolean = False
                Try
                    ' The HTTP status code is not consulted. A 4xx or 5xx reply whose body parses
                    ' is returned exactly as the server described it.
                    myResponseObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(myResponseString, jsonSerializerSetting)
                    If myResponseObject IsNot Nothing Then
                        mySuccessFlag = myResponseObject.success
                    End If
                Catch ex As Exception
                    ' If deserialization fails, build a fallback error response object
                    myResponseObject = New ALROVIK_API_Response With {
                        .success = False,
                        .statusCode = "500",
                        .entity = "DeserializationError",
                        .messages = New ALROVIK_API_Response_Messages With {
                            .globals = New List(Of ALROVIK_API_Response_Messages_Globals) From {
                                New ALROVIK_API_Response_Messages_Globals With {.message = ex.Message}
                            }
                        }
                    }
                    ' The "500" status code here is set by this method and does not come from the
                    ' server. The real HTTP status is not kept in this object.
                    mySuccessFlag = False
                End Try
                Return (mySuccessFlag, myResponseObject)
            Catch ex As Exception
                ' Return fallback error response object
                Dim myFallbackResponse As New ALROVIK_API_Response With {
                    .success = False,
                    .statusCode = "500",
                    .entity = "Error",
                    .messages = New ALROVIK_API_Response_Messages With {
                        .globals = New List(Of ALROVIK_API_Response_Messages_Globals) From {
                            New ALROVIK_API_Response_Messages_Globals With {.message = ex.Message}
                        }
                    }
                }
                ' Reached when the POST or the body read throws, for example on a DNS failure, a
                ' refused connection or a timeout. The entity is "Error" so callers can tell it
                ' apart from a reply that could not be parsed.
                Return (False, myFallbackResponse)
            End Try
        End Using
    End Function


    ''' <summary>
    ''' Same contract as the sales-order call: the flag comes from the reply's success field, and
    ''' the Object is always an ALROVIK_API_Response or Nothing.
    ''' </summary>
    Public Async Function CallApiCreateDirectSalesAsync(ByVal paramRequestDto As ALROVIK_POS_C2_CreateDirectSales, ByVal paramEndPoint As String, ByVal paramAccessToken As String) As Task(Of (Boolean, Object))
        Dim jsonSerializerSetting As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
        Dim mySerializedJsonString As String = JsonConvert.SerializeObject(paramRequestDto, jsonSerializerSetting)
        Dim myContentToSend As New StringContent(mySerializedJsonString, Encoding.UTF8, "application/json")

        Using myHttpClient As New Net.Http.HttpClient
            myHttpClient.DefaultRequestHeaders.Add("X-Auth-Token", paramAccessToken) ' Set X-Auth-Token header
            Try
                Dim myHttpResponse As Net.Http.HttpResponseMessage = Await myHttpClient.PostAsync(paramEndPoint, myContentToSend).ConfigureAwait(False)
                Dim myResponseString As String = Await myHttpResponse.Content.ReadAsStringAsync().ConfigureAwait(False)
                ' Try to deserialize, but handle error case gracefully
                Dim myResponseObject As ALROVIK_API_Response = Nothing
                Dim mySuccessFlag As Boolean = False
                Try
                    ' The flag follows the parsed success field, not IsSuccessStatusCode, so an
                    ' HTTP 200 reply that reports success false is still treated as a failure.
                    myResponseObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(myResponseString, jsonSerializerSetting)
                    If myResponseObject IsNot Nothing Then
                        mySuccessFlag = myResponseObject.success
                    End If
                Catch ex As Exception
                    ' An unparseable body, such as an HTML error page from a proxy, becomes a
                    ' response object whose single global message is the parser's exception text.
                    myResponseObject = New ALROVIK_API_Response With {
                        .success = False,
                        .statusCode = "500",
                        .entity = "DeserializationError",
                        .messages = New ALROVIK_API_Response_Messages With {
                            .globals = New List(Of ALROVIK_API_Response_Messages_Globals) From {
                                New ALROVIK_API_Response_Messages_Globals With {.message = ex.Message}
                            }
                        }
                    }
                    mySuccessFlag = False
                End Try
                ' Returns either the parsed reply or the synthetic DeserializationError object.
                ' Both have the same type, so callers can read messages without a type check.
                Return (mySuccessFlag, myResponseObject)
            Catch ex As Exception
                ' Return fallback error response object
                Dim myFallbackResponse As New ALROVIK_API_Response With {
                    .success = False,
                    .statusCode = "500",
                    .entity = "Error",
                    .messages = New ALROVIK_API_Response_Messages With {
                        .globals = New List(Of ALROVIK_API_Response_Messages_Globals) From {
                            New ALROVIK_API_Response_Messages_Globals With {.message = ex.Message}
                        }
                    }
                }
                ' A transport-level failure yields entity "Error" with the exception text as its
                ' only global message, and the flag is always False.
                Return (False, myFallbackResponse)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Same request and response handling as the other POS posting calls. Only the request type and
    ''' endpoint differ.
    ''' </summary>
    Public Async Function CallApiRefundVoidSalesAsync(ByVal paramRequestDto As ALROVIK_POS_C3_RefundVoidSales, ByVal paramEndPoint As String, ByVal paramAccessToken As String) As Task(Of (Boolean, Object))
        Dim jsonSerializerSetting As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
        Dim mySerializedJsonString As String = JsonConvert.SerializeObject(paramRequestDto, jsonSerializerSetting)
        Dim myContentToSend As New StringContent(mySerializedJsonString, Encoding.UTF8, "application/json")

        Using myHttpClient As New Net.Http.HttpClient
            myHttpClient.DefaultRequestHeaders.Add("X-Auth-Token", paramAccessToken) ' Set X-Auth-Token header
            Try
                Dim myHttpResponse As Net.Http.HttpResponseMessage = Await myHttpClient.PostAsync(paramEndPoint, myContentToSend).ConfigureAwait(False)
                Dim myResponseString As String = Await myHttpResponse.Content.ReadAsStringAsync().ConfigureAwait(False)

                ' Try to deserialize, but handle error case gracefully
                Dim myResponseObject As ALROVIK_API_Response = Nothing
                Dim mySuccessFlag As Boolean = False
                Try
                    ' When the reply parses, its success field decides the flag. An empty body
                    ' gives Nothing and the flag stays False.
                    myResponseObject = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(myResponseString, jsonSerializerSetting)
                    If myResponseObject IsNot Nothing Then
                        mySuccessFlag = myResponseObject.success
                    End If
                Catch ex As Exception
                    ' If deserialization fails, build a fallback error response object
                    myResponseObject = New ALROVIK_API_Response With {
                        .success = False,
                        .statusCode = "500",
                        .entity = "DeserializationError",
                        .messages = New ALROVIK_API_Response_Messages With {
                            .globals = New List(Of ALROVIK_API_Response_Messages_Globals) From {
                                New ALROVIK_API_Response_Messages_Globals With {.message = ex.Message}
                            }
                        }
                    }
                    mySuccessFlag = False
                End Try
                ' The Object returned here is either the parsed reply or the DeserializationError
                ' object built in the inner Catch.
                Return (mySuccessFlag, myResponseObject)
            Catch ex As Exception
                ' Return fallback error response object
                Dim myFallbackResponse As New ALROVIK_API_Response With {
                    .success = False,
                    .statusCode = "500",
                    .entity = "Error",
                    .messages = New ALROVIK_API_Response_Messages With {
                        .globals = New List(Of ALROVIK_API_Response_Messages_Globals) From {
                            New ALROVIK_API_Response_Messages_Globals With {.message = ex.Message}
                        }
                    }
                }
                ' Any exception from sending or reading ends here with a False flag and a response
                ' object that holds the exception message.
                Return (False, myFallbackResponse)
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Follows the token call's contract rather than the other POS calls. The flag reflects the
    ''' HTTP status, and the Object may be a parsed reply, Nothing for an empty body, or a String.
    ''' </summary>
    Public Async Function CallApiRequestSalesReconAsync(ByVal paramRequestDto As ALROVIK_RequestSalesRecon, ByVal paramEndPoint As String, ByVal paramAccessToken As String) As Task(Of (Boolean, Object))
        Dim jsonSerializerSetting As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .MissingMemberHandling = MissingMemberHandling.Ignore}
        Dim mySerializedJsonString As String = JsonConvert.SerializeObject(paramRequestDto, jsonSerializerSetting)
        Dim myContentToSend As New StringContent(mySerializedJsonString, Encoding.UTF8, "application/json")

        Using myHttpClient As New Net.Http.HttpClient
            myHttpClient.DefaultRequestHeaders.Add("X-Auth-Token", paramAccessToken) ' Set X-Auth-Token header
            Try
                ' These awaits do not use ConfigureAwait(False), so when a synchronization context
                ' exists the method resumes on the caller's context.
                Dim myHttpResponse As Net.Http.HttpResponseMessage = Await myHttpClient.PostAsync(paramEndPoint, myContentToSend)
                Dim myResponseString As String = Await myHttpResponse.Content.ReadAsStringAsync()
                If myHttpResponse.IsSuccessStatusCode Then
                    Dim myResponseObject = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(myResponseString, jsonSerializerSetting)
                    Return (True, myResponseObject)
                Else
                    ' A body that fails to parse is not wrapped in a response object here. The
                    ' parser's exception falls through to the Catch below.
                    Dim myResponseObject = JsonConvert.DeserializeObject(Of ALROVIK_API_Response)(myResponseString, jsonSerializerSetting)
                    Return (False, myResponseObject)
                End If
            Catch ex As Exception
                ' The exception message comes back as a plain String, so callers must check the
                ' Object's type before casting it to ALROVIK_API_Response.
                Return (False, ex.Message)
            End Try
        End Using
    End Function
#End Region



End Class
