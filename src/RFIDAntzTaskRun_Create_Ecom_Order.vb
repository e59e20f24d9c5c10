' Pushes sales orders from the database to the remote ECommOrder endpoint, sending one POST per
' document number. DoSyncData first runs a post procedure and then a select procedure, both with
' the CREATE_ECOM_ORDER operation. It groups the selected rows into OrderRequest objects and sends
' them all on one shared HttpClient. Each reply is parsed and the outcome goes to
' UpdateAcRFIDAntzSalesOrderM and AddToTaskLog. A failure in one order is caught, so the remaining
' orders are still sent.
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Net.Http.Handlers
Imports DevExpress.XtraEditors

Public Class RFIDAntzTaskRun_Create_Ecom_Order
    Inherits RFIDAntzTaskBase

#Region "RUN"
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub


    Public Sub New()

        Me.AcRFIDAntzTaskMID = RFIDAntzTaskEnum.RFID_Antz_POST_ECOM_ORDER

    End Sub

#End Region

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim APIName As String = "CREATE_ECOM_ORDER"

        Dim APIEndPoint As String = String.Empty

        Dim APIResponse As String = String.Empty


        Dim APIRequest As String = String.Empty

        Dim ttAcRFIDAntzSalesOrderM As New DataTable


        ' Taken once before any work, so every order in this run is written with the same batch
        ' time; the mark-sold task instead takes a fresh time for each row.
        Dim BatchLogDDate As DateTime = Date.Now

        '############
        'POST DATA

        Using sqlConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

            ' The post procedure runs, and its connection closes, before the select below opens a
            ' second connection, so the rows read afterward reflect whatever the procedure did.
            sqlConn.Open()

            Dim PostCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfPostAcRFIDAntzSalesOrderM_ECOM", sqlConn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
            PostCmd.Parameters.AddWithValue("Operation", "CREATE_ECOM_ORDER")
            PostCmd.ExecuteNonQuery()

        End Using

        'END POST DATA
        '############

        '############
        'SYNC DATA

        Using sqlConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)


            Using sqlAdapter As New SqlClient.SqlDataAdapter("pfSyncAcRFIDAntzSalesOrderMSelect", sqlConn)

                With sqlAdapter.SelectCommand
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = 600
                    .Parameters.AddWithValue("Operation", "CREATE_ECOM_ORDER")
                End With

                sqlConn.Open()

                sqlAdapter.Fill(ttAcRFIDAntzSalesOrderM)

            End Using

        End Using

        'END

        Dim dtGrouped = From row In ttAcRFIDAntzSalesOrderM.AsEnumerable()
                        Group By DocumentNo = row.Field(Of String)("DocumentNo") Into Group

        ' Grouping and projection are lazy: they run when the loop below first advances, which is
        ' outside the per-order Try. Rows that share a DocumentNo become one request; the
        ' warehouse code and remark come from the group's first row, and each row adds one detail.
        ' For example, rows A/X/2, A/Y/1 and B/Z/5 give two requests: A with X and Y, and B with
        ' Z. Convert.ToInt32 rounds a decimal quantity half to even, so 2.5 becomes 2 and 3.5
        ' becomes 4.
        Dim orderRequests = dtGrouped.Select(Function(order) New OrderRequest() With {
        .refno = order.DocumentNo,
        .warehouseCode = order.Group.First().Field(Of String)("AcLocationID"),' Assuming warehouseCode is in the first row
        .remark = order.Group.First().Field(Of String)("DocumentYourReference"),
        .details = order.Group.Select(Function(d) New Detail() With {
            .sku = d.Field(Of String)("AcStockID"),
            .uom = d.Field(Of String)("AcStockUOMID"),
            .qty = Convert.ToInt32(d.Field(Of Decimal)("ItemQuantity"))
        }).ToList()
    })


        '-----------------------'

        Using API = New HttpClient()

            API.DefaultRequestHeaders.Accept.Clear()
            API.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            API.DefaultRequestHeaders.Add("x-api-key", RFIDAntzAPIKey)


            For Each rowx In orderRequests

                Try

                    APIResponse = String.Empty

                    APIRequest = JsonConvert.SerializeObject(rowx, Formatting.Indented)

                    APIEndPoint = RFIDAntzAPIURL + "ECommOrder"

                    Using requestContent As New StringContent(APIRequest, Encoding.UTF8, "application/json")

                        ' GetAwaiter().GetResult() blocks and rethrows the original exception
                        ' rather than an AggregateException, so ex.Message below is the real
                        ' error. A non-success HTTP status does not throw, so the body is parsed
                        ' either way.
                        Using GetResponse = API.PostAsync(APIEndPoint, requestContent).GetAwaiter().GetResult()
                            APIResponse = GetResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                        End Using

                    End Using

                    Dim apiResult = JsonConvert.DeserializeObject(Of ApiResponse)(APIResponse)
                    ' Only the first responseDetail entry decides the outcome. A null result or an
                    ' empty list writes no order status, but the call is still logged below.
                    If apiResult IsNot Nothing AndAlso apiResult.responseDetail.Any() Then

                        If apiResult.responseDetail(0).success Then

                            UpdateAcRFIDAntzSalesOrderM(rowx.refno, APIName, "SUCCESS", APIResponse, APIRequest, Date.Now.Date, BatchLogDDate, Date.Now, Date.MinValue)

                        Else

                            UpdateAcRFIDAntzSalesOrderM(rowx.refno, APIName, "FAILED", APIResponse, APIRequest, Date.Now.Date, BatchLogDDate, Date.Now, Date.MinValue)

                        End If

                    End If

                    ' Only an order that completed without an exception gets this entry; a failed
                    ' order is logged in the catch below.
                    AddToTaskLog(APIName, APIEndPoint, APIName, String.Empty, APIResponse, APIRequest)

                Catch ex As Exception

                    ' SyncStatus becomes Failed only on an exception; a reply with success False
                    ' marks that order FAILED but leaves SyncStatus unchanged.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)
                    UpdateAcRFIDAntzSalesOrderM(rowx.refno, APIName, "FAILED", APIResponse, APIRequest, Date.Now.Date, BatchLogDDate, Date.Now, Date.MinValue)
                    AddToTaskLog(APIName, APIEndPoint, APIName, ex.Message, APIResponse, APIRequest)

                End Try

            Next


        End Using

    End Sub


End Class
