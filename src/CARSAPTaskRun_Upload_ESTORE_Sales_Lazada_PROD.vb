Imports GalsaRoLibrary
Imports Newtonsoft.Json
Imports CsvHelper
Imports System.Reflection
Imports System.Web.Services.Protocols
Imports System.Net
Imports System.Text
Imports System.Globalization
Imports GalsaRoBoostAPI

Public Class CARSAPTaskRun_Upload_ESTORE_Sales_Lazada_PROD
    Inherits CARSAPTaskBase

    ''' <summary>
    ''' Never read or opened anywhere in this class. Database work goes through the manager built
    ''' from myDBConnection.DBConnectionString.
    ''' </summary>
    Private myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection


    ''' <summary>
    ''' Forwards the trigger method to the base implementation and adds no work of its own.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)


    End Sub

    '' Inherited Class Must Override the DoSyncData Method
    Public Sub New()
        ' Sets the task identifier from CARSAPTaskEnum. This is the only setup the constructor
        ' does.
        Me.AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_ESTORE_SALES_LAZADA_PROD
    End Sub

    ''' <summary>
    ''' The base DoSyncData runs first. The progress text is then logged and the UI is pumped so the
    ''' label repaints before the upload loop blocks the thread.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        lblProgress.Text = String.Format("Processing for Lazada Orders...")
        Me.DoAddLog(lblProgress.Text)
        Application.DoEvents()

        DoUploadSales_Lazada()
    End Sub

    ''' <summary>
    ''' Builds a table named after T with one column per public instance property, in the order
    ''' GetProperties returns them. Each item becomes one row. Example: a type with ItemNo As String
    ''' and Quantity As Integer? gives an ItemNo String column and a Quantity Decimal column, so a
    ''' quantity of 3 is stored as the Decimal 3.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dataTable As New DataTable(GetType(T).Name)
        Dim Props As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)
        For Each prop As PropertyInfo In Props
            ' DataTable columns cannot be Nullable(Of T), so the underlying type is used.
            Dim propType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            ' Quantity is always a Decimal column, whatever the property's declared type.
            If prop.Name = "Quantity" Then
                dataTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(prop.Name, propType)
            End If

        Next

        For Each item As T In items
            ' The array is sized to the property count, so each row gets exactly one value per
            ' column.
            Dim values(Props.Length - 1) As Object
            For i As Integer = 0 To Props.Length - 1
                ' Values follow the same property order as the columns, so Rows.Add maps them by
                ' position.
                values(i) = Props(i).GetValue(item, Nothing)
            Next
            dataTable.Rows.Add(values)
        Next

        Return dataTable
    End Function

    ''' <summary>
    ''' Sends each ready order to the ERP service one at a time. A failure inside the per-order Try
    ''' marks only that order FAILED and moves on. A failure before it, such as an order value that
    ''' will not convert, goes to the per-row Catch, which also marks only that order FAILED.
    ''' </summary>
    Private Sub DoUploadSales_Lazada()
        ' One timestamp, with milliseconds, is taken per run and passed to every AddToTaskLog
        ' call. It is separate from Me.SyncStartDate, which goes to the sync status updates.
        Dim vSyncStartDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Incremented only after all header fields of a row are read. A row whose reads fail is
        ' therefore logged with the previous row's number, or 0 if it is the first row.
        Dim vRowNumber As Integer = 0
        ' These are declared outside the loop so the outer Catch can still report the last order's
        ' location.
        Dim vAcCARLazadaSalesMID As String = String.Empty
        Dim AcLocationID As String = String.Empty
        Dim AcLazadaStoreID As String = String.Empty
        ' This placeholder date is shown only until the first row is read.
        Dim Orderdate As DateTime = New DateTime(1899, 1, 1)
        Dim LZD_OrderId As String = String.Empty

        Try
            ' One manager instance serves the header query, every details query, and all status
            ' and response writes for this run.
            Dim vCARSAPManagerLocal = New CaringSAPManager(Me.myDBConnection.DBConnectionString)

            Dim vDtbLazadaSales As DataTable = Nothing
            Dim vErrMsg As String = String.Empty
            ' On True the header table is filled. On False, vErrMsg carries the reason and the
            ' Else branch ends the run without touching any order.
            If (vCARSAPManagerLocal.DoGetLazadaSalesReadyUploadHeader(vDtbLazadaSales, vErrMsg) = True) Then
                vDtbLazadaSales.TableName = "AcCARLazadaSalesM"

                Dim vTotalRows As Integer = vDtbLazadaSales.Rows.Count
                Dim vProcess As Integer = 0
                ' The bar's maximum is the header row count. The bar advances only for rows whose
                ' field reads succeed, so it can stop short of the maximum.
                pbarMaster.Properties.Maximum = vTotalRows
                pbarMaster.Position = 0
                For Each dr As DataRow In vDtbLazadaSales.Rows
                    Try
                    vAcCARLazadaSalesMID = dr("AcCARLazadaSalesMID").ToString
                    AcLocationID = dr("AcLocationID").ToString
                    AcLazadaStoreID = dr("AcLazadaStoreID").ToString
                    ' A null OrderDate throws here into the per-row Catch, which marks this order
                    ' FAILED and moves to the next.
                    Orderdate = Convert.ToDateTime(dr("OrderDate"))
                    LZD_OrderId = dr("LZD_OrderId").ToString

                    vRowNumber = vRowNumber + 1
                    vProcess += 1

                    pbarMaster.Position += 1
                    ' The catches later copy this text into SyncErrorLog, which ties an error to
                    ' the order shown. If a row fails before this line, the text still names the
                    ' previous order.
                    Me.lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}, Store: {3}] [{4}/{5} Records]", LZD_OrderId, Orderdate.ToString("yyyy-MM-dd"), AcLocationID, AcLazadaStoreID, vProcess.ToString("n0"), vTotalRows.ToString("n0"))
                    Me.DoAddLog(Me.lblProgress.Text)

                    Application.DoEvents()

                    Dim vDtbLazadaSalesDetails As DataSet = Nothing
                    ' If the details cannot be read, this order gets no sync status or response
                    ' row.
                    If (vCARSAPManagerLocal.DoGetLazadaSalesReadyUploadDetails(vAcCARLazadaSalesMID, vDtbLazadaSalesDetails) = True) Then
                        ' The table is copied so sorting and reading work on an independent table.
                        ' The dataset's original stays untouched.
                        vDtbLazadaSalesDetails.Tables(0).TableName = "AcCARLazadaSalesD"
                        Dim vDtbLazadaSalesDetailsCopy As DataTable = vDtbLazadaSalesDetails.Tables(0).Copy()
                        Dim vSerializedParentDT_ECOMM_ORDERRECORD As String = String.Empty
                        ' Created up front so msgTy can be read when the service returns no
                        ' records or throws. After the loop it holds the last record.
                        Dim sM1 As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord
                        Dim sMsgNoSum As New StringBuilder

                        Try

                        Dim vListItem As New List(Of CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem)
                        'Loop thru Details
                        Dim itemSales As DataRow() = vDtbLazadaSalesDetailsCopy.Select("", "ItemNo")
                        For Each rec As DataRow In itemSales
                            Dim dET_ECOMM_ORDERITEM As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem
                            ' Every item field is sent as a string. DBNull values in text columns
                            ' become empty strings through ToString.
                            dET_ECOMM_ORDERITEM.ItemNo = rec("ItemNo").ToString()
                            dET_ECOMM_ORDERITEM.ArticleCode = rec("AcStockID").ToString()
                            dET_ECOMM_ORDERITEM.UOM = rec("AcStockUOMID").ToString()
                            ' Quantity keeps the value's own decimal places, while the amounts
                            ' below are fixed at two. Example: 12.5 becomes "12.50".
                            dET_ECOMM_ORDERITEM.Quantity = Convert.ToDecimal(rec("Quantity")).ToString(CultureInfo.InvariantCulture)
                            dET_ECOMM_ORDERITEM.Site = rec("AcLocationID").ToString()
                            ' Amounts use invariant culture, so the decimal separator is always a
                            ' dot. Example: 1234.5 becomes "1234.50". A DBNull here throws into
                            ' the per-order Catch.
                            dET_ECOMM_ORDERITEM.TotalBeforeDiscount = Convert.ToDecimal(rec("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture) ''0.00
                            dET_ECOMM_ORDERITEM.TotalAfterDiscount = Convert.ToDecimal(rec("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture) ''0.00
                            dET_ECOMM_ORDERITEM.TaxAmount = Convert.ToDecimal(rec("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture) ''0.00
                            dET_ECOMM_ORDERITEM.TaxCode = rec("AcTaxID").ToString()
                            dET_ECOMM_ORDERITEM.CancelReason = rec("CancelReason").ToString()
                            vListItem.Add(dET_ECOMM_ORDERITEM)
                        Next

                        ' The order wraps a single RECORD, which holds one header and the item
                        ' array.
                        Dim vOrder As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER
                        Dim dT_ECOMM_ORDERRECORD As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORD
                        Dim dT_ECOMM_ORDERRECORDHeader As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeader
                        ' Header fields come from the header row dr, not from the details. Any
                        ' conversion failure from here on is caught by the per-order Catch, and
                        ' the stored JSON is still empty at that point.
                        dT_ECOMM_ORDERRECORDHeader.Operation = dr("Operation").ToString()
                        dT_ECOMM_ORDERRECORDHeader.Customer = dr("AcCustomerID").ToString()
                        dT_ECOMM_ORDERRECORDHeader.Reference = dr("Reference").ToString()
                        ' Only the date is sent. The time of day is dropped.
                        dT_ECOMM_ORDERRECORDHeader.OrderDateTime = Convert.ToDateTime(dr("OrderDateTime")).ToString("yyyyMMdd")
                        ' Example: a header discount of 5 becomes "5.00", and 0.125 becomes "0.13"
                        ' under two-decimal formatting.
                        dT_ECOMM_ORDERRECORDHeader.HeaderDiscount = Convert.ToDecimal(dr("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                        dT_ECOMM_ORDERRECORDHeader.ShippingFee = Convert.ToDecimal(dr("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                        dT_ECOMM_ORDERRECORDHeader.CommissionAmount = Convert.ToDecimal(dr("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)
                        dT_ECOMM_ORDERRECORDHeader.Courier = dr("Courier").ToString()
                        dT_ECOMM_ORDERRECORDHeader.CourierTracking = dr("CourierTracking").ToString()
                        With dT_ECOMM_ORDERRECORD
                            .Header = dT_ECOMM_ORDERRECORDHeader
                            ' With no detail lines, Item stays Nothing and the JSON ignore-null
                            ' setting omits it.
                            If vListItem.Count > 0 Then
                                .Item = vListItem.ToArray()
                            End If
                        End With
                        vOrder.RECORD = dT_ECOMM_ORDERRECORD
                        ''******Begin: JsonConvert*********'
                        Dim jsonSettings = New JsonSerializerSettings()
                        ' Null members are left out of the stored JSON, so unset header or item
                        ' fields do not appear as nulls.
                        jsonSettings.NullValueHandling = NullValueHandling.Ignore
                        jsonSettings.MissingMemberHandling = MissingMemberHandling.Ignore
                        jsonSettings.StringEscapeHandling = StringEscapeHandling.Default
                        jsonSettings.Formatting = Formatting.Indented

                        ' This JSON is only stored with the sync status. The service call below
                        ' sends vOrder itself over SOAP.
                        vSerializedParentDT_ECOMM_ORDERRECORD = JsonConvert.SerializeObject(vOrder, jsonSettings)

                        ''******End: JsonConvert*********'

                        Dim service As New CaringSAP_PROD_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService
                        Dim result As CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord() = Nothing

                            Dim myCache As New CredentialCache()
                            ' The user name and decrypted password come from the base task's
                            ' service settings. The endpoint is whatever address the proxy holds;
                            ' ServiceUrl is used only as the credential cache key.
                            Dim myCred As New System.Net.NetworkCredential(Me.ServiceUsername, Me.ServicePassword_Decrypted)
                            Dim vUri As String = Me.ServiceUrl
                            Dim myUri As New Uri(vUri)

                            ' The cache supplies these Basic credentials only for requests whose
                            ' URI matches ServiceUrl by prefix.
                            myCache.Add(myUri, "Basic", myCred)
                            service.Credentials = myCache
                            ' The proxy is forced to SOAP 1.1 before the call.
                            service.SoapVersion = SoapProtocolVersion.Soap11

                            ' The call blocks until the service answers. Any SOAP or network
                            ' exception skips all response and status writes below and goes to the
                            ' per-order Catch.
                            result = service.SI_ECOMM_ORDER_SYNC_OUT(vOrder)

                            ' The builder is rebuilt empty just before the responses are read, so
                            ' only the messages of this order's call are collected.
                            sMsgNoSum = New System.Text.StringBuilder
                            ' A Nothing result throws here and is recorded as FAILED by the Catch
                            ' below.
                            If result.Length > 0 Then
                                Dim iCount As Integer = 0
                                ' Every returned record is appended to the text summary and saved
                                ' as its own response row, while sM1 keeps the latest one for the
                                ' status decision.
                                For Each r In result
                                    sM1 = r
                                    sMsgNoSum.AppendLine(String.Format("msgTy: {0}", r.msgTy))
                                    sMsgNoSum.AppendLine(String.Format("msgNo: {0}", r.msgNo))
                                    sMsgNoSum.AppendLine(String.Format("msgId: {0}", r.msgId))
                                    sMsgNoSum.AppendLine(String.Format("message: {0}", r.message))
                                    sMsgNoSum.AppendLine(String.Format("messageV1: {0}", r.messageV1))
                                    sMsgNoSum.AppendLine(String.Format("messageV2: {0}", r.messageV2))
                                    sMsgNoSum.AppendLine(String.Format("messageV3: {0}", r.messageV3))
                                    sMsgNoSum.AppendLine(String.Format("messageV4: {0}", r.messageV4))
                                    ' Each record's block in the summary ends with two more blank
                                    ' line breaks to separate it from the next.
                                    sMsgNoSum.AppendLine(String.Format("{0}{0}", vbNewLine))
                                    iCount += 1
                                    ' Each response record is stored with a 1-based sequence
                                    ' number.
                                    vCARSAPManagerLocal.DoSaveToDatabase_Add_Lazada_Sales_WebService_Response(vAcCARLazadaSalesMID, iCount, sM1.msgTy, sM1.msgNo, sM1.msgId, sM1.message, sM1.messageV1, sM1.messageV2, sM1.messageV3, sM1.messageV4)

                                Next
                            Else
                                ' This text becomes the stored message summary when the service
                                ' returns an empty array.
                                sMsgNoSum.AppendLine("No response message was returned.")
                            End If

                            ' Success depends only on the last record's msgTy being "S". An empty
                            ' response leaves msgTy unset, which counts as FAILED.
                            If (sM1.msgTy = "S") Then
                                ' The status row stores the full message summary, the number of
                                ' response records, the last record's fields and the serialized
                                ' order JSON.
                                vCARSAPManagerLocal.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(vAcCARLazadaSalesMID,
                                                                                             Now, Me.SyncStartDate, Now, "SUCCESS", String.Empty, Me.SyncTriggerMethod.ToString(), Me.SyncBy,
                                                                                             sM1.msgTy, sMsgNoSum.ToString(),
                                                                                             result.Count(),
                                                                                             sM1.msgTy, sM1.msgNo, sM1.msgId, sM1.message, sM1.messageV1, sM1.messageV2, sM1.messageV3, sM1.messageV4, vSerializedParentDT_ECOMM_ORDERRECORD)

                                ' This call differs from the failure paths only in its counts.
                                ' This path passes 1, 1, 0, and every failure path passes 1, 0, 1.
                                AddToTaskLog(vSyncStartDate, vRowNumber, LZD_OrderId, 1, 1, 0, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", AcLocationID, AcLazadaStoreID, Orderdate.ToString("yyyy-MM-dd"), LZD_OrderId), sMsgNoSum.ToString())

                            Else
                                ' A non-"S" final message type is stored with the fixed reason
                                ' "Web Service error". The service's own text stays in the message
                                ' fields and the summary.
                                vCARSAPManagerLocal.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(vAcCARLazadaSalesMID,
                                                                                             Now, Me.SyncStartDate, Now, "FAILED", "Web Service error", Me.SyncTriggerMethod.ToString(), Me.SyncBy,
                                                                                              sM1.msgTy, sMsgNoSum.ToString(),
                                                                                             result.Count(),
                                                                                             sM1.msgTy, sM1.msgNo, sM1.msgId, sM1.message, sM1.messageV1, sM1.messageV2, sM1.messageV3, sM1.messageV4, vSerializedParentDT_ECOMM_ORDERRECORD)

                                AddToTaskLog(vSyncStartDate, vRowNumber, LZD_OrderId, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", AcLocationID, AcLazadaStoreID, Orderdate.ToString("yyyy-MM-dd"), LZD_OrderId), sMsgNoSum.ToString())
                            End If
                        Catch ex As Exception
                            ' Reached for conversion errors while building the request, for call
                            ' failures, and for a Nothing result. The error goes to both the
                            ' activity log and SyncErrorLog.
                            Me.DoAddLog(String.Format("Error:{0}", ex.Message))
                            Me.SyncErrorLog.AppendLine(lblProgress.Text)
                            Me.SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))


                            ' The record count and message fields are sent as zero and empty
                            ' because result may be Nothing. sM1.msgTy still holds the last record
                            ' read before the failure, if any was read.
                            vCARSAPManagerLocal.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(vAcCARLazadaSalesMID,
                                                                             Now, Me.SyncStartDate, Now, "FAILED", ex.Message, Me.SyncTriggerMethod.ToString(), Me.SyncBy,
                                                                             sM1.msgTy, sMsgNoSum.ToString(),
                                                                             0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, vSerializedParentDT_ECOMM_ORDERRECORD)

                            ' A single "E" response row records the exception. The four
                            ' message-value slots carry the order's IDs instead of service values.
                            vCARSAPManagerLocal.DoSaveToDatabase_Add_Lazada_Sales_WebService_Response(vAcCARLazadaSalesMID, 1, "E", String.Empty, String.Empty, ex.Message, vAcCARLazadaSalesMID, LZD_OrderId, AcLocationID, AcLazadaStoreID)

                            AddToTaskLog(vSyncStartDate, vRowNumber, LZD_OrderId, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3};{4}{4}Error:{4}{5}", AcLocationID, AcLazadaStoreID, Orderdate.ToString("yyyy-MM-dd"), LZD_OrderId, vbNewLine, ex.Message), ex.Message)
                        End Try
                    Else
                        ' No sync status or response row is written on this path. Only the
                        ' activity log, SyncErrorLog and the task log record the missing details.
                        Me.DoAddLog(String.Format("Unable to retrieve Lazada Sales Details for Order ID: {0}", LZD_OrderId))
                        Me.SyncErrorLog.AppendLine(lblProgress.Text)
                        Me.SyncErrorLog.AppendLine("Unable to retrieve Lazada Sales Details.")
                        AddToTaskLog(vSyncStartDate, vRowNumber, LZD_OrderId, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", AcLocationID, AcLazadaStoreID, Orderdate.ToString("yyyy-MM-dd"), LZD_OrderId), "Unable to retrieve Lazada Sales Details.")
                    End If
                    Catch exRow As Exception
                        ' Catches failures from the header field reads, the details query, and the
                        ' exception handlers inside this row. The status update stores only FAILED
                        ' and the exception text, with no response fields and no JSON.
                        Me.DoAddLog(String.Format("Error:{0}", exRow.Message))
                        Me.SyncErrorLog.AppendLine(lblProgress.Text)
                        Me.SyncErrorLog.AppendLine(String.Format("Error:{0}", exRow.Message))
                        vCARSAPManagerLocal.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(vAcCARLazadaSalesMID, Now, Me.SyncStartDate, Now, "FAILED", exRow.Message, Me.SyncTriggerMethod.ToString(), Me.SyncBy, String.Empty, String.Empty, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        AddToTaskLog(vSyncStartDate, vRowNumber, dr("LZD_OrderId").ToString, 1, 0, 1, String.Format("Location:{0};Store:{1};Order ID:{2};{3}{3}Error:{3}{4}", AcLocationID, AcLazadaStoreID, dr("LZD_OrderId").ToString, vbNewLine, exRow.Message), exRow.Message)
                    End Try

                Next
            Else
                ' Returning here skips the "Process completed." text, so the label keeps the error
                ' wording.
                lblProgress.Text = "Process completed with errors."
                Me.SyncErrorLog.AppendLine("Unable to retrieve Lazada Sales Header.")
                Me.SyncErrorLog.AppendLine(vErrMsg)
                Application.DoEvents()
                Return
            End If

            ' Reached after every row has been attempted, whatever each row's individual outcome
            ' was.
            lblProgress.Text = "Process completed."
            Application.DoEvents()
        Catch ex As Exception
            ' Catches failures outside the per-row handlers, such as building the manager or the
            ' header query throwing. AcLocationID then holds the last location read, or is empty
            ' if no row was read yet.
            lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncErrorLog.AppendLine(String.Format("Location ID: {0}", AcLocationID))
            Application.DoEvents()
        End Try
    End Sub

End Class
