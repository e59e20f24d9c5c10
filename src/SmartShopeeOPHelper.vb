' Pulls marketplace orders for one store and date range through SmartShopeeOPManager and writes
' each order into SQL Server through stored procedures, showing progress on a DevExpress progress
' bar and label. DownloadShopeeOrders lists the orders first and counts them to size the progress
' bar. For each order it reuses or creates the master ID with GetShopeeNewTransactionID, fetches
' the order details and upserts the master row and then one row per item. It then fetches escrow
' data and writes escrow master, item and activity rows, and finally posts the order with
' pfPostCARShopeeSales. All commands share the caller's connection, which must already be open,
' and they run on the UI thread, so Application.DoEvents calls keep the form repainting.
Imports DevExpress.XtraEditors
Imports System.Data
Imports System.Data.SqlClient
Public Class SmartShopeeOPHelper
    ''' <summary>
    ''' Progress bar that DownloadShopeeOrders sizes to the total order count and advances by one
    ''' for each order.
    ''' </summary>
    Public Property pbarMaster As ProgressBarControl
    ''' <summary>
    ''' Label that DownloadShopeeOrders rewrites for each order with the date range and a running
    ''' "current / total" count.
    ''' </summary>
    Public Property lblProgress As LabelControl
    ''' <summary>
    ''' Stores the caller's controls so that the download updates the form's own progress widgets.
    ''' ByRef has no further effect because only the references are kept.
    ''' </summary>
    Public Sub New(ByRef paramProgressBar As ProgressBarControl, ByRef paramLabel As LabelControl)
        pbarMaster = paramProgressBar
        lblProgress = paramLabel
    End Sub
    ''' <summary>
    ''' Returns False only when the order list call fails. A failed detail fetch throws instead,
    ''' which stops the whole run and leaves earlier orders already written and posted.
    ''' paramConnection is used directly by every command and adapter, so it must be open before the
    ''' call.
    ''' </summary>
    Public Function DownloadShopeeOrders(paramStore As SmartShopeeOPStore, paramCompanyID As String, paramOrderDateFrom As DateTime, paramOrderDateTo As DateTime, paramConnection As SqlConnection) As Boolean
        Dim lReturn As Boolean = True
        Dim lConnection As SqlConnection = paramConnection
        Dim lStore As SmartShopeeOPStore = paramStore
        Dim lAcShopeeOrderMID As String = String.Empty
        Dim lADS_TotalRowCounter As Integer = 0
        ' One manager built from the store serves the list, detail, escrow and shipping-fee calls
        ' for this run, including the call inside DoGetBuyerPaidShippingFee.
        Dim lShopeeManager As New SmartShopeeOPManager(lStore)
        With lShopeeManager
            Dim lOrders As New List(Of SmartShopeeOP_OrdersAPI_GetOrdersByStatus)
            Dim lFilters As New SmartShopeeOP_OrdersAPI_GetOrdersByStatus_Params
            Dim lErrorDesc As String = String.Empty
            Dim lError As New Text.StringBuilder
            ' Passed to the list call along with the filter and error holders. Its value is not
            ' read again in this method.
            Dim lGonnaContinue As Boolean = True
            ' The manager fills lOrders with one or more result pages, each holding its own Orders
            ' list, for orders between the two dates. When it returns False, nothing is written.
            If .OrderAPI_GetOrdersByStatusAndDate(lOrders, lErrorDesc, lError, lGonnaContinue, lFilters, paramOrderDateFrom, paramOrderDateTo) = True Then
                ' Counts across all pages before any writing starts, so the bar's Maximum matches
                ' the number of orders processed. For example, pages of 100 and 37 orders give a
                ' maximum of 137.
                Dim lADS_TotalRecordCount As Integer = 0
                For Each lItem As SmartShopeeOP_OrdersAPI_GetOrdersByStatus In lOrders
                    lADS_TotalRecordCount += lItem.Orders.Count
                Next
                ' Only Maximum is set here. Position is incremented from whatever value the bar
                ' already holds.
                pbarMaster.Properties.Maximum = lADS_TotalRecordCount
                For Each lItem As SmartShopeeOP_OrdersAPI_GetOrdersByStatus In lOrders
                    ' Runs once per page and again per order, letting the form process paint and
                    ' input messages during this long loop on the UI thread.
                    Application.DoEvents()
                    For Each lOrder As SmartShopeeOP_OrdersAPI_Orders In lItem.Orders
                        lADS_TotalRowCounter += 1
                        ' Dates are shown as day/month/year. For example, the third of ten orders
                        ' from 1 to 7 March reads "Downloading Shopee Orders for 01/03/2024 to
                        ' 07/03/2024 [3 / 10]...".
                        lblProgress.Text = String.Format("Downloading Shopee Orders for {0} to {1} [{2} / {3}]...", paramOrderDateFrom.Date.ToString("dd/MM/yyyy"), paramOrderDateTo.Date.ToString("dd/MM/yyyy"), lADS_TotalRowCounter.ToString, lADS_TotalRecordCount.ToString)
                        pbarMaster.Position += 1
                        Application.DoEvents()
                        ' One master-upsert command per order. Its parameters are filled inside
                        ' the With block and it is executed after the detail call succeeds.
                        Dim cmdDO As New SqlClient.SqlCommand("pfims50960AcShopeeOrderMAddNewUpdateExists", lConnection)
                        cmdDO.CommandType = CommandType.StoredProcedure
                        ' CommandTimeout is in seconds, so each procedure call may run up to ten
                        ' minutes.
                        cmdDO.CommandTimeout = 600
                        With cmdDO.Parameters
                            ' Looks up an existing master row for this company, store and order SN
                            ' and reuses its ID. A re-download then updates the same row instead
                            ' of creating a new one, and the value is kept in lAcShopeeOrderMID
                            ' for the item rows below.
                            lAcShopeeOrderMID = SmartShopeeOPHelper.GetShopeeNewTransactionID(paramCompanyID, lStore.AcShopeeStoreID, lOrder.OrderSN, lConnection)
                            .AddWithValue("AcShopeeOrderMID", lAcShopeeOrderMID)
                            .AddWithValue("AcShopeeStoreID", lStore.AcShopeeStoreID)
                            .AddWithValue("AcCompanyID", paramCompanyID)
                            .AddWithValue("SHP_OrderSN", lOrder.OrderSN)
                            .AddWithValue("SHP_Order_Status", lOrder.Order_Status)
                            ' A missing update time is stored as 1 January 1899 so the parameter
                            ' always has a date value.
                            If lOrder.Update_Time Is Nothing Then
                                .AddWithValue("SHP_Update_Time", Convert.ToDateTime("1899-01-01"))
                            Else
                                ' Update_Time is seconds since 1970-01-01. The Unspecified-kind
                                ' base date is treated as UTC by ToLocalTime, so 86400 becomes
                                ' 1970-01-02 00:00 UTC shifted to the machine's time zone.
                                Dim dtDateTime As DateTime = (New DateTime(1970, 1, 1)).AddSeconds(lOrder.Update_Time)
                                .AddWithValue("SHP_Update_Time", Convert.ToDateTime(dtDateTime.ToLocalTime))
                            End If

                            Dim lAPI_GetOrderDetails As New SmartShopeeOP_OrdersAPI_GetOrderDetails
                            Dim lError01 As String = String.Empty
                            Dim lError02 As String = String.Empty
                            ' Detail fetch for this single order. When it fails, the Else branch
                            ' throws with the order SN and both error texts, so no master, item or
                            ' escrow rows are written for it.
                            If lShopeeManager.OrderAPI_GetOrderDetails(lAPI_GetOrderDetails, lError01, lError02, lOrder.OrderSN) = True Then
                                Application.DoEvents()
                                ' Each entry in the details Orders list supplies the remaining
                                ' master parameters, and the command is executed at the end of
                                ' each pass.
                                For Each lOrderDetails As SmartShopeeOP_OrdersAPI_GetOrderDetails_Orders In lAPI_GetOrderDetails.Orders
                                    .AddWithValue("SHP_Country", lOrderDetails.Country)
                                    .AddWithValue("SHP_Currency", lOrderDetails.Currency)
                                    ' The COD flag arrives as text and is compared
                                    ' case-insensitively. "true" or "TRUE" store "Y", and any
                                    ' other text stores "N".
                                    If lOrderDetails.COD.ToUpper.Equals("TRUE") Then
                                        .AddWithValue("SHP_COD", "Y")
                                    Else
                                        .AddWithValue("SHP_COD", "N")
                                    End If
                                    .AddWithValue("SHP_Tracking_No", lOrderDetails.Tracking_No)
                                    ' A DBNull days-to-ship value is stored as 0. Otherwise the
                                    ' value is converted to Int32.
                                    If IsDBNull(lOrderDetails.Days_To_Ship) Then
                                        .AddWithValue("SHP_Days_To_Ship", 0)
                                    Else
                                        .AddWithValue("SHP_Days_To_Ship", Convert.ToInt32(lOrderDetails.Days_To_Ship))
                                    End If
                                    .AddWithValue("SHP_Recipient_Name", lOrderDetails.Recipient_Address.Name)
                                    .AddWithValue("SHP_Recipient_Phone", lOrderDetails.Recipient_Address.Phone)
                                    .AddWithValue("SHP_Recipient_Town", lOrderDetails.Recipient_Address.Town)
                                    .AddWithValue("SHP_Recipient_District", lOrderDetails.Recipient_Address.District)
                                    .AddWithValue("SHP_Recipient_City", lOrderDetails.Recipient_Address.City)
                                    .AddWithValue("SHP_Recipient_State", lOrderDetails.Recipient_Address.State)
                                    .AddWithValue("SHP_Recipient_Country", lOrderDetails.Recipient_Address.Country)
                                    .AddWithValue("SHP_Recipient_ZipCode", lOrderDetails.Recipient_Address.ZipCode)
                                    .AddWithValue("SHP_Recipient_Full_Address", lOrderDetails.Recipient_Address.Full_Address)
                                    ' Each amount is sent as received unless its text form is
                                    ' Nothing, in which case a decimal zero is sent.
                                    If lOrderDetails.Estimated_Shipping_Fee.ToString Is Nothing Then
                                        .AddWithValue("SHP_Estimated_Shipping_Fee", Convert.ToDecimal(0))
                                    Else
                                        .AddWithValue("SHP_Estimated_Shipping_Fee", lOrderDetails.Estimated_Shipping_Fee)
                                    End If
                                    If lOrderDetails.Actual_Shipping_Cost.ToString Is Nothing Then
                                        .AddWithValue("SHP_Actual_Shipping_Cost", Convert.ToDecimal(0))
                                    Else
                                        .AddWithValue("SHP_Actual_Shipping_Cost", lOrderDetails.Actual_Shipping_Cost)
                                    End If
                                    If lOrderDetails.Total_Amount.ToString Is Nothing Then
                                        .AddWithValue("SHP_Total_Amount", Convert.ToDecimal(0))
                                    Else
                                        .AddWithValue("SHP_Total_Amount", lOrderDetails.Total_Amount)
                                    End If
                                    If lOrderDetails.Escrow_Amount.ToString Is Nothing Then
                                        .AddWithValue("SHP_Escrow_Amount", Convert.ToDecimal(0))
                                    Else
                                        .AddWithValue("SHP_Escrow_Amount", lOrderDetails.Escrow_Amount)
                                    End If
                                    .AddWithValue("SHP_Shipping_Carrier", lOrderDetails.Shipping_Carrier)
                                    ' A missing payment method is sent as an empty string rather
                                    ' than Nothing.
                                    If lOrderDetails.Payment_Method Is Nothing Then
                                        .AddWithValue("SHP_Payment_Method", String.Empty)
                                    Else
                                        .AddWithValue("SHP_Payment_Method", lOrderDetails.Payment_Method)
                                    End If
                                    ' Uses the same case-insensitive "TRUE"-to-Y/N mapping as COD.
                                    If lOrderDetails.Goods_To_Declare.ToUpper.Equals("TRUE") Then
                                        .AddWithValue("SHP_Goods_To_Declare", "Y")
                                    Else
                                        .AddWithValue("SHP_Goods_To_Declare", "N")
                                    End If
                                    .AddWithValue("SHP_Message_To_Seller", lOrderDetails.Message_To_Seller)
                                    .AddWithValue("SHP_Note", lOrderDetails.Note)
                                    ' Note, create and pay times use the same scheme as the update
                                    ' time. DBNull becomes 1 January 1899, and any other value is
                                    ' Unix seconds converted to local time.
                                    If IsDBNull(lOrderDetails.Note_Update_Time) Then
                                        .AddWithValue("SHP_Note_Update_Time", New Date(1899, 1, 1))
                                    Else
                                        .AddWithValue("SHP_Note_Update_Time", ((New DateTime(1970, 1, 1)).AddSeconds(lOrderDetails.Note_Update_Time)).ToLocalTime)
                                    End If
                                    If IsDBNull(lOrderDetails.Create_Time) Then
                                        .AddWithValue("SHP_Create_Time", Convert.ToDateTime("1899-01-01"))
                                    Else
                                        .AddWithValue("SHP_Create_Time", ((New DateTime(1970, 1, 1)).AddSeconds(lOrderDetails.Create_Time).ToLocalTime))
                                    End If
                                    ' Stores how many item entries the details returned. These are
                                    ' the same items written one per row in the loop below.
                                    .AddWithValue("SHP_Items_Count", lOrderDetails.Items.Count)
                                    If IsDBNull(lOrderDetails.Pay_Time) Then
                                        .AddWithValue("SHP_Pay_Time", Convert.ToDateTime("1899-01-01"))
                                    Else
                                        .AddWithValue("SHP_Pay_Time", ((New DateTime(1970, 1, 1)).AddSeconds(lOrderDetails.Pay_Time).ToLocalTime))
                                    End If
                                    ' Makes one more marketplace call per order.
                                    ' DoGetBuyerPaidShippingFee yields 0 when that call fails, so
                                    ' the upsert still proceeds.
                                    .AddWithValue("SHP_Buyer_Paid_Shipping_Fee", DoGetBuyerPaidShippingFee(lShopeeManager, lOrder.OrderSN))
                                    ' OrderDate is the date part of the local create time. For
                                    ' example, a create time of 23:30 local on 5 March stores 5
                                    ' March, whatever its UTC date.
                                    If IsDBNull(lOrderDetails.Create_Time) Then
                                        .AddWithValue("OrderDate", Convert.ToDateTime("1899-01-01"))
                                    Else
                                        .AddWithValue("OrderDate", ((New DateTime(1970, 1, 1)).AddSeconds(lOrderDetails.Create_Time).ToLocalTime.Date))
                                    End If
                                    .AddWithValue("UserID", "SMART")
                                    ' Runs the master upsert once for each entry in the details
                                    ' Orders list.
                                    cmdDO.ExecuteNonQuery()
                                Next
                                ' A second pass over the same details writes item rows. It runs
                                ' only after the master upserts above have been executed.
                                For Each lOrderDetails As SmartShopeeOP_OrdersAPI_GetOrderDetails_Orders In lAPI_GetOrderDetails.Orders
                                    ' Item numbers restart at 1 for each details entry and rise by
                                    ' one per item. Three items are stored as ItemNo 1, 2 and 3.
                                    Dim ItemNo As Integer = 1
                                    For Each lOrderDetailsItem As SmartShopeeOP_OrdersAPI_GetOrderDetails_Items In lOrderDetails.Items
                                        Application.DoEvents()
                                        ' A new command for each item. It carries a fresh GUID as
                                        ' its own ID and the order's master ID from
                                        ' GetShopeeNewTransactionID as the link.
                                        Dim cmdDD As New SqlClient.SqlCommand("pfims50960AcShopeeOrderDAddNewUpdateExists", lConnection)
                                        cmdDD.CommandType = CommandType.StoredProcedure
                                        cmdDD.CommandTimeout = 600
                                        With cmdDD.Parameters
                                            .AddWithValue("AcShopeeOrderDID", System.Guid.NewGuid.ToString)
                                            .AddWithValue("AcShopeeOrderMID", lAcShopeeOrderMID)
                                            .AddWithValue("AcShopeeStoreID", lStore.AcShopeeStoreID)
                                            .AddWithValue("SHP_OrderSN", lOrder.OrderSN)
                                            If IsDBNull(ItemNo) Then
                                                .AddWithValue("ItemNo", 0)
                                            Else
                                                .AddWithValue("ItemNo", Convert.ToInt32(ItemNo))
                                            End If
                                            .AddWithValue("AcCompanyID", paramCompanyID)
                                            ' Stock and unit IDs are sent empty. The marketplace
                                            ' data does not supply them.
                                            .AddWithValue("AcStockID", String.Empty)
                                            .AddWithValue("AcStockUOMID", String.Empty)
                                            ' Numeric IDs are stored as Int64, and a DBNull value
                                            ' becomes 0.
                                            If IsDBNull(lOrderDetailsItem.Item_ID) Then
                                                .AddWithValue("SHP_Item_ID", 0)
                                            Else
                                                .AddWithValue("SHP_Item_ID", Convert.ToInt64(lOrderDetailsItem.Item_ID))
                                            End If
                                            .AddWithValue("SHP_Item_Name", lOrderDetailsItem.Item_Name)
                                            .AddWithValue("SHP_Item_SKU", lOrderDetailsItem.Item_SKU)
                                            If IsDBNull(lOrderDetailsItem.Variation_ID) Then
                                                .AddWithValue("SHP_Variation_ID", 0)
                                            Else
                                                .AddWithValue("SHP_Variation_ID", Convert.ToInt64(lOrderDetailsItem.Variation_ID))
                                            End If
                                            .AddWithValue("SHP_Variation_Name", lOrderDetailsItem.Variation_Name)
                                            .AddWithValue("SHP_Variation_SKU", lOrderDetailsItem.Variation_SKU)
                                            ' Quantity is stored as Int32 and prices as Decimal,
                                            ' with 0 substituted for DBNull.
                                            If IsDBNull(lOrderDetailsItem.Variation_Quantity_Purchased) Then
                                                .AddWithValue("SHP_Variation_Quantity_Purchased", 0)
                                            Else
                                                .AddWithValue("SHP_Variation_Quantity_Purchased", Convert.ToInt32(lOrderDetailsItem.Variation_Quantity_Purchased))
                                            End If
                                            If IsDBNull(lOrderDetailsItem.Variation_Original_Price) Then
                                                .AddWithValue("SHP_Variation_Original_Price", Convert.ToDecimal(0))
                                            Else
                                                .AddWithValue("SHP_Variation_Original_Price", Convert.ToDecimal(lOrderDetailsItem.Variation_Original_Price))
                                            End If
                                            If IsDBNull(lOrderDetailsItem.Variation_Discounted_Price) Then
                                                .AddWithValue("SHP_Variation_Discounted_Price", Convert.ToDecimal(0))
                                            Else
                                                .AddWithValue("SHP_Variation_Discounted_Price", Convert.ToDecimal(lOrderDetailsItem.Variation_Discounted_Price))
                                            End If
                                            ' The wholesale flag is text mapped case-insensitively
                                            ' to "Y" for "TRUE" and "N" for anything else.
                                            If lOrderDetailsItem.Is_Wholesale.ToUpper.Equals("TRUE") Then
                                                .AddWithValue("SHP_Is_Wholesales", "Y")
                                            Else
                                                .AddWithValue("SHP_Is_Wholesales", "N")
                                            End If
                                            .AddWithValue("UserID", "SMART")
                                            ' When the promotion ID is present, it is converted to
                                            ' Int64 before being sent.
                                            If IsDBNull(lOrderDetailsItem.Promotion_ID.ToString) Then
                                                .AddWithValue("SHP_Promotion_ID", 0)
                                            Else
                                                .AddWithValue("SHP_Promotion_ID", Convert.ToInt64(lOrderDetailsItem.Promotion_ID))
                                            End If
                                            .AddWithValue("SHP_Promotion_Type", lOrderDetailsItem.Promotion_Type)
                                        End With
                                        cmdDD.ExecuteNonQuery()
                                        ' Increments after the item row is written, so the next
                                        ' item in this details entry gets the next number.
                                        ItemNo += 1
                                    Next
                                Next
                                ' Escrow data is fetched only after the details succeeded. A
                                ' failed escrow call is passed over without an error, and the
                                ' order is still posted below.
                                Dim OrderEscrow As New SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails
                                Dim lError01_01 As String = String.Empty
                                Dim lError02_02 As String = String.Empty
                                If lShopeeManager.OrderAPI_GetEscrowDetails(OrderEscrow, lOrder.OrderSN, lError01_01, lError02_02) = True Then
                                    Dim SHP_Escrow As SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails_Orders = OrderEscrow.order
                                    ' The escrow master ID is a new GUID on every run, unlike the
                                    ' order master ID, which reuses the stored value. Escrow item
                                    ' and activity rows below link to it.
                                    Dim EscrowID As String = Guid.NewGuid.ToString
                                    Dim cmdEM As New SqlClient.SqlCommand("pfMarketplaceShopeeEscrowMAddNewUpdateExists", lConnection)
                                    cmdEM.CommandType = CommandType.StoredProcedure
                                    cmdEM.CommandTimeout = 600
                                    With cmdEM.Parameters
                                        .AddWithValue("@AcShopeeEscrowMID", EscrowID)
                                        .AddWithValue("@AcShopeeStoreID", lStore.AcShopeeStoreID)
                                        .AddWithValue("@AcCompanyID", paramCompanyID)
                                        .AddWithValue("@SHP_OrderSN", lOrder.OrderSN)
                                        ' Country, currency, amounts, fees and rebates are copied
                                        ' unchanged from the escrow payload's income details.
                                        .AddWithValue("@SHP_Country", SHP_Escrow.country)
                                        .AddWithValue("@SHP_Local_Currency", SHP_Escrow.income_details.local_currency)
                                        .AddWithValue("@SHP_Total_Amount", SHP_Escrow.income_details.total_amount)
                                        .AddWithValue("@SHP_Coin", SHP_Escrow.income_details.coin)
                                        .AddWithValue("@SHP_Voucher", SHP_Escrow.income_details.voucher)
                                        .AddWithValue("@SHP_Voucher_Seller", SHP_Escrow.income_details.voucher_seller)
                                        .AddWithValue("@SHP_Seller_Rebate", SHP_Escrow.income_details.seller_rebate)
                                        .AddWithValue("@SHP_Actual_Shipping_Cost", SHP_Escrow.income_details.actual_shipping_cost)
                                        .AddWithValue("@SHP_Shipping_Fee_Rebate", SHP_Escrow.income_details.shipping_fee_rebate)
                                        .AddWithValue("@SHP_Commission_Fee", SHP_Escrow.income_details.commission_fee)
                                        .AddWithValue("@SHP_Voucher_Code", SHP_Escrow.income_details.voucher_code)
                                        .AddWithValue("@SHP_Voucher_Name", SHP_Escrow.income_details.voucher_name)
                                        .AddWithValue("@SHP_Escrow_Amount", SHP_Escrow.income_details.escrow_amount)
                                        .AddWithValue("@SHP_Cross_Border_Tax", SHP_Escrow.income_details.cross_border_tax)
                                        .AddWithValue("@SHP_CreditCard_Transaction_Fee", SHP_Escrow.income_details.credit_card_transaction_fee)
                                        .AddWithValue("@SHP_Service_Fee", SHP_Escrow.income_details.service_fee)
                                        .AddWithValue("@SHP_Buyer_Shopee_Kredit", SHP_Escrow.income_details.buyer_shopee_kredit)
                                        .AddWithValue("@SHP_Seller_Coin_Cashback", SHP_Escrow.income_details.seller_coin_cash_back)
                                        .AddWithValue("@SHP_Final_Shipping_Fee", SHP_Escrow.income_details.final_shipping_fee)
                                        .AddWithValue("@SHP_Seller_Return_Refund_Amount", SHP_Escrow.income_details.seller_return_refund_amount)
                                        .AddWithValue("@SHP_CreditCard_Promotion", SHP_Escrow.income_details.credit_card_promotion)
                                        ' The boolean completion flag is stored as "Y" or "N".
                                        If SHP_Escrow.income_details.is_completed Then
                                            .AddWithValue("@SHP_IsCompleted", "Y")
                                        Else
                                            .AddWithValue("@SHP_IsCompleted", "N")
                                        End If
                                        .AddWithValue("@SHP_Shipping_Carrier", SHP_Escrow.shipping_carrier)
                                        .AddWithValue("@SHP_Escrow_Currency", SHP_Escrow.escrow_currency)
                                        .AddWithValue("@SHP_Exchange_Rate", SHP_Escrow.exchange_rate)
                                        .AddWithValue("@SHP_Escrow_Channel", SHP_Escrow.escrow_channel)
                                        .AddWithValue("@SHP_Payee_ID", SHP_Escrow.payee_id)
                                        ' Bank fields come from the escrow's nested bank_account
                                        ' object.
                                        .AddWithValue("@SHP_Bank_Name", SHP_Escrow.bank_account.bank_name)
                                        .AddWithValue("@SHP_Bank_Account_Number", SHP_Escrow.bank_account.bank_account_number)
                                        .AddWithValue("@SHP_Bank_Account_Country", SHP_Escrow.bank_account.bank_account_country)
                                        .AddWithValue("@UserID", "SMART")
                                    End With
                                    cmdEM.ExecuteNonQuery()
                                    ' Escrow items are numbered from 1 in payload order,
                                    ' independently of the item numbers used for the order detail
                                    ' rows.
                                    Dim ItemNo As Integer = 1
                                    ' Each escrow item becomes one row with its own GUID, linked
                                    ' by EscrowID, store, company and order SN.
                                    For Each SHP_Escrow_Item As SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails_Orders_Items In SHP_Escrow.items
                                        Dim cmdED As New SqlClient.SqlCommand("pfMarketplaceShopeeEscrowDAddNewUpdateExists", lConnection)
                                        cmdED.CommandType = CommandType.StoredProcedure
                                        cmdED.CommandTimeout = 600
                                        With cmdED.Parameters
                                            .AddWithValue("@AcShopeeEscrowDID", System.Guid.NewGuid.ToString)
                                            .AddWithValue("@AcShopeeEscrowMID", EscrowID)
                                            .AddWithValue("@AcShopeeStoreID", lStore.AcShopeeStoreID)
                                            .AddWithValue("@AcCompanyID", paramCompanyID)
                                            .AddWithValue("@SHP_OrderSN", lOrder.OrderSN)
                                            .AddWithValue("@SHP_Item_ID", SHP_Escrow_Item.item_id)
                                            .AddWithValue("@SHP_Item_Name", SHP_Escrow_Item.item_name)
                                            .AddWithValue("@SHP_Item_SKU", SHP_Escrow_Item.item_sku)
                                            .AddWithValue("@SHP_Variation_ID", SHP_Escrow_Item.variation_id)
                                            .AddWithValue("@SHP_Variation_Name", SHP_Escrow_Item.variation_name)
                                            .AddWithValue("@SHP_Variation_SKU", SHP_Escrow_Item.variation_sku)
                                            .AddWithValue("@SHP_Quantity_Purchased", SHP_Escrow_Item.quantity_purchased)
                                            .AddWithValue("@SHP_Original_Price", SHP_Escrow_Item.original_price)
                                            .AddWithValue("@SHP_Discounted_Price", SHP_Escrow_Item.discounted_price)
                                            .AddWithValue("@SHP_Discount_From_Coin", SHP_Escrow_Item.discount_from_coin)
                                            .AddWithValue("@SHP_Discount_From_Voucher", SHP_Escrow_Item.discount_from_voucher)
                                            .AddWithValue("@SHP_Discount_From_Voucher_Seller", SHP_Escrow_Item.discount_from_voucher_seller)
                                            .AddWithValue("@SHP_Seller_Rebate", SHP_Escrow_Item.seller_rebate)
                                            .AddWithValue("@SHP_Deal_Price", SHP_Escrow_Item.deal_price)
                                            .AddWithValue("@SHP_CreditCard_Promotion", SHP_Escrow_Item.credit_card_promotion)
                                            ' The add-on-deal and main-item booleans are each
                                            ' stored as "Y" or "N".
                                            If SHP_Escrow_Item.is_add_on_deal Then
                                                .AddWithValue("@SHP_IsAddOnDeal", "Y")
                                            Else
                                                .AddWithValue("@SHP_IsAddOnDeal", "N")
                                            End If
                                            If SHP_Escrow_Item.is_main_item Then
                                                .AddWithValue("@SHP_IsMainItem", "Y")
                                            Else
                                                .AddWithValue("@SHP_IsMainItem", "N")
                                            End If
                                            .AddWithValue("@SHP_AddOnDeal_ID", SHP_Escrow_Item.add_on_deal_id)
                                            .AddWithValue("@UserID", "SMART")
                                            .AddWithValue("@ItemNo", ItemNo)
                                        End With
                                        cmdED.ExecuteNonQuery()
                                        ItemNo += 1
                                    Next
                                    ' BundleNo numbers the activities from 1, and SHP_ItemNo
                                    ' restarts at 1 inside each activity. Two activities with two
                                    ' items and one item give rows (1,1), (1,2) and (2,1).
                                    Dim BundleNo As Integer = 1
                                    For Each SHP_Activity As SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails_Orders_Activity In SHP_Escrow.activity
                                        Dim SHP_ItemNo As Integer = 1
                                        For Each SHP_Activity_Item As SmartShopeeOP_OrdersAPI_Orders_GetEscrowDetails_Orders_Items In SHP_Activity.items
                                            ' One row is written per item of each activity. The
                                            ' activity's ID, type and prices repeat on every one
                                            ' of its item rows.
                                            Dim cmdEA As New SqlClient.SqlCommand("pfMarketplaceShopeeEscrowActivityAddNewUpdateExists", lConnection)
                                            cmdEA.CommandType = CommandType.StoredProcedure
                                            cmdEA.CommandTimeout = 600
                                            With cmdEA.Parameters
                                                .AddWithValue("@AcShopeeEscrowActivityID", System.Guid.NewGuid.ToString)
                                                .AddWithValue("@AcShopeeEscrowMID", EscrowID)
                                                .AddWithValue("@AcShopeeStoreID", lStore.AcShopeeStoreID)
                                                .AddWithValue("@AcCompanyID", paramCompanyID)
                                                .AddWithValue("@SHP_OrderSN", lOrder.OrderSN)
                                                .AddWithValue("@BundleNo", BundleNo)
                                                ' Activity, item and variation IDs are converted to
                                                ' Int64 before being sent.
                                                .AddWithValue("@SHP_ActivityID", Convert.ToInt64(SHP_Activity.activity_id))
                                                .AddWithValue("@SHP_ActivityType", SHP_Activity.activity_type)
                                                .AddWithValue("@SHP_OriginalPrice", SHP_Activity.original_price)
                                                .AddWithValue("@SHP_DiscountedPrice", SHP_Activity.discounted_price)
                                                .AddWithValue("@ItemNo", SHP_ItemNo)
                                                .AddWithValue("@SHP_Item_ID", Convert.ToInt64(SHP_Activity_Item.item_id))
                                                .AddWithValue("@SHP_Item_OriginalPrice", SHP_Activity_Item.original_price)
                                                .AddWithValue("@SHP_Item_QuantityPurchased", SHP_Activity_Item.quantity_purchased)
                                                .AddWithValue("@SHP_Item_VariationID", Convert.ToInt64(SHP_Activity_Item.variation_id))
                                                .AddWithValue("@UserID", "SMART")
                                                ' Executes inside the With block, then advances the
                                                ' item number for the next item in the same
                                                ' activity.
                                                cmdEA.ExecuteNonQuery()
                                                SHP_ItemNo += 1
                                            End With
                                        Next
                                        ' Advances once per activity, after all of that activity's
                                        ' item rows are written.
                                        BundleNo += 1
                                    Next
                                End If
                            Else
                                ' The exception message joins the order SN with both error texts,
                                ' and it ends the download for this and all later orders.
                                Throw New Exception(lOrder.OrderSN & ": " & lError01 & " " & lError02)
                            End If
                        End With
                        'Posting to CAR
                        Dim cmdPostCAR As New SqlClient.SqlCommand("EXEC pfPostCARShopeeSales @SHP_OrderSN", lConnection)
                        ' Runs for each order once its master, item and any escrow rows are
                        ' written. It sends a text EXEC with the order SN as a parameter, so
                        ' posting sees the data just stored.
                        cmdPostCAR.CommandType = CommandType.Text
                        cmdPostCAR.CommandTimeout = 600
                        cmdPostCAR.Parameters.AddWithValue("@SHP_OrderSN", lOrder.OrderSN.ToString)
                        cmdPostCAR.ExecuteNonQuery()
                    Next
                Next
            Else
                ' The list call failed, so no order was touched and the caller receives False.
                lReturn = False
            End If
        End With
        ' False when the list call fails; otherwise True whenever no exception escapes, whether or
        ' not any orders were fetched.
        Return lReturn
    End Function
    ''' <summary>
    ''' Returns the buyer-paid shipping fee from the marketplace's income data for one order, or 0
    ''' when the call reports failure. Its error texts are not used.
    ''' </summary>
    Private Function DoGetBuyerPaidShippingFee(ByVal paramShopeeManager As SmartShopeeOPManager, ByVal paramOrderID As String) As Decimal
        Dim lReturn As Decimal = 0
        Dim lGetObject As New SmartShopeeOP_OrderAPI_MyIncome
        With paramShopeeManager
            Dim lErrorDesc As String = String.Empty
            Dim lError As String = String.Empty
            If .OrderAPI_GetBuyerPaidShippingFee(lGetObject, paramOrderID, lErrorDesc, lError) = True Then
                lReturn = lGetObject.order_income.buyer_paid_shipping_fee
            End If
        End With
        Return lReturn
    End Function
    ''' <summary>
    ''' Finds the stored master ID for a company, store and order SN so that repeated downloads
    ''' update one master row. When no row exists, the new GUID generated up front is returned. The
    ''' caller's connection must already be open because the adapter runs on it directly.
    ''' </summary>
    Public Shared Function GetShopeeNewTransactionID(ByVal paramAcCompanyID As String, ByVal paramAcShopeeStoreID As String, ByVal paramSHP_OrderSN As String, ByVal paramConnection As SqlConnection) As String
        Dim lConnection As SqlConnection = paramConnection

        ' Generated before the lookup, so it is the result whenever no matching row is found.
        Dim lReturn As String = System.Guid.NewGuid.ToString
        Dim lDT As New DataTable
        ' The query is parameterised on all three keys. When more than one row matches, only the
        ' first returned row is used.
        Using lAdapter As New SqlDataAdapter("SELECT AcShopeeOrderMID FROM AcShopeeOrderM WHERE AcCompanyID = @AcCompanyID AND AcShopeeStoreID = @AcShopeeStoreID AND SHP_OrderSN = @SHP_OrderSN", lConnection)
            lAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramAcCompanyID)
            lAdapter.SelectCommand.Parameters.AddWithValue("AcShopeeStoreID", paramAcShopeeStoreID)
            lAdapter.SelectCommand.Parameters.AddWithValue("SHP_OrderSN", paramSHP_OrderSN)
            lAdapter.Fill(lDT)
            ' Lets the form repaint after each lookup, since this runs once per order on the UI
            ' thread.
            Application.DoEvents()
        End Using

        ' Any error while reading the row is caught and ignored, leaving the freshly generated
        ' GUID as the result.
        Try
            If lDT.Rows.Count > 0 Then
                lReturn = lDT.Rows(0).Item("AcShopeeOrderMID").ToString
            End If
        Catch ex As Exception

        End Try

        ' Returns either the existing AcShopeeOrderMID as text or a new GUID string.
        Return lReturn
    End Function
End Class
