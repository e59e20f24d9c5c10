''' <summary>
''' Four scheduled task classes each push one kind of sales-order change to the RFID Antz web API,
''' first running a post stored procedure and then a select procedure with the same operation name
''' to get the work rows. Each task loops over those rows and sends one HTTP call per document
''' number. Three tasks send a DELETE with no body; the update task groups lines per order and sends
''' a PUT with a JSON body. Each call's outcome is written back through UpdateAcRFIDAntzSalesOrderM
''' as SUCCESS or FAILED and always passed to AddToTaskLog. A failure on one row sets SyncStatus and
''' the error log but does not stop the loop.
''' </summary>
Public Class RFIDAntzTaskRun_Delete_Dist_Order
    Inherits RFIDAntzTaskBase

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' This task ID is the same one the distribution update task sets further down.
        AcRFIDAntzTaskMID = RFIDAntzTaskEnum.RFID_Antz_POST_DIST_ORDER
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base work runs before any database or HTTP step here.
        MyBase.DoSyncData()

        ' This string goes to both procedures, the update call and the log, so the same operation
        ' name ties the rows together across all of them.
        Dim paramOperation As String = "DELETE_DIST_ORDER"
        Dim paramAPILink As String = String.Empty
        Dim paramJSONResponse As String = String.Empty
        ' A DELETE has no body, so this stays empty and is passed on as empty for every row.
        Dim paramJSONRequest As String = String.Empty


        Dim dt As New DataTable
        ' Captured once before the procedures run, so every row in this run shares one start time;
        ' the per-row DateTime.Now passed later marks each call's end. If the procedures take 30
        ' seconds, all rows share a start 30 seconds or more before their own end times.
        Dim timeLog As DateTime = DateTime.Now
        'process post to tbAcRFIDAntzSalesOrderM
        Using con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            con.Open()

            ' ExecuteNonQuery blocks until the procedure finishes, so the select below, on its own
            ' connection, sees its effects. The 600-second timeout allows up to ten minutes per
            ' procedure.
            Dim Com As New SqlClient.SqlCommand("pfPostAcRFIDAntzSalesOrderM_DIST", con)
            Com.CommandType = CommandType.StoredProcedure
            Com.CommandTimeout = 600

            Com.Parameters.AddWithValue("Operation", "DELETE_DIST_ORDER")
            Com.ExecuteNonQuery()

        End Using

        Using con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

            Using da As New SqlClient.SqlDataAdapter("pfSyncAcRFIDAntzSalesOrderMSelect", con)
                Dim cmd As SqlClient.SqlCommand = da.SelectCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 600

                cmd.Parameters.AddWithValue("Operation", "DELETE_DIST_ORDER")

                con.Open()
                ' If the select returns no rows, the loop below never runs and no HTTP call is
                ' made.
                da.Fill(dt)
            End Using
        End Using

        'get api resposnse

        Using client As New Net.Http.HttpClient
            ' Headers are set once on the shared client and go out with every request in the loop.
            client.DefaultRequestHeaders.Accept.Clear()
            client.DefaultRequestHeaders.Accept.Add(
            New Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
            client.DefaultRequestHeaders.Add("x-api-key", TaskManager.RFIDAntzAPIKey)

            ' Each row has its own Try, so an exception on one document is recorded and the next
            ' row still runs.
            For Each rw As DataRow In dt.Rows
                Try
                    ' Cleared per row so that an exception before the response arrives does not
                    ' record the previous row's body against this document.
                    paramJSONResponse = String.Empty
                    ' The base URL is joined by plain concatenation, so it must already end with
                    ' whatever separator comes before the resource name.
                    paramAPILink = TaskManager.RFIDAntzAPIURL & "DistOrder?refno=" & rw("DocumentNo").ToString

                    Dim request As New System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Delete, paramAPILink)

                    ' GetAwaiter().GetResult() blocks and rethrows the original exception, so a
                    ' network error or client timeout reaches the Catch with its own message. A
                    ' non-success HTTP status does not throw; its body is still read and judged
                    ' below.
                    Dim response = client.SendAsync(request).GetAwaiter().GetResult()

                    paramJSONResponse = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                    ' Body text that is not valid JSON for ApiResponse throws here and lands in
                    ' the Catch, which records FAILED along with the raw body.
                    Dim apiResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ApiResponse)(paramJSONResponse)

                    ' Check if response is not nothing or empty
                    If apiResult IsNot Nothing AndAlso apiResult.responseDetail.Any() Then
                        ' Only the first detail entry decides the outcome. If the result is
                        ' Nothing or has no detail entries, no status update is written and the
                        ' row is only logged.
                        If apiResult.responseDetail(0).success Then
                            'update success
                            UpdateAcRFIDAntzSalesOrderM(rw("DocumentNo").ToString, paramOperation, "SUCCESS", paramJSONResponse, paramJSONRequest,
                                                 Date.Now.Date, timeLog, DateTime.Now, DateTime.MinValue)
                        Else
                            'update failed
                            UpdateAcRFIDAntzSalesOrderM(rw("DocumentNo").ToString, paramOperation, "FAILED", paramJSONResponse, paramJSONRequest,
                                                 Date.Now.Date, timeLog, DateTime.Now, DateTime.MinValue)

                        End If
                    End If

                    ' Every row that finishes without an exception is logged with an empty error,
                    ' whether it was marked SUCCESS, FAILED or not updated.
                    AddToTaskLog(paramOperation, paramAPILink, paramOperation, String.Empty, paramJSONResponse, paramJSONRequest)

                Catch ex As Exception
                    ' This is never reset inside the loop, so one failing row marks the whole run
                    ' as failed even if later rows succeed.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)

                    'update failed
                    UpdateAcRFIDAntzSalesOrderM(rw("DocumentNo").ToString, paramOperation, "FAILED", paramJSONResponse, paramJSONRequest,
                                                 Date.Now.Date, timeLog, DateTime.Now, DateTime.MinValue)


                    ' Failed rows get this entry with the error message.
                    AddToTaskLog(paramOperation, paramAPILink, paramOperation, ex.Message, paramJSONResponse, paramJSONRequest)
                End Try
            Next
        End Using


    End Sub

End Class
''' <summary>
''' Sends a DELETE to the ECommOrder endpoint under the VOID_ECOM_ORDER operation. Apart from this
''' operation string, the ECOM post procedure and the endpoint name, its steps match the
''' distribution delete task above.
''' </summary>
Public Class RFIDAntzTaskRun_Void_Ecom_Order
    Inherits RFIDAntzTaskBase

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' This task ID is the same one the ECOM delete task sets below.
        AcRFIDAntzTaskMID = RFIDAntzTaskEnum.RFID_Antz_POST_ECOM_ORDER
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim paramOperation As String = "VOID_ECOM_ORDER"
        Dim paramAPILink As String = String.Empty
        Dim paramJSONResponse As String = String.Empty
        Dim paramJSONRequest As String = String.Empty


        Dim dt As New DataTable
        ' The single start time is shared by all rows, as in the distribution delete task.
        Dim timeLog As DateTime = DateTime.Now
        'process post to tbAcRFIDAntzSalesOrderM
        Using con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            con.Open()

            ' The ECOM procedure runs to completion before the select opens its own connection.
            Dim Com As New SqlClient.SqlCommand("pfPostAcRFIDAntzSalesOrderM_ECOM", con)
            Com.CommandType = CommandType.StoredProcedure
            Com.CommandTimeout = 600

            Com.Parameters.AddWithValue("Operation", "VOID_ECOM_ORDER")
            Com.ExecuteNonQuery()

        End Using

        Using con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

            Using da As New SqlClient.SqlDataAdapter("pfSyncAcRFIDAntzSalesOrderMSelect", con)
                Dim cmd As SqlClient.SqlCommand = da.SelectCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 600

                cmd.Parameters.AddWithValue("Operation", "VOID_ECOM_ORDER")

                con.Open()
                da.Fill(dt)
            End Using
        End Using

        'get api resposnse

        Using client As New Net.Http.HttpClient
            client.DefaultRequestHeaders.Accept.Clear()
            client.DefaultRequestHeaders.Accept.Add(
            New Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
            client.DefaultRequestHeaders.Add("x-api-key", TaskManager.RFIDAntzAPIKey)

            ' Each row is isolated in its own Try; an exception is recorded and the loop moves on.
            For Each rw As DataRow In dt.Rows
                Try
                    paramJSONResponse = String.Empty
                    ' The URL is the same one the ECOM delete task builds, so the two tasks send
                    ' identical HTTP requests; only the operation name recorded with the results
                    ' differs.
                    paramAPILink = TaskManager.RFIDAntzAPIURL & "ECommOrder?refno=" & rw("DocumentNo").ToString

                    Dim request As New System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Delete, paramAPILink)

                    Dim response = client.SendAsync(request).GetAwaiter().GetResult()

                    paramJSONResponse = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                    Dim apiResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ApiResponse)(paramJSONResponse)

                    ' Check if response is not nothing or empty
                    If apiResult IsNot Nothing AndAlso apiResult.responseDetail.Any() Then
                        ' Only the first detail entry decides SUCCESS or FAILED; a missing result
                        ' or an empty detail list leaves the row without a status update.
                        If apiResult.responseDetail(0).success Then
                            'update success
                            UpdateAcRFIDAntzSalesOrderM(rw("DocumentNo").ToString, paramOperation, "SUCCESS", paramJSONResponse, paramJSONRequest,
                                                 Date.Now.Date, timeLog, DateTime.Now, DateTime.MinValue)
                        Else
                            'update failed
                            UpdateAcRFIDAntzSalesOrderM(rw("DocumentNo").ToString, paramOperation, "FAILED", paramJSONResponse, paramJSONRequest,
                                                 Date.Now.Date, timeLog, DateTime.Now, DateTime.MinValue)

                        End If
                    End If

                    AddToTaskLog(paramOperation, paramAPILink, paramOperation, String.Empty, paramJSONResponse, paramJSONRequest)

                Catch ex As Exception
                    ' This stays failed for the rest of the run once any row throws.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)

                    'update failed
                    UpdateAcRFIDAntzSalesOrderM(rw("DocumentNo").ToString, paramOperation, "FAILED", paramJSONResponse, paramJSONRequest,
                                                 Date.Now.Date, timeLog, DateTime.Now, DateTime.MinValue)


                    AddToTaskLog(paramOperation, paramAPILink, paramOperation, ex.Message, paramJSONResponse, paramJSONRequest)
                End Try
            Next
        End Using


    End Sub

