' Uploads e-commerce sales orders that are ready for upload to a SAP SOAP service, one order per
' call, and records each outcome. DoSyncData runs after the base step, updates the progress label
' and calls DoUploadECom_SalesOrder. That method reads the order headers, then for each header
' fetches its lines and tenders and maps them into the service's record types. It serializes the
' request to JSON for storage, posts the object with Basic credentials, and saves every response
' message plus a SUCCESS or FAILED status. The progress bar, label, SyncErrorLog and task log are
' inherited state updated as each order passes; ToDataTable is a standalone reflection helper not
' used by the upload path.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Globalization

Public Class BIGSAPTaskRun_Upload_ECOM_Sales_Order_PROD
    Inherits CARSAPTaskBase
    Private myConnection As New SqlConnection

    ''' <summary>
    ''' Passes the trigger method straight to the base implementation and adds no behaviour of its
    ''' own.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' The task enum value set here identifies which task this instance runs and is in place
        ' before any run starts.
        AcCARSAPTaskMID = CARSAPTaskEnum.BIG_UPLOAD_ECOM_SALES_ORDER_PROD
    End Sub

    ''' <summary>
    ''' The base step runs first, then DoEvents lets the label repaint before the long, blocking
    ''' upload loop begins.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        lblProgress.Text = String.Format("Processing for ECom Sales Orders...")
        DoAddLog(lblProgress.Text)
        Application.DoEvents()
        Me.DoUploadECom_SalesOrder()
    End Sub
    ''' <summary>
    ''' Builds a table named after T with one column per public instance property, in the order
    ''' reflection returns them. Nullable(Of X) is unwrapped to X because a DataColumn cannot hold a
    ''' Nullable type. A property named Quantity always gets a Decimal column whatever its declared
    ''' type, so its values must convert to Decimal or Rows.Add throws; a String "2.5" is accepted,
    ''' "abc" is not.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dataTable As DataTable = New DataTable(GetType(T).Name)
        Dim Props As System.Reflection.PropertyInfo() = GetType(T).GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)

        For Each prop As System.Reflection.PropertyInfo In Props
            Dim type = If((prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of ))), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            If prop.Name = "Quantity" Then
                dataTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(prop.Name, type)
            End If

        Next

        For Each item As T In items
            ' Values are filled from the same Props array that defined the columns, so value index
            ' i always lands in column i.
            Dim values(Props.Length - 1) As Object

            For i As Integer = 0 To Props.Length - 1
                values(i) = Props(i).GetValue(item, Nothing)
            Next

            dataTable.Rows.Add(values)
        Next

        Return dataTable
    End Function
    Private Sub DoUploadECom_SalesOrder()

        ' One timestamp string is captured at the start and passed to every AddToTaskLog call, so
        ' all task log entries of this run share it.
        Dim myDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        ' Ctr and myCtr rise together once per header row; Ctr is the sequence passed to the task
        ' log, myCtr drives the progress text.
        Dim Ctr As Integer = 0

        Dim myAcBIGEcomSalesMID As String = String.Empty
        Dim myAcLocationID As String = String.Empty
        ' These hold the current order's values; if the run fails before the first row is read,
        ' the outer catch logs an empty location ID.
        Dim myOrderDate As Date = New Date(1899, 1, 1)

        Try
            ' One manager is created per run on the base connection string, and every read and
            ' status write in the loop goes through it.
            Dim CaringSAPManager As New CaringSAPManager(myDBConnection.DBConnectionString)
            Dim dt As DataTable = Nothing
            Dim ErrMsg As String = String.Empty

            ' dt is filled by reference; on False the method skips the loop entirely and records
            ' ErrMsg instead.
            If CaringSAPManager.DoGetEComSalesOrdersReadyUploadHeader(dt, ErrMsg) Then
                dt.TableName = "AcBIGEcomSalesM"
                Dim myRecCount As Integer = dt.Rows.Count
                Dim myCtr As Integer = 0
                ' The bar's maximum is the header count and the position rises once per order
                ' before its details are fetched, so it reaches the end even when orders fail.
                pbarMaster.Properties.Maximum = myRecCount
                pbarMaster.Position = 0

                For Each OrderMasterRow As DataRow In dt.Rows
                    myAcBIGEcomSalesMID = OrderMasterRow("AcBIGEcomSalesMID").ToString
                    myAcLocationID = OrderMasterRow("AcLocationID").ToString
                    ' Any exception outside the inner Try ends the whole run and skips every
                    ' remaining order. That includes a DBNull here. The line and header
                    ' mapping and the service call are handled per order.
                    myOrderDate = Convert.ToDateTime(OrderMasterRow("OrderDate"))
                    Ctr += 1
                    myCtr += 1

                    pbarMaster.Position += 1
                    ' The {0} and {3} slots always receive String.Empty. Counts use "n0" grouping,
                    ' so the second of 1250 orders shows "[2/1,250 Records]" under a culture that
                    ' groups with commas.
                    lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}, Store: {3}] [{4}/{5} Records]", String.Empty, myOrderDate.ToString("yyyy-MM-dd"), myAcLocationID, String.Empty, myCtr.ToString("n0"), myRecCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    ' Lets the form repaint and handle input between orders, since the loop
                    ' otherwise holds the thread until every order is done.
                    Application.DoEvents()

                    Dim myResultDS As DataSet = Nothing
                    ' The details DataSet must contain at least two tables, lines first and
                    ' tenders second. Naming Tables(1) happens outside the inner Try, so a DataSet
                    ' with only one table ends the whole run.
                    If CaringSAPManager.DoGetEComSalesOrdersReadyUploadDetails(myAcBIGEcomSalesMID, myResultDS) Then
                        With myResultDS
                            .Tables(0).TableName = "AcBIGEcomSalesD"
                            .Tables(1).TableName = "AcBIGEcomSalesMTender"
                        End With
                        Dim myJSONRequest As String = String.Empty
                        ' Declared before the inner Try so the catch can still read msgTy; it
                        ' starts as an empty record and ends as the last response record received.
                        Dim recSalesOrderWebServices As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord
                        ' Collects the formatted response text; it lives outside the Try so the
                        ' catch can save whatever was gathered before the failure.
                        Dim sw As New StringBuilder

                        Try

                        Dim dtAcBIGEcomSalesD As DataTable = myResultDS.Tables(0).Copy
                        Dim dtAcBIGEcomSalesMTender As DataTable = myResultDS.Tables(1).Copy

                        'OrderLevel
                        Dim dtOrder_Items As New List(Of CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem)
                        ' An empty filter returns every line, sorted by ItemNo according to that
                        ' column's data type; a string column sorts "10" before "2".
                        Dim aryOrderDetails() As DataRow = dtAcBIGEcomSalesD.Select("", "ItemNo")
                        For Each aryOrderDetailsRow As DataRow In aryOrderDetails
                            Dim newOrder_Items As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem
                            With newOrder_Items
                                .ItemNo = aryOrderDetailsRow("ItemNo").ToString()
                                .ArticleCode = aryOrderDetailsRow("AcStockID").ToString
                                .UOM = aryOrderDetailsRow("AcStockUOMID").ToString
                                ' Invariant culture keeps a dot as decimal separator on any
                                ' machine. Quantity keeps the decimal's own scale (2.500 stays
                                ' "2.500"), while the money fields use F2, so 12.5 becomes "12.50"
                                ' and 3.456 becomes "3.46".
                                .Quantity = Convert.ToDecimal(aryOrderDetailsRow("Quantity")).ToString(CultureInfo.InvariantCulture)
                                .Site = aryOrderDetailsRow("AcLocationID").ToString
                                .TotalBeforeDiscount = Convert.ToDecimal(aryOrderDetailsRow("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                .TotalAfterDiscount = Convert.ToDecimal(aryOrderDetailsRow("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                .TaxAmount = Convert.ToDecimal(aryOrderDetailsRow("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture)
                                .TaxCode = aryOrderDetailsRow("AcTaxID").ToString
                                .CancelReason = aryOrderDetailsRow("CancelReason").ToString
                                .BbyId = aryOrderDetailsRow("BonusBuyID").ToString
                                ' Convert.ToString turns a DBNull into an empty string instead of
                                ' throwing, unlike the Convert.ToDecimal fields, and the amount is
                                ' not rounded to two decimals.
                                .BbyAmount = Convert.ToString(aryOrderDetailsRow("BonusBuyDiscountAmount"), CultureInfo.InvariantCulture)
                                .Sloc = aryOrderDetailsRow("StorageLocation").ToString
                            End With
                            dtOrder_Items.Add(newOrder_Items)
                        Next

                        'Condition Line
                        Dim dtCondition_Lines As New List(Of CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderConditionLine)
                        ' Each tender row becomes one price condition on the order header, sorted
                        ' by ItemNo in the same way as the lines.
                        Dim aryOrderConditionLine() As DataRow = dtAcBIGEcomSalesMTender.Select("", "ItemNo")
                        For Each aryOrderConditionLineRow As DataRow In aryOrderConditionLine
                            Dim newCondition_Lines As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderConditionLine
                            With newCondition_Lines
                                .PaymentType = aryOrderConditionLineRow("AcBIGEcomSalesTenderTypeID").ToString
                                ' Amount keeps the decimal's own scale and is not formatted to
                                ' two decimals like the line totals.
                                .Amount = Convert.ToDecimal(aryOrderConditionLineRow("Amount")).ToString(CultureInfo.InvariantCulture)
                            End With
                            dtCondition_Lines.Add(newCondition_Lines)
                        Next


                        ' The request nests three levels: the order holds one RECORD, which holds
                        ' the Header and the Item array; price conditions hang on the Header.
                        Dim myDT_ECOMM_ORDER As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER
                        Dim myDT_ECOMM_ORDERRECORD As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORD
                        Dim myDT_ECOMM_ORDERRECORDHeader As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeader

                        myDT_ECOMM_ORDERRECORDHeader.Operation = OrderMasterRow("Operation").ToString
                        myDT_ECOMM_ORDERRECORDHeader.Customer = OrderMasterRow("AcCustomerID").ToString
                        myDT_ECOMM_ORDERRECORDHeader.Reference = OrderMasterRow("Reference").ToString
                        With myDT_ECOMM_ORDERRECORDHeader
                            ' Only the date is sent, as yyyyMMdd; the time part of OrderDateTime
                            ' is dropped.
                            .OrderDateTime = Convert.ToDateTime(OrderMasterRow("OrderDateTime")).ToString("yyyyMMdd")
                            .HeaderDiscount = Convert.ToDecimal(OrderMasterRow("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            .ShippingFee = Convert.ToDecimal(OrderMasterRow("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                            .CommissionAmount = Convert.ToDecimal(OrderMasterRow("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            .Courier = OrderMasterRow("Courier").ToString
                            .CourierTracking = OrderMasterRow("CourierTracking").ToString
                            .KeyIdentifier = OrderMasterRow("AcShippingMethodID").ToString
                        End With

                        With myDT_ECOMM_ORDERRECORD
                            .Header = myDT_ECOMM_ORDERRECORDHeader
                            ' Empty lists leave Item and PriceCondition as Nothing, so an order
                            ' without tender rows carries no PriceCondition at all, and the JSON
                            ' omits it under NullValueHandling.Ignore.
                            If dtOrder_Items.Count > 0 Then
                                .Item = dtOrder_Items.ToArray()
                            End If
                            If dtCondition_Lines.Count > 0 Then
                                .Header.PriceCondition = dtCondition_Lines.ToArray()
                            End If
                        End With

                        myDT_ECOMM_ORDER.RECORD = myDT_ECOMM_ORDERRECORD

                        ''Export JSON File
                        Dim mySetting As New Newtonsoft.Json.JsonSerializerSettings
                        ' These settings shape only the stored JSON copy: null members are omitted
                        ' and output is indented. The service itself receives the object through
                        ' its own SOAP serialization, so the saved JSON is a record of the
                        ' request, not its wire format.
                        mySetting.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore
                        mySetting.MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore
                        mySetting.StringEscapeHandling = Newtonsoft.Json.StringEscapeHandling.Default
                        mySetting.Formatting = Newtonsoft.Json.Formatting.Indented


                        '********************JSON Start*******************
                        myJSONRequest = Newtonsoft.Json.JsonConvert.SerializeObject(myDT_ECOMM_ORDER, mySetting)

                        Dim SalesOrderWebServices As New CaringSAP_PROD_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService
                        Dim SalesOrderWebServicesResult() As CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord = Nothing

                            ' The cache offers these Basic credentials only to requests whose
                            ' address falls under ServiceUrl, so the proxy's endpoint must sit
                            ' beneath that address for authentication to be sent.
                            Dim myCredentialCache As System.Net.CredentialCache = New System.Net.CredentialCache()
                            Dim myCaringCred As New System.Net.NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                            Dim strUrl As String = ServiceUrl
                            myCredentialCache.Add(New Uri(strUrl), "Basic", myCaringCred)
                            SalesOrderWebServices.Credentials = myCredentialCache
                            ' The proxy is set to SOAP 1.1 before the call.
                            SalesOrderWebServices.SoapVersion = Web.Services.Protocols.SoapProtocolVersion.Soap11

                            'Send to SAP
                            SalesOrderWebServicesResult = SalesOrderWebServices.SI_ECOMM_ORDER_SYNC_OUT(myDT_ECOMM_ORDER)

                            sw = New StringBuilder()
                            ' A Nothing result throws on Length, which the catch below handles as
                            ' a failed order.
                            If SalesOrderWebServicesResult.Length > 0 Then
                                Dim iCtr As Integer = 0
                                ' Every response record is formatted into sw and saved with a
                                ' 1-based sequence; after the loop recSalesOrderWebServices holds
                                ' the last record.
                                For Each recSalesOrderWebServicesResult As CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord In SalesOrderWebServicesResult
                                    recSalesOrderWebServices = recSalesOrderWebServicesResult
                                    sw.AppendLine($"msgTy: {recSalesOrderWebServicesResult.msgTy}")
                                    sw.AppendLine($"msgNo: {recSalesOrderWebServicesResult.msgNo}")
                                    sw.AppendLine($"msgId: {recSalesOrderWebServicesResult.msgId}")
                                    sw.AppendLine($"message: {recSalesOrderWebServicesResult.message}")
                                    sw.AppendLine($"messageV1: {recSalesOrderWebServicesResult.messageV1}")
                                    sw.AppendLine($"messageV2: {recSalesOrderWebServicesResult.messageV2}")
                                    sw.AppendLine($"messageV3: {recSalesOrderWebServicesResult.messageV3}")
                                    sw.AppendLine($"messageV4: {recSalesOrderWebServicesResult.messageV4}")
                                    sw.AppendLine($"{vbCrLf}{vbCrLf}")

                                    iCtr += 1
                                    'Save Web Service Response
                                    CaringSAPManager.DoSaveToDatabase_Add_ECom_Sales_Orders_WebService_Response(myAcBIGEcomSalesMID, iCtr, recSalesOrderWebServices.msgTy,
                                                                                                                recSalesOrderWebServices.msgNo, recSalesOrderWebServices.msgId,
                                                                                                                recSalesOrderWebServices.message, recSalesOrderWebServices.messageV1,
                                                                                                                recSalesOrderWebServices.messageV2, recSalesOrderWebServices.messageV3,
                                                                                                                recSalesOrderWebServices.messageV4)
                                Next
                            Else
                                sw.AppendLine("No response message was returned.")
                            End If

                            ' Success rests only on the last record's msgTy: responses E then S
                            ' give SUCCESS, S then E give FAILED. With no records the empty
                            ' initial record is tested, its msgTy is not "S", and the order is
                            ' FAILED.
                            If recSalesOrderWebServices.msgTy = "S" Then
                                ' The status row stores the full formatted response text, the
                                ' response count, the last record's fields and the JSON request.
                                ' Now is read separately for each date argument.
                                CaringSAPManager.DoSaveToDatabase_Update_ECom_Sales_Orders_Sync_Status(myAcBIGEcomSalesMID, Now, SyncStartDate, Now, "SUCCESS", String.Empty, SyncTriggerMethod.ToString, SyncBy, recSalesOrderWebServices.msgTy,
                                                                                                       sw.ToString, SalesOrderWebServicesResult.Count, recSalesOrderWebServices.msgTy, recSalesOrderWebServices.msgNo, recSalesOrderWebServices.msgId,
                                                                                                       recSalesOrderWebServices.message, recSalesOrderWebServices.messageV1,
                                                                                                       recSalesOrderWebServices.messageV2, recSalesOrderWebServices.messageV3,
                                                                                                       recSalesOrderWebServices.messageV4, myJSONRequest)

                                ' The success and failure task log calls differ only in the two
                                ' counts after the leading 1 (1,0 here and 0,1 on failure).
                                Call AddToTaskLog(myDate, Ctr, String.Empty, 1, 1, 0, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", myAcLocationID, String.Empty, myOrderDate.ToString("yyyy-MM-dd"), String.Empty), sw.ToString)
                            Else
                                CaringSAPManager.DoSaveToDatabase_Update_ECom_Sales_Orders_Sync_Status(myAcBIGEcomSalesMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString, SyncBy, recSalesOrderWebServices.msgTy,
                                                                                                       sw.ToString, SalesOrderWebServicesResult.Count, recSalesOrderWebServices.msgTy, recSalesOrderWebServices.msgNo, recSalesOrderWebServices.msgId,
                                                                                                       recSalesOrderWebServices.message, recSalesOrderWebServices.messageV1,
                                                                                                       recSalesOrderWebServices.messageV2, recSalesOrderWebServices.messageV3,
                                                                                                       recSalesOrderWebServices.messageV4, myJSONRequest)

                                Call AddToTaskLog(myDate, Ctr, String.Empty, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", myAcLocationID, String.Empty, myOrderDate.ToString("yyyy-MM-dd"), String.Empty), sw.ToString)
                            End If

                        Catch ex As Exception
                            ' Any failure in the inner Try marks this order FAILED and the
                            ' loop continues with the next order. Failures include a null or
                            ' unconvertible value in the order, a bad URL,
                            ' a credential problem, a service fault, or an error while saving
                            ' responses. sw holds only the responses formatted before the
                            ' failure.
                            DoAddLog(String.Format("Error:{0}", ex.Message))
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))
                            ' On failure the response count is saved as 0 and the message fields
                            ' are empty, but msgTy is whatever the last processed record had, or
                            ' that of the empty initial record.
                            CaringSAPManager.DoSaveToDatabase_Update_ECom_Sales_Orders_Sync_Status(myAcBIGEcomSalesMID, Now, SyncStartDate, Now, "FAILED", ex.Message, SyncTriggerMethod.ToString, SyncBy, recSalesOrderWebServices.msgTy,
                                                                                                   sw.ToString, 0,
                                                                                                   String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, myJSONRequest)
                            ' A synthetic "E" response is saved with sequence 1, putting the order
                            ' ID and location in the message variable slots; if real responses
                            ' were already saved, this adds a second entry with sequence 1.
                            CaringSAPManager.DoSaveToDatabase_Add_ECom_Sales_Orders_WebService_Response(myAcBIGEcomSalesMID, 1, "E", String.Empty, String.Empty, ex.Message, myAcBIGEcomSalesMID, String.Empty, myAcLocationID, String.Empty)
                            ' The task log text places the error message after two line breaks,
                            ' and the message is also passed as the detail text.
                            Call AddToTaskLog(myDate, Ctr, String.Empty, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3};{4}{4}Error:{4}{5}", myAcLocationID, String.Empty, myOrderDate.ToString("yyyy-MM-dd"), String.Empty, vbCrLf, ex.Message), ex.Message)
                        End Try
                    Else
                        ' No sync status is written for the order in this branch; only the logs
                        ' record that its details could not be read.
                        DoAddLog(String.Format("Unable to retrieve ECom Sales Orders Details for Order: {0}", myAcBIGEcomSalesMID))
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine("Unable to retrieve ECom Sales Orders Details.")
                        Call AddToTaskLog(myDate, Ctr, String.Empty, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", myAcLocationID, String.Empty, myOrderDate.ToString("yyyy-MM-dd"), String.Empty), "Unable to retrieve ECom Sales Orders Details.")
                    End If
                Next

                ' The label reads "completed" even when individual orders failed; those failures
                ' appear only in SyncErrorLog and the task log.
                lblProgress.Text = "Process completed."
            Else
                lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to retrieve ECom Sales Orders Header.")
                SyncErrorLog.AppendLine(ErrMsg)
                Application.DoEvents()
            End If

            Application.DoEvents()
        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", myAcLocationID))

            Application.DoEvents()
        End Try


    End Sub


End Class
