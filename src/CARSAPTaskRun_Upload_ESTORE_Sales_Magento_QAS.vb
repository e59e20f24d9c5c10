' Syncs online-store orders in two passes. First, each order the database lists as ready is built
' into a typed order record and sent to the ERP web service, and every response record plus a sync
' status are saved back. Second, each order ready for the point of sale is copied field by field
' into an API request and sent to its own store's POS endpoint as a create or a cancel. Both
' passes update the same progress label, progress bar, error log and task log, and within each
' pass most per-order failures are logged before the loop moves on. A failure to read a pass's
' order list ends that pass, and its error text goes to the error log.
Imports System
Imports System.Data
Imports System.Text
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Net
Imports Newtonsoft.Json

''' <summary>
''' Every pass keeps its counters, tables and manager in locals, so each run of DoSyncData starts
''' from fresh values rather than carrying state over from an earlier run.
''' </summary>
Public Class CARSAPTaskRun_Upload_ESTORE_Sales_Magento_QAS
    Inherits CARSAPTaskBase
    Private myConnection As SqlConnection = New SqlConnection

    ''' <summary>
    ''' Passes the trigger method straight to the base run and adds no step of its own.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' The task ID is assigned after MyBase.New, so it replaces any value the base constructor may
    ''' have set.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me.AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_ESTORE_SALES_MAGENTO_QAS

    End Sub

    ''' <summary>
    ''' Runs the base sync first, then the ERP upload pass, then the POS push pass. Each pass
    ''' fetches its own list of ready orders from the database, so the second pass does not depend
    ''' on the in-memory results of the first.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' Each label update is logged and then followed by DoEvents. DoEvents lets the form
        ' process pending messages, so the new text is painted before the long pass blocks the UI
        ' thread.
        lblProgress.Text = String.Format("Processing for Magento Orders...")
        DoAddLog(lblProgress.Text)
        Application.DoEvents()
        DoUploadSales_Magento()

        lblProgress.Text = String.Format("Pushing Magento Orders to POS...")
        DoAddLog(lblProgress.Text)
        Application.DoEvents()
        DoPushOrdersToPOS_Magento()

    End Sub

    ''' <summary>
    ''' Builds a table named after T with one column per public instance property, in the order
    ''' GetProperties returns them. It then adds one row per item, with the values in that same
    ''' order, so column i always receives property i. A property of type Nullable(Of X) gets a
    ''' column of type X.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable
        Dim dataTable As New DataTable(GetType(T).Name)
        '  Get all the properties by using reflection   
        Dim Props As System.Reflection.PropertyInfo() = GetType(T).GetProperties(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance)
        For Each prop As System.Reflection.PropertyInfo In Props
            '  Setting column names as Property names  
            Dim columnType As Type = If(prop.PropertyType.IsGenericType AndAlso (prop.PropertyType.GetGenericTypeDefinition() = GetType(Nullable(Of ))), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)
            ' The name match is exact and case-sensitive. A property called Quantity always gets a
            ' Decimal column whatever its declared type, so its values must be convertible to
            ' Decimal when the row is added.
            If prop.Name = "Quantity" Then
                dataTable.Columns.Add(prop.Name, GetType(Decimal))
            Else
                dataTable.Columns.Add(prop.Name, columnType)
            End If

        Next
        ' An empty list returns a table that has all the columns and no rows.
        For Each item As T In items
            ' The array is sized from Props, so its length always equals the number of columns
            ' added above.
            Dim values As Object() = New Object(Props.Length - 1) {}
            For i As Integer = 0 To Props.Length - 1
                '  inserting property values to datatable rows  
                values(i) = Props(i).GetValue(item, Nothing)
            Next
            ' Rows.Add maps the array to the columns by position and converts each value to its
            ' column's type, throwing if a value can't be converted.
            dataTable.Rows.Add(values)
        Next
        Return dataTable
    End Function

    ''' <summary>
    ''' Sends each ready order to the ERP web service and stores every response record, the sync
    ''' status and a task-log entry per order. An error while building or sending an order only
    ''' fails that order. An error before that (reading the order's key columns) goes to the
    ''' per-row handler, which also fails only that order.
    ''' </summary>
    Private Sub DoUploadSales_Magento()
        ' Taken once, so every task-log entry written by this pass shares the same log date, while
        ' myCount numbers the entries 1, 2, 3 and so on within it.
        Dim SyncLogDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myCount As Integer = 0

        ' Declared outside both Try blocks so the handlers below can still report the key values
        ' of the order being processed; the outer handler logs myLocationCode from whichever order
        ' was read last.
        Dim myAcCARMagentoSalesMID As String = String.Empty
        Dim myLocationCode As String = String.Empty
        Dim myOrderDate As Date = New Date(1899, 1, 1)
        Dim myMagentoOrderID As String = String.Empty

        Try
            ' One manager serves the whole pass: it reads the ready list and each order's details,
            ' and it writes the response records and statuses for every order.
            Dim myCaringSAPManager As New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim myDT As DataTable = Nothing
            Dim myErr As String = String.Empty

            ' On False nothing is sent, and myErr is added to the error log in the Else branch
            ' below.
            If myCaringSAPManager.DoGetMagentoSalesReadyUploadHeader(myDT, myErr) = True Then
                With myDT
                    .TableName = "AcCARMagentoSalesM"
                End With

                Dim myTotalCount As Integer = myDT.Rows.Count
                Dim myRecCount As Integer = 0

                ' The bar's maximum is the number of ready orders, and it advances by one per
                ' order whether that order succeeds or fails.
                pbarMaster.Properties.Maximum = myTotalCount
                pbarMaster.Position = 0

                For Each myDR As DataRow In myDT.Rows
                    Try
                    ' These key values feed the progress text, the task log and every status write
                    ' for this order.
                    myAcCARMagentoSalesMID = myDR("AcCARMagentoSalesMID").ToString
                    myLocationCode = myDR("AcLocationID").ToString

                    ' Convert.ToDateTime throws on DBNull. A null OrderDate goes to the per-row
                    ' Catch, which marks this order FAILED and moves to the next.
                    myOrderDate = Convert.ToDateTime(myDR("OrderDate"))
                    ' Read with ToString, so a DBNull store order ID becomes an empty string
                    ' instead of throwing.
                    myMagentoOrderID = myDR("MG_Order_ID").ToString

                    ' Counted before the details check, so an order whose details can't be read
                    ' still has its own sequence number in the task log.
                    myCount += 1
                    myRecCount += 1

                    With pbarMaster
                        .Position += 1
                    End With

                    ' The failure handlers copy this text into SyncErrorLog, so each error in that
                    ' log follows the line that names its order. For example, the 3rd of 120
                    ' orders shows [3/120 Records].
                    lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}] [{3}/{4} Records]", myAcCARMagentoSalesMID, myOrderDate.ToString("yyyy-MM-dd"), myLocationCode, myRecCount.ToString("n0"), myTotalCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    ' Repaints the label before the detail query and the web service call, both of
                    ' which block.
                    Application.DoEvents()

                    Dim myDS As DataSet = Nothing
                    ' If the details can't be read, the order is skipped with no status update; the
                    ' failure is logged. The DataSet is expected to hold the item lines first and
                    ' the tender lines second.
                    If myCaringSAPManager.DoGetMagentoSalesReadyUploadDetails(myAcCARMagentoSalesMID, myDS) = True Then
                        With myDS
                            .Tables(0).TableName = "AcCARMagentoSalesD"
                            .Tables(1).TableName = "AcCARMagentoSalesMTender"
                        End With

                        ' The loops read from copies, which are new tables outside the DataSet
                        ' returned by the manager.
                        Dim myDTItem As DataTable = myDS.Tables(0).Copy()
                        Dim myDTTender As DataTable = myDS.Tables(1).Copy()
                        Dim myJSonString As String = String.Empty
                        ' Created before the inner Try, so the catch handler below can read its
                        ' msgTy even when no response arrived; the For Each loop over the results
                        ' later reuses this same variable.
                        Dim myWSResult As CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord = New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord
                        ' Holds the readable response text that is saved with the status and the
                        ' task log; it stays empty if the failure came before the call.
                        Dim myWSResponse As StringBuilder = New StringBuilder

                        ' The per-order Try covers building the order as well as sending it.
                        Try

                        ' Item lines are collected in a list and turned into an array only when at
                        ' least one exists.
                        Dim myListItem As List(Of CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem) = New List(Of CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem)
                        ' Select with an empty filter returns every row, sorted ascending by
                        ' ItemNo, so item lines are sent in ItemNo order. The sort follows the
                        ' column's data type.
                        For Each myDRItem As DataRow In myDTItem.Select("", "ItemNo")
                            Dim myDataObjectItem As CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem = New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDItem

                            ' Every field is sent as text. A DBNull column read with ToString
                            ' becomes an empty string, while the Convert.ToDecimal reads below
                            ' throw on DBNull and fail the whole order.
                            myDataObjectItem.ItemNo = myDRItem("ItemNo").ToString
                            myDataObjectItem.ArticleCode = myDRItem("AcStockID").ToString
                            myDataObjectItem.UOM = myDRItem("AcStockUOMID").ToString
                            ' ToString keeps the decimal's stored scale, unlike the F2 amounts
                            ' below: a quantity read as 2.500 is sent as "2.500".
                            myDataObjectItem.Quantity = Convert.ToDecimal(myDRItem("Quantity")).ToString(CultureInfo.InvariantCulture)
                            ' Every line takes the header's location, not a column of the item
                            ' row.
                            myDataObjectItem.Site = myLocationCode

                            ' F2 rounds to two decimals, e.g. 12.345 becomes "12.35" and 8 becomes
                            ' "8.00". The decimal separator is always a point (invariant culture).
                            myDataObjectItem.TotalBeforeDiscount = Convert.ToDecimal(myDRItem("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            myDataObjectItem.TotalAfterDiscount = Convert.ToDecimal(myDRItem("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            myDataObjectItem.TaxAmount = Convert.ToDecimal(myDRItem("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            ' Tax code and cancel reason are plain text, so DBNull in either
                            ' becomes an empty string.
                            myDataObjectItem.TaxCode = myDRItem("AcTaxID").ToString

                            myDataObjectItem.CancelReason = myDRItem("CancelReason").ToString
                            ' Unlike the other amounts, this value is not parsed as a Decimal. It
                            ' is sent in whatever form Convert.ToString gives the stored value
                            ' under the invariant culture, and DBNull becomes an empty string.
                            myDataObjectItem.VoucherAmount = Convert.ToString(myDRItem("VoucherAmount"), CultureInfo.InvariantCulture)

                            myListItem.Add(myDataObjectItem)
                        Next

                        Dim myListTenderLine As List(Of CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderConditionLine) = New List(Of CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderConditionLine)
                        ' Tender rows are sorted the same way and become the header's
                        ' price-condition lines, one per row.
                        For Each myDRHeaderTenderLine As DataRow In myDTTender.Select("", "ItemNo")
                            Dim myDataObjectTenderLine As CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderConditionLine = New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderConditionLine

                            ' The payment type is the stored tender type ID, passed through as
                            ' text.
                            myDataObjectTenderLine.PaymentType = myDRHeaderTenderLine("AcCARSAPSalesTenderTypeID").ToString
                            ' ToString keeps the stored scale, e.g. 50.00 stays "50.00".
                            myDataObjectTenderLine.Amount = Convert.ToDecimal(myDRHeaderTenderLine("Amount")).ToString(CultureInfo.InvariantCulture)

                            myListTenderLine.Add(myDataObjectTenderLine)
                        Next


                        '#Everything prepared, ready to push to SAP
                        Dim myJSonData As CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER = New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER
                        ' The request nests as order, record, header and items, with the loyalty
                        ' and tender lines attached to the header.
                        Dim myJSonDataRecord As CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORD = New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORD

                        ' The loyalty list always holds exactly one entry, built from columns of
                        ' the order's header row.
                        Dim myJSonDataRecordHeaderLoyalty As List(Of CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderLoyalty) = New List(Of CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderLoyalty)
                        Dim myJSonDataRecordHeaderLoyaltyItem As CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderLoyalty = New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeaderLoyalty
                        With myJSonDataRecordHeaderLoyaltyItem
                            ' Optional text fields are set only when the column is not DBNull, so
                            ' a null column leaves the property at its initial value instead of
                            ' turning it into an empty string.
                            If IsDBNull(myDR("LoyNumber")) = False Then
                                .LoyNumber = myDR("LoyNumber").ToString
                            End If
                            If IsDBNull(myDR("CustCardNumber")) = False Then
                                .CustCardNumber = myDR("CustCardNumber").ToString
                            End If
                            If IsDBNull(myDR("LoyProgramID")) = False Then
                                .LoyProgramID = myDR("LoyProgramID").ToString
                            End If

                            ' Point values use F0, which rounds to a whole number, so 12.6 becomes
                            ' "13". Unlike the optional fields above, a DBNull here throws and
                            ' fails the order.
                            .LoyPntsAwarded = Convert.ToDecimal(myDR("LoyPntsAwarded")).ToString("F0", CultureInfo.InvariantCulture)
                            .EligibleAmount = Convert.ToDecimal(myDR("EligibleAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            .EligibleQuantity = Convert.ToDecimal(myDR("EligibleQuantity")).ToString("F2", CultureInfo.InvariantCulture)


                            ' The eligible-quantity unit is optional, like the card fields that
                            ' follow.
                            If IsDBNull(myDR("EligibleQuanUOM")) = False Then
                                .EligibleQuanUOM = myDR("EligibleQuanUOM").ToString
                            End If

                            .LoyPntsRedeemed = Convert.ToDecimal(myDR("LoyPntsRedeemed")).ToString("F0", CultureInfo.InvariantCulture)
                            .LoyPntsTotal = Convert.ToDecimal(myDR("LoyPntsTotal")).ToString("F0", CultureInfo.InvariantCulture)
                            If IsDBNull(myDR("CustCardHoldName")) = False Then
                                .CustCardHoldName = myDR("CustCardHoldName").ToString
                            End If
                            If IsDBNull(myDR("CustCardType")) = False Then
                                .CustCardType = myDR("CustCardType").ToString
                            End If
                            If IsDBNull(myDR("CustCardValidFr")) = False Then
                                ' Card validity dates are sent as yyyy-MM-dd text, so any time
                                ' part is dropped.
                                .CustCardValidFr = Convert.ToDateTime(myDR("CustCardValidFr")).ToString("yyyy-MM-dd")
                            End If
                            If IsDBNull(myDR("CustCardValidTo")) = False Then
                                .CustCardValidTo = Convert.ToDateTime(myDR("CustCardValidTo")).ToString("yyyy-MM-dd")
                            End If

                            If IsDBNull(myDR("RebateMethod")) = False Then
                                .RebateMethod = myDR("RebateMethod").ToString
                            End If
                            If IsDBNull(myDR("ExternalPromoID")) = False Then
                                .ExternalPromoID = myDR("ExternalPromoID").ToString
                            End If
                            If IsDBNull(myDR("InternalPromoID")) = False Then
                                .InternalPromoID = myDR("InternalPromoID").ToString
                            End If
                        End With
                        ' Because the list always holds this one entry, the Count check below
                        ' always sets Loyalty.
                        myJSonDataRecordHeaderLoyalty.Add(myJSonDataRecordHeaderLoyaltyItem)


                        Dim myJSonDataRecordHeader As CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeader = New CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDERRECORDHeader
                        With myJSonDataRecordHeader
                            ' Header values come from the order's header row, and the Operation
                            ' text is passed to the service unchanged.
                            .Operation = myDR("Operation").ToString
                            .Customer = myDR("AcCustomerID").ToString
                            .Reference = myDR("Reference").ToString
                            ' Only the calendar day is sent, as eight digits with no separators,
                            ' so any time of day in OrderDateTime is lost.
                            .OrderDateTime = Convert.ToDateTime(myDR("OrderDateTime")).ToString("yyyyMMdd")

                            ' Header amounts use the same F2 rounding as the item amounts, and
                            ' DBNull in any of them throws.
                            .HeaderDiscount = Convert.ToDecimal(myDR("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            .ShippingFee = Convert.ToDecimal(myDR("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                            .CommissionAmount = Convert.ToDecimal(myDR("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)

                            ' Courier fields use ToString, so DBNull becomes an empty string,
                            ' unlike W2SLocation below, which is left unset.
                            .Courier = myDR("Courier").ToString
                            .CourierTracking = myDR("CourierTracking").ToString

                            If IsDBNull(myDR("AcLocationIDW2S")) = False Then
                                .W2SLocation = myDR("AcLocationIDW2S").ToString
                            End If
                            If myJSonDataRecordHeaderLoyalty.Count > 0 Then
                                .Loyalty = myJSonDataRecordHeaderLoyalty.ToArray
                            End If

                            ' PriceCondition and Item are set only when lines exist, so an order
                            ' with none leaves them at their initial values.
                            If myListTenderLine.Count > 0 Then
                                .PriceCondition = myListTenderLine.ToArray
                            End If
                        End With
                        With myJSonDataRecord
                            .Header = myJSonDataRecordHeader
                            If myListItem.Count > 0 Then
                                .Item = myListItem.ToArray
                            End If

                        End With
                        ' The finished record is attached last, after the header and items are
                        ' complete.
                        myJSonData.RECORD = myJSonDataRecord

                        ' These settings shape only myJSonString, which is stored with the sync
                        ' status; the service call below is given myJSonData itself. Null
                        ' properties are left out of the text and the output is indented.
                        Dim mySerializeOptions As JsonSerializerSettings = New JsonSerializerSettings With {
                            .NullValueHandling = NullValueHandling.Ignore,
                            .MissingMemberHandling = MissingMemberHandling.Ignore,
                            .StringEscapeHandling = StringEscapeHandling.Default,
                            .Formatting = Formatting.Indented
                        }
                        myJSonString = Newtonsoft.Json.JsonConvert.SerializeObject(myJSonData, mySerializeOptions)


                        ' A new proxy is created for each order.
                        Dim myWebService As CaringSAP_QAS_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService = New CaringSAP_QAS_ESTORE_Sales_Upload.SI_ECOMM_ORDER_SYNC_OUTService
                        Dim myWSResults As CaringSAP_QAS_ESTORE_Sales_Upload.DT_ECOMM_ORDER_RESPONSERecord() = Nothing

                            ' Credentials are rebuilt for each order from ServiceUsername and
                            ' ServicePassword_Decrypted and registered for ServiceUrl under Basic
                            ' authentication. The cache supplies them only to requests whose
                            ' address matches that URI prefix and scheme.
                            Dim myCredentialCache As New CredentialCache
                            Dim myNetworkCredential As NetworkCredential = New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)
                            Dim myURL As String = ServiceUrl
                            myCredentialCache.Add(New System.Uri(myURL), "Basic", myNetworkCredential)

                            myWebService.Credentials = myCredentialCache
                            ' The proxy is set to SOAP 1.1 before the call.
                            myWebService.SoapVersion = System.Web.Services.Protocols.SoapProtocolVersion.Soap11
                            ' The call is synchronous: it blocks the UI thread until the service
                            ' answers or the proxy throws, and any exception goes to the per-order
                            ' catch below.
                            myWSResults = myWebService.SI_ECOMM_ORDER_SYNC_OUT(myJSonData)

                            ' Rebuilt here so the text holds only this call's response records.
                            myWSResponse = New StringBuilder

                            ' Each returned record is appended to the text and saved under this
                            ' order's ID with a 1-based sequence number, so three records are
                            ' saved as 1, 2 and 3.
                            If myWSResults.Length > 0 Then
                                Dim myCount2 As Integer = 0
                                For Each myWSResult In myWSResults
                                    myWSResponse.AppendLine(String.Format("msgTy: {0}", myWSResult.msgTy))
                                    myWSResponse.AppendLine(String.Format("msgNo: {0}", myWSResult.msgNo))
                                    myWSResponse.AppendLine(String.Format("msgId: {0}", myWSResult.msgId))
                                    myWSResponse.AppendLine(String.Format("message: {0}", myWSResult.message))
                                    myWSResponse.AppendLine(String.Format("messageV1: {0}", myWSResult.messageV1))
                                    myWSResponse.AppendLine(String.Format("messageV2: {0}", myWSResult.messageV2))
                                    myWSResponse.AppendLine(String.Format("messageV3: {0}", myWSResult.messageV3))
                                    myWSResponse.AppendLine(String.Format("messageV4: {0}", myWSResult.messageV4))
                                    ' The format writes two line breaks and AppendLine adds a
                                    ' third, leaving two blank lines between records.
                                    myWSResponse.AppendLine(String.Format("{0}{0}", vbCrLf))

                                    myCount2 += 1

                                    ' Each record is saved as soon as it is read, so records saved
                                    ' before a later failure stay in the database.
                                    myCaringSAPManager.DoSaveToDatabase_Add_Magento_Sales_WebService_Response(myAcCARMagentoSalesMID, myCount2, myWSResult.msgTy, myWSResult.msgNo, myWSResult.msgId, myWSResult.message, myWSResult.messageV1, myWSResult.messageV2, myWSResult.messageV3, myWSResult.messageV4)
                                Next
                            Else
                                ' With no records, the text holds only this notice, and myWSResult
                                ' is still the record created before the Try.
                                myWSResponse.AppendLine("No response message was returned.")
                            End If

                            ' The outcome is decided by myWSResult, which after the loop holds the
                            ' last record returned. For example, records of type W then S count as
                            ' SUCCESS, while S then E count as FAILED.
                            If myWSResult.msgTy = "S" Then
                                ' The status write receives the response count, the deciding
                                ' record's fields, the full response text and the JSON; on SUCCESS
                                ' the error message is empty.
                                myCaringSAPManager.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(myAcCARMagentoSalesMID, Now, SyncStartDate, Now, "SUCCESS", String.Empty, SyncTriggerMethod.ToString(), SyncBy, myWSResult.msgTy, myWSResponse.ToString, myWSResults.Count, myWSResult.msgTy, myWSResult.msgNo, myWSResult.msgId, myWSResult.message, myWSResult.messageV1, myWSResult.messageV2, myWSResult.messageV3, myWSResult.messageV4, myJSonString)

                                ' On success the task-log call passes 1, 1, 0, where the failure
                                ' paths pass 1, 0, 1. The description names the location, the
                                ' order day and the store order ID.
                                AddToTaskLog(SyncLogDate, myCount, myAcCARMagentoSalesMID, 1, 1, 0, String.Format("Location:{0};Date:{1};Order ID:{2}", myLocationCode, myOrderDate.ToString("yyyy-MM-dd"), myMagentoOrderID), myWSResponse.ToString)
                            Else
                                ' Any type other than S, including an empty one, is recorded as
                                ' FAILED with the fixed message Web Service error.
                                myCaringSAPManager.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(myAcCARMagentoSalesMID, Now, SyncStartDate, Now, "FAILED", "Web Service error", SyncTriggerMethod.ToString(), SyncBy, myWSResult.msgTy, myWSResponse.ToString, myWSResults.Count, myWSResult.msgTy, myWSResult.msgNo, myWSResult.msgId, myWSResult.message, myWSResult.messageV1, myWSResult.messageV2, myWSResult.messageV3, myWSResult.messageV4, myJSonString)

                                AddToTaskLog(SyncLogDate, myCount, myAcCARMagentoSalesMID, 1, 0, 1, String.Format("Location:{0};Date:{1};Order ID:{2}", myLocationCode, myOrderDate.ToString("yyyy-MM-dd"), myMagentoOrderID), myWSResponse.ToString)
                            End If

                        Catch ex As Exception
                            ' Any exception from building the order, the call or saving its results
                            ' fails only this order, and the loop continues with the next one.
                            DoAddLog(String.Format("Error:{0}", ex.Message))
                            ' The progress text goes into the error log first, naming the order
                            ' that failed.
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))

                            ' The status records the exception message with a response count of 0
                            ' and empty message fields. The response text and JSON keep whatever
                            ' was built before the exception, so a failure while building the
                            ' order leaves the stored JSON empty.
                            myCaringSAPManager.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(myAcCARMagentoSalesMID, Now, SyncStartDate, Now, "FAILED", ex.Message, SyncTriggerMethod.ToString(), SyncBy, myWSResult.msgTy, myWSResponse.ToString, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, myJSonString)

                            ' Also saves one response record at sequence 1 with type E. It carries
                            ' the exception message and, in the message-variable fields, the sales
                            ' ID, the store order ID and the location.
                            myCaringSAPManager.DoSaveToDatabase_Add_Magento_Sales_WebService_Response(myAcCARMagentoSalesMID, 1, "E", String.Empty, String.Empty, ex.Message, myAcCARMagentoSalesMID, myMagentoOrderID, myLocationCode, String.Empty)

                            ' Here the task-log description embeds the error after two line
                            ' breaks, while the detail argument holds only the message.
                            AddToTaskLog(SyncLogDate, myCount, myAcCARMagentoSalesMID, 1, 0, 1, String.Format("Location:{0};Date:{1};Order ID:{2};{3}{3}Error:{3}{4}", myLocationCode, myOrderDate.ToString("yyyy-MM-dd"), myMagentoOrderID, vbCrLf, ex.Message), ex.Message)

                        End Try

                    Else
                        ' The log names the store order ID, which comes from the header row and so
                        ' is known even though the details are not.
                        DoAddLog(String.Format("Unable to retrieve Magento Sales Details for Order ID: {0}", myMagentoOrderID))
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine("Unable to retrieve Magento Sales Details.")
                        ' The task log gets the fixed failure text as its detail, so this order
                        ' still has an entry under its sequence number.
                        AddToTaskLog(SyncLogDate, myCount, myAcCARMagentoSalesMID, 1, 0, 1, String.Format("Location:{0};Date:{1};Order ID:{2}", myLocationCode, myOrderDate.ToString("yyyy-MM-dd"), myMagentoOrderID), "Unable to retrieve Magento Sales Details.")
                    End If
                    Catch exRow As Exception
                        ' Reached when reading the header row's key columns, the detail fetch or
                        ' one of the handlers above throws. The status is recorded as FAILED with
                        ' empty response fields and no JSON.
                        DoAddLog(String.Format("Error:{0}", exRow.Message))
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine(String.Format("Error:{0}", exRow.Message))
                        myCaringSAPManager.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(myAcCARMagentoSalesMID, Now, SyncStartDate, Now, "FAILED", exRow.Message, SyncTriggerMethod.ToString(), SyncBy, String.Empty, String.Empty, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        ' The description leaves out the date because myOrderDate still holds the
                        ' previous order's value when the OrderDate conversion is what failed. The
                        ' order ID is read again directly from the row.
                        AddToTaskLog(SyncLogDate, myCount, myAcCARMagentoSalesMID, 1, 0, 1, String.Format("Location:{0};Order ID:{1};{2}{2}Error:{2}{3}", myLocationCode, myDR("MG_Order_ID").ToString, vbCrLf, exRow.Message), exRow.Message)
                    End Try
                Next
                ' Set after the loop even when some orders failed; per-order failures show in the
                ' error log and the task log instead.
                lblProgress.Text = "Process completed."
            Else
                '#Get Header Error
                lblProgress.Text = "Process completed with errors."
                ' The header query's own error text follows this fixed message.
                SyncErrorLog.AppendLine("Unable to retrieve Magento Sales Header.")
                SyncErrorLog.AppendLine(myErr)
                Application.DoEvents()
            End If

            Application.DoEvents()
        Catch ex As Exception
            ' An exception outside the per-row handlers ends the pass, and the orders after it in
            ' the list are not processed in this run of the pass.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            ' myLocationCode is the location of the last order read, or empty if the failure came
            ' before the first order.
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", myLocationCode))
            Application.DoEvents()
        End Try
    End Sub

    ''' <summary>
    ''' For each order ready for the POS, copies the header row, item rows and voucher rows into a
    ''' request and calls that order's store endpoint to create or cancel the order, then saves the
    ''' outcome against the sales ID. The key-column reads at the top of the loop sit outside any
    ''' per-order handler.
    ''' </summary>
    Private Sub DoPushOrdersToPOS_Magento()
        ' As in the upload pass, a single log date per pass and a counter starting at 1 number
        ' this pass's task-log entries.
        Dim SyncLogDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim myCount As Integer = 0

        Dim myOperation As String = String.Empty
        Dim myAcCARMagentoSalesMID As String = String.Empty
        Dim myAcMagentoOrderMID As String = String.Empty
        Dim myLocationCode As String = String.Empty
        Dim myOrderDate As Date = New Date(1899, 1, 1)
        Dim myMagentoOrderID As String = String.Empty
        Dim myMagentoIncrementID As String = String.Empty
        Dim myReference As String = String.Empty

        Try
            Dim myCaringSAPManager As New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim myDT As DataTable = Nothing
            Dim myErr As String = String.Empty

            ' On False nothing is pushed, and myErr goes to the error log in the Else branch.
            If myCaringSAPManager.DoGetMagentoSalesReadyPushToPOS_Header(myDT, myErr) = True Then
                With myDT
                    .TableName = "AcMagentoOrderM"
                End With

                Dim myTotalCount As Integer = myDT.Rows.Count
                Dim myRecCount As Integer = 0

                ' The bar restarts for this pass, with its maximum set to the number of orders
                ' ready to push.
                pbarMaster.Properties.Maximum = myTotalCount
                pbarMaster.Position = 0

                For Each myDR As DataRow In myDT.Rows
                    ' These reads are outside the inner Try, so a DBNull OrderDate or a missing
                    ' column throws to the outer handler and ends the pass for every remaining
                    ' order.
                    myOperation = myDR("Operation").ToString
                    myAcCARMagentoSalesMID = myDR("AcCARMagentoSalesMID").ToString
                    myAcMagentoOrderMID = myDR("AcMagentoOrderMID").ToString
                    ' The location is used only in the progress text and the logs; the POS
                    ' endpoint comes from the store columns read further down.
                    myLocationCode = myDR("AcLocationID").ToString

                    myOrderDate = Convert.ToDateTime(myDR("OrderDate"))
                    myMagentoOrderID = myDR("MG_Order_ID").ToString
                    ' The increment ID serves as the order number in the progress text and in
                    ' every log line of this pass.
                    myMagentoIncrementID = myDR("MG_Increment_ID").ToString
                    myReference = myDR("Reference").ToString

                    myCount += 1
                    myRecCount += 1

                    With pbarMaster
                        .Position += 1
                    End With

                    ' Progress here shows the increment ID as the order number, where the upload
                    ' pass shows the sales ID.
                    lblProgress.Text = String.Format("Pushing to POS: [Order Number: {0}] [Order Date: {1}, Location: {2}] [{3}/{4} Records]", myMagentoIncrementID, myOrderDate.ToString("yyyy-MM-dd"), myLocationCode, myRecCount.ToString("n0"), myTotalCount.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    Dim myDS As DataSet = Nothing
                    ' Details are fetched by the sales ID, not the store-order ID. If they can't
                    ' be read, the order is skipped without status; the failure is logged.
                    If myCaringSAPManager.DoGetMagentoSalesReadyPushToPOS_Details(myAcCARMagentoSalesMID, myDS) = True Then
                        With myDS
                            .Tables(0).TableName = "AcMagentoOrderD"
                            .Tables(1).TableName = "AcMagentoOrderVoucher"
                        End With

                        ' Both lists are read from copies of the returned tables: item rows first,
                        ' voucher rows second.
                        Dim myDTItem As DataTable = myDS.Tables(0).Copy()
                        Dim myDTTender As DataTable = myDS.Tables(1).Copy()

                        '#Push To POS now
                        Dim poAPIMagentoOrderRequest As SmartPosO2OAPI_CustomerMagentoOrder_Request = New SmartPosO2OAPI_CustomerMagentoOrder_Request
                        Dim poAPIMagentoOrder As SmartPosO2OAPI_CustomerMagentoOrder = New SmartPosO2OAPI_CustomerMagentoOrder
                        Dim poAPIMagentoOrderDocHeader As SmartPosO2OAPI_CustomerMagentoOrder_DocumentHeader = New SmartPosO2OAPI_CustomerMagentoOrder_DocumentHeader

                        ' Covers building the request, the POS call and the status writes that
                        ' follow it.
                        Try
                            With poAPIMagentoOrderDocHeader
                                ' Columns are assigned as the raw objects from the row, so each
                                ' value must convert to its property's type; a value that does not
                                ' convert, such as DBNull for a typed property, throws and sends
                                ' the order to the catch below.
                                .AcMagentoOrderMID = myDR("AcMagentoOrderMID")
                                .AcMagentoStoreID = myDR("AcMagentoStoreID")
                                .AcCompanyID = myDR("AcCompanyID")
                                .MG_Order_ID = myDR("MG_Order_ID")
                                .MG_Applied_Rule_IDs = myDR("MG_Applied_Rule_IDs")
                                .MG_Base_Currency_Code = myDR("MG_Base_Currency_Code")
                                .MG_Base_Discount_Amount = myDR("MG_Base_Discount_Amount")
                                .MG_Base_Grand_Total = myDR("MG_Base_Grand_Total")
                                .MG_Base_Discount_Tax_Compensation_Amount = myDR("MG_Base_Discount_Tax_Compensation_Amount")
                                .MG_Base_Shipping_Amount = myDR("MG_Base_Shipping_Amount")
                                .MG_Base_Shipping_Discount_Amount = myDR("MG_Base_Shipping_Discount_Amount")
                                .MG_Base_Shipping_Discount_Tax_Compensation_Amnt = myDR("MG_Base_Shipping_Discount_Tax_Compensation_Amnt")
                                .MG_Base_Shipping_Incl_Tax = myDR("MG_Base_Shipping_Incl_Tax")
                                .MG_Base_Shipping_Tax_Amount = myDR("MG_Base_Shipping_Tax_Amount")
                                .MG_Base_Subtotal = myDR("MG_Base_Subtotal")
                                .MG_Base_Subtotal_Incl_Tax = myDR("MG_Base_Subtotal_Incl_Tax")
                                .MG_Base_Tax_Amount = myDR("MG_Base_Tax_Amount")
                                .MG_Base_Total_Due = myDR("MG_Base_Total_Due")
                                .MG_Base_To_Global_Rate = myDR("MG_Base_To_Global_Rate")
                                .MG_Base_To_Order_Rate = myDR("MG_Base_To_Order_Rate")
                                .MG_Billing_Address_ID = myDR("MG_Billing_Address_ID")
                                .MG_Coupon_Code = myDR("MG_Coupon_Code")
                                .MG_Created_At = myDR("MG_Created_At")
                                .MG_Customer_Email = myDR("MG_Customer_Email")
                                .MG_Customer_Firstname = myDR("MG_Customer_Firstname")
                                .MG_Customer_Group_ID = myDR("MG_Customer_Group_ID")
                                .MG_Customer_ID = myDR("MG_Customer_ID")
                                .MG_Customer_Is_Guest = myDR("MG_Customer_Is_Guest")
                                .MG_Customer_Lastname = myDR("MG_Customer_Lastname")
                                .MG_Customer_Note_Notify = myDR("MG_Customer_Note_Notify")
                                .MG_Discount_Amount = myDR("MG_Discount_Amount")
                                .MG_Discount_Description = myDR("MG_Discount_Description")
                                .MG_Entity_ID = myDR("MG_Entity_ID")
                                .MG_Global_Currency_Code = myDR("MG_Global_Currency_Code")
                                .MG_Grand_Total = myDR("MG_Grand_Total")
                                .MG_Discount_Tax_Compensation_Amount = myDR("MG_Discount_Tax_Compensation_Amount")
                                .MG_Increment_ID = myDR("MG_Increment_ID")
                                .MG_Is_Virtual = myDR("MG_Is_Virtual")
                                .MG_Order_Currency_Code = myDR("MG_Order_Currency_Code")
                                .MG_Protect_Code = myDR("MG_Protect_Code")
                                .MG_Quote_ID = myDR("MG_Quote_ID")
                                .MG_Remote_IP = myDR("MG_Remote_IP")
                                .MG_Shipping_Amount = myDR("MG_Shipping_Amount")
                                .MG_Shipping_Description = myDR("MG_Shipping_Description")
                                .MG_Shipping_Discount_Amount = myDR("MG_Shipping_Discount_Amount")
                                .MG_Shipping_Discount_Tax_Compensation_Amount = myDR("MG_Shipping_Discount_Tax_Compensation_Amount")
                                .MG_Shipping_Incl_Tax = myDR("MG_Shipping_Incl_Tax")
                                .MG_Shipping_Tax_Amount = myDR("MG_Shipping_Tax_Amount")
                                .MG_State = myDR("MG_State")
                                .MG_Status = myDR("MG_Status")
                                .MG_Store_Currency_Code = myDR("MG_Store_Currency_Code")
                                .MG_Store_ID = myDR("MG_Store_ID")
                                .MG_Store_Name = myDR("MG_Store_Name")
                                .MG_Store_To_Base_Rate = myDR("MG_Store_To_Base_Rate")
                                .MG_Store_To_Order_Rate = myDR("MG_Store_To_Order_Rate")
                                .MG_Subtotal = myDR("MG_Subtotal")
                                .MG_Subtotal_Incl_Tax = myDR("MG_Subtotal_Incl_Tax")
                                .MG_Tax_Amount = myDR("MG_Tax_Amount")
                                .MG_Total_Due = myDR("MG_Total_Due")
                                .MG_Total_Item_Count = myDR("MG_Total_Item_Count")
                                .MG_Total_Qty_Ordered = myDR("MG_Total_Qty_Ordered")
                                .MG_Updated_At = myDR("MG_Updated_At")
                                .MG_Weight = myDR("MG_Weight")
                                .MG_Address_Type = myDR("MG_Address_Type")
                                .MG_Address_City = myDR("MG_Address_City")
                                .MG_Address_Country_ID = myDR("MG_Address_Country_ID")
                                .MG_Address_Customer_Address_ID = myDR("MG_Address_Customer_Address_ID")
                                .MG_Address_Email = myDR("MG_Address_Email")
                                .MG_Address_Entity_ID = myDR("MG_Address_Entity_ID")
                                .MG_Address_Firstname = myDR("MG_Address_Firstname")
                                .MG_Address_Lastname = myDR("MG_Address_Lastname")
                                .MG_Address_Parent_ID = myDR("MG_Address_Parent_ID")
                                .MG_Address_Postcode = myDR("MG_Address_Postcode")
                                .MG_Address_Region = myDR("MG_Address_Region")
                                .MG_Address_Region_Code = myDR("MG_Address_Region_Code")
                                .MG_Address_Street = myDR("MG_Address_Street")
                                .MG_Address_Telephone = myDR("MG_Address_Telephone")
                                .MG_Payment_Account_Status = myDR("MG_Payment_Account_Status")
                                .MG_Payment_Additional_Information = myDR("MG_Payment_Additional_Information")
                                .MG_Payment_Amount_Ordered = myDR("MG_Payment_Amount_Ordered")
                                .MG_Payment_Base_Amount_Ordered = myDR("MG_Payment_Base_Amount_Ordered")
                                .MG_Payment_Base_Amount_Shipping = myDR("MG_Payment_Base_Amount_Shipping")
                                .MG_Payment_CC_Exp_Year = myDR("MG_Payment_CC_Exp_Year")
                                .MG_Payment_CC_Last4 = myDR("MG_Payment_CC_Last4")
                                .MG_Payment_CC_SS_Start_Month = myDR("MG_Payment_CC_SS_Start_Month")
                                .MG_Payment_MG_Payment_CC_SS_Start_Year = myDR("MG_Payment_MG_Payment_CC_SS_Start_Year")
                                .MG_Payment_Entity_ID = myDR("MG_Payment_Entity_ID")
                                .MG_Payment_Method = myDR("MG_Payment_Method")
                                .MG_Payment_Parent_ID = myDR("MG_Payment_Parent_ID")
                                .MG_Payment_Shipping_Amount = myDR("MG_Payment_Shipping_Amount")
                                .OrderDate = myDR("OrderDate")
                                .IsOrderPostedToSales = myDR("IsOrderPostedToSales")
                                .CreateBy = myDR("CreateBy")
                                .CreateDate = myDR("CreateDate")
                                .EditBy = myDR("EditBy")
                                .EditDate = myDR("EditDate")
                                .Stamp = myDR("Stamp")
                                .MG_Ext_Caring_Points_Applied = myDR("MG_Ext_Caring_Points_Applied")
                                .MG_Ext_Caring_Wallets_Applied = myDR("MG_Ext_Caring_Wallets_Applied")
                                .MG_Ext_Collection_Code = myDR("MG_Ext_Collection_Code")
                                .MG_Ext_O2O_Type = myDR("MG_Ext_O2O_Type")
                                .MG_Ext_Caring_Member_ID = myDR("MG_Ext_Caring_Member_ID")

                                .MG_Ext_Pickup_Store_ID = myDR("MG_Ext_Pickup_Store_ID")

                                ' These four columns get an empty string when null instead of the
                                ' raw DBNull value.
                                If myDR("MG_Ext_Voucher_List") IsNot DBNull.Value Then
                                    .MG_Ext_Voucher_List = myDR("MG_Ext_Voucher_List")
                                Else
                                    .MG_Ext_Voucher_List = String.Empty
                                End If

                                .MG_CRM_Incard_User_ID = myDR("MG_CRM_Incard_User_ID")

                                .MG_CRM_Card_Number = myDR("MG_CRM_Card_Number")

                                If myDR("MG_CRM_X_Multiplier") IsNot DBNull.Value Then
                                    .MG_CRM_X_Multiplier = myDR("MG_CRM_X_Multiplier")
                                Else
                                    .MG_CRM_X_Multiplier = String.Empty
                                End If

                                .MG_CRM_Mobile_Number = myDR("MG_CRM_Mobile_Number")
                                .MG_CRM_Order_Date = myDR("MG_CRM_Order_Date")

                                If myDR("MG_CRM_Invoice_No") IsNot DBNull.Value Then
                                    .MG_CRM_Invoice_No = myDR("MG_CRM_Invoice_No")
                                Else
                                    .MG_CRM_Invoice_No = String.Empty
                                End If

                                .MG_CRM_Amount = myDR("MG_CRM_Amount")
                                .MG_CRM_Ppoints = myDR("MG_CRM_Ppoints")

                                If myDR("MG_CRM_Product") IsNot DBNull.Value Then
                                    .MG_CRM_Product = myDR("MG_CRM_Product")
                                Else
                                    .MG_CRM_Product = String.Empty
                                End If

                            End With

                            ' Item rows are added in ItemNo order, one details object per row.
                            For Each myDRItem As DataRow In myDTItem.Select("", "ItemNo")
                                Dim poAPIMagentoOrderDocD As SmartPosO2OAPI_CustomerMagentoOrder_DocumentDetails = New SmartPosO2OAPI_CustomerMagentoOrder_DocumentDetails

                                With poAPIMagentoOrderDocD
                                    .AcMagentoOrderDID = myDRItem("AcMagentoOrderDID")
                                    .AcMagentoOrderMID = myDRItem("AcMagentoOrderMID")
                                    .AcMagentoStoreID = myDRItem("AcMagentoStoreID")
                                    .AcCompanyID = myDRItem("AcCompanyID")

                                    .AcStockID = myDRItem("AcStockID")
                                    .AcStockUOMID = myDRItem("AcStockUOMID")

                                    .MG_Order_ID = myDRItem("MG_Order_ID")
                                    .ItemNo = myDRItem("ItemNo")
                                    .MG_Amount_Refunded = myDRItem("MG_Amount_Refunded")
                                    .MG_Applied_Rule_IDs = myDRItem("MG_Applied_Rule_IDs")
                                    .MG_Base_Amount_Refunded = myDRItem("MG_Base_Amount_Refunded")
                                    .MG_Base_Discount_Amount = myDRItem("MG_Base_Discount_Amount")
                                    .MG_Base_Discount_Invoiced = myDRItem("MG_Base_Discount_Invoiced")
                                    .MG_Base_Discount_Tax_Compensation_Amount = myDRItem("MG_Base_Discount_Tax_Compensation_Amount")
                                    .MG_Base_Original_Price = myDRItem("MG_Base_Original_Price")
                                    .MG_Base_Price = myDRItem("MG_Base_Price")
                                    .MG_Base_Price_Incl_Tax = myDRItem("MG_Base_Price_Incl_Tax")
                                    .MG_Base_Row_Invoiced = myDRItem("MG_Base_Row_Invoiced")
                                    .MG_Base_Row_Total = myDRItem("MG_Base_Row_Total")
                                    .MG_Base_Row_Total_Incl_Tax = myDRItem("MG_Base_Row_Total_Incl_Tax")
                                    .MG_Base_Tax_Amount = myDRItem("MG_Base_Tax_Amount")
                                    .MG_Base_Tax_Invoiced = myDRItem("MG_Base_Tax_Invoiced")
                                    .MG_Created_At = myDRItem("MG_Created_At")
                                    .MG_Discount_Amount = myDRItem("MG_Discount_Amount")
                                    .MG_Discount_Invoiced = myDRItem("MG_Discount_Invoiced")
                                    .MG_Discount_Percent = myDRItem("MG_Discount_Percent")
                                    .MG_Free_Shipping = myDRItem("MG_Free_Shipping")
                                    .MG_Discount_Tax_Compensation_Amount = myDRItem("MG_Discount_Tax_Compensation_Amount")
                                    .MG_Discount_Tax_Compensation_Canceled = myDRItem("MG_Discount_Tax_Compensation_Canceled")
                                    .MG_Is_Qty_Decimal = myDRItem("MG_Is_Qty_Decimal")
                                    .MG_Is_Virtual = myDRItem("MG_Is_Virtual")
                                    .MG_Item_ID = myDRItem("MG_Item_ID")
                                    .MG_Name = myDRItem("MG_Name")
                                    .MG_No_Discount = myDRItem("MG_No_Discount")
                                    .MG_Original_Price = myDRItem("MG_Original_Price")

                                    .MG_Price = myDRItem("MG_Price")
                                    .MG_Price_Incl_Tax = myDRItem("MG_Price_Incl_Tax")
                                    .MG_Product_ID = myDRItem("MG_Product_ID")
                                    .MG_Product_Type = myDRItem("MG_Product_Type")
                                    .MG_Qty_Canceled = myDRItem("MG_Qty_Canceled")
                                    .MG_Qty_Invoiced = myDRItem("MG_Qty_Invoiced")
                                    .MG_Qty_Ordered = myDRItem("MG_Qty_Ordered")
                                    .MG_Qty_Refunded = myDRItem("MG_Qty_Refunded")
                                    .MG_Qty_Shipped = myDRItem("MG_Qty_Shipped")
                                    .MG_Quote_Item_ID = myDRItem("MG_Quote_Item_ID")
                                    .MG_Row_Invoiced = myDRItem("MG_Row_Invoiced")
                                    .MG_Row_Total = myDRItem("MG_Row_Total")
                                    .MG_Row_Total_Incl_Tax = myDRItem("MG_Row_Total_Incl_Tax")
                                    .MG_Row_Weight = myDRItem("MG_Row_Weight")
                                    .MG_SKU = myDRItem("MG_SKU")
                                    .MG_Store_ID = myDRItem("MG_Store_ID")
                                    .MG_Tax_Amount = myDRItem("MG_Tax_Amount")
                                    .MG_Tax_Canceled = myDRItem("MG_Tax_Canceled")

                                    ' A null tax-invoiced amount is sent as zero.
                                    If IsDBNull(myDRItem("MG_Tax_Invoiced")) = False Then
                                        .MG_Tax_Invoiced = myDRItem("MG_Tax_Invoiced")
                                    Else
                                        .MG_Tax_Invoiced = 0D
                                    End If

                                    .MG_Tax_Percent = myDRItem("MG_Tax_Percent")
                                    .MG_Updated_At = myDRItem("MG_Updated_At")
                                    .MG_Weight = myDRItem("MG_Weight")
                                    .CreateBy = myDRItem("CreateBy")
                                    .CreateDate = myDRItem("CreateDate")
                                    .EditBy = myDRItem("EditBy")
                                    .EditDate = myDRItem("EditDate")
                                    .Stamp = myDRItem("Stamp")
                                End With

                                ' Each details object is appended as soon as it is filled, so the
                                ' list order follows the sorted rows.
                                poAPIMagentoOrder.DocumentDetails.Add(poAPIMagentoOrderDocD)
                            Next

                            '#Tender
                            For Each myDRTender As DataRow In myDTTender.Select("", "ItemNo")
                                ' One voucher object is built per voucher row, in ItemNo order.
                                Dim poAPIMagentoOrderDocT As SmartPosO2OAPI_CustomerMagentoOrder_DocumentVouchers = New SmartPosO2OAPI_CustomerMagentoOrder_DocumentVouchers

                                With poAPIMagentoOrderDocT
                                    .AcMagentoOrderVoucherID = myDRTender("AcMagentoOrderVoucherID")
                                    .AcMagentoStoreID = myDRTender("AcMagentoStoreID")
                                    .AcCompanyID = myDRTender("AcCompanyID")
                                    .MG_Order_ID = myDRTender("MG_Order_ID")
                                    .ItemNo = myDRTender("ItemNo")
                                    .MG_Voucher_ID = myDRTender("MG_Voucher_ID")
                                    .MG_Voucher_Code = myDRTender("MG_Voucher_Code")
                                    .MG_Voucher_Amount = myDRTender("MG_Voucher_Amount")
                                    .MG_Voucher_ApprovalNo = myDRTender("MG_Voucher_ApprovalNo")
                                    .AcStockID = myDRTender("AcStockID")
                                    .AcStockUOMID = myDRTender("AcStockUOMID")
                                    .BonusBuyNumber = myDRTender("BonusBuyNumber")
                                    .CreateBy = myDRTender("CreateBy")
                                    .CreateDate = myDRTender("CreateDate")
                                    .EditBy = myDRTender("EditBy")
                                    .EditDate = myDRTender("EditDate")
                                    .Stamp = myDRTender("Stamp")
                                End With

                                poAPIMagentoOrder.DocumentVouchers.Add(poAPIMagentoOrderDocT)
                            Next

                            ' The header is attached after both lists are filled, so the request
                            ' then carries the whole order.
                            poAPIMagentoOrder.DocumentHeader = poAPIMagentoOrderDocHeader
                            poAPIMagentoOrderRequest.CustomerMagentoOrder = poAPIMagentoOrder
                            '#/* End of API Documents
                            '#*********************************   

                            '#*******************************
                            '#* Retrieving Store information
                            '#*
                            Dim poAPIStore As SmartPosO2OAPIStoreMagento = New SmartPosO2OAPIStoreMagento

                            ' Connection details come from the same header row, so each order is
                            ' sent to the URL and key of its own store. StoreLocationID takes the
                            ' pickup-store column, not AcLocationID.
                            With poAPIStore
                                .AcLocationID = myDR("AcLocationID")
                                .StoreLocationID = myDR("MG_Ext_Pickup_Store_ID")
                                .PosAPIUrl = myDR("PosAPIUrl")
                                .PosAPIKey = myDR("PosAPIKey")
                            End With
                            '#* End Store Information
                            '#***********************

                            Dim poAPIManager As SmartPosO2OAPIManager = New SmartPosO2OAPIManager(poAPIStore)
                            ' These start empty for every order, so when no call is made the
                            ' response and code saved below stay empty.
                            Dim myJSonString As String = String.Empty
                            Dim myResponseString As String = String.Empty
                            Dim myPOSResult As Boolean = False
                            Dim myResponseCode As String = String.Empty

                            With poAPIManager
                                ' Operation must be exactly NEW or CANCEL, compared
                                ' case-sensitively. Any other value makes no call and leaves
                                ' myPOSResult False, so the order is recorded as FAILED with empty
                                ' response text.
                                If myOperation.Equals("NEW") = True Then
                                    myPOSResult = .DoMagentoOrderAPI_CreateMagentoOrder(poAPIMagentoOrderRequest, myJSonString, myResponseString, myResponseCode)

                                ElseIf myOperation.Equals("CANCEL") = True Then
                                    myPOSResult = .DoMagentoOrderAPI_CancelMagentoOrder(poAPIMagentoOrderRequest, myJSonString, myResponseString, myResponseCode)

                                End If
                            End With

                            ' Used as the status message for both outcomes and as the task-log
                            ' description, listing the location, day, store order ID and order
                            ' number.
                            Dim myErrorMsgLog As String = String.Format("Location:{0};Date:{1};Order ID:{2};Order Number:{3}", myLocationCode, myOrderDate.ToString("yyyy-MM-dd"), myMagentoOrderID, myMagentoIncrementID)

                            ' The status is keyed by the sales ID, the same ID the details were
                            ' fetched by.
                            If myPOSResult = True Then
                                '#Update web service call
                                myCaringSAPManager.DoSaveToDatabase_Update_Magento_Sales_Push_To_POS_Sync_Status(myAcCARMagentoSalesMID, Now, SyncStartDate, Now, "SUCCESS", myErrorMsgLog, SyncTriggerMethod.ToString(), SyncBy, myResponseString, myResponseCode)

                                ' myResponseString and myResponseCode, as they stand after the
                                ' call, go into the status, and the response text also goes into
                                ' the task log.
                                AddToTaskLog(SyncLogDate, myCount, myAcCARMagentoSalesMID, 1, 1, 0, myErrorMsgLog, myResponseString)

                                DoAddLog(String.Format("  Successfully pushed to POS: {0}", myMagentoIncrementID))
                            Else
                                '#Update web service call
                                myCaringSAPManager.DoSaveToDatabase_Update_Magento_Sales_Push_To_POS_Sync_Status(myAcCARMagentoSalesMID, Now, SyncStartDate, Now, "FAILED", myErrorMsgLog, SyncTriggerMethod.ToString(), SyncBy, myResponseString, myResponseCode)

                                AddToTaskLog(SyncLogDate, myCount, myAcCARMagentoSalesMID, 1, 0, 1, myErrorMsgLog, myResponseString)

                                DoAddLog(String.Format("  Failed pushed to POS: {0}", myMagentoIncrementID))
                            End If

                        Catch ex As Exception
                            ' No status or task-log entry is written here, so an order that throws
                            ' keeps its database status; only the error log and the on-screen log
                            ' record the failure.
                            DoAddLog(String.Format("Error:{0}", ex.Message))
                            SyncErrorLog.AppendLine(lblProgress.Text)
                            SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))

                        End Try

                    Else
                        DoAddLog(String.Format("Unable to retrieve Magento Order Details for Order Number: {0}", myMagentoIncrementID))
                        SyncErrorLog.AppendLine(lblProgress.Text)
                        SyncErrorLog.AppendLine("Unable to retrieve Magento Order Details.")
                        ' The description adds the order number to the fields the upload pass logs
                        ' for the same failure.
                        AddToTaskLog(SyncLogDate, myCount, myAcCARMagentoSalesMID, 1, 0, 1, String.Format("Location:{0};Date:{1};Order ID:{2};Order Number:{3}", myLocationCode, myOrderDate.ToString("yyyy-MM-dd"), myMagentoOrderID, myMagentoIncrementID), "Unable to retrieve Magento Order Details.")
                    End If
                Next
                ' Set after the loop even when some pushes failed.
                lblProgress.Text = "Process completed."
            Else
                '#Get Header Error
                lblProgress.Text = "Process completed with errors."
                ' The header query's error text follows this fixed message.
                SyncErrorLog.AppendLine("Unable to push Magento Order Header to POS.")
                SyncErrorLog.AppendLine(myErr)
                Application.DoEvents()
            End If

            Application.DoEvents()
        Catch ex As Exception
            ' An exception that escapes the loop, such as a key-column read above, ends the pass,
            ' and the remaining orders are not pushed in this run of the pass.
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            ' Logs the location of the last order read, or an empty value if none was read.
            SyncErrorLog.AppendLine(String.Format("Location ID: {0}", myLocationCode))
            Application.DoEvents()
        End Try
    End Sub


End Class
