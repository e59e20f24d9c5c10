' Uploads marketplace sales orders that are marked ready to a SOAP order web service, one order
' per call, and records what happened to each. DoSyncData shows progress and calls
' DoUploadSales_Shopee. That method reads the ready headers through CaringSAPManager and fetches
' each order's detail rows. It builds a DT_ECOMM_ORDER from them, sends it with Basic credentials,
' and writes the response lines and a SUCCESS or FAILED status back through the same manager.
' Nested Try blocks keep a failure inside its own order, while SyncErrorLog, the task log and the
' progress controls from the base class collect the run's messages.
Imports System.Data.SqlClient
Imports System.Globalization

Public Class CARSAPTaskRun_Upload_ESTORE_Sales_Shopee_PROD
    Inherits CARSAPTaskBase

    Dim myConnection As New SqlConnection
    ''' <summary>
    ''' Adds nothing of its own; the base class runs the task with the given trigger method.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As CARSAPTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Only sets the inherited task identifier, so this class is tied to the
    ''' CARING_UPLOAD_ESTORE_SALES_SHOPEE_PROD task entry.
    ''' </summary>
    Public Sub New()

        ' Set the Current Task ID
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_ESTORE_SALES_SHOPEE_PROD

    End Sub

    ''' <summary>
    ''' Runs the base class's sync step first, then the upload. Application.DoEvents lets the label
    ''' repaint before the long, UI-blocking loop starts.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        lblProgress.Text = String.Format("Processing for Shopee Orders...")
        DoAddLog(lblProgress.Text)
        Application.DoEvents()
        DoUploadSales_Shopee()

    End Sub


    ''' <summary>
    ''' Builds a DataTable named after T, with one column per public instance property in
    ''' GetProperties order, then adds one row per item with its values in that same order, so
    ''' columns and values stay aligned. An empty list gives a table with columns and no rows.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dataTable As New DataTable(GetType(T).Name)
        Dim Props As Reflection.PropertyInfo() = GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        For Each prop As Reflection.PropertyInfo In Props
            Dim colType As Type = prop.PropertyType
            ' DataTable columns cannot be typed as Nullable(Of X), so a property such as
            ' Nullable(Of Integer) is given a column of its underlying Integer type.
            If (colType.IsGenericType) AndAlso (colType.GetGenericTypeDefinition() = GetType(Nullable(Of ))) Then colType = colType.GetGenericArguments()(0)
            ' A property named Quantity always gets a Decimal column, whatever the property's own
            ' type is.
            If prop.Name = "Quantity" Then
                dataTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(prop.Name, colType)
            End If
        Next
        For Each item As T In items
            Dim values(Props.Length - 1) As Object
            For i As Integer = 0 To Props.Length - 1
                values(i) = Props(i).GetValue(item, Nothing)
            Next
            dataTable.Rows.Add(values)
        Next
        Return dataTable
    End Function


    ''' <summary>
    ''' Processes every ready header in turn. Each order goes through these steps: read the header
    ''' fields, fetch the detail rows, build the request, call the service, save each response
    ''' record, then save one status row and one task-log entry. The tmp variables live outside the
    ''' loop so that the catch blocks can still report the order being worked on.
    ''' </summary>
    Private Sub DoUploadSales_Shopee()

        ' Taken once per run and passed to every AddToTaskLog call, so all log entries from one
        ' run share the same start time.
        Dim NowStartTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim TotalSyncRecords As Integer = 0

        Dim tmpAcCARShopeeSalesMID As String = String.Empty
        Dim tmpAcLocationID As String = String.Empty
        Dim tmpAcShopeeStoreID As String = String.Empty
        Dim tmpOrderDate As Date = New Date(1899, 1, 1)
        Dim tmpSHP_OrderSN As String = String.Empty


        Try

            Dim myCaringSAPManager As CaringSAPManager
            myCaringSAPManager = New CaringSAPManager(myDBConnection.DBConnectionString)

            ' Start retrieving Sales *Header

            Dim dtAcCARShopeeSalesM As DataTable = Nothing
            Dim ErrorMsg As String = String.Empty

            ' When the header query fails, nothing is uploaded. The Else branch puts ErrorMsg into
            ' SyncErrorLog instead.
            If myCaringSAPManager.DoGetShopeeSalesReadyUploadHeader(dtAcCARShopeeSalesM, ErrorMsg) Then
                dtAcCARShopeeSalesM.TableName = "AcCARShopeeSalesM"
                Dim rowCount As Integer = dtAcCARShopeeSalesM.Rows.Count
                Dim tmpCount As Integer = 0

                pbarMaster.Properties.Maximum = rowCount
                pbarMaster.Position = 0

                ' A DBNull in OrderDate makes Convert.ToDateTime throw here. The per-row Catch then
                ' marks this order FAILED and moves to the next.
                For Each rowAcCARShopeeSalesM As DataRow In dtAcCARShopeeSalesM.Rows
                    Try

                    tmpAcCARShopeeSalesMID = rowAcCARShopeeSalesM("AcCARShopeeSalesMID").ToString
                    tmpAcLocationID = rowAcCARShopeeSalesM("AcLocationID").ToString
                    tmpAcShopeeStoreID = rowAcCARShopeeSalesM("AcShopeeStoreID").ToString
                    tmpOrderDate = Convert.ToDateTime(rowAcCARShopeeSalesM("OrderDate"))
                    tmpSHP_OrderSN = rowAcCARShopeeSalesM("SHP_OrderSN").ToString

                    ' Both counters go up only after the header fields have been read. If row 3
                    ' fails on OrderDate, the count stays at 2 and the next row is shown as 3 of
                    ' the total, with the progress bar one step behind.
                    TotalSyncRecords += 1
                    tmpCount += 1

                    pbarMaster.Position += 1
                    lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}, Store: {3}] [{4}/{5} Records]", tmpSHP_OrderSN, tmpOrderDate.ToString("yyyy-MM-dd"), tmpAcLocationID, tmpAcShopeeStoreID, tmpCount.ToString("n0"), rowCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()


                    ' Start creating XML Sync Message

                    Dim dsAcCARShopeeSalesD As DataSet = Nothing
                    ' The order is built inside the inner Try, so a failure while building it
                    ' marks only this order FAILED. When this returns False, no status is
                    ' written; the failure goes to the error log and the task log.
                    If myCaringSAPManager.DoGetShopeeSalesReadyUploadDetails(tmpAcCARShopeeSalesMID, dsAcCARShopeeSalesD) Then

                        ' The detail table is renamed, and the header table was renamed to
                        ' AcCARShopeeSalesM earlier. Both are the same DataTable objects the
                        ' manager returned.
                        dsAcCARShopeeSalesD.Tables(0).TableName = "AcCARShopeeSalesD"
                        Dim jsonOrder As String = String.Empty
                        Dim oResponse As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord
                        Dim sbResponseMessage As New System.Text.StringBuilder

                        Try

                        ' make a new copy for the Shopee Sales Detail
                        Dim dtAcCARShopeeSalesDFiltered As DataTable = dsAcCARShopeeSalesD.Tables(0).Copy

                        Dim oSalesItems As New List(Of CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem)

                        ' An empty filter selects every row, and the rows are sorted by ItemNo
                        ' using that column's own type. A text column would therefore put "10"
                        ' before "2".
                        Dim rowsD() As DataRow = dtAcCARShopeeSalesDFiltered.Select("", "ItemNo")

                        For Each rowD As DataRow In rowsD

                            Dim oSalesItem As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem
                            oSalesItem.ItemNo = rowD("ItemNo").ToString
                            oSalesItem.ArticleCode = rowD("AcStockID").ToString
                            oSalesItem.UOM = rowD("AcStockUOMID").ToString
                            ' ToString keeps the scale the decimal carries, so 2.000 becomes "2.000",
                            ' while the amounts below are fixed at two places, so 12.5 becomes
                            ' "12.50". Both use the invariant culture's decimal point.
                            oSalesItem.Quantity = Convert.ToDecimal(rowD("Quantity")).ToString(CultureInfo.InvariantCulture)
                            oSalesItem.Site = rowD("AcLocationID").ToString
                            oSalesItem.TotalBeforeDiscount = Convert.ToDecimal(rowD("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            oSalesItem.TotalAfterDiscount = Convert.ToDecimal(rowD("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            oSalesItem.TaxAmount = Convert.ToDecimal(rowD("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            oSalesItem.TaxCode = rowD("AcTaxID").ToString
                            oSalesItem.CancelReason = rowD("CancelReason").ToString

                            oSalesItems.Add(oSalesItem)

                        Next

                        ' These three objects form the request: DT_ECOMM_ORDER.RECORD holds one
                        ' DT_ECOMM_ORDERRECORD, which holds the Header and the Item array.
                        Dim oCaringECOMM_ORDER As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER
                        Dim oCaringECOMM_ORDERRECORD As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORD
                        Dim oCaringECOMM_ORDERRECORDHeader As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeader

                        oCaringECOMM_ORDERRECORDHeader.Operation = rowAcCARShopeeSalesM("Operation").ToString
                        oCaringECOMM_ORDERRECORDHeader.Customer = rowAcCARShopeeSalesM("AcCustomerID").ToString
                        oCaringECOMM_ORDERRECORDHeader.Reference = rowAcCARShopeeSalesM("Reference").ToString
                        ' Only the date part is sent, as yyyyMMdd; the time of day in
                        ' OrderDateTime is dropped.
                        oCaringECOMM_ORDERRECORDHeader.OrderDateTime = Convert.ToDateTime(rowAcCARShopeeSalesM("OrderDateTime")).ToString("yyyyMMdd")
                        oCaringECOMM_ORDERRECORDHeader.HeaderDiscount = Convert.ToDecimal(rowAcCARShopeeSalesM("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                        oCaringECOMM_ORDERRECORDHeader.ShippingFee = Convert.ToDecimal(rowAcCARShopeeSalesM("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                        oCaringECOMM_ORDERRECORDHeader.CommissionAmount = Convert.ToDecimal(rowAcCARShopeeSalesM("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)
                        oCaringECOMM_ORDERRECORDHeader.Courier = rowAcCARShopeeSalesM("Courier").ToString
                        oCaringECOMM_ORDERRECORDHeader.CourierTracking = rowAcCARShopeeSalesM("CourierTracking").ToString

                        With oCaringECOMM_ORDERRECORD
                            .Header = oCaringECOMM_ORDERRECORDHeader
                            ' Item is set only when there are detail rows. An order with no
                            ' details is still sent, with only its header.
                            If oSalesItems.Count > 0 Then
                                .Item = oSalesItems.ToArray
                            End If
                        End With

                        oCaringECOMM_ORDER.RECORD = oCaringECOMM_ORDERRECORD

                        '''' Prepare for JSON Serialization
                        Dim JSONSerializationOptions As New Newtonsoft.Json.JsonSerializerSettings With
                                        {
                                            .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore,
                                            .MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore,
                                            .StringEscapeHandling = Newtonsoft.Json.StringEscapeHandling.Default,
                                            .Formatting = Newtonsoft.Json.Formatting.Indented
                                        }

                        ' Prepare the JSON serialization
                        Dim myOrders As CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER = oCaringECOMM_ORDER
                        ' The JSON text is not sent to the service, which receives the myOrders
                        ' object over SOAP. jsonOrder is only stored with the status row for
                        ' reference, and it stays empty if building fails before this line.
                        jsonOrder = Newtonsoft.Json.JsonConvert.SerializeObject(myOrders, JSONSerializationOptions)

                        ' Sending the Data here
                        Dim myCaringWebService As New CaringSAP_PROD_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService
                        Dim myCaringWebServiceResponse() As CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord = Nothing

                            Dim objCredential As System.Net.CredentialCache = New System.Net.CredentialCache() 'start object credential 
                            Dim objNetCredential As System.Net.NetworkCredential = New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted) 'start object
                            Dim strServiceUrl As String = ServiceUrl

                            ' The credential is registered for the ServiceUrl prefix with the
                            ' Basic scheme, so it is offered only to requests under that URI.
                            objCredential.Add(New System.Uri(strServiceUrl), "Basic", objNetCredential) 'add to credential cache
                            myCaringWebService.Credentials = objCredential 'paste credential data to web service           
                            myCaringWebService.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap11

                            ' If this returns Nothing, the Length check below throws and the inner
                            ' Catch records the order as FAILED.
                            myCaringWebServiceResponse = myCaringWebService.SI_ECOMM_ORDER_SYNC_OUT(myOrders)

                            sbResponseMessage = New System.Text.StringBuilder

                            If myCaringWebServiceResponse.Length > 0 Then
                                Dim tmpSyncCount As Integer = 0

                                ' oResponse is overwritten on each pass, so only the last response
                                ' record decides the status below. For records [S, E] the order is
                                ' FAILED, and for [E, S] it is SUCCESS.
                                For Each myWebServiceResponse As CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord In myCaringWebServiceResponse
                                    oResponse = myWebServiceResponse
                                    sbResponseMessage.AppendLine(String.Format("msgTy: {0}", myWebServiceResponse.msgTy))
                                    sbResponseMessage.AppendLine(String.Format("msgNo: {0}", myWebServiceResponse.msgNo))
                                    sbResponseMessage.AppendLine(String.Format("msgId: {0}", myWebServiceResponse.msgId))
                                    sbResponseMessage.AppendLine(String.Format("message: {0}", myWebServiceResponse.message))
                                    sbResponseMessage.AppendLine(String.Format("messageV1: {0}", myWebServiceResponse.messageV1))
                                    sbResponseMessage.AppendLine(String.Format("messageV2: {0}", myWebServiceResponse.messageV2))
                                    sbResponseMessage.AppendLine(String.Format("messageV3: {0}", myWebServiceResponse.messageV3))
                                    sbResponseMessage.AppendLine(String.Format("messageV4: {0}", myWebServiceResponse.messageV4))

                                    ' The format writes two CRLFs and AppendLine adds a third,
                                    ' which leaves blank lines between records in the stored
                                    ' message.
                                    sbResponseMessage.AppendLine(String.Format("{0}{0}", vbCrLf))
                                    ' Response records are numbered 1, 2, 3 … in the order the
                                    ' service returned them, and each is saved as its own row
                                    ' before the status is decided.
                                    tmpSyncCount += 1

                                    ' Add Response Log here
                                    myCaringSAPManager.DoSaveToDatabase_Add_Shopee_Sales_WebService_Response(tmpAcCARShopeeSalesMID, tmpSyncCount,
                                                                                                           oResponse.msgTy, oResponse.msgNo, oResponse.msgId,
                                                                                                           oResponse.message, oResponse.messageV1, oResponse.messageV2,
                                                                                                           oResponse.messageV3, oResponse.messageV4)

                                Next
                            Else

                                sbResponseMessage.AppendLine("No response message was returned.")

                            End If


                            ' Save the Shopee Sales sync status
                            If oResponse.msgTy = "S" Then

                                ' SUCCESS !!!
                                myCaringSAPManager.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(tmpAcCARShopeeSalesMID, Now, SyncStartDate, Now, "SUCCESS", String.Empty,
                                                                                            SyncTriggerMethod.ToString, SyncBy, oResponse.msgTy, sbResponseMessage.ToString, myCaringWebServiceResponse.Count,
                                                                                            oResponse.msgTy, oResponse.msgNo, oResponse.msgId,
                                                                                            oResponse.message, oResponse.messageV1, oResponse.messageV2,
                                                                                            oResponse.messageV3, oResponse.messageV4, jsonOrder)

                                ' The numeric arguments are 1, 1, 0 here and 1, 0, 1 on every
                                ' failure path in this method.
                                AddToTaskLog(NowStartTime, TotalSyncRecords, tmpSHP_OrderSN, 1, 1, 0, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", tmpAcLocationID, tmpAcShopeeStoreID, tmpOrderDate.ToString("yyyy-MM-dd"), tmpSHP_OrderSN), sbResponseMessage.ToString)

                            Else

                                myCaringSAPManager.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(tmpAcCARShopeeSalesMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString, SyncBy, oResponse.msgTy, sbResponseMessage.ToString, myCaringWebServiceResponse.Count,
                                    oResponse.msgTy, oResponse.msgNo, oResponse.msgId,
                                                                                            oResponse.message, oResponse.messageV1, oResponse.messageV2,
                                                                                            oResponse.messageV3, oResponse.messageV4, jsonOrder)

                                AddToTaskLog(NowStartTime, TotalSyncRecords, tmpSHP_OrderSN, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", tmpAcLocationID, tmpAcShopeeStoreID, tmpOrderDate.ToString("yyyy-MM-dd"), tmpSHP_OrderSN), sbResponseMessage.ToString)


                            End If


                        Catch ex As Exception
                            '' Add to task error log                    
                            DoAddLog(String.Format("Error:{0}", ex.Message))
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))

                            ' Covers failures while building, sending or saving an order. msgTy
                            ' and the message text keep whatever had been gathered before the
                            ' failure, while the count and per-field values are reset to 0 and
                            ' empty.
                            myCaringSAPManager.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(tmpAcCARShopeeSalesMID, Now, SyncStartDate, Now, "FAILED", ex.Message,
                                                                                       SyncTriggerMethod.ToString, SyncBy, oResponse.msgTy, sbResponseMessage.ToString, 0, String.Empty, String.Empty, String.Empty,
                                                                                       String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, jsonOrder)

                            ' Adds a response row of type "E" with sequence 1. The order's
                            ' identifiers are placed in the four messageV slots so the failed
                            ' order can be found from the response log.
                            myCaringSAPManager.DoSaveToDatabase_Add_Shopee_Sales_WebService_Response(tmpAcCARShopeeSalesMID, 1, "E", String.Empty,
                                                                                                     String.Empty, ex.Message, tmpAcCARShopeeSalesMID, tmpSHP_OrderSN,
                                                                                                    tmpAcLocationID, tmpAcShopeeStoreID)

                            ' Unlike the success path, the task-log detail here includes the
                            ' exception text after blank lines.
                            AddToTaskLog(NowStartTime, TotalSyncRecords, tmpSHP_OrderSN, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3};{4}{4}Error:{4}{5}", tmpAcLocationID, tmpAcShopeeStoreID, tmpOrderDate.ToString("yyyy-MM-dd"), tmpSHP_OrderSN, vbCrLf, ex.Message), ex.Message)
                        End Try


                    Else
                        ' The message uses tmpSHP_OrderSN, which the current row has already set
                        ' by this point.
                        DoAddLog(String.Format("Unable to retrieve Shopee Sales Details for Order ID: {0}", tmpSHP_OrderSN))
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine("Unable to retrieve Shopee Sales Details.")
                        AddToTaskLog(NowStartTime, TotalSyncRecords, tmpSHP_OrderSN, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", tmpAcLocationID, tmpAcShopeeStoreID, tmpOrderDate.ToString("yyyy-MM-dd"), tmpSHP_OrderSN), "Unable to retrieve Shopee Sales Details.")
                    End If
                    Catch exRow As Exception
                        DoAddLog(String.Format("Error:{0}", exRow.Message))
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine(String.Format("Error:{0}", exRow.Message))
                        ' The status row is keyed by tmpAcCARShopeeSalesMID. The ID is read before
                        ' OrderDate, so a failed date conversion still updates the right order.
                        myCaringSAPManager.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(tmpAcCARShopeeSalesMID, Now, SyncStartDate, Now, "FAILED", exRow.Message, SyncTriggerMethod.ToString, SyncBy, String.Empty, String.Empty, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        ' The order number is read from the row again rather than from
                        ' tmpSHP_OrderSN. A failure before that variable is assigned would
                        ' otherwise log the previous order's number. The date is left out for the
                        ' same reason.
                        AddToTaskLog(NowStartTime, TotalSyncRecords, rowAcCARShopeeSalesM("SHP_OrderSN").ToString, 1, 0, 1, String.Format("Location:{0};Store:{1};Order ID:{2};{3}{3}Error:{3}{4}", tmpAcLocationID, tmpAcShopeeStoreID, rowAcCARShopeeSalesM("SHP_OrderSN").ToString, vbCrLf, exRow.Message), exRow.Message)
                    End Try


                Next

                ' This is shown even when some orders failed; those failures appear only in
                ' SyncErrorLog and the task log.
                lblProgress.Text = "Process completed."
            Else
                lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to retrieve Shopee Sales Header.")
                SyncErrorLog.AppendLine(ErrorMsg)
                Application.DoEvents()

            End If


            Application.DoEvents()



        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", tmpAcLocationID))
            Application.DoEvents()
        End Try


    End Sub

End Class
