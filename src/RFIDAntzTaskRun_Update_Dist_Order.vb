' Sends updated distributor orders to the RFID Antz API as one PUT per order. DoSyncData runs a
' posting procedure with UPDATE_DIST_ORDER and then selects order lines. It groups those lines
' into OrderRequest objects with Detail lines and serializes each to JSON. The outcome of each
' call is stored with the order's DocumentEditDate through UpdateAcRFIDAntzSalesOrderM and
' recorded with AddToTaskLog.
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Text

Public Class RFIDAntzTaskRun_Update_Dist_Order
    Inherits RFIDAntzTaskBase

    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()

        Me.AcRFIDAntzTaskMID = RFIDAntzTaskEnum.RFID_Antz_POST_DIST_ORDER
    End Sub

    ''' <summary>
    ''' Unlike the e-commerce tasks, this select returns one row per order line, so the rows are
    ''' grouped before anything is sent.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim vOperation As String = "UPDATE_DIST_ORDER"
        Dim vURL As String = String.Empty
        Dim responseData As String = String.Empty
        Dim requestData As String = String.Empty
        Dim myDataTable As New DataTable
        Dim vSyncStartDateTimeStamp As Date = Now
        Using SQLConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            SQLConn.Open()
            Dim SQLCmd As New SqlClient.SqlCommand("pfPostAcRFIDAntzSalesOrderM_DIST", SQLConn)
            SQLCmd.CommandType = CommandType.StoredProcedure
            SQLCmd.CommandTimeout = 600
            SQLCmd.Parameters.AddWithValue("Operation", vOperation)
            SQLCmd.ExecuteNonQuery()
        End Using
        ' Lines are grouped by both DocumentNo and DocumentEditDate, so one document with two edit
        ' dates becomes two requests. For example, rows (SO1, d1, A), (SO1, d1, B) and (SO2, d2,
        ' C) yield two requests, with SO1 carrying two details.
        Using SQLConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            Using SQLDA As New SqlClient.SqlDataAdapter("pfSyncAcRFIDAntzSalesOrderMSelect", SQLConn)
                Dim SQLCmd As SqlClient.SqlCommand = SQLDA.SelectCommand
                SQLCmd.CommandType = CommandType.StoredProcedure
                SQLCmd.CommandTimeout = 600
                SQLCmd.Parameters.AddWithValue("Operation", vOperation)
                SQLConn.Open()
                ' Each group takes warehouseCode and remark from its first row. ItemQuantity is
                ' turned into an Int32 by Convert, which rounds halves to even, so 2.5 becomes 2
                ' and 3.5 becomes 4.
                SQLDA.Fill(myDataTable)
            End Using
        End Using
        ' Group by document number and document edit date
        Dim groupedData = From row In myDataTable.AsEnumerable()
                          Group row By DocumentNo = row.Field(Of String)("DocumentNo"), DocumentEditDate = row.Field(Of Date)("DocumentEditDate") Into Group

        ' Convert group data to OrderRequest objects
        Dim orderRequests = groupedData.Select(Function(orderGroup) New With {.OrderRequest = New OrderRequest With {
            .refno = orderGroup.DocumentNo,
            .warehouseCode = orderGroup.Group.First().Field(Of String)("AcLocationID"),
            .remark = orderGroup.Group.First().Field(Of String)("DocumentYourReference"),
            .details = orderGroup.Group.Select(Function(detailRow) New Detail With {
                .sku = detailRow.Field(Of String)("AcStockID"),
                .uom = detailRow.Field(Of String)("AcStockUOMID"),
                .qty = Convert.ToInt32(detailRow.Field(Of Decimal)("ItemQuantity"))
                }).ToList()
            }, .DocumentEditDate = orderGroup.DocumentEditDate})

        Using client As New HttpClient()
            client.DefaultRequestHeaders.Accept.Clear()
            client.DefaultRequestHeaders.Accept.Add(New Headers.MediaTypeWithQualityHeaderValue("application/json"))

            ' Add API key to headers
            client.DefaultRequestHeaders.Add("x-api-key", TaskManager.RFIDAntzAPIKey)

            ' orderRequests is a deferred query, so grouping and the conversions run as this loop
            ' enumerates it; a null DocumentEditDate or a conversion error raised there escapes
            ' the per-order Try.
            For Each groupedOrderRequest In orderRequests
                responseData = String.Empty
                Try
                    ' Only the OrderRequest is serialized as indented JSON; the DocumentEditDate
                    ' carried alongside it is not part of the body.
                    requestData = Newtonsoft.Json.JsonConvert.SerializeObject(groupedOrderRequest.OrderRequest, Newtonsoft.Json.Formatting.Indented)
                    vURL = TaskManager.RFIDAntzAPIURL & "DistOrder?refno=" & groupedOrderRequest.OrderRequest.refno
                    Dim stringContent = New StringContent(requestData, Encoding.UTF8, "application/json")
                    ' The PUT puts refno in the query string, and the body is read whatever the
                    ' HTTP status code.
                    responseData = client.PutAsync(vURL, stringContent).GetAwaiter().GetResult().Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    Dim apiResponse As ApiResponse = JsonConvert.DeserializeObject(Of ApiResponse)(responseData)
                    ' Only the first detail entry decides SUCCESS or FAILED; a null or empty
                    ' response writes no status but is still logged.
                    If apiResponse IsNot Nothing AndAlso apiResponse.responseDetail.Any() Then
                        If apiResponse.responseDetail(0).success = True Then
                            UpdateAcRFIDAntzSalesOrderM(groupedOrderRequest.OrderRequest.refno, vOperation, "SUCCESS", responseData, requestData, Date.Now.Date, vSyncStartDateTimeStamp, Date.Now, groupedOrderRequest.DocumentEditDate)
                        Else
                            UpdateAcRFIDAntzSalesOrderM(groupedOrderRequest.OrderRequest.refno, vOperation, "FAILED", responseData, requestData, Date.Now.Date, vSyncStartDateTimeStamp, Date.Now, groupedOrderRequest.DocumentEditDate)
                        End If
                    End If
                    Me.AddToTaskLog(vOperation, vURL, vOperation, String.Empty, responseData, requestData)
                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)
                    ' The catch path passes Nothing where the success and failure paths pass the
                    ' group's DocumentEditDate.
                    UpdateAcRFIDAntzSalesOrderM(groupedOrderRequest.OrderRequest.refno, vOperation, "FAILED", responseData, requestData, Date.Now.Date, vSyncStartDateTimeStamp, Date.Now, Nothing)
                    Me.AddToTaskLog(vOperation, vURL, vOperation, ex.Message, responseData, requestData)
                End Try
            Next
        End Using
    End Sub
End Class
