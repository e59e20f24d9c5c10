' Sends each sales order that the database reports as ready to a SOAP order-sync web service, one
' order at a time, and records the outcome of each. DoSyncData runs the base step, then calls
' DoUploadSales_Shopee. That method reads the header rows and loads each order's detail lines. It
' builds the request from header and items, sends it with the base class's service credentials,
' and writes the returned messages, a SUCCESS or FAILED status and a task-log entry through
' CaringSAPManager. Failures inside one order are caught within the loop, so later orders still
' run. ToDataTable is a separate reflection helper that turns a typed list into a DataTable.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports DevExpress.Office.CustomMarkerShapes
Imports Newtonsoft.Json
Imports System.Reflection
Imports System.Text
Imports System.Globalization
Imports DevExpress.XtraRichEdit.Layout
Imports DevExpress.Office.History
Imports sap_ws = ValbeRo.WelviDex_QAS_ESTORE_Sales_Upload
Imports DevExpress.Utils.Taskbar


Public Class CARSAPTaskRun_Upload_ESTORE_Sales_Shopee_QAS
    Inherits CARSAPTaskBase

    Dim myConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' Adds nothing to the base run; the work specific to this task is in the DoSyncData override
    ''' below.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Sets the task's enum value once, on construction, through the inherited AcCARSAPTaskMID
        ' property.
        Me.AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_ESTORE_SALES_SHOPEE_QAS
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        Me.lblProgress.Text = String.Format("Processing for Shopee Orders...")
        Me.DoAddLog(Me.lblProgress.Text)
        ' DoEvents lets the label repaint before the upload runs, because the upload is
        ' synchronous on this thread.
        Application.DoEvents()
        Me.DoUploadSales_Shopee()
    End Sub

    ''' <summary>
    ''' Builds one column per public instance property and one row per item. Row values are filled
    ''' by the same index into Props, so each value lands in the column made for that property. For
    ''' a Nullable(Of X) property the column type is X, because DataTable columns cannot be
    ''' Nullable.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dataTable As New DataTable(GetType(T).Name)
        'Get all the properties
        Dim Props As PropertyInfo() = GetType(T).GetProperties(BindingFlags.[Public] Or BindingFlags.Instance)
        For Each prop As PropertyInfo In Props
            'Setting column names as Property names
            Dim propType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            ' A property named Quantity always gets a Decimal column, whatever its declared type.
            ' The DataTable converts the value when the row is added, so text such as "2.5" is
            ' stored as 2.5, and text that cannot convert makes Rows.Add throw.
            If prop.Name = "Quantity" Then
                dataTable.Columns.Add(prop.Name, GetType(System.Decimal))
            Else
                dataTable.Columns.Add(prop.Name, propType)
            End If
        Next
        For Each item As T In items
            Dim values(Props.Length - 1) As Object
            For i As Integer = 0 To Props.Length - 1
                'inserting property values to datatable rows
                values(i) = Props(i).GetValue(item, Nothing)
            Next
            dataTable.Rows.Add(values)
        Next
        Return dataTable
    End Function

    ''' <summary>
    ''' Takes the run's start time once, so every task-log entry written in this run shares the same
    ''' start stamp.
    ''' </summary>
    Private Sub DoUploadSales_Shopee()
        Dim sStartDateTime As String = DateAndTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim iLogCount As Integer = 0
        Dim sDOCID As String = String.Empty
        ' These order fields are declared outside the Try so that both Catch blocks can report the
        ' order being processed. They are refilled at the top of each row.
        Dim sLocationID As String = String.Empty
        Dim sStoreID As String = String.Empty
        Dim sOrderDate As Date = New Date(1899, 1, 1)
        Dim sOrderID As String = String.Empty

        Try
            Dim md As New CaringSAPManager(Me.myDBConnection.DBConnectionString)
            Dim dt As DataTable = Nothing
            Dim sResult As String = String.Empty
            ' When the header query fails, sResult carries the reason, which the Else branch
            ' appends to SyncErrorLog before leaving without processing any order.
            If md.DoGetShopeeSalesReadyUploadHeader(dt, sResult) Then
                dt.TableName = "AcCARShopeeSalesM"
                Dim iTotalCount As Integer = dt.Rows.Count
                Dim iCount As Integer = 0

                ' The bar's maximum is the order count, and the bar is advanced once per order
                ' before that order is sent. With three orders it reads 1, 2, 3.
                Me.pbarMaster.Properties.Maximum = iTotalCount
                Me.pbarMaster.Position = 0

                For Each dr As DataRow In dt.Rows
                    Try
                    sDOCID = dr("AcCARShopeeSalesMID").ToString
                    sLocationID = dr("AcLocationID").ToString
                    sStoreID = dr("AcShopeeStoreID").ToString
                    sOrderDate = Convert.ToDateTime(dr("OrderDate"))
                    sOrderID = dr("SHP_OrderSN").ToString
                    ' Counts header rows, so each order's task log entry has its own number.
                    iLogCount += 1
                    iCount += 1
                    Me.pbarMaster.Position += 1
                    Me.lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}, Store: {3}] [{4}/{5} Records]", sOrderID, sOrderDate.ToString("yyyy-MM-dd"), sLocationID, sStoreID, iCount.ToString("n0"), iTotalCount.ToString("n0"))

                    Me.DoAddLog(Me.lblProgress.Text)
                    Application.DoEvents()

                    Dim ds As DataSet = Nothing
                    ' If the details cannot be read, the order gets no status update and is left
                    ' as it was; the failure goes to the error log and the task log.
                    If md.DoGetShopeeSalesReadyUploadDetails(sDOCID, ds) Then
                        ' The copy gives the loop its own table to sort and read. The name is set
                        ' only for identification.
                        ds.Tables(0).TableName = "AcCARShopeeSalesD"
                        Dim dt_detail As DataTable = ds.Tables(0).Copy
                        Dim sMsgIn As String = String.Empty
                        Dim response As New sap_ws.DT_ECOMM_ORDER_RESPONSERecord
                        Dim sb_msg = New StringBuilder

                        ' A failure here is recorded against this order only, and the loop goes on
                        ' to the next order. Errors outside this block go to the per-row Catch,
                        ' which also fails only this order.
                        Try

                        Dim dt_items = New List(Of sap_ws.DT_ECOMM_ORDERRECORDItem)
                        With dt_detail
                            ' An empty filter with sort "ItemNo" returns every detail row, ordered
                            ' by ItemNo, so items are sent in that order.
                            For Each dr_detail As DataRow In .Select("", "ItemNo")
                                Dim sdata = New sap_ws.DT_ECOMM_ORDERRECORDItem
                                sdata.ItemNo = dr_detail.Item("ItemNo").ToString
                                sdata.ArticleCode = dr_detail.Item("AcStockID").ToString
                                sdata.UOM = dr_detail.Item("AcStockUOMID").ToString
                                ' All numbers are formatted with the invariant culture, so the
                                ' decimal separator is always "." whatever the machine's settings.
                                ' Quantity keeps its own precision, while amounts use "F2": a
                                ' quantity of 3 becomes "3" and an amount of 12.5 becomes "12.50".
                                ' A DBNull in any of these fields makes Convert.ToDecimal throw,
                                ' which the inner Catch records as a failed order.
                                sdata.Quantity = Convert.ToDecimal(dr_detail.Item("Quantity")).ToString(CultureInfo.InvariantCulture)
                                sdata.Site = dr_detail.Item("AcLocationID").ToString
                                sdata.TotalBeforeDiscount = Convert.ToDecimal(dr_detail.Item("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                sdata.TotalAfterDiscount = Convert.ToDecimal(dr_detail.Item("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                sdata.TaxAmount = Convert.ToDecimal(dr_detail.Item("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture)
                                sdata.TaxCode = dr_detail.Item("AcTaxID").ToString
                                sdata.CancelReason = dr_detail.Item("CancelReason").ToString
                                dt_items.Add(sdata)
                            Next
                        End With


                        Dim microgt = New sap_ws.DT_ECOMM_ORDER
                        Dim micreg = New sap_ws.DT_ECOMM_ORDERRECORD

                        Dim headerg = New sap_ws.DT_ECOMM_ORDERRECORDHeader
                        With dr
                            headerg.Operation = .Item("Operation").ToString
                            headerg.Customer = .Item("AcCustomerID").ToString
                            headerg.Reference = .Item("Reference").ToString
                            ' Only the date part is sent, as eight digits; any time of day in
                            ' OrderDateTime is dropped.
                            headerg.OrderDateTime = Convert.ToDateTime(.Item("OrderDateTime")).ToString("yyyyMMdd")
                            headerg.HeaderDiscount = Convert.ToDecimal(.Item("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            headerg.ShippingFee = Convert.ToDecimal(.Item("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                            headerg.CommissionAmount = Convert.ToDecimal(.Item("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            headerg.Courier = .Item("Courier").ToString
                            headerg.CourierTracking = .Item("CourierTracking").ToString
                        End With

                        With micreg
                            .Header = headerg
                            ' With no detail rows, Item stays unset. The JSON copy then leaves it
                            ' out because of NullValueHandling.Ignore.
                            If dt_items.Count > 0 Then
                                .Item = dt_items.ToArray
                            End If
                        End With

                        microgt.RECORD = micreg

                        ' The JSON text is not what goes to the service; the SOAP proxy serializes
                        ' microgt itself. sMsgIn is kept only so it can be stored with the sync
                        ' status as a readable copy of the request.
                        Dim jSetting As New JsonSerializerSettings
                        jSetting.NullValueHandling = NullValueHandling.Ignore
                        jSetting.MissingMemberHandling = MissingMemberHandling.Ignore
                        jSetting.StringEscapeHandling = StringEscapeHandling.Default
                        jSetting.Formatting = Formatting.Indented

                        sMsgIn = JsonConvert.SerializeObject(microgt, jSetting)

                        Dim sapSvc = New sap_ws.SI_ECOMM_ORDER_SYNC_OUTService()
                        Dim results As sap_ws.DT_ECOMM_ORDER_RESPONSERecord() = Nothing

                            ' The CredentialCache supplies the Basic credentials only for requests
                            ' whose URI falls under ServiceUrl.
                            Dim networkCredentials As New System.Net.CredentialCache()
                            Dim networkCredential As New System.Net.NetworkCredential(Me.ServiceUsername, Me.ServicePassword_Decrypted)
                            Dim webUrl As String = Me.ServiceUrl

                            networkCredentials.Add(New Uri(webUrl), "Basic", networkCredential)
                            sapSvc.Credentials = networkCredentials
                            sapSvc.SoapVersion = SoapProtocolVersion.Soap11

                            ' A blocking call; the progress label does not update until the
                            ' service answers or throws.
                            results = sapSvc.SI_ECOMM_ORDER_SYNC_OUT(microgt)
                            sb_msg = New StringBuilder

                            ' Each returned record is appended to the text summary and also saved
                            ' as its own response row, numbered 1, 2, 3 in the order the service
                            ' returned them.
                            If results.Length > 0 Then
                                Dim iCount_msg As Integer = 0
                                For Each result As sap_ws.DT_ECOMM_ORDER_RESPONSERecord In results
                                    response = result
                                    sb_msg.AppendLine(String.Format("msgTy: {0}", result.msgTy))
                                    sb_msg.AppendLine(String.Format("msgNo: {0}", result.msgNo))
                                    sb_msg.AppendLine(String.Format("msgId: {0}", result.msgId))
                                    sb_msg.AppendLine(String.Format("message: {0}", result.message))
                                    sb_msg.AppendLine(String.Format("messageV1: {0}", result.messageV1))
                                    sb_msg.AppendLine(String.Format("messageV2: {0}", result.messageV2))
                                    sb_msg.AppendLine(String.Format("messageV3: {0}", result.messageV3))
                                    sb_msg.AppendLine(String.Format("messageV4: {0}", result.messageV4))
                                    sb_msg.AppendLine(String.Format("{0}{0}", vbCrLf))

                                    iCount_msg += 1
                                    md.DoSaveToDatabase_Add_Shopee_Sales_WebService_Response(sDOCID, iCount_msg, response.msgTy, response.msgNo, response.msgId, response.message, response.messageV1, response.messageV2, response.messageV3, response.messageV4)
                                Next
                            Else
                                sb_msg.AppendLine("No response message was returned.")
                            End If
                            ' The response variable is overwritten on each pass of the loop, so
                            ' success depends only on the last record's msgTy. Records E then S
                            ' give SUCCESS, and S then W give FAILED. With an empty array, the
                            ' record created before the call decides the outcome.
                            If response.msgTy = "S" Then
                                md.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(sDOCID, Date.Now, Me.SyncStartDate, Date.Now,
                                                                                    "SUCCESS", String.Empty,
                                                                                    Me.SyncTriggerMethod.ToString, Me.SyncBy,
                                                                                    response.msgTy, sb_msg.ToString, results.Count,
                                                                                    response.msgTy, response.msgNo, response.msgId, response.message,
                                                                                    response.messageV1, response.messageV2, response.messageV3, response.messageV4, sMsgIn)
                                ' The counts passed are 1,1,0 here and 1,0,1 in every failure
                                ' path, so each order adds exactly one entry, marked as either
                                ' succeeded or failed.
                                Me.AddToTaskLog(sStartDateTime, iLogCount, sOrderID, 1, 1, 0, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", sLocationID, sStoreID, sOrderDate.ToString("yyyy-MM-dd"), sOrderID), sb_msg.ToString)

                            Else
                                md.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(sDOCID, Date.Now, Me.SyncStartDate, Date.Now,
                                                                                    "FAILED", "Web Service error",
                                                                                    Me.SyncTriggerMethod.ToString, Me.SyncBy,
                                                                                    response.msgTy, sb_msg.ToString, results.Count,
                                                                                    response.msgTy, response.msgNo, response.msgId, response.message,
                                                                                    response.messageV1, response.messageV2, response.messageV3, response.messageV4, sMsgIn)
                                Me.AddToTaskLog(sStartDateTime, iLogCount, sOrderID, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", sLocationID, sStoreID, sOrderDate.ToString("yyyy-MM-dd"), sOrderID), sb_msg.ToString)
                            End If

                        Catch ex As Exception
                            ' Handles exceptions raised while building, sending or recording this
                            ' order. The status row is set to FAILED with the exception text and a
                            ' response count of 0. A response row of type "E" is added with number
                            ' 1, and its four message-variable fields hold the document id, order
                            ' id, location and store. sMsgIn is still empty if the failure came
                            ' before serialization.
                            Me.DoAddLog(String.Format("Error:{0}", ex.Message))
                            Me.SyncErrorLog.AppendLine(Me.lblProgress.Text)
                            Me.SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))
                            md.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(sDOCID, Date.Now, Me.SyncStartDate, Date.Now,
                                                                                "FAILED", ex.Message,
                                                                                Me.SyncTriggerMethod.ToString, Me.SyncBy,
                                                                                response.msgTy, sb_msg.ToString, 0,
                                                                                String.Empty, String.Empty, String.Empty, String.Empty,
                                                                                String.Empty, String.Empty, String.Empty, String.Empty, sMsgIn)
                            md.DoSaveToDatabase_Add_Shopee_Sales_WebService_Response(sDOCID, 1, "E", String.Empty, String.Empty, ex.Message,
                                                                                    sDOCID, sOrderID, sLocationID, sStoreID)
                            Me.AddToTaskLog(sStartDateTime, iLogCount, sOrderID, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3};{4}{4}Error:{4}{5}", sLocationID, sStoreID, sOrderDate.ToString("yyyy-MM-dd"), sOrderID, vbCrLf, ex.Message), ex.Message)
                        End Try
                    Else
                        ' The order is skipped without any status change, so it stays in whatever
                        ' state the header query selects and can be picked up again on a later
                        ' run.
                        Me.DoAddLog(String.Format("Unable to retrieve Shopee Sales Details for Order ID: {0}", sOrderID))
                        Me.SyncErrorLog.AppendLine(Me.lblProgress.Text)
                        Me.SyncErrorLog.AppendLine("Unable to retrieve Shopee Sales Details.")
                        Me.AddToTaskLog(sStartDateTime, iLogCount, sOrderID, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", sLocationID, sStoreID, sOrderDate.ToString("yyyy-MM-dd"), sOrderID), "Unable to retrieve Shopee Sales Details.")
                    End If
                    Catch exRow As Exception
                        ' Catches errors outside the inner Try, such as a header field that cannot
                        ' be converted. The status update carries no response fields and no
                        ' request text. The order id is read again from dr because sOrderID may
                        ' not have been refreshed for this row. If this handler throws, control
                        ' falls to the outer Catch and the whole run ends.
                        Me.DoAddLog(String.Format("Error:{0}", exRow.Message))
                        Me.SyncErrorLog.AppendLine(Me.lblProgress.Text)
                        Me.SyncErrorLog.AppendLine(String.Format("Error:{0}", exRow.Message))
                        md.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(sDOCID, Date.Now, Me.SyncStartDate, Date.Now, "FAILED", exRow.Message, Me.SyncTriggerMethod.ToString, Me.SyncBy, String.Empty, String.Empty, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        Me.AddToTaskLog(sStartDateTime, iLogCount, dr("SHP_OrderSN").ToString, 1, 0, 1, String.Format("Location:{0};Store:{1};Order ID:{2};{3}{3}Error:{3}{4}", sLocationID, sStoreID, dr("SHP_OrderSN").ToString, vbCrLf, exRow.Message), exRow.Message)
                    End Try
                Next
            Else
                ' A failed header query ends the run at this point, and the completion text below
                ' is never shown.
                Me.lblProgress.Text = "Process completed with errors."
                Me.SyncErrorLog.AppendLine("Unable to retrieve Shopee Sales Header.")
                Me.SyncErrorLog.AppendLine(sResult)
                Application.DoEvents()
                Exit Sub
            End If
            Me.lblProgress.Text = "Process completed."
            Application.DoEvents()
        Catch ex As Exception
            ' Reached only when something outside the per-row handlers throws. The remaining
            ' orders are not attempted, and the location logged is that of the last order read.
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncErrorLog.AppendLine(String.Format("Location ID: {0}", sLocationID))
            Application.DoEvents()
            Exit Sub
        End Try
    End Sub

End Class
