' Sends e-store sales orders out in two passes and records the outcome of each order. DoSyncData
' first runs the upload pass. It reads a header table of orders ready for upload, loads each
' order's item and tender tables, builds an order record and sends it through a SOAP proxy, then
' stores every reply line plus a SUCCESS or FAILED status. It then runs the push pass, which reads
' orders ready for the point-of-sale side, copies header, item and voucher rows into a request
' object and calls a create or cancel API chosen by the order's Operation column. Both passes use
' one database manager for all reads and status writes, advance a progress bar and label once per
' order, and append failures to SyncErrorLog. ToDataTable is a standalone reflection helper that
' turns a list of objects into a DataTable.
Imports System.Data.SqlClient
Imports System.Globalization

Imports System.Reflection
Imports Newtonsoft.Json
Imports System.Text
Imports System.Xml
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Net
Imports System.Net.Security
Imports System.Net.Mail

''' <summary>
''' The work runs through members used here without being declared in this class, such as
''' lblProgress, pbarMaster, SyncErrorLog, DoAddLog, AddToTaskLog, the service address and
''' credentials, SyncStartDate, SyncTriggerMethod and SyncBy.
''' </summary>
Public Class CARSAPTaskRun_Upload_ESTORE_Sales_Magento_PROD : Inherits CARSAPTaskBase

    Private myConnection As New SqlConnection()

    ''' <summary>
    ''' Only forwards the trigger method to the base implementation and adds no work of its own; the
    ''' order-specific work is in the DoSyncData override.
    ''' </summary>
    Public Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As CARSAPTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New()

        ' The base constructor has already run; this tags the instance with the enum value for
        ' this task.
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_ESTORE_SALES_MAGENTO_PROD

    End Sub

    ''' <summary>
    ''' The base step runs before either pass. The passes run in a fixed order, upload then push,
    ''' and each catches its own exceptions in an outer handler, so a failure anywhere in the upload
    ''' pass still lets the push pass run in the same call.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        lblProgress.Text = String.Format("Processing for Magento Orders...")
        DoAddLog(lblProgress.Text)
        ' DoEvents lets the form repaint the new label text and handle pending messages, since the
        ' passes run on the thread that owns the controls and the window would otherwise stay
        ' frozen until they finish.
        Application.DoEvents()
        DoUploadSales_Magento()

        lblProgress.Text = String.Format("Pushing Magento Orders to POS...")
        DoAddLog(lblProgress.Text)
        Application.DoEvents()
        DoPushOrdersToPOS_Magento()

    End Sub

    ''' <summary>
    ''' Builds one column per public instance property, in the order GetProperties returns them,
    ''' then one row per item with values read in that same order, so each value lands in its own
    ''' column. An empty list gives a table with columns and no rows. The table is named after the
    ''' type, so a list of a class named OrderItem gives a table called "OrderItem".
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(ByVal items As List(Of T)) As DataTable
        Dim dataTable As DataTable = New DataTable(GetType(T).Name)

        Dim Props As PropertyInfo() = GetType(T).GetProperties(BindingFlags.Public Or BindingFlags.Instance)

        For Each prop As PropertyInfo In Props

            ' A DataColumn cannot take a Nullable type, so a property declared as a nullable
            ' Decimal becomes a Decimal column; any other property keeps its declared type.
            Dim type As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)

            ' The Quantity column is Decimal whatever the property's declared type, so a Quantity
            ' holding text such as "2.5" must be convertible to a number when the row is added, or
            ' Rows.Add throws.
            If prop.Name = "Quantity" Then
                dataTable.Columns.Add(prop.Name, GetType(System.Decimal))
            Else
                dataTable.Columns.Add(prop.Name, type)
            End If

        Next

        For Each item As T In items
            ' The array has one slot per property, matching the column count, so Rows.Add receives
            ' the values in column order.
            Dim values As Object() = New Object(Props.Length - 1) {}
            For i As Integer = 0 To Props.Length - 1
                values(i) = Props(i).GetValue(item, Nothing)
            Next
            dataTable.Rows.Add(values)
        Next

        Return dataTable

    End Function

    ''' <summary>
    ''' Upload pass. For each ready order it builds the nested order record from three sources: the
    ''' header row for header and loyalty fields, the details table for items and the tender table
    ''' for price conditions. After the service call it saves each reply line, decides SUCCESS or
    ''' FAILED from the last reply line and writes a task-log entry. Each order has its own nested
    ''' error handling, so one bad order is recorded and the loop continues with the next.
    ''' </summary>
    Private Sub DoUploadSales_Magento()

        ' Captured once, to the millisecond, so every task-log entry written by this pass carries
        ' the same run start.
        Dim paramSyncStart As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intTotalRecords As Integer = 0

        ' These four hold the current order's key fields and are declared outside the loop so the
        ' error handlers and the outer Catch can report the last order reached. Until the first
        ' row is read they stay empty and the placeholder date.
        Dim strAcCARMagentoSalesMID As String = String.Empty
        Dim strAcLocationID As String = String.Empty
        Dim dtmOrderDate As Date = New Date(1899, 1, 1)
        Dim strMG_Order_ID As String = String.Empty

        Try

            ' One manager instance serves every read and every save in this pass.
            Dim myCaringSAPManager As New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim dt As DataTable = Nothing
            Dim returnErrMsg As String = String.Empty

            ' The header table is filled through the ByRef argument. On False, returnErrMsg
            ' carries the reason and no order is touched. On True with zero rows the loop body
            ' never runs and the label still reports completion.
            If myCaringSAPManager.DoGetMagentoSalesReadyUploadHeader(dt, returnErrMsg) Then
                dt.TableName = "AcCARMagentoSalesM"

                Dim totalRows As Integer = dt.Rows.Count
                Dim processedRows As Integer = 0
                ' The bar's maximum is the order count and it steps once per order before that
                ' order is worked on. With 10 orders the bar reads 3 of 10 while the third is
                ' being sent, whatever its outcome.
                pbarMaster.Properties.Maximum = totalRows
                pbarMaster.Position = 0

                ' Anything thrown in this loop outside the per-order Try below, such as reading the
                ' key columns or loading details, goes to the per-row Catch, which marks this order
                ' FAILED and moves to the next.
                For Each dr As DataRow In dt.Rows
                    Try
                    strAcCARMagentoSalesMID = dr("AcCARMagentoSalesMID").ToString
                    strAcLocationID = dr("AcLocationID").ToString
                    ' A DBNull OrderDate makes Convert.ToDateTime throw InvalidCastException,
                    ' which the per-row Catch handles.
                    dtmOrderDate = Convert.ToDateTime(dr("OrderDate"))
                    strMG_Order_ID = dr("MG_Order_ID").ToString

                    ' intTotalRecords is passed to each task-log call as the running count of
                    ' orders reached; processedRows feeds only the label.
                    intTotalRecords += 1
                    processedRows += 1
                    pbarMaster.Position += 1

                    ' The "n0" counts use the current culture's group separator, so 1234 of 5000
                    ' reads "1,234/5,000" under a culture that groups with commas.
                    lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}] [{3}/{4} Records]", strAcCARMagentoSalesMID, dtmOrderDate.ToString("yyyy-MM-dd"), strAcLocationID, processedRows.ToString("n0"), totalRows.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    Dim dsHeaderDetails As DataSet = Nothing
                    ' When details cannot be loaded, the order is skipped with no status update;
                    ' the failure is logged.
                    If myCaringSAPManager.DoGetMagentoSalesReadyUploadDetails(strAcCARMagentoSalesMID, dsHeaderDetails) Then

                        With dsHeaderDetails
                            ' Tables are taken by position, so the details query must return item
                            ' lines first and tenders second. A result with fewer than two tables
                            ' throws here, outside the inner Try, and the per-row Catch marks the
                            ' order FAILED.
                            .Tables(0).TableName = "AcCARMagentoSalesD"
                            .Tables(1).TableName = "AcCARMagentoSalesMTender"
                        End With

                        ' The copies give this order its own tables, independent of the data set
                        ' the manager filled.
                        Dim dt_AcCARMagentoSalesD As DataTable = dsHeaderDetails.Tables(0).Copy()
                        Dim dt_AcCARMagentoSalesMTender As DataTable = dsHeaderDetails.Tables(1).Copy()
                        Dim strJSON_Request_String As String = String.Empty
                        ' Starts as an empty record so the status code after the call and the
                        ' Catch can always read msgTy. With an empty reply list it stays empty,
                        ' its msgTy is Nothing, the comparison with "S" is False and the order is
                        ' stored as FAILED.
                        Dim DT_ECOMM_ORDER_RESPONSE_Record As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord
                        ' Declared before the Try so the Catch can store whatever reply text was
                        ' gathered before a failure.
                        Dim sbResponseMessage As New System.Text.StringBuilder

                        Try

                        Dim DT_ECOMM_ORDERRECORD_ItemList As New List(Of CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem)
                        ' Select with an empty filter returns every item row sorted ascending by
                        ' ItemNo, so items are sent in item-number order whatever order the query
                        ' returned.
                        For Each drItem As DataRow In dt_AcCARMagentoSalesD.Select("", "ItemNo")

                            Dim objItem As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem

                            ' ToString turns a DBNull in these text columns into an empty string
                            ' rather than throwing.
                            objItem.ItemNo = drItem("ItemNo").ToString
                            objItem.ArticleCode = drItem("AcStockID").ToString
                            objItem.UOM = drItem("AcStockUOMID").ToString
                            ' ToString keeps the decimal's own scale instead of a fixed format: 2.000
                            ' stays "2.000" and 2.5 stays "2.5". The text uses the invariant
                            ' culture's decimal point.
                            objItem.Quantity = Convert.ToDecimal(drItem("Quantity")).ToString(CultureInfo.InvariantCulture)
                            ' Every item takes the header's location as its site.
                            objItem.Site = strAcLocationID

                            With objItem
                                ' These three amounts must not be DBNull, or Convert.ToDecimal
                                ' throws inside the inner Try and the order is stored as FAILED.
                                ' "F2" gives two places, so 12.456 becomes "12.46" and 7 becomes
                                ' "7.00".
                                .TotalBeforeDiscount = Convert.ToDecimal(drItem("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            End With
                            With objItem
                                .TotalAfterDiscount = Convert.ToDecimal(drItem("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            End With
                            With objItem
                                .TaxAmount = Convert.ToDecimal(drItem("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture)
                                .TaxCode = drItem("AcTaxID").ToString
                            End With
                            With objItem
                                .CancelReason = drItem("CancelReason").ToString
                            End With
                            With objItem
                                ' Unlike the other amounts, VoucherAmount is turned straight into
                                ' text without passing through Decimal. A DBNull therefore gives
                                ' an empty string instead of an error, and a stored 5.50 keeps its
                                ' form as "5.50".
                                .VoucherAmount = Convert.ToString(drItem("VoucherAmount"), CultureInfo.InvariantCulture)
                            End With
                            DT_ECOMM_ORDERRECORD_ItemList.Add(objItem)
                        Next

                        Dim DT_ECOMM_ORDERRECORD_HeaderCondition As New List(Of CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderConditionLine)
                        ' Tender lines are sorted by their own ItemNo the same way, so price
                        ' conditions go out in that order.
                        For Each drTender As DataRow In dt_AcCARMagentoSalesMTender.Select("", "ItemNo")

                            Dim objHeaderCondLine As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderConditionLine
                            objHeaderCondLine.PaymentType = drTender("AcCARSAPSalesTenderTypeID").ToString
                            ' Without a format string the amount keeps its stored scale: 100.00
                            ' becomes "100.00" and 100.5 becomes "100.5".
                            objHeaderCondLine.Amount = Convert.ToDecimal(drTender("Amount")).ToString(CultureInfo.InvariantCulture)

                            DT_ECOMM_ORDERRECORD_HeaderCondition.Add(objHeaderCondLine)
                        Next

                        Dim DT_ECOMM_ORDER As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER
                        Dim DT_ECOMM_ORDERRECORD As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORD

                        Dim DT_ECOMM_ORDERRECORD_HeaderLoyaltyList As New List(Of CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderLoyalty)
                        ' One loyalty entry is built from the header row for every order, even
                        ' when all its optional fields are DBNull, so this list holds exactly one
                        ' element when the header is filled in.
                        Dim DT_ECOMM_ORDERRECORD_HeaderLoyalty As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderLoyalty
                        With DT_ECOMM_ORDERRECORD_HeaderLoyalty
                            ' Each optional loyalty text is set only when present. Left as
                            ' Nothing, it is dropped from the logged JSON because null values are
                            ' ignored there.
                            If IsDBNull(dr("LoyNumber")) = False Then
                                .LoyNumber = dr("LoyNumber").ToString
                            End If

                            If IsDBNull(dr("CustCardNumber")) = False Then
                                .CustCardNumber = dr("CustCardNumber").ToString
                            End If

                            If IsDBNull(dr("LoyProgramID")) = False Then
                                .LoyProgramID = dr("LoyProgramID").ToString
                            End If

                            ' These conversions have no DBNull check, so LoyPntsAwarded,
                            ' EligibleAmount, EligibleQuantity, LoyPntsRedeemed and LoyPntsTotal
                            ' must hold values. A DBNull throws InvalidCastException, which fails
                            ' this order through the per-order Catch. "F0" rounds to whole points
                            ' with midpoints away from zero, so 12.5 becomes "13". "F2" gives two
                            ' places (3.456 becomes "3.46") and "F3" gives three (2 becomes
                            ' "2.000"), using the invariant culture's decimal point.
                            .LoyPntsAwarded = Convert.ToDecimal(dr("LoyPntsAwarded")).ToString("F0", CultureInfo.InvariantCulture)
                            .EligibleAmount = Convert.ToDecimal(dr("EligibleAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            .EligibleQuantity = Convert.ToDecimal(dr("EligibleQuantity")).ToString("F3", CultureInfo.InvariantCulture)

                            If IsDBNull(dr("EligibleQuanUOM")) = False Then
                                .EligibleQuanUOM = dr("EligibleQuanUOM").ToString
                            End If

                            .LoyPntsRedeemed = Convert.ToDecimal(dr("LoyPntsRedeemed")).ToString("F0", CultureInfo.InvariantCulture)
                            .LoyPntsTotal = Convert.ToDecimal(dr("LoyPntsTotal")).ToString("F0", CultureInfo.InvariantCulture)

                            If IsDBNull(dr("CustCardHoldName")) = False Then
                                .CustCardHoldName = dr("CustCardHoldName").ToString
                            End If

                            If IsDBNull(dr("CustCardType")) = False Then
                                .CustCardType = dr("CustCardType").ToString
                            End If

                            If IsDBNull(dr("CustCardValidFr")) = False Then
                                ' Card validity dates go out as eight digits, year then month then
                                ' day with no separators; the time part is discarded.
                                .CustCardValidFr = Convert.ToDateTime(dr("CustCardValidFr")).ToString("yyyyMMdd")
                            End If

                            If IsDBNull(dr("CustCardValidTo")) = False Then
                                .CustCardValidTo = Convert.ToDateTime(dr("CustCardValidTo")).ToString("yyyyMMdd")
                            End If

                            If IsDBNull(dr("RebateMethod")) = False Then
                                .RebateMethod = dr("RebateMethod").ToString
                            End If

                            If IsDBNull(dr("ExternalPromoID")) = False Then
                                .ExternalPromoID = dr("ExternalPromoID").ToString
                            End If

                            If IsDBNull(dr("InternalPromoID")) = False Then
                                .InternalPromoID = dr("InternalPromoID").ToString
                            End If

                        End With
                        DT_ECOMM_ORDERRECORD_HeaderLoyaltyList.Add(DT_ECOMM_ORDERRECORD_HeaderLoyalty)

                        Dim DT_ECOMM_ORDERRECORD_Header As New CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeader
                        With DT_ECOMM_ORDERRECORD_Header
                            ' Operation, customer, reference and courier fields become empty
                            ' strings when DBNull. OrderDateTime and the three amounts below throw
                            ' on DBNull instead and fail the order.
                            .Operation = dr("Operation").ToString
                            .Customer = dr("AcCustomerID").ToString
                            .Reference = dr("Reference").ToString
                            ' Only the date reaches the record, because the "yyyyMMdd" format
                            ' drops the time of day held in OrderDateTime.
                            .OrderDateTime = Convert.ToDateTime(dr("OrderDateTime")).ToString("yyyyMMdd")
                            .HeaderDiscount = Convert.ToDecimal(dr("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            .ShippingFee = Convert.ToDecimal(dr("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                            .CommissionAmount = Convert.ToDecimal(dr("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            .Courier = dr("Courier").ToString
                            .CourierTracking = dr("CourierTracking").ToString
                            ' W2SLocation is sent only when the header row names one.
                            If IsDBNull(dr("AcLocationIDW2S")) = False Then
                                .W2SLocation = dr("AcLocationIDW2S").ToString
                            End If

                            If DT_ECOMM_ORDERRECORD_HeaderLoyaltyList.Count > 0 Then
                                .Loyalty = DT_ECOMM_ORDERRECORD_HeaderLoyaltyList.ToArray
                            End If

                            ' With no tender rows, PriceCondition stays Nothing rather than an
                            ' empty array. The same holds for Item below when the order has no
                            ' item rows, and the order is still sent.
                            If DT_ECOMM_ORDERRECORD_HeaderCondition.Count > 0 Then
                                .PriceCondition = DT_ECOMM_ORDERRECORD_HeaderCondition.ToArray
                            End If

                        End With

                        With DT_ECOMM_ORDERRECORD
                            .Header = DT_ECOMM_ORDERRECORD_Header

                            If DT_ECOMM_ORDERRECORD_ItemList.Count > 0 Then
                                .Item = DT_ECOMM_ORDERRECORD_ItemList.ToArray
                            End If
                        End With

                        DT_ECOMM_ORDER.RECORD = DT_ECOMM_ORDERRECORD

                        ' This JSON text is the stored copy of the request that goes into the
                        ' status row; the service call itself hands the object to the proxy. Null
                        ' members are left out and the output is indented for reading.
                        Dim objSerializer As New JsonSerializerSettings
                        objSerializer.NullValueHandling = NullValueHandling.Ignore
                        objSerializer.MissingMemberHandling = MissingMemberHandling.Ignore
                        objSerializer.StringEscapeHandling = StringEscapeHandling.Default
                        objSerializer.Formatting = Newtonsoft.Json.Formatting.Indented
                        ' Serialised before the call, so the Catch can store the request text even
                        ' when the call fails.
                        strJSON_Request_String = JsonConvert.SerializeObject(DT_ECOMM_ORDER, objSerializer)

                        Dim objBC_Upload As New CaringSAP_PROD_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService
                        Dim returnMessageList As CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord() = Nothing

                            ' Credentials go into a cache keyed on ServiceUrl with the Basic
                            ' scheme. The cache only offers them for requests whose address starts
                            ' with that URL, so ServiceUrl must cover the endpoint the proxy
                            ' calls.
                            Dim myCredential As CredentialCache = New CredentialCache()
                            Dim myInCredential As NetworkCredential = New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                            Dim sUrl As String = ServiceUrl

                            myCredential.Add(New System.Uri(sUrl), "Basic", myInCredential)
                            objBC_Upload.Credentials = myCredential
                            ' The proxy is fixed to SOAP 1.1 for this service.
                            objBC_Upload.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap11

                            ' The reply is an array of message records. If the proxy returns
                            ' Nothing, reading Length throws and the Catch stores the order as
                            ' FAILED.
                            returnMessageList = objBC_Upload.SI_ECOMM_ORDER_SYNC_OUT(DT_ECOMM_ORDER)

                            ' A fresh builder keeps only this call's reply text.
                            sbResponseMessage = New System.Text.StringBuilder

                            If returnMessageList.Length > 0 Then
                                Dim recCount As Integer = 0
                                ' Each reply line is saved with a 1-based sequence number, and
                                ' DT_ECOMM_ORDER_RESPONSE_Record ends up holding the last line, so
                                ' the last line decides the status. Replies "W" then "S" give
                                ' SUCCESS, while "S" then "E" give FAILED.
                                For Each returnMessage As CaringSAP_PROD_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord In returnMessageList
                                    DT_ECOMM_ORDER_RESPONSE_Record = returnMessage

                                    sbResponseMessage.AppendLine(String.Format("msgTy: {0}", returnMessage.msgTy))
                                    sbResponseMessage.AppendLine(String.Format("msgNo: {0}", returnMessage.msgNo))
                                    sbResponseMessage.AppendLine(String.Format("msgId: {0}", returnMessage.msgId))
                                    sbResponseMessage.AppendLine(String.Format("message: {0}", returnMessage.message))
                                    sbResponseMessage.AppendLine(String.Format("messageV1: {0}", returnMessage.messageV1))
                                    sbResponseMessage.AppendLine(String.Format("messageV2: {0}", returnMessage.messageV2))
                                    sbResponseMessage.AppendLine(String.Format("messageV3: {0}", returnMessage.messageV3))
                                    sbResponseMessage.AppendLine(String.Format("messageV4: {0}", returnMessage.messageV4))
                                    ' The format yields two line breaks and AppendLine adds a
                                    ' third, leaving blank lines between reply records in the
                                    ' stored text.
                                    sbResponseMessage.AppendLine(String.Format("{0}{0}", vbCrLf))

                                    recCount += 1

                                    myCaringSAPManager.DoSaveToDatabase_Add_Magento_Sales_WebService_Response(strAcCARMagentoSalesMID, recCount, returnMessage.msgTy, returnMessage.msgNo, returnMessage.msgId, returnMessage.message, returnMessage.messageV1, returnMessage.messageV2, returnMessage.messageV3, returnMessage.messageV4)
                                Next

                            Else
                                sbResponseMessage.AppendLine("No response message was returned.")

                            End If

                            ' The comparison is exact and case-sensitive. Only "S" counts as
                            ' success; any other type, an empty one included, stores FAILED with
                            ' the fixed reason "Web Service error". The success call passes 1, 1,
                            ' 0 to the task log, where both failure paths pass 1, 0, 1.
                            If DT_ECOMM_ORDER_RESPONSE_Record.msgTy = "S" Then
                                myCaringSAPManager.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(strAcCARMagentoSalesMID, Now, SyncStartDate, Now, "SUCCESS", String.Empty, SyncTriggerMethod.ToString, SyncBy, DT_ECOMM_ORDER_RESPONSE_Record.msgTy, sbResponseMessage.ToString, returnMessageList.Count, DT_ECOMM_ORDER_RESPONSE_Record.msgTy, DT_ECOMM_ORDER_RESPONSE_Record.msgNo, DT_ECOMM_ORDER_RESPONSE_Record.msgId, DT_ECOMM_ORDER_RESPONSE_Record.message, DT_ECOMM_ORDER_RESPONSE_Record.messageV1, DT_ECOMM_ORDER_RESPONSE_Record.messageV2, DT_ECOMM_ORDER_RESPONSE_Record.messageV3, DT_ECOMM_ORDER_RESPONSE_Record.messageV4, strJSON_Request_String)
                                AddToTaskLog(paramSyncStart, intTotalRecords, strAcCARMagentoSalesMID, 1, 1, 0, String.Format("Location:{0};Date:{1};Order ID:{2}", strAcLocationID, dtmOrderDate.ToString("yyyy-MM-dd"), strMG_Order_ID), sbResponseMessage.ToString)
                            Else
                                myCaringSAPManager.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(strAcCARMagentoSalesMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString, SyncBy, DT_ECOMM_ORDER_RESPONSE_Record.msgTy, sbResponseMessage.ToString, returnMessageList.Count, DT_ECOMM_ORDER_RESPONSE_Record.msgTy, DT_ECOMM_ORDER_RESPONSE_Record.msgNo, DT_ECOMM_ORDER_RESPONSE_Record.msgId, DT_ECOMM_ORDER_RESPONSE_Record.message, DT_ECOMM_ORDER_RESPONSE_Record.messageV1, DT_ECOMM_ORDER_RESPONSE_Record.messageV2, DT_ECOMM_ORDER_RESPONSE_Record.messageV3, DT_ECOMM_ORDER_RESPONSE_Record.messageV4, strJSON_Request_String)
                                AddToTaskLog(paramSyncStart, intTotalRecords, strAcCARMagentoSalesMID, 1, 0, 1, String.Format("Location:{0};Date:{1};Order ID:{2}", strAcLocationID, dtmOrderDate.ToString("yyyy-MM-dd"), strMG_Order_ID), sbResponseMessage.ToString)
                            End If
                        Catch ex As Exception
                            ' A failure in building the request, the call or saving the reply
                            ' ends only this order and the loop goes on. The order is stored as FAILED with the
                            ' exception text, gets one response row of type "E" and gets a failed
                            ' task-log entry.
                            DoAddLog(String.Format("Error:{0}", ex.Message))
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))
                            ' The reply count and reply fields are stored blank here. msgTy is
                            ' still read from the response record, which holds the last reply line
                            ' if the failure came after replies were read and is empty otherwise.
                            ' The stored request text is empty when the failure came before
                            ' serialisation.
                            myCaringSAPManager.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(strAcCARMagentoSalesMID, Now, SyncStartDate, Now, "FAILED", ex.Message, SyncTriggerMethod.ToString, SyncBy, DT_ECOMM_ORDER_RESPONSE_Record.msgTy, sbResponseMessage.ToString, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, strJSON_Request_String)
                            ' One extra reply row of type "E" carries the exception text, with the
                            ' sales key, order ID and location in the first three variable slots.
                            myCaringSAPManager.DoSaveToDatabase_Add_Magento_Sales_WebService_Response(strAcCARMagentoSalesMID, 1, "E", String.Empty, String.Empty, ex.Message, strAcCARMagentoSalesMID, strMG_Order_ID, strAcLocationID, String.Empty)
                            AddToTaskLog(paramSyncStart, intTotalRecords, strAcCARMagentoSalesMID, 1, 0, 1, String.Format("Location:{0};Date:{1};Order ID:{2};{3}{3}Error:{3}{4}", strAcLocationID, dtmOrderDate.ToString("yyyy-MM-dd"), strMG_Order_ID, vbCrLf, ex.Message), ex.Message)
                        End Try


                    Else
                        DoAddLog(String.Format("Unable to retrieve Magento Sales Details for Order ID: {0}", strMG_Order_ID))
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine("Unable to retrieve Magento Sales Details.")
                        AddToTaskLog(paramSyncStart, intTotalRecords, strAcCARMagentoSalesMID, 1, 0, 1, String.Format("Location:{0};Date:{1};Order ID:{2}", strAcLocationID, dtmOrderDate.ToString("yyyy-MM-dd"), strMG_Order_ID), "Unable to retrieve Magento Sales Details.")
                    End If
                    Catch exRow As Exception
                        ' Errors here come from outside the inner Try, such as reading the key
                        ' columns, building the progress text or loading details. The status row
                        ' gets blank reply and request fields. The log text reads MG_Order_ID from
                        ' the row itself, because strMG_Order_ID may still hold the previous
                        ' order's ID when the failure came before it was set.
                        DoAddLog(String.Format("Error:{0}", exRow.Message))
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine(String.Format("Error:{0}", exRow.Message))
                        myCaringSAPManager.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(strAcCARMagentoSalesMID, Now, SyncStartDate, Now, "FAILED", exRow.Message, SyncTriggerMethod.ToString, SyncBy, String.Empty, String.Empty, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        AddToTaskLog(paramSyncStart, intTotalRecords, strAcCARMagentoSalesMID, 1, 0, 1, String.Format("Location:{0};Order ID:{1};{2}{2}Error:{2}{3}", strAcLocationID, dr("MG_Order_ID").ToString, vbCrLf, exRow.Message), exRow.Message)
                    End Try
                Next
                ' The label reports completion even when single orders failed; those failures
                ' appear only in SyncErrorLog, the status rows and the task log.
                lblProgress.Text = "Process completed."
            Else
                lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to retrieve Magento Sales Header.")
                SyncErrorLog.AppendLine(returnErrMsg)
                Application.DoEvents()
            End If

            Application.DoEvents()

        Catch ex As Exception
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strAcLocationID))
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Push pass. For each ready order it copies the header row, the item rows and the voucher rows
    ''' field by field into a request object. It then opens an API manager with the endpoint and key
    ''' stored on that header row and calls create or cancel depending on Operation. The API result
    ''' decides the stored push status, and a failure inside the inner Try is only logged.
    ''' </summary>
    Private Sub DoPushOrdersToPOS_Magento()

        ' As in the upload pass, one start stamp is shared by every task-log entry of this pass.
        Dim paramSyncStart As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intTotalRecords As Integer = 0

        ' Declared outside the loop so the outer Catch can report the last location reached.
        Dim strAction As String = String.Empty
        Dim strAcCARMagentoSalesMID As String = String.Empty
        Dim strAcMagentoOrderMID As String = String.Empty
        Dim strAcLocationID As String = String.Empty
        Dim dtmOrderDate As Date = New Date(1899, 1, 1)
        Dim strOrderID As String = String.Empty
        Dim strOrderNumber As String = String.Empty
        Dim strReference As String = String.Empty

        Try

            Dim myCaringSAPManager As New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim dt As DataTable = Nothing
            Dim returnErrMsg As String = String.Empty

            ' Each header row carries the sales key used to load details and save status, the
            ' order key copied into the request, and the endpoint fields read later.
            If myCaringSAPManager.DoGetMagentoSalesReadyPushToPOS_Header(dt, returnErrMsg) Then
                dt.TableName = "AcMagentoOrderM"

                Dim totalRows As Integer = dt.Rows.Count
                Dim processedRows As Integer = 0
                pbarMaster.Properties.Maximum = totalRows
                pbarMaster.Position = 0

                ' An exception outside the inner Try ends the loop, and the remaining orders are
                ' not pushed in this run.
                For Each dr As DataRow In dt.Rows
                    ' Operation picks the API call further down; values other than "NEW" and
                    ' "CANCEL" lead to no call.
                    strAction = dr("Operation").ToString
                    strAcCARMagentoSalesMID = dr("AcCARMagentoSalesMID").ToString
                    strAcMagentoOrderMID = dr("AcMagentoOrderMID").ToString
                    strAcLocationID = dr("AcLocationID").ToString
                    dtmOrderDate = Convert.ToDateTime(dr("OrderDate"))
                    strOrderID = dr("MG_Order_ID").ToString
                    strOrderNumber = dr("MG_Increment_ID").ToString
                    strReference = dr("Reference").ToString

                    intTotalRecords += 1
                    processedRows += 1
                    pbarMaster.Position += 1

                    lblProgress.Text = String.Format("Pushing to POS: [Order Number: {0}] [Order Date: {1}, Location: {2}] [{3}/{4} Records]", strOrderNumber, dtmOrderDate.ToString("yyyy-MM-dd"), strAcLocationID, processedRows.ToString("n0"), totalRows.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    Dim dsOrderDetails As DataSet = Nothing
                    ' When details cannot be loaded, the order is skipped with no status update;
                    ' the failure is logged.
                    If myCaringSAPManager.DoGetMagentoSalesReadyPushToPOS_Details(strAcCARMagentoSalesMID, dsOrderDetails) Then

                        With dsOrderDetails
                            ' Taken by position: item lines first, vouchers second. Fewer than two
                            ' tables throws outside the inner Try, reaching the outer Catch and
                            ' ending the pass.
                            .Tables(0).TableName = "AcMagentoOrderD"
                            .Tables(1).TableName = "AcMagentoOrderVoucher"
                        End With
                        Dim dt_AcMagentoOrderD As DataTable = dsOrderDetails.Tables(0).Copy()
                        Dim dt_AcMagentoOrderVoucher As DataTable = dsOrderDetails.Tables(1).Copy()

                        ' The parent wraps the order, which holds the header plus detail and
                        ' voucher lists. The code adds to DocumentDetails and DocumentVouchers
                        ' without creating them, so a new order object has to come with both lists
                        ' ready.
                        Dim myApiRequest_Parent As New SmartPosO2OAPI_CustomerMagentoOrder_Request
                        Dim myApiRequest As New SmartPosO2OAPI_CustomerMagentoOrder
                        Dim myApiRequest_Header As New SmartPosO2OAPI_CustomerMagentoOrder_DocumentHeader

                        Try
                            With myApiRequest_Header
                                ' Values are assigned straight from the row as objects and
                                ' converted to each property's type on assignment. Only the four
                                ' columns checked below are replaced with an empty string when
                                ' DBNull.
                                .AcMagentoOrderMID = dr("AcMagentoOrderMID")
                                .AcMagentoStoreID = dr("AcMagentoStoreID")
                                .AcCompanyID = dr("AcCompanyID")
                                .MG_Order_ID = dr("MG_Order_ID")
                                .MG_Applied_Rule_IDs = dr("MG_Applied_Rule_IDs")
                                .MG_Base_Currency_Code = dr("MG_Base_Currency_Code")
                                .MG_Base_Discount_Amount = dr("MG_Base_Discount_Amount")
                                .MG_Base_Grand_Total = dr("MG_Base_Grand_Total")
                                .MG_Base_Discount_Tax_Compensation_Amount = dr("MG_Base_Discount_Tax_Compensation_Amount")
                                .MG_Base_Shipping_Amount = dr("MG_Base_Shipping_Amount")
                                .MG_Base_Shipping_Discount_Amount = dr("MG_Base_Shipping_Discount_Amount")
                                .MG_Base_Shipping_Discount_Tax_Compensation_Amnt = dr("MG_Base_Shipping_Discount_Tax_Compensation_Amnt")
                                .MG_Base_Shipping_Incl_Tax = dr("MG_Base_Shipping_Incl_Tax")
                                .MG_Base_Shipping_Tax_Amount = dr("MG_Base_Shipping_Tax_Amount")
                                .MG_Base_Subtotal = dr("MG_Base_Subtotal")
                                .MG_Base_Subtotal_Incl_Tax = dr("MG_Base_Subtotal_Incl_Tax")
                                .MG_Base_Tax_Amount = dr("MG_Base_Tax_Amount")
                                .MG_Base_Total_Due = dr("MG_Base_Total_Due")
                                .MG_Base_To_Global_Rate = dr("MG_Base_To_Global_Rate")
                                .MG_Base_To_Order_Rate = dr("MG_Base_To_Order_Rate")
                                .MG_Billing_Address_ID = dr("MG_Billing_Address_ID")
                                .MG_Coupon_Code = dr("MG_Coupon_Code")
                                .MG_Created_At = dr("MG_Created_At")
                                .MG_Customer_Email = dr("MG_Customer_Email")
                                .MG_Customer_Firstname = dr("MG_Customer_Firstname")
                                .MG_Customer_Group_ID = dr("MG_Customer_Group_ID")
                                .MG_Customer_ID = dr("MG_Customer_ID")
                                .MG_Customer_Is_Guest = dr("MG_Customer_Is_Guest")
                                .MG_Customer_Lastname = dr("MG_Customer_Lastname")
                                .MG_Customer_Note_Notify = dr("MG_Customer_Note_Notify")
                                .MG_Discount_Amount = dr("MG_Discount_Amount")
                                .MG_Discount_Description = dr("MG_Discount_Description")
                                .MG_Entity_ID = dr("MG_Entity_ID")
                                .MG_Global_Currency_Code = dr("MG_Global_Currency_Code")
                                .MG_Grand_Total = dr("MG_Grand_Total")
                                .MG_Discount_Tax_Compensation_Amount = dr("MG_Discount_Tax_Compensation_Amount")
                                .MG_Increment_ID = dr("MG_Increment_ID")
                                .MG_Is_Virtual = dr("MG_Is_Virtual")
                                .MG_Order_Currency_Code = dr("MG_Order_Currency_Code")
                                .MG_Protect_Code = dr("MG_Protect_Code")
                                .MG_Quote_ID = dr("MG_Quote_ID")
                                .MG_Remote_IP = dr("MG_Remote_IP")
                                .MG_Shipping_Amount = dr("MG_Shipping_Amount")
                                .MG_Shipping_Description = dr("MG_Shipping_Description")
                                .MG_Shipping_Discount_Amount = dr("MG_Shipping_Discount_Amount")
                                .MG_Shipping_Discount_Tax_Compensation_Amount = dr("MG_Shipping_Discount_Tax_Compensation_Amount")
                                .MG_Shipping_Incl_Tax = dr("MG_Shipping_Incl_Tax")
                                .MG_Shipping_Tax_Amount = dr("MG_Shipping_Tax_Amount")
                                .MG_State = dr("MG_State")
                                .MG_Status = dr("MG_Status")
                                .MG_Store_Currency_Code = dr("MG_Store_Currency_Code")
                                .MG_Store_ID = dr("MG_Store_ID")
                                .MG_Store_Name = dr("MG_Store_Name")
                                .MG_Store_To_Base_Rate = dr("MG_Store_To_Base_Rate")
                                .MG_Store_To_Order_Rate = dr("MG_Store_To_Order_Rate")
                                .MG_Subtotal = dr("MG_Subtotal")
                                .MG_Subtotal_Incl_Tax = dr("MG_Subtotal_Incl_Tax")
                                .MG_Tax_Amount = dr("MG_Tax_Amount")
                                .MG_Total_Due = dr("MG_Total_Due")
                                .MG_Total_Item_Count = dr("MG_Total_Item_Count")
                                .MG_Total_Qty_Ordered = dr("MG_Total_Qty_Ordered")
                                .MG_Updated_At = dr("MG_Updated_At")
                                .MG_Weight = dr("MG_Weight")
                                .MG_Address_Type = dr("MG_Address_Type")
                                .MG_Address_City = dr("MG_Address_City")
                                .MG_Address_Country_ID = dr("MG_Address_Country_ID")
                                .MG_Address_Customer_Address_ID = dr("MG_Address_Customer_Address_ID")
                                .MG_Address_Email = dr("MG_Address_Email")
                                .MG_Address_Entity_ID = dr("MG_Address_Entity_ID")
                                .MG_Address_Firstname = dr("MG_Address_Firstname")
                                .MG_Address_Lastname = dr("MG_Address_Lastname")
                                .MG_Address_Parent_ID = dr("MG_Address_Parent_ID")
                                .MG_Address_Postcode = dr("MG_Address_Postcode")
                                .MG_Address_Region = dr("MG_Address_Region")
                                .MG_Address_Region_Code = dr("MG_Address_Region_Code")
                                .MG_Address_Street = dr("MG_Address_Street")
                                .MG_Address_Telephone = dr("MG_Address_Telephone")
                                .MG_Payment_Account_Status = dr("MG_Payment_Account_Status")
                                .MG_Payment_Additional_Information = dr("MG_Payment_Additional_Information")
                                .MG_Payment_Amount_Ordered = dr("MG_Payment_Amount_Ordered")
                                .MG_Payment_Base_Amount_Ordered = dr("MG_Payment_Base_Amount_Ordered")
                                .MG_Payment_Base_Amount_Shipping = dr("MG_Payment_Base_Amount_Shipping")
                                .MG_Payment_CC_Exp_Year = dr("MG_Payment_CC_Exp_Year")
                                .MG_Payment_CC_Last4 = dr("MG_Payment_CC_Last4")
                                .MG_Payment_CC_SS_Start_Month = dr("MG_Payment_CC_SS_Start_Month")
                                .MG_Payment_MG_Payment_CC_SS_Start_Year = dr("MG_Payment_MG_Payment_CC_SS_Start_Year")
                                .MG_Payment_Entity_ID = dr("MG_Payment_Entity_ID")
                                .MG_Payment_Method = dr("MG_Payment_Method")
                                .MG_Payment_Parent_ID = dr("MG_Payment_Parent_ID")
                                .MG_Payment_Shipping_Amount = dr("MG_Payment_Shipping_Amount")
                                .OrderDate = dr("OrderDate")
                                .IsOrderPostedToSales = dr("IsOrderPostedToSales")
                                .CreateBy = dr("CreateBy")
                                .CreateDate = dr("CreateDate")
                                .EditBy = dr("EditBy")
                                .EditDate = dr("EditDate")
                                .Stamp = dr("Stamp")
                                .MG_Ext_Caring_Points_Applied = dr("MG_Ext_Caring_Points_Applied")
                                .MG_Ext_Caring_Wallets_Applied = dr("MG_Ext_Caring_Wallets_Applied")
                                .MG_Ext_Collection_Code = dr("MG_Ext_Collection_Code")
                                .MG_Ext_O2O_Type = dr("MG_Ext_O2O_Type")
                                .MG_Ext_Caring_Member_ID = dr("MG_Ext_Caring_Member_ID")
                                .MG_Ext_Pickup_Store_ID = dr("MG_Ext_Pickup_Store_ID")
                                ' These optional texts default to an empty string instead of
                                ' carrying DBNull into the request.
                                If dr("MG_Ext_Voucher_List") IsNot DBNull.Value Then
                                    .MG_Ext_Voucher_List = dr("MG_Ext_Voucher_List")
                                Else
                                    .MG_Ext_Voucher_List = String.Empty
                                End If
                                .MG_CRM_Incard_User_ID = dr("MG_CRM_Incard_User_ID")
                                .MG_CRM_Card_Number = dr("MG_CRM_Card_Number")
                                If dr("MG_CRM_X_Multiplier") IsNot DBNull.Value Then
                                    .MG_CRM_X_Multiplier = dr("MG_CRM_X_Multiplier")
                                Else
                                    .MG_CRM_X_Multiplier = String.Empty
                                End If
                                .MG_CRM_Mobile_Number = dr("MG_CRM_Mobile_Number")
                                .MG_CRM_Order_Date = dr("MG_CRM_Order_Date")
                                If dr("MG_CRM_Invoice_No") IsNot DBNull.Value Then
                                    .MG_CRM_Invoice_No = dr("MG_CRM_Invoice_No")
                                Else
                                    .MG_CRM_Invoice_No = String.Empty
                                End If
                                .MG_CRM_Amount = dr("MG_CRM_Amount")
                                .MG_CRM_Ppoints = dr("MG_CRM_Ppoints")
                                If dr("MG_CRM_Product") IsNot DBNull.Value Then
                                    .MG_CRM_Product = dr("MG_CRM_Product")
                                Else
                                    .MG_CRM_Product = String.Empty
                                End If
                            End With

                            'Details
                            For Each drItem As DataRow In dt_AcMagentoOrderD.Select("", "ItemNo")
                                ' Rows arrive ascending by ItemNo from the Select, so
                                ' DocumentDetails keeps item-number order.
                                Dim detailRecord As New SmartPosO2OAPI_CustomerMagentoOrder_DocumentDetails
                                With detailRecord
                                    .AcMagentoOrderDID = drItem("AcMagentoOrderDID")
                                    .AcMagentoOrderMID = drItem("AcMagentoOrderMID")
                                    .AcMagentoStoreID = drItem("AcMagentoStoreID")
                                    .AcCompanyID = drItem("AcCompanyID")
                                    .AcStockID = drItem("AcStockID")
                                    .AcStockUOMID = drItem("AcStockUOMID")
                                    .MG_Order_ID = drItem("MG_Order_ID")
                                    .ItemNo = drItem("ItemNo")
                                    .MG_Amount_Refunded = drItem("MG_Amount_Refunded")
                                    .MG_Applied_Rule_IDs = drItem("MG_Applied_Rule_IDs")
                                    .MG_Base_Amount_Refunded = drItem("MG_Base_Amount_Refunded")
                                    .MG_Base_Discount_Amount = drItem("MG_Base_Discount_Amount")
                                    .MG_Base_Discount_Invoiced = drItem("MG_Base_Discount_Invoiced")
                                    .MG_Base_Discount_Tax_Compensation_Amount = drItem("MG_Base_Discount_Tax_Compensation_Amount")
                                    .MG_Base_Original_Price = drItem("MG_Base_Original_Price")
                                    .MG_Base_Price = drItem("MG_Base_Price")
                                    .MG_Base_Price_Incl_Tax = drItem("MG_Base_Price_Incl_Tax")
                                    .MG_Base_Row_Invoiced = drItem("MG_Base_Row_Invoiced")
                                    .MG_Base_Row_Total = drItem("MG_Base_Row_Total")
                                    .MG_Base_Row_Total_Incl_Tax = drItem("MG_Base_Row_Total_Incl_Tax")
                                    .MG_Base_Tax_Amount = drItem("MG_Base_Tax_Amount")
                                    .MG_Base_Tax_Invoiced = drItem("MG_Base_Tax_Invoiced")
                                    .MG_Created_At = drItem("MG_Created_At")
                                    .MG_Discount_Amount = drItem("MG_Discount_Amount")
                                    .MG_Discount_Invoiced = drItem("MG_Discount_Invoiced")
                                    .MG_Discount_Percent = drItem("MG_Discount_Percent")
                                    .MG_Free_Shipping = drItem("MG_Free_Shipping")
                                    .MG_Discount_Tax_Compensation_Amount = drItem("MG_Discount_Tax_Compensation_Amount")
                                    .MG_Discount_Tax_Compensation_Canceled = drItem("MG_Discount_Tax_Compensation_Canceled")
                                    .MG_Is_Qty_Decimal = drItem("MG_Is_Qty_Decimal")
                                    .MG_Is_Virtual = drItem("MG_Is_Virtual")
                                    .MG_Item_ID = drItem("MG_Item_ID")
                                    .MG_Name = drItem("MG_Name")
                                    .MG_No_Discount = drItem("MG_No_Discount")
                                    .MG_Original_Price = drItem("MG_Original_Price")
                                    .MG_Price = drItem("MG_Price")
                                    .MG_Price_Incl_Tax = drItem("MG_Price_Incl_Tax")
                                    .MG_Product_ID = drItem("MG_Product_ID")
                                    .MG_Product_Type = drItem("MG_Product_Type")
                                    .MG_Qty_Canceled = drItem("MG_Qty_Canceled")
                                    .MG_Qty_Invoiced = drItem("MG_Qty_Invoiced")
                                    .MG_Qty_Ordered = drItem("MG_Qty_Ordered")
                                    .MG_Qty_Refunded = drItem("MG_Qty_Refunded")
                                    .MG_Qty_Shipped = drItem("MG_Qty_Shipped")
                                    .MG_Quote_Item_ID = drItem("MG_Quote_Item_ID")
                                    .MG_Row_Invoiced = drItem("MG_Row_Invoiced")
                                    .MG_Row_Total = drItem("MG_Row_Total")
                                    .MG_Row_Total_Incl_Tax = drItem("MG_Row_Total_Incl_Tax")
                                    .MG_Row_Weight = drItem("MG_Row_Weight")
                                    .MG_SKU = drItem("MG_SKU")
                                    .MG_Store_ID = drItem("MG_Store_ID")
                                    .MG_Tax_Amount = drItem("MG_Tax_Amount")
                                    .MG_Tax_Canceled = drItem("MG_Tax_Canceled")
                                    ' MG_Tax_Invoiced is the only detail column given a default
                                    ' when DBNull, and that default is zero.
                                    If IsDBNull(drItem("MG_Tax_Invoiced")) = False Then
                                        .MG_Tax_Invoiced = drItem("MG_Tax_Invoiced")
                                    Else
                                        .MG_Tax_Invoiced = 0
                                    End If
                                    .MG_Tax_Percent = drItem("MG_Tax_Percent")
                                    .MG_Updated_At = drItem("MG_Updated_At")
                                    .MG_Weight = drItem("MG_Weight")
                                    .CreateBy = drItem("CreateBy")
                                    .CreateDate = drItem("CreateDate")
                                    .EditBy = drItem("EditBy")
                                    .EditDate = drItem("EditDate")
                                    .Stamp = drItem("Stamp")
                                End With

                                myApiRequest.DocumentDetails.Add(detailRecord)
                            Next

                            'Vouchers
                            For Each drItem As DataRow In dt_AcMagentoOrderVoucher.Select("", "ItemNo")
                                ' Voucher rows are sorted by ItemNo the same way and copied field
                                ' by field into DocumentVouchers.
                                Dim detailRecord As New SmartPosO2OAPI_CustomerMagentoOrder_DocumentVouchers
                                With detailRecord
                                    .AcMagentoOrderVoucherID = drItem("AcMagentoOrderVoucherID")
                                    .AcMagentoStoreID = drItem("AcMagentoStoreID")
                                    .AcCompanyID = drItem("AcCompanyID")
                                    .MG_Order_ID = drItem("MG_Order_ID")
                                    .ItemNo = drItem("ItemNo")
                                    .MG_Voucher_ID = drItem("MG_Voucher_ID")
                                    .MG_Voucher_Code = drItem("MG_Voucher_Code")
                                    .MG_Voucher_Amount = drItem("MG_Voucher_Amount")
                                    .MG_Voucher_ApprovalNo = drItem("MG_Voucher_ApprovalNo")
                                    .AcStockID = drItem("AcStockID")
                                    .AcStockUOMID = drItem("AcStockUOMID")
                                    .BonusBuyNumber = drItem("BonusBuyNumber")
                                    .CreateBy = drItem("CreateBy")
                                    .CreateDate = drItem("CreateDate")
                                    .EditBy = drItem("EditBy")
                                    .EditDate = drItem("EditDate")
                                    .Stamp = drItem("Stamp")
                                End With

                                myApiRequest.DocumentVouchers.Add(detailRecord)
                            Next

                            ' The header is attached after both lists are filled, and the parent
                            ' then wraps the complete order.
                            myApiRequest.DocumentHeader = myApiRequest_Header

                            myApiRequest_Parent.CustomerMagentoOrder = myApiRequest


                            ' The endpoint comes from each order's header row, so orders in one
                            ' run can go to different point-of-sale addresses and keys. The store
                            ' location is the pickup store ID.
                            Dim myApiConnection As New SmartPosO2OAPIStoreMagento
                            myApiConnection.AcLocationID = dr("AcLocationID")
                            myApiConnection.StoreLocationID = dr("MG_Ext_Pickup_Store_ID")
                            myApiConnection.PosAPIUrl = dr("PosAPIUrl")
                            myApiConnection.PosAPIKey = dr("PosAPIKey")

                            Dim myApiManager As New SmartPosO2OAPIManager(myApiConnection)

                            Dim apiReturnJSONRequestString As String = String.Empty
                            Dim apiReturnJSONResponseString As String = String.Empty
                            Dim apiCallSuccess As Boolean = False
                            Dim apiReturnErrorMessage As String = String.Empty

                            ' Equals is exact and case-sensitive: "NEW" creates and "CANCEL"
                            ' cancels. For any other text, such as "new", no call is made,
                            ' apiCallSuccess stays False and the order is stored as FAILED with
                            ' empty response text.
                            If strAction.Equals("NEW") Then
                                apiCallSuccess = myApiManager.DoMagentoOrderAPI_CreateMagentoOrder(myApiRequest_Parent, apiReturnJSONRequestString, apiReturnJSONResponseString, apiReturnErrorMessage)
                            ElseIf strAction.Equals("CANCEL") Then
                                apiCallSuccess = myApiManager.DoMagentoOrderAPI_CancelMagentoOrder(myApiRequest_Parent, apiReturnJSONRequestString, apiReturnJSONResponseString, apiReturnErrorMessage)
                            End If
                            ' The same detail text is stored in the status row and in the task-log
                            ' entry.
                            Dim strSyncDetails As String = String.Format("Location:{0};Date:{1};Order ID:{2};Order Number:{3}", strAcLocationID, dtmOrderDate.ToString("yyyy-MM-dd"), strOrderID, strOrderNumber)
                            If apiCallSuccess = True Then

                                ' Even on success, the response JSON and any error text are both
                                ' saved with the status.
                                myCaringSAPManager.DoSaveToDatabase_Update_Magento_Sales_Push_To_POS_Sync_Status(strAcCARMagentoSalesMID, Now, SyncStartDate, Now, "SUCCESS", strSyncDetails, SyncTriggerMethod.ToString, SyncBy, apiReturnJSONResponseString, apiReturnErrorMessage)
                                AddToTaskLog(paramSyncStart, intTotalRecords, strAcCARMagentoSalesMID, 1, 1, 0, strSyncDetails, apiReturnJSONResponseString)
                                DoAddLog(String.Format("  Successfully pushed to POS: {0}", strOrderNumber))
                            Else
                                myCaringSAPManager.DoSaveToDatabase_Update_Magento_Sales_Push_To_POS_Sync_Status(strAcCARMagentoSalesMID, Now, SyncStartDate, Now, "FAILED", strSyncDetails, SyncTriggerMethod.ToString, SyncBy, apiReturnJSONResponseString, apiReturnErrorMessage)
                                AddToTaskLog(paramSyncStart, intTotalRecords, strAcCARMagentoSalesMID, 1, 0, 1, strSyncDetails, apiReturnJSONResponseString)
                                DoAddLog(String.Format("  Failed pushed to POS: {0}", strOrderNumber))
                            End If

                        Catch ex As Exception
                            ' Unlike the upload pass, this handler writes no status row and no
                            ' task-log entry. The error goes only to the screen log and
                            ' SyncErrorLog, and the loop moves to the next order.
                            DoAddLog(String.Format("Error:{0}", ex.Message))
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))
                        End Try

                    Else
                        DoAddLog(String.Format("Unable to retrieve Magento Order Details for Order Number: {0}", strOrderNumber))
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine("Unable to retrieve Magento Order Details.")
                        AddToTaskLog(paramSyncStart, intTotalRecords, strAcCARMagentoSalesMID, 1, 0, 1, String.Format("Location:{0};Date:{1};Order ID:{2};Order Number:{3}", strAcLocationID, dtmOrderDate.ToString("yyyy-MM-dd"), strOrderID, strOrderNumber), "Unable to retrieve Magento Order Details.")
                    End If

                Next
                ' Completion is reported even when single orders failed.
                lblProgress.Text = "Process completed."
            Else
                lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to push Magento Order Header to POS.")
                SyncErrorLog.AppendLine(returnErrMsg)
                Application.DoEvents()
            End If

            Application.DoEvents()

        Catch ex As Exception
            ' Reached for any failure outside the inner Try, including a DBNull OrderDate at the
            ' top of the loop, and the remaining orders are not pushed in this run.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strAcLocationID))
            Application.DoEvents()
        End Try

    End Sub

End Class
