' Reports serial numbers as sold to the remote MarkSold endpoint, sending one POST per serial.
' DoSyncData runs a post procedure and then a select procedure with the MARK_SOLD operation. Each
' selected row's RFIDSerialNumber is wrapped in a RootObject that holds a single Listing and is
' sent on a new HttpClient. The parsed reply is written through UpdateAcRFIDAntzSerialSalesM and
' AddToTaskLog. An exception on one row is caught so the other rows are still sent, and an empty
' selection yields a single "No data to process." log entry.
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http.Handlers
Imports System.Security.Cryptography

Public Class RFIDAntzTaskRun_Post_Mark_Sold
    Inherits RFIDAntzTaskBase

#Region "RUN"
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

#End Region

    Public Sub New()

        Me.AcRFIDAntzTaskMID = RFIDAntzTaskEnum.RFID_Antz_POST_MARK_SOLD

    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim APIName As String = "MARK_SOLD"

        Dim APIEndPoint As String = String.Empty

        Dim APIResponse As String = String.Empty


        Dim APIRequest As String = String.Empty


        Dim ttAcRFIDAntzSerialSalesM As New DataTable

        ' Reset at the start of each row below, so each serial's entries carry their own batch
        ' time rather than the time the run started.
        Dim BatchLogDDate As DateTime = Date.Now

        Dim singleSerial As String = String.Empty


        ' One list is reused for every row; it is cleared and then given exactly one serial before
        ' each request is built.
        Dim SumbitList As New List(Of String)

        '############
        'POST DATA

        Using sqlConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

            sqlConn.Open()

            Dim PostCmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfPostAcRFIDAntzSerialSalesM", sqlConn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
            PostCmd.Parameters.AddWithValue("Operation", "MARK_SOLD")
            PostCmd.ExecuteNonQuery()

        End Using

        'END POST DATA
        '############

        '############
        'SYNC DATA

        Using sqlConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)


            Using sqlAdapter As New SqlClient.SqlDataAdapter("pfSyncAcRFIDAntzSerialSalesMSelect", sqlConn)

                With sqlAdapter.SelectCommand
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = 600
                    .Parameters.AddWithValue("Operation", "MARK_SOLD")
                End With

                sqlConn.Open()

                sqlAdapter.Fill(ttAcRFIDAntzSerialSalesM)

            End Using

        End Using

        'END

        '-----------------------'
        If ttAcRFIDAntzSerialSalesM.Rows.Count > 0 Then

            For Each rowx As DataRow In ttAcRFIDAntzSerialSalesM.Rows

                Try

                    BatchLogDDate = Date.Now
                    APIResponse = String.Empty
                    SumbitList.Clear()
                    ' singleSerial and APIRequest keep the previous row's values until they are
                    ' reassigned here and below, so a failure before that point is logged with
                    ' those values against this row's DocumentNo.
                    singleSerial = rowx.Item("RFIDSerialNumber").ToString
                    SumbitList.Add(singleSerial)

                    ' Create a single listing for this serial

                    Dim singleListing As New Listing With {
                        .WarehouseCode = RFIDAntz_DefaultWarehouse_ID,
                        .Serials = SumbitList
                    }

                    ' Create the root object with a single listing
                    Dim root As New RootObject With {
                        .Listing = New List(Of Listing) From {
                           singleListing
                        }
                    }

                    ' The Listing refers to the shared SumbitList, so it must be serialized now,
                    ' while the list holds only this row's serial. The body is one object whose
                    ' Listing array has a single entry: the default warehouse with a one-item
                    ' Serials list.
                    APIRequest = JsonConvert.SerializeObject(root, Formatting.Indented)


                    Using postAPI = New HttpClient()

                        postAPI.DefaultRequestHeaders.Accept.Clear()
                        postAPI.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                        postAPI.DefaultRequestHeaders.Add("x-api-key", RFIDAntzAPIKey)

                        APIEndPoint = RFIDAntzAPIURL + "MarkSold"

                        Dim requestContent As New StringContent(APIRequest, Encoding.UTF8, "application/json")


                        ' Blocks until the POST finishes; a non-success HTTP status does not throw
                        ' here, so the body is parsed whatever the status.
                        Dim GetResponse = postAPI.PostAsync(APIEndPoint, requestContent).GetAwaiter().GetResult()
                        APIResponse = GetResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()

                        Dim apiResult = JsonConvert.DeserializeObject(Of ApiResponse)(APIResponse)
                        ' Only the first responseDetail entry is checked. A null result or an
                        ' empty list leaves the serial's status unwritten, while AddToTaskLog
                        ' below still records the call.
                        If apiResult IsNot Nothing AndAlso apiResult.responseDetail.Any() Then

                            If apiResult.responseDetail(0).success Then

                                UpdateAcRFIDAntzSerialSalesM(singleSerial, rowx.Item("DocumentNo").ToString, "SUCCESS", APIResponse, APIRequest, Date.Now.Date, BatchLogDDate, Date.Now)

                            Else

                                UpdateAcRFIDAntzSerialSalesM(singleSerial, rowx.Item("DocumentNo").ToString, "FAILED", APIResponse, APIRequest, Date.Now.Date, BatchLogDDate, Date.Now)

                            End If

                        End If

                    End Using

                    AddToTaskLog(APIName, APIEndPoint, singleSerial, String.Empty, APIResponse, APIRequest)

                Catch ex As Exception

                    ' SyncStatus becomes Failed only on an exception; a reply with success False
                    ' marks the serial FAILED without changing SyncStatus.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)

                    UpdateAcRFIDAntzSerialSalesM(singleSerial, rowx.Item("DocumentNo").ToString, "FAILED", APIResponse, APIRequest, Date.Now.Date, BatchLogDDate, Date.Now)
                    AddToTaskLog(APIName, APIEndPoint, singleSerial, ex.Message, APIResponse, APIRequest)

                End Try

            Next

        Else

            ' Reached only when the select returned no rows; 0 is passed where per-row entries
            ' pass the serial.
            AddToTaskLog(APIName, APIEndPoint, 0, String.Empty, "No data to process.", APIRequest)

        End If


    End Sub
    ''' <summary>
    ''' These are request body types; under Newtonsoft's default settings their property names
    ''' become the JSON field names, so renaming a property changes the payload the endpoint
    ''' receives.
    ''' </summary>
    Public Class Listing
        Public Property WarehouseCode As String
        Public Property Serials As List(Of String)
    End Class

    Public Class RootObject
        Public Property Listing As List(Of Listing)
    End Class


End Class
