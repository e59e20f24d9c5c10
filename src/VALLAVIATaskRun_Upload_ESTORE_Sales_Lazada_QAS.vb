' Uploads ready e-store orders to a SOAP order-sync service, one call per order, and records each
' outcome. DoSyncData shows progress and hands off to DoUploadSales_Lazada, which reads the ready
' header rows through CaringSAPManager, fetches each order's lines, fills the generated order
' types and sends them with Basic credentials. Each returned message record is stored, and the
' type of the last one decides whether the order's sync status is written as SUCCESS or FAILED,
' with a JSON copy of the request kept alongside. ToDataTable is a separate reflection helper that
' turns a list into a DataTable.
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Text
Imports System.Web.Services.Protocols
Imports System.Net

Public Class CARSAPTaskRun_Upload_ESTORE_Sales_Lazada_QAS
    Inherits CARSAPTaskBase

    Dim myConnection As SqlConnection = New SqlConnection

#Region "ProcessObject"

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_ESTORE_SALES_LAZADA_QAS
    End Sub

    ''' <summary>
    ''' The base DoSyncData runs first, then the label is set and logged, and DoEvents lets the form
    ''' repaint before the long upload loop blocks the UI thread.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        lblProgress.Text = String.Format("Processing for Lazada Orders...")
        DoAddLog(lblProgress.Text)
        Application.DoEvents()

        DoUploadSales_Lazada()
    End Sub

    ''' <summary>
    ''' One column is built per public instance property and one row per item, with values taken in
    ''' the same property order so each lands in its own column.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim tb As New DataTable(GetType(T).Name)
        Dim props As Reflection.PropertyInfo() = GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        For Each prop As Reflection.PropertyInfo In props
            ' DataColumn does not accept Nullable(Of X) as a type, so a property such as
            ' Nullable(Of Integer) gets an Integer column instead.
            Dim propType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            ' Quantity is forced to a Decimal column whatever its property type, so a string
            ' property such as "2.5" is converted to 2.5 when the row is added.
            If prop.Name = "Quantity" Then
                tb.Columns.Add(prop.Name, GetType(Decimal))
            Else
                tb.Columns.Add(prop.Name, propType)
            End If
        Next
        For Each item As T In items
            Dim values As Object() = New Object(props.Length - 1) {}
            For i As Integer = 0 To props.Length - 1
                values(i) = props(i).GetValue(item, Nothing)
            Next
            tb.Rows.Add(values)
        Next
        Return tb
    End Function

    ''' <summary>
    ''' Uploads every header row the manager returns, one SOAP call per order. An exception before
    ''' the inner Try, such as a header or line value that will not convert, goes to the per-row
    ''' Catch, which marks that order FAILED and goes on to the next.
    ''' </summary>
    Private Sub DoUploadSales_Lazada()
        ' One timestamp for the whole run, passed to every AddToTaskLog call so all orders of this
        ' run share it.
        Dim LogDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim RecordCount As Integer = 0
        Dim AcCARLazadaSalesMID As String = String.Empty
        Dim AcLocationID As String = String.Empty
        Dim AcLazadaStoreID As String = String.Empty
        Dim OrderDate As Date = New Date(1899, 1, 1)
        Dim LZD_OrderId As String = String.Empty
        Try
            Dim VALLAVIAManager As CaringSAPManager
            VALLAVIAManager = New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim dtHeader As DataTable = Nothing
            Dim ErrMsg As String = String.Empty
            If VALLAVIAManager.DoGetLazadaSalesReadyUploadHeader(dtHeader, ErrMsg) Then
                dtHeader.TableName = "AcCARLazadaSalesM"
                ' The bar's maximum is the header count, and it advances once a row's keys have
                ' been read, so rows that fail later still move it.
                Dim RecordMaxCnts As Integer = dtHeader.Rows.Count
                Dim RecordCurCnts As Integer = 0
                pbarMaster.Properties.Maximum = RecordMaxCnts
                pbarMaster.Position = 0

                For Each dr1_m As DataRow In dtHeader.Rows
                    Try
                    AcCARLazadaSalesMID = dr1_m.Item("AcCARLazadaSalesMID").ToString
                    AcLocationID = dr1_m.Item("AcLocationID").ToString
                    AcLazadaStoreID = dr1_m.Item("AcLazadaStoreID").ToString
                    OrderDate = Convert.ToDateTime(dr1_m.Item("OrderDate"))
                    LZD_OrderId = dr1_m.Item("LZD_OrderId").ToString
                    RecordCount += 1
                    RecordCurCnts += 1
                    pbarMaster.Position += 1
                    ' "n0" adds group separators from the current culture, for example 1234 shows
                    ' as "1,234".
                    lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}, Store: {3}] [{4}/{5} Records]", LZD_OrderId, OrderDate.ToString("yyyy-MM-dd"), AcLocationID, AcLazadaStoreID, RecordCurCnts.ToString("n0"), RecordMaxCnts.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    Dim dsDetails As DataSet = Nothing
                    ' When no details come back for an order, it is skipped without any status
                    ' update or task-log entry.
                    If VALLAVIAManager.DoGetLazadaSalesReadyUploadDetails(AcCARLazadaSalesMID, dsDetails) Then
                        dsDetails.Tables(0).TableName = "AcCARLazadaSalesD"
                        Dim dtDetails As DataTable = dsDetails.Tables(0).Copy

                        Dim list As New List(Of WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem)
                        ' An empty filter keeps every row, and the sort follows the ItemNo
                        ' column's own type, so a text column puts "10" before "2".
                        For Each dr1_d As DataRow In dtDetails.Select("", "ItemNo")
                            Dim s As New WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem
                            s.ItemNo = dr1_d("ItemNo").ToString
                            s.ArticleCode = dr1_d("AcStockID").ToString
                            s.UOM = dr1_d("AcStockUOMID").ToString
                            ' Unlike the amount fields, Quantity is not fixed to two decimals; its
                            ' scale follows the source value, so 2.500 is sent as "2.500".
                            s.Quantity = CStr(Convert.ToDecimal(dr1_d("Quantity")))
                            s.Site = dr1_d("AcLocationID").ToString
                            ' "F2" gives exactly two decimals in the current culture, for example
                            ' 12.3 becomes "12.30" and 1234.567 becomes "1234.57".
                            s.TotalBeforeDiscount = Convert.ToDecimal(dr1_d("TotalBeforeDiscount")).ToString("F2")
                            s.TotalAfterDiscount = Convert.ToDecimal(dr1_d("TotalAfterDiscount")).ToString("F2")
                            s.TaxAmount = Convert.ToDecimal(dr1_d("TaxAmount")).ToString("F2")
                            s.TaxCode = dr1_d("AcTaxID").ToString
                            s.CancelReason = dr1_d("CancelReason").ToString
                            list.Add(s)
                        Next

                        Dim o As New WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER
                        Dim r As New WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORD
                        Dim rh As New WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeader
                        rh.Operation = dr1_m("Operation").ToString
                        rh.Customer = dr1_m("AcCustomerID").ToString
                        rh.Reference = dr1_m("Reference").ToString
                        ' Only the date part is sent, as eight digits; the time of day is dropped.
                        rh.OrderDateTime = Convert.ToDateTime(dr1_m("OrderDateTime")).ToString("yyyyMMdd")
                        rh.HeaderDiscount = Convert.ToDecimal(dr1_m("HeaderDiscount")).ToString("F2")
                        rh.ShippingFee = Convert.ToDecimal(dr1_m("ShippingFee")).ToString("F2")
                        rh.CommissionAmount = Convert.ToDecimal(dr1_m("CommissionAmount")).ToString("F2")
                        rh.Courier = dr1_m("Courier").ToString
                        rh.CourierTracking = dr1_m("CourierTracking").ToString
                        With r
                            .Header = rh
                            ' With no lines, Item stays Nothing, and NullValueHandling.Ignore then
                            ' leaves it out of the JSON.
                            If list.Count > 0 Then .Item = list.ToArray
                        End With
                        o.RECORD = r

                        ' The JSON is only stored with the sync status; the SOAP call below sends
                        ' the object o itself.
                        Dim json As String = JsonConvert.SerializeObject(o, New Newtonsoft.Json.JsonSerializerSettings() With {
                                .NullValueHandling = NullValueHandling.Ignore,
                                .MissingMemberHandling = MissingMemberHandling.Ignore,
                                .StringEscapeHandling = StringEscapeHandling.Default,
                                .Formatting = Formatting.Indented
                            })

                        Dim ws As WelviDex_QAS_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService = New WelviDex_QAS_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService()
                        Dim wsresults As WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord() = Nothing

                        Dim msg As WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord = New WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord
                        Dim msgResponse As New StringBuilder
                        Try
                            Dim UserCredentials As CredentialCache = New CredentialCache
                            Dim wsCredentials As NetworkCredential = New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                            Dim wsUri As String = ServiceUrl
                            ' CredentialCache hands these credentials out only for requests whose
                            ' URI matches ServiceUrl and that are challenged with the Basic
                            ' scheme.
                            UserCredentials.Add(New Uri(wsUri), "Basic", wsCredentials)
                            ws.Credentials = UserCredentials
                            ws.SoapVersion = SoapProtocolVersion.Soap11
                            wsresults = ws.SI_ECOMM_ORDER_SYNC_OUT(o)
                            msgResponse = New StringBuilder

                            ' A Nothing result throws here and goes to the inner Catch, which
                            ' marks the order FAILED.
                            If wsresults.Length > 0 Then
                                Dim i As Integer = 0
                                For Each msgRecord In wsresults
                                    msg = msgRecord
                                    msgResponse.AppendLine(String.Format("msgTy: {0}", msgRecord.msgTy))
                                    msgResponse.AppendLine(String.Format("msgNo: {0}", msgRecord.msgNo))
                                    msgResponse.AppendLine(String.Format("msgId: {0}", msgRecord.msgId))
                                    msgResponse.AppendLine(String.Format("message: {0}", msgRecord.message))
                                    msgResponse.AppendLine(String.Format("messageV1: {0}", msgRecord.messageV1))
                                    msgResponse.AppendLine(String.Format("messageV2: {0}", msgRecord.messageV2))
                                    msgResponse.AppendLine(String.Format("messageV3: {0}", msgRecord.messageV3))
                                    msgResponse.AppendLine(String.Format("messageV4: {0}", msgRecord.messageV4))
                                    msgResponse.AppendLine(String.Format("{0}{0}", vbNewLine))
                                    i += 1
                                    ' Each response record is saved with its position i, starting
                                    ' at 1, so several messages for one order keep their order.
                                    VALLAVIAManager.DoSaveToDatabase_Add_Lazada_Sales_WebService_Response(AcCARLazadaSalesMID, i, msg.msgTy, msg.msgNo, msg.msgId, msg.message, msg.messageV1, msg.messageV2, msg.messageV3, msg.messageV4)

                                Next
                            Else
                                msgResponse.AppendLine("No response message was returned.")
                            End If

                            ' msg holds only the last record of the loop, so an earlier "S"
                            ' followed by an error counts as a failure. When no records come back,
                            ' msg stays the record created above.
                            If msg.msgTy = "S" Then
                                VALLAVIAManager.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(AcCARLazadaSalesMID, Now, SyncStartDate, Now, "SUCCESS", String.Empty, SyncTriggerMethod.ToString, SyncBy,
                                    msg.msgTy, msgResponse.ToString, wsresults.Count, msg.msgTy, msg.msgNo, msg.msgId, msg.message, msg.messageV1, msg.messageV2, msg.messageV3, msg.messageV4, json)
                                AddToTaskLog(LogDateTime, RecordCount, LZD_OrderId, 1, 1, 0, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", AcLocationID, AcLazadaStoreID, OrderDate.ToString("yyyy-MM-dd"), LZD_OrderId), msgResponse.ToString)
                            Else
                                VALLAVIAManager.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(AcCARLazadaSalesMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString, SyncBy,
                                    msg.msgTy, msgResponse.ToString, wsresults.Count, msg.msgTy, msg.msgNo, msg.msgId, msg.message, msg.messageV1, msg.messageV2, msg.messageV3, msg.messageV4, json)
                                AddToTaskLog(LogDateTime, RecordCount, LZD_OrderId, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", AcLocationID, AcLazadaStoreID, OrderDate.ToString("yyyy-MM-dd"), LZD_OrderId), msgResponse.ToString)
                            End If

                        Catch ex As Exception
                            DoAddLog(String.Format("Error:{0}", ex.Message))
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))
                            ' The response count is 0 here, and msg.msgTy may still carry a value
                            ' from a call that failed partway through.
                            VALLAVIAManager.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(AcCARLazadaSalesMID, Now, SyncStartDate, Now, "FAILED", ex.Message, SyncTriggerMethod.ToString, SyncBy, msg.msgTy, msgResponse.ToString, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, json)
                            ' The error is also stored as a single type "E" response record, with
                            ' the order's IDs placed in the four value slots.
                            VALLAVIAManager.DoSaveToDatabase_Add_Lazada_Sales_WebService_Response(AcCARLazadaSalesMID, 1, "E", String.Empty, String.Empty, ex.Message, AcCARLazadaSalesMID, LZD_OrderId, AcLocationID, AcLazadaStoreID)
                            AddToTaskLog(LogDateTime, RecordCount, LZD_OrderId, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3};{4}{4}Error:{4}{5}", AcLocationID, AcLazadaStoreID, OrderDate.ToString("yyyy-MM-dd"), LZD_OrderId, vbNewLine, ex.Message), ex.Message)
                        End Try
                    End If
                    Catch exRow As Exception
                        DoAddLog(String.Format("Error:{0}", exRow.Message))
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine(String.Format("Error:{0}", exRow.Message))
                        VALLAVIAManager.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(AcCARLazadaSalesMID, Now, SyncStartDate, Now, "FAILED", exRow.Message, SyncTriggerMethod.ToString, SyncBy, String.Empty, String.Empty, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        ' The order ID is read from the row again because LZD_OrderId may still
                        ' hold the previous order's value if this row failed before it was
                        ' assigned.
                        AddToTaskLog(LogDateTime, RecordCount, dr1_m.Item("LZD_OrderId").ToString, 1, 0, 1, String.Format("Location:{0};Store:{1};Order ID:{2};{3}{3}Error:{3}{4}", AcLocationID, AcLazadaStoreID, dr1_m.Item("LZD_OrderId").ToString, vbNewLine, exRow.Message), exRow.Message)
                    End Try
                Next
                lblProgress.Text = "Process completed."
            Else
                ' The header query returned False, so ErrMsg from the manager is added to the
                ' error log and no order is processed.
                lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to retrieve Lazada Sales Header.")
                SyncErrorLog.AppendLine(ErrMsg)
                Application.DoEvents()
            End If

            Application.DoEvents()

        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            ' AcLocationID holds the last row that assigned it, or is empty when no row got that
            ' far.
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", AcLocationID))
            Application.DoEvents()
        End Try
    End Sub

#End Region

End Class