End Class

''' <summary>
''' Deletes e-commerce orders one document number at a time with a bodyless DELETE, recording each
''' result under DELETE_ECOM_ORDER.
''' </summary>
Public Class RFIDAntzTaskRun_Delete_Ecom_Order
    Inherits RFIDAntzTaskBase

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        AcRFIDAntzTaskMID = RFIDAntzTaskEnum.RFID_Antz_POST_ECOM_ORDER
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim paramOperation As String = "DELETE_ECOM_ORDER"
        Dim paramAPILink As String = String.Empty
        Dim paramJSONResponse As String = String.Empty
        Dim paramJSONRequest As String = String.Empty


        Dim dt As New DataTable
        Dim timeLog As DateTime = DateTime.Now
        'process post to tbAcRFIDAntzSalesOrderM
        Using con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            con.Open()

            ' The select below can only see the effects of this procedure because ExecuteNonQuery
            ' returns after it completes.
            Dim Com As New SqlClient.SqlCommand("pfPostAcRFIDAntzSalesOrderM_ECOM", con)
            Com.CommandType = CommandType.StoredProcedure
            Com.CommandTimeout = 600

            Com.Parameters.AddWithValue("Operation", "DELETE_ECOM_ORDER")
            Com.ExecuteNonQuery()

        End Using

        Using con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

            Using da As New SqlClient.SqlDataAdapter("pfSyncAcRFIDAntzSalesOrderMSelect", con)
                Dim cmd As SqlClient.SqlCommand = da.SelectCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 600

                cmd.Parameters.AddWithValue("Operation", "DELETE_ECOM_ORDER")

                con.Open()
                da.Fill(dt)
            End Using
        End Using

        'get api resposnse

        Using client As New Net.Http.HttpClient
            client.DefaultRequestHeaders.Accept.Clear()
            client.DefaultRequestHeaders.Accept.Add(
            New Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
            client.DefaultRequestHeaders.Add("x-api-key", TaskManager.RFIDAntzAPIKey)

            ' With no selected rows, nothing is sent and nothing is logged.
            For Each rw As DataRow In dt.Rows
                Try
                    ' Reset so the Catch never stores a body left over from the previous document.
                    paramJSONResponse = String.Empty
                    paramAPILink = TaskManager.RFIDAntzAPIURL & "ECommOrder?refno=" & rw("DocumentNo").ToString

                    Dim request As New System.Net.Http.HttpRequestMessage(System.Net.Http.HttpMethod.Delete, paramAPILink)

                    Dim response = client.SendAsync(request).GetAwaiter().GetResult()

                    ' The body is read whatever the HTTP status is, and only its parsed content
                    ' decides the outcome.
                    paramJSONResponse = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                    Dim apiResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ApiResponse)(paramJSONResponse)

                    ' Check if response is not nothing or empty
                    If apiResult IsNot Nothing AndAlso apiResult.responseDetail.Any() Then
                        If apiResult.responseDetail(0).success Then
                            'update success
                            UpdateAcRFIDAntzSalesOrderM(rw("DocumentNo").ToString, paramOperation, "SUCCESS", paramJSONResponse, paramJSONRequest,
                                                 Date.Now.Date, timeLog, DateTime.Now, DateTime.MinValue)
                        Else
                            'update failed
                            UpdateAcRFIDAntzSalesOrderM(rw("DocumentNo").ToString, paramOperation, "FAILED", paramJSONResponse, paramJSONRequest,
                                                 Date.Now.Date, timeLog, DateTime.Now, DateTime.MinValue)

                        End If
                    End If

                    AddToTaskLog(paramOperation, paramAPILink, paramOperation, String.Empty, paramJSONResponse, paramJSONRequest)

                Catch ex As Exception
                    ' One exception marks the whole run failed, but the remaining rows are still
                    ' processed.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)

                    'update failed
                    UpdateAcRFIDAntzSalesOrderM(rw("DocumentNo").ToString, paramOperation, "FAILED", paramJSONResponse, paramJSONRequest,
                                                 Date.Now.Date, timeLog, DateTime.Now, DateTime.MinValue)


                    AddToTaskLog(paramOperation, paramAPILink, paramOperation, ex.Message, paramJSONResponse, paramJSONRequest)
                End Try
            Next
        End Using


    End Sub

