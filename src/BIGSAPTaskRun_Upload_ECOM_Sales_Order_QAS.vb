' Uploads pending e-commerce sales orders one at a time to a SOAP web service and records the
' outcome of each one. DoSyncData runs the base step, shows progress and hands off to
' DoUploadECom_SalesOrder. That method reads the ready headers through CaringSAPManager and loads
' each order's item and tender rows. It builds the nested request objects, calls the service with
' Basic credentials, and saves every response message plus a SUCCESS or FAILED status per order.
' Along the way it updates the progress bar, the label, SyncErrorLog and task-log entries from the
' base class. ToDataTable is a standalone reflection helper that copies any list of objects into a
' DataTable.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Globalization
Imports DevExpress.XtraEditors

''' <summary>
''' Task class whose only per-instance setup is the task identifier assigned in the constructor; all
''' upload work happens in DoUploadECom_SalesOrder.
''' </summary>
Public Class BIGSAPTaskRun_Upload_ECOM_Sales_Order_QAS
    Inherits CARSAPTaskBase


    Dim myConnection As New SqlConnection


    Public Overrides Sub RunProcess(paramSyncTriggerMethod As CARSAPTaskBase.SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    ''' <summary>
    ''' Sets the task identifier on the base class; everything else this task needs comes from
    ''' base-class members such as ServiceUrl, SyncBy and SyncErrorLog.
    ''' </summary>
    Public Sub New()

        Me.AcCARSAPTaskMID = CARSAPTaskBase.CARSAPTaskEnum.BIG_UPLOAD_ECOM_SALES_ORDER_QAS

    End Sub

    ''' <summary>
    ''' The base DoSyncData runs first, so whatever it prepares is in place before any order is
    ''' read.
    ''' </summary>
    Protected Overrides Sub DoSyncData()

        MyBase.DoSyncData()


        Me.lblProgress.Text = String.Format("Processing for ECom Sales Orders...")
        DoAddLog(Me.lblProgress.Text)
        ' Lets the form repaint the label before the long, blocking upload loop starts.
        Application.DoEvents()
        DoUploadECom_SalesOrder()

    End Sub


    ''' <summary>
    ''' Builds one column per public instance property of T, then one row per item, reading values
    ''' in the same property order so each value lands in its column by position. An empty list
    ''' gives a table with columns but no rows.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable

        Dim dtResult As DataTable = New DataTable(GetType(T).Name)

        'Get all the properties by using reflection   
        Dim Props = GetType(T).GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)

        For Each prop In Props

            'Setting column names as Property names  
            Dim PropType As Type = If((prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of ))), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)

            ' Whatever type the property declares, the Quantity column is typed Decimal, so each
            ' Quantity value is converted by the table when the row is added and a value that
            ' cannot convert makes Rows.Add throw.
            If prop.Name = "Quantity" Then

                dtResult.Columns.Add(prop.Name, GetType(Decimal))

            Else

                ' Nullable(Of X) properties were unwrapped above to X, because a DataColumn cannot
                ' be typed as a Nullable.
                dtResult.Columns.Add(prop.Name, PropType)

            End If

        Next

        For Each item In items

            ' Sized to the property count so Rows.Add maps each value to the column created for
            ' the same property.
            Dim values(Props.Length - 1) As Object

            For i As Integer = 0 To Props.Length - 1

                values(i) = Props(i).GetValue(item, Nothing)

            Next

            dtResult.Rows.Add(values)

        Next

        Return dtResult

    End Function

    ''' <summary>
    ''' Processes every order in the ready list in turn. A failure inside one order's inner Try is
    ''' recorded against that order and the loop goes on. A failure outside it, such as reading the
    ''' header fields or saving inside the inner catch, reaches the outer catch and stops the
    ''' remaining orders.
    ''' </summary>
    Private Sub DoUploadECom_SalesOrder()

        ' A millisecond timestamp that groups every task-log entry written during this run, while
        ' iCount numbers those entries.
        Dim sSyncID As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim iCount As Integer = 0

        ' These three are declared outside the Try so the outer catch and every log line can still
        ' report the order being processed.
        Dim sSalesOrderID As String = String.Empty
        Dim sLocationID As String = String.Empty
        Dim dtOrderDate As Date = New Date(1899, 1, 1)

        Try

            Dim objDB As New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim dtAcBIGEcomSalesEcomOrder As DataTable = Nothing
            Dim errmsg As String = String.Empty

            ' If the header query fails, no order is attempted and errmsg is copied into
            ' SyncErrorLog by the Else branch.
            If objDB.DoGetEComSalesOrdersReadyUploadHeader(dtAcBIGEcomSalesEcomOrder, errmsg) Then

                dtAcBIGEcomSalesEcomOrder.TableName = "AcBIGEcomSalesM"

                Dim totalCount As Integer = dtAcBIGEcomSalesEcomOrder.Rows.Count
                Dim currCount As Integer = 0

                ' The bar moves once per order before its details are fetched, so orders that fail
                ' or have no details still advance it.
                pbarMaster.Properties.Maximum = totalCount
                pbarMaster.Position = 0

                For Each drECom As DataRow In dtAcBIGEcomSalesEcomOrder.Rows

                    ' These reads sit outside the per-order Try. A bad OrderDate value, such as
                    ' DBNull, makes Convert.ToDateTime throw into the outer catch, which ends the
                    ' run for all remaining orders. The item, tender and header values below are
                    ' read inside the per-order Try.
                    sSalesOrderID = drECom("AcBIGEcomSalesMID").ToString
                    sLocationID = drECom("AcLocationID").ToString
                    dtOrderDate = Convert.ToDateTime(drECom("OrderDate"))

                    iCount += 1

                    currCount += 1

                    ' The Store and leading order slots are filled with String.Empty, so only the
                    ' date, location and counters vary; the third of 120 orders shows "[3/120
                    ' Records]".
                    lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}, Store: {3}] [{4}/{5} Records]", String.Empty, dtOrderDate.ToString("yyyy-MM-dd"), sLocationID, String.Empty, currCount.ToString("n0"), totalCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    pbarMaster.Position += 1
                    Application.DoEvents()

                    Dim dsECom_SalesOrderDetails As DataSet = Nothing

                    ' The details DataSet holds the item rows at index 0 and the tender rows at
                    ' index 1. If it cannot be read, the Else branch only logs the problem and no
                    ' status or response row is saved for this order.
                    If objDB.DoGetEComSalesOrdersReadyUploadDetails(sSalesOrderID, dsECom_SalesOrderDetails) Then

                        dsECom_SalesOrderDetails.Tables(0).TableName = "AcBIGEcomSalesD"
                        dsECom_SalesOrderDetails.Tables(1).TableName = "AcBIGEcomSalesMTender"

                        Dim dtECom_SalesOrderDetails As DataTable = dsECom_SalesOrderDetails.Tables(0).Copy
                        Dim dtECom_SalesOrderPayment As DataTable = dsECom_SalesOrderDetails.Tables(1).Copy
                        Dim json_request As String = String.Empty
                        ' Starts as an empty record so the status check and the catch block can
                        ' read msgTy even when the service returns nothing or the call throws.
                        Dim drWebServiceReponseSelected As New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord
                        Dim sbWebserviceResponseMessage As New System.Text.StringBuilder

                        Try

                        '======================================================

                        '' ''Get SO Details
                        ' ''-------------------------------------------------------------------------------
                        Dim itemList As New List(Of CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem)
                        ' An empty filter with sort "ItemNo" returns every detail row ordered by
                        ' ItemNo, so items are sent in item order whatever order the query
                        ' returned.
                        Dim drSalesOrderDetailRows() As DataRow = dtECom_SalesOrderDetails.Select("", "ItemNo")

                        For Each dataroworderdetails In drSalesOrderDetailRows

                            Dim itemRequest As New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem

                            itemRequest.ItemNo = dataroworderdetails("ItemNo").ToString
                            itemRequest.ArticleCode = dataroworderdetails("AcStockID").ToString
                            itemRequest.UOM = dataroworderdetails("AcStockUOMID").ToString
                            ' Quantity keeps the decimal's own scale and uses the invariant
                            ' culture, so 2.500 is sent as "2.500". The money fields below instead
                            ' use F2, so 12.345 becomes "12.35".
                            itemRequest.Quantity = Convert.ToDecimal(dataroworderdetails("Quantity")).ToString(CultureInfo.InvariantCulture)
                            itemRequest.Site = dataroworderdetails("AcLocationID").ToString

                            itemRequest.TotalBeforeDiscount = Convert.ToDecimal(dataroworderdetails("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            itemRequest.TotalAfterDiscount = Convert.ToDecimal(dataroworderdetails("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            itemRequest.TaxAmount = Convert.ToDecimal(dataroworderdetails("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            itemRequest.TaxCode = dataroworderdetails("AcTaxID").ToString
                            itemRequest.CancelReason = dataroworderdetails("CancelReason").ToString
                            itemRequest.BbyId = dataroworderdetails("BonusBuyID").ToString
                            ' Convert.ToString turns a DBNull into an empty string and keeps the
                            ' stored value's own text form, whereas the F2 fields above throw on
                            ' DBNull and send this order to the catch.
                            itemRequest.BbyAmount = Convert.ToString(dataroworderdetails("BonusBuyDiscountAmount"), CultureInfo.InvariantCulture)

                            itemRequest.Sloc = dataroworderdetails("StorageLocation").ToString

                            itemList.Add(itemRequest)

                        Next

                        '' ''Get Payment Tenders
                        ' ''-------------------------------------------------------------------------------
                        Dim paymentList As New List(Of CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderConditionLine)

                        ' Tenders are sorted by ItemNo in the same way as the items.
                        Dim drSalesOrderPaymentRows() As DataRow = dtECom_SalesOrderPayment.Select("", "ItemNo")

                        For Each dataroworderpayments In drSalesOrderPaymentRows

                            Dim paymentMethod As New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderConditionLine

                            paymentMethod.PaymentType = dataroworderpayments("AcBIGEcomSalesTenderTypeID").ToString
                            ' Formatted like Quantity, using the decimal's own scale and the
                            ' invariant culture.
                            paymentMethod.Amount = Convert.ToDecimal(dataroworderpayments("Amount")).ToString(CultureInfo.InvariantCulture)

                            paymentList.Add(paymentMethod)

                        Next

                        '-------------------------------------------------------------------------------------

                        Dim CARING_EOrder_Request As New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER

                        Dim CARING_EStore As New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORD
                        Dim CARING_EStoreHeader As New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeader

                        ' Header fields come from the header row drECom but are read inside the
                        ' per-order Try, so a bad value here fails only this order.
                        CARING_EStoreHeader.Operation = drECom("Operation").ToString
                        CARING_EStoreHeader.Customer = drECom("AcCustomerID").ToString
                        CARING_EStoreHeader.Reference = drECom("Reference").ToString
                        ' Only the date part is sent, as eight digits yyyyMMdd; the time of day is
                        ' dropped.
                        CARING_EStoreHeader.OrderDateTime = Convert.ToDateTime(drECom("OrderDateTime")).ToString("yyyyMMdd")
                        CARING_EStoreHeader.HeaderDiscount = Convert.ToDecimal(drECom("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                        CARING_EStoreHeader.ShippingFee = Convert.ToDecimal(drECom("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                        CARING_EStoreHeader.CommissionAmount = Convert.ToDecimal(drECom("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)
                        CARING_EStoreHeader.Courier = drECom("Courier").ToString
                        CARING_EStoreHeader.CourierTracking = drECom("CourierTracking").ToString
                        CARING_EStoreHeader.KeyIdentifier = drECom("AcShippingMethodID").ToString

                        ' When an order has no items or no tenders, Item or PriceCondition is left
                        ' unset, and the null-ignoring serializer below leaves it out of
                        ' json_request.
                        With CARING_EStore
                            'Header
                            .Header = CARING_EStoreHeader

                            'SaleOrderItem
                            If itemList.Count > 0 Then
                                .Item = itemList.ToArray
                            End If

                            'Payment Tenders
                            If paymentList.Count > 0 Then
                                .Header.PriceCondition = paymentList.ToArray
                            End If
                        End With

                        CARING_EOrder_Request.RECORD = CARING_EStore

                        ' The JSON text is used only as a stored copy of the request in the status
                        ' record; the service itself receives the object through the SOAP proxy.
                        Dim serializesettings = New Newtonsoft.Json.JsonSerializerSettings
                        serializesettings.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                        serializesettings.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore
                        serializesettings.StringEscapeHandling = Newtonsoft.Json.StringEscapeHandling.Default
                        serializesettings.Formatting = Newtonsoft.Json.Formatting.Indented
                        json_request = Newtonsoft.Json.JsonConvert.SerializeObject(CARING_EOrder_Request, serializesettings)
                        ' A new proxy is created for each order, so credentials and SOAP version
                        ' are set on it every time.
                        Dim ds As New CaringSAP_QAS_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService

                        Dim dsResponse() As CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord = Nothing

                            Dim myCreds As New Net.CredentialCache
                            Dim myNetcred As New Net.NetworkCredential(Me.ServiceUsername, Me.ServicePassword_Decrypted)
                            Dim myUri As String = Me.ServiceUrl

                            ' The credentials are registered for ServiceUrl under the Basic
                            ' scheme, using the decrypted password provided by the base class.
                            myCreds.Add(New Uri(myUri), "Basic", myNetcred)
                            ds.Credentials = myCreds
                            ds.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap11

                            dsResponse = ds.SI_ECOMM_ORDER_SYNC_OUT(CARING_EOrder_Request)

                            sbWebserviceResponseMessage = New System.Text.StringBuilder

                            ' A Nothing response throws here and is recorded by the catch as a
                            ' failed order with a zero response count.
                            If dsResponse.Length > 0 Then

                                Dim iCounter As Integer = 0

                                ' Each response record is added to the message text and saved as
                                ' its own row numbered 1, 2, 3 and so on, and
                                ' drWebServiceReponseSelected is left holding the last record.
                                For Each dataroworderheader In dsResponse

                                    drWebServiceReponseSelected = dataroworderheader

                                    sbWebserviceResponseMessage.AppendLine(String.Format("msgTy: {0}", dataroworderheader.msgTy))
                                    sbWebserviceResponseMessage.AppendLine(String.Format("msgNo: {0}", dataroworderheader.msgNo))
                                    sbWebserviceResponseMessage.AppendLine(String.Format("msgId: {0}", dataroworderheader.msgId))
                                    sbWebserviceResponseMessage.AppendLine(String.Format("message: {0}", dataroworderheader.message))
                                    sbWebserviceResponseMessage.AppendLine(String.Format("messageV1: {0}", dataroworderheader.messageV1))
                                    sbWebserviceResponseMessage.AppendLine(String.Format("messageV2: {0}", dataroworderheader.messageV2))
                                    sbWebserviceResponseMessage.AppendLine(String.Format("messageV3: {0}", dataroworderheader.messageV3))
                                    sbWebserviceResponseMessage.AppendLine(String.Format("messageV4: {0}", dataroworderheader.messageV4))

                                    sbWebserviceResponseMessage.AppendLine(String.Format("{0}{0}", vbCrLf))

                                    iCounter += 1

                                    ' iCounter is incremented before the save, so the first
                                    ' response row is numbered 1.
                                    objDB.DoSaveToDatabase_Add_ECom_Sales_Orders_WebService_Response(sSalesOrderID, iCounter, drWebServiceReponseSelected.msgTy, drWebServiceReponseSelected.msgNo, drWebServiceReponseSelected.msgId, drWebServiceReponseSelected.message, drWebServiceReponseSelected.messageV1, drWebServiceReponseSelected.messageV2, drWebServiceReponseSelected.messageV3, drWebServiceReponseSelected.messageV4)

                                Next

                            Else

                                sbWebserviceResponseMessage.AppendLine("No response message was returned.")

                            End If


                            ''------------------------------
                            ''Check DT_ECOMM_ORDER_RESPONSERecord for status
                            If drWebServiceReponseSelected.msgTy = "S" Then

                                ' The order's status follows the msgTy of the last response record
                                ' only: records of type E then S give SUCCESS, S then W give
                                ' FAILED. An empty response leaves the blank initial record, so it
                                ' is FAILED with the text "No response message was returned."
                                objDB.DoSaveToDatabase_Update_ECom_Sales_Orders_Sync_Status(sSalesOrderID,
                                                                                            Now,
                                                                                            Me.SyncStartDate,
                                                                                            Now,
                                                                                            "SUCCESS",
                                                                                            String.Empty,
                                                                                            Me.SyncTriggerMethod.ToString,
                                                                                            Me.SyncBy,
                                                                                            drWebServiceReponseSelected.msgTy,
                                                                                            sbWebserviceResponseMessage.ToString,
                                                                                            dsResponse.Count,
                                                                                            drWebServiceReponseSelected.msgTy,
                                                                                            drWebServiceReponseSelected.msgNo,
                                                                                            drWebServiceReponseSelected.msgId,
                                                                                            drWebServiceReponseSelected.message,
                                                                                            drWebServiceReponseSelected.messageV1,
                                                                                            drWebServiceReponseSelected.messageV2,
                                                                                            drWebServiceReponseSelected.messageV3,
                                                                                            drWebServiceReponseSelected.messageV4,
                                                                                            json_request)


                                ' '' Add descriptive details
                                Me.AddToTaskLog(sSyncID,
                                                iCount,
                                                String.Empty,
                                                1,
                                                1,
                                                0,
                                                String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", sLocationID, String.Empty, dtOrderDate.ToString("yyyy-MM-dd"), String.Empty),
                                                sbWebserviceResponseMessage.ToString)

                            Else

                                ' Same record as the success branch, but with status FAILED,
                                ' reason "Web Service error" and the numeric task-log arguments 1,
                                ' 0, 1 instead of 1, 1, 0.
                                objDB.DoSaveToDatabase_Update_ECom_Sales_Orders_Sync_Status(sSalesOrderID,
                                                                                            Now,
                                                                                            Me.SyncStartDate,
                                                                                            Now,
                                                                                            "FAILED",
                                                                                            "Web Service error",
                                                                                            Me.SyncTriggerMethod.ToString,
                                                                                            Me.SyncBy,
                                                                                            drWebServiceReponseSelected.msgTy,
                                                                                            sbWebserviceResponseMessage.ToString,
                                                                                            dsResponse.Count,
                                                                                            drWebServiceReponseSelected.msgTy,
                                                                                            drWebServiceReponseSelected.msgNo,
                                                                                            drWebServiceReponseSelected.msgId,
                                                                                            drWebServiceReponseSelected.message,
                                                                                            drWebServiceReponseSelected.messageV1,
                                                                                            drWebServiceReponseSelected.messageV2,
                                                                                            drWebServiceReponseSelected.messageV3,
                                                                                            drWebServiceReponseSelected.messageV4,
                                                                                            json_request)


                                ' '' Add descriptive details
                                Me.AddToTaskLog(sSyncID,
                                                iCount,
                                                String.Empty,
                                                1,
                                                0,
                                                1,
                                                String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", sLocationID, String.Empty, dtOrderDate.ToString("yyyy-MM-dd"), String.Empty),
                                                sbWebserviceResponseMessage.ToString)

                            End If

                        Catch ex As Exception

                            ' Reached by any exception while building, sending or saving this
                            ' order. The order is marked FAILED with the exception text and a zero
                            ' response count, and a synthetic "E" response row carries the order
                            ' ID and location. json_request is still empty if the failure came
                            ' before serialization.
                            Me.DoAddLog(String.Format("Error:{0}", ex.Message))

                            Me.SyncErrorLog.AppendLine(lblProgress.Text)
                            Me.SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))

                            ' If one of these saves throws, the exception escapes to the outer
                            ' catch and ends the run.
                            objDB.DoSaveToDatabase_Update_ECom_Sales_Orders_Sync_Status(sSalesOrderID, Now, Me.SyncStartDate, Now, "FAILED", ex.Message, Me.SyncTriggerMethod.ToString, Me.SyncBy, drWebServiceReponseSelected.msgTy, sbWebserviceResponseMessage.ToString, 0, "", "", "", "", "", "", "", "", json_request)
                            objDB.DoSaveToDatabase_Add_ECom_Sales_Orders_WebService_Response(sSalesOrderID, 1, "E", "", "", ex.Message, sSalesOrderID, "", sLocationID, "")

                            ' '' Add descriptive details
                            Me.AddToTaskLog(sSyncID,
                                                iCount,
                                                String.Empty,
                                                1,
                                                0,
                                                1,
                                                String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3};{4}{4}Error:{4}{5}", sLocationID, String.Empty, dtOrderDate.ToString("yyyy-MM-dd"), String.Empty, vbCrLf, ex.Message),
                                                ex.Message)

                        End Try


                    Else

                        ' Only the logs record this case; the order's database status is not
                        ' touched.
                        Me.DoAddLog(String.Format("Unable to retrieve ECom Sales Orders Details for Order: {0}", sSalesOrderID))
                        Me.SyncErrorLog.AppendLine(lblProgress.Text)
                        Me.SyncErrorLog.AppendLine("Unable to retrieve ECom Sales Orders Details.")

                        ' '' Add descriptive details
                        Me.AddToTaskLog(sSyncID,
                                            iCount,
                                            String.Empty,
                                            1,
                                            0,
                                            1,
                                            String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", sLocationID, String.Empty, dtOrderDate.ToString("yyyy-MM-dd"), String.Empty),
                                            "Unable to retrieve ECom Sales Orders Details.")

                    End If

                Next

                ' Set even when individual orders failed; their failures appear only in
                ' SyncErrorLog, the task log and the saved status rows.
                Me.lblProgress.Text = "Process completed."
                Application.DoEvents()

            Else

                Me.lblProgress.Text = "Process completed with errors."
                Me.SyncErrorLog.AppendLine("Unable to retrieve ECom Sales Orders Header.")
                Me.SyncErrorLog.AppendLine(errmsg)
                Application.DoEvents()

            End If

        Catch ex As Exception
            ' Stops the remaining orders; the location of the order in progress is added to help
            ' find where processing ended.
            Me.lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncErrorLog.AppendLine(String.Format("Location ID: {0}", sLocationID))
            Application.DoEvents()
        End Try

    End Sub

End Class
