' Uploads TikTok e-store orders that are ready for posting to an SAP order web service, one order
' at a time, and records the outcome of each. DoSyncData runs the base step and then
' DoUploadSales_TikTok. That method reads the ready order headers through CaringSAPManager, loads
' each order's lines and builds a DT_ECOMM_ORDER with one header and its items. It sends the order
' over SOAP 1.1 with Basic credentials taken from the base class. It saves every reply record,
' sets the order's sync status to SUCCESS or FAILED with the payload stored as JSON, and adds a
' task log entry.
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Reflection
Imports System.Text
Imports CsvHelper
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet.Commands
Imports Newtonsoft.Json
Imports SmartAccLibrary.SAPIntegrationClasses
Imports System.Linq

Public Class CARSAPTaskRun_Upload_ESTORE_Sales_TikTok_QAS
    Inherits CARSAPTaskBase

    Dim myConnection As New SqlConnection


    Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()

        ' Tags this instance with the TikTok QAS upload task value, held in the AcCARSAPTaskMID
        ' member of CARSAPTaskBase.
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_ESTORE_SALES_TIKTOK_QAS
    End Sub

    ''' <summary>
    ''' Runs the base step first, then hands all per-order work to DoUploadSales_TikTok.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        lblProgress.Text = String.Format("Processing for TikTok Orders...")
        DoAddLog(lblProgress.Text)
        ' The work runs on the UI thread, so pumping messages here lets the label repaint before
        ' the long upload loop starts.
        Application.DoEvents()
        DoUploadSales_TikTok()

    End Sub

    ''' <summary>
    ''' Builds a DataTable named after T, with one column per public instance property and one row
    ''' per item. Each row's values are read in the same property order that created the columns, so
    ''' values and columns line up. An empty list gives a table with columns but no rows.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dataTable As New DataTable(GetType(T).Name)

        Dim infos = GetType(T).GetProperties(BindingFlags.Instance Or BindingFlags.[Public])
        For Each info In infos
            ' DataColumn does not accept Nullable(Of T) types, so a property of type Integer?
            ' becomes an Integer column, while a String property stays String.
            Dim columnType = If(info.PropertyType.IsGenericType AndAlso info.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(info.PropertyType), info.PropertyType)
            ' A property named Quantity always gets a Decimal column whatever its declared type,
            ' so its value must convert to Decimal when the row is added.
            If info.Name = "Quantity" Then
                dataTable.Columns.Add(info.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(info.Name, columnType)
            End If

        Next

        For Each item In items
            Dim values = New Object(infos.Length - 1) {}
            For i = 0 To infos.Length - 1
                values(i) = infos(i).GetValue(item, Nothing)
            Next
            dataTable.Rows.Add(values)
        Next

        Return dataTable
    End Function

    Private Sub DoUploadSales_TikTok()

        ' Taken once per run, so every task log entry from this run shares the same timestamp.
        Dim tsNow As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Running sequence number passed to AddToTaskLog; it counts every order that got past its
        ' column reads, including ones that later fail.
        Dim iCountProcess As Integer = 0

        ' Declared outside the Try so the Catch blocks can still report the values last read;
        ' after a failed read they may still hold the previous order's values.
        Dim strAcCARTikTokSalesMID As String = String.Empty
        Dim strAcLocationID As String = String.Empty
        Dim strAcTikTokStoreID As String = String.Empty
        ' Placeholder value until the first order's date is read.
        Dim dtOrderDate As Date = New Date(1899, 1, 1)
        Dim strTT_OrderID As String = String.Empty

        Try

            Dim myVALLAVIAManager As New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim dtTikTokSales As DataTable = Nothing
            Dim strDBErrMsg As String = String.Empty

            ' Returns False with strDBErrMsg filled when the headers cannot be read; that path
            ' uploads nothing and reports the message to SyncErrorLog.
            If myVALLAVIAManager.DoGetTikTokSalesReadyUploadHeader(dtTikTokSales, strDBErrMsg) = True Then

                dtTikTokSales.TableName = "AcCARTikTokSalesM"

                Dim iTotalRecord As Integer = dtTikTokSales.Rows.Count
                Dim iCountRecord As Integer = 0
                ' The bar's maximum is the header count, and it advances by one per order before
                ' that order is posted.
                pbarMaster.Properties.Maximum = iTotalRecord
                pbarMaster.Position = 0

                For Each drTikTokSales As DataRow In dtTikTokSales.Rows
                    Try

                    ' Every column here, and in the payload built below, is read before the
                    ' web service Try. A DBNull or bad value in a date or amount makes Convert throw
                    ' into the per-row Catch, which marks this order FAILED and moves to the next.
                    strAcCARTikTokSalesMID = drTikTokSales("AcCARTikTokSalesMID").ToString()
                    strAcLocationID = drTikTokSales("AcLocationID").ToString
                    strAcTikTokStoreID = drTikTokSales("AcTikTokStoreID").ToString()
                    dtOrderDate = Convert.ToDateTime(drTikTokSales("OrderDate"))
                    strTT_OrderID = drTikTokSales("TT_OrderID").ToString

                    iCountProcess += 1
                    iCountRecord += 1

                    pbarMaster.Position += 1
                    lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}, Store: {3}] [{4}/{5} Records]", strTT_OrderID, dtOrderDate.ToString("yyyy-MM-dd"), strAcLocationID, strAcTikTokStoreID, iCountRecord.ToString("n0"), iTotalRecord.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    Dim dsPosointCashSales As DataSet = Nothing

                    ' Lines are fetched by the header ID. When this returns False, nothing is
                    ' posted, saved or logged for the order, and the loop moves on.
                    If myVALLAVIAManager.DoGetTikTokSalesReadyUploadDetails(strAcCARTikTokSalesMID, dsPosointCashSales) = True Then

                        dsPosointCashSales.Tables(0).TableName = "AcCARTikTokSalesD"

                        Dim dtSales As DataTable = dsPosointCashSales.Tables(0).Copy()

                        Dim ls_DT_ECOMM_ORDERRECORDItem As New List(Of CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem)

                        ' An empty filter with a sort of ItemNo returns every line ordered by
                        ' ItemNo, so the items array follows item order.
                        For Each drSales As DataRow In dtSales.Select("", "ItemNo")

                            Dim DT_ECOMM_ORDERRECORDItem As New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem

                            DT_ECOMM_ORDERRECORDItem.ItemNo = drSales("ItemNo").ToString
                            DT_ECOMM_ORDERRECORDItem.ArticleCode = drSales("AcStockID").ToString
                            DT_ECOMM_ORDERRECORDItem.UOM = drSales("AcStockUOMID").ToString
                            DT_ECOMM_ORDERRECORDItem.Quantity = Convert.ToDecimal(drSales("Quantity"))
                            DT_ECOMM_ORDERRECORDItem.Site = drSales("AcLocationID").ToString

                            With DT_ECOMM_ORDERRECORDItem
                                ' Amounts are sent as text with two decimals, for example 12.5
                                ' becomes "12.50", using the current culture's decimal separator.
                                .TotalBeforeDiscount = Convert.ToDecimal(drSales("TotalBeforeDiscount")).ToString("F2")
                                .TotalAfterDiscount = Convert.ToDecimal(drSales("TotalAfterDiscount")).ToString("F2")
                                .TaxAmount = Convert.ToDecimal(drSales("TaxAmount")).ToString("F2")
                                .TaxCode = drSales("AcTaxID").ToString
                                .CancelReason = drSales("CancelReason").ToString

                            End With

                            ls_DT_ECOMM_ORDERRECORDItem.Add(DT_ECOMM_ORDERRECORDItem)


                        Next

                        Dim DT_ECOMM_ORDER As New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER
                        Dim DT_ECOMM_ORDERRECORD As New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORD

                        Dim DT_ECOMM_ORDERRECORDHeader As New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeader
                        DT_ECOMM_ORDERRECORDHeader.Operation = drTikTokSales("Operation").ToString

                        DT_ECOMM_ORDERRECORDHeader.Customer = drTikTokSales("AcCustomerID").ToString
                        DT_ECOMM_ORDERRECORDHeader.Reference = drTikTokSales("Reference").ToString

                        With DT_ECOMM_ORDERRECORDHeader
                            ' Only the date part is sent, as yyyyMMdd; the time of the order is
                            ' dropped.
                            .OrderDateTime = Convert.ToDateTime(drTikTokSales("OrderDateTime")).ToString("yyyyMMdd")
                            .HeaderDiscount = Convert.ToDecimal(drTikTokSales("HeaderDiscount")).ToString("F2")
                            .ShippingFee = Convert.ToDecimal(drTikTokSales("ShippingFee")).ToString("F2")
                            .CommissionAmount = Convert.ToDecimal(drTikTokSales("CommissionAmount")).ToString("F2")
                            .Courier = drTikTokSales("Courier").ToString
                            .CourierTracking = drTikTokSales("CourierTracking").ToString
                        End With

                        With DT_ECOMM_ORDERRECORD
                            .Header = DT_ECOMM_ORDERRECORDHeader
                            ' With no lines, Item stays Nothing, and the Ignore null setting below
                            ' leaves it out of the stored JSON.
                            If ls_DT_ECOMM_ORDERRECORDItem.Count > 0 Then
                                .Item = ls_DT_ECOMM_ORDERRECORDItem.ToArray
                            End If
                        End With

                        DT_ECOMM_ORDER.RECORD = DT_ECOMM_ORDERRECORD

                        ' The JSON is only stored with the sync status; the web service receives
                        ' the DT_ECOMM_ORDER object itself.
                        Dim json_settings As New JsonSerializerSettings()
                        json_settings.NullValueHandling = NullValueHandling.Ignore
                        json_settings.MissingMemberHandling = MissingMemberHandling.Ignore
                        json_settings.StringEscapeHandling = StringEscapeHandling.Default
                        json_settings.Formatting = Formatting.Indented

                        Dim serializeJSon As String = JsonConvert.SerializeObject(DT_ECOMM_ORDER, json_settings)

                        Dim WebService As New CaringSAP_QAS_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService
                        Dim Responses As CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord() = Nothing
                        ' Created before the call so that the Catch and the status check can read
                        ' msgTy even when the call throws or returns no records.
                        Dim Response As New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord
                        Dim strResponseMessage As New StringBuilder

                        Try

                            Dim cache As New System.Net.CredentialCache
                            Dim e As New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                            Dim u As String = ServiceUrl

                            ' The credential is bound to ServiceUrl with the Basic scheme; a
                            ' malformed URL makes New Uri throw into the Catch below, marking the
                            ' order FAILED.
                            cache.Add(New Uri(u), "Basic", e)
                            WebService.Credentials = cache
                            WebService.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap11

                            Responses = WebService.SI_ECOMM_ORDER_SYNC_OUT(DT_ECOMM_ORDER)
                            strResponseMessage = New StringBuilder

                            ' Each reply record is appended to the message text and saved with a
                            ' 1-based index, for example three records are saved as 1, 2 and 3.
                            If Responses.Length > 0 Then
                                Dim idxResult As Integer = 0

                                For Each iResponse As CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord In Responses
                                    ' Response is overwritten on every pass, so after the loop it
                                    ' holds the last record.
                                    Response = iResponse
                                    strResponseMessage.AppendLine(String.Format("msgTy: {0}", iResponse.msgTy))
                                    strResponseMessage.AppendLine(String.Format("msgNo: {0}", iResponse.msgNo))
                                    strResponseMessage.AppendLine(String.Format("msgId: {0}", iResponse.msgId))
                                    strResponseMessage.AppendLine(String.Format("message: {0}", iResponse.message))
                                    strResponseMessage.AppendLine(String.Format("messageV1: {0}", iResponse.messageV1))
                                    strResponseMessage.AppendLine(String.Format("messageV2: {0}", iResponse.messageV2))
                                    strResponseMessage.AppendLine(String.Format("messageV3: {0}", iResponse.messageV3))
                                    strResponseMessage.AppendLine(String.Format("messageV4: {0}", iResponse.messageV4))
                                    ' Two CRLFs plus AppendLine's own newline leave blank lines
                                    ' between records in the message.
                                    strResponseMessage.AppendLine(String.Format("{0}{0}", vbCrLf))

                                    idxResult += 1
                                    myVALLAVIAManager.DoSaveToDatabase_Add_TikTok_Sales_WebService_Response(strAcCARTikTokSalesMID, idxResult, Response.msgTy, Response.msgNo, Response.msgId, Response.message, Response.messageV1, Response.messageV2, Response.messageV3, Response.messageV4)
                                Next
                            Else
                                strResponseMessage.AppendLine("No response message was returned.")
                            End If

                            ' Only the last record's msgTy decides the status: replies typed S, E
                            ' then S count as SUCCESS, and S then E counts as FAILED. With an
                            ' empty array, Response is still the instance made before the call.
                            If Response.msgTy = "S" Then
                                myVALLAVIAManager.DoSaveToDatabase_Update_TikTok_Sales_Sync_Status(strAcCARTikTokSalesMID, Now, SyncStartDate, Now, "SUCCESS", String.Empty, SyncTriggerMethod.ToString, SyncBy,
                                                                 Response.msgTy, strResponseMessage.ToString, Responses.Count, Response.msgTy, Response.msgNo, Response.msgId,
                                                                 Response.message, Response.messageV1, Response.messageV2, Response.messageV3, Response.messageV4, serializeJSon)
                                ' The three numeric arguments are 1, 1, 0 on success and 1, 0, 1
                                ' on every failure path in this method.
                                AddToTaskLog(tsNow, iCountProcess, strTT_OrderID, 1, 1, 0, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", strAcLocationID, strAcTikTokStoreID, dtOrderDate.ToString("yyyy-MM-dd"), strTT_OrderID), strResponseMessage.ToString)

                            Else
                                myVALLAVIAManager.DoSaveToDatabase_Update_TikTok_Sales_Sync_Status(strAcCARTikTokSalesMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString, SyncBy,
                                                                 Response.msgTy, strResponseMessage.ToString, Responses.Count, Response.msgTy, Response.msgNo, Response.msgId,
                                                                 Response.message, Response.messageV1, Response.messageV2, Response.messageV3, Response.messageV4, serializeJSon)

                                AddToTaskLog(tsNow, iCountProcess, strTT_OrderID, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", strAcLocationID, strAcTikTokStoreID, dtOrderDate.ToString("yyyy-MM-dd"), strTT_OrderID), strResponseMessage.ToString)
                            End If

                        Catch ex As Exception
                            ' Any exception from the call, the reply handling or the saves above
                            ' lands here and marks only this order as FAILED.
                            DoAddLog(String.Format("Error:{0}", ex.Message))

                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))

                            ' Response.msgTy is whatever Response held when the exception struck:
                            ' the pre-call instance or a reply record. All other reply fields are
                            ' sent empty and the count as 0.
                            myVALLAVIAManager.DoSaveToDatabase_Update_TikTok_Sales_Sync_Status(strAcCARTikTokSalesMID, Now, SyncStartDate, Now, "FAILED", ex.Message, SyncTriggerMethod.ToString, SyncBy,
                                                                 Response.msgTy, strResponseMessage.ToString, 0, String.Empty, String.Empty, String.Empty,
                                                                 String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, serializeJSon)

                            ' Adds an error reply row of type E at index 1. Its message is the
                            ' exception text, and the four messageV slots carry the header ID,
                            ' order ID, location and store instead of reply values.
                            myVALLAVIAManager.DoSaveToDatabase_Add_TikTok_Sales_WebService_Response(strAcCARTikTokSalesMID, 1, "E", String.Empty, String.Empty, ex.Message, strAcCARTikTokSalesMID, strTT_OrderID, strAcLocationID, strAcTikTokStoreID)
                            AddToTaskLog(tsNow, iCountProcess, strTT_OrderID, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3};{4}{4}Error:{4}{5}", strAcLocationID, strAcTikTokStoreID, dtOrderDate.ToString("yyyy-MM-dd"), strTT_OrderID, vbCrLf, ex.Message), ex.Message)

                        End Try
                    End If

                    Catch exRow As Exception
                        ' Catches failures outside the web service Try: bad column values, the
                        ' detail fetch, payload building, or an exception thrown while saving
                        ' inside the inner Catch.
                        DoAddLog(String.Format("Error:{0}", exRow.Message))

                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine(String.Format("Error:{0}", exRow.Message))

                        ' All reply fields and the JSON are sent empty, since the payload may not
                        ' have been built.
                        myVALLAVIAManager.DoSaveToDatabase_Update_TikTok_Sales_Sync_Status(strAcCARTikTokSalesMID, Now, SyncStartDate, Now, "FAILED", exRow.Message, SyncTriggerMethod.ToString, SyncBy,
                                                             String.Empty, String.Empty, 0, String.Empty, String.Empty, String.Empty,
                                                             String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        ' TT_OrderID is read again from the row rather than from strTT_OrderID,
                        ' because that variable may still hold the previous order's value if the
                        ' failure came before it was set.
                        AddToTaskLog(tsNow, iCountProcess, drTikTokSales("TT_OrderID").ToString, 1, 0, 1, String.Format("Location:{0};Store:{1};Order ID:{2};{3}{3}Error:{3}{4}", strAcLocationID, strAcTikTokStoreID, drTikTokSales("TT_OrderID").ToString, vbCrLf, exRow.Message), exRow.Message)
                    End Try

                Next

                ' Set even when individual orders failed; those failures are recorded in
                ' SyncErrorLog and the task log instead.
                lblProgress.Text = "Process completed."
            Else
                lblProgress.Text = "Process completed with errors."

                SyncErrorLog.AppendLine("Unable to retrieve TikTok Sales Header.")
                SyncErrorLog.AppendLine(strDBErrMsg)

                Application.DoEvents()

            End If

            Application.DoEvents()
        Catch ex As Exception

            ' Reached when the manager or header fetch throws, or when a per-row Catch itself
            ' throws; the loop then stops and the remaining orders are left for a later run.
            lblProgress.Text = "Process completed with errors."

            SyncErrorLog.AppendLine(ex.Message)
            ' Holds the location of the last order read, or an empty string if no order was
            ' reached.
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strAcLocationID))

            Application.DoEvents()
        End Try
    End Sub
End Class
