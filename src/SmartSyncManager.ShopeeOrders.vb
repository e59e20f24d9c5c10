' Downloads Shopee orders for every active store that is flagged for automatic download, saving
' each order's escrow (payment) breakdown and then its order detail to the database while updating
' a progress bar and label on the form. For each store, a manager with a fresh access token is
' built first. Orders logged earlier in AcShopeeOrderErrorLog are retried through
' DoRedownloadOrders, and then the orders in the store's date window are fetched in batches. For
' each order, the escrow detail is written as one master row plus one row per item, the tracking
' number is requested, and the order detail is fetched and handed to the helper to save.
' Order-detail failures other than 403 are recorded through DoAddToShopeeOrderErrorLog, which
' feeds the retry step, and messages from several kinds of failure are gathered into the returned
' string.
Imports System.Net
Imports System.Security.Cryptography
Imports DevExpress.XtraBars
Imports ValbeRo.SmartShopee.V2
Imports ValbeRo.SmartShopee.V2.POCO
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports ValbeRo.SmartOnlineException
Imports SmartAccLibrary

Partial Public Class SmartSyncManager



#Region "Download from Shopee"
    ''' <summary>
    ''' Walks the store table one row at a time. The counter i serves as the row index and also as
    ''' the "[x/y]" store position in the progress text. The connection must already be open before
    ''' the escrow commands run, because SqlCommand.ExecuteNonQuery does not open it;
    ''' SqlDataAdapter.Fill would open and close a closed connection by itself. Only
    ''' ShopeeV2OPAPI_WebException is caught anywhere below. Any other exception, such as a
    ''' SqlException from a stored procedure, leaves the function and skips the remaining stores.
    ''' </summary>
    Public Function DoProcess_Download_Shopee_Orders(paramConnection As SqlClient.SqlConnection) As String
        Dim myConnection As SqlConnection = paramConnection

        ' This end of the window is fixed once, before the loop, at today 23:59:59 local time.
        ' Every store therefore shares the same end, even if the run crosses midnight.
        Dim OrderToDate As New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)

        Dim mySQL As New StringBuilder
        Dim dtTable As New DataTable
        Dim dtMainTable As New DataTable

        ' Only rows with IsActive 'Y', IsAutoDownloadOrders 'Y' and a non-null store ID are
        ' loaded. When none match, the loop is skipped, the bar is set to full and an empty string
        ' is returned.
        Using MainAdapter As New SqlClient.SqlDataAdapter("SELECT * FROM AcShopeeStore WHERE IsActive = 'Y' AND AcShopeeStoreID IS NOT NULL AND IsAutoDownloadOrders = 'Y'", myConnection)
            MainAdapter.Fill(dtMainTable)
            ' DoEvents lets the form process pending messages between blocking database and
            ' network calls, so the label and bar can repaint during the run.
            Application.DoEvents()
        End Using

        Dim i As Integer = 0

        Dim myErrorBuilder As New StringBuilder

        ' Loop through all Shopee Stores that are active 
        '     under given AcCompanyID
        Do While (i < dtMainTable.Rows.Count)
            Dim MyRow As DataRow

            MyRow = dtMainTable.Rows(i)

            ' The store object is built from the whole row and supplies the API URL, partner
            ' credentials, shop ID, store ID and description used below.
            Dim MyStore As New SmartShopeeOPStoreV2(MyRow)

            Dim FromDate As Date
            ' The window starts at midnight of today minus SHP_OrderDownloadFromDays. The column
            ' value is multiplied by -1 before the Int32 conversion. For example, a value of 7 on
            ' a run dated the 20th gives a window from the 13th 00:00:00 to the 20th 23:59:59.
            FromDate = Now.Date.AddDays(Convert.ToInt32(MyRow("SHP_OrderDownloadFromDays") * -1))

            ' One manager is created per store, with a new access token. The error-log retry and
            ' the date-range download below both use it, so it must exist before either runs. This
            ' call sits outside the Try block, so any exception it raises ends the whole function.
            Dim myManager As SmartShopeeOPManagerV2 = SmartShopeeOPManagerV2Factory.GetInstance().GetManagerWithNewAccessToken(
                myConnection,
                MyStore.ShopeeAPIURL,
                MyStore.ShopeePartnerID,
                MyStore.ShopeePartnerKey,
                MyStore.ShopeeShopID)

            Dim myOrders As New List(Of Order_GetOrderList_Response)
            ' The helper is shared by the retry step and the main loop. It fetches the order
            ' batches and the order details and saves each order.
            Dim myHelper As New SmartShopeeOPHelperV2

            ' Shopee: Let's try the separate process for MISSING orders. 
            '           Un-cancelled orders that could NOT get downloaded
            '           up until this point for some reason. An example would
            '           be that that specific order got so many fail attempts
            '           that a manual re-try will be needed. That's something this
            '           module will take care of! 
            '           WHAT: Re-Download all AcShopeeOrderErrorLog orders now! 
            DoRedownloadOrders(MyStore, MyRow("AcCompanyID").ToString, myManager, myHelper, myConnection)

            ' This Try covers the range fetch and the per-order work. A Shopee web error that
            ' escapes here skips the rest of this store's orders, but control still reaches the
            ' counter increment and moves on to the next store.
            Try
                ' The result is a list of batch responses, each with its own order_list. The two
                ' nested loops below flatten the batches into single orders.
                myOrders = myHelper.GetAllShopeeOrdersByDate(myManager, FromDate, OrderToDate)

                Dim TotalCount As Integer = 0
                For Each RespOrder As Order_GetOrderList_Response In myOrders
                    ' The maximum of the bar is the total number of orders across all batches. For
                    ' example, batches of 100 and 37 orders give a maximum of 137.
                    TotalCount += RespOrder.response.order_list.Length()
                Next

                pbarMaster.Properties.Maximum = TotalCount
                ' CntOrders keeps counting across batches, so after the last order of the last
                ' batch the position equals the maximum.
                Dim CntOrders As Integer = 0

                ' Loop Shopee orders that are fit for storing
                For Each OrderList As Order_GetOrderList_Response In myOrders
                    For Each myOrder As Order_GetOrderList_Response.Order_List In OrderList.response.order_list
                        Dim OrderSn As String = myOrder.order_sn

                        CntOrders += 1
                        pbarMaster.Position = CntOrders

                        ' The label shows the store description, the 1-based store position among
                        ' the loaded rows and the running order count, for example "[2/3], Orders
                        ' 15/137".
                        lblProgress.Text = String.Format("Downloading from Shopee [{0}] [{1}/{2}], Orders {3}/{4}...", MyStore.ACShopeeStoreDesc, (i + 1).ToString, dtMainTable.Rows.Count.ToString, CntOrders.ToString, TotalCount.ToString)
                        Application.DoEvents()

                        Dim ShopeeEscrowOrderDetail As Payment_GetEscrowDetail_Response
                        ' This stays 0 when the escrow call fails or returns no payload. That 0 is
                        ' the fee later passed to DoSaveShopeeOrderByOrderID for this order.
                        Dim My_SHP_Buyer_Paid_Shipping_Fee As Decimal = 0

                        Try
                            ShopeeEscrowOrderDetail = myManager.Payment_GetEscrowDetail(OrderSn)
                            ' When there is no response payload, no escrow rows are written, but
                            ' the tracking number and order detail are still requested.
                            If ShopeeEscrowOrderDetail.response IsNot Nothing Then
                                Dim myEscrowOrderIncome As Payment_GetEscrowDetail_Response.Order_Income = ShopeeEscrowOrderDetail.response.order_income

                                ' This is read right after Payment_GetEscrowDetail and before any
                                ' other API call for this order. It is then stored as
                                ' SHP_JsonResult.
                                Dim ReturnString As String = Shopee_WebRequestInfo_Container.GetInstance().ResponseBody
                                My_SHP_Buyer_Paid_Shipping_Fee = myEscrowOrderIncome.buyer_paid_shipping_fee

                                ' A new GUID is generated for every download of an order. Each
                                ' item row below is sent with this same value, which ties it to
                                ' the master row.
                                Dim EscrowMID As String = Guid.NewGuid.ToString

                                Dim mySHP_Final_Product_Protection = myEscrowOrderIncome.final_product_protection

                                ' The 600-second timeout applies to this single procedure call.
                                ' Each call creates its own command on the shared connection.
                                Dim myCMD As New SqlCommand("pfMarketplaceShopeeEscrowMAddNewUpdateExists", myConnection)
                                myCMD.CommandType = CommandType.StoredProcedure
                                myCMD.CommandTimeout = 600
                                With myCMD.Parameters

                                    'Shopee Escrow Master Table: AcShopeeEscrowMID
                                    .AddWithValue("AcShopeeEscrowMID", EscrowMID)

                                    '	AcShopeeStoreID
                                    .AddWithValue("AcShopeeStoreID", MyStore.AcShopeeStoreID)
                                    '	AcCompanyID
                                    .AddWithValue("AcCompanyID", MyRow("AcCompanyID").ToString)
                                    '	SHP_OrderSN
                                    .AddWithValue("SHP_OrderSN", myOrder.order_sn)
                                    '	SHP_Country
                                    .AddWithValue("SHP_Country", String.Empty)
                                    '	SHP_Local_Currency
                                    .AddWithValue("SHP_Local_Currency", String.Empty)

                                    'SHP_Total_Amount
                                    If myEscrowOrderIncome.buyer_total_amount > 0 Then
                                        ' SHP_Total_Amount holds buyer_total_amount only when
                                        ' it is above 0. In every other case 0 is stored.
                                        .AddWithValue("SHP_Total_Amount", myEscrowOrderIncome.buyer_total_amount)
                                    Else
                                        .AddWithValue("SHP_Total_Amount", 0)
                                    End If

                                    'SHP_Coin
                                    .AddWithValue("SHP_Coin", ConvertToPositiveOrZero(ShopeeEscrowOrderDetail.response.buyer_payment_info.shopee_coins_redeemed))
                                    '	SHP_Voucher
                                    .AddWithValue("SHP_Voucher", ConvertToPositiveOrZero(ShopeeEscrowOrderDetail.response.buyer_payment_info.shopee_voucher))
                                    '	SHP_Voucher_Seller
                                    .AddWithValue("SHP_Voucher_Seller", ConvertToPositiveOrZero(ShopeeEscrowOrderDetail.response.buyer_payment_info.seller_voucher))
                                    '	SHP_Seller_Rebate
                                    .AddWithValue("SHP_Seller_Rebate", 0)
                                    '	SHP_Actual_Shipping_Cost
                                    If myEscrowOrderIncome.actual_shipping_fee > 0 Then
                                        ' This uses the same clamp as the total amount. A fee of
                                        ' -3.50 or 0 is sent as 0, and the same pattern repeats
                                        ' for the other income fields down to the SST amount.
                                        .AddWithValue("SHP_Actual_Shipping_Cost", myEscrowOrderIncome.actual_shipping_fee)
                                    Else
                                        .AddWithValue("SHP_Actual_Shipping_Cost", 0)
                                    End If
                                    '	SHP_Shipping_Fee_Rebate
                                    If myEscrowOrderIncome.shopee_shipping_rebate > 0 Then
                                        .AddWithValue("SHP_Shipping_Fee_Rebate", myEscrowOrderIncome.shopee_shipping_rebate)
                                    Else
                                        .AddWithValue("SHP_Shipping_Fee_Rebate", 0)
                                    End If
                                    '	SHP_Commission_Fee
                                    If myEscrowOrderIncome.commission_fee > 0 Then
                                        .AddWithValue("SHP_Commission_Fee", myEscrowOrderIncome.commission_fee)
                                    Else
                                        .AddWithValue("SHP_Commission_Fee", 0)
                                    End If
                                    '	SHP_Voucher_Code
                                    Dim myVoucherCodes As New StringBuilder
                                    Dim myVoucherCode As String
                                    ' AppendLine adds a line break after every code, so ["A","B"]
                                    ' becomes "A", line break, "B", line break. An empty array
                                    ' gives an empty string.
                                    For Each myVoucherCode In myEscrowOrderIncome.seller_voucher_code
                                        myVoucherCodes.AppendLine(myVoucherCode)
                                    Next
                                    ' The joined text, including its trailing line break, is sent
                                    ' as a single parameter value.
                                    .AddWithValue("SHP_Voucher_Code", myVoucherCodes.ToString)
                                    '	SHP_Voucher_Name
                                    .AddWithValue("SHP_Voucher_Name", String.Empty)
                                    '	SHP_Escrow_Amount
                                    If myEscrowOrderIncome.escrow_amount > 0 Then
                                        .AddWithValue("SHP_Escrow_Amount", myEscrowOrderIncome.escrow_amount)
                                    Else
                                        .AddWithValue("SHP_Escrow_Amount", 0)
                                    End If
                                    '	SHP_Cross_Border_Tax
                                    If myEscrowOrderIncome.cross_border_tax > 0 Then
                                        .AddWithValue("SHP_Cross_Border_Tax", myEscrowOrderIncome.cross_border_tax)
                                    Else
                                        .AddWithValue("SHP_Cross_Border_Tax", 0)
                                    End If
                                    '	SHP_CreditCard_Transaction_Fee
                                    If myEscrowOrderIncome.buyer_transaction_fee > 0 Then
                                        .AddWithValue("SHP_CreditCard_Transaction_Fee", myEscrowOrderIncome.buyer_transaction_fee)
                                    Else
                                        .AddWithValue("SHP_CreditCard_Transaction_Fee", 0)
                                    End If

                                    'SHP_Service_Fee
                                    If myEscrowOrderIncome.service_fee > 0 Then
                                        .AddWithValue("SHP_Service_Fee", myEscrowOrderIncome.service_fee)
                                    Else
                                        .AddWithValue("SHP_Service_Fee", 0)
                                    End If

                                    'SHP_Buyer_Shopee_Kredit
                                    If myEscrowOrderIncome.buyer_total_amount_pri > 0 Then
                                        ' The Shopee Kredit column is filled from
                                        ' buyer_total_amount_pri, clamped at zero like the other
                                        ' amounts.
                                        .AddWithValue("SHP_Buyer_Shopee_Kredit", myEscrowOrderIncome.buyer_total_amount_pri)
                                    Else
                                        .AddWithValue("SHP_Buyer_Shopee_Kredit", 0)
                                    End If

                                    'SHP_Seller_Coin_Cashback
                                    If myEscrowOrderIncome.seller_coin_cash_back > 0 Then
                                        .AddWithValue("SHP_Seller_Coin_Cashback", myEscrowOrderIncome.seller_coin_cash_back)
                                    Else
                                        .AddWithValue("SHP_Seller_Coin_Cashback", 0)
                                    End If

                                    'SHP_Final_Shipping_Fee
                                    If ShopeeEscrowOrderDetail.response.buyer_payment_info.shipping_fee > 0 Then
                                        ' The final shipping fee is read from buyer_payment_info,
                                        ' not from order_income, unlike most amounts in this
                                        ' command.
                                        .AddWithValue("SHP_Final_Shipping_Fee", ShopeeEscrowOrderDetail.response.buyer_payment_info.shipping_fee)
                                    Else
                                        .AddWithValue("SHP_Final_Shipping_Fee", 0)
                                    End If

                                    'SHP_Seller_Return_Refund_Amount
                                    If myEscrowOrderIncome.seller_return_refund > 0 Then
                                        .AddWithValue("SHP_Seller_Return_Refund_Amount", myEscrowOrderIncome.seller_return_refund)
                                    Else
                                        .AddWithValue("SHP_Seller_Return_Refund_Amount", 0)
                                    End If

                                    'SHP_CreditCard_Promotion
                                    If myEscrowOrderIncome.credit_card_promotion > 0 Then
                                        .AddWithValue("SHP_CreditCard_Promotion", myEscrowOrderIncome.credit_card_promotion)
                                    Else
                                        .AddWithValue("SHP_CreditCard_Promotion", 0)
                                    End If

                                    'SHP_IsCompleted
                                    .AddWithValue("SHP_IsCompleted", "N")

                                    'SHP_Shipping_Carrier
                                    .AddWithValue("SHP_Shipping_Carrier", String.Empty)

                                    'SHP_Escrow_Currency
                                    .AddWithValue("SHP_Escrow_Currency", 0)

                                    'SHP_Exchange_Rate
                                    If myEscrowOrderIncome.exchange_rate > 0 Then
                                        ' The exchange rate goes through the same clamp, so a
                                        ' missing or negative rate is stored as 0.
                                        .AddWithValue("SHP_Exchange_Rate", myEscrowOrderIncome.exchange_rate)
                                    Else
                                        .AddWithValue("SHP_Exchange_Rate", 0)
                                    End If

                                    'SHP_Escrow_Channel
                                    .AddWithValue("SHP_Escrow_Channel", 0)

                                    'SHP_Payee_ID
                                    .AddWithValue("SHP_Payee_ID", 0)

                                    'SHP_Bank_Name
                                    .AddWithValue("SHP_Bank_Name", String.Empty)

                                    'SHP_Bank_Account_Number
                                    .AddWithValue("SHP_Bank_Account_Number", 0)

                                    'SHP_Bank_Account_Country
                                    .AddWithValue("SHP_Bank_Account_Country", 0)

                                    'SHP_JsonResult
                                    .AddWithValue("SHP_JsonResult", ReturnString)

                                    'SHP_Final_Product_Protection
                                    If myEscrowOrderIncome.final_product_protection > 0 Then
                                        ' Product protection is read again from order_income here
                                        ' and goes through the same clamp.
                                        .AddWithValue("SHP_Final_Product_Protection", myEscrowOrderIncome.final_product_protection)
                                    Else
                                        .AddWithValue("SHP_Final_Product_Protection", 0)
                                    End If

                                    ' SHP_Insurance_Premium 
                                    .AddWithValue("SHP_Insurance_Premium", ConvertToPositiveOrZero(ShopeeEscrowOrderDetail.response.buyer_payment_info.insurance_premium))

                                    ' SHP_ShopeeVIP_Subtotal 
                                    .AddWithValue("SHP_ShopeeVIP_Subtotal", ConvertToPositiveOrZero(ShopeeEscrowOrderDetail.response.buyer_payment_info.shopeevip_subtotal))

                                    ' SHP_Import_Duty_Excise_Tax 
                                    .AddWithValue("SHP_Import_Duty_Excise_Tax", ConvertToPositiveOrZero(ShopeeEscrowOrderDetail.response.buyer_payment_info.import_duty_and_excise_tax))

                                    ' SHP_Shipping_Fee_Sst_Amount 
                                    If ShopeeEscrowOrderDetail.response.buyer_payment_info.shipping_fee_sst_amount > 0 Then
                                        ' The SST amount on shipping is taken from
                                        ' buyer_payment_info and clamped the same way.
                                        .AddWithValue("SHP_Shipping_Fee_Sst_Amount", ShopeeEscrowOrderDetail.response.buyer_payment_info.shipping_fee_sst_amount)
                                    Else
                                        .AddWithValue("SHP_Shipping_Fee_Sst_Amount", 0)
                                    End If

                                    'UserID
                                    .AddWithValue("UserID", "SMART")
                                End With
                                ' The master row is sent before any item row, so every item call
                                ' below carries the EscrowMID just written.
                                myCMD.ExecuteNonQuery()

                                '===========================
                                'detail
                                Dim ilNo As Integer = 1
                                ' This holds the activity ID of the last bundle item seen. It
                                ' stays 0 until the first BUNDLE_DEAL item appears.
                                Dim myBundlePromoID As UInt64 = 0
                                Dim BundleNo As Integer = 0

                                ' There is one stored-procedure call per escrow item, in the order
                                ' Shopee lists them. An empty item list leaves only the master
                                ' row.
                                For Each myEscrowOrderItem As Payment_GetEscrowDetail_Response.Item In myEscrowOrderIncome.items
                                    Dim myCMDD As New SqlCommand("pfMarketplaceShopeeEscrowDAddNewUpdateExists", myConnection)
                                    myCMDD.CommandType = CommandType.StoredProcedure
                                    myCMDD.CommandTimeout = 600
                                    With myCMDD.Parameters

                                        'Shopee Escrow Detail Table:
                                        '	AcShopeeEscrowDID
                                        .AddWithValue("AcShopeeEscrowDID", Guid.NewGuid.ToString)
                                        '	AcShopeeEscrowMID
                                        .AddWithValue("AcShopeeEscrowMID", EscrowMID)
                                        '	AcShopeeStoreID
                                        .AddWithValue("AcShopeeStoreID", MyStore.AcShopeeStoreID)
                                        '	AcCompanyID
                                        .AddWithValue("AcCompanyID", MyRow("AcCompanyID").ToString)

                                        'SHP_OrderSN
                                        .AddWithValue("SHP_OrderSN", myOrder.order_sn)

                                        'SHP_Item_ID
                                        .AddWithValue("SHP_Item_ID", Convert.ToInt64(myEscrowOrderItem.item_id))

                                        'SHP_Item_Name
                                        .AddWithValue("SHP_Item_Name", myEscrowOrderItem.item_name)

                                        'SHP_Item_SKU
                                        .AddWithValue("SHP_Item_SKU", myEscrowOrderItem.item_sku)

                                        'SHP_Variation_ID
                                        .AddWithValue("SHP_Variation_ID", Convert.ToInt64(myEscrowOrderItem.model_id))

                                        'SHP_Variation_Name
                                        .AddWithValue("SHP_Variation_Name", myEscrowOrderItem.model_name)

                                        'SHP_Variation_SKU
                                        .AddWithValue("SHP_Variation_SKU", myEscrowOrderItem.model_sku)

                                        'SHP_Quantity_Purchased
                                        If myEscrowOrderItem.quantity_purchased > 0 Then
                                            .AddWithValue("SHP_Quantity_Purchased", myEscrowOrderItem.quantity_purchased)
                                        Else
                                            .AddWithValue("SHP_Quantity_Purchased", 0)
                                        End If

                                        'SHP_Original_Price
                                        If myEscrowOrderItem.original_price > 0 Then
                                            .AddWithValue("SHP_Original_Price", myEscrowOrderItem.original_price)
                                        Else
                                            .AddWithValue("SHP_Original_Price", 0)
                                        End If

                                        'SHP_Discounted_Price
                                        If myEscrowOrderItem.discounted_price > 0 Then
                                            .AddWithValue("SHP_Discounted_Price", myEscrowOrderItem.discounted_price)
                                        Else
                                            .AddWithValue("SHP_Discounted_Price", 0)
                                        End If

                                        'SHP_Discount_From_Coin
                                        If myEscrowOrderItem.discount_from_coin > 0 Then
                                            .AddWithValue("SHP_Discount_From_Coin", myEscrowOrderItem.discount_from_coin)
                                        Else
                                            .AddWithValue("SHP_Discount_From_Coin", 0)
                                        End If

                                        'SHP_Discount_From_Voucher
                                        If myEscrowOrderItem.discount_from_voucher_shopee > 0 Then
                                            .AddWithValue("SHP_Discount_From_Voucher", myEscrowOrderItem.discount_from_voucher_shopee)
                                        Else
                                            .AddWithValue("SHP_Discount_From_Voucher", 0)
                                        End If

                                        'SHP_Discount_From_Voucher_Seller
                                        If myEscrowOrderItem.discount_from_voucher_seller > 0 Then
                                            .AddWithValue("SHP_Discount_From_Voucher_Seller", myEscrowOrderItem.discount_from_voucher_seller)
                                        Else
                                            .AddWithValue("SHP_Discount_From_Voucher_Seller", 0)
                                        End If

                                        'SHP_Seller_Rebate
                                        .AddWithValue("SHP_Seller_Rebate", 0)

                                        'SHP_Deal_Price
                                        If myEscrowOrderItem.discounted_price > 0 Then
                                            ' The deal price is filled from discounted_price, the
                                            ' same source as SHP_Discounted_Price above, so both
                                            ' columns receive equal values.
                                            .AddWithValue("SHP_Deal_Price", myEscrowOrderItem.discounted_price)
                                        Else
                                            .AddWithValue("SHP_Deal_Price", 0)
                                        End If

                                        'SHP_CreditCard_Promotion
                                        .AddWithValue("SHP_CreditCard_Promotion", 0)

                                        'SHP_IsAddOnDeal
                                        .AddWithValue("SHP_IsAddOnDeal", "N")

                                        'SHP_IsMainItem
                                        If myEscrowOrderItem.is_main_item Then
                                            .AddWithValue("SHP_IsMainItem", "Y")
                                        Else
                                            .AddWithValue("SHP_IsMainItem", "N")
                                        End If

                                        '	SHP_AddOnDeal_ID
                                        .AddWithValue("SHP_AddOnDeal_ID", 0)
                                        '	UserID
                                        .AddWithValue("UserID", "SMART")
                                        '	ItemNo
                                        .AddWithValue("ItemNo", ilNo)
                                        '	SHP_Activity_ID
                                        .AddWithValue("SHP_Activity_ID", Convert.ToInt64(myEscrowOrderItem.activity_id))
                                        '	SHP_Activity_Type
                                        .AddWithValue("SHP_Activity_Type", myEscrowOrderItem.activity_type)

                                        ' The activity type is compared in upper case, so
                                        ' "bundle_deal" also counts as a bundle item.
                                        If (myEscrowOrderItem.activity_type.ToUpper = "BUNDLE_DEAL") Then
                                            ' A new bundle number starts only when the activity ID
                                            ' differs from the previous bundle item's ID. For
                                            ' example, items with bundle IDs 5, 5, a non-bundle
                                            ' item, then 7 get BundleNo 1, 1, 1 and 2. Non-bundle
                                            ' items keep whatever number is current, which is 0
                                            ' before any bundle.
                                            If (myEscrowOrderItem.activity_id <> myBundlePromoID) Then
                                                myBundlePromoID = myEscrowOrderItem.activity_id
                                                BundleNo += 1
                                            End If
                                        End If

                                        'bundle no
                                        .AddWithValue("BundleNo", BundleNo)

                                        ' The command runs before the increment, so ItemNo goes 1,
                                        ' 2, 3 in item order.
                                        myCMDD.ExecuteNonQuery()
                                        ilNo += 1
                                    End With
                                Next
                            End If

                        Catch ex As ShopeeV2OPAPI_WebException
                            ' Shopee returns a 403 when newly created product GTIN number is currently
                            '   being verified, and therefore will have an error since the particular data is not available yet.
                            If ex.StatusCode = HttpStatusCode.Forbidden Then
                                ' On a 403, a generic message with Shopee's text is added and
                                ' control leaves the Try block. Other status codes are also caught
                                ' here but add no message, so the order still moves on to the
                                ' tracking and detail steps.
                                myErrorBuilder.AppendLine($"Error downloading orders from Shopee.{vbCrLf}{vbCrLf}{ex.GetShopeeErrorApiPOCO.message}")
                                Exit Try
                            End If
                        End Try

                        ' Shopee: Let's try to resolve the Tracking No for this new record, only when unavailable.
                        '           For now, relying only on the Logistics field given per order
                        Dim myShopeeTrackingNo As String = String.Empty

                        Try
                            ' The tracking number is kept only when both the response and its
                            ' payload are present. Otherwise myShopeeTrackingNo stays empty.
                            Dim respTrackingNo = myManager.Logistics_GetTrackingNumber(OrderSn)
                            If (respTrackingNo IsNot Nothing) Then
                                Dim resTrackingNo = respTrackingNo.response
                                If (resTrackingNo IsNot Nothing) Then
                                    myShopeeTrackingNo = resTrackingNo.tracking_number
                                End If
                            End If
                        Catch ex As ShopeeV2OPAPI_WebException
                            ' Shopee returns a 403 when newly created product GTIN number is currently
                            '   being verified, and therefore will have an error since the particular data is not available yet.
                            If ex.StatusCode = HttpStatusCode.Forbidden Then
                                ' This catch works like the escrow one: a 403 adds a message,
                                ' other status codes are caught without one, and the order
                                ' continues to the detail step.
                                myErrorBuilder.AppendLine($"Error downloading orders from Shopee.{vbCrLf}{vbCrLf}{ex.GetShopeeErrorApiPOCO.message}")
                                Exit Try
                            End If
                        End Try

                        Dim mySHP_OrderSNs As New List(Of String)
                        ' GetShopeeOrderDetailsByOrderID takes an array, so the current order
                        ' number is wrapped in a one-element list.
                        mySHP_OrderSNs.Add(OrderSn)

                        Try
                            ' A null response or a null order_list saves nothing for this order
                            ' and adds no log entry.
                            Dim OrderDetailResponse As Order_GetOrderDetail_Response = myHelper.GetShopeeOrderDetailsByOrderID(myManager, mySHP_OrderSNs.ToArray)
                            If (OrderDetailResponse IsNot Nothing) Then
                                If (OrderDetailResponse.response.order_list IsNot Nothing) Then
                                    For Each orderDetail In OrderDetailResponse.response.order_list
                                        ' Each detail entry is saved with the same order number,
                                        ' store, manager, shipping fee and company ID. The fee is
                                        ' 0 when the escrow step produced nothing.
                                        myHelper.DoSaveShopeeOrderByOrderID(OrderSn, MyStore, myManager, orderDetail, My_SHP_Buyer_Paid_Shipping_Fee, MyRow("AcCompanyID").ToString, myConnection)
                                    Next
                                End If
                            End If

                        Catch ex As ShopeeV2OPAPI_WebException
                            ' Shopee returns a 403 when newly created product GTIN number is currently
                            '   being verified, and therefore will have an error since the particular data is not available yet.
                            If ex.StatusCode = HttpStatusCode.Forbidden Then
                                myErrorBuilder.AppendLine($"Error downloading orders from Shopee.{vbCrLf}{vbCrLf}{ex.GetShopeeErrorApiPOCO.message}")
                                ' Continue For resumes the innermost loop, the one over
                                ' order_list. Because this catch is the last statement in that
                                ' loop, the effect is the same as falling through.
                                Continue For
                            Else
                                ' Shopee: Let's try to log the error and render it available for Marketplace user attention
                                DoAddToShopeeOrderErrorLog(MyStore.AcShopeeStoreID, OrderSn, MyRow("AcCompanyID").ToString, ex.Message, myConnection)
                            End If
                        End Try
                    Next                ' End DetailResponse.response.order_list
                Next                    ' End of Date Order Batch in myOrders       

            Catch ex As ShopeeV2OPAPI_WebException
                ' Shopee returns a 403 for expired access token. We might want to fail safe then.
                If (ex.GetShopeeErrorApiPOCO() IsNot Nothing AndAlso
                    ex.GetShopeeErrorApiPOCO().message IsNot Nothing AndAlso
                    ex.StatusCode = HttpStatusCode.Forbidden) Then

                    ' The Shopee message is used only when the error object and its message exist
                    ' and the status is 403. A 500, or a 403 with no message, falls back to
                    ' ex.Message. Both branches then continue to the next store.
                    myErrorBuilder.AppendLine($"Error downloading orders from {MyStore.AcShopeeStoreID}{vbCrLf}{ex.GetShopeeErrorApiPOCO.message}{vbCrLf}")
                    Exit Try
                Else
                    myErrorBuilder.AppendLine($"Error downloading orders from {MyStore.AcShopeeStoreID}{vbCrLf}{ex.Message}{vbCrLf}")
                End If
            End Try

            ' This is reached after success or after any caught Shopee error. The window start is
            ' computed again from the next row at the top of the loop.
            i += 1

            ' Recompute OrderFromDate
            FromDate = Now.Date.AddDays(-30)
        Loop

        ' After all stores, the bar is set to full regardless of how many orders were counted,
        ' including when no stores were loaded.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100

        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        ' The returned text holds the collected error messages. It is empty when none occurred.
        Return myErrorBuilder.ToString()
    End Function

    ' Special Method to re-download orders that could NOT get
    '   downloaded during the usual process here.
    Private Sub DoRedownloadOrders(ByVal MyStore As SmartShopeeOPStoreV2, ByVal CompanyID As String, myShopeeManager As SmartShopeeOPManagerV2, ByVal myHelper As SmartShopeeOPHelperV2, ByVal myConnection As SqlConnection)
        Dim OrderToDate As Date = Now
        Dim dtTable As New DataTable

        ' Shopee: Steps:
        '           1) Get the AcShopeeOrderErrorLog entries of this store and company
        Dim sqlcmd As New SymeTra("SELECT * FROM AcShopeeOrderErrorLog WHERE AcShopeeStoreID = @AcShopeeStoreID#s AND AcCompanyID = @AcCompanyID#s")
        ' Both filters bind to this store and company, so logged entries for other stores are not
        ' retried during this call.
        sqlcmd.SetParameter("AcShopeeStoreID", MyStore.AcShopeeStoreID, True)
        sqlcmd.SetParameter("AcCompanyID", CompanyID, True)
        Dim strSQL As String = sqlcmd.GenerateScript(False)

        ' The whole log table is loaded before any retry. Entries deleted or added during the loop
        ' do not change the set being iterated.
        Using MainAdapter As New SqlClient.SqlDataAdapter(strSQL, myConnection)
            MainAdapter.Fill(dtTable)
            Application.DoEvents()
        End Using

        '           2) Per logged order, get the Payment Escrow Detail for the buyer paid
        '              shipping fee, then re-download and save the ORDER Detail.
        For Each row As DataRow In dtTable.Rows
            Dim orderID As String = row("SHP_OrderSN").ToString()
            ' The fee stays 0 if the escrow call raises a Shopee web error or returns no payload.
            ' The order detail is still downloaded and saved with that 0.
            Dim myBuyerPaidShippingFee As Decimal = 0

            Try
                Dim ShopeeEscrowOrderDetail As Payment_GetEscrowDetail_Response = myShopeeManager.Payment_GetEscrowDetail(orderID)
                If ShopeeEscrowOrderDetail.response IsNot Nothing Then
                    myBuyerPaidShippingFee = ShopeeEscrowOrderDetail.response.order_income.buyer_paid_shipping_fee
                End If
            Catch ex As ShopeeV2OPAPI_WebException
                ' Every ShopeeV2OPAPI_WebException from the escrow call is caught. A 403 exits the
                ' Try block, and other codes fall through End Try in the same way, so both paths
                ' reach the order-detail step.
                If (ex.StatusCode = HttpStatusCode.Forbidden) Then
                    Exit Try
                End If
            End Try

            Dim myOrderList As New List(Of String)
            myOrderList.Add(orderID)

            Try
                ' The detail is requested for this single logged order, in the same way as in the
                ' main loop.
                Dim responseOrderDetail As Order_GetOrderDetail_Response = myHelper.GetShopeeOrderDetailsByOrderID(myShopeeManager, myOrderList.ToArray())
                If (responseOrderDetail IsNot Nothing) Then
                    If (responseOrderDetail.response.order_list IsNot Nothing) Then
                        For Each orderDetail In responseOrderDetail.response.order_list

                            ' The delete is built only after a save returns. If the save or the
                            ' detail call throws, the log entry remains for the next attempt.
                            myHelper.DoSaveShopeeOrderByOrderID(orderID, MyStore, myShopeeManager, orderDetail, myBuyerPaidShippingFee, CompanyID, myConnection)

                            ' Let's get rid of the Error Log entry 
                            '   once it gets successfully saved! 
                            sqlcmd = New SymeTra("DELETE FROM AcShopeeOrderErrorLog WHERE SHP_OrderSN = @SHP_OrderSN#s AND AcShopeeStoreID = @AcShopeeStoreID#s AND AcCompanyID = @AcCompanyID#s")
                            ' The delete matches order number, store and company. When order_list
                            ' holds several entries, it runs once per entry, and the later runs
                            ' find nothing left to remove.
                            sqlcmd.SetParameter("SHP_OrderSN", orderID, True)
                            sqlcmd.SetParameter("AcShopeeStoreID", MyStore.AcShopeeStoreID, True)
                            sqlcmd.SetParameter("AcCompanyID", CompanyID, True)
                            Dim strDeleteSQL As String = sqlcmd.GenerateScript(False)

                            Dim cmd As New SqlClient.SqlCommand(strDeleteSQL, myConnection)
                            cmd.CommandType = CommandType.Text
                            cmd.CommandTimeout = 600
                            ' This runs on the shared connection, so the connection must be open
                            ' at this point.
                            cmd.ExecuteNonQuery()
                        Next
                    End If
                End If

            Catch ex As ShopeeV2OPAPI_WebException
                ' On a 403, the loop skips to the next logged order and the existing entry stays.
                ' Other Shopee web errors add a new entry through DoAddToShopeeOrderErrorLog, and
                ' the old entry also stays because the delete follows only a successful save.
                If (ex.StatusCode = HttpStatusCode.Forbidden) Then
                    Continue For
                End If
                DoAddToShopeeOrderErrorLog(MyStore.AcShopeeStoreID, orderID, CompanyID, ex.Message, myConnection)
            End Try
        Next
    End Sub

    ' Shopee
    Private Sub DoAddToShopeeOrderErrorLog(ByVal paramStoreID As String, ByVal paramOrderID As String, ByVal paramCompanyID As String, ByVal paramErrorMessage As String, ByVal myConnection As SqlConnection)
        ' One timestamp is captured for both date fields, so Activity_Date is always the date part
        ' of the same instant as Activity_Timestamp. For example, a call at 23:59:59.5 records the
        ' same day in both.
        Dim ActivityNow As DateTime = Now
        ' The log is written through the stored procedure
        ' pfMarketplaceShopeeOrderErrorLogAddNewUpdateExists, as command text produced by
        ' SymeTra.GenerateScript.
        Dim sqlcmd As New SymeTra("EXEC dbo.pfMarketplaceShopeeOrderErrorLogAddNewUpdateExists @AcShopeeOrderErrorLogID#s, @AcShopeeStoreID#s, @SHP_OrderSN#s, @AcCompanyID#s, @Activity_Type#s, @Activity_Date#t, @Activity_Timestamp#t, @ErrorMessage#s, @JSON_Request#s, @JSON_Result#s, @UserID#s")

        With sqlcmd
            ' Every call sends a new GUID as the log entry ID.
            .SetParameter("AcShopeeOrderErrorLogID", Guid.NewGuid.ToString, True)
            .SetParameter("AcShopeeStoreID", paramStoreID, True)
            .SetParameter("SHP_OrderSN", paramOrderID, True)
            .SetParameter("AcCompanyID", paramCompanyID, True)

            ' The activity type and user are fixed text. Both JSON fields are sent empty because
            ' no request or response body is passed in.
            .SetParameter("Activity_Type", "Download Order", True)
            .SetParameter("Activity_Date", ActivityNow.Date)
            .SetParameter("Activity_Timestamp", ActivityNow)

            .SetParameter("ErrorMessage", paramErrorMessage, True)
            .SetParameter("JSON_Request", String.Empty, True)
            .SetParameter("JSON_Result", String.Empty, True)

            .SetParameter("UserID", "PROCESS MANAGER", True)
        End With

        ' This runs immediately on the caller's connection with a 600-second timeout. Because it
        ' is called from inside Catch blocks, an exception here propagates out of that Catch to
        ' the caller.
        Dim myCMD As New SqlClient.SqlCommand(sqlcmd.GenerateScript(False), myConnection)
        myCMD.CommandType = CommandType.Text
        myCMD.CommandTimeout = 600
        myCMD.ExecuteNonQuery()
    End Sub

#End Region

End Class
