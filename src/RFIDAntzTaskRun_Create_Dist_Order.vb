Imports System.Net.Http.Headers
Imports System.Text
Imports System.Net.Http
Imports Newtonsoft.Json

''' <summary>
''' Creates distribution orders in the RFID service with one POST per document number, then records
''' each outcome. The counterpart of RFIDAntzTaskRun_Create_Ecom_Order for distribution orders, with
''' the line fields of RFIDAntzTaskRun_Update_Dist_Order.
''' </summary>
Public Class RFIDAntzTaskRun_Create_Dist_Order
    Inherits RFIDAntzTaskBase

#Region "RUN"
    ''' <summary>
    ''' Runs the shared steps of the base run, which for this class reach the DoSyncData below; this
    ''' class adds no steps of its own.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()

        ' The task ID tells the base run which task this is.
        Me.AcRFIDAntzTaskMID = RFIDAntzTaskEnum.RFID_Antz_POST_DIST_ORDER

    End Sub

#End Region

    ''' <summary>
    ''' The post procedure runs first, then the select, both with Operation CREATE_DIST_ORDER, so
    ''' the select reads what the post step prepared.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim APIName As String = "CREATE_DIST_ORDER"
        Dim APIEndPoint As String = String.Empty
        Dim APIResponse As String = String.Empty
        Dim APIRequest As String = String.Empty

        Dim ttAcRFIDAntzSalesOrderM As New DataTable

        ' Taken once before the loop, so every order posted in this run is recorded with the same
        ' batch time.
        Dim BatchLogDDate As DateTime = Date.Now

        Using sqlConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

            ' The post procedure runs on its own connection and finishes before the select opens,
            ' so the select sees every row it wrote.
            sqlConn.Open()

            Dim PostCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfPostAcRFIDAntzSalesOrderM_DIST", sqlConn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
            PostCmd.Parameters.AddWithValue("Operation", APIName)
            PostCmd.ExecuteNonQuery()

        End Using

        Using sqlConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

            Using sqlAdapter As New SqlClient.SqlDataAdapter("pfSyncAcRFIDAntzSalesOrderMSelect", sqlConn)

                With sqlAdapter.SelectCommand
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = 600
                    .Parameters.AddWithValue("Operation", APIName)
                End With

                sqlConn.Open()

                sqlAdapter.Fill(ttAcRFIDAntzSalesOrderM)

            End Using

        End Using

        ' Rows are grouped by DocumentNo, so one document with three lines gives one order with
        ' three details.
        Dim dtGrouped = From row In ttAcRFIDAntzSalesOrderM.AsEnumerable()
                        Group By DocumentNo = row.Field(Of String)("DocumentNo") Into Group

        ' All rows of a document become one order; the warehouse and remark come from its first row.
        Dim orderRequests = dtGrouped.Select(Function(order) New OrderRequest() With {
            .refno = order.DocumentNo,
            .warehouseCode = order.Group.First().Field(Of String)("AcLocationID"),
            .remark = order.Group.First().Field(Of String)("DocumentYourReference"),
            .details = order.Group.Select(Function(d) New Detail() With {
                .sku = d.Field(Of String)("AcStockID"),
                .uom = d.Field(Of String)("AcStockUOMID"),
                .qty = Convert.ToInt32(d.Field(Of Decimal)("ItemQuantity")),
                .LineNo = If(IsDBNull(d("ItemNo")), 0, Convert.ToInt32(d("ItemNo"))),
                .Barcode = If(IsDBNull(d("StockBarcode")), "", Convert.ToString(d("StockBarcode")))
            }).ToList()
        })

        ' One client serves every post in the run, so the x-api-key header is added only once.
        Using API = New HttpClient()

            API.DefaultRequestHeaders.Accept.Clear()
            API.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            API.DefaultRequestHeaders.Add("x-api-key", RFIDAntzAPIKey)

            For Each rowx In orderRequests

                Try

                    ' Cleared for each order, so a failure before a reply arrives does not record
                    ' the previous order's response.
                    APIResponse = String.Empty

                    APIRequest = JsonConvert.SerializeObject(rowx, Formatting.Indented)

                    ' The resource name is appended directly, so the base address read from the
                    ' project settings must end with its own separator.
                    APIEndPoint = RFIDAntzAPIURL + "DistOrder"

                    Dim requestContent As New StringContent(APIRequest, Encoding.UTF8, "application/json")

                    ' The call blocks until the reply arrives, and the body is read whatever the
                    ' HTTP status, so any error text the service sends is what gets recorded.
                    Dim GetResponse = API.PostAsync(APIEndPoint, requestContent).GetAwaiter().GetResult()
                    APIResponse = GetResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                    Dim apiResult = JsonConvert.DeserializeObject(Of ApiResponse)(APIResponse)
                    ' If the reply has no details, the order's rows are not updated, but the
                    ' exchange is still written to the task log.
                    If apiResult IsNot Nothing AndAlso apiResult.responseDetail.Any() Then

                        ' Only the first detail decides the outcome, even if the reply lists
                        ' several.
                        If apiResult.responseDetail(0).success Then
                            UpdateAcRFIDAntzSalesOrderM(rowx.refno, APIName, "SUCCESS", APIResponse, APIRequest, Date.Now.Date, BatchLogDDate, Date.Now, Date.MinValue)
                        Else
                            UpdateAcRFIDAntzSalesOrderM(rowx.refno, APIName, "FAILED", APIResponse, APIRequest, Date.Now.Date, BatchLogDDate, Date.Now, Date.MinValue)
                        End If

                    End If

                    AddToTaskLog(APIName, APIEndPoint, APIName, String.Empty, APIResponse, APIRequest)

                Catch ex As Exception

                    ' One failed order marks the whole run Failed, but the loop goes on to the
                    ' next order.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)
                    UpdateAcRFIDAntzSalesOrderM(rowx.refno, APIName, "FAILED", APIResponse, APIRequest, Date.Now.Date, BatchLogDDate, Date.Now, Date.MinValue)
                    AddToTaskLog(APIName, APIEndPoint, APIName, ex.Message, APIResponse, APIRequest)

                End Try

            Next

        End Using

    End Sub

End Class
