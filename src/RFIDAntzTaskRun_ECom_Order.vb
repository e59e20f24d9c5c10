' Pushes e-commerce order voids and deletions from the database to the RFID Antz web API. Each of
' the two task classes runs the same DoSyncData pipeline. First a stored procedure is executed
' with the operation name, and a second procedure selects the orders to send. Then one HTTP DELETE
' is issued per row, and its outcome is written back through UpdateAcRFIDAntzSalesOrderM and
' recorded with AddToTaskLog. The classes differ only in the operation string passed to both
' procedures and stored with each result.
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Net.Http.Headers

''' <summary>
''' Handles the VOID_ECOM_ORDER batch; its constructor assigns the same task ID that
''' RFIDAntzTaskRun_Delete_Ecom_Order assigns.
''' </summary>
Public Class RFIDAntzTaskRun_Void_Ecom_Order
    Inherits RFIDAntzTaskBase

    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()

        Me.AcRFIDAntzTaskMID = RFIDAntzTaskEnum.RFID_Antz_POST_ECOM_ORDER

    End Sub

    ''' <summary>
    ''' Runs after the base class's own DoSyncData step. Rows are read into a DataTable before any
    ''' call is made, so orders added afterwards are only picked up on a later run.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim vOperation As String = "VOID_ECOM_ORDER"
        Dim vURL As String = String.Empty
        Dim responseData As String = String.Empty
        Dim requestData As String = String.Empty
        Dim myDataTable As New DataTable
        ' Captured once so every order in this run is recorded with the same start stamp, while
        ' Date.Now is taken again for each row as it finishes.
        Dim vSyncStartDateTimeStamp As Date = Now
        ' The posting procedure must run first and completes on its own connection, so the select
        ' below sees whatever it leaves for this operation; the 600-second timeout allows for
        ' long-running procedures.
        Using SQLConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            SQLConn.Open()
            Dim SQLCmd As New SqlClient.SqlCommand("pfPostAcRFIDAntzSalesOrderM_ECOM", SQLConn)
            SQLCmd.CommandType = CommandType.StoredProcedure
            SQLCmd.CommandTimeout = 600
            SQLCmd.Parameters.AddWithValue("Operation", vOperation)
            SQLCmd.ExecuteNonQuery()
        End Using
        Using SQLConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            ' Returns one row per order to send; an empty table means the loop below sends nothing
            ' and writes no status.
            Using SQLDA As New SqlClient.SqlDataAdapter("pfSyncAcRFIDAntzSalesOrderMSelect", SQLConn)
                Dim SQLCmd As SqlClient.SqlCommand = SQLDA.SelectCommand
                SQLCmd.CommandType = CommandType.StoredProcedure
                SQLCmd.CommandTimeout = 600
                SQLCmd.Parameters.AddWithValue("Operation", vOperation)
                SQLConn.Open()
                SQLDA.Fill(myDataTable)
            End Using
        End Using

        Using client As New HttpClient()
            client.DefaultRequestHeaders.Accept.Clear()
            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

            ' Add API key to headers
            client.DefaultRequestHeaders.Add("x-api-key", TaskManager.RFIDAntzAPIKey)
            ' Each row is handled on its own: a failure on one order is caught, marked FAILED and
            ' logged, and the loop continues with the next.
            For Each row As DataRow In myDataTable.Rows
                ' Reset so a row that fails before reading a body does not record the previous
                ' row's response.
                responseData = String.Empty
                Try

                    vURL = TaskManager.RFIDAntzAPIURL & "ECommOrder?refno=" & row("DocumentNo").ToString()
                    ' The DELETE carries no body, so requestData stays empty in the status and log
                    ' records.
                    Dim request As New HttpRequestMessage(HttpMethod.Delete, vURL)
                    ' Blocks on the async calls and reads the body whatever the HTTP status code,
                    ' so success is judged only from the JSON payload.
                    responseData = client.SendAsync(request).GetAwaiter().GetResult().Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    Dim apiResponse As ApiResponse = JsonConvert.DeserializeObject(Of ApiResponse)(responseData)
                    ' Only the first responseDetail entry decides the outcome. If the body
                    ' deserializes to Nothing or has no detail entries, no status is written for
                    ' the order, though the call is still logged below.
                    If apiResponse IsNot Nothing AndAlso apiResponse.responseDetail.Any() Then
                        If apiResponse.responseDetail(0).success = True Then
                            UpdateAcRFIDAntzSalesOrderM(row("DocumentNo").ToString(), vOperation, "SUCCESS", responseData, requestData, Date.Now.Date, vSyncStartDateTimeStamp, Date.Now, Nothing)
                        Else
                            UpdateAcRFIDAntzSalesOrderM(row("DocumentNo").ToString(), vOperation, "FAILED", responseData, requestData, Date.Now.Date, vSyncStartDateTimeStamp, Date.Now, Nothing)
                        End If
                    End If
                    Me.AddToTaskLog(vOperation, vURL, vOperation, String.Empty, responseData, requestData)
                Catch ex As Exception
                    ' Marks the whole run failed but keeps going; network errors, bodies that are
                    ' not valid JSON and exceptions from the status update all land here.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)
                    ' Records FAILED with whatever body was read before the exception, or an empty
                    ' string if the request itself threw.
                    UpdateAcRFIDAntzSalesOrderM(row("DocumentNo").ToString(), vOperation, "FAILED", responseData, requestData, Date.Now.Date, vSyncStartDateTimeStamp, Date.Now, Nothing)
                    Me.AddToTaskLog(vOperation, vURL, vOperation, ex.Message, responseData, requestData)
                End Try
            Next
        End Using
    End Sub
End Class

''' <summary>
''' Follows the same flow as the void task, including the HTTP DELETE to the ECommOrder endpoint,
''' but passes DELETE_ECOM_ORDER to both procedures and stores it with each result.
''' </summary>
Public Class RFIDAntzTaskRun_Delete_Ecom_Order
    Inherits RFIDAntzTaskBase

    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()

        Me.AcRFIDAntzTaskMID = RFIDAntzTaskEnum.RFID_Antz_POST_ECOM_ORDER

    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' The operation name controls which orders the procedures return and labels the status and
        ' log entries.
        Dim vOperation As String = "DELETE_ECOM_ORDER"
        Dim vURL As String = String.Empty
        Dim responseData As String = String.Empty
        Dim requestData As String = String.Empty
        Dim myDataTable As New DataTable
        Dim vSyncStartDateTimeStamp As Date = Now
        Using SQLConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            SQLConn.Open()
            Dim SQLCmd As New SqlClient.SqlCommand("pfPostAcRFIDAntzSalesOrderM_ECOM", SQLConn)
            SQLCmd.CommandType = CommandType.StoredProcedure
            SQLCmd.CommandTimeout = 600
            SQLCmd.Parameters.AddWithValue("Operation", vOperation)
            SQLCmd.ExecuteNonQuery()
        End Using
        Using SQLConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            Using SQLDA As New SqlClient.SqlDataAdapter("pfSyncAcRFIDAntzSalesOrderMSelect", SQLConn)
                Dim SQLCmd As SqlClient.SqlCommand = SQLDA.SelectCommand
                SQLCmd.CommandType = CommandType.StoredProcedure
                SQLCmd.CommandTimeout = 600
                SQLCmd.Parameters.AddWithValue("Operation", vOperation)
                SQLConn.Open()
                SQLDA.Fill(myDataTable)
            End Using
        End Using

        Using client As New HttpClient()
            client.DefaultRequestHeaders.Accept.Clear()
            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))

            ' Add API key to headers
            client.DefaultRequestHeaders.Add("x-api-key", TaskManager.RFIDAntzAPIKey)
            For Each row As DataRow In myDataTable.Rows
                responseData = String.Empty
                Try

                    vURL = TaskManager.RFIDAntzAPIURL & "ECommOrder?refno=" & row("DocumentNo").ToString()
                    Dim request As New HttpRequestMessage(HttpMethod.Delete, vURL)
                    responseData = client.SendAsync(request).GetAwaiter().GetResult().Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    Dim apiResponse As ApiResponse = JsonConvert.DeserializeObject(Of ApiResponse)(responseData)
                    If apiResponse IsNot Nothing AndAlso apiResponse.responseDetail.Any() Then
                        ' As in the void task, only the first detail entry counts, and an empty or
                        ' null response leaves the order without a status.
                        If apiResponse.responseDetail(0).success = True Then
                            UpdateAcRFIDAntzSalesOrderM(row("DocumentNo").ToString(), vOperation, "SUCCESS", responseData, requestData, Date.Now.Date, vSyncStartDateTimeStamp, Date.Now, Nothing)
                        Else
                            UpdateAcRFIDAntzSalesOrderM(row("DocumentNo").ToString(), vOperation, "FAILED", responseData, requestData, Date.Now.Date, vSyncStartDateTimeStamp, Date.Now, Nothing)
                        End If
                    End If
                    Me.AddToTaskLog(vOperation, vURL, vOperation, String.Empty, responseData, requestData)
                Catch ex As Exception
                    ' The loop carries on after an error, so one bad order does not stop the rest
                    ' of the batch.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)
                    UpdateAcRFIDAntzSalesOrderM(row("DocumentNo").ToString(), vOperation, "FAILED", responseData, requestData, Date.Now.Date, vSyncStartDateTimeStamp, Date.Now, Nothing)
                    Me.AddToTaskLog(vOperation, vURL, vOperation, ex.Message, responseData, requestData)
                End Try
            Next
        End Using
    End Sub
End Class
