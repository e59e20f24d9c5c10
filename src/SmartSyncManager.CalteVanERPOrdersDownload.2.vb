' Downloads orders from the CalteVan ERP service for every store that is active and flagged for
' automatic download, and writes each order into the database through stored procedures. For each
' store, the code walks the date range in windows of up to 30 days and collects order summaries
' from SmartCalteVanERPHelper. It then fetches each order's full details through
' SmartCalteVanERPManager and upserts the order header, its product lines, serial numbers,
' promotions and vouchers. The pbarMaster and lblProgress properties must be set before the
' download runs, because it updates them throughout. Per-order errors are gathered into the
' returned text.
Imports DevExpress.Office.Utils
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet.Commands
Imports DevExpress.XtraWizard
Imports ValbeRo.CalteVanERP
Imports ValbeRo.CalteVanERP.POCO
Imports FlexCel.Report
Imports Newtonsoft.Json
Imports SmartAdminInterface

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Progress bar driven by the download: its Maximum is reset per store to that store's order
    ''' count, and Position follows the current order.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Label that shows the current store and the order counter during the download, and "Process
    ''' Completed" at the end.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

    ''' <summary>
    ''' Runs the whole download for all qualifying stores and returns one line per failed order, or
    ''' an empty string when no order failed. The order fetch and the inserts run on
    ''' paramConnection, so it must be usable for commands and not just for the adapter fill.
    ''' </summary>
    Public Function DoProcess_Download_CalteVanERP_Orders(ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim oConn As SqlClient.SqlConnection = paramConnection

        Dim dtNow As Date = Date.Now

        Dim dt As New DataTable
        ' Only rows with IsActive = 'Y', a non-null store ID and IsAutoDownloadOrders = 'Y' are
        ' processed; if none match, the store loop does nothing and only the final progress update
        ' runs.
        Using da As New SqlClient.SqlDataAdapter("SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND IsAutoDownloadOrders = 'Y'", oConn)
            da.Fill(dt)
            ' Lets the WinForms message loop run so the UI stays responsive during the long,
            ' synchronous job.
            Application.DoEvents()
        End Using

        Dim i As Integer = 0
        Dim packageResult As New System.Text.StringBuilder

        ' Walks the store rows by index; i is advanced only at the end of the body, after all of
        ' that store's orders have been handled.
        While i < dt.Rows.Count
            Dim dr As DataRow = dt.Rows(i)
            ' Wraps the store row; its ID, company ID and description are reused in every
            ' parameter set and progress message for this store.
            Dim oStore As New SmartCalteVanERPStore(dr)

            ' Negates the store's look-back setting to get a day offset; for example, a setting of
            ' 45 gives -45, so the range starts at midnight 45 days before today.
            Dim dayCount As Integer = Convert.ToInt32(dr("SGE_OrderDownloadFromDays") * -1)
            Dim dtStartRange As Date = Now.Date.AddDays(dayCount)

            Dim listResult As New List(Of GetOrderList_ResponseParam)

            ' The client both fetches order details and exposes the raw JSON of its last response;
            ' the helper is built on the same client so both share its store settings.
            Dim oClient As New SmartCalteVanERPManager(oStore, paramConnection)

            Dim oAPIHelper As New SmartCalteVanERPHelper(oClient)


            ' Splits the look-back period into consecutive windows so no single request spans more
            ' than 30 days. Example: start at midnight on day 0, so the first window ends at
            ' 23:59:59 on day 29 and the next one starts at midnight on day 30. The last window is
            ' clamped to dtNow, and the loop ends once the next start passes dtNow.
            While dtStartRange <= dtNow
                ' Despite its name, startRange is the exclusive end of the current window: 30 days
                ' after its start.
                Dim startRange As Date = dtStartRange.AddDays(30)
                Dim endRange As Date = startRange.AddSeconds(-1)

                ' Caps the final window at the time captured when the job began, so orders created
                ' during the run are not requested.
                If endRange > dtNow Then
                    endRange = dtNow
                End If
                Dim result = oAPIHelper.DownloadOrderbyDate(dtStartRange, endRange)


                listResult.AddRange(result)

                ' The next window starts one second after this one's end, so windows neither
                ' overlap nor leave gaps at one-second resolution.
                dtStartRange = endRange.AddSeconds(1)
            End While


            ' Totals the orders across all windows first so the progress bar maximum is known
            ' before any detail is fetched. Windows whose response is Nothing are skipped here and
            ' in the main loop, so the count matches the orders actually processed.
            Dim iOrderCount As Integer = 0
            Dim iCurrentOrderCount As Integer = 0
            For Each x_item In listResult
                If x_item.response IsNot Nothing Then
                    iOrderCount += x_item.response.order_list.Length
                End If
            Next

            pbarMaster.Properties.Maximum = iOrderCount

            ' Second pass over the same summaries, fetching and storing each order in turn.
            For Each x_item In listResult
                Dim response = x_item.response

                If response Is Nothing Then
                    Continue For
                End If

                For Each x In response.order_list
                    Dim orderid As Long = x.order_id

                    Dim orderDet As New GetOrderByID_ResponseParam
                    Dim JSONResult As String = String.Empty

                    ' The counter runs across all windows of the store, so the label reads, for
                    ' example, [3/120] for the third order of 120.
                    iCurrentOrderCount += 1
                    lblProgress.Text = String.Format("Downloading from CalteVan ERP [{0}] [{1}/{2}]...", oStore.AcCalteVanERPStoreDesc, iCurrentOrderCount.ToString, iOrderCount.ToString)
                    pbarMaster.Position = iCurrentOrderCount
                    Application.DoEvents()

                    ' Any error for one order, whether from the fetch or any insert, is noted in
                    ' the result and the loop moves on to the next order. Statements already run for that
                    ' order stay in the database, because each runs as its own command.
                    Try
                        ' The raw JSON is taken right after GetOrderByID, so LastResponseJson
                        ' holds this order's detail response; it stays empty when the client keeps
                        ' no debug info.
                        orderDet = oClient.GetOrderByID(orderid)
                        If Not oClient.RequestDebugInfo Is Nothing Then
                            JSONResult = oClient.RequestDebugInfo.LastResponseJson
                        End If

                        ' When no detail comes back, nothing is written for this order and no
                        ' error line is added.
                        If Not orderDet Is Nothing Then
                            Dim detResponse = orderDet.response

                            ' Builds the header upsert as a parameterised script; every named
                            ' parameter below is filled by SetParameter before
                            ' GenerateScript(False) produces the SQL text that is executed.
                            Dim oSql As New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderMAddNewUpdateExists @AcCalteVanERPOrderMID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s,@SGE_Order_ID#n, @SGE_Marketplace_Order_ID#s, @SGE_Currency#s, @SGE_Total_Amount#n, @SGE_Order_Status#s, @SGE_Channel_ID#s, @SGE_Channel_Type#s,@SGE_Channel_Name#s,@SGE_Channel_Country#s, @SGE_Shipping_Carrier#s, @SGE_Shipping_Tracking#s, @SGE_Payment_Method#s, @SGE_Shipping_Fee#n, @SGE_Comment#s, @SGE_Order_Time#t, @SGE_Buyer_Name#s, @SGE_RecipientAddress_Name#s, @SGE_RecipientAddress_Telephone#s, @SGE_RecipientAddress_Address1#s, @SGE_RecipientAddress_Address2#s, @SGE_RecipientAddress_City#s, @SGE_RecipientAddress_Postal_Code#s, @SGE_RecipientAddress_State#s, @SGE_RecipientAddress_Country#s, @SGE_RecipientAddress_Country_Code#s, @SGE_Invoice_No#s, @SGE_Tax#s, @OrderDate#d, @JSONResult#s, @UserID#s")

                            ' The header ID comes from the helper for this company, store and
                            ' order; the same strID is passed to the product and serial-number
                            ' rows so they link to this header.
                            Dim strID As String = oAPIHelper.GetCalteVanERPNewTransactionID(oStore.AcCompanyID, oStore.AcCalteVanERPStoreID, orderid, oConn)

                            oSql.SetParameter("AcCalteVanERPOrderMID", strID, True)
                            oSql.SetParameter("AcCalteVanERPStoreID", oStore.AcCalteVanERPStoreID, True)
                            oSql.SetParameter("AcCompanyID", oStore.AcCompanyID, True)
                            oSql.SetParameter("SGE_Order_ID", orderid)
                            oSql.SetParameter("SGE_Marketplace_Order_ID", detResponse.marketplace_order_id, True)
                            oSql.SetParameter("SGE_Currency", detResponse.currency, True)
                            oSql.SetParameter("SGE_Total_Amount", detResponse.total_amount, True)
                            oSql.SetParameter("SGE_Order_Status", detResponse.order_status, True)
                            ' Without channel data, empty strings are bound so every parameter in
                            ' the script still gets a value.
                            If Not detResponse.channel Is Nothing Then
                                oSql.SetParameter("SGE_Channel_ID", detResponse.channel.channel_id)
                                oSql.SetParameter("SGE_Channel_Type", detResponse.channel.channel_type, True)
                                oSql.SetParameter("SGE_Channel_Name", detResponse.channel.channel_name, True)
                                oSql.SetParameter("SGE_Channel_Country", detResponse.channel.channel_country, True)
                            Else
                                oSql.SetParameter("SGE_Channel_ID", String.Empty, True)
                                oSql.SetParameter("SGE_Channel_Type", String.Empty, True)
                                oSql.SetParameter("SGE_Channel_Name", String.Empty, True)
                                oSql.SetParameter("SGE_Channel_Country", String.Empty, True)
                            End If
                            oSql.SetParameter("SGE_Shipping_Carrier", detResponse.shipping_carrier, True)
                            oSql.SetParameter("SGE_Shipping_Tracking", detResponse.shipping_tracking, True)
                            oSql.SetParameter("SGE_Payment_Method", detResponse.payment_method, True)
                            oSql.SetParameter("SGE_Shipping_Fee", detResponse.shipping_fee, True)
                            oSql.SetParameter("SGE_Comment", detResponse.comment, True)
                            ' The order time defaults to 1970-01-01 when the service sends none or
                            ' sends text that IsDate rejects; otherwise the string is converted to
                            ' a Date by VB's implicit conversion.
                            Dim dtOrderTime As Date = New Date(1970, 1, 1)
                            If Not detResponse.order_time Is Nothing Then
                                If IsDate(detResponse.order_time) Then
                                    dtOrderTime = detResponse.order_time
                                End If
                            End If
                            oSql.SetParameter("SGE_Order_Time", dtOrderTime)
                            oSql.SetParameter("SGE_Buyer_Name", detResponse.buyer_name, True)

                            ' Like channel, a missing recipient address binds empty strings for
                            ' all nine address fields.
                            If Not detResponse.recipient_address Is Nothing Then
                                oSql.SetParameter("SGE_RecipientAddress_Name", detResponse.recipient_address.name, True)
                                oSql.SetParameter("SGE_RecipientAddress_Telephone", detResponse.recipient_address.telephone, True)
                                oSql.SetParameter("SGE_RecipientAddress_Address1", detResponse.recipient_address.address1, True)
                                oSql.SetParameter("SGE_RecipientAddress_Address2", detResponse.recipient_address.address2, True)
                                oSql.SetParameter("SGE_RecipientAddress_City", detResponse.recipient_address.city, True)
                                oSql.SetParameter("SGE_RecipientAddress_Postal_Code", detResponse.recipient_address.postal_code, True)
                                oSql.SetParameter("SGE_RecipientAddress_State", detResponse.recipient_address.state, True)
                                oSql.SetParameter("SGE_RecipientAddress_Country", detResponse.recipient_address.country, True)
                                oSql.SetParameter("SGE_RecipientAddress_Country_Code", detResponse.recipient_address.country_code, True)
                            Else
                                oSql.SetParameter("SGE_RecipientAddress_Name", String.Empty, True)
                                oSql.SetParameter("SGE_RecipientAddress_Telephone", String.Empty, True)
                                oSql.SetParameter("SGE_RecipientAddress_Address1", String.Empty, True)
                                oSql.SetParameter("SGE_RecipientAddress_Address2", String.Empty, True)
                                oSql.SetParameter("SGE_RecipientAddress_City", String.Empty, True)
                                oSql.SetParameter("SGE_RecipientAddress_Postal_Code", String.Empty, True)
                                oSql.SetParameter("SGE_RecipientAddress_State", String.Empty, True)
                                oSql.SetParameter("SGE_RecipientAddress_Country", String.Empty, True)
                                oSql.SetParameter("SGE_RecipientAddress_Country_Code", String.Empty, True)
                            End If

                            oSql.SetParameter("SGE_Invoice_No", detResponse.invoice_no, True)
                            oSql.SetParameter("SGE_Tax", detResponse.tax)
                            ' OrderDate keeps only the date part of the order time; for example, a
                            ' time of 14:35 on some day is stored as midnight of that day.
                            oSql.SetParameter("OrderDate", dtOrderTime.Date)

                            oSql.SetParameter("JSONResult", JSONResult, True)
                            ' Every row written by this job is tagged with the fixed user "SMART".
                            oSql.SetParameter("UserID", "SMART", True)

                            Dim oCmd As New SqlClient.SqlCommand(oSql.GenerateScript(False), paramConnection)
                            oCmd.CommandType = CommandType.Text
                            ' Allows each statement up to 600 seconds (10 minutes) before
                            ' SqlCommand times out.
                            oCmd.CommandTimeout = 600
                            oCmd.ExecuteNonQuery()


                            ' Product lines are numbered 1, 2, 3 in response order; the
                            ' serial-number rows reuse the current number so they attach to their
                            ' product line.
                            Dim idx As Integer = 1
                            For Each detProd In detResponse.products
                                ' Builds the upsert for one product line, keyed by the header ID,
                                ' store, company, order ID and line number.
                                Dim oSqlDet As New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderDAddNewUpdateExists @AcCalteVanERPOrderMID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s, @SGE_Order_ID#n, @ItemNo#n, @SGE_Product_Name#s, @SGE_Product_SKU#s, @SGE_Quantity_Purchased#n, @SGE_Price#n, @SGE_Total#n, @SGE_Item_ID#n, @SGE_iSKU#s, @SGE_Warehouse_ID#n, @SGE_Warehouse_Name#s, @SGE_Is_Kit#s, @UserID#s")

                                oSqlDet.SetParameter("AcCalteVanERPOrderMID", strID, True)
                                oSqlDet.SetParameter("AcCalteVanERPStoreID", oStore.AcCalteVanERPStoreID, True)
                                oSqlDet.SetParameter("AcCompanyID", oStore.AcCompanyID, True)
                                oSqlDet.SetParameter("SGE_Order_ID", orderid)
                                oSqlDet.SetParameter("ItemNo", idx)
                                oSqlDet.SetParameter("SGE_Product_Name", detProd.product_name, True)
                                oSqlDet.SetParameter("SGE_Product_SKU", detProd.product_sku, True)
                                oSqlDet.SetParameter("SGE_Quantity_Purchased", detProd.quantity_purchased)
                                oSqlDet.SetParameter("SGE_Price", detProd.price, True)
                                oSqlDet.SetParameter("SGE_Total", detProd.total, True)

                                oSqlDet.SetParameter("SGE_Item_ID", detProd.item_id)
                                oSqlDet.SetParameter("SGE_iSKU", detProd.isku, True)
                                If Not detProd.warehouse Is Nothing Then
                                    oSqlDet.SetParameter("SGE_Warehouse_ID", detProd.warehouse.warehouse_id)
                                    oSqlDet.SetParameter("SGE_Warehouse_Name", detProd.warehouse.warehouse_name, True)
                                Else
                                    oSqlDet.SetParameter("SGE_Warehouse_ID", 0)
                                    oSqlDet.SetParameter("SGE_Warehouse_Name", String.Empty, True)
                                End If
                                ' The kit flag becomes Y only for "YES" in any letter case, such
                                ' as "yes" or "Yes"; any other value, including "no", is stored as
                                ' N.
                                If detProd.is_kit.ToUpper = "YES" Then
                                    oSqlDet.SetParameter("SGE_Is_Kit", "Y", True)
                                Else
                                    oSqlDet.SetParameter("SGE_Is_Kit", "N", True)
                                End If

                                oSqlDet.SetParameter("UserID", "SMART", True)
                                Dim oCmdDt As New SqlClient.SqlCommand(oSqlDet.GenerateScript(False), paramConnection)
                                oCmdDt.CommandType = CommandType.Text
                                oCmdDt.CommandTimeout = 600
                                oCmdDt.ExecuteNonQuery()

                                ' Serial numbers are optional per product; each one is written
                                ' with a newly generated GUID as its row ID and with the parent
                                ' product's line number.
                                If Not detProd.product_serial_number Is Nothing Then
                                    For Each detSrlNo In detProd.product_serial_number
                                        Dim oSqlSrlNo = New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderProductSerialNumberAddNewUpdateExists @AcCalteVanERPOrderSerialNoID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s, @AcCalteVanERPOrderMID#s, @SGE_Order_ID#n, @SGE_Item_ID#n, @SGE_Item_Parent_ID#n, @SGE_Serial_Number#s, @ItemNo#n, @UserID#s")

                                        With oSqlSrlNo
                                            .SetParameter("AcCalteVanERPOrderSerialNoID", Guid.NewGuid.ToString, True)
                                            .SetParameter("AcCalteVanERPStoreID", oStore.AcCalteVanERPStoreID, True)
                                            .SetParameter("AcCompanyID", oStore.AcCompanyID, True)
                                            .SetParameter("AcCalteVanERPOrderMID", strID, True)
                                            .SetParameter("SGE_Order_ID", orderid)
                                            .SetParameter("SGE_Item_ID", detSrlNo.item_id)
                                            .SetParameter("SGE_Item_Parent_ID", detSrlNo.item_parent_id)
                                            .SetParameter("SGE_Serial_Number", detSrlNo.serial_number, True)
                                            .SetParameter("ItemNo", idx)
                                            .SetParameter("UserID", "SMART", True)
                                            Dim oCmdSrlNo As New SqlClient.SqlCommand(oSqlSrlNo.GenerateScript(False), paramConnection)
                                            oCmdSrlNo.CommandType = CommandType.Text
                                            oCmdSrlNo.CommandTimeout = 600
                                            oCmdSrlNo.ExecuteNonQuery()
                                        End With
                                    Next
                                End If
                                ' Advanced only after the product and all of its serial numbers
                                ' are written, so the serial rows above carry the right line
                                ' number.
                                idx = idx + 1
                            Next

                            If Not detResponse.promotion_info Is Nothing Then
                                ' Promotions restart numbering at 1, independent of the product
                                ' line numbers.
                                idx = 1
                                For Each detPromoInfo In detResponse.promotion_info
                                    'This block of code is to insert promotion information to table AcCalteVanERPOrderPromotion
                                    Dim oSqlDet As New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderPromotionAddNewUpdateExists @AcCalteVanERPOrderPromotionID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s, @SGE_Order_ID#n, @SGE_Code#s, @SGE_Title#s, @SGE_Total#n, @UserID#s, @ItemNo#n")

                                    ' Each promotion row gets a new GUID as its ID, and its ItemNo
                                    ' follows the promotion's position in the list.
                                    oSqlDet.SetParameter("AcCalteVanERPOrderPromotionID", Guid.NewGuid.ToString, True)
                                    oSqlDet.SetParameter("AcCalteVanERPStoreID", oStore.AcCalteVanERPStoreID, True)
                                    oSqlDet.SetParameter("AcCompanyID", oStore.AcCompanyID, True)
                                    oSqlDet.SetParameter("SGE_Order_ID", orderid)
                                    oSqlDet.SetParameter("SGE_Code", detPromoInfo.code, True)
                                    oSqlDet.SetParameter("SGE_Title", detPromoInfo.title, True)
                                    oSqlDet.SetParameter("SGE_Total", detPromoInfo.total)
                                    oSqlDet.SetParameter("UserID", "SMART", True)
                                    oSqlDet.SetParameter("ItemNo", idx)
                                    Dim oCmdDt As New SqlClient.SqlCommand(oSqlDet.GenerateScript(False), paramConnection)
                                    oCmdDt.CommandType = CommandType.Text
                                    oCmdDt.CommandTimeout = 600
                                    oCmdDt.ExecuteNonQuery()
                                    idx = idx + 1
                                Next
                            End If

                            ' Voucher rows carry no line number; each gets a new GUID and is tied
                            ' to the order only through the store, company and order ID.
                            If Not detResponse.voucher_orders Is Nothing Then
                                For Each detVoucherOrder In detResponse.voucher_orders
                                    Dim oSqlVoucherOrder = New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderVoucherAddNewUpdateExists @AcCalteVanERPOrderVoucherID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s, @SGE_Order_ID#n, @SGE_Discount_Amount#n, @SGE_Voucher_Code#s, @UserID#s")

                                    With oSqlVoucherOrder
                                        .SetParameter("AcCalteVanERPOrderVoucherID", Guid.NewGuid.ToString, True)
                                        .SetParameter("AcCalteVanERPStoreID", oStore.AcCalteVanERPStoreID, True)
                                        .SetParameter("AcCompanyID", oStore.AcCompanyID, True)
                                        .SetParameter("SGE_Order_ID", orderid)
                                        .SetParameter("SGE_Discount_Amount", detVoucherOrder.discount_amount)
                                        .SetParameter("SGE_Voucher_Code", detVoucherOrder.voucher_code, True)
                                        .SetParameter("UserID", "SMART", True)
                                        Dim oCmdDt As New SqlClient.SqlCommand(oSqlVoucherOrder.GenerateScript(False), paramConnection)
                                        oCmdDt.CommandType = CommandType.Text
                                        oCmdDt.CommandTimeout = 600
                                        oCmdDt.ExecuteNonQuery()
                                    End With
                                Next
                            End If

                            detResponse = Nothing
                        End If

                    Catch ex As Exception
                        ' Records the failure as a line such as "[Store A] Order 123: message" and
                        ' continues with the next order; what was already written for the order is
                        ' kept.
                        packageResult.AppendLine(String.Format("[{0}] Order {1}: {2}", oStore.AcCalteVanERPStoreDesc, orderid, ex.Message))
                    End Try
                Next
            Next

            ' Moves to the next store once all of this store's windows and orders are done.
            i = i + 1
        End While

        ' After the last store, the bar is set to a full 100/100 no matter how many orders were
        ' processed.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        ' Returns the accumulated error lines; the caller can treat an empty result as every order
        ' stored without error.
        Return packageResult.ToString
    End Function


End Class
