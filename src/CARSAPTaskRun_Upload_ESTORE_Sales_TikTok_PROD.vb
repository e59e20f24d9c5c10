' Uploads e-store sales orders that are ready to post to a SOAP order web service, one order at a
' time, and records the outcome of each. DoSyncData updates the progress label and calls
' DoUploadSales_TikTok. That method reads the ready header rows through the manager object, reads
' each header's detail rows, and builds an order object with one item per detail row. It
' serializes the order to JSON for the audit record and passes the object itself to the service.
' Every response record is saved, the order's sync status is set from the last record's message
' type, and a task-log entry is written. Nested Try blocks keep failures to a single order, while
' the outer Catch covers the header fetch and setup.
Imports System.Web.Script.Serialization
Imports Newtonsoft.Json
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Security.Cryptography.X509Certificates
Imports DevExpress.XtraRichEdit
Imports DevExpress.Utils.Crypto
Imports System.Text
Imports System.Net
Imports System.Globalization

Public Class CARSAPTaskRun_Upload_ESTORE_Sales_TikTok_PROD
    Inherits CARSAPTaskBase

    Dim myConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As CARSAPTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' Sets the task identifier that the base class holds for this task; it is assigned when
        ' the object is constructed.
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_ESTORE_SALES_TIKTOK_PROD
    End Sub

    ''' <summary>
    ''' Runs the base DoSyncData first and then the upload, so any setup done by the base is
    ''' complete before orders are posted.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        lblProgress.Text = String.Format("Processing for TikTok Orders...")
        DoAddLog(lblProgress.Text)
        ' DoEvents lets the form repaint the label and log before the long, synchronous upload
        ' loop starts.
        Application.DoEvents()
        DoUploadSales_TikTok()


    End Sub

    ''' <summary>
    ''' Builds one column per public instance property of T, in the order reflection returns them,
    ''' then adds one row per item with the property values in that same order. Nullable(Of X)
    ''' properties get a column of type X, so null values need DBNull-compatible handling by the
    ''' table.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim dtResult As DataTable = New DataTable(GetType(T).Name)
        'Get all the properties
        Dim Props As Reflection.PropertyInfo() = GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        For Each prop As Reflection.PropertyInfo In Props


            'Setting column names as Property names
            Dim propType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            ' A property named Quantity always gets a Decimal column, whatever its declared type,
            ' so a string quantity such as "2.5" is stored in a numeric column.
            If prop.Name = "Quantity" Then
                dtResult.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dtResult.Columns.Add(prop.Name, propType)
            End If

        Next
        For Each item As T In items
            Dim values As Object() = New Object(Props.Length - 1) {}
            For i As Integer = 0 To Props.Length - 1
                'inserting property values to datatable rows
                values(i) = Props(i).GetValue(item, Nothing)
            Next
            ' Rows.Add takes the values by position, so values(i) must line up with the column
            ' created for Props(i) in the first loop.
            dtResult.Rows.Add(values)
        Next

        Return dtResult
    End Function

    Private Sub DoUploadSales_TikTok()
        ' Captured once per run, so every task-log entry from this run shares the same start
        ' timestamp.
        Dim strSyncStartDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim lngRecordCntr As Integer = 0
        Dim strStoreSalesMID As String = String.Empty
        Dim strAcLocationID As String = String.Empty
        Dim strAcTikTokStoreID As String = String.Empty
        ' A placeholder until the first header row is read; the outer Catch and the task-log text
        ' use whatever values were assigned last.
        Dim datOrderDate As Date = New Date(1899, 1, 1)
        Dim strOrderID As String = String.Empty
        Try
            Dim SAPManager As New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim dtSalesHead As DataTable = Nothing
            Dim strErrMsg As String = String.Empty
            ' A False result means no headers were read; strErrMsg then carries the reason, which
            ' is written to the sync error log.
            If SAPManager.DoGetTikTokSalesReadyUploadHeader(dtSalesHead, strErrMsg) Then
                dtSalesHead.TableName = "AcCARTikTokSalesM"

                Dim lngRowCnt As Integer = dtSalesHead.Rows.Count
                Dim lngCount As Integer = 0
                ' The bar maximum equals the header count, and the position is advanced once per
                ' order, so it ends full after the last order.
                pbarMaster.Properties.Maximum = lngRowCnt
                pbarMaster.Position = 0

                For Each row As DataRow In dtSalesHead.Rows
                    Try
                    strStoreSalesMID = row("AcCARTikTokSalesMID").ToString
                    strAcLocationID = row("AcLocationID").ToString
                    strAcTikTokStoreID = row("AcTikTokStoreID").ToString
                    datOrderDate = Convert.ToDateTime(row("OrderDate"))
                    strOrderID = row("TT_OrderID").ToString
                    ' lngRecordCntr is the sequence number passed to every AddToTaskLog call for
                    ' this order. lngCount drives the "[n/total Records]" text, for example "[3/10
                    ' Records]".
                    lngRecordCntr += 1
                    lngCount += 1
                    pbarMaster.Position += 1
                    lblProgress.Text = (String.Format("Posting: {0} [Order Date: {1}, Location: {2}, Store: {3}] [{4}/{5} Records]",
                                              strOrderID, datOrderDate.ToString("yyyy-MM-dd"), strAcLocationID, strAcTikTokStoreID, lngCount.ToString("n0"), lngRowCnt.ToString("n0")))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()




                    ' Stays Nothing unless the details call succeeds and fills it.
                    Dim dsSalesDetails As DataSet = Nothing
                    ' If the details cannot be read, nothing is posted or saved for this order;
                    ' the failure is logged and the loop moves on.
                    If SAPManager.DoGetTikTokSalesReadyUploadDetails(strStoreSalesMID, dsSalesDetails) Then
                        dsSalesDetails.Tables(0).TableName = "AcCARTikTokSalesD"
                        Dim strJSON As String = String.Empty
                        ' Created before the service call so the Catch below can still read msgTy
                        ' when the call throws. If the service returns no records, it stays this
                        ' empty object, and the msgTy check below then fails.
                        Dim objFinalResponse As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord
                        Dim responsePDMessage As New System.Text.StringBuilder

                        Try

                        '-------------------------------------------------------------JSON Experiment---------------------------------------
                        Dim dt As DataTable = dsSalesDetails.Tables(0).Copy
                        Dim lstRecordItem As New List(Of CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem)
                        ' An empty filter selects every row, and the sort argument orders them
                        ' ascending by ItemNo. Items therefore go out in item-number order,
                        ' whatever order the rows were stored in.
                        For Each drDetlsTemp As DataRow In dt.Select("", "ItemNo")
                            Dim objNewEStoreSalesDetlsRecord As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem
                            objNewEStoreSalesDetlsRecord.ItemNo = drDetlsTemp("ItemNo").ToString
                            objNewEStoreSalesDetlsRecord.ArticleCode = drDetlsTemp("AcStockID").ToString
                            objNewEStoreSalesDetlsRecord.UOM = drDetlsTemp("AcStockUOMID").ToString
                            ' These conversions run inside the per-order Try, so a DBNull or
                            ' unconvertible value here is recorded against this order only.
                            objNewEStoreSalesDetlsRecord.Quantity = Convert.ToDecimal(drDetlsTemp("Quantity")).ToString(CultureInfo.InvariantCulture)
                            objNewEStoreSalesDetlsRecord.Site = drDetlsTemp("AcLocationID").ToString

                            With objNewEStoreSalesDetlsRecord
                                ' "F2" rounds to two decimals using the invariant culture's
                                ' separator, e.g. 1234.5 becomes "1234.50".
                                .TotalBeforeDiscount = Convert.ToDecimal(drDetlsTemp("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                .TotalAfterDiscount = Convert.ToDecimal(drDetlsTemp("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                .TaxAmount = Convert.ToDecimal(drDetlsTemp("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture)
                                .TaxCode = drDetlsTemp("AcTaxID").ToString
                                .CancelReason = drDetlsTemp("CancelReason").ToString
                            End With

                            lstRecordItem.Add(objNewEStoreSalesDetlsRecord)
                        Next

                        ' The payload nests as order, then RECORD, then one Header and an Item
                        ' array; only the header values come from the current header row.
                        Dim objNewCARTikTokSales As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER
                        Dim objNewCARTikTokSalesRecord As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORD
                        Dim objNewCARTikTokSalesRecordHead As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeader
                        With objNewCARTikTokSalesRecordHead
                            .Operation = row("Operation").ToString
                            .Customer = row("AcCustomerID").ToString
                            .Reference = row("Reference").ToString
                            ' Only the date part is kept, as eight digits, so any time of day in
                            ' OrderDateTime is dropped.
                            .OrderDateTime = Convert.ToDateTime(row("OrderDateTime")).ToString("yyyyMMdd")
                            .HeaderDiscount = Convert.ToDecimal(row("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            .ShippingFee = Convert.ToDecimal(row("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                            .CommissionAmount = Convert.ToDecimal(row("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            .Courier = row("Courier").ToString
                            .CourierTracking = row("CourierTracking").ToString
                        End With

                        With objNewCARTikTokSalesRecord
                            .Header = objNewCARTikTokSalesRecordHead
                            ' With no detail rows, Item is left unset rather than given an empty
                            ' array.
                            If lstRecordItem.Count > 0 Then
                                .Item = lstRecordItem.ToArray
                            End If
                        End With

                        objNewCARTikTokSales.RECORD = objNewCARTikTokSalesRecord

                        Dim settings As JsonSerializerSettings = New JsonSerializerSettings
                        ' In Newtonsoft.Json, 1 is NullValueHandling.Ignore, so null properties,
                        ' such as an unset Item array, are left out of the JSON. A
                        ' MissingMemberHandling of 0 is Ignore.
                        settings.NullValueHandling = 1
                        settings.MissingMemberHandling = 0
                        settings.StringEscapeHandling = StringEscapeHandling.Default
                        settings.Formatting = 1   'Indented / "Pretty" 
                        ' strJSON is only the stored copy of the request; the service call below
                        ' sends the object, not this string.
                        strJSON = JsonConvert.SerializeObject(objNewCARTikTokSales, settings)

                        '------------------------------------------------------------------------------------------------------------------

                        'Web Service for TikTok Sales
                        Dim objSalesReqClient As New CaringSAP_PROD_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService
                        Dim objAPIResponse() As CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord = Nothing

                            Dim myCache As New CredentialCache
                            Dim cred As New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                            ' The credentials are registered for the service URL under the Basic
                            ' scheme, so they apply only to requests for that URI.
                            myCache.Add(New Uri(ServiceUrl), "Basic", cred)
                            objSalesReqClient.Credentials = myCache
                            ' Forces SOAP 1.1 for this proxy instance.
                            objSalesReqClient.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap11
                            objAPIResponse = objSalesReqClient.SI_ECOMM_ORDER_SYNC_OUT(objNewCARTikTokSales)

                            responsePDMessage = New StringBuilder
                            If objAPIResponse.Length > 0 Then
                                Dim lngSeqNo As Integer = 0
                                ' objFinalResponse is overwritten on each pass, so after the loop
                                ' it holds the last record returned.
                                For Each objItem As ValbeRo.WelviDex_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord In objAPIResponse
                                    objFinalResponse = objItem

                                    responsePDMessage.AppendLine(String.Format("msgTy: {0}", objItem.msgTy))
                                    responsePDMessage.AppendLine(String.Format("msgNo: {0}", objItem.msgNo))
                                    responsePDMessage.AppendLine(String.Format("msgId: {0}", objItem.msgId))
                                    responsePDMessage.AppendLine(String.Format("message: {0}", objItem.message))
                                    responsePDMessage.AppendLine(String.Format("messageV1: {0}", objItem.messageV1))
                                    responsePDMessage.AppendLine(String.Format("messageV2: {0}", objItem.messageV2))
                                    responsePDMessage.AppendLine(String.Format("messageV3: {0}", objItem.messageV3))
                                    responsePDMessage.AppendLine(String.Format("messageV4: {0}", objItem.messageV4))
                                    ' AppendLine after two CRLFs leaves blank lines between
                                    ' records in the combined message text.
                                    responsePDMessage.AppendLine(String.Format("{0}{0}", vbCrLf))

                                    ' Incremented before the save, so the first response record is
                                    ' stored with sequence number 1.
                                    lngSeqNo += 1

                                    SAPManager.DoSaveToDatabase_Add_TikTok_Sales_WebService_Response(strStoreSalesMID, lngSeqNo, objFinalResponse.msgTy, objFinalResponse.msgNo, objFinalResponse.msgId, objFinalResponse.message,
                                                            objFinalResponse.messageV1, objFinalResponse.messageV2, objFinalResponse.messageV3, objFinalResponse.messageV4)
                                Next
                            Else
                                responsePDMessage.AppendLine("No response message was returned.")
                            End If

                            ' Success depends only on the last record's type being "S"; earlier
                            ' records, even errors, do not change the outcome. The saved count is
                            ' the number of records returned.
                            If objFinalResponse.msgTy = "S" Then
                                SAPManager.DoSaveToDatabase_Update_TikTok_Sales_Sync_Status(strStoreSalesMID, Now, SyncStartDate, Now, "SUCCESS", String.Empty,
                                            SyncTriggerMethod.ToString, SyncBy, objFinalResponse.msgTy, responsePDMessage.ToString, objAPIResponse.Count,
                                            objFinalResponse.msgTy, objFinalResponse.msgNo, objFinalResponse.msgId, objFinalResponse.message,
                                            objFinalResponse.messageV1, objFinalResponse.messageV2, objFinalResponse.messageV3, objFinalResponse.messageV4, strJSON)
                                ' The numeric arguments are 1,1,0 here and 1,0,1 in the failure
                                ' branch and in every error path below.
                                AddToTaskLog(strSyncStartDate, lngRecordCntr, strOrderID, 1, 1, 0, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}",
                                                                                                       strAcLocationID, strAcTikTokStoreID, datOrderDate.ToString("yyyy-MM-dd"), strOrderID), responsePDMessage.ToString)
                            Else
                                SAPManager.DoSaveToDatabase_Update_TikTok_Sales_Sync_Status(strStoreSalesMID, Now, SyncStartDate, Now, "FAILED", "Web Service error",
                                            SyncTriggerMethod.ToString, SyncBy, objFinalResponse.msgTy, responsePDMessage.ToString, objAPIResponse.Count,
                                            objFinalResponse.msgTy, objFinalResponse.msgNo, objFinalResponse.msgId, objFinalResponse.message,
                                            objFinalResponse.messageV1, objFinalResponse.messageV2, objFinalResponse.messageV3, objFinalResponse.messageV4, strJSON)
                                AddToTaskLog(strSyncStartDate, lngRecordCntr, strOrderID, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}",
                                                                                                       strAcLocationID, strAcTikTokStoreID, datOrderDate.ToString("yyyy-MM-dd"), strOrderID), responsePDMessage.ToString)
                            End If

                        Catch ex As Exception

                            ' Any error after the header row was read lands here: a bad detail
                            ' value, serialization, the service call, or a save. The status update
                            ' gets whatever message text was collected before the error, a count
                            ' of 0, and strJSON, which is empty if serialization never ran.
                            DoAddLog(String.Format("Error:{0}", ex.Message))
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))
                            SAPManager.DoSaveToDatabase_Update_TikTok_Sales_Sync_Status(strStoreSalesMID, Now, SyncStartDate, Now, "FAILED", ex.Message,
                                            SyncTriggerMethod.ToString, SyncBy, objFinalResponse.msgTy, responsePDMessage.ToString, 0,
                                            String.Empty, String.Empty, String.Empty, String.Empty,
                                            String.Empty, String.Empty, String.Empty, String.Empty, strJSON)
                            ' Stores one type "E" response row with sequence 1 and puts the
                            ' order's identifiers in the four messageV slots, so the failure can
                            ' be found with the other response rows.
                            SAPManager.DoSaveToDatabase_Add_TikTok_Sales_WebService_Response(strStoreSalesMID, 1, "E", String.Empty, String.Empty, ex.Message, strStoreSalesMID, strOrderID, strAcLocationID, strAcTikTokStoreID)
                            AddToTaskLog(strSyncStartDate, lngRecordCntr, strOrderID, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3};{4}{4}Error:{4}{5}",
                                                                                                       strAcLocationID, strAcTikTokStoreID, datOrderDate.ToString("yyyy-MM-dd"), strOrderID, vbCrLf, ex.Message), ex.Message)
                        End Try
                    Else
                        ' The branch the existing comment describes; no sync-status update is made
                        ' here, only the log, the error log and a failed task-log entry.
                        DoAddLog(String.Format("Unable to retrieve TikTok Sales Details for Order ID: {0}", strOrderID))
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine("Unable to retrieve TikTok Sales Details.")
                        AddToTaskLog(strSyncStartDate, lngRecordCntr, strOrderID, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}",
                                                                                               strAcLocationID, strAcTikTokStoreID, datOrderDate.ToString("yyyy-MM-dd"), strOrderID), "Unable to retrieve TikTok Sales Details.")
                    End If
                    Catch exRow As Exception
                        ' Catches errors from reading or converting the header fields and from the
                        ' error handling of the inner Catch. The sync-status update it makes
                        ' carries no response text and no JSON.
                        DoAddLog(String.Format("Error:{0}", exRow.Message))
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine(String.Format("Error:{0}", exRow.Message))
                        SAPManager.DoSaveToDatabase_Update_TikTok_Sales_Sync_Status(strStoreSalesMID, Now, SyncStartDate, Now, "FAILED", exRow.Message,
                                        SyncTriggerMethod.ToString, SyncBy, String.Empty, String.Empty, 0,
                                        String.Empty, String.Empty, String.Empty, String.Empty,
                                        String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        ' The order ID is read straight from the current row, and the order date
                        ' is left out of the summary, because the failure may have happened while
                        ' those variables were being assigned.
                        AddToTaskLog(strSyncStartDate, lngRecordCntr, row("TT_OrderID").ToString, 1, 0, 1, String.Format("Location:{0};Store:{1};Order ID:{2};{3}{3}Error:{3}{4}",
                                                                                               strAcLocationID, strAcTikTokStoreID, row("TT_OrderID").ToString, vbCrLf, exRow.Message), exRow.Message)
                    End Try


                Next
                ' Set even when some orders failed; per-order failures are reported only through
                ' SyncErrorLog and the task log.
                lblProgress.Text = (String.Format("Process completed."))
                Application.DoEvents()
            Else
                lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to retrieve TikTok Sales Header.")
                SyncErrorLog.AppendLine(strErrMsg)
                Application.DoEvents()
            End If


        Catch ex As Exception
            lblProgress.Text = (String.Format("Process completed with errors."))
            SyncErrorLog.AppendLine(ex.Message)
            ' strAcLocationID holds the location of the last order reached, which shows where the
            ' run stopped.
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strAcLocationID))
            Application.DoEvents()
        End Try
    End Sub
End Class
