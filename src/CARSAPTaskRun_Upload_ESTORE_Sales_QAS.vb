' Uploads e-store sales orders from three marketplace feeds (the Magento, Lazada and Shopee
' tables) to an order-sync SOAP service, and pushes Magento orders to each store's POS API.
' DoSyncData runs these steps in a fixed order: Magento upload, Magento push to POS, Lazada
' upload, Shopee upload. Each step asks CaringSAPManager for a header table of ready orders and
' loads each order's detail tables. It maps the rows into request objects, calls the remote
' service, then writes back a sync status, response rows and a task-log entry for that order. All
' steps share the base class's progress label, progress bar, DoAddLog and SyncErrorLog, and each
' step resets the bar for its own record count.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text
Imports System.Globalization
Imports ValbeRo.WelviDex_QAS_ESTORE_Sales_Upload
Imports Newtonsoft.Json

''' <summary>
''' A task class built on CARSAPTaskBase. The state it reads but does not declare, such as
''' SyncStartDate, SyncBy, SyncTriggerMethod, ServiceUrl, the service credentials, myDBConnection
''' and the progress controls, belongs to the base class.
''' </summary>
Public Class CARSAPTaskRun_Upload_ESTORE_Sales_QAS
    Inherits CARSAPTaskBase

    ''' <summary>
    ''' Passes the trigger method straight to the base and adds nothing of its own, so any handling
    ''' of the trigger is done by CARSAPTaskBase.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As CARSAPTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Dim myConnection As New SqlClient.SqlConnection

    ''' <summary>
    ''' The base constructor runs first. Setting AcCARSAPTaskMID afterwards means this instance
    ''' keeps the e-store QAS task value whatever the base constructor assigned.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me.AcCARSAPTaskMID = CARSAPTaskBase.CARSAPTaskEnum.CARING_UPLOAD_ESTORE_SALES_QAS
    End Sub

    ''' <summary>
    ''' Runs the base work first and then the four steps one after another on the calling thread.
    ''' Each step method wraps its body in an outer Try that writes to SyncErrorLog, so a failure in
    ''' one step is recorded and the next step still runs.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Each step shows a heading on the label and in the log. Application.DoEvents lets the
        ' form repaint before the next long, blocking call starts.
        lblProgress.Text = String.Format("Processing for Magento Orders...")
        DoAddLog(lblProgress.Text)
        Application.DoEvents()

        ' The Magento upload runs before the push to POS. The push reads its own "ready for POS"
        ' header query rather than anything this call returns.
        Call DoUploadSales_Magento()

        lblProgress.Text = String.Format("Pushing Magento Orders to POS...")
        DoAddLog(lblProgress.Text)
        Application.DoEvents()

        ' Pushes Magento orders to the store POS systems. It fills the same progress bar, so the
        ' bar's maximum and position are reset for the new record count.
        Call DoPushOrdersToPOS_Magento()


        lblProgress.Text = String.Format("Processing for Lazada Orders...")
        DoAddLog(lblProgress.Text)
        Application.DoEvents()

        ' Lazada orders go to the same SOAP operation as Magento orders, but with no loyalty or
        ' tender data.
        Call DoUploadSales_Lazada()

        lblProgress.Text = String.Format("Processing for Shopee Orders...")
        DoAddLog(lblProgress.Text)
        Application.DoEvents()

        ' Shopee orders are mapped the same way as Lazada orders; only the source tables, the
        ' order-number column and the store-ID column differ.
        Call DoUploadSales_Shopee()
    End Sub

    ''' <summary>
    ''' Builds a DataTable from a list by reflection. It makes one column per public instance
    ''' property, in the order GetProperties returns them, and one row per item. The table takes the
    ''' element type's name, so a List(Of Foo) gives a table named "Foo". An empty list gives a
    ''' table with all its columns and no rows.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim resultTable As New DataTable(GetType(T).Name)
        'Get all the properties by using reflection   
        Dim props As System.Reflection.PropertyInfo() = GetType(T).GetProperties((System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance))
        For Each prop As System.Reflection.PropertyInfo In props
            'Setting column names as Property names  
            Dim propType As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            ' A property named exactly "Quantity" always gets a Decimal column, whatever its
            ' declared type. Rows.Add then converts each value to Decimal, and a value that cannot
            ' be converted makes Rows.Add throw.
            If prop.Name = "Quantity" Then
                resultTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                resultTable.Columns.Add(prop.Name, propType)
            End If
        Next
        For Each item As T In items
            ' Values are filled from the same props array that built the columns, so position i in
            ' the array lines up with column i.
            Dim values As Object() = New Object(props.Length - 1) {}
            For i As Integer = 0 To props.Length - 1
                'inserting property values to datatable rows  
                values(i) = props(i).GetValue(item, Nothing)
            Next
            resultTable.Rows.Add(values)
        Next
        Return resultTable
    End Function

    ''' <summary>
    ''' Sends each ready Magento order to the SOAP order-sync service and records the result. The
    ''' header row supplies the order header and the loyalty block, table 0 of the details supplies
    ''' the item lines, and table 1 supplies the tender lines. Every order ends with a status row, a
    ''' task-log entry, or both, marked SUCCESS or FAILED. The only exception is a failure before
    ''' the order's MID is read, which leaves nothing recorded for that order.
    ''' </summary>
    Private Sub DoUploadSales_Magento()
        Dim ThisMG_QAS_ESTORE_Sales_MID As String
        Dim ThisLocationID As String
        Dim ThisOrderDate As Date
        Dim ThisMG_Order_ID As String

        ' Taken once per run, to the millisecond. Every task-log entry from this method shares
        ' this stamp, and intLogCount numbers the entries within it.
        Dim strLogDateStamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intLogCount As Integer = 0

        ' These are set before the outer Try so the outer catch can print them. If the failure
        ' comes before the first row is read, the Location ID it prints is empty.
        ThisMG_QAS_ESTORE_Sales_MID = String.Empty

        ThisLocationID = String.Empty
        ThisOrderDate = #01/01/1899#
        ThisMG_Order_ID = String.Empty

        Try

            ' One manager serves the whole run. It reads the header and the details and writes
            ' every status and response row, all through the task's configured connection string.
            Dim mySalesManager As New CaringSAPManager(Me.myDBConnection.DBConnectionString)

            Dim dtMagentoSalesM As DataTable = Nothing
            Dim strMsg As String = String.Empty
            ' Building the request and the web-service call share a per-order Try. A conversion
            ' failure there, such as Convert.ToDecimal on a DBNull loyalty or header amount,
            ' fails only that order. Reading the header row and the details runs under a per-row
            ' Try, so a failure there also fails only that order.
            If mySalesManager.DoGetMagentoSalesReadyUploadHeader(dtMagentoSalesM, strMsg) = True Then

                ' Naming the table only labels it. The loop below reads columns by name and does
                ' not depend on the table name.
                dtMagentoSalesM.TableName = "AcCARMagentoSalesM"

                Dim TotalSyncCount As Integer = dtMagentoSalesM.Rows.Count
                Dim CurrentCount As Integer = 0

                ' The bar's maximum is the number of header rows. The loop adds one per order
                ' whether the order succeeds or fails, so after the loop the bar is full.
                pbarMaster.Properties.Maximum = TotalSyncCount
                pbarMaster.Position = 0

                For Each myRow As DataRow In dtMagentoSalesM.Rows
                    Try
                    ThisMG_QAS_ESTORE_Sales_MID = myRow.Item("AcCARMagentoSalesMID").ToString
                    ThisLocationID = myRow.Item("AcLocationID").ToString
                    ' Convert.ToDateTime throws InvalidCastException when OrderDate is DBNull. The
                    ' per-row catch below handles it, using whatever MID and location are held at
                    ' that moment.
                    ThisOrderDate = Convert.ToDateTime(myRow.Item("OrderDate"))
                    ThisMG_Order_ID = myRow.Item("MG_Order_ID").ToString

                    ' Both counters go up before the details are fetched. An order that later
                    ' fails therefore still uses up its sequence number, and the task log has one
                    ' number per order attempted.
                    intLogCount += 1
                    CurrentCount += 1

                    pbarMaster.Position += 1
                    ' This label text is also the order's identifier in SyncErrorLog: every
                    ' failure path below appends lblProgress.Text before its error line.
                    lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}] [{3}/{4} Records]", ThisMG_QAS_ESTORE_Sales_MID, ThisOrderDate.ToString("yyyy-MM-dd"), ThisLocationID, CurrentCount.ToString("n0"), TotalSyncCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    Dim dsMagentoSales As DataSet = Nothing
                    ' If the details call returns False, the order is passed over. No status row
                    ' or response row is written for it; the failure is logged under the sequence
                    ' number it took above.
                    If mySalesManager.DoGetMagentoSalesReadyUploadDetails(ThisMG_QAS_ESTORE_Sales_MID, dsMagentoSales) = True Then
                        With dsMagentoSales
                            .Tables(0).TableName = "AcCARMagentoSalesD"
                            .Tables(1).TableName = "AcCARMagentoSalesMTender"
                            ' Copies detach the item and tender tables from the DataSet. Select
                            ' and the loops then work on standalone tables.
                            Dim dtProd As DataTable = dsMagentoSales.Tables(0).Copy
                            Dim dtTender As DataTable = dsMagentoSales.Tables(1).Copy
                            Dim s As String = String.Empty
                            ' Starts as an empty response record. Each response message overwrites
                            ' it, so when the status check runs it holds the last message, or this
                            ' empty record if none arrived.
                            Dim objMyRetMsgRecord As New WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord
                            Dim strAllRemarks As StringBuilder = New StringBuilder

                            Try

                            Dim listItems As List(Of DT_ECOMM_ORDERRECORDItem) = New List(Of DT_ECOMM_ORDERRECORDItem)
                            ' An empty filter with "ItemNo" as the sort returns every row in
                            ' ascending ItemNo order. Lines are sent in that order, not in the
                            ' order the query returned them. The ordering follows the column's own
                            ' type.
                            For Each myItem As DataRow In dtProd.Select("", "ItemNo")
                                Dim newItem As New DT_ECOMM_ORDERRECORDItem
                                With newItem
                                    .ItemNo = myItem.Item("ItemNo").ToString
                                    .ArticleCode = myItem.Item("AcStockID").ToString
                                    .UOM = myItem.Item("AcStockUOMID").ToString
                                    ' Quantity has no fixed format, so the text keeps the
                                    ' decimal's stored scale and uses the invariant culture's
                                    ' point. A 2 stored as 2.000 goes out as "2.000", while
                                    ' the amounts below are always fixed at two places.
                                    .Quantity = Convert.ToDecimal(myItem.Item("Quantity")).ToString(CultureInfo.InvariantCulture)
                                    ' Every line takes the order header's location. The Lazada and
                                    ' Shopee uploads use each line's own AcLocationID instead.
                                    .Site = ThisLocationID
                                    ' F2 rounds amounts to two decimals and pads short ones, so
                                    ' 12.5 becomes "12.50" and 3.456 becomes "3.46". The invariant
                                    ' culture supplies the decimal separator.
                                    .TotalBeforeDiscount = Convert.ToDecimal(myItem.Item("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                    .TotalAfterDiscount = Convert.ToDecimal(myItem.Item("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                    .TaxAmount = Convert.ToDecimal(myItem.Item("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture)
                                    ' ToString on a DBNull gives an empty string. Null text
                                    ' columns such as TaxCode or CancelReason are therefore sent
                                    ' as "" and stay in the JSON copy, unlike fields left as
                                    ' Nothing.
                                    .TaxCode = myItem.Item("AcTaxID").ToString
                                    .CancelReason = myItem.Item("CancelReason").ToString
                                    ' Unlike the F2 amounts, VoucherAmount keeps its own scale.
                                    ' Convert.ToString turns a DBNull into an empty string instead
                                    ' of throwing, so a missing voucher amount does not fail the
                                    ' order.
                                    .VoucherAmount = Convert.ToString(myItem.Item("VoucherAmount"), CultureInfo.InvariantCulture)
                                End With
                                listItems.Add(newItem)
                            Next


                            Dim listTender As List(Of DT_ECOMM_ORDERRECORDHeaderConditionLine) = New List(Of DT_ECOMM_ORDERRECORDHeaderConditionLine)
                            ' Tender rows are sorted by ItemNo as well. Each row becomes one
                            ' price-condition line that carries its tender type and amount.
                            For Each myTender As DataRow In dtTender.Select("", "ItemNo")
                                Dim newItem As New DT_ECOMM_ORDERRECORDHeaderConditionLine
                                With newItem
                                    .PaymentType = myTender.Item("AcCARSAPSalesTenderTypeID").ToString
                                    ' Like Quantity, the tender amount has no fixed format, so a
                                    ' stored 50.00 goes out as "50.00" and a stored 50 as "50".
                                    .Amount = Convert.ToDecimal(myTender.Item("Amount")).ToString(CultureInfo.InvariantCulture)
                                End With
                                listTender.Add(newItem)
                            Next

                            'Create order object here
                            Dim o As DT_ECOMM_ORDER = New DT_ECOMM_ORDER
                            Dim orderRoot As DT_ECOMM_ORDERRECORD = New DT_ECOMM_ORDERRECORD

                            'Loyalty here'
                            Dim listHeaderLoyalty As List(Of DT_ECOMM_ORDERRECORDHeaderLoyalty) = New List(Of DT_ECOMM_ORDERRECORDHeaderLoyalty)
                            ' Exactly one loyalty record is built for every order, even when every
                            ' optional loyalty column is DBNull.
                            Dim objHeaderLoyalty As DT_ECOMM_ORDERRECORDHeaderLoyalty = New DT_ECOMM_ORDERRECORDHeaderLoyalty
                            With objHeaderLoyalty
                                ' Optional loyalty fields are set only when the column holds a
                                ' value. Otherwise they stay Nothing, and NullValueHandling.Ignore
                                ' leaves them out of the JSON copy.
                                If IsDBNull(myRow.Item("LoyNumber")) = False Then
                                    .LoyNumber = myRow.Item("LoyNumber").ToString
                                End If
                                If IsDBNull(myRow.Item("CustCardNumber")) = False Then
                                    .CustCardNumber = myRow.Item("CustCardNumber").ToString
                                End If
                                If IsDBNull(myRow.Item("LoyProgramID")) = False Then
                                    .LoyProgramID = myRow.Item("LoyProgramID").ToString
                                End If
                                ' F0 rounds point figures to whole numbers, so 12.6 becomes "13"
                                ' and 12.4 becomes "12". A DBNull in any of the three point
                                ' columns, or in the eligible amount or quantity, throws and fails
                                ' the order.
                                .LoyPntsAwarded = Convert.ToDecimal(myRow.Item("LoyPntsAwarded")).ToString("F0", CultureInfo.InvariantCulture)
                                .EligibleAmount = Convert.ToDecimal(myRow.Item("EligibleAmount")).ToString("F2", CultureInfo.InvariantCulture)
                                .EligibleQuantity = Convert.ToDecimal(myRow.Item("EligibleQuantity")).ToString("F2", CultureInfo.InvariantCulture)
                                If IsDBNull(myRow.Item("EligibleQuanUOM")) = False Then
                                    .EligibleQuanUOM = myRow.Item("EligibleQuanUOM").ToString
                                End If
                                .LoyPntsRedeemed = Convert.ToDecimal(myRow.Item("LoyPntsRedeemed")).ToString("F0", CultureInfo.InvariantCulture)
                                .LoyPntsTotal = Convert.ToDecimal(myRow.Item("LoyPntsTotal")).ToString("F0", CultureInfo.InvariantCulture)
                                If IsDBNull(myRow.Item("CustCardHoldName")) = False Then
                                    .CustCardHoldName = myRow.Item("CustCardHoldName").ToString
                                End If
                                If IsDBNull(myRow.Item("CustCardType")) = False Then
                                    .CustCardType = myRow.Item("CustCardType").ToString
                                End If
                                If IsDBNull(myRow.Item("CustCardValidFr")) = False Then
                                    ' Card validity dates use a dashed year-month-day format,
                                    ' which differs from the header's eight-digit OrderDateTime
                                    ' format.
                                    .CustCardValidFr = Convert.ToDateTime(myRow.Item("CustCardValidFr")).ToString("yyyy-MM-dd")
                                End If
                                If IsDBNull(myRow.Item("CustCardValidTo")) = False Then
                                    .CustCardValidTo = Convert.ToDateTime(myRow.Item("CustCardValidTo")).ToString("yyyy-MM-dd")
                                End If
                                If IsDBNull(myRow.Item("RebateMethod")) = False Then
                                    .RebateMethod = myRow.Item("RebateMethod").ToString
                                End If
                                If IsDBNull(myRow.Item("ExternalPromoID")) = False Then
                                    .ExternalPromoID = myRow.Item("ExternalPromoID").ToString
                                End If
                                If IsDBNull(myRow.Item("InternalPromoID")) = False Then
                                    .InternalPromoID = myRow.Item("InternalPromoID").ToString
                                End If
                            End With
                            ' The list always holds this single record when Loyalty is assigned,
                            ' so the count check below always passes.
                            listHeaderLoyalty.Add(objHeaderLoyalty)

                            Dim orderHeader As DT_ECOMM_ORDERRECORDHeader = New DT_ECOMM_ORDERRECORDHeader
                            With orderHeader
                                .Operation = myRow.Item("Operation").ToString
                                .Customer = myRow.Item("AcCustomerID").ToString
                                .Reference = myRow.Item("Reference").ToString
                                ' The eight-digit yyyyMMdd form keeps only the date, so any time
                                ' of day in OrderDateTime is dropped from the request.
                                .OrderDateTime = Convert.ToDateTime(myRow.Item("OrderDateTime")).ToString("yyyyMMdd")
                                ' Header amounts get the same two-place invariant format as line
                                ' amounts. A DBNull in any of them throws and the catch below
                                ' fails the order.
                                .HeaderDiscount = Convert.ToDecimal(myRow.Item("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                .ShippingFee = Convert.ToDecimal(myRow.Item("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                                .CommissionAmount = Convert.ToDecimal(myRow.Item("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)
                                .Courier = myRow.Item("Courier").ToString
                                .CourierTracking = myRow.Item("CourierTracking").ToString
                                ' The W2S location is set only when present. Otherwise it stays
                                ' Nothing and is left out of the JSON copy.
                                If IsDBNull(myRow.Item("AcLocationIDW2S")) = False Then
                                    .W2SLocation = myRow.Item("AcLocationIDW2S").ToString
                                End If
                                If listHeaderLoyalty.Count > 0 Then
                                    .Loyalty = listHeaderLoyalty.ToArray
                                End If

                                ' An order with no tender rows leaves PriceCondition as Nothing
                                ' instead of an empty array.
                                If listTender.Count > 0 Then
                                    .PriceCondition = listTender.ToArray
                                End If
                            End With

                            With orderRoot
                                .Header = orderHeader
                                ' With no detail lines, Item stays Nothing and the header is sent
                                ' without items.
                                If listItems.Count > 0 Then
                                    .Item = listItems.ToArray
                                End If
                            End With

                            o.RECORD = orderRoot

                            ' These settings shape only s, the JSON copy stored with the status
                            ' row. The SOAP call sends the object o itself, so changing these
                            ' settings does not change what the service receives.
                            Dim serializer As JsonSerializerSettings = New JsonSerializerSettings()
                            serializer.NullValueHandling = NullValueHandling.Ignore
                            serializer.MissingMemberHandling = MissingMemberHandling.Ignore
                            serializer.StringEscapeHandling = StringEscapeHandling.Default
                            serializer.Formatting = Formatting.Indented
                            ' The copy is serialized before the service is called, so every
                            ' failure path after this point can store the exact request. A failure
                            ' while building the request leaves s empty.
                            s = JsonConvert.SerializeObject(o, serializer)

                            ' A new proxy is created for each order, so the credentials and SOAP
                            ' version below are set again every time.
                            Dim wsCARING_ECOMM_ORDER_SYNC_OUTService As WelviDex_QAS_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService = New WelviDex_QAS_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService

                            Dim objMyRetMsg As WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord() = Nothing

                                ' The cache holds one Basic credential keyed by the ServiceUrl
                                ' URI. The proxy offers it for requests whose address falls under
                                ' that URI.
                                Dim myCredentialCache As CredentialCache = New CredentialCache()
                                Dim myCredentials As NetworkCredential = New NetworkCredential(Me.ServiceUsername, Me.ServicePassword_Decrypted)
                                Dim myUrlString As String = Me.ServiceUrl
                                ' New Uri throws UriFormatException for a malformed or relative
                                ' ServiceUrl. That lands in the catch below, so every order fails
                                ' with the same message.
                                Dim myUri As Uri = New Uri(myUrlString)
                                Dim myBasicName As String = "Basic"
                                myCredentialCache.Add(myUri, myBasicName, myCredentials)
                                wsCARING_ECOMM_ORDER_SYNC_OUTService.Credentials = myCredentialCache
                                ' The proxy is switched to SOAP 1.1 before the call is made.
                                wsCARING_ECOMM_ORDER_SYNC_OUTService.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap11

                                ' A blocking call that returns an array of response records. A
                                ' transport or SOAP fault throws and is handled by the catch below
                                ' as a failure of this order.
                                objMyRetMsg = wsCARING_ECOMM_ORDER_SYNC_OUTService.SI_ECOMM_ORDER_SYNC_OUT(o)

                                strAllRemarks = New StringBuilder
                                ' If the proxy returns Nothing instead of an array, reading Length
                                ' throws NullReferenceException, and the order goes through the
                                ' catch below.
                                If objMyRetMsg.Length > 0 Then
                                    Dim myCounter As Integer = 0
                                    For Each myMsg As WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord In objMyRetMsg
                                        objMyRetMsgRecord = myMsg

                                        ' Each message adds eight labelled lines to the remarks.
                                        strAllRemarks.AppendLine($"msgTy: {myMsg.msgTy}")
                                        strAllRemarks.AppendLine($"msgNo: {myMsg.msgNo}")
                                        strAllRemarks.AppendLine($"msgId: {myMsg.msgId}")
                                        strAllRemarks.AppendLine($"message: {myMsg.message}")
                                        strAllRemarks.AppendLine($"messageV1: {myMsg.messageV1}")
                                        strAllRemarks.AppendLine($"messageV2: {myMsg.messageV2}")
                                        strAllRemarks.AppendLine($"messageV3: {myMsg.messageV3}")
                                        strAllRemarks.AppendLine($"messageV4: {myMsg.messageV4}")
                                        ' AppendLine with two newlines adds a third of its own, so
                                        ' messages are separated by a gap of blank lines.
                                        strAllRemarks.AppendLine(String.Format("{0}{0}", vbNewLine))

                                        ' The counter goes up before the save, so responses are
                                        ' stored with sequence numbers 1, 2, 3 and so on, in the
                                        ' order the service returned them.
                                        myCounter += 1

                                        ' Each response row is saved as it is read. Rows already
                                        ' saved stay in place even if a later save or the status
                                        ' update throws.
                                        mySalesManager.DoSaveToDatabase_Add_Magento_Sales_WebService_Response(ThisMG_QAS_ESTORE_Sales_MID, myCounter, objMyRetMsgRecord.msgTy, objMyRetMsgRecord.msgNo, objMyRetMsgRecord.msgId, objMyRetMsgRecord.message, objMyRetMsgRecord.messageV1, objMyRetMsgRecord.messageV2, objMyRetMsgRecord.messageV3, objMyRetMsgRecord.messageV4)
                                    Next
                                Else
                                    strAllRemarks.AppendLine("No response message was returned.")
                                End If

                                ' Only the last message decides the outcome. Responses typed S
                                ' then E give FAILED, while W then S give SUCCESS. With no
                                ' messages the empty record from the start of the order is tested;
                                ' VB compares a Nothing msgTy as an empty string, so it does not
                                ' equal "S".
                                If objMyRetMsgRecord.msgTy = "S" Then

                                    ' Records SUCCESS with the current time twice around
                                    ' SyncStartDate, the trigger and user, the full remarks, the
                                    ' message count, the last message's fields, and the JSON copy
                                    ' of the request.
                                    mySalesManager.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(ThisMG_QAS_ESTORE_Sales_MID,
                                                                                                Now,
                                                                                                SyncStartDate,
                                                                                                Now,
                                                                                                "SUCCESS",
                                                                                                String.Empty,
                                                                                                Me.SyncTriggerMethod.ToString,
                                                                                                Me.SyncBy,
                                                                                                objMyRetMsgRecord.msgTy, strAllRemarks.ToString, objMyRetMsg.Count, objMyRetMsgRecord.msgTy, objMyRetMsgRecord.msgNo, objMyRetMsgRecord.msgId, objMyRetMsgRecord.message, objMyRetMsgRecord.messageV1, objMyRetMsgRecord.messageV2, objMyRetMsgRecord.messageV3, objMyRetMsgRecord.messageV4, s)

                                    ' The task log is keyed by the sales MID. Its counts 1, 1, 0
                                    ' mark one order attempted and succeeded; the failure paths
                                    ' pass 1, 0, 1.
                                    AddToTaskLog(strLogDateStamp, intLogCount, ThisMG_QAS_ESTORE_Sales_MID, 1, 1, 0, $"Location:{ThisLocationID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisMG_Order_ID}", strAllRemarks.ToString)

                                Else

                                    ' Same record as the success path, but marked FAILED with the
                                    ' fixed reason "Web Service error". The real detail is in the
                                    ' remarks and the last message's fields.
                                    mySalesManager.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(ThisMG_QAS_ESTORE_Sales_MID,
                                                                                                Now,
                                                                                                SyncStartDate,
                                                                                                Now,
                                                                                                "FAILED",
                                                                                                "Web Service error",
                                                                                                Me.SyncTriggerMethod.ToString,
                                                                                                Me.SyncBy,
                                                                                                objMyRetMsgRecord.msgTy, strAllRemarks.ToString, objMyRetMsg.Count, objMyRetMsgRecord.msgTy, objMyRetMsgRecord.msgNo, objMyRetMsgRecord.msgId, objMyRetMsgRecord.message, objMyRetMsgRecord.messageV1, objMyRetMsgRecord.messageV2, objMyRetMsgRecord.messageV3, objMyRetMsgRecord.messageV4, s)

                                    AddToTaskLog(strLogDateStamp, intLogCount, ThisMG_QAS_ESTORE_Sales_MID, 1, 0, 1, $"Location:{ThisLocationID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisMG_Order_ID}", strAllRemarks.ToString)

                                End If

                            Catch exWS As Exception
                                ' This catch covers building the request, serializing it, the call
                                ' itself and the saves that follow. Any of these failing marks
                                ' only this order as failed, and the loop carries on.
                                DoAddLog($"Error:{exWS.Message}")
                                SyncErrorLog.AppendLine(lblProgress.Text)
                                SyncErrorLog.AppendLine($"Error:{exWS.Message}")

                                ' The count and message fields are blanked here, but msgTy is
                                ' whatever the record last held. That is the empty start record,
                                ' or the last message if the failure came after responses were
                                ' read.
                                mySalesManager.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(ThisMG_QAS_ESTORE_Sales_MID,
                                                                                                Now,
                                                                                                SyncStartDate,
                                                                                                Now,
                                                                                                "FAILED",
                                                                                                exWS.Message,
                                                                                                Me.SyncTriggerMethod.ToString,
                                                                                                Me.SyncBy,
                                                                                                objMyRetMsgRecord.msgTy, strAllRemarks.ToString, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, s)

                                ' Writes a synthetic error response with sequence 1 and type "E".
                                ' The exception text goes in the message field and the order's
                                ' MID, order ID and location go in the first three value fields,
                                ' so the failure shows up in the response table too.
                                mySalesManager.DoSaveToDatabase_Add_Magento_Sales_WebService_Response(ThisMG_QAS_ESTORE_Sales_MID, 1, "E", String.Empty, String.Empty, exWS.Message, ThisMG_QAS_ESTORE_Sales_MID, ThisMG_Order_ID, ThisLocationID, String.Empty)

                                ' The remarks carry the location, date, order ID and the exception
                                ' text after blank lines, and the exception text is passed again
                                ' as the message.
                                AddToTaskLog(strLogDateStamp, intLogCount, ThisMG_QAS_ESTORE_Sales_MID, 1, 0, 1, $"Location:{ThisLocationID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisMG_Order_ID};{vbNewLine}{vbNewLine}Error:{vbNewLine}{exWS.Message}", exWS.Message)
                            End Try

                        End With
                    Else
                        ' When the details cannot be read, only the logs record it. The order's
                        ' sync status is left as it was.
                        DoAddLog($"Unable to retrieve Magento Sales Details for Order ID: {ThisMG_Order_ID}")
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine("Unable to retrieve Magento Sales Details.")
                        AddToTaskLog(strLogDateStamp, intLogCount, ThisMG_QAS_ESTORE_Sales_MID, 1, 0, 1, $"Location:{ThisLocationID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisMG_Order_ID}", "Unable to retrieve Magento Sales Details.")
                    End If
                    Catch exRow As Exception
                        ' Catches failures outside the web-service Try, such as a bad OrderDate or
                        ' a failed details query, and marks the order FAILED with no response
                        ' fields and no JSON.
                        DoAddLog($"Error:{exRow.Message}")
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine($"Error:{exRow.Message}")
                        mySalesManager.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(ThisMG_QAS_ESTORE_Sales_MID, Now, SyncStartDate, Now, "FAILED", exRow.Message, Me.SyncTriggerMethod.ToString, Me.SyncBy, String.Empty, String.Empty, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        ' The order ID is read again from the row, and the date is left out of the
                        ' remarks because parsing it may be what failed.
                        AddToTaskLog(strLogDateStamp, intLogCount, ThisMG_QAS_ESTORE_Sales_MID, 1, 0, 1, $"Location:{ThisLocationID};Order ID:{myRow.Item("MG_Order_ID").ToString};{vbNewLine}{vbNewLine}Error:{vbNewLine}{exRow.Message}", exRow.Message)
                    End Try

                Next
                ' Set whenever the header query succeeded, even if some orders failed. Per-order
                ' failures are recorded only in SyncErrorLog, the task log and the status rows.
                lblProgress.Text = "Process completed."
            Else
                ' A False from the header query skips the loop entirely. The manager's message is
                ' kept in SyncErrorLog.
                lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to retrieve Magento Sales Header.")
                SyncErrorLog.AppendLine(strMsg)
                Application.DoEvents()
            End If

            Application.DoEvents()

        Catch ex As Exception
            ' Any exception that escapes the per-order handling ends this method's loop. Later
            ' steps in DoSyncData still run.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine($"Location ID: {ThisLocationID}")
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Uploads ready Lazada orders to the same SOAP order-sync operation as Magento. It reads only
    ''' one detail table, and the header has no loyalty, tender or W2S location. The task log is
    ''' keyed by the Lazada order ID rather than the sales MID, and the store ID is carried into the
    ''' remarks and the synthetic error row.
    ''' </summary>
    Private Sub DoUploadSales_Lazada()
        Dim ThisLZD_QAS_ESTORE_Sales_MID As String
        Dim ThisLocationID As String
        Dim ThisStoreID As String
        Dim ThisOrderDate As Date
        Dim ThisLZD_Order_ID As String

        ' As in the Magento upload, one stamp covers every task-log entry written by this run.
        Dim strLogDateStamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intLogCount As Integer = 0

        ' Set before the outer Try so the outer catch can print the location even when no row has
        ' been read.
        ThisLZD_QAS_ESTORE_Sales_MID = String.Empty

        ThisLocationID = String.Empty
        ThisStoreID = String.Empty
        ThisOrderDate = #01/01/1899#
        ThisLZD_Order_ID = String.Empty

        Try

            ' The same manager type as the Magento upload, but it calls its Lazada-specific reads
            ' and saves.
            Dim mySalesManager As New CaringSAPManager(Me.myDBConnection.DBConnectionString)

            Dim dtLazadaSalesM As DataTable = Nothing
            Dim strMsg As String = String.Empty
            ' As with Magento, building the request and the web-service call share a per-order
            ' Try, so a DBNull in a header or line amount fails only that order.
            If mySalesManager.DoGetLazadaSalesReadyUploadHeader(dtLazadaSalesM, strMsg) = True Then

                ' The name only labels the table; columns are read by name below.
                dtLazadaSalesM.TableName = "AcCARLazadaSalesM"

                Dim TotalSyncCount As Integer = dtLazadaSalesM.Rows.Count
                Dim CurrentCount As Integer = 0

                ' The bar is reset for this step's record count and moves one per order.
                pbarMaster.Properties.Maximum = TotalSyncCount
                pbarMaster.Position = 0

                For Each myRow As DataRow In dtLazadaSalesM.Rows
                    Try
                    ThisLZD_QAS_ESTORE_Sales_MID = myRow.Item("AcCARLazadaSalesMID").ToString
                    ThisLocationID = myRow.Item("AcLocationID").ToString
                    ' The store ID appears in the label, in every task-log remark and in the
                    ' synthetic error row.
                    ThisStoreID = myRow.Item("AcLazadaStoreID").ToString
                    ThisOrderDate = Convert.ToDateTime(myRow.Item("OrderDate"))
                    ' This marketplace order ID is what the label shows and what keys the task-log
                    ' entries.
                    ThisLZD_Order_ID = myRow.Item("LZD_OrderId").ToString

                    ' Counters go up before the details query, so orders that fail still use up a
                    ' sequence number.
                    intLogCount += 1
                    CurrentCount += 1

                    pbarMaster.Position += 1
                    ' The label names the order by its Lazada order ID, not the internal MID.
                    ' SyncErrorLog entries from the failure paths repeat this text.
                    lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}, Store: {3}] [{4}/{5} Records]", ThisLZD_Order_ID, ThisOrderDate.ToString("yyyy-MM-dd"), ThisLocationID, ThisStoreID, CurrentCount.ToString("n0"), TotalSyncCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    Dim dsLazadaSales As DataSet = Nothing
                    ' Only table 0 is used, for the item lines; there are no tender lines to map.
                    If mySalesManager.DoGetLazadaSalesReadyUploadDetails(ThisLZD_QAS_ESTORE_Sales_MID, dsLazadaSales) = True Then
                        With dsLazadaSales
                            .Tables(0).TableName = "AcCARLazadaSalesD"
                            ' The copy detaches the lines from the DataSet before they are sorted
                            ' with Select.
                            Dim dtProd As DataTable = dsLazadaSales.Tables(0).Copy
                            Dim s As String = String.Empty
                            Dim objMyRetMsgRecord As New WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord
                            Dim strAllRemarks As StringBuilder = New StringBuilder

                            Try

                            Dim listItems As List(Of DT_ECOMM_ORDERRECORDItem) = New List(Of DT_ECOMM_ORDERRECORDItem)
                            ' Lines go out in ascending ItemNo order, whatever order the query
                            ' returned.
                            For Each myItem As DataRow In dtProd.Select("", "ItemNo")
                                Dim newItem As New DT_ECOMM_ORDERRECORDItem
                                With newItem
                                    .ItemNo = myItem.Item("ItemNo").ToString
                                    .ArticleCode = myItem.Item("AcStockID").ToString
                                    .UOM = myItem.Item("AcStockUOMID").ToString
                                    ' Quantity keeps its stored scale, while the amounts below are
                                    ' fixed at two places.
                                    .Quantity = Convert.ToDecimal(myItem.Item("Quantity")).ToString(CultureInfo.InvariantCulture)
                                    ' Unlike Magento, each line takes the location from its own
                                    ' row, so lines of one order can carry different sites.
                                    .Site = myItem.Item("AcLocationID").ToString
                                    ' A DBNull in any line amount makes Convert.ToDecimal throw,
                                    ' which fails the whole order.
                                    .TotalBeforeDiscount = Convert.ToDecimal(myItem.Item("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                    .TotalAfterDiscount = Convert.ToDecimal(myItem.Item("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                    .TaxAmount = Convert.ToDecimal(myItem.Item("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture)
                                    .TaxCode = myItem.Item("AcTaxID").ToString
                                    ' Lazada lines carry no voucher amount, so that field stays
                                    ' Nothing and is left out of the JSON copy.
                                    .CancelReason = myItem.Item("CancelReason").ToString
                                End With
                                listItems.Add(newItem)
                            Next


                            'Create order object here
                            Dim o As DT_ECOMM_ORDER = New DT_ECOMM_ORDER
                            Dim orderRoot As DT_ECOMM_ORDERRECORD = New DT_ECOMM_ORDERRECORD
                            ' Only the base header fields are filled. Loyalty, PriceCondition and
                            ' W2SLocation stay Nothing.
                            Dim orderHeader As DT_ECOMM_ORDERRECORDHeader = New DT_ECOMM_ORDERRECORDHeader
                            With orderHeader
                                .Operation = myRow.Item("Operation").ToString
                                .Customer = myRow.Item("AcCustomerID").ToString
                                .Reference = myRow.Item("Reference").ToString
                                ' The date is written as eight digits and the time of day is
                                ' dropped.
                                .OrderDateTime = Convert.ToDateTime(myRow.Item("OrderDateTime")).ToString("yyyyMMdd")
                                .HeaderDiscount = Convert.ToDecimal(myRow.Item("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                .ShippingFee = Convert.ToDecimal(myRow.Item("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                                .CommissionAmount = Convert.ToDecimal(myRow.Item("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)
                                .Courier = myRow.Item("Courier").ToString
                                .CourierTracking = myRow.Item("CourierTracking").ToString

                            End With

                            With orderRoot
                                .Header = orderHeader
                                ' An order with no lines is sent with Item left as Nothing.
                                If listItems.Count > 0 Then
                                    .Item = listItems.ToArray
                                End If
                            End With

                            o.RECORD = orderRoot

                            Dim serializer As JsonSerializerSettings = New JsonSerializerSettings()
                            serializer.NullValueHandling = NullValueHandling.Ignore
                            serializer.MissingMemberHandling = MissingMemberHandling.Ignore
                            serializer.StringEscapeHandling = StringEscapeHandling.Default
                            serializer.Formatting = Formatting.Indented
                            ' The stored JSON copy is built before the call, so later failure
                            ' paths can save it.
                            s = JsonConvert.SerializeObject(o, serializer)

                            ' A new proxy per order, with the same Basic credential and SOAP 1.1
                            ' setup as the Magento upload.
                            Dim wsCARING_ECOMM_ORDER_SYNC_OUTService As WelviDex_QAS_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService = New WelviDex_QAS_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService

                            Dim objMyRetMsg As WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord() = Nothing

                                ' The credential is tied to the ServiceUrl URI through a
                                ' Basic-scheme cache entry. A malformed URL throws and fails each
                                ' order in turn.
                                Dim myCredentialCache As CredentialCache = New CredentialCache()
                                Dim myCredentials As NetworkCredential = New NetworkCredential(Me.ServiceUsername, Me.ServicePassword_Decrypted)
                                Dim myUrlString As String = Me.ServiceUrl
                                Dim myUri As Uri = New Uri(myUrlString)
                                Dim myBasicName As String = "Basic"
                                myCredentialCache.Add(myUri, myBasicName, myCredentials)
                                wsCARING_ECOMM_ORDER_SYNC_OUTService.Credentials = myCredentialCache
                                wsCARING_ECOMM_ORDER_SYNC_OUTService.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap11

                                ' A fault or transport error throws into the catch below and fails
                                ' only this order.
                                objMyRetMsg = wsCARING_ECOMM_ORDER_SYNC_OUTService.SI_ECOMM_ORDER_SYNC_OUT(o)

                                strAllRemarks = New StringBuilder
                                ' A Nothing response would throw here and be handled as a failure
                                ' of this order.
                                If objMyRetMsg.Length > 0 Then
                                    Dim myCounter As Integer = 0
                                    For Each myMsg As WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord In objMyRetMsg
                                        objMyRetMsgRecord = myMsg

                                        strAllRemarks.AppendLine($"msgTy: {myMsg.msgTy}")
                                        strAllRemarks.AppendLine($"msgNo: {myMsg.msgNo}")
                                        strAllRemarks.AppendLine($"msgId: {myMsg.msgId}")
                                        strAllRemarks.AppendLine($"message: {myMsg.message}")
                                        strAllRemarks.AppendLine($"messageV1: {myMsg.messageV1}")
                                        strAllRemarks.AppendLine($"messageV2: {myMsg.messageV2}")
                                        strAllRemarks.AppendLine($"messageV3: {myMsg.messageV3}")
                                        strAllRemarks.AppendLine($"messageV4: {myMsg.messageV4}")
                                        ' Each message block ends with a gap of blank lines, from
                                        ' two newlines plus AppendLine's own.
                                        strAllRemarks.AppendLine(String.Format("{0}{0}", vbNewLine))

                                        myCounter += 1

                                        ' Each message is saved at once with a 1-based sequence
                                        ' number, in the order the service returned them.
                                        mySalesManager.DoSaveToDatabase_Add_Lazada_Sales_WebService_Response(ThisLZD_QAS_ESTORE_Sales_MID, myCounter, objMyRetMsgRecord.msgTy, objMyRetMsgRecord.msgNo, objMyRetMsgRecord.msgId, objMyRetMsgRecord.message, objMyRetMsgRecord.messageV1, objMyRetMsgRecord.messageV2, objMyRetMsgRecord.messageV3, objMyRetMsgRecord.messageV4)
                                    Next
                                Else
                                    strAllRemarks.AppendLine("No response message was returned.")
                                End If

                                ' The last message's type alone decides SUCCESS or FAILED, just as
                                ' in the Magento upload.
                                If objMyRetMsgRecord.msgTy = "S" Then

                                    mySalesManager.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(ThisLZD_QAS_ESTORE_Sales_MID,
                                                                                                Now,
                                                                                                SyncStartDate,
                                                                                                Now,
                                                                                                "SUCCESS",
                                                                                                String.Empty,
                                                                                                Me.SyncTriggerMethod.ToString,
                                                                                                Me.SyncBy,
                                                                                                objMyRetMsgRecord.msgTy, strAllRemarks.ToString, objMyRetMsg.Count, objMyRetMsgRecord.msgTy, objMyRetMsgRecord.msgNo, objMyRetMsgRecord.msgId, objMyRetMsgRecord.message, objMyRetMsgRecord.messageV1, objMyRetMsgRecord.messageV2, objMyRetMsgRecord.messageV3, objMyRetMsgRecord.messageV4, s)

                                    ' Keyed by the Lazada order ID, with counts 1, 1, 0 for a
                                    ' success.
                                    AddToTaskLog(strLogDateStamp, intLogCount, ThisLZD_Order_ID, 1, 1, 0, $"Location:{ThisLocationID};Store:{ThisStoreID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisLZD_Order_ID}", strAllRemarks.ToString)

                                Else

                                    ' Marked FAILED with "Web Service error". The detail is kept
                                    ' in the remarks and the last message's fields.
                                    mySalesManager.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(ThisLZD_QAS_ESTORE_Sales_MID,
                                                                                                Now,
                                                                                                SyncStartDate,
                                                                                                Now,
                                                                                                "FAILED",
                                                                                                "Web Service error",
                                                                                                Me.SyncTriggerMethod.ToString,
                                                                                                Me.SyncBy,
                                                                                                objMyRetMsgRecord.msgTy, strAllRemarks.ToString, objMyRetMsg.Count, objMyRetMsgRecord.msgTy, objMyRetMsgRecord.msgNo, objMyRetMsgRecord.msgId, objMyRetMsgRecord.message, objMyRetMsgRecord.messageV1, objMyRetMsgRecord.messageV2, objMyRetMsgRecord.messageV3, objMyRetMsgRecord.messageV4, s)

                                    ' The failure entry repeats the location, store, date and
                                    ' order ID, and passes the full response text as the message.
                                    AddToTaskLog(strLogDateStamp, intLogCount, ThisLZD_Order_ID, 1, 0, 1, $"Location:{ThisLocationID};Store:{ThisStoreID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisLZD_Order_ID}", strAllRemarks.ToString)

                                End If

                            Catch exWS As Exception
                                ' Covers building the request, the call and the saves. The order
                                ' is marked FAILED and the loop moves on.
                                DoAddLog($"Error:{exWS.Message}")
                                SyncErrorLog.AppendLine(lblProgress.Text)
                                SyncErrorLog.AppendLine($"Error:{exWS.Message}")

                                ' Message fields and count are blanked; msgTy is whatever the
                                ' response record held when the exception hit.
                                mySalesManager.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(ThisLZD_QAS_ESTORE_Sales_MID,
                                                                                                Now,
                                                                                                SyncStartDate,
                                                                                                Now,
                                                                                                "FAILED",
                                                                                                exWS.Message,
                                                                                                Me.SyncTriggerMethod.ToString,
                                                                                                Me.SyncBy,
                                                                                                objMyRetMsgRecord.msgTy, strAllRemarks.ToString, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, s)

                                ' The synthetic error row puts the MID, order ID, location and
                                ' store ID in the four value fields.
                                mySalesManager.DoSaveToDatabase_Add_Lazada_Sales_WebService_Response(ThisLZD_QAS_ESTORE_Sales_MID, 1, "E", String.Empty, String.Empty, exWS.Message, ThisLZD_QAS_ESTORE_Sales_MID, ThisLZD_Order_ID, ThisLocationID, ThisStoreID)

                                AddToTaskLog(strLogDateStamp, intLogCount, ThisLZD_Order_ID, 1, 0, 1, $"Location:{ThisLocationID};Store:{ThisStoreID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisLZD_Order_ID};{vbNewLine}{vbNewLine}Error:{vbNewLine}{exWS.Message}", exWS.Message)
                            End Try

                        End With
                    Else
                        ' Detail-read failures are only logged; this order's sync status is not
                        ' updated.
                        DoAddLog($"Unable to retrieve Lazada Sales Details for Order ID: {ThisLZD_Order_ID}")
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine("Unable to retrieve Lazada Sales Details.")
                        AddToTaskLog(strLogDateStamp, intLogCount, ThisLZD_Order_ID, 1, 0, 1, $"Location:{ThisLocationID};Store:{ThisStoreID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisLZD_Order_ID}", "Unable to retrieve Lazada Sales Details.")
                    End If
                    Catch exRow As Exception
                        ' Handles failures outside the web-service Try, such as a DBNull OrderDate
                        ' or a failed details query.
                        DoAddLog($"Error:{exRow.Message}")
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine($"Error:{exRow.Message}")
                        ' Marks the order FAILED with the exception text and no response fields or
                        ' JSON.
                        mySalesManager.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(ThisLZD_QAS_ESTORE_Sales_MID, Now, SyncStartDate, Now, "FAILED", exRow.Message, Me.SyncTriggerMethod.ToString, Me.SyncBy, String.Empty, String.Empty, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        ' The order ID is read again from the row for both the task-log key and
                        ' the remarks, and the date is left out.
                        AddToTaskLog(strLogDateStamp, intLogCount, myRow.Item("LZD_OrderId").ToString, 1, 0, 1, $"Location:{ThisLocationID};Store:{ThisStoreID};Order ID:{myRow.Item("LZD_OrderId").ToString};{vbNewLine}{vbNewLine}Error:{vbNewLine}{exRow.Message}", exRow.Message)
                    End Try

                Next
                ' Reached whenever the header query succeeded, even if orders inside failed.
                lblProgress.Text = "Process completed."
            Else
                ' With no header table there is no loop, and only SyncErrorLog records why.
                lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to retrieve Lazada Sales Header.")
                SyncErrorLog.AppendLine(strMsg)
                Application.DoEvents()
            End If

            Application.DoEvents()

        Catch ex As Exception
            ' Catches anything that escapes the per-order handling. The last location read is
            ' appended for context.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine($"Location ID: {ThisLocationID}")
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Uploads ready Shopee orders to the SOAP order-sync operation, built the same way as the
    ''' Lazada upload. It reads the Shopee tables, uses SHP_OrderSN as the order number and
    ''' AcShopeeStoreID as the store. It keeps the same order of steps: read the header, read the
    ''' details, build the request, call the service, then save the responses, the status and the
    ''' task log.
    ''' </summary>
    Private Sub DoUploadSales_Shopee()
        Dim ThisShopee_QAS_ESTORE_Sales_MID As String
        Dim ThisLocationID As String
        Dim ThisStoreID As String
        Dim ThisOrderDate As Date
        Dim ThisSHP_Order_ID As String

        ' One stamp for all task-log entries of this run; intLogCount numbers them.
        Dim strLogDateStamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intLogCount As Integer = 0

        ' Set before the outer Try so the outer catch can print a location even with no row read.
        ThisShopee_QAS_ESTORE_Sales_MID = String.Empty

        ThisLocationID = String.Empty
        ThisStoreID = String.Empty
        ThisOrderDate = #01/01/1899#
        ThisSHP_Order_ID = String.Empty

        Try

            ' The manager gives access to the Shopee-specific reads and saves.
            Dim mySalesManager As New CaringSAPManager(Me.myDBConnection.DBConnectionString)

            Dim dtShopeeSalesM As DataTable = Nothing
            Dim strMsg As String = String.Empty
            ' As with Magento, building the request and the web-service call share a per-order
            ' Try, so a DBNull in a header or line amount fails only that order.
            If mySalesManager.DoGetShopeeSalesReadyUploadHeader(dtShopeeSalesM, strMsg) = True Then

                ' The name only labels the table; columns are read by name.
                dtShopeeSalesM.TableName = "AcCARShopeeSalesM"

                Dim TotalSyncCount As Integer = dtShopeeSalesM.Rows.Count
                Dim CurrentCount As Integer = 0

                ' Resets the shared progress bar for the Shopee record count.
                pbarMaster.Properties.Maximum = TotalSyncCount
                pbarMaster.Position = 0

                For Each myRow As DataRow In dtShopeeSalesM.Rows
                    Try
                    ThisShopee_QAS_ESTORE_Sales_MID = myRow.Item("AcCARShopeeSalesMID").ToString
                    ThisLocationID = myRow.Item("AcLocationID").ToString
                    ' The store ID is carried into the label, the task-log remarks and the
                    ' synthetic error row.
                    ThisStoreID = myRow.Item("AcShopeeStoreID").ToString
                    ThisOrderDate = Convert.ToDateTime(myRow.Item("OrderDate"))
                    ' The Shopee order serial number is shown on the label and keys the task log.
                    ThisSHP_Order_ID = myRow.Item("SHP_OrderSN").ToString

                    ' Counted before the details query, so failed orders still use up a sequence
                    ' number.
                    intLogCount += 1
                    CurrentCount += 1

                    pbarMaster.Position += 1
                    ' SyncErrorLog entries from the failure paths repeat this label to identify
                    ' the order.
                    lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}, Store: {3}] [{4}/{5} Records]", ThisSHP_Order_ID, ThisOrderDate.ToString("yyyy-MM-dd"), ThisLocationID, ThisStoreID, CurrentCount.ToString("n0"), TotalSyncCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    Dim dsShopeeSales As DataSet = Nothing
                    ' Only table 0, the item lines, is read for Shopee orders.
                    If mySalesManager.DoGetShopeeSalesReadyUploadDetails(ThisShopee_QAS_ESTORE_Sales_MID, dsShopeeSales) = True Then
                        With dsShopeeSales
                            .Tables(0).TableName = "AcCARShopeeSalesD"
                            Dim dtProd As DataTable = dsShopeeSales.Tables(0).Copy
                            Dim s As String = String.Empty
                            Dim objMyRetMsgRecord As New WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord
                            Dim strAllRemarks As StringBuilder = New StringBuilder

                            Try

                            Dim listItems As List(Of DT_ECOMM_ORDERRECORDItem) = New List(Of DT_ECOMM_ORDERRECORDItem)
                            ' Sorting by ItemNo fixes the order in which lines are sent.
                            For Each myItem As DataRow In dtProd.Select("", "ItemNo")
                                Dim newItem As New DT_ECOMM_ORDERRECORDItem
                                With newItem
                                    .ItemNo = myItem.Item("ItemNo").ToString
                                    .ArticleCode = myItem.Item("AcStockID").ToString
                                    .UOM = myItem.Item("AcStockUOMID").ToString
                                    ' Quantity keeps its stored scale, so 1.000 goes out as
                                    ' "1.000".
                                    .Quantity = Convert.ToDecimal(myItem.Item("Quantity")).ToString(CultureInfo.InvariantCulture)
                                    ' Each line's site comes from its own row, not from the
                                    ' header.
                                    .Site = myItem.Item("AcLocationID").ToString
                                    ' F2 turns 99.5 into "99.50". A DBNull in any of these amounts
                                    ' throws and fails the order.
                                    .TotalBeforeDiscount = Convert.ToDecimal(myItem.Item("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                    .TotalAfterDiscount = Convert.ToDecimal(myItem.Item("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                    .TaxAmount = Convert.ToDecimal(myItem.Item("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture)
                                    .TaxCode = myItem.Item("AcTaxID").ToString
                                    ' No voucher amount is set for Shopee lines, so that field is
                                    ' left out of the JSON copy.
                                    .CancelReason = myItem.Item("CancelReason").ToString
                                End With
                                listItems.Add(newItem)
                            Next


                            'Create order object here
                            Dim o As DT_ECOMM_ORDER = New DT_ECOMM_ORDER
                            Dim orderRoot As DT_ECOMM_ORDERRECORD = New DT_ECOMM_ORDERRECORD
                            ' The header has no loyalty, price-condition or W2S data for Shopee
                            ' orders.
                            Dim orderHeader As DT_ECOMM_ORDERRECORDHeader = New DT_ECOMM_ORDERRECORDHeader
                            With orderHeader
                                .Operation = myRow.Item("Operation").ToString
                                .Customer = myRow.Item("AcCustomerID").ToString
                                .Reference = myRow.Item("Reference").ToString
                                ' The order date goes out as eight digits, without the time of
                                ' day.
                                .OrderDateTime = Convert.ToDateTime(myRow.Item("OrderDateTime")).ToString("yyyyMMdd")
                                .HeaderDiscount = Convert.ToDecimal(myRow.Item("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                                .ShippingFee = Convert.ToDecimal(myRow.Item("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                                .CommissionAmount = Convert.ToDecimal(myRow.Item("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)
                                .Courier = myRow.Item("Courier").ToString
                                .CourierTracking = myRow.Item("CourierTracking").ToString

                            End With

                            With orderRoot
                                .Header = orderHeader
                                ' An order with no lines is sent without an Item array.
                                If listItems.Count > 0 Then
                                    .Item = listItems.ToArray
                                End If
                            End With

                            o.RECORD = orderRoot

                            Dim serializer As JsonSerializerSettings = New JsonSerializerSettings()
                            serializer.NullValueHandling = NullValueHandling.Ignore
                            serializer.MissingMemberHandling = MissingMemberHandling.Ignore
                            serializer.StringEscapeHandling = StringEscapeHandling.Default
                            serializer.Formatting = Formatting.Indented
                            ' The stored JSON copy is made before the call so a failed call can
                            ' still save it.
                            s = JsonConvert.SerializeObject(o, serializer)

                            ' A new proxy per order with the shared Basic credential and SOAP 1.1
                            ' setting.
                            Dim wsCARING_ECOMM_ORDER_SYNC_OUTService As WelviDex_QAS_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService = New WelviDex_QAS_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService

                            Dim objMyRetMsg As WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord() = Nothing

                                ' The credential is offered for requests under the ServiceUrl URI;
                                ' a malformed URL throws and fails the order.
                                Dim myCredentialCache As CredentialCache = New CredentialCache()
                                Dim myCredentials As NetworkCredential = New NetworkCredential(Me.ServiceUsername, Me.ServicePassword_Decrypted)
                                Dim myUrlString As String = Me.ServiceUrl
                                Dim myUri As Uri = New Uri(myUrlString)
                                Dim myBasicName As String = "Basic"
                                myCredentialCache.Add(myUri, myBasicName, myCredentials)
                                wsCARING_ECOMM_ORDER_SYNC_OUTService.Credentials = myCredentialCache
                                wsCARING_ECOMM_ORDER_SYNC_OUTService.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap11

                                ' Blocking call. Any fault goes to the catch below and affects
                                ' only this order.
                                objMyRetMsg = wsCARING_ECOMM_ORDER_SYNC_OUTService.SI_ECOMM_ORDER_SYNC_OUT(o)

                                strAllRemarks = New StringBuilder
                                ' A Nothing response throws here and is handled as an order
                                ' failure.
                                If objMyRetMsg.Length > 0 Then
                                    Dim myCounter As Integer = 0
                                    For Each myMsg As WelviDex_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord In objMyRetMsg
                                        objMyRetMsgRecord = myMsg

                                        strAllRemarks.AppendLine($"msgTy: {myMsg.msgTy}")
                                        strAllRemarks.AppendLine($"msgNo: {myMsg.msgNo}")
                                        strAllRemarks.AppendLine($"msgId: {myMsg.msgId}")
                                        strAllRemarks.AppendLine($"message: {myMsg.message}")
                                        strAllRemarks.AppendLine($"messageV1: {myMsg.messageV1}")
                                        strAllRemarks.AppendLine($"messageV2: {myMsg.messageV2}")
                                        strAllRemarks.AppendLine($"messageV3: {myMsg.messageV3}")
                                        strAllRemarks.AppendLine($"messageV4: {myMsg.messageV4}")
                                        strAllRemarks.AppendLine(String.Format("{0}{0}", vbNewLine))

                                        ' The sequence number goes up before each save, giving 1,
                                        ' 2, 3 for three messages.
                                        myCounter += 1

                                        ' Response rows are saved as they are read, so they stay
                                        ' even if a later step throws.
                                        mySalesManager.DoSaveToDatabase_Add_Shopee_Sales_WebService_Response(ThisShopee_QAS_ESTORE_Sales_MID, myCounter, objMyRetMsgRecord.msgTy, objMyRetMsgRecord.msgNo, objMyRetMsgRecord.msgId, objMyRetMsgRecord.message, objMyRetMsgRecord.messageV1, objMyRetMsgRecord.messageV2, objMyRetMsgRecord.messageV3, objMyRetMsgRecord.messageV4)
                                    Next
                                Else
                                    strAllRemarks.AppendLine("No response message was returned.")
                                End If

                                ' The outcome follows the type of the last message only.
                                If objMyRetMsgRecord.msgTy = "S" Then

                                    mySalesManager.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(ThisShopee_QAS_ESTORE_Sales_MID,
                                                                                                Now,
                                                                                                SyncStartDate,
                                                                                                Now,
                                                                                                "SUCCESS",
                                                                                                String.Empty,
                                                                                                Me.SyncTriggerMethod.ToString,
                                                                                                Me.SyncBy,
                                                                                                objMyRetMsgRecord.msgTy, strAllRemarks.ToString, objMyRetMsg.Count, objMyRetMsgRecord.msgTy, objMyRetMsgRecord.msgNo, objMyRetMsgRecord.msgId, objMyRetMsgRecord.message, objMyRetMsgRecord.messageV1, objMyRetMsgRecord.messageV2, objMyRetMsgRecord.messageV3, objMyRetMsgRecord.messageV4, s)

                                    ' Success entry keyed by the Shopee order serial, with counts
                                    ' 1, 1, 0.
                                    AddToTaskLog(strLogDateStamp, intLogCount, ThisSHP_Order_ID, 1, 1, 0, $"Location:{ThisLocationID};Store:{ThisStoreID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisSHP_Order_ID}", strAllRemarks.ToString)

                                Else

                                    ' Recorded as FAILED with "Web Service error"; the response
                                    ' detail stays in the remarks.
                                    mySalesManager.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(ThisShopee_QAS_ESTORE_Sales_MID,
                                                                                                Now,
                                                                                                SyncStartDate,
                                                                                                Now,
                                                                                                "FAILED",
                                                                                                "Web Service error",
                                                                                                Me.SyncTriggerMethod.ToString,
                                                                                                Me.SyncBy,
                                                                                                objMyRetMsgRecord.msgTy, strAllRemarks.ToString, objMyRetMsg.Count, objMyRetMsgRecord.msgTy, objMyRetMsgRecord.msgNo, objMyRetMsgRecord.msgId, objMyRetMsgRecord.message, objMyRetMsgRecord.messageV1, objMyRetMsgRecord.messageV2, objMyRetMsgRecord.messageV3, objMyRetMsgRecord.messageV4, s)

                                    ' Failure counts 1, 0, 1, with the full response text as the
                                    ' message.
                                    AddToTaskLog(strLogDateStamp, intLogCount, ThisSHP_Order_ID, 1, 0, 1, $"Location:{ThisLocationID};Store:{ThisStoreID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisSHP_Order_ID}", strAllRemarks.ToString)

                                End If

                            Catch exWS As Exception
                                ' Covers request building, the call and the saves, so only this
                                ' order is failed.
                                DoAddLog($"Error:{exWS.Message}")
                                SyncErrorLog.AppendLine(lblProgress.Text)
                                SyncErrorLog.AppendLine($"Error:{exWS.Message}")

                                ' Count and message fields are blanked; the stored JSON is empty
                                ' if the failure came before serialization.
                                mySalesManager.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(ThisShopee_QAS_ESTORE_Sales_MID,
                                                                                                Now,
                                                                                                SyncStartDate,
                                                                                                Now,
                                                                                                "FAILED",
                                                                                                exWS.Message,
                                                                                                Me.SyncTriggerMethod.ToString,
                                                                                                Me.SyncBy,
                                                                                                objMyRetMsgRecord.msgTy, strAllRemarks.ToString, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, s)

                                ' The synthetic error row holds the MID, order serial, location
                                ' and store ID.
                                mySalesManager.DoSaveToDatabase_Add_Shopee_Sales_WebService_Response(ThisShopee_QAS_ESTORE_Sales_MID, 1, "E", String.Empty, String.Empty, exWS.Message, ThisShopee_QAS_ESTORE_Sales_MID, ThisSHP_Order_ID, ThisLocationID, ThisStoreID)

                                AddToTaskLog(strLogDateStamp, intLogCount, ThisSHP_Order_ID, 1, 0, 1, $"Location:{ThisLocationID};Store:{ThisStoreID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisSHP_Order_ID};{vbNewLine}{vbNewLine}Error:{vbNewLine}{exWS.Message}", exWS.Message)
                            End Try

                        End With
                    Else
                        ' Detail-read failures update only the logs, not the order's sync status.
                        DoAddLog($"Unable to retrieve Shopee Sales Details for Order ID: {ThisSHP_Order_ID}")
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine("Unable to retrieve Shopee Sales Details.")
                        AddToTaskLog(strLogDateStamp, intLogCount, ThisSHP_Order_ID, 1, 0, 1, $"Location:{ThisLocationID};Store:{ThisStoreID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisSHP_Order_ID}", "Unable to retrieve Shopee Sales Details.")
                    End If
                    Catch exRow As Exception
                        ' Handles failures outside the web-service Try, such as a bad OrderDate or
                        ' a failed details query.
                        DoAddLog($"Error:{exRow.Message}")
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine($"Error:{exRow.Message}")
                        ' Marks the order FAILED with the exception text and no response data.
                        mySalesManager.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(ThisShopee_QAS_ESTORE_Sales_MID, Now, SyncStartDate, Now, "FAILED", exRow.Message, Me.SyncTriggerMethod.ToString, Me.SyncBy, String.Empty, String.Empty, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        ' The order serial is read again from the row; the remarks leave out the
                        ' date.
                        AddToTaskLog(strLogDateStamp, intLogCount, myRow.Item("SHP_OrderSN").ToString, 1, 0, 1, $"Location:{ThisLocationID};Store:{ThisStoreID};Order ID:{myRow.Item("SHP_OrderSN").ToString};{vbNewLine}{vbNewLine}Error:{vbNewLine}{exRow.Message}", exRow.Message)
                    End Try

                Next
                ' Reached whenever the header query succeeded, whatever happened to the orders
                ' inside.
                lblProgress.Text = "Process completed."
            Else
                ' A failed header query means no orders are tried; the reason goes to
                ' SyncErrorLog.
                lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to retrieve Shopee Sales Header.")
                SyncErrorLog.AppendLine(strMsg)
                Application.DoEvents()
            End If

            Application.DoEvents()

        Catch ex As Exception
            ' Catches anything that escapes the per-order handling and notes the last location
            ' read.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine($"Location ID: {ThisLocationID}")
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Sends each Magento order that is ready for POS to the store's POS API as a create or a
    ''' cancel, then records the outcome. The header row supplies both the full order header and the
    ''' target POS endpoint. Detail tables 0 and 1 supply the order lines and the vouchers. Success
    ''' or failure is written with the sales MID as the key, through a separate push-to-POS status
    ''' save.
    ''' </summary>
    Private Sub DoPushOrdersToPOS_Magento()
        Dim MG_Operation As String
        Dim MG_Sales_MID As String
        Dim ThisAcMagentoOrderMID As String
        Dim ThisLocationID As String
        Dim ThisOrderDate As Date
        Dim ThisMG_Order_ID As String
        Dim ThisMG_Increment_ID As String
        Dim ThisReference As String

        ' One stamp for every task-log entry of this push run.
        Dim strLogDateStamp As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim intLogCount As Integer = 0

        ' Set before the outer Try so the outer catch can print the location even if no row has
        ' been read.
        MG_Operation = String.Empty
        MG_Sales_MID = String.Empty
        ThisAcMagentoOrderMID = String.Empty
        ThisLocationID = String.Empty
        ThisOrderDate = #01/01/1899#
        ThisMG_Order_ID = String.Empty
        ThisMG_Increment_ID = String.Empty
        ThisReference = String.Empty

        Try

            Dim mySalesManager As New CaringSAPManager(Me.myDBConnection.DBConnectionString)

            Dim dtMagentoSalesM As DataTable = Nothing
            Dim strMsg As String = String.Empty
            ' This header query is separate from the upload's. Its rows carry the full order
            ' record plus the POS endpoint columns.
            If mySalesManager.DoGetMagentoSalesReadyPushToPOS_Header(dtMagentoSalesM, strMsg) = True Then

                ' The name only labels the table; columns are read by name below.
                dtMagentoSalesM.TableName = "AcMagentoOrderM"

                Dim TotalSyncCount As Integer = dtMagentoSalesM.Rows.Count
                Dim CurrentCount As Integer = 0

                ' Resets the shared progress bar for this step's record count.
                pbarMaster.Properties.Maximum = TotalSyncCount
                pbarMaster.Position = 0

                ' These reads sit outside any per-row Try. An exception here, such as a DBNull
                ' OrderDate, goes to the outer catch and ends the loop for all remaining rows.
                For Each myRow As DataRow In dtMagentoSalesM.Rows
                    MG_Operation = myRow.Item("Operation").ToString
                    ' The sales MID keys the details query, the status update and the task log.
                    MG_Sales_MID = myRow.Item("AcCARMagentoSalesMID").ToString
                    ThisAcMagentoOrderMID = myRow.Item("AcMagentoOrderMID").ToString
                    ThisLocationID = myRow.Item("AcLocationID").ToString
                    ThisOrderDate = Convert.ToDateTime(myRow.Item("OrderDate"))
                    ThisMG_Order_ID = myRow.Item("MG_Order_ID").ToString
                    ' The increment ID is the order number shown to the user, in the label and the
                    ' log lines.
                    ThisMG_Increment_ID = myRow.Item("MG_Increment_ID").ToString
                    ThisReference = myRow.Item("Reference").ToString

                    intLogCount += 1
                    ' Counted before the details query, so an order whose details fail still uses
                    ' up a sequence number.
                    CurrentCount += 1

                    pbarMaster.Position += 1
                    ' The failure paths below repeat this label in SyncErrorLog to identify the
                    ' order.
                    lblProgress.Text = String.Format("Pushing to POS: [Order Number: {0}] [Order Date: {1}, Location: {2}] [{3}/{4} Records]", ThisMG_Increment_ID, ThisOrderDate.ToString("yyyy-MM-dd"), ThisLocationID, CurrentCount.ToString("n0"), TotalSyncCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    Dim dsMagentoSales As DataSet = Nothing
                    ' Details are fetched by the sales MID, the same key the status save uses.
                    If mySalesManager.DoGetMagentoSalesReadyPushToPOS_Details(MG_Sales_MID, dsMagentoSales) = True Then
                        With dsMagentoSales
                            .Tables(0).TableName = "AcMagentoOrderD"
                            .Tables(1).TableName = "AcMagentoOrderVoucher"

                            ' Copies detach the line and voucher tables from the DataSet before
                            ' they are sorted with Select.
                            Dim dtProd As DataTable = dsMagentoSales.Tables(0).Copy
                            Dim dtVoucher As DataTable = dsMagentoSales.Tables(1).Copy


                            ' The request wraps an order, and the order holds one header plus
                            ' lists of lines and vouchers. The lines and vouchers are added to the
                            ' lists below, and the header is attached after them.
                            Dim objSmartPosO2OAPI_CustomerMagentoOrder_Request As New SmartPosO2OAPI_CustomerMagentoOrder_Request
                            Dim objSmartPosO2OAPI_CustomerMagentoOrder As New SmartPosO2OAPI_CustomerMagentoOrder
                            Dim objSmartPosO2OAPI_CustomerMagentoOrder_DocumentHeader As New SmartPosO2OAPI_CustomerMagentoOrder_DocumentHeader

                            ' As in the upload methods, this Try covers the building of the
                            ' request, so a bad column fails only this order. Its catch writes
                            ' only to the error log, with no sync status and no task-log entry.
                            Try
                                With objSmartPosO2OAPI_CustomerMagentoOrder_DocumentHeader
                                    ' CStr, CDec, CLng, CInt and CDate throw InvalidCastException
                                    ' on DBNull. Any null in these columns, other than the ones
                                    ' checked explicitly further down, fails the order through the
                                    ' catch below.
                                    .AcMagentoOrderMID = CStr(myRow.Item("AcMagentoOrderMID"))
                                    .AcMagentoStoreID = CStr(myRow.Item("AcMagentoStoreID"))
                                    .AcCompanyID = CStr(myRow.Item("AcCompanyID"))
                                    .MG_Order_ID = CLng(myRow.Item("MG_Order_ID"))
                                    .MG_Applied_Rule_IDs = CStr(myRow.Item("MG_Applied_Rule_IDs"))
                                    .MG_Base_Currency_Code = CStr(myRow.Item("MG_Base_Currency_Code"))
                                    ' CDec keeps the full stored precision, and no rounding is
                                    ' applied to the header amounts.
                                    .MG_Base_Discount_Amount = CDec(myRow.Item("MG_Base_Discount_Amount"))
                                    .MG_Base_Grand_Total = CDec(myRow.Item("MG_Base_Grand_Total"))
                                    .MG_Base_Discount_Tax_Compensation_Amount = CDec(myRow.Item("MG_Base_Discount_Tax_Compensation_Amount"))
                                    .MG_Base_Shipping_Amount = CDec(myRow.Item("MG_Base_Shipping_Amount"))
                                    .MG_Base_Shipping_Discount_Amount = CDec(myRow.Item("MG_Base_Shipping_Discount_Amount"))
                                    .MG_Base_Shipping_Discount_Tax_Compensation_Amnt = CDec(myRow.Item("MG_Base_Shipping_Discount_Tax_Compensation_Amnt"))
                                    .MG_Base_Shipping_Incl_Tax = CDec(myRow.Item("MG_Base_Shipping_Incl_Tax"))
                                    .MG_Base_Shipping_Tax_Amount = CDec(myRow.Item("MG_Base_Shipping_Tax_Amount"))
                                    .MG_Base_Subtotal = CDec(myRow.Item("MG_Base_Subtotal"))
                                    .MG_Base_Subtotal_Incl_Tax = CDec(myRow.Item("MG_Base_Subtotal_Incl_Tax"))
                                    .MG_Base_Tax_Amount = CDec(myRow.Item("MG_Base_Tax_Amount"))
                                    .MG_Base_Total_Due = CDec(myRow.Item("MG_Base_Total_Due"))
                                    .MG_Base_To_Global_Rate = CDec(myRow.Item("MG_Base_To_Global_Rate"))
                                    .MG_Base_To_Order_Rate = CDec(myRow.Item("MG_Base_To_Order_Rate"))
                                    .MG_Billing_Address_ID = CLng(myRow.Item("MG_Billing_Address_ID"))
                                    .MG_Coupon_Code = CStr(myRow.Item("MG_Coupon_Code"))
                                    ' CDate takes the stored value as it is. A text value would be
                                    ' parsed with the current culture.
                                    .MG_Created_At = CDate(myRow.Item("MG_Created_At"))
                                    .MG_Customer_Email = CStr(myRow.Item("MG_Customer_Email"))
                                    .MG_Customer_Firstname = CStr(myRow.Item("MG_Customer_Firstname"))
                                    .MG_Customer_Group_ID = CStr(myRow.Item("MG_Customer_Group_ID"))
                                    .MG_Customer_ID = CStr(myRow.Item("MG_Customer_ID"))
                                    .MG_Customer_Is_Guest = CStr(myRow.Item("MG_Customer_Is_Guest"))
                                    .MG_Customer_Lastname = CStr(myRow.Item("MG_Customer_Lastname"))
                                    .MG_Customer_Note_Notify = CStr(myRow.Item("MG_Customer_Note_Notify"))
                                    .MG_Discount_Amount = CDec(myRow.Item("MG_Discount_Amount"))
                                    .MG_Discount_Description = CStr(myRow.Item("MG_Discount_Description"))
                                    .MG_Entity_ID = CLng(myRow.Item("MG_Entity_ID"))
                                    .MG_Global_Currency_Code = CStr(myRow.Item("MG_Global_Currency_Code"))
                                    .MG_Grand_Total = CDec(myRow.Item("MG_Grand_Total"))
                                    .MG_Discount_Tax_Compensation_Amount = CDec(myRow.Item("MG_Discount_Tax_Compensation_Amount"))
                                    .MG_Increment_ID = CStr(myRow.Item("MG_Increment_ID"))
                                    .MG_Is_Virtual = CStr(myRow.Item("MG_Is_Virtual"))
                                    .MG_Order_Currency_Code = CStr(myRow.Item("MG_Order_Currency_Code"))
                                    .MG_Protect_Code = CStr(myRow.Item("MG_Protect_Code"))
                                    ' CInt rounds a fractional value to the nearest integer, with
                                    ' ties going to the even one: 2.5 becomes 2 and 3.5 becomes 4.
                                    .MG_Quote_ID = CInt(myRow.Item("MG_Quote_ID"))
                                    .MG_Remote_IP = CStr(myRow.Item("MG_Remote_IP"))
                                    .MG_Shipping_Amount = CDec(myRow.Item("MG_Shipping_Amount"))
                                    .MG_Shipping_Description = CStr(myRow.Item("MG_Shipping_Description"))
                                    .MG_Shipping_Discount_Amount = CDec(myRow.Item("MG_Shipping_Discount_Amount"))
                                    .MG_Shipping_Discount_Tax_Compensation_Amount = CDec(myRow.Item("MG_Shipping_Discount_Tax_Compensation_Amount"))
                                    .MG_Shipping_Incl_Tax = CDec(myRow.Item("MG_Shipping_Incl_Tax"))
                                    .MG_Shipping_Tax_Amount = CDec(myRow.Item("MG_Shipping_Tax_Amount"))
                                    .MG_State = CStr(myRow.Item("MG_State"))
                                    .MG_Status = CStr(myRow.Item("MG_Status"))
                                    .MG_Store_Currency_Code = CStr(myRow.Item("MG_Store_Currency_Code"))
                                    .MG_Store_ID = CInt(myRow.Item("MG_Store_ID"))
                                    .MG_Store_Name = CStr(myRow.Item("MG_Store_Name"))
                                    .MG_Store_To_Base_Rate = CDec(myRow.Item("MG_Store_To_Base_Rate"))
                                    .MG_Store_To_Order_Rate = CDec(myRow.Item("MG_Store_To_Order_Rate"))
                                    .MG_Subtotal = CDec(myRow.Item("MG_Subtotal"))
                                    .MG_Subtotal_Incl_Tax = CDec(myRow.Item("MG_Subtotal_Incl_Tax"))
                                    .MG_Tax_Amount = CDec(myRow.Item("MG_Tax_Amount"))
                                    .MG_Total_Due = CDec(myRow.Item("MG_Total_Due"))
                                    .MG_Total_Item_Count = CInt(myRow.Item("MG_Total_Item_Count"))
                                    ' A fractional total quantity is rounded by CInt in the same
                                    ' way, so 2.5 is sent as 2.
                                    .MG_Total_Qty_Ordered = CInt(myRow.Item("MG_Total_Qty_Ordered"))
                                    .MG_Updated_At = CDate(myRow.Item("MG_Updated_At"))
                                    .MG_Weight = CDec(myRow.Item("MG_Weight"))
                                    .MG_Address_Type = CStr(myRow.Item("MG_Address_Type"))
                                    .MG_Address_City = CStr(myRow.Item("MG_Address_City"))
                                    .MG_Address_Country_ID = CStr(myRow.Item("MG_Address_Country_ID"))
                                    .MG_Address_Customer_Address_ID = CInt(myRow.Item("MG_Address_Customer_Address_ID"))
                                    .MG_Address_Email = CStr(myRow.Item("MG_Address_Email"))
                                    .MG_Address_Entity_ID = CLng(myRow.Item("MG_Address_Entity_ID"))
                                    .MG_Address_Firstname = CStr(myRow.Item("MG_Address_Firstname"))
                                    .MG_Address_Lastname = CStr(myRow.Item("MG_Address_Lastname"))
                                    .MG_Address_Parent_ID = CLng(myRow.Item("MG_Address_Parent_ID"))
                                    .MG_Address_Postcode = CStr(myRow.Item("MG_Address_Postcode"))
                                    .MG_Address_Region = CStr(myRow.Item("MG_Address_Region"))
                                    .MG_Address_Region_Code = CStr(myRow.Item("MG_Address_Region_Code"))
                                    .MG_Address_Street = CStr(myRow.Item("MG_Address_Street"))
                                    .MG_Address_Telephone = CStr(myRow.Item("MG_Address_Telephone"))
                                    .MG_Payment_Account_Status = CStr(myRow.Item("MG_Payment_Account_Status"))
                                    .MG_Payment_Additional_Information = CStr(myRow.Item("MG_Payment_Additional_Information"))
                                    .MG_Payment_Amount_Ordered = CDec(myRow.Item("MG_Payment_Amount_Ordered"))
                                    .MG_Payment_Base_Amount_Ordered = CDec(myRow.Item("MG_Payment_Base_Amount_Ordered"))
                                    .MG_Payment_Base_Amount_Shipping = CDec(myRow.Item("MG_Payment_Base_Amount_Shipping"))
                                    .MG_Payment_CC_Exp_Year = CInt(myRow.Item("MG_Payment_CC_Exp_Year"))
                                    ' The last four digits are stored as an integer, so leading
                                    ' zeros are lost: "0123" becomes 123.
                                    .MG_Payment_CC_Last4 = CInt(myRow.Item("MG_Payment_CC_Last4"))
                                    .MG_Payment_CC_SS_Start_Month = CInt(myRow.Item("MG_Payment_CC_SS_Start_Month"))
                                    .MG_Payment_MG_Payment_CC_SS_Start_Year = CInt(myRow.Item("MG_Payment_MG_Payment_CC_SS_Start_Year"))
                                    .MG_Payment_Entity_ID = CLng(myRow.Item("MG_Payment_Entity_ID"))
                                    .MG_Payment_Method = CStr(myRow.Item("MG_Payment_Method"))
                                    .MG_Payment_Parent_ID = CLng(myRow.Item("MG_Payment_Parent_ID"))
                                    .MG_Payment_Shipping_Amount = CDec(myRow.Item("MG_Payment_Shipping_Amount"))
                                    .OrderDate = CDate(myRow.Item("OrderDate"))
                                    .IsOrderPostedToSales = CStr(myRow.Item("IsOrderPostedToSales"))
                                    .CreateBy = CStr(myRow.Item("CreateBy"))
                                    .CreateDate = CDate(myRow.Item("CreateDate"))
                                    .EditBy = CStr(myRow.Item("EditBy"))
                                    .EditDate = CDate(myRow.Item("EditDate"))
                                    .Stamp = CInt(myRow.Item("Stamp"))
                                    .MG_Ext_Caring_Points_Applied = CInt(myRow.Item("MG_Ext_Caring_Points_Applied"))
                                    .MG_Ext_Caring_Wallets_Applied = CInt(myRow.Item("MG_Ext_Caring_Wallets_Applied"))
                                    .MG_Ext_Collection_Code = CStr(myRow.Item("MG_Ext_Collection_Code"))
                                    .MG_Ext_O2O_Type = CStr(myRow.Item("MG_Ext_O2O_Type"))
                                    .MG_Ext_Caring_Member_ID = CInt(myRow.Item("MG_Ext_Caring_Member_ID"))
                                    .MG_Ext_Pickup_Store_ID = CInt(myRow.Item("MG_Ext_Pickup_Store_ID"))
                                    ' These four text fields may be DBNull and become empty
                                    ' strings instead of failing the order.
                                    If myRow.Item("MG_Ext_Voucher_List") IsNot DBNull.Value Then
                                        .MG_Ext_Voucher_List = CStr(myRow.Item("MG_Ext_Voucher_List"))
                                    Else
                                        .MG_Ext_Voucher_List = String.Empty
                                    End If
                                    .MG_CRM_Incard_User_ID = CStr(myRow.Item("MG_CRM_Incard_User_ID"))
                                    .MG_CRM_Card_Number = CStr(myRow.Item("MG_CRM_Card_Number"))
                                    If myRow.Item("MG_CRM_X_Multiplier") IsNot DBNull.Value Then
                                        .MG_CRM_X_Multiplier = CStr(myRow.Item("MG_CRM_X_Multiplier"))
                                    Else
                                        .MG_CRM_X_Multiplier = String.Empty
                                    End If
                                    .MG_CRM_Mobile_Number = CStr(myRow.Item("MG_CRM_Mobile_Number"))
                                    .MG_CRM_Order_Date = CDate(myRow.Item("MG_CRM_Order_Date"))
                                    If myRow.Item("MG_CRM_Invoice_No") IsNot DBNull.Value Then
                                        .MG_CRM_Invoice_No = CStr(myRow.Item("MG_CRM_Invoice_No"))
                                    Else
                                        .MG_CRM_Invoice_No = String.Empty
                                    End If
                                    .MG_CRM_Amount = CDec(myRow.Item("MG_CRM_Amount"))
                                    .MG_CRM_Ppoints = CInt(myRow.Item("MG_CRM_Ppoints"))
                                    If myRow.Item("MG_CRM_Product") IsNot DBNull.Value Then
                                        .MG_CRM_Product = CStr(myRow.Item("MG_CRM_Product"))
                                    Else
                                        .MG_CRM_Product = String.Empty
                                    End If
                                End With

                                ' Lines are added in ascending ItemNo order.
                                For Each myLine As DataRow In dtProd.Select("", "ItemNo")
                                    Dim objDocumentDetails As New SmartPosO2OAPI_CustomerMagentoOrder_DocumentDetails
                                    With objDocumentDetails
                                        .AcMagentoOrderDID = CStr(myLine.Item("AcMagentoOrderDID"))
                                        .AcMagentoOrderMID = CStr(myLine.Item("AcMagentoOrderMID"))
                                        .AcMagentoStoreID = CStr(myLine.Item("AcMagentoStoreID"))
                                        .AcCompanyID = CStr(myLine.Item("AcCompanyID"))
                                        .AcStockID = CStr(myLine.Item("AcStockID"))
                                        .AcStockUOMID = CStr(myLine.Item("AcStockUOMID"))
                                        .MG_Order_ID = CLng(myLine.Item("MG_Order_ID"))
                                        .ItemNo = CInt(myLine.Item("ItemNo"))
                                        .MG_Amount_Refunded = CDec(myLine.Item("MG_Amount_Refunded"))
                                        .MG_Applied_Rule_IDs = CStr(myLine.Item("MG_Applied_Rule_IDs"))
                                        .MG_Base_Amount_Refunded = CDec(myLine.Item("MG_Base_Amount_Refunded"))
                                        .MG_Base_Discount_Amount = CDec(myLine.Item("MG_Base_Discount_Amount"))
                                        .MG_Base_Discount_Invoiced = CDec(myLine.Item("MG_Base_Discount_Invoiced"))
                                        .MG_Base_Discount_Tax_Compensation_Amount = CDec(myLine.Item("MG_Base_Discount_Tax_Compensation_Amount"))
                                        .MG_Base_Original_Price = CDec(myLine.Item("MG_Base_Original_Price"))
                                        .MG_Base_Price = CDec(myLine.Item("MG_Base_Price"))
                                        .MG_Base_Price_Incl_Tax = CDec(myLine.Item("MG_Base_Price_Incl_Tax"))
                                        .MG_Base_Row_Invoiced = CDec(myLine.Item("MG_Base_Row_Invoiced"))
                                        .MG_Base_Row_Total = CDec(myLine.Item("MG_Base_Row_Total"))
                                        .MG_Base_Row_Total_Incl_Tax = CDec(myLine.Item("MG_Base_Row_Total_Incl_Tax"))
                                        .MG_Base_Tax_Amount = CDec(myLine.Item("MG_Base_Tax_Amount"))
                                        .MG_Base_Tax_Invoiced = CDec(myLine.Item("MG_Base_Tax_Invoiced"))
                                        .MG_Created_At = CDate(myLine.Item("MG_Created_At"))
                                        .MG_Discount_Amount = CDec(myLine.Item("MG_Discount_Amount"))
                                        .MG_Discount_Invoiced = CDec(myLine.Item("MG_Discount_Invoiced"))
                                        .MG_Discount_Percent = CDec(myLine.Item("MG_Discount_Percent"))
                                        .MG_Free_Shipping = CStr(myLine.Item("MG_Free_Shipping"))
                                        .MG_Discount_Tax_Compensation_Amount = CDec(myLine.Item("MG_Discount_Tax_Compensation_Amount"))
                                        .MG_Discount_Tax_Compensation_Canceled = CStr(myLine.Item("MG_Discount_Tax_Compensation_Canceled"))
                                        .MG_Is_Qty_Decimal = CStr(myLine.Item("MG_Is_Qty_Decimal"))
                                        .MG_Is_Virtual = CStr(myLine.Item("MG_Is_Virtual"))
                                        .MG_Item_ID = CLng(myLine.Item("MG_Item_ID"))
                                        .MG_Name = CStr(myLine.Item("MG_Name"))
                                        .MG_No_Discount = CStr(myLine.Item("MG_No_Discount"))
                                        .MG_Original_Price = CDec(myLine.Item("MG_Original_Price"))
                                        .MG_Price = CDec(myLine.Item("MG_Price"))
                                        .MG_Price_Incl_Tax = CDec(myLine.Item("MG_Price_Incl_Tax"))
                                        .MG_Product_ID = CLng(myLine.Item("MG_Product_ID"))
                                        .MG_Product_Type = CStr(myLine.Item("MG_Product_Type"))
                                        ' Quantities are converted with CInt, so a fractional
                                        ' quantity is rounded to a whole number, ties to even.
                                        .MG_Qty_Canceled = CInt(myLine.Item("MG_Qty_Canceled"))
                                        .MG_Qty_Invoiced = CInt(myLine.Item("MG_Qty_Invoiced"))
                                        .MG_Qty_Ordered = CInt(myLine.Item("MG_Qty_Ordered"))
                                        .MG_Qty_Refunded = CInt(myLine.Item("MG_Qty_Refunded"))
                                        .MG_Qty_Shipped = CInt(myLine.Item("MG_Qty_Shipped"))
                                        .MG_Quote_Item_ID = CLng(myLine.Item("MG_Quote_Item_ID"))
                                        .MG_Row_Invoiced = CDec(myLine.Item("MG_Row_Invoiced"))
                                        .MG_Row_Total = CDec(myLine.Item("MG_Row_Total"))
                                        .MG_Row_Total_Incl_Tax = CDec(myLine.Item("MG_Row_Total_Incl_Tax"))
                                        .MG_Row_Weight = CDec(myLine.Item("MG_Row_Weight"))
                                        .MG_SKU = CStr(myLine.Item("MG_SKU"))
                                        .MG_Store_ID = CInt(myLine.Item("MG_Store_ID"))
                                        .MG_Tax_Amount = CDec(myLine.Item("MG_Tax_Amount"))
                                        .MG_Tax_Canceled = CStr(myLine.Item("MG_Tax_Canceled"))
                                        ' A null tax-invoiced amount becomes 0. Every other line
                                        ' amount must be present or the order fails.
                                        If IsDBNull(myLine.Item("MG_Tax_Invoiced")) = False Then
                                            .MG_Tax_Invoiced = CDec(myLine.Item("MG_Tax_Invoiced"))
                                        Else
                                            .MG_Tax_Invoiced = 0
                                        End If
                                        .MG_Tax_Percent = CDec(myLine.Item("MG_Tax_Percent"))
                                        .MG_Updated_At = CDate(myLine.Item("MG_Updated_At"))
                                        .MG_Weight = CDec(myLine.Item("MG_Weight"))
                                        .CreateBy = CStr(myLine.Item("CreateBy"))
                                        .CreateDate = CDate(myLine.Item("CreateDate"))
                                        .EditBy = CStr(myLine.Item("EditBy"))
                                        .EditDate = CDate(myLine.Item("EditDate"))
                                        .Stamp = CInt(myLine.Item("Stamp"))
                                    End With
                                    ' Each line is appended as soon as it is built.
                                    objSmartPosO2OAPI_CustomerMagentoOrder.DocumentDetails.Add(objDocumentDetails)
                                Next

                                ' Voucher rows are sorted by ItemNo and each becomes one voucher
                                ' entry of the order.
                                For Each myTender As DataRow In dtVoucher.Select("", "ItemNo")
                                    Dim objDocumentVouchers As New SmartPosO2OAPI_CustomerMagentoOrder_DocumentVouchers
                                    With objDocumentVouchers
                                        .AcMagentoOrderVoucherID = CStr(myTender.Item("AcMagentoOrderVoucherID"))
                                        .AcMagentoStoreID = CStr(myTender.Item("AcMagentoStoreID"))
                                        .AcCompanyID = CStr(myTender.Item("AcCompanyID"))
                                        .MG_Order_ID = CLng(myTender.Item("MG_Order_ID"))
                                        .ItemNo = CInt(myTender.Item("ItemNo"))
                                        .MG_Voucher_ID = CStr(myTender.Item("MG_Voucher_ID"))
                                        .MG_Voucher_Code = CStr(myTender.Item("MG_Voucher_Code"))
                                        .MG_Voucher_Amount = CDec(myTender.Item("MG_Voucher_Amount"))
                                        .MG_Voucher_ApprovalNo = CStr(myTender.Item("MG_Voucher_ApprovalNo"))
                                        .AcStockID = CStr(myTender.Item("AcStockID"))
                                        .AcStockUOMID = CStr(myTender.Item("AcStockUOMID"))
                                        .BonusBuyNumber = CStr(myTender.Item("BonusBuyNumber"))
                                        .CreateBy = CStr(myTender.Item("CreateBy"))
                                        .CreateDate = CDate(myTender.Item("CreateDate"))
                                        .EditBy = CStr(myTender.Item("EditBy"))
                                        .EditDate = CDate(myTender.Item("EditDate"))
                                        .Stamp = CInt(myTender.Item("Stamp"))
                                    End With
                                    objSmartPosO2OAPI_CustomerMagentoOrder.DocumentVouchers.Add(objDocumentVouchers)
                                Next


                                ' The header is attached after the lines and vouchers, and the
                                ' order is then placed in the request.
                                objSmartPosO2OAPI_CustomerMagentoOrder.DocumentHeader = objSmartPosO2OAPI_CustomerMagentoOrder_DocumentHeader

                                objSmartPosO2OAPI_CustomerMagentoOrder_Request.CustomerMagentoOrder = objSmartPosO2OAPI_CustomerMagentoOrder

                                ' The POS endpoint comes from the order's own header row, so
                                ' orders in one run can go to different stores' APIs.
                                Dim objStore As New SmartPosO2OAPIStoreMagento
                                objStore.AcLocationID = CStr(myRow.Item("AcLocationID"))
                                ' The store location sent to the POS is the pickup store ID,
                                ' converted to text.
                                objStore.StoreLocationID = CStr(myRow.Item("MG_Ext_Pickup_Store_ID"))
                                objStore.PosAPIUrl = CStr(myRow.Item("PosAPIUrl"))
                                objStore.PosAPIKey = CStr(myRow.Item("PosAPIKey"))

                                ' A new API manager is built for each order, bound to that order's
                                ' endpoint.
                                Dim objSmartPosMgr As SmartPosO2OAPIManager = New SmartPosO2OAPIManager(objStore)

                                Dim ThisAPIReturnStatus As String = String.Empty
                                Dim ThisAPIReturnMessage As String = String.Empty
                                ' Starts False, so an operation that matches neither branch is
                                ' recorded as a failure.
                                Dim IsAPISuccess As Boolean = False
                                Dim ThisAPIReturnTransID As String = String.Empty
                                With objSmartPosMgr
                                    ' Equals is case-sensitive and exact. Only "NEW" creates and
                                    ' only "CANCEL" cancels, so "new" or "UPDATE" calls neither
                                    ' API and is saved as FAILED with an empty return message.
                                    If MG_Operation.Equals("NEW") = True Then
                                        IsAPISuccess = .DoMagentoOrderAPI_CreateMagentoOrder(objSmartPosO2OAPI_CustomerMagentoOrder_Request, ThisAPIReturnStatus, ThisAPIReturnMessage, ThisAPIReturnTransID)
                                    ElseIf MG_Operation.Equals("CANCEL") = True Then
                                        IsAPISuccess = .DoMagentoOrderAPI_CancelMagentoOrder(objSmartPosO2OAPI_CustomerMagentoOrder_Request, ThisAPIReturnStatus, ThisAPIReturnMessage, ThisAPIReturnTransID)
                                    End If

                                End With

                                ' The same remarks string goes into the status row and the task
                                ' log on both outcomes.
                                Dim ThisRemarks As String = $"Location:{ThisLocationID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisMG_Order_ID};Order Number:{ThisMG_Increment_ID}"
                                If IsAPISuccess = True Then
                                    'Update Sync Status
                                    mySalesManager.DoSaveToDatabase_Update_Magento_Sales_Push_To_POS_Sync_Status(MG_Sales_MID,
                                                                                                         Now,
                                                                                                         SyncStartDate,
                                                                                                         Now,
                                                                                                         "SUCCESS",
                                                                                                         ThisRemarks,
                                                                                                         Me.SyncTriggerMethod.ToString,
                                                                                                         Me.SyncBy,
                                                                                                         ThisAPIReturnMessage, ThisAPIReturnTransID)

                                    ' Keyed by the sales MID, with counts 1, 1, 0 for a success.
                                    AddToTaskLog(strLogDateStamp, intLogCount, MG_Sales_MID, 1, 1, 0, ThisRemarks, ThisAPIReturnMessage)
                                    DoAddLog($"  Successfully pushed to POS: {ThisMG_Increment_ID}")
                                Else
                                    ' Saves FAILED with whatever status message and transaction ID
                                    ' the API handed back, which may be empty.
                                    mySalesManager.DoSaveToDatabase_Update_Magento_Sales_Push_To_POS_Sync_Status(MG_Sales_MID,
                                                                                                         Now,
                                                                                                         SyncStartDate,
                                                                                                         Now,
                                                                                                         "FAILED",
                                                                                                         ThisRemarks,
                                                                                                         Me.SyncTriggerMethod.ToString,
                                                                                                         Me.SyncBy,
                                                                                                         ThisAPIReturnMessage, ThisAPIReturnTransID)

                                    ' Failure counts 1, 0, 1, with the API message as the task-log
                                    ' message.
                                    AddToTaskLog(strLogDateStamp, intLogCount, MG_Sales_MID, 1, 0, 1, ThisRemarks, ThisAPIReturnMessage)
                                    DoAddLog($"  Failed pushed to POS: {ThisMG_Increment_ID}")
                                End If

                            Catch exWS As Exception
                                DoAddLog($"Error:{exWS.Message}")
                                SyncErrorLog.AppendLine(lblProgress.Text)
                                SyncErrorLog.AppendLine($"Error:{exWS.Message}")
                            End Try

                        End With
                    Else
                        ' Details that cannot be read are logged, but the push status of the order
                        ' is not updated.
                        DoAddLog($"Unable to retrieve Magento Order Details for Order Number: {ThisMG_Increment_ID}")
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine("Unable to retrieve Magento Order Details.")
                        ' The task-log entry is keyed by the sales MID and names the order by
                        ' location, date, order ID and order number.
                        AddToTaskLog(strLogDateStamp, intLogCount, MG_Sales_MID, 1, 0, 1, $"Location:{ThisLocationID};Date:{ThisOrderDate.ToString("yyyy-MM-dd")};Order ID:{ThisMG_Order_ID};Order Number:{ThisMG_Increment_ID}", "Unable to retrieve Magento Order Details.")
                    End If

                Next
                ' Reached whenever the header query succeeded, even if some pushes failed or the
                ' loop was left early by a caught error.
                lblProgress.Text = "Process completed."
            Else
                ' A failed header query skips all pushes; the manager's message goes to
                ' SyncErrorLog.
                lblProgress.Text = "Process completed with errors."
                SyncErrorLog.AppendLine("Unable to push Magento Order Header to POS.")
                SyncErrorLog.AppendLine(strMsg)
                Application.DoEvents()
            End If

            Application.DoEvents()

        Catch ex As Exception
            ' Catches errors from the unprotected row reads and anything else outside the
            ' per-order Try, noting the last location read.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            SyncErrorLog.AppendLine($"Location ID: {ThisLocationID}")
            Application.DoEvents()
        End Try

    End Sub
End Class
