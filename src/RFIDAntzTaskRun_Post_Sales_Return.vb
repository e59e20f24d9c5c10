' Posts sales-return RFID serial numbers to the RFIDAntz API, one request per serial. A run first
' executes one stored procedure with the operation name, then reads the rows to send through a
' second procedure. It posts each serial as JSON to the SalesReturn endpoint and records the
' outcome on AcRFIDAntzSerialSalesM and in the task log. A failing row marks the run Failed
' without stopping the remaining rows.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers


Public Class RFIDAntzTaskRun_Post_Sales_Return
    Inherits RFIDAntzTaskBase
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Identifies this task as the sales-return post.
        AcRFIDAntzTaskMID = RFIDAntzTaskEnum.RFID_Antz_POST_SALES_RETURN
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' The same operation name is passed to both stored procedures and used as the operation in
        ' every task log entry.
        Dim CurrentOperation As String = "SALES_RETURN"

        Dim RFIDAntzURL As String = String.Empty
        Dim RFIDAntzResult As String = String.Empty
        Dim TranJson As String = String.Empty

        Dim Items As New List(Of String)
        Dim dt As New DataTable
        Dim startDateTime As Date = Date.Now
        Dim CurrentItem As String = String.Empty

        ' The first procedure must finish before the select runs; each step uses its own
        ' connection, closed at End Using.
        Using conn As New SqlConnection(myDBConnection.DBConnectionString)
            ' Open DB Conn
            ' Run SP
            conn.Open()
            Dim cmd As New SqlCommand("pfPostAcRFIDAntzSerialSalesM", conn) With {
                    .CommandType = CommandType.StoredProcedure,
                    .CommandTimeout = 600
                }

            ' define SP params
            cmd.Parameters.AddWithValue("Operation", CurrentOperation)

            ' execute non query
            cmd.ExecuteNonQuery()
        End Using

        Using conn As New SqlConnection(myDBConnection.DBConnectionString)
            Using da As New SqlDataAdapter("pfSyncAcRFIDAntzSerialSalesMSelect", conn)
                With da.SelectCommand
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = 600

                    ' Set Param
                    .Parameters.AddWithValue("Operation", CurrentOperation)
                End With

                conn.Open()
                ' Fill leaves an already open connection open, so the outer Using is what closes
                ' it.
                da.Fill(dt)
            End Using
        End Using

        ' When no rows come back, a single log entry with a count of zero records that there was
        ' nothing to process.
        If dt.Rows.Count > 0 Then
            For Each dr As DataRow In dt.Rows
                Try
                    ' Start time and result are reset on each pass, so a failure logged in Catch
                    ' carries this row's start time and an empty result rather than the previous
                    ' row's.
                    startDateTime = Date.Now
                    RFIDAntzResult = String.Empty

                    ' Items is reused across rows; clearing it keeps exactly one serial in each
                    ' request.
                    Items.Clear()
                    ' Set current item (RFID serial number)
                    CurrentItem = dr("RFIDSerialNumber").ToString

                    ' Add to list
                    Items.Add(CurrentItem)

                    ' Made to Json String
                    Dim RFIDAntzRoot As New Listing() With {
                            .WarehouseCode = RFIDAntz_DefaultWarehouse_ID,
                            .Serials = Items
                        }
                    ' The body has a Listing array holding one entry, for example
                    ' {"Listing":[{"WarehouseCode":..., "Serials":["<serial>"]}]}.
                    TranJson = JsonConvert.SerializeObject(New RootObject() With {.Listing = New List(Of Listing) From {RFIDAntzRoot}}, Formatting.Indented)

                    Using client = New HttpClient()
                        ' Add Accept header for JSON format.
                        client.DefaultRequestHeaders.Accept.Clear()
                        client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                        client.DefaultRequestHeaders.Add("x-api-key", RFIDAntzAPIKey)
                        RFIDAntzURL = RFIDAntzAPIURL + "SalesReturn"

                        ' Assign Json String into StringContent and specify content type.
                        Dim content As New StringContent(TranJson, System.Text.Encoding.UTF8, "application/json")

                        ' Api post
                        RFIDAntzResult = client.PostAsync(RFIDAntzURL, content).GetAwaiter.GetResult.Content.ReadAsStringAsync.GetAwaiter.GetResult
                        ' The blocking waits make the post synchronous, and the body is read and
                        ' parsed whatever the HTTP status code.
                        Dim data As ApiResponse = Newtonsoft.Json.JsonConvert.DeserializeObject(Of ApiResponse)(RFIDAntzResult)
                        If data IsNot Nothing Then
                            ' Only the first responseDetail entry decides SUCCESS or FAILED; a
                            ' null response or empty detail list leaves the sales row unchanged,
                            ' though the task log below is still written.
                            If data.responseDetail.Any Then
                                If data.responseDetail(0).success Then
                                    ' Arguments are serial, document number, status, raw response,
                                    ' sent JSON, today's date, start time and end time.
                                    UpdateAcRFIDAntzSerialSalesM(CurrentItem, dr("DocumentNo").ToString(), "SUCCESS", RFIDAntzResult, TranJson, Date.Now.Date, startDateTime, Date.Now)
                                Else
                                    UpdateAcRFIDAntzSerialSalesM(CurrentItem, dr("DocumentNo").ToString(), "FAILED", RFIDAntzResult, TranJson, Date.Now.Date, startDateTime, Date.Now)
                                End If
                            End If
                        End If
                    End Using

                    ' Add result into RFIDAntz Log table
                    AddToTaskLog(CurrentOperation, RFIDAntzURL, CurrentItem, String.Empty, RFIDAntzResult, TranJson)

                Catch ex As Exception
                    ' Any exception marks the whole run Failed, but the loop continues with the
                    ' next row.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)

                    ' Update Sync Status into table AcRFIDAntzSerialSalesM
                    UpdateAcRFIDAntzSerialSalesM(CurrentItem, dr("DocumentNo").ToString(), "FAILED", RFIDAntzResult, TranJson, Date.Now.Date, startDateTime, Date.Now)

                    ' Add result into RFIDAntz Log table
                    AddToTaskLog(CurrentOperation, RFIDAntzURL, CurrentItem, ex.Message, RFIDAntzResult, TranJson)
                End Try

            Next

        Else
            ' Add result into RFIDAntz Log table
            AddToTaskLog(CurrentOperation, RFIDAntzURL, Items.Count, String.Empty, "No data to process.", TranJson)
        End If
    End Sub

    ''' <summary>
    ''' Shape of one warehouse entry in the request body.
    ''' </summary>
    Public Class Listing
        Public Property WarehouseCode As String
        Public Property Serials As List(Of String)
    End Class

    ''' <summary>
    ''' Top-level request object; its property is serialized as the "Listing" key.
    ''' </summary>
    Public Class RootObject
        Public Property Listing As List(Of Listing)
    End Class
End Class