End Class

''' <summary>
''' Sends changed distribution orders as PUT requests with a JSON body, built by grouping the
''' selected line rows into one request per order.
''' </summary>
Public Class RFIDAntzTaskRun_Update_Dist_Order
    Inherits RFIDAntzTaskBase

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcRFIDAntzTaskMID = RFIDAntzTaskEnum.RFID_Antz_POST_DIST_ORDER
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()


        Dim paramOperation As String = "UPDATE_DIST_ORDER"
        Dim paramAPILink As String = String.Empty
        Dim paramJSONResponse As String = String.Empty
        Dim paramJSONRequest As String = String.Empty


        Dim dt As New DataTable
        ' Shared start time for every order in this run; each update also gets its own end time
        ' from DateTime.Now.
        Dim timeLog As DateTime = DateTime.Now
        'process post to tbAcRFIDAntzSalesOrderM
        Using con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            con.Open()

            Dim Com As New SqlClient.SqlCommand("pfPostAcRFIDAntzSalesOrderM_DIST", con)
            Com.CommandType = CommandType.StoredProcedure
            Com.CommandTimeout = 600

            Com.Parameters.AddWithValue("Operation", "UPDATE_DIST_ORDER")
            Com.ExecuteNonQuery()

        End Using

        Using con As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

            Using da As New SqlClient.SqlDataAdapter("pfSyncAcRFIDAntzSalesOrderMSelect", con)
                Dim cmd As SqlClient.SqlCommand = da.SelectCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 600

                cmd.Parameters.AddWithValue("Operation", "UPDATE_DIST_ORDER")

                con.Open()
                ' The grouping below needs the columns DocumentNo, DocumentEditDate, AcLocationID,
                ' DocumentYourReference, AcStockID, AcStockUOMID, ItemQuantity, ItemNo and
                ' StockBarcode in this table.
                da.Fill(dt)
            End Using
        End Using


        ' Group data by DocumentNo and DocumentEditDate
        Dim orderRequests = From row In dt.AsEnumerable()
                            Group By DocumentNo = row.Field(Of String)("DocumentNo"),
         DocumentEditDate = row.Field(Of DateTime)("DocumentEditDate")
                       Into Group


        ' One request is built per group keyed on DocumentNo and DocumentEditDate. Three rows for
        ' "A" with one edit date give one request with three details, but "A" with two different
        ' edit dates gives two PUTs with the same refno. Warehouse and remark come from the
        ' group's first row only. Convert.ToInt32 rounds a decimal quantity half to even: 2.5
        ' gives 2, 3.5 gives 4. Null ItemNo becomes 0 and null barcode becomes "". Both queries
        ' are deferred and first evaluated when the For Each below starts, so cast errors such as
        ' a null edit date surface there.
        Dim finalList = (
    From order In orderRequests
    Select New With {
        .OrderRequest = New OrderRequest With {
            .refno = order.DocumentNo,
            .warehouseCode = order.Group.First().Field(Of String)("AcLocationID"),
            .remark = order.Group.First().Field(Of String)("DocumentYourReference"),
            .details = order.Group.Select(Function(d) New Detail With {
                .sku = d.Field(Of String)("AcStockID"),
                .uom = d.Field(Of String)("AcStockUOMID"),
                .qty = Convert.ToInt32(d.Field(Of Decimal)("ItemQuantity")),
                .LineNo = If(IsDBNull(d("ItemNo")), 0, Convert.ToInt32(d("ItemNo"))),
                .Barcode = If(IsDBNull(d("StockBarcode")), "", Convert.ToString(d("StockBarcode")))
            }).ToList()
        },
        .DocumentEditDate = order.DocumentEditDate
    })


        'get api resposnse

        Using client As New Net.Http.HttpClient
            client.DefaultRequestHeaders.Accept.Clear()
            client.DefaultRequestHeaders.Accept.Add(
            New Net.Http.Headers.MediaTypeWithQualityHeaderValue("application/json"))
            client.DefaultRequestHeaders.Add("x-api-key", TaskManager.RFIDAntzAPIKey)

            ' Each item pairs the request to send with its group's edit date, which is passed back
            ' with the result.
            For Each rw In finalList
                Try
                    paramJSONResponse = String.Empty

                    ' The indented JSON text is both the request body and the request text stored
                    ' with the result and log entry.
                    paramJSONRequest = Newtonsoft.Json.JsonConvert.SerializeObject(rw.OrderRequest, Newtonsoft.Json.Formatting.Indented)

                    ' The refno appears both in the query string and inside the JSON body.
                    paramAPILink = TaskManager.RFIDAntzAPIURL & "DistOrder?refno=" & rw.OrderRequest.refno

                    Dim content = New Net.Http.StringContent(paramJSONRequest, System.Text.Encoding.UTF8, "application/json")
                    ' Send PUT request
                    Dim response = client.PutAsync(paramAPILink, content).GetAwaiter().GetResult()
                    ' A non-success HTTP status does not throw here, so its body is parsed and
                    ' judged like any other.
                    paramJSONResponse = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()


                    ' A body that is not valid JSON for ApiResponse throws and is handled in the
                    ' Catch as FAILED.
                    Dim apiResult = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ApiResponse)(paramJSONResponse)

                    ' Check if response is not nothing or empty
                    If apiResult IsNot Nothing AndAlso apiResult.responseDetail.Any() Then
                        ' Both outcomes here pass the group's DocumentEditDate; the exception path
                        ' below passes DateTime.MinValue, as the delete tasks do for every row.
                        If apiResult.responseDetail(0).success Then
                            'update success
                            UpdateAcRFIDAntzSalesOrderM(rw.OrderRequest.refno, paramOperation, "SUCCESS", paramJSONResponse, paramJSONRequest,
                                                 Date.Now.Date, timeLog, DateTime.Now, rw.DocumentEditDate)
                        Else
                            'update failed
                            UpdateAcRFIDAntzSalesOrderM(rw.OrderRequest.refno, paramOperation, "FAILED", paramJSONResponse, paramJSONRequest,
                                                 Date.Now.Date, timeLog, DateTime.Now, rw.DocumentEditDate)

                        End If
                    End If

                    ' Logged for every order that finishes without an exception, including the
                    ' case where no detail entry was returned.
                    AddToTaskLog(paramOperation, paramAPILink, paramOperation, String.Empty, paramJSONResponse, paramJSONRequest)

                Catch ex As Exception
                    ' Once set, this stays failed for the rest of the run while the remaining
                    ' orders are still sent.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)

                    'update failed
                    UpdateAcRFIDAntzSalesOrderM(rw.OrderRequest.refno, paramOperation, "FAILED", paramJSONResponse, paramJSONRequest,
                                                 Date.Now.Date, timeLog, DateTime.Now, DateTime.MinValue)


                    ' The log gets the exception message along with whatever request and response
                    ' text was captured before the failure.
                    AddToTaskLog(paramOperation, paramAPILink, paramOperation, ex.Message, paramJSONResponse, paramJSONRequest)
                End Try
            Next
        End Using


    End Sub


End Class
