' Runs a sync task that sends online orders from three sales channels to a SOAP ordering service,
' and pushes web-shop orders to the POS of each order's pickup store. DoSyncData calls the four
' steps in a fixed order. Each step loads the rows ready for it through CaringSAPManager and
' handles them one order at a time. For each order it finishes, it records the result in the
' database and the task log. Every step catches its own errors, so a failed step does not stop the
' steps after it. The steps share the form's progress label and bar, the SyncErrorLog builder, and
' the base task's service URL, credentials, SyncStartDate and SyncBy. ToDataTable is a separate
' reflection helper that turns a list of objects into a DataTable.
Imports System.Data.SqlClient
Imports System.Net
Imports System.Text
Imports System.Globalization
Imports ValbeRo.WelviDex_PROD_ESTORE_Sales_Upload

Public Class CARSAPTaskRun_Upload_ESTORE_Sales_PROD
    Inherits CARSAPTaskBase

    Private myConnection As New SqlConnection

    ''' <summary>
    ''' Adds nothing to the base run. The trigger method passed here is later written into every
    ''' status save, as SyncTriggerMethod.ToString.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    ''' <summary>
    ''' Tags the instance with its task identifier so the base class can tell which task it is
    ''' running.
    ''' </summary>
    Public Sub New()
        AcCARSAPTaskMID = CARSAPTaskEnum.CARING_UPLOAD_ESTORE_SALES_PROD
    End Sub

    ''' <summary>
    ''' Called by the base run. It runs the base work first and then the four channel steps in
    ''' sequence. None of the steps returns a result, so each one starts whatever happened in the
    ''' one before.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()


        ' String.Format with no arguments returns the text unchanged. The same text goes to both
        ' the label and the run log.
        lblProgress.Text = String.Format("Processing for Magento Orders...")
        DoAddLog(lblProgress.Text)

        ' The steps below run on the UI thread. DoEvents lets the form repaint the label and
        ' progress bar before a long step blocks it.
        Application.DoEvents()

        'Process Sales Upload
        Me.DoUploadSales_Magento()

        ' The POS push starts only after the upload step returns. It reads its own ready list, so
        ' it does not depend on any value the upload step keeps in memory.
        lblProgress.Text = String.Format("Pushing Magento Orders to POS...")
        DoAddLog(lblProgress.Text)

        Application.DoEvents()

        'Push Orders to POS
        Me.DoPushOrdersToPOS_Magento()

        ' This step and the next build the same order structure as the web-shop step. They send no
        ' loyalty block, payment conditions or voucher amounts.
        lblProgress.Text = String.Format("Processing for Lazada Orders...")
        DoAddLog(lblProgress.Text)

        Application.DoEvents()

        'Process Sales Upload
        Me.DoUploadSales_Lazada()

        ' This is the last step. After it returns, the label holds the last message written by
        ' this step, such as "Process completed." or "Process completed with errors."
        lblProgress.Text = String.Format("Processing for Shopee Orders...")
        DoAddLog(lblProgress.Text)

        Application.DoEvents()

        'Process Sales Upload
        Me.DoUploadSales_Shopee()

    End Sub

    ''' <summary>
    ''' Builds a DataTable with one column per public instance property of T and one row per item.
    ''' An empty list gives a table that has columns but no rows.
    ''' </summary>
    Public Shared Function ToDataTable(Of T)(items As List(Of T)) As DataTable

        ' The table takes its name from the element type, for example a list of a class named
        ' OrderLine gives a table named "OrderLine".
        Dim tb As DataTable = New DataTable(GetType(T).Name)

        ' The same props array supplies both the column order and the value order below, so each
        ' value lands in its own property's column. GetProperties does not guarantee a declaration
        ' order.
        Dim props As System.Reflection.PropertyInfo() = GetType(T).GetProperties(System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.Instance)

        For Each prop As System.Reflection.PropertyInfo In props

            ' DataColumn does not accept Nullable(Of T) as a column type, so a property of type
            ' Integer? gets an Integer column. A Nothing value is then stored in the row as
            ' DBNull.
            Dim t1 As Type = If(prop.PropertyType.IsGenericType AndAlso prop.PropertyType.GetGenericTypeDefinition() Is GetType(Nullable(Of )), Nullable.GetUnderlyingType(prop.PropertyType), prop.PropertyType)

            ' A property named Quantity always gets a Decimal column, whatever its declared type.
            ' Its values must therefore be something Rows.Add can convert to Decimal, or the add
            ' throws.
            If prop.Name = "Quantity" Then
                tb.Columns.Add(prop.Name, GetType(Decimal))
            Else
                tb.Columns.Add(prop.Name, t1)
            End If

        Next

        ' Each item becomes one row, added in list order.
        For Each item As T In items
            ' The array holds one slot per property, in the props order used for the columns.
            Dim values As Object() = New Object(props.Length - 1) {}

            For i As Integer = 0 To props.Length - 1
                ' GetValue is called with no index arguments. A public indexer property on T would
                ' therefore throw here.
                values(i) = props(i).GetValue(item, Nothing)
            Next
            ' Rows.Add converts each value to its column's type. A value that cannot be converted
            ' throws an ArgumentException, and the row is not added.
            tb.Rows.Add(values)
        Next
        Return tb

    End Function

    ''' <summary>
    ''' Sends each web-shop order that is ready for upload to the ERP ordering service and saves
    ''' every reply record. It then marks the order SUCCESS or FAILED. Orders whose details call
    ''' returns False are skipped with no status written; the failure is logged.
    ''' </summary>
    Private Sub DoUploadSales_Magento()

        ' Taken once per step. Every task-log entry from this run carries the same start stamp,
        ' precise to the millisecond.
        Dim strTrxStartDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        ' The record number passed to AddToTaskLog. It goes up as each row is read, so it numbers
        ' orders in the order the header query returned them.
        Dim intRecordCount As Integer = 0
        ' These variables live outside the loop and the Try so the Catch blocks can still read the
        ' values of the order being handled. If the row is the first one, they hold their initial
        ' values.
        Dim strSalesMID As String = String.Empty
        Dim strLocationID As String = String.Empty
        Dim dteOrderDate As DateTime = New DateTime(1899, 1, 1)
        Dim strMGOrderID As String = String.Empty

        Try

            Dim rowValue As DataRow

            ' One manager serves the whole step. It runs the header and details queries and every
            ' database save for these orders.
            Dim myProcess As New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim dsSalesUploadH As DataTable = Nothing
            Dim strSalesUploadHError As String = String.Empty

            ' On False no order is touched. The header error text goes to SyncErrorLog and the
            ' label reports errors. On True with zero rows, the loop does nothing and the label
            ' reads "Process completed.".
            If myProcess.DoGetMagentoSalesReadyUploadHeader(dsSalesUploadH, strSalesUploadHError) = True Then

                dsSalesUploadH.TableName = "AcCARMagentoSalesM"

                ' intTotalRecord is the denominator of the "n/m Records" progress text.
                ' intTotalRecordCtr is the numerator.
                Dim intTotalRecord As Integer = dsSalesUploadH.Rows.Count
                Dim intTotalRecordCtr As Integer = 0

                ' The bar's maximum is the row count, and the position goes up by one per row.
                ' With 4 orders it shows 1/4 through 4/4 and is full after the last order.
                pbarMaster.Properties.Maximum = intTotalRecord
                pbarMaster.Position = 0

                For Each rowValue In dsSalesUploadH.Rows
                    ' The per-row Try keeps one bad order from stopping the loop. It catches
                    ' errors from reading the header row, from the details call and from naming
                    ' tables. It also catches errors thrown by the inner Catch's own saves.
                    Try

                    ' The four values are assigned in this order. If the OrderDate conversion
                    ' below throws, strSalesMID and strLocationID already hold this row's values
                    ' for the per-row Catch.
                    strSalesMID = rowValue("AcCARMagentoSalesMID").ToString
                    strLocationID = rowValue("AcLocationID").ToString
                    ' Convert.ToDateTime throws on a NULL OrderDate, and the per-row Catch then
                    ' marks this order FAILED and moves to the next.
                    dteOrderDate = Convert.ToDateTime(rowValue("OrderDate"))
                    strMGOrderID = rowValue("MG_Order_ID").ToString

                    ' Both counters go up before the details are fetched. A row that fails later
                    ' is still counted and numbered. A row that throws at OrderDate is logged with
                    ' the previous row's number.
                    intRecordCount += 1
                    intTotalRecordCtr += 1

                    pbarMaster.Position += 1
                    ' "n0" formats counts with the current culture's group separator and no
                    ' decimals. For example, 1234 shows as "1,234" under an English culture.
                    lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}] [{3}/{4} Records]", strSalesMID, dteOrderDate.ToString("yyyy-MM-dd"), strLocationID, intTotalRecordCtr.ToString("n0"), intTotalRecord.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    Dim dsSalesH_D As DataSet = Nothing

                    ' On True the call has filled dsSalesH_D with this order's detail tables,
                    ' looked up by strSalesMID.
                    If myProcess.DoGetMagentoSalesReadyUploadDetails(strSalesMID, dsSalesH_D) = True Then

                        ' The details call must return at least two tables, items first and
                        ' tenders second. With fewer tables, Tables(1) throws before the inner
                        ' Try, and the per-row Catch marks this order FAILED.
                        With dsSalesH_D
                            .Tables(0).TableName = "AcCARMagentoSalesD"
                            .Tables(1).TableName = "AcCARMagentoSalesMTender"
                        End With

                        ' Copy gives separate tables. The building loops below read only these
                        ' copies.
                        Dim dtSalesUpload_1 As DataTable = dsSalesH_D.Tables(0).Copy
                        Dim dtSalesUpload_T1 As DataTable = dsSalesH_D.Tables(1).Copy
                        Dim jsonData As String = String.Empty
                        ' Declared outside the inner Try so its Catch can pass msgTy. It starts as
                        ' a new empty record and holds the last reply record after the reply loop.
                        Dim dataResponseItem As New DT_ECOMM_ORDER_RESPONSERecord
                        ' Collects the text of every reply field for this order. It is replaced by
                        ' a new builder right after the service call, so it holds only that call's
                        ' replies.
                        Dim SyncErrorLogHolder As New StringBuilder

                        Try

                        ' The list becomes the Item array only if it has at least one entry. With
                        ' no detail rows, the record carries no items, and the stored JSON leaves
                        ' Item out.
                        Dim xmlDetails As New List(Of DT_ECOMM_ORDERRECORDItem)
                        ' Rows are ordered by ItemNo according to the column's data type. If
                        ' ItemNo is text, "10" sorts before "2". The numeric columns below are
                        ' converted with no DBNull check, so a NULL there throws into the
                        ' per-order Catch and fails only this order.
                        For Each childRow As DataRow In dtSalesUpload_1.Select("", "ItemNo")
                            Dim itemDetails As New DT_ECOMM_ORDERRECORDItem
                            itemDetails.ItemNo = childRow("ItemNo").ToString
                            itemDetails.ArticleCode = childRow("AcStockID").ToString
                            itemDetails.UOM = childRow("AcStockUOMID").ToString
                            ' ToString on a Decimal keeps the scale read from the database. A
                            ' column with three decimal places therefore sends 2 as "2.000",
                            ' while the money fields below are fixed at two places with F2.
                            ' Both forms use the invariant culture, so the decimal separator
                            ' is always a point whatever the machine's regional setting.
                            itemDetails.Quantity = Convert.ToDecimal(childRow("Quantity")).ToString(CultureInfo.InvariantCulture)
                            ' For this channel, every item's Site is the order's header location,
                            ' not a value from the detail row.
                            itemDetails.Site = strLocationID
                            itemDetails.TotalBeforeDiscount = Convert.ToDecimal(childRow("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            itemDetails.TotalAfterDiscount = Convert.ToDecimal(childRow("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            itemDetails.TaxAmount = Convert.ToDecimal(childRow("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            itemDetails.TaxCode = childRow("AcTaxID").ToString
                            itemDetails.CancelReason = childRow("CancelReason").ToString
                            ' Convert.ToString turns a DBNull into an empty string instead of
                            ' throwing, so VoucherAmount is the only item amount that tolerates
                            ' NULL. A value that is present keeps its stored scale, with the
                            ' invariant decimal point.
                            itemDetails.VoucherAmount = Convert.ToString(childRow("VoucherAmount"), CultureInfo.InvariantCulture)

                            xmlDetails.Add(itemDetails)

                        Next

                        ' Only this channel sends payment conditions. Each line has just a tender
                        ' type and an amount.
                        Dim xmlPriceCondition As New List(Of DT_ECOMM_ORDERRECORDHeaderConditionLine)
                        ' Each tender row becomes one payment condition, taken in ItemNo
                        ' order. Amount keeps its stored scale rather than two fixed places.
                        For Each childRow As DataRow In dtSalesUpload_T1.Select("", "ItemNo")
                            Dim itemPaymentCondition As New DT_ECOMM_ORDERRECORDHeaderConditionLine
                            itemPaymentCondition.PaymentType = childRow("AcCARSAPSalesTenderTypeID").ToString
                            itemPaymentCondition.Amount = Convert.ToDecimal(childRow("Amount")).ToString(CultureInfo.InvariantCulture)

                            xmlPriceCondition.Add(itemPaymentCondition)

                        Next

                        ' The order object is what the service call sends. The JSON built from it
                        ' further down is only a stored copy.
                        Dim xmlData As New DT_ECOMM_ORDER
                        Dim xmlRecord As New DT_ECOMM_ORDERRECORD

                        ' The loyalty list always gets exactly one entry, added after the With
                        ' block. The Count test on the header therefore always passes, and every
                        ' order from this channel carries a Loyalty block.
                        Dim xmlLoyaltyList As New List(Of DT_ECOMM_ORDERRECORDHeaderLoyalty)
                        Dim xmlLoyaltyDetails As New DT_ECOMM_ORDERRECORDHeaderLoyalty
                        With xmlLoyaltyDetails
                            ' Optional loyalty fields are left unset when the column is NULL. The
                            ' JSON serializer settings below then leave them out of the stored
                            ' copy.
                            If IsDBNull(rowValue("LoyNumber")) = False Then
                                .LoyNumber = rowValue("LoyNumber").ToString
                            End If

                            If IsDBNull(rowValue("CustCardNumber")) = False Then
                                .CustCardNumber = rowValue("CustCardNumber").ToString
                            End If

                            If IsDBNull(rowValue("LoyProgramID")) = False Then
                                .LoyProgramID = rowValue("LoyProgramID").ToString
                            End If

                            ' LoyPntsAwarded, EligibleAmount, EligibleQuantity,
                            ' LoyPntsRedeemed and LoyPntsTotal are converted with no DBNull
                            ' check, so these columns must hold a value. Convert.ToDecimal
                            ' throws on DBNull into the per-order Catch, which fails only
                            ' this order. Points are rounded to whole numbers with F0, so
                            ' 150.6 becomes "151".
                            ' Amounts keep two places with F2, so 12.5 becomes "12.50".
                            .LoyPntsAwarded = Convert.ToDecimal(rowValue("LoyPntsAwarded")).ToString("F0", CultureInfo.InvariantCulture)
                            .EligibleAmount = Convert.ToDecimal(rowValue("EligibleAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            .EligibleQuantity = Convert.ToDecimal(rowValue("EligibleQuantity")).ToString("F2", CultureInfo.InvariantCulture)

                            If IsDBNull(rowValue("EligibleQuanUOM")) = False Then
                                .EligibleQuanUOM = rowValue("EligibleQuanUOM").ToString
                            End If

                            .LoyPntsRedeemed = Convert.ToDecimal(rowValue("LoyPntsRedeemed")).ToString("F0", CultureInfo.InvariantCulture)
                            .LoyPntsTotal = Convert.ToDecimal(rowValue("LoyPntsTotal")).ToString("F0", CultureInfo.InvariantCulture)

                            If IsDBNull(rowValue("CustCardHoldName")) = False Then
                                .CustCardHoldName = rowValue("CustCardHoldName").ToString
                            End If

                            If IsDBNull(rowValue("CustCardType")) = False Then
                                .CustCardType = rowValue("CustCardType").ToString
                            End If

                            If IsDBNull(rowValue("CustCardValidFr")) = False Then
                                ' Card validity dates go out as "yyyy-MM-dd" text, and the time of
                                ' day is dropped. A NULL date is simply not set.
                                .CustCardValidFr = Convert.ToDateTime(rowValue("CustCardValidFr")).ToString("yyyy-MM-dd")
                            End If

                            If IsDBNull(rowValue("CustCardValidTo")) = False Then
                                .CustCardValidTo = Convert.ToDateTime(rowValue("CustCardValidTo")).ToString("yyyy-MM-dd")
                            End If

                            If IsDBNull(rowValue("RebateMethod")) = False Then
                                .RebateMethod = rowValue("RebateMethod").ToString
                            End If

                            If IsDBNull(rowValue("ExternalPromoID")) = False Then
                                .ExternalPromoID = rowValue("ExternalPromoID").ToString
                            End If

                            If IsDBNull(rowValue("InternalPromoID")) = False Then
                                .InternalPromoID = rowValue("InternalPromoID").ToString
                            End If
                        End With
                        ' Added after all fields are filled, so the single entry is complete
                        ' before the header copies the list into an array.
                        xmlLoyaltyList.Add(xmlLoyaltyDetails)

                        Dim xmlHeader As New DT_ECOMM_ORDERRECORDHeader
                        With xmlHeader
                            ' ToString turns a NULL text column into an empty string, so
                            ' Operation, Customer, Reference, Courier and CourierTracking never
                            ' throw on NULL.
                            .Operation = rowValue("Operation").ToString
                            .Customer = rowValue("AcCustomerID").ToString
                            .Reference = rowValue("Reference").ToString
                            ' Only the date part is sent, as eight digits with no separators and
                            ' no time. A NULL OrderDateTime throws into the per-order Catch.
                            .OrderDateTime = Convert.ToDateTime(rowValue("OrderDateTime")).ToString("yyyyMMdd")
                            ' The header amounts use the same rule as the item money fields: two
                            ' fixed places, an invariant decimal point, and an exception on NULL.
                            .HeaderDiscount = Convert.ToDecimal(rowValue("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            .ShippingFee = Convert.ToDecimal(rowValue("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                            .CommissionAmount = Convert.ToDecimal(rowValue("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            .Courier = rowValue("Courier").ToString
                            .CourierTracking = rowValue("CourierTracking").ToString
                            ' W2SLocation is set only when the header has a value. Only this
                            ' channel sends it.
                            If IsDBNull(rowValue("AcLocationIDW2S")) = False Then
                                .W2SLocation = rowValue("AcLocationIDW2S").ToString
                            End If
                            ' ToArray copies each list at this point. Changes made to the lists
                            ' later would not reach the header.
                            If xmlLoyaltyList.Count > 0 Then
                                .Loyalty = xmlLoyaltyList.ToArray
                            End If
                            If xmlPriceCondition.Count > 0 Then
                                .PriceCondition = xmlPriceCondition.ToArray
                            End If
                        End With

                        With xmlRecord
                            .Header = xmlHeader
                            ' The record has a header and, when present, items. Together they form
                            ' the whole payload under RECORD.
                            If xmlDetails.Count > 0 Then
                                .Item = xmlDetails.ToArray
                            End If
                        End With

                        xmlData.RECORD = xmlRecord

                        ' NullValueHandling.Ignore keeps unset fields out of the stored text.
                        ' Indented formatting makes the saved copy readable. MissingMemberHandling
                        ' only affects deserializing and has no effect here.
                        Dim jsonSettings As New Newtonsoft.Json.JsonSerializerSettings With {
                            .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore,
                            .MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore,
                            .StringEscapeHandling = Newtonsoft.Json.StringEscapeHandling.Default,
                            .Formatting = Newtonsoft.Json.Formatting.Indented
                        }
                        ' If serialization throws, jsonData stays empty and the per-order Catch
                        ' stores it that way.
                        jsonData = Newtonsoft.Json.JsonConvert.SerializeObject(xmlData, jsonSettings)

                        ' A new proxy is made for each order, so settings from one order's call do
                        ' not carry over to the next.
                        Dim xmlSvc As New SI_ECOMM_ORDER_SYNC_OUTService
                        Dim dataResponse() As DT_ECOMM_ORDER_RESPONSERecord = Nothing

                            ' The cache offers these credentials only for the Basic scheme and
                            ' only for request addresses under ServiceUrl.
                            Dim xmlCredCache As CredentialCache = New CredentialCache()
                            Dim xmlCred As New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)

                            Dim strServiceUrl As String = ServiceUrl
                            ' New Uri throws on an empty or malformed ServiceUrl. The per-order
                            ' Catch then marks this order FAILED, and the next order tries again
                            ' with the same URL.
                            xmlCredCache.Add(New Uri(strServiceUrl), "Basic", xmlCred)

                            xmlSvc.Credentials = xmlCredCache
                            ' The proxy is told to speak SOAP 1.1 for this call.
                            xmlSvc.SoapVersion = Web.Services.Protocols.SoapProtocolVersion.Soap11

                            ' The call is synchronous and blocks the UI thread until a reply or an
                            ' error comes back. If it returns Nothing, the Length check below
                            ' throws into the per-order Catch.
                            dataResponse = xmlSvc.SI_ECOMM_ORDER_SYNC_OUT(xmlData)

                            ' A fresh builder discards whatever text was collected before the
                            ' call.
                            SyncErrorLogHolder = New StringBuilder
                            ' Each reply record is written to the text log and saved as its own
                            ' row, numbered from 1. With three replies, the rows get sequence
                            ' numbers 1, 2 and 3.
                            If dataResponse.Length > 0 Then
                                Dim i As Integer = 0
                                For Each respItem In dataResponse
                                    dataResponseItem = respItem
                                    SyncErrorLogHolder.AppendLine(String.Format("msgTy: {0}", respItem.msgTy))
                                    SyncErrorLogHolder.AppendLine(String.Format("msgNo: {0}", respItem.msgNo))
                                    SyncErrorLogHolder.AppendLine(String.Format("msgId: {0}", respItem.msgId))
                                    SyncErrorLogHolder.AppendLine(String.Format("message: {0}", respItem.message))
                                    SyncErrorLogHolder.AppendLine(String.Format("messageV1: {0}", respItem.messageV1))
                                    SyncErrorLogHolder.AppendLine(String.Format("messageV2: {0}", respItem.messageV2))
                                    SyncErrorLogHolder.AppendLine(String.Format("messageV3: {0}", respItem.messageV3))
                                    SyncErrorLogHolder.AppendLine(String.Format("messageV4: {0}", respItem.messageV4))
                                    ' AppendLine adds its own line break after the two CRLFs. This
                                    ' leaves two blank lines between reply records in the
                                    ' collected text.
                                    SyncErrorLogHolder.AppendLine(String.Format("{0}{0}", vbCrLf))

                                    i += 1
                                    ' The reply is saved while the loop is still running. If this
                                    ' save throws partway through, the earlier replies stay saved,
                                    ' and the per-order Catch still marks the order FAILED.
                                    myProcess.DoSaveToDatabase_Add_Magento_Sales_WebService_Response(strSalesMID, i, dataResponseItem.msgTy, dataResponseItem.msgNo, dataResponseItem.msgId, dataResponseItem.message, dataResponseItem.messageV1, dataResponseItem.messageV2, dataResponseItem.messageV3, dataResponseItem.messageV4)
                                Next
                            Else
                                ' With no replies, dataResponseItem is still the empty record made
                                ' before the Try, so the outcome below depends on that record's
                                ' msgTy.
                                SyncErrorLogHolder.AppendLine("No response message was returned.")
                            End If

                            ' Only the last reply decides the status. Replies of type E then S
                            ' give SUCCESS. Replies of type S then E give FAILED.
                            If dataResponseItem.msgTy = "S" Then
                                ' The status save passes the current time twice, the run's
                                ' SyncStartDate, the reply count, the last reply's fields and the
                                ' JSON copy. The SUCCESS branch leaves the error text empty.
                                myProcess.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(strSalesMID,
                                                                                 Now,
                                                                                 SyncStartDate,
                                                                                 Now,
                                                                                 "SUCCESS",
                                                                                 String.Empty, SyncTriggerMethod.ToString, SyncBy,
                                                                                 dataResponseItem.msgTy, SyncErrorLogHolder.ToString,
                                                                                 dataResponse.Count, dataResponseItem.msgTy, dataResponseItem.msgNo, dataResponseItem.msgId, dataResponseItem.message, dataResponseItem.messageV1, dataResponseItem.messageV2, dataResponseItem.messageV3, dataResponseItem.messageV4, jsonData)
                                ' This channel keys the task-log entry by strSalesMID. The other
                                ' two channels key theirs by their own order numbers. The SUCCESS
                                ' branch passes 1, 1, 0, and the failure paths pass 1, 0, 1.
                                AddToTaskLog(strTrxStartDateTime, intRecordCount, strSalesMID, 1, 1, 0, String.Format("Location:{0};Date:{1};Order ID:{2}", strLocationID, dteOrderDate.ToString("yyyy-MM-dd"), strMGOrderID), SyncErrorLogHolder.ToString)
                            Else

                                ' The FAILED branch stores the fixed error text "Web Service
                                ' error". The full reply text is still kept in the log field.
                                myProcess.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(strSalesMID,
                                                                                 Now,
                                                                                 SyncStartDate,
                                                                                 Now,
                                                                                 "FAILED",
                                                                                 "Web Service error", SyncTriggerMethod.ToString, SyncBy,
                                                                                 dataResponseItem.msgTy, SyncErrorLogHolder.ToString,
                                                                                 dataResponse.Count, dataResponseItem.msgTy, dataResponseItem.msgNo, dataResponseItem.msgId, dataResponseItem.message, dataResponseItem.messageV1, dataResponseItem.messageV2, dataResponseItem.messageV3, dataResponseItem.messageV4, jsonData)
                                ' The task-log detail here is the collected reply text, the same
                                ' text saved with the status.
                                AddToTaskLog(strTrxStartDateTime, intRecordCount, strSalesMID, 1, 0, 1, String.Format("Location:{0};Date:{1};Order ID:{2}", strLocationID, dteOrderDate.ToString("yyyy-MM-dd"), strMGOrderID), SyncErrorLogHolder.ToString)

                            End If

                        Catch ex As Exception
                            ' The current progress text goes into SyncErrorLog before the error,
                            ' so each error line is preceded by the order it belongs to.
                            DoAddLog(String.Format("Error:{0}", ex.Message))
                            Me.SyncErrorLog.AppendLine(lblProgress.Text)
                            Me.SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))
                            ' Errors from building the order, from the URL, from the service
                            ' call or from the saves above all end up here. The reply count is
                            ' passed as 0 and the message fields as empty strings. jsonData is
                            ' stored when it was built before the failure.
                            myProcess.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(strSalesMID,
                                                                                 Now,
                                                                                 SyncStartDate,
                                                                                 Now,
                                                                                 "FAILED",
                                                                                 ex.Message, SyncTriggerMethod.ToString, SyncBy,
                                                                                  dataResponseItem.msgTy, SyncErrorLogHolder.ToString,
                                                                                 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, jsonData)
                            ' Adds one reply row numbered 1 of type "E" holding the exception
                            ' message. The V1 to V3 fields carry the header id, the order id and
                            ' the location, so the failure shows up with the normal reply rows.
                            myProcess.DoSaveToDatabase_Add_Magento_Sales_WebService_Response(strSalesMID, 1, "E", String.Empty, String.Empty, ex.Message, strSalesMID, strMGOrderID, strLocationID, String.Empty)
                            ' The task-log detail puts the exception message on its own line after
                            ' a blank line, below the order identifiers.
                            AddToTaskLog(strTrxStartDateTime, intRecordCount, strSalesMID, 1, 0, 1, String.Format("Location:{0};Date:{1};Order ID:{2};{3}{3}Error:{3}{4}", strLocationID, dteOrderDate.ToString("yyyy-MM-dd"), strMGOrderID, vbCrLf, ex.Message), ex.Message)
                        End Try

                    Else
                        ' The run log names the order by MG_Order_ID, while the task log below is
                        ' keyed by strSalesMID.
                        DoAddLog(String.Format("Unable to retrieve Magento Sales Details for Order ID: {0}", strMGOrderID))
                        Me.SyncErrorLog.AppendLine(lblProgress.Text)
                        Me.SyncErrorLog.AppendLine("Unable to retrieve Magento Sales Details.")
                        AddToTaskLog(strTrxStartDateTime, intRecordCount, strSalesMID, 1, 0, 1, String.Format("Location:{0};Date:{1};Order ID:{2}", strLocationID, dteOrderDate.ToString("yyyy-MM-dd"), strMGOrderID), "Unable to retrieve Magento Sales Details.")
                    End If
                    Catch exRow As Exception
                        ' This Catch handles failures outside the inner Try, including any
                        ' exception thrown by the inner Catch's saves. If one of its own saves
                        ' throws, the exception reaches the outer Catch and the loop stops for the
                        ' remaining orders.
                        DoAddLog(String.Format("Error:{0}", exRow.Message))
                        Me.SyncErrorLog.AppendLine(lblProgress.Text)
                        Me.SyncErrorLog.AppendLine(String.Format("Error:{0}", exRow.Message))
                        ' This save passes a reply count of 0, empty message fields and no JSON,
                        ' because the order may have failed before anything was built.
                        myProcess.DoSaveToDatabase_Update_Magento_Sales_Sync_Status(strSalesMID, Now, SyncStartDate, Now, "FAILED", exRow.Message, SyncTriggerMethod.ToString, SyncBy, String.Empty, String.Empty, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        ' The order id is read again from rowValue rather than from strMGOrderID.
                        ' This gives the current row's id even when the failure came before that
                        ' variable was set.
                        AddToTaskLog(strTrxStartDateTime, intRecordCount, strSalesMID, 1, 0, 1, String.Format("Location:{0};Order ID:{1};{2}{2}Error:{2}{3}", strLocationID, rowValue("MG_Order_ID").ToString, vbCrLf, exRow.Message), exRow.Message)
                    End Try

                Next

                ' Set once the loop ends, even if some orders failed. Per-order failures show only
                ' in SyncErrorLog, the task log and the saved statuses.
                lblProgress.Text = "Process completed."
            Else

                ' Reached when the header call returns False. Its error text follows the fixed
                ' message in SyncErrorLog.
                lblProgress.Text = "Process completed with errors."
                Me.SyncErrorLog.AppendLine("Unable to retrieve Magento Sales Header.")
                Me.SyncErrorLog.AppendLine(strSalesUploadHError)

                Application.DoEvents()

            End If

            ' Lets the final label text paint before the next step starts.
            Application.DoEvents()

        Catch ex As Exception
            ' Reached by errors from building the manager or running the header call, or by errors
            ' that escape the per-row Catch. Any orders not yet handled wait for a later run.
            ' strLocationID shows the last location read.
            lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strLocationID))
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same per-order flow as DoUploadSales_Magento. The details call needs only one
    ''' table. Items take Site from each detail row. The order carries no loyalty, payment, voucher
    ''' or W2S data. The store ID is tracked and logged, and the task log is keyed by LZD_OrderId.
    ''' </summary>
    Private Sub DoUploadSales_Lazada()

        ' All task-log entries from this step share this start stamp, which is separate from the
        ' web-shop step's stamp.
        Dim strTrxStartDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim intRecordCount As Integer = 0
        Dim strSalesMID As String = String.Empty
        Dim strLocationID As String = String.Empty
        Dim strStoreID As String = String.Empty
        Dim dteOrderDate As DateTime = New DateTime(1899, 1, 1)
        Dim LZD_OrderId As String = String.Empty

        Try

            Dim rowValue As DataRow

            Dim myProcess As New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim dsSalesUploadH As DataTable = Nothing
            Dim strSalesUploadHError As String = String.Empty

            ' A False result skips the loop and logs the header error text. A True result with no
            ' rows ends with "Process completed.".
            If myProcess.DoGetLazadaSalesReadyUploadHeader(dsSalesUploadH, strSalesUploadHError) = True Then

                dsSalesUploadH.TableName = "AcCARLazadaSalesM"

                Dim intTotalRecord As Integer = dsSalesUploadH.Rows.Count
                Dim intTotalRecordCtr As Integer = 0

                pbarMaster.Properties.Maximum = intTotalRecord
                pbarMaster.Position = 0

                ' Each header row is one order, handled in the order the header query returned
                ' them.
                For Each rowValue In dsSalesUploadH.Rows
                    ' The per-row Try catches failures before the inner Try, and errors thrown by
                    ' the inner Catch, so one order cannot stop the loop.
                    Try

                    strSalesMID = rowValue("AcCARLazadaSalesMID").ToString
                    strLocationID = rowValue("AcLocationID").ToString
                    ' The store ID appears in the progress text, the task-log details and the
                    ' error reply row. It is never sent to the service.
                    strStoreID = rowValue("AcLazadaStoreID").ToString
                    ' A NULL OrderDate throws here into the per-row Catch, which marks this
                    ' order FAILED and moves to the next.
                    dteOrderDate = Convert.ToDateTime(rowValue("OrderDate"))
                    LZD_OrderId = rowValue("LZD_OrderId").ToString

                    ' The counters go up before the details fetch, so an order that fails later
                    ' still counts toward the n/m progress.
                    intRecordCount += 1
                    intTotalRecordCtr += 1

                    pbarMaster.Position += 1
                    lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}, Store: {3}] [{4}/{5} Records]", LZD_OrderId, dteOrderDate.ToString("yyyy-MM-dd"), strLocationID, strStoreID, intTotalRecordCtr.ToString("n0"), intTotalRecord.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    Dim dsSalesH_D As DataSet = Nothing

                    ' The details are looked up by the header key strSalesMID.
                    If myProcess.DoGetLazadaSalesReadyUploadDetails(strSalesMID, dsSalesH_D) = True Then

                        ' Only Tables(0) is used, so a single returned table is enough. If no
                        ' table comes back, this line throws into the per-row Catch and marks the
                        ' order FAILED.
                        dsSalesH_D.Tables(0).TableName = "AcCARLazadaSalesD"

                        ' Reading from the copy keeps the building loop independent of the DataSet
                        ' the details call returned.
                        Dim dtSalesUpload_1 As DataTable = dsSalesH_D.Tables(0).Copy
                        Dim jsonData As String = String.Empty
                        Dim dataResponseItem As New DT_ECOMM_ORDER_RESPONSERecord
                        Dim SyncErrorLogHolder As New StringBuilder

                        Try

                        Dim xmlDetails As New List(Of DT_ECOMM_ORDERRECORDItem)
                        ' Rows are ordered by ItemNo according to the column's data type, so a
                        ' text column puts "10" before "2". A NULL in any numeric column below
                        ' throws into the per-order Catch and fails only this order.
                        For Each childRow As DataRow In dtSalesUpload_1.Select("", "ItemNo")
                            Dim itemDetails As New DT_ECOMM_ORDERRECORDItem
                            itemDetails.ItemNo = childRow("ItemNo").ToString
                            itemDetails.ArticleCode = childRow("AcStockID").ToString
                            itemDetails.UOM = childRow("AcStockUOMID").ToString
                            ' ToString keeps the stored scale, so a three-place column sends 2
                            ' as "2.000". The money fields below are fixed at two places. Both
                            ' use the invariant culture's decimal point.
                            itemDetails.Quantity = Convert.ToDecimal(childRow("Quantity")).ToString(CultureInfo.InvariantCulture)
                            ' Here each item's Site comes from its own detail row, so items in one
                            ' order can carry different locations.
                            itemDetails.Site = childRow("AcLocationID").ToString
                            itemDetails.TotalBeforeDiscount = Convert.ToDecimal(childRow("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            itemDetails.TotalAfterDiscount = Convert.ToDecimal(childRow("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            itemDetails.TaxAmount = Convert.ToDecimal(childRow("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            itemDetails.TaxCode = childRow("AcTaxID").ToString
                            itemDetails.CancelReason = childRow("CancelReason").ToString

                            xmlDetails.Add(itemDetails)

                        Next

                        ' The order object is what goes to the service. jsonData below only keeps
                        ' a copy of it.
                        Dim xmlData As New DT_ECOMM_ORDER
                        Dim xmlRecord As New DT_ECOMM_ORDERRECORD


                        ' The header has the same fields as the web-shop header minus loyalty,
                        ' payment conditions and W2SLocation. Those stay unset and are left out of
                        ' the stored JSON.
                        Dim xmlHeader As New DT_ECOMM_ORDERRECORDHeader
                        With xmlHeader
                            .Operation = rowValue("Operation").ToString
                            .Customer = rowValue("AcCustomerID").ToString
                            .Reference = rowValue("Reference").ToString
                            ' Only the date is sent, as yyyyMMdd. A NULL OrderDateTime throws into
                            ' the per-order Catch.
                            .OrderDateTime = Convert.ToDateTime(rowValue("OrderDateTime")).ToString("yyyyMMdd")
                            .HeaderDiscount = Convert.ToDecimal(rowValue("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            .ShippingFee = Convert.ToDecimal(rowValue("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                            .CommissionAmount = Convert.ToDecimal(rowValue("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            .Courier = rowValue("Courier").ToString
                            .CourierTracking = rowValue("CourierTracking").ToString
                        End With

                        With xmlRecord
                            .Header = xmlHeader
                            ' An order with no detail rows is sent without an Item array.
                            If xmlDetails.Count > 0 Then
                                .Item = xmlDetails.ToArray
                            End If
                        End With

                        xmlData.RECORD = xmlRecord

                        Dim jsonSettings As New Newtonsoft.Json.JsonSerializerSettings With {
                            .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore,
                            .MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore,
                            .StringEscapeHandling = Newtonsoft.Json.StringEscapeHandling.Default,
                            .Formatting = Newtonsoft.Json.Formatting.Indented
                        }
                        ' A serialization failure leaves jsonData empty for the Catch save.
                        jsonData = Newtonsoft.Json.JsonConvert.SerializeObject(xmlData, jsonSettings)

                        ' Each order gets its own proxy and credential cache, built from the base
                        ' task's ServiceUrl and credentials.
                        Dim xmlSvc As New SI_ECOMM_ORDER_SYNC_OUTService
                        Dim dataResponse() As DT_ECOMM_ORDER_RESPONSERecord = Nothing

                            Dim xmlCredCache As CredentialCache = New CredentialCache()
                            Dim xmlCred As New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)

                            Dim strServiceUrl As String = ServiceUrl
                            ' A malformed ServiceUrl makes New Uri throw, and every order of this
                            ' step then fails in the per-order Catch.
                            xmlCredCache.Add(New Uri(strServiceUrl), "Basic", xmlCred)


                            xmlSvc.Credentials = xmlCredCache
                            xmlSvc.SoapVersion = Web.Services.Protocols.SoapProtocolVersion.Soap11

                            ' A blocking call. A Nothing result makes the Length check below
                            ' throw, which marks the order FAILED.
                            dataResponse = xmlSvc.SI_ECOMM_ORDER_SYNC_OUT(xmlData)

                            SyncErrorLogHolder = New StringBuilder
                            ' Replies are saved one by one with sequence numbers starting at 1,
                            ' while their text is collected for the status save.
                            If dataResponse.Length > 0 Then
                                Dim i As Integer = 0
                                For Each respItem In dataResponse
                                    dataResponseItem = respItem
                                    SyncErrorLogHolder.AppendLine(String.Format("msgTy: {0}", respItem.msgTy))
                                    SyncErrorLogHolder.AppendLine(String.Format("msgNo: {0}", respItem.msgNo))
                                    SyncErrorLogHolder.AppendLine(String.Format("msgId: {0}", respItem.msgId))
                                    SyncErrorLogHolder.AppendLine(String.Format("message: {0}", respItem.message))
                                    SyncErrorLogHolder.AppendLine(String.Format("messageV1: {0}", respItem.messageV1))
                                    SyncErrorLogHolder.AppendLine(String.Format("messageV2: {0}", respItem.messageV2))
                                    SyncErrorLogHolder.AppendLine(String.Format("messageV3: {0}", respItem.messageV3))
                                    SyncErrorLogHolder.AppendLine(String.Format("messageV4: {0}", respItem.messageV4))
                                    SyncErrorLogHolder.AppendLine(String.Format("{0}{0}", vbCrLf))

                                    i += 1
                                    myProcess.DoSaveToDatabase_Add_Lazada_Sales_WebService_Response(strSalesMID, i, dataResponseItem.msgTy, dataResponseItem.msgNo, dataResponseItem.msgId, dataResponseItem.message, dataResponseItem.messageV1, dataResponseItem.messageV2, dataResponseItem.messageV3, dataResponseItem.messageV4)
                                Next
                            Else
                                SyncErrorLogHolder.AppendLine("No response message was returned.")
                            End If

                            ' As in the web-shop step, the last reply's msgTy decides SUCCESS or
                            ' FAILED.
                            If dataResponseItem.msgTy = "S" Then
                                myProcess.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(strSalesMID,
                                                                                 Now,
                                                                                 SyncStartDate,
                                                                                 Now,
                                                                                 "SUCCESS",
                                                                                 String.Empty, SyncTriggerMethod.ToString, SyncBy,
                                                                                 dataResponseItem.msgTy, SyncErrorLogHolder.ToString,
                                                                                 dataResponse.Count, dataResponseItem.msgTy, dataResponseItem.msgNo, dataResponseItem.msgId, dataResponseItem.message, dataResponseItem.messageV1, dataResponseItem.messageV2, dataResponseItem.messageV3, dataResponseItem.messageV4, jsonData)
                                ' The task log here is keyed by LZD_OrderId, and its details
                                ' include the store.
                                AddToTaskLog(strTrxStartDateTime, intRecordCount, LZD_OrderId, 1, 1, 0, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", strLocationID, strStoreID, dteOrderDate.ToString("yyyy-MM-dd"), LZD_OrderId), SyncErrorLogHolder.ToString)
                            Else

                                myProcess.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(strSalesMID,
                                                                                 Now,
                                                                                 SyncStartDate,
                                                                                 Now,
                                                                                 "FAILED",
                                                                                 "Web Service error", SyncTriggerMethod.ToString, SyncBy,
                                                                                 dataResponseItem.msgTy, SyncErrorLogHolder.ToString,
                                                                                 dataResponse.Count, dataResponseItem.msgTy, dataResponseItem.msgNo, dataResponseItem.msgId, dataResponseItem.message, dataResponseItem.messageV1, dataResponseItem.messageV2, dataResponseItem.messageV3, dataResponseItem.messageV4, jsonData)
                                ' The failure entry has the same detail text as the SUCCESS entry.
                                ' The two differ only in the counts 1, 0, 1.
                                AddToTaskLog(strTrxStartDateTime, intRecordCount, LZD_OrderId, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", strLocationID, strStoreID, dteOrderDate.ToString("yyyy-MM-dd"), LZD_OrderId), SyncErrorLogHolder.ToString)

                            End If

                        Catch ex As Exception
                            ' The progress text logged before the error names this order's
                            ' LZD_OrderId.
                            DoAddLog(String.Format("Error:{0}", ex.Message))
                            Me.SyncErrorLog.AppendLine(lblProgress.Text)
                            Me.SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))
                            ' Errors from building the order, from the URL, from the service
                            ' call or from the saves above all end up here. The reply count is
                            ' passed as 0 and the message fields as empty strings. jsonData is
                            ' stored when it was built before the failure.
                            myProcess.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(strSalesMID,
                                                                                 Now,
                                                                                 SyncStartDate,
                                                                                 Now,
                                                                                 "FAILED",
                                                                                 ex.Message, SyncTriggerMethod.ToString, SyncBy,
                                                                                  dataResponseItem.msgTy, SyncErrorLogHolder.ToString,
                                                                                 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, jsonData)
                            ' The error reply row puts the store ID in the fourth message field.
                            ' The web-shop step leaves that field empty.
                            myProcess.DoSaveToDatabase_Add_Lazada_Sales_WebService_Response(strSalesMID, 1, "E", String.Empty, String.Empty, ex.Message, strSalesMID, LZD_OrderId, strLocationID, strStoreID)
                            ' The task-log entry keeps the store and the date, then the exception
                            ' text below a blank line.
                            AddToTaskLog(strTrxStartDateTime, intRecordCount, LZD_OrderId, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3};{4}{4}Error:{4}{5}", strLocationID, strStoreID, dteOrderDate.ToString("yyyy-MM-dd"), LZD_OrderId, vbCrLf, ex.Message), ex.Message)
                        End Try

                    Else
                        ' No status is saved on this path, only the run log, SyncErrorLog and a
                        ' task-log failure entry.
                        DoAddLog(String.Format("Unable to retrieve Lazada Sales Details for Order ID: {0}", LZD_OrderId))
                        Me.SyncErrorLog.AppendLine(lblProgress.Text)
                        Me.SyncErrorLog.AppendLine("Unable to retrieve Lazada Sales Details.")
                        AddToTaskLog(strTrxStartDateTime, intRecordCount, LZD_OrderId, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", strLocationID, strStoreID, dteOrderDate.ToString("yyyy-MM-dd"), LZD_OrderId), "Unable to retrieve Lazada Sales Details.")
                    End If
                    Catch exRow As Exception
                        DoAddLog(String.Format("Error:{0}", exRow.Message))
                        Me.SyncErrorLog.AppendLine(lblProgress.Text)
                        Me.SyncErrorLog.AppendLine(String.Format("Error:{0}", exRow.Message))
                        ' The saved status has no replies and no JSON. The order may have failed
                        ' before either existed.
                        myProcess.DoSaveToDatabase_Update_Lazada_Sales_Sync_Status(strSalesMID, Now, SyncStartDate, Now, "FAILED", exRow.Message, SyncTriggerMethod.ToString, SyncBy, String.Empty, String.Empty, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        ' The order id is read from the row again, so it is correct even when the
                        ' failure came before LZD_OrderId was assigned.
                        AddToTaskLog(strTrxStartDateTime, intRecordCount, rowValue("LZD_OrderId").ToString, 1, 0, 1, String.Format("Location:{0};Store:{1};Order ID:{2};{3}{3}Error:{3}{4}", strLocationID, strStoreID, rowValue("LZD_OrderId").ToString, vbCrLf, exRow.Message), exRow.Message)
                    End Try

                Next

                ' Set after the loop whatever each order's outcome was.
                lblProgress.Text = "Process completed."
            Else

                lblProgress.Text = "Process completed with errors."
                Me.SyncErrorLog.AppendLine("Unable to retrieve Lazada Sales Header.")
                Me.SyncErrorLog.AppendLine(strSalesUploadHError)

                Application.DoEvents()

            End If

            Application.DoEvents()

        Catch ex As Exception
            ' Errors that escape the per-row Catch end this step here. Shopee orders are still
            ' processed afterwards, because DoSyncData calls that step next.
            lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strLocationID))
            Application.DoEvents()
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors DoUploadSales_Lazada with this channel's table, key and order-number columns. It
    ''' uses one details table, takes each item's Site from its detail row, and keys the task log by
    ''' SHP_OrderSN.
    ''' </summary>
    Private Sub DoUploadSales_Shopee()

        Dim strTrxStartDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        Dim intRecordCount As Integer = 0
        Dim strSalesMID As String = String.Empty
        Dim strLocationID As String = String.Empty
        Dim strStoreID As String = String.Empty
        Dim dteOrderDate As DateTime = New DateTime(1899, 1, 1)
        Dim SHP_OrderSN As String = String.Empty

        Try

            Dim rowValue As DataRow

            Dim myProcess As New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim dsSalesUploadH As DataTable = Nothing
            Dim strSalesUploadHError As String = String.Empty

            ' On False, no Shopee order is handled in this run, and the header error text goes to
            ' SyncErrorLog.
            If myProcess.DoGetShopeeSalesReadyUploadHeader(dsSalesUploadH, strSalesUploadHError) = True Then

                dsSalesUploadH.TableName = "AcCARShopeeSalesM"

                Dim intTotalRecord As Integer = dsSalesUploadH.Rows.Count
                Dim intTotalRecordCtr As Integer = 0

                pbarMaster.Properties.Maximum = intTotalRecord
                pbarMaster.Position = 0

                ' Handled one by one in header order. Each order reports its progress before its
                ' details are fetched.
                For Each rowValue In dsSalesUploadH.Rows
                    Try

                    strSalesMID = rowValue("AcCARShopeeSalesMID").ToString
                    strLocationID = rowValue("AcLocationID").ToString
                    ' The store ID is used only in the progress text, the logs and the error reply
                    ' row.
                    strStoreID = rowValue("AcShopeeStoreID").ToString
                    ' A NULL OrderDate throws here into the per-row Catch, which marks this
                    ' order FAILED and moves to the next.
                    dteOrderDate = Convert.ToDateTime(rowValue("OrderDate"))
                    SHP_OrderSN = rowValue("SHP_OrderSN").ToString

                    intRecordCount += 1
                    intTotalRecordCtr += 1

                    pbarMaster.Position += 1
                    lblProgress.Text = String.Format("Posting: {0} [Order Date: {1}, Location: {2}, Store: {3}] [{4}/{5} Records]", SHP_OrderSN, dteOrderDate.ToString("yyyy-MM-dd"), strLocationID, strStoreID, intTotalRecordCtr.ToString("n0"), intTotalRecord.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    Dim dsSalesH_D As DataSet = Nothing

                    ' The details call is keyed by strSalesMID, not by SHP_OrderSN.
                    If myProcess.DoGetShopeeSalesReadyUploadDetails(strSalesMID, dsSalesH_D) = True Then

                        ' Only the first returned table is read. A missing table throws into the
                        ' per-row Catch.
                        dsSalesH_D.Tables(0).TableName = "AcCARShopeeSalesD"

                        Dim dtSalesUpload_1 As DataTable = dsSalesH_D.Tables(0).Copy
                        Dim jsonData As String = String.Empty
                        Dim dataResponseItem As New DT_ECOMM_ORDER_RESPONSERecord
                        Dim SyncErrorLogHolder As New StringBuilder

                        Try

                        Dim xmlDetails As New List(Of DT_ECOMM_ORDERRECORDItem)
                        ' Rows are ordered by ItemNo according to the column's data type, so a
                        ' text column puts "10" before "2". A NULL in any numeric column below
                        ' throws into the per-order Catch and fails only this order.
                        For Each childRow As DataRow In dtSalesUpload_1.Select("", "ItemNo")
                            Dim itemDetails As New DT_ECOMM_ORDERRECORDItem
                            itemDetails.ItemNo = childRow("ItemNo").ToString
                            itemDetails.ArticleCode = childRow("AcStockID").ToString
                            itemDetails.UOM = childRow("AcStockUOMID").ToString
                            ' ToString keeps the stored scale, so a three-place column sends 2
                            ' as "2.000". The money fields below are fixed at two places. Both
                            ' use the invariant culture's decimal point.
                            itemDetails.Quantity = Convert.ToDecimal(childRow("Quantity")).ToString(CultureInfo.InvariantCulture)
                            ' Site comes from each detail row's AcLocationID.
                            itemDetails.Site = childRow("AcLocationID").ToString
                            itemDetails.TotalBeforeDiscount = Convert.ToDecimal(childRow("TotalBeforeDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            itemDetails.TotalAfterDiscount = Convert.ToDecimal(childRow("TotalAfterDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            itemDetails.TaxAmount = Convert.ToDecimal(childRow("TaxAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            itemDetails.TaxCode = childRow("AcTaxID").ToString
                            itemDetails.CancelReason = childRow("CancelReason").ToString

                            xmlDetails.Add(itemDetails)

                        Next

                        Dim xmlData As New DT_ECOMM_ORDER
                        Dim xmlRecord As New DT_ECOMM_ORDERRECORD


                        ' The header carries no loyalty, payment-condition or W2S fields for this
                        ' channel.
                        Dim xmlHeader As New DT_ECOMM_ORDERRECORDHeader
                        With xmlHeader
                            .Operation = rowValue("Operation").ToString
                            .Customer = rowValue("AcCustomerID").ToString
                            .Reference = rowValue("Reference").ToString
                            ' A NULL OrderDateTime or header amount throws here into the per-order
                            ' Catch, which stores a FAILED status.
                            .OrderDateTime = Convert.ToDateTime(rowValue("OrderDateTime")).ToString("yyyyMMdd")
                            .HeaderDiscount = Convert.ToDecimal(rowValue("HeaderDiscount")).ToString("F2", CultureInfo.InvariantCulture)
                            .ShippingFee = Convert.ToDecimal(rowValue("ShippingFee")).ToString("F2", CultureInfo.InvariantCulture)
                            .CommissionAmount = Convert.ToDecimal(rowValue("CommissionAmount")).ToString("F2", CultureInfo.InvariantCulture)
                            .Courier = rowValue("Courier").ToString
                            .CourierTracking = rowValue("CourierTracking").ToString
                        End With

                        With xmlRecord
                            .Header = xmlHeader
                            If xmlDetails.Count > 0 Then
                                .Item = xmlDetails.ToArray
                            End If
                        End With

                        xmlData.RECORD = xmlRecord

                        Dim jsonSettings As New Newtonsoft.Json.JsonSerializerSettings With {
                            .NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore,
                            .MissingMemberHandling = Newtonsoft.Json.MissingMemberHandling.Ignore,
                            .StringEscapeHandling = Newtonsoft.Json.StringEscapeHandling.Default,
                            .Formatting = Newtonsoft.Json.Formatting.Indented
                        }
                        ' The indented JSON copy is saved with the status whether the call
                        ' succeeds or fails, as long as serialization finished.
                        jsonData = Newtonsoft.Json.JsonConvert.SerializeObject(xmlData, jsonSettings)

                        Dim xmlSvc As New SI_ECOMM_ORDER_SYNC_OUTService
                        Dim dataResponse() As DT_ECOMM_ORDER_RESPONSERecord = Nothing

                            Dim xmlCredCache As CredentialCache = New CredentialCache()
                            Dim xmlCred As New NetworkCredential(ServiceUsername, ServicePassword_Decrypted)

                            Dim strServiceUrl As String = ServiceUrl
                            xmlCredCache.Add(New Uri(strServiceUrl), "Basic", xmlCred)

                            xmlSvc.Credentials = xmlCredCache
                            xmlSvc.SoapVersion = Web.Services.Protocols.SoapProtocolVersion.Soap11

                            ' A synchronous SOAP call with Basic credentials for ServiceUrl. A
                            ' Nothing result throws at the Length check below.
                            dataResponse = xmlSvc.SI_ECOMM_ORDER_SYNC_OUT(xmlData)

                            SyncErrorLogHolder = New StringBuilder
                            ' Each reply record is saved with its 1-based position, and its fields
                            ' are added to the collected text.
                            If dataResponse.Length > 0 Then
                                Dim i As Integer = 0
                                For Each respItem In dataResponse
                                    dataResponseItem = respItem
                                    SyncErrorLogHolder.AppendLine(String.Format("msgTy: {0}", respItem.msgTy))
                                    SyncErrorLogHolder.AppendLine(String.Format("msgNo: {0}", respItem.msgNo))
                                    SyncErrorLogHolder.AppendLine(String.Format("msgId: {0}", respItem.msgId))
                                    SyncErrorLogHolder.AppendLine(String.Format("message: {0}", respItem.message))
                                    SyncErrorLogHolder.AppendLine(String.Format("messageV1: {0}", respItem.messageV1))
                                    SyncErrorLogHolder.AppendLine(String.Format("messageV2: {0}", respItem.messageV2))
                                    SyncErrorLogHolder.AppendLine(String.Format("messageV3: {0}", respItem.messageV3))
                                    SyncErrorLogHolder.AppendLine(String.Format("messageV4: {0}", respItem.messageV4))
                                    SyncErrorLogHolder.AppendLine(String.Format("{0}{0}", vbCrLf))

                                    i += 1
                                    myProcess.DoSaveToDatabase_Add_Shopee_Sales_WebService_Response(strSalesMID, i, dataResponseItem.msgTy, dataResponseItem.msgNo, dataResponseItem.msgId, dataResponseItem.message, dataResponseItem.messageV1, dataResponseItem.messageV2, dataResponseItem.messageV3, dataResponseItem.messageV4)
                                Next
                            Else
                                SyncErrorLogHolder.AppendLine("No response message was returned.")
                            End If

                            ' SUCCESS only if the last reply's msgTy is "S". With no replies, the
                            ' result depends on the empty record made before the Try.
                            If dataResponseItem.msgTy = "S" Then
                                myProcess.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(strSalesMID,
                                                                                 Now,
                                                                                 SyncStartDate,
                                                                                 Now,
                                                                                 "SUCCESS",
                                                                                 String.Empty, SyncTriggerMethod.ToString, SyncBy,
                                                                                 dataResponseItem.msgTy, SyncErrorLogHolder.ToString,
                                                                                 dataResponse.Count, dataResponseItem.msgTy, dataResponseItem.msgNo, dataResponseItem.msgId, dataResponseItem.message, dataResponseItem.messageV1, dataResponseItem.messageV2, dataResponseItem.messageV3, dataResponseItem.messageV4, jsonData)
                                ' Task-log entries here are keyed by SHP_OrderSN, the channel's
                                ' order number.
                                AddToTaskLog(strTrxStartDateTime, intRecordCount, SHP_OrderSN, 1, 1, 0, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", strLocationID, strStoreID, dteOrderDate.ToString("yyyy-MM-dd"), SHP_OrderSN), SyncErrorLogHolder.ToString)
                            Else

                                myProcess.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(strSalesMID,
                                                                                 Now,
                                                                                 SyncStartDate,
                                                                                 Now,
                                                                                 "FAILED",
                                                                                 "Web Service error", SyncTriggerMethod.ToString, SyncBy,
                                                                                 dataResponseItem.msgTy, SyncErrorLogHolder.ToString,
                                                                                 dataResponse.Count, dataResponseItem.msgTy, dataResponseItem.msgNo, dataResponseItem.msgId, dataResponseItem.message, dataResponseItem.messageV1, dataResponseItem.messageV2, dataResponseItem.messageV3, dataResponseItem.messageV4, jsonData)
                                AddToTaskLog(strTrxStartDateTime, intRecordCount, SHP_OrderSN, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", strLocationID, strStoreID, dteOrderDate.ToString("yyyy-MM-dd"), SHP_OrderSN), SyncErrorLogHolder.ToString)

                            End If

                        Catch ex As Exception
                            DoAddLog(String.Format("Error:{0}", ex.Message))
                            Me.SyncErrorLog.AppendLine(lblProgress.Text)
                            Me.SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))
                            ' Errors from building the order, from the URL, from the service
                            ' call or from the saves above all end up here. The reply count is
                            ' passed as 0 and the message fields as empty strings. jsonData is
                            ' stored when it was built before the failure.
                            myProcess.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(strSalesMID,
                                                                                 Now,
                                                                                 SyncStartDate,
                                                                                 Now,
                                                                                 "FAILED",
                                                                                 ex.Message, SyncTriggerMethod.ToString, SyncBy,
                                                                                  dataResponseItem.msgTy, SyncErrorLogHolder.ToString,
                                                                                 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, jsonData)
                            ' The failure gets its own reply row of type "E", numbered 1. V1 to V4
                            ' hold the header id, order number, location and store.
                            myProcess.DoSaveToDatabase_Add_Shopee_Sales_WebService_Response(strSalesMID, 1, "E", String.Empty, String.Empty, ex.Message, strSalesMID, SHP_OrderSN, strLocationID, strStoreID)
                            AddToTaskLog(strTrxStartDateTime, intRecordCount, SHP_OrderSN, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3};{4}{4}Error:{4}{5}", strLocationID, strStoreID, dteOrderDate.ToString("yyyy-MM-dd"), SHP_OrderSN, vbCrLf, ex.Message), ex.Message)
                        End Try

                    Else
                        DoAddLog(String.Format("Unable to retrieve Shopee Sales Details for Order ID: {0}", SHP_OrderSN))
                        Me.SyncErrorLog.AppendLine(lblProgress.Text)
                        Me.SyncErrorLog.AppendLine("Unable to retrieve Shopee Sales Details.")
                        ' Logged as a failure in the task log, but no status is saved for the
                        ' order.
                        AddToTaskLog(strTrxStartDateTime, intRecordCount, SHP_OrderSN, 1, 0, 1, String.Format("Location:{0};Store:{1};Date:{2};Order ID:{3}", strLocationID, strStoreID, dteOrderDate.ToString("yyyy-MM-dd"), SHP_OrderSN), "Unable to retrieve Shopee Sales Details.")
                    End If
                    Catch exRow As Exception
                        DoAddLog(String.Format("Error:{0}", exRow.Message))
                        Me.SyncErrorLog.AppendLine(lblProgress.Text)
                        Me.SyncErrorLog.AppendLine(String.Format("Error:{0}", exRow.Message))
                        ' A failure outside the inner Try saves FAILED with a zero reply count and
                        ' empty text fields.
                        myProcess.DoSaveToDatabase_Update_Shopee_Sales_Sync_Status(strSalesMID, Now, SyncStartDate, Now, "FAILED", exRow.Message, SyncTriggerMethod.ToString, SyncBy, String.Empty, String.Empty, 0, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty, String.Empty)
                        ' SHP_OrderSN is read from the row again, so the entry names the current
                        ' order even if the failure came before the variable was set.
                        AddToTaskLog(strTrxStartDateTime, intRecordCount, rowValue("SHP_OrderSN").ToString, 1, 0, 1, String.Format("Location:{0};Store:{1};Order ID:{2};{3}{3}Error:{3}{4}", strLocationID, strStoreID, rowValue("SHP_OrderSN").ToString, vbCrLf, exRow.Message), exRow.Message)
                    End Try

                Next

                ' Reports completion whatever each order's outcome was. Failures are in
                ' SyncErrorLog and the saved statuses.
                lblProgress.Text = "Process completed."
            Else

                lblProgress.Text = "Process completed with errors."
                Me.SyncErrorLog.AppendLine("Unable to retrieve Shopee Sales Header.")
                Me.SyncErrorLog.AppendLine(strSalesUploadHError)

                Application.DoEvents()

            End If

            Application.DoEvents()

        Catch ex As Exception
            ' Any order not yet reached when this Catch runs stays unprocessed in this run.
            lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strLocationID))
            Application.DoEvents()
        End Try

    End Sub



    ''' <summary>
    ''' Sends each web-shop order that is ready for the POS to its pickup store's POS. It
    ''' creates or cancels the order there according to Operation and saves the result. Orders
    ''' whose details call returns False are skipped with no status written; the failure is
    ''' logged.
    ''' </summary>
    Private Sub DoPushOrdersToPOS_Magento()

        ' One start stamp for all task-log entries of the POS push.
        Dim strTrxStartDateTime As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")

        ' The variables live outside the loop so the log lines and the outer Catch can read the
        ' current order's values.
        Dim intRecordCount As Integer = 0
        ' In this method strSalesMID holds the Operation value, which decides between the create
        ' call and the cancel call.
        Dim strSalesMID As String = String.Empty
        Dim strReference As String = String.Empty
        Dim strSalesDID As String = String.Empty
        Dim strLocationID As String = String.Empty
        Dim dteOrderDate As DateTime = New DateTime(1899, 1, 1)
        Dim strMGOrderID As String = String.Empty
        Dim strMGIncrementID As String = String.Empty
        Dim strOrderReference As String = String.Empty

        Try

            Dim rowValue As DataRow

            Dim myProcess As New CaringSAPManager(myDBConnection.DBConnectionString)

            Dim dsOrderM As DataTable = Nothing
            Dim strOrderMError As String = String.Empty

            ' On False, nothing is pushed, and the header error text goes to SyncErrorLog.
            If myProcess.DoGetMagentoSalesReadyPushToPOS_Header(dsOrderM, strOrderMError) = True Then

                dsOrderM.TableName = "AcMagentoOrderM"

                Dim intTotalRecord As Integer = dsOrderM.Rows.Count
                Dim intTotalRecordCtr As Integer = 0

                ' Progress works as in the upload steps: one position per order, up to the row
                ' count.
                pbarMaster.Properties.Maximum = intTotalRecord
                pbarMaster.Position = 0

                ' This loop has no per-row Try. An error at the OrderDate conversion, in the
                ' details call or while naming tables jumps to the outer Catch and ends the push
                ' for all remaining orders.
                For Each rowValue In dsOrderM.Rows

                    strSalesMID = rowValue("Operation").ToString

                    ' strReference is the header key of the order's sales record. It is used for
                    ' the details lookup, the status save and the task log. strSalesDID holds
                    ' AcMagentoOrderMID.
                    strReference = rowValue("AcCARMagentoSalesMID").ToString
                    strSalesDID = rowValue("AcMagentoOrderMID").ToString
                    strLocationID = rowValue("AcLocationID").ToString
                    ' A NULL OrderDate throws here and, with no per-row Catch, stops the loop.
                    dteOrderDate = Convert.ToDateTime(rowValue("OrderDate"))
                    strMGOrderID = rowValue("MG_Order_ID").ToString
                    strMGIncrementID = rowValue("MG_Increment_ID").ToString
                    strOrderReference = rowValue("Reference").ToString

                    intRecordCount += 1
                    intTotalRecordCtr += 1

                    pbarMaster.Position += 1
                    ' The progress line names the order by MG_Increment_ID, the number that also
                    ' appears in the success and failure run-log lines.
                    lblProgress.Text = String.Format("Pushing to POS: [Order Number: {0}] [Order Date: {1}, Location: {2}] [{3}/{4} Records]", strMGIncrementID, dteOrderDate.ToString("yyyy-MM-dd"), strLocationID, intTotalRecordCtr.ToString("n0"), intTotalRecord.ToString("n0"))
                    DoAddLog(lblProgress.Text)

                    Application.DoEvents()

                    Dim dsOrderD As DataSet = Nothing

                    ' The details are looked up by strReference, the AcCARMagentoSalesMID value.
                    If myProcess.DoGetMagentoSalesReadyPushToPOS_Details(strReference, dsOrderD) = True Then

                        ' Two tables are needed: item lines first, vouchers second. With fewer,
                        ' Tables(1) throws outside the inner Try and ends the push for the rest of
                        ' the orders.
                        With dsOrderD
                            .Tables(0).TableName = "AcMagentoOrderD"
                            .Tables(1).TableName = "AcMagentoOrderVoucher"
                        End With
                        ' The copies are what the two building loops below read.
                        Dim dtOrderD As DataTable = dsOrderD.Tables(0).Copy
                        Dim dtOrderT As DataTable = dsOrderD.Tables(1).Copy

                        ' The request wraps one order. The order holds a header, a list of detail
                        ' lines and a list of vouchers, all filled below.
                        Dim custMorderData As New SmartPosO2OAPI_CustomerMagentoOrder_Request
                        Dim custMOrder As New SmartPosO2OAPI_CustomerMagentoOrder

                        Dim custMOrderHeader As New SmartPosO2OAPI_CustomerMagentoOrder_DocumentHeader

                        ' Everything from building the order to saving its status runs inside this
                        ' Try. Its Catch only logs, so an order that fails here gets no status
                        ' save and no task-log entry.
                        Try
                            With custMOrderHeader
                                ' Header columns are copied as they are, with no conversion. If a
                                ' property's type cannot take the column's value or a DBNull, the
                                ' assignment throws into the Catch below.
                                .AcMagentoOrderMID = rowValue("AcMagentoOrderMID")
                                .AcMagentoStoreID = rowValue("AcMagentoStoreID")
                                .AcCompanyID = rowValue("AcCompanyID")
                                .MG_Order_ID = rowValue("MG_Order_ID")
                                .MG_Applied_Rule_IDs = rowValue("MG_Applied_Rule_IDs")
                                .MG_Base_Currency_Code = rowValue("MG_Base_Currency_Code")
                                .MG_Base_Discount_Amount = rowValue("MG_Base_Discount_Amount")
                                .MG_Base_Grand_Total = rowValue("MG_Base_Grand_Total")
                                .MG_Base_Discount_Tax_Compensation_Amount = rowValue("MG_Base_Discount_Tax_Compensation_Amount")
                                .MG_Base_Shipping_Amount = rowValue("MG_Base_Shipping_Amount")
                                .MG_Base_Shipping_Discount_Amount = rowValue("MG_Base_Shipping_Discount_Amount")
                                .MG_Base_Shipping_Discount_Tax_Compensation_Amnt = rowValue("MG_Base_Shipping_Discount_Tax_Compensation_Amnt")
                                .MG_Base_Shipping_Incl_Tax = rowValue("MG_Base_Shipping_Incl_Tax")
                                .MG_Base_Shipping_Tax_Amount = rowValue("MG_Base_Shipping_Tax_Amount")
                                .MG_Base_Subtotal = rowValue("MG_Base_Subtotal")
                                .MG_Base_Subtotal_Incl_Tax = rowValue("MG_Base_Subtotal_Incl_Tax")
                                .MG_Base_Tax_Amount = rowValue("MG_Base_Tax_Amount")
                                .MG_Base_Total_Due = rowValue("MG_Base_Total_Due")
                                .MG_Base_To_Global_Rate = rowValue("MG_Base_To_Global_Rate")
                                .MG_Base_To_Order_Rate = rowValue("MG_Base_To_Order_Rate")
                                .MG_Billing_Address_ID = rowValue("MG_Billing_Address_ID")
                                .MG_Coupon_Code = rowValue("MG_Coupon_Code")
                                .MG_Created_At = rowValue("MG_Created_At")
                                .MG_Customer_Email = rowValue("MG_Customer_Email")
                                .MG_Customer_Firstname = rowValue("MG_Customer_Firstname")
                                .MG_Customer_Group_ID = rowValue("MG_Customer_Group_ID")
                                .MG_Customer_ID = rowValue("MG_Customer_ID")
                                .MG_Customer_Is_Guest = rowValue("MG_Customer_Is_Guest")
                                .MG_Customer_Lastname = rowValue("MG_Customer_Lastname")
                                .MG_Customer_Note_Notify = rowValue("MG_Customer_Note_Notify")
                                .MG_Discount_Amount = rowValue("MG_Discount_Amount")
                                .MG_Discount_Description = rowValue("MG_Discount_Description")
                                .MG_Entity_ID = rowValue("MG_Entity_ID")
                                .MG_Global_Currency_Code = rowValue("MG_Global_Currency_Code")
                                .MG_Grand_Total = rowValue("MG_Grand_Total")
                                .MG_Discount_Tax_Compensation_Amount = rowValue("MG_Discount_Tax_Compensation_Amount")
                                .MG_Increment_ID = rowValue("MG_Increment_ID")
                                .MG_Is_Virtual = rowValue("MG_Is_Virtual")
                                .MG_Order_Currency_Code = rowValue("MG_Order_Currency_Code")
                                .MG_Protect_Code = rowValue("MG_Protect_Code")
                                .MG_Quote_ID = rowValue("MG_Quote_ID")
                                .MG_Remote_IP = rowValue("MG_Remote_IP")
                                .MG_Shipping_Amount = rowValue("MG_Shipping_Amount")
                                .MG_Shipping_Description = rowValue("MG_Shipping_Description")
                                .MG_Shipping_Discount_Amount = rowValue("MG_Shipping_Discount_Amount")
                                .MG_Shipping_Discount_Tax_Compensation_Amount = rowValue("MG_Shipping_Discount_Tax_Compensation_Amount")
                                .MG_Shipping_Incl_Tax = rowValue("MG_Shipping_Incl_Tax")
                                .MG_Shipping_Tax_Amount = rowValue("MG_Shipping_Tax_Amount")
                                .MG_State = rowValue("MG_State")
                                .MG_Status = rowValue("MG_Status")
                                .MG_Store_Currency_Code = rowValue("MG_Store_Currency_Code")
                                .MG_Store_ID = rowValue("MG_Store_ID")
                                .MG_Store_Name = rowValue("MG_Store_Name")
                                .MG_Store_To_Base_Rate = rowValue("MG_Store_To_Base_Rate")
                                .MG_Store_To_Order_Rate = rowValue("MG_Store_To_Order_Rate")
                                .MG_Subtotal = rowValue("MG_Subtotal")
                                .MG_Subtotal_Incl_Tax = rowValue("MG_Subtotal_Incl_Tax")
                                .MG_Tax_Amount = rowValue("MG_Tax_Amount")
                                .MG_Total_Due = rowValue("MG_Total_Due")
                                .MG_Total_Item_Count = rowValue("MG_Total_Item_Count")
                                .MG_Total_Qty_Ordered = rowValue("MG_Total_Qty_Ordered")
                                .MG_Updated_At = rowValue("MG_Updated_At")
                                .MG_Weight = rowValue("MG_Weight")
                                .MG_Address_Type = rowValue("MG_Address_Type")
                                .MG_Address_City = rowValue("MG_Address_City")
                                .MG_Address_Country_ID = rowValue("MG_Address_Country_ID")
                                .MG_Address_Customer_Address_ID = rowValue("MG_Address_Customer_Address_ID")
                                .MG_Address_Email = rowValue("MG_Address_Email")
                                .MG_Address_Entity_ID = rowValue("MG_Address_Entity_ID")
                                .MG_Address_Firstname = rowValue("MG_Address_Firstname")
                                .MG_Address_Lastname = rowValue("MG_Address_Lastname")
                                .MG_Address_Parent_ID = rowValue("MG_Address_Parent_ID")
                                .MG_Address_Postcode = rowValue("MG_Address_Postcode")
                                .MG_Address_Region = rowValue("MG_Address_Region")
                                .MG_Address_Region_Code = rowValue("MG_Address_Region_Code")
                                .MG_Address_Street = rowValue("MG_Address_Street")
                                .MG_Address_Telephone = rowValue("MG_Address_Telephone")
                                .MG_Payment_Account_Status = rowValue("MG_Payment_Account_Status")
                                .MG_Payment_Additional_Information = rowValue("MG_Payment_Additional_Information")
                                .MG_Payment_Amount_Ordered = rowValue("MG_Payment_Amount_Ordered")
                                .MG_Payment_Base_Amount_Ordered = rowValue("MG_Payment_Base_Amount_Ordered")
                                .MG_Payment_Base_Amount_Shipping = rowValue("MG_Payment_Base_Amount_Shipping")
                                .MG_Payment_CC_Exp_Year = rowValue("MG_Payment_CC_Exp_Year")
                                .MG_Payment_CC_Last4 = rowValue("MG_Payment_CC_Last4")
                                .MG_Payment_CC_SS_Start_Month = rowValue("MG_Payment_CC_SS_Start_Month")
                                .MG_Payment_MG_Payment_CC_SS_Start_Year = rowValue("MG_Payment_MG_Payment_CC_SS_Start_Year")
                                .MG_Payment_Entity_ID = rowValue("MG_Payment_Entity_ID")
                                .MG_Payment_Method = rowValue("MG_Payment_Method")
                                .MG_Payment_Parent_ID = rowValue("MG_Payment_Parent_ID")
                                .MG_Payment_Shipping_Amount = rowValue("MG_Payment_Shipping_Amount")
                                .OrderDate = rowValue("OrderDate")
                                .IsOrderPostedToSales = rowValue("IsOrderPostedToSales")
                                .CreateBy = rowValue("CreateBy")
                                .CreateDate = rowValue("CreateDate")
                                .EditBy = rowValue("EditBy")
                                .EditDate = rowValue("EditDate")
                                .Stamp = rowValue("Stamp")
                                .MG_Ext_Caring_Points_Applied = rowValue("MG_Ext_Caring_Points_Applied")
                                .MG_Ext_Caring_Wallets_Applied = rowValue("MG_Ext_Caring_Wallets_Applied")
                                .MG_Ext_Collection_Code = rowValue("MG_Ext_Collection_Code")
                                .MG_Ext_O2O_Type = rowValue("MG_Ext_O2O_Type")
                                .MG_Ext_Caring_Member_ID = rowValue("MG_Ext_Caring_Member_ID")
                                .MG_Ext_Pickup_Store_ID = rowValue("MG_Ext_Pickup_Store_ID")

                                ' Four header columns get an explicit NULL check that stores an
                                ' empty string instead: this voucher list, the multiplier, the
                                ' invoice number and the product. No other header column has such
                                ' a fallback.
                                If rowValue("MG_Ext_Voucher_List") IsNot DBNull.Value Then
                                    .MG_Ext_Voucher_List = rowValue("MG_Ext_Voucher_List")
                                Else
                                    .MG_Ext_Voucher_List = String.Empty
                                End If
                                .MG_CRM_Incard_User_ID = rowValue("MG_CRM_Incard_User_ID")
                                .MG_CRM_Card_Number = rowValue("MG_CRM_Card_Number")

                                If rowValue("MG_CRM_X_Multiplier") IsNot DBNull.Value Then
                                    .MG_CRM_X_Multiplier = rowValue("MG_CRM_X_Multiplier")
                                Else
                                    .MG_CRM_X_Multiplier = String.Empty
                                End If
                                .MG_CRM_Mobile_Number = rowValue("MG_CRM_Mobile_Number")
                                .MG_CRM_Order_Date = rowValue("MG_CRM_Order_Date")

                                If rowValue("MG_CRM_Invoice_No") IsNot DBNull.Value Then
                                    .MG_CRM_Invoice_No = rowValue("MG_CRM_Invoice_No")
                                Else
                                    .MG_CRM_Invoice_No = String.Empty
                                End If
                                .MG_CRM_Amount = rowValue("MG_CRM_Amount")
                                .MG_CRM_Ppoints = rowValue("MG_CRM_Ppoints")

                                If rowValue("MG_CRM_Product") IsNot DBNull.Value Then
                                    .MG_CRM_Product = rowValue("MG_CRM_Product")
                                Else
                                    .MG_CRM_Product = String.Empty
                                End If

                            End With

                            ' Detail lines are added in ItemNo order, which follows the column's
                            ' data type when sorting.
                            For Each childRow As DataRow In dtOrderD.Select("", "ItemNo")
                                Dim det1 As New SmartPosO2OAPI_CustomerMagentoOrder_DocumentDetails
                                With det1
                                    .AcMagentoOrderDID = childRow("AcMagentoOrderDID")
                                    .AcMagentoOrderMID = childRow("AcMagentoOrderMID")
                                    .AcMagentoStoreID = childRow("AcMagentoStoreID")
                                    .AcCompanyID = childRow("AcCompanyID")
                                    .AcStockID = childRow("AcStockID")
                                    .AcStockUOMID = childRow("AcStockUOMID")
                                    .MG_Order_ID = childRow("MG_Order_ID")
                                    .ItemNo = childRow("ItemNo")
                                    .MG_Amount_Refunded = childRow("MG_Amount_Refunded")
                                    .MG_Applied_Rule_IDs = childRow("MG_Applied_Rule_IDs")
                                    .MG_Base_Amount_Refunded = childRow("MG_Base_Amount_Refunded")
                                    .MG_Base_Discount_Amount = childRow("MG_Base_Discount_Amount")
                                    .MG_Base_Discount_Invoiced = childRow("MG_Base_Discount_Invoiced")
                                    .MG_Base_Discount_Tax_Compensation_Amount = childRow("MG_Base_Discount_Tax_Compensation_Amount")
                                    .MG_Base_Original_Price = childRow("MG_Base_Original_Price")
                                    .MG_Base_Price = childRow("MG_Base_Price")
                                    .MG_Base_Price_Incl_Tax = childRow("MG_Base_Price_Incl_Tax")
                                    .MG_Base_Row_Invoiced = childRow("MG_Base_Row_Invoiced")
                                    .MG_Base_Row_Total = childRow("MG_Base_Row_Total")
                                    .MG_Base_Row_Total_Incl_Tax = childRow("MG_Base_Row_Total_Incl_Tax")
                                    .MG_Base_Tax_Amount = childRow("MG_Base_Tax_Amount")
                                    .MG_Base_Tax_Invoiced = childRow("MG_Base_Tax_Invoiced")
                                    .MG_Created_At = childRow("MG_Created_At")
                                    .MG_Discount_Amount = childRow("MG_Discount_Amount")
                                    .MG_Discount_Invoiced = childRow("MG_Discount_Invoiced")
                                    .MG_Discount_Percent = childRow("MG_Discount_Percent")
                                    .MG_Free_Shipping = childRow("MG_Free_Shipping")
                                    .MG_Discount_Tax_Compensation_Amount = childRow("MG_Discount_Tax_Compensation_Amount")
                                    .MG_Discount_Tax_Compensation_Canceled = childRow("MG_Discount_Tax_Compensation_Canceled")
                                    .MG_Is_Qty_Decimal = childRow("MG_Is_Qty_Decimal")
                                    .MG_Is_Virtual = childRow("MG_Is_Virtual")
                                    .MG_Item_ID = childRow("MG_Item_ID")
                                    .MG_Name = childRow("MG_Name")
                                    .MG_No_Discount = childRow("MG_No_Discount")
                                    .MG_Original_Price = childRow("MG_Original_Price")
                                    .MG_Price = childRow("MG_Price")
                                    .MG_Price_Incl_Tax = childRow("MG_Price_Incl_Tax")
                                    .MG_Product_ID = childRow("MG_Product_ID")
                                    .MG_Product_Type = childRow("MG_Product_Type")
                                    .MG_Qty_Canceled = childRow("MG_Qty_Canceled")
                                    .MG_Qty_Invoiced = childRow("MG_Qty_Invoiced")
                                    .MG_Qty_Ordered = childRow("MG_Qty_Ordered")
                                    .MG_Qty_Refunded = childRow("MG_Qty_Refunded")
                                    .MG_Qty_Shipped = childRow("MG_Qty_Shipped")
                                    .MG_Quote_Item_ID = childRow("MG_Quote_Item_ID")
                                    .MG_Row_Invoiced = childRow("MG_Row_Invoiced")
                                    .MG_Row_Total = childRow("MG_Row_Total")
                                    .MG_Row_Total_Incl_Tax = childRow("MG_Row_Total_Incl_Tax")
                                    .MG_Row_Weight = childRow("MG_Row_Weight")
                                    .MG_SKU = childRow("MG_SKU")
                                    .MG_Store_ID = childRow("MG_Store_ID")
                                    .MG_Tax_Amount = childRow("MG_Tax_Amount")
                                    .MG_Tax_Canceled = childRow("MG_Tax_Canceled")
                                    ' MG_Tax_Invoiced is the only detail column with a NULL
                                    ' fallback. A NULL becomes decimal zero, while other NULL
                                    ' columns get no such check.
                                    If IsDBNull(childRow("MG_Tax_Invoiced")) = False Then
                                        .MG_Tax_Invoiced = childRow("MG_Tax_Invoiced")
                                    Else
                                        .MG_Tax_Invoiced = 0D
                                    End If

                                    .MG_Tax_Percent = childRow("MG_Tax_Percent")
                                    .MG_Updated_At = childRow("MG_Updated_At")
                                    .MG_Weight = childRow("MG_Weight")
                                    .CreateBy = childRow("CreateBy")
                                    .CreateDate = childRow("CreateDate")
                                    .EditBy = childRow("EditBy")
                                    .EditDate = childRow("EditDate")
                                    .Stamp = childRow("Stamp")
                                End With
                                custMOrder.DocumentDetails.Add(det1)
                            Next

                            ' Voucher rows come from the second table, also in ItemNo order, and
                            ' each becomes one DocumentVouchers entry.
                            For Each childRow As DataRow In dtOrderT.Select("", "ItemNo")
                                Dim det2 As New SmartPosO2OAPI_CustomerMagentoOrder_DocumentVouchers
                                With det2
                                    .AcMagentoOrderVoucherID = childRow("AcMagentoOrderVoucherID")
                                    .AcMagentoStoreID = childRow("AcMagentoStoreID")
                                    .AcCompanyID = childRow("AcCompanyID")
                                    .MG_Order_ID = childRow("MG_Order_ID")
                                    .ItemNo = childRow("ItemNo")
                                    .MG_Voucher_ID = childRow("MG_Voucher_ID")
                                    .MG_Voucher_Code = childRow("MG_Voucher_Code")
                                    .MG_Voucher_Amount = childRow("MG_Voucher_Amount")
                                    .MG_Voucher_ApprovalNo = childRow("MG_Voucher_ApprovalNo")
                                    .AcStockID = childRow("AcStockID")
                                    .AcStockUOMID = childRow("AcStockUOMID")
                                    .BonusBuyNumber = childRow("BonusBuyNumber")
                                    .CreateBy = childRow("CreateBy")
                                    .CreateDate = childRow("CreateDate")
                                    .EditBy = childRow("EditBy")
                                    .EditDate = childRow("EditDate")
                                    .Stamp = childRow("Stamp")
                                End With
                                custMOrder.DocumentVouchers.Add(det2)
                            Next

                            ' The header is attached after both lists are filled, which completes
                            ' the order before it is wrapped in the request.
                            custMOrder.DocumentHeader = custMOrderHeader

                            custMorderData.CustomerMagentoOrder = custMOrder

                            ' The POS endpoint is taken from the header row itself. Each order
                            ' goes to the URL and key stored for its own row, so orders in one run
                            ' can reach different stores.
                            Dim posAPIStore As New SmartPosO2OAPIStoreMagento
                            posAPIStore.AcLocationID = rowValue("AcLocationID")
                            ' StoreLocationID is the order's pickup store ID, while AcLocationID
                            ' is the header location.
                            posAPIStore.StoreLocationID = rowValue("MG_Ext_Pickup_Store_ID")
                            posAPIStore.PosAPIUrl = rowValue("PosAPIUrl")
                            posAPIStore.PosAPIKey = rowValue("PosAPIKey")

                            ' A new POS manager is made for each order, bound to that order's
                            ' store settings.
                            Dim myPos As New SmartPosO2OAPIManager(posAPIStore)

                            Dim respCode As String = String.Empty
                            Dim respDesc As String = String.Empty
                            ' proceedPost stays False unless one of the two calls returns True. An
                            ' Operation other than exactly "NEW" or "CANCEL", such as "new" in
                            ' lower case, calls nothing and is saved as FAILED with an empty
                            ' response text.
                            Dim proceedPost As Boolean = False
                            Dim snapshotHDR As String = String.Empty

                            With myPos
                                ' String.Equals compares ordinally and is case-sensitive, so only
                                ' the exact upper-case values pick a call.
                                If strSalesMID.Equals("NEW") Then
                                    proceedPost = .DoMagentoOrderAPI_CreateMagentoOrder(custMorderData, respCode, respDesc, snapshotHDR)
                                ElseIf strSalesMID.Equals("CANCEL") Then
                                    proceedPost = .DoMagentoOrderAPI_CancelMagentoOrder(custMorderData, respCode, respDesc, snapshotHDR)
                                End If


                            End With

                            ' The same identifier text is used as the log text in the status save
                            ' and as the detail in the task log.
                            Dim LogMessage As String = String.Format("Location:{0};Date:{1};Order ID:{2};Order Number:{3}", strLocationID, dteOrderDate.ToString("yyyy-MM-dd"), strMGOrderID, strMGIncrementID)

                            ' The outcome comes only from the call's Boolean result. respDesc and
                            ' snapshotHDR are stored whichever way it goes.
                            If proceedPost Then
                                myProcess.DoSaveToDatabase_Update_Magento_Sales_Push_To_POS_Sync_Status(strReference,
                                                                                                    Now,
                                                                                                    SyncStartDate,
                                                                                                    Now,
                                                                                                    "SUCCESS",
                                                                                                    LogMessage, SyncTriggerMethod.ToString, SyncBy,
                                                                                                    respDesc, snapshotHDR)
                                ' The task log for the POS push is keyed by strReference, with the
                                ' counts 1, 1, 0 on success.
                                AddToTaskLog(strTrxStartDateTime, intRecordCount, strReference, 1, 1, 0, LogMessage, respDesc)
                                DoAddLog(String.Format("  Successfully pushed to POS: {0}", strMGIncrementID))
                            Else
                                ' The failure save has the same arguments as the success save
                                ' except for the status text.
                                myProcess.DoSaveToDatabase_Update_Magento_Sales_Push_To_POS_Sync_Status(strReference,
                                                                                                    Now,
                                                                                                    SyncStartDate,
                                                                                                    Now,
                                                                                                    "FAILED",
                                                                                                    LogMessage, SyncTriggerMethod.ToString, SyncBy,
                                                                                                    respDesc, snapshotHDR)
                                AddToTaskLog(strTrxStartDateTime, intRecordCount, strReference, 1, 0, 1, LogMessage, respDesc)
                                DoAddLog(String.Format("  Failed pushed to POS: {0}", strMGIncrementID))
                            End If

                        Catch ex As Exception
                            ' Only the run log and SyncErrorLog record this error. The loop goes
                            ' on with the next order.
                            DoAddLog(String.Format("Error:{0}", ex.Message))
                            Me.SyncErrorLog.AppendLine(lblProgress.Text)
                            Me.SyncErrorLog.AppendLine(String.Format("Error:{0}", ex.Message))
                        End Try

                    Else
                        ' No status is saved on this path, and the order is counted as failed only
                        ' in the task log.
                        DoAddLog(String.Format("Unable to retrieve Magento Order Details for Order Number: {0}", strMGIncrementID))
                        Me.SyncErrorLog.AppendLine(lblProgress.Text)
                        Me.SyncErrorLog.AppendLine("Unable to retrieve Magento Order Details.")
                        AddToTaskLog(strTrxStartDateTime, intRecordCount, strReference, 1, 0, 1, String.Format("Location:{0};Date:{1};Order ID:{2};Order Number:{3}", strLocationID, dteOrderDate.ToString("yyyy-MM-dd"), strMGOrderID, strMGIncrementID), "Unable to retrieve Magento Order Details.")
                    End If

                Next

                ' Reports completion after the loop even if some pushes failed.
                lblProgress.Text = "Process completed."
            Else

                ' Reached when the header call returns False. The error text it returned is
                ' appended after the fixed message.
                lblProgress.Text = "Process completed with errors."
                Me.SyncErrorLog.AppendLine("Unable to push Magento Order Header to POS.")
                Me.SyncErrorLog.AppendLine(strOrderMError)

                Application.DoEvents()

            End If

            Application.DoEvents()

        Catch ex As Exception
            ' Reached by any error outside the inner Try, including the details-table and
            ' OrderDate failures described above. The orders after the failing one are not pushed
            ' in this run.
            lblProgress.Text = "Process completed with errors."
            Me.SyncErrorLog.AppendLine(ex.Message)
            Me.SyncErrorLog.AppendLine(String.Format("Location ID: {0}", strLocationID))
            Application.DoEvents()
        End Try

    End Sub

End Class
