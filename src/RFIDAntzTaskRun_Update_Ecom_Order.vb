' Sends changes to existing sales orders to the remote ECommOrder endpoint, using one PUT per
' document and edit date. DoSyncData runs the post and select procedures with the
' UPDATE_ECOM_ORDER operation. It groups the rows into OrderRequest objects, each paired with its
' group's DocumentEditDate. The requests are sent on one shared HttpClient, and each outcome is
' passed, with that edit date, to UpdateAcRFIDAntzSalesOrderM and then logged through
' AddToTaskLog. An exception on one document is caught, so the remaining documents are still sent.
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Net.Http.Handlers
Imports DevExpress.XtraEditors

Public Class RFIDAntzTaskRun_Update_Ecom_Order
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

        Dim APIName As String = "UPDATE_ECOM_ORDER"

        Dim APIEndPoint As String = String.Empty

        Dim APIResponse As String = String.Empty


        Dim APIRequest As String = String.Empty

        Dim ttAcRFIDAntzSalesOrderM As New DataTable


        ' Taken once, so every document in this run is written with the same batch time.
        Dim BatchLogDDate As DateTime = Date.Now

        '############
        'POST DATA

        Using sqlConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

            sqlConn.Open()

            Dim PostCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfPostAcRFIDAntzSalesOrderM_ECOM", sqlConn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
            PostCmd.Parameters.AddWithValue("Operation", "UPDATE_ECOM_ORDER")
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
                    .Parameters.AddWithValue("Operation", "UPDATE_ECOM_ORDER")
                End With

                sqlConn.Open()

                sqlAdapter.Fill(ttAcRFIDAntzSalesOrderM)

            End Using

        End Using

        'END

        Dim dtGrouped = From row In ttAcRFIDAntzSalesOrderM.AsEnumerable()
                        Group By DocumentNo = row.Field(Of String)("DocumentNo"),
                                 DocumentEditDate = row.Field(Of Date)("DocumentEditDate") Into Group

        ' Rows are grouped on both DocumentNo and DocumentEditDate, so a document whose rows carry
        ' two edit dates yields two requests PUT to the same refno. For example, rows A/t1/X,
        ' A/t1/Y and A/t2/Z give one request with X and Y, and another with Z. The anonymous
        ' wrapper keeps the edit date beside the request; because only the inner OrderRequest is
        ' serialized, the date never enters the body. Field(Of Date) throws on a null edit date
        ' when the lazy query runs in the loop.
        Dim orderRequests = dtGrouped.Select(Function(order) New With {
    .OrderRequest = New OrderRequest() With {
       .refno = order.DocumentNo,
       .warehouseCode = order.Group.First().Field(Of String)("AcLocationID"),
       .remark = order.Group.First().Field(Of String)("DocumentYourReference"),
       .details = order.Group.Select(Function(d) New Detail() With {
           .sku = d.Field(Of String)("AcStockID"),
           .uom = d.Field(Of String)("AcStockUOMID"),
           .qty = Convert.ToInt32(d.Field(Of Decimal)("ItemQuantity"))
       }).ToList()
    },
    .DocumentEditDate = order.DocumentEditDate
})


        '-----------------------'

        Using API = New HttpClient()

            API.DefaultRequestHeaders.Accept.Clear()
            API.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            API.DefaultRequestHeaders.Add("x-api-key", RFIDAntzAPIKey)


            For Each rowx In orderRequests

                Try

                    APIResponse = String.Empty

                    APIRequest = JsonConvert.SerializeObject(rowx.OrderRequest, Formatting.Indented)

                    ' The document number is sent twice: in the body as refno and in the refno
                    ' query string of the PUT URL.
                    APIEndPoint = RFIDAntzAPIURL + "ECommOrder?refno=" + rowx.OrderRequest.refno

                    Dim requestContent As New StringContent(APIRequest, Encoding.UTF8, "application/json")

                    ' Uses PUT, where the create task uses POST. Blocking rethrows the original
                    ' exception, and a non-success status does not throw, so the body is parsed
                    ' either way.
                    Dim GetResponse = API.PutAsync(APIEndPoint, requestContent).GetAwaiter().GetResult()
                    APIResponse = GetResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                    Dim apiResult = JsonConvert.DeserializeObject(Of ApiResponse)(APIResponse)
                    ' Only the first responseDetail entry decides SUCCESS or FAILED, and both
                    ' outcomes record the group's edit date. A null result or an empty list writes
                    ' no status, but the call is still logged.
                    If apiResult IsNot Nothing AndAlso apiResult.responseDetail.Any() Then

                        If apiResult.responseDetail(0).success Then

                            UpdateAcRFIDAntzSalesOrderM(rowx.OrderRequest.refno, APIName, "SUCCESS", APIResponse, APIRequest, Date.Now.Date, BatchLogDDate, Date.Now, rowx.DocumentEditDate)

                        Else

                            UpdateAcRFIDAntzSalesOrderM(rowx.OrderRequest.refno, APIName, "FAILED", APIResponse, APIRequest, Date.Now.Date, BatchLogDDate, Date.Now, rowx.DocumentEditDate)

                        End If

                    End If

                    AddToTaskLog(APIName, APIEndPoint, APIName, String.Empty, APIResponse, APIRequest)

                Catch ex As Exception

                    ' SyncStatus becomes Failed only here, on an exception; a reply with success
                    ' False leaves it unchanged.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)
                    ' Date.MinValue replaces the group's edit date here. APIRequest still holds
                    ' its last value, which may belong to an earlier document if the failure came
                    ' before it was set. APIResponse is empty when no reply was read.
                    UpdateAcRFIDAntzSalesOrderM(rowx.OrderRequest.refno, APIName, "FAILED", APIResponse, APIRequest, Date.Now.Date, BatchLogDDate, Date.Now, Date.MinValue)
                    ' Logs the exception message in the slot where the success path passes an
                    ' empty string.
                    AddToTaskLog(APIName, APIEndPoint, APIName, ex.Message, APIResponse, APIRequest)

                End Try

            Next


        End Using

    End Sub


End Class
