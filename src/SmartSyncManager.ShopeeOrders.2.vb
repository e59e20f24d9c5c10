' Downloads recent Shopee orders for every store flagged for automatic download and stores their
' escrow figures, line items and order details through stored procedures on the caller's
' connection. For each store, orders logged in AcShopeeOrderErrorLog are retried first by
' DoRedownloadOrders. Then orders in the store's date window are listed, and each order goes
' through three requests in turn: escrow detail (saved as master and item rows), tracking number,
' and order detail (saved by the helper). HTTP 403 API errors are gathered into the returned text,
' while other order-detail failures are written to the error log through
' DoAddToShopeeOrderErrorLog, so the next run retries them. Progress is shown through pbarMaster
' and lblProgress, with Application.DoEvents keeping the form responsive between steps.
Imports Atp.Ftp
Imports CsvHelper

Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit

Imports LazopSdk

Imports MailBee

Imports Newtonsoft.Json

Imports Stimulsoft
Imports Stimulsoft.Report

Imports System.Data.SqlClient
Imports System.Net
Imports System.Security.Policy
Imports System.Text
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Windows
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports ValbeRo.SmartShopee
Imports ValbeRo.SmartShopee.V2
Imports ValbeRo.SmartShopee.V2.POCO
Imports Item = ValbeRo.SmartShopee.V2.POCO.Order_GetOrderDetail_Response.Item

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Progress bar updated per order and reset per store; it must be assigned before
    ''' DoProcess_Download_Shopee_Orders runs, because that method uses it without a null check.
    ''' </summary>
    Public Property pbarMaster As ProgressBarControl
    ''' <summary>
    ''' Status label for the current store and order counters; like pbarMaster, it must be set
    ''' before the download starts.
    ''' </summary>
    Public Property lblProgress As LabelControl

    ''' <summary>
    ''' Returns the 403 error lines collected across all stores, or an empty string when none
    ''' occurred; exception types other than ShopeeV2OPAPI_WebException are not caught here and
    ''' leave the method. The connection must be open for the ExecuteNonQuery calls, since only
    ''' SqlDataAdapter.Fill opens a closed connection by itself.
    ''' </summary>
    Public Function DoProcess_Download_Shopee_Orders(ByVal paramConnection As SqlConnection) As String
        Dim MyConnection As SqlConnection = paramConnection

        ' The upper bound is the last second of today, so orders created later today still fall
        ' inside the window.
        Dim EndDateDL As New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        Dim vSQL As New StringBuilder
        Dim dt As New DataTable
        Dim dtStore As New DataTable

        ' Only stores that are active, have an ID and allow auto-download are processed; the loop
        ' below walks these rows by index.
        Using adt As New SqlDataAdapter("SELECT * FROM AcShopeeStore WHERE IsActive = 'Y' AND AcShopeeStoreID IS NOT NULL AND IsAutoDownloadOrders = 'Y'", MyConnection)
            adt.Fill(dtStore)
            Application.DoEvents()
        End Using

        Dim MyCount As Integer = 0

        Dim finalErrorMessage As New StringBuilder
        Do Until MyCount >= dtStore.Rows.Count
            Dim myrow As DataRow = dtStore.Rows(MyCount)
            Dim MyStore As New SmartShopeeOPStoreV2(myrow)

            ' The configured day count is negated to go backwards: with SHP_OrderDownloadFromDays
            ' = 7, daysPassed is -7 and the window runs from midnight seven days ago to 23:59:59
            ' today.
            Dim daysPassed As Integer = Convert.ToInt32(myrow("SHP_OrderDownloadFromDays") * -1)
            Dim StartDateDL As Date = DateAndTime.Now.Date.AddDays(daysPassed)

            ' A manager carrying a fresh access token is built per store from that store's partner
            ' and shop settings, so the redownload and all requests below use the same
            ' credentials.
            Dim myShopeeManager As SmartShopeeOPManagerV2 = SmartShopeeOPManagerV2Factory.GetInstance().GetManagerWithNewAccessToken(MyConnection, MyStore.ShopeeAPIURL, MyStore.ShopeePartnerID, MyStore.ShopeePartnerKey, MyStore.ShopeeShopID)

            Dim responseList As New List(Of Order_GetOrderList_Response)
            Dim myHelper As New SmartShopeeOPHelperV2
            ' Orders that failed on an earlier run are retried before new orders are listed, with
            ' the same manager and helper as the regular pass.
            DoRedownloadOrders(MyStore, myrow("AcCompanyID").ToString, myShopeeManager, myHelper, MyConnection)

            Try
                ' The helper can return several responses for the window; their order lists are
                ' flattened by the nested loops below.
                responseList = myHelper.GetAllShopeeOrdersByDate(myShopeeManager, StartDateDL, EndDateDL)

                ' The total across all responses becomes the progress bar maximum, so Counter
                ' reaches MaxCount after the store's last order.
                Dim MaxCount As Integer = 0
                For Each responseItem As Order_GetOrderList_Response In responseList
                    MaxCount += responseItem.response.order_list.Length
                Next

                pbarMaster.Properties.Maximum = MaxCount

                Dim Counter As Integer = 0
                For Each _scResult As Order_GetOrderList_Response In responseList

                    For Each scCurOrder As Order_GetOrderList_Response.Order_List In _scResult.response.order_list

                        Dim POID As String = scCurOrder.order_sn

                        Counter += 1
                        pbarMaster.Position = Counter
                        ' For example, store "A" as the 2nd of 3 stores, at order 5 of 40, shows
                        ' "Downloading from Shopee [A] [2/3], Orders 5/40...".
                        lblProgress.Text = String.Format("Downloading from Shopee [{0}] [{1}/{2}], Orders {3}/{4}...", MyStore.ACShopeeStoreDesc, (MyCount + 1).ToString, dtStore.Rows.Count.ToString, Counter.ToString, MaxCount.ToString)
                        Application.DoEvents()

                        ' Stays 0 if the escrow request fails or returns no response, and that 0
                        ' is then passed to DoSaveShopeeOrderByOrderID.
                        Dim buyer_paid_shipping_fee As Decimal = 0

                        Try
                            Dim scResult_Payment_GetEscrowDetail As Payment_GetEscrowDetail_Response = myShopeeManager.Payment_GetEscrowDetail(POID)
                            If scResult_Payment_GetEscrowDetail.response IsNot Nothing Then
                                Dim orderIncome As Payment_GetEscrowDetail_Response.Order_Income = scResult_Payment_GetEscrowDetail.response.order_income
                                ' Read right after the escrow request and before any later API
                                ' call in this iteration, then stored as SHP_JsonResult with the
                                ' master row.
                                Dim responseJSON As String = Shopee_WebRequestInfo_Container.GetInstance().ResponseBody
                                buyer_paid_shipping_fee = orderIncome.buyer_paid_shipping_fee

                                ' A new GUID per download links the master row to each item row
                                ' inserted below through AcShopeeEscrowMID.
                                Dim vShopeeEscrowMID As String = Guid.NewGuid().ToString()
                                Dim scurProduct_Protection As Decimal = orderIncome.final_product_protection

                                Dim EscrowM As New SqlCommand("pfMarketplaceShopeeEscrowMAddNewUpdateExists", MyConnection)
                                With EscrowM
                                    .CommandType = CommandType.StoredProcedure
                                    .CommandTimeout = 600
                                    With .Parameters
                                        .AddWithValue("AcShopeeEscrowMID", vShopeeEscrowMID)
                                        .AddWithValue("AcShopeeStoreID", MyStore.AcShopeeStoreID)
                                        .AddWithValue("AcCompanyID", myrow("AcCompanyID").ToString)
                                        .AddWithValue("SHP_OrderSN", scCurOrder.order_sn)
                                        .AddWithValue("SHP_Country", String.Empty)
                                        .AddWithValue("SHP_Local_Currency", String.Empty)
                                        ' Most amounts follow one rule: a positive value is sent
                                        ' as is, and zero or a negative value is sent as 0, so a
                                        ' commission_fee of -1.5 is stored as 0.
                                        If orderIncome.buyer_total_amount > 0 Then
                                            .AddWithValue("SHP_Total_Amount", orderIncome.buyer_total_amount)
                                        Else
                                            .AddWithValue("SHP_Total_Amount", 0)
                                        End If
                                        If orderIncome.coins > 0 Then
                                            .AddWithValue("SHP_Coin", orderIncome.coins)
                                        Else
                                            .AddWithValue("SHP_Coin", 0)
                                        End If
                                        If orderIncome.voucher_from_shopee > 0 Then
                                            .AddWithValue("SHP_Voucher", orderIncome.voucher_from_shopee)
                                        Else
                                            .AddWithValue("SHP_Voucher", 0)
                                        End If
                                        If orderIncome.voucher_from_seller > 0 Then
                                            .AddWithValue("SHP_Voucher_Seller", orderIncome.voucher_from_seller)
                                        Else
                                            .AddWithValue("SHP_Voucher_Seller", 0)
                                        End If
                                        .AddWithValue("SHP_Seller_Rebate", 0)
                                        If orderIncome.actual_shipping_fee > 0 Then
                                            .AddWithValue("SHP_Actual_Shipping_Cost", orderIncome.actual_shipping_fee)
                                        Else
                                            .AddWithValue("SHP_Actual_Shipping_Cost", 0)
                                        End If
                                        If orderIncome.shopee_shipping_rebate > 0 Then
                                            .AddWithValue("SHP_Shipping_Fee_Rebate", orderIncome.shopee_shipping_rebate)
                                        Else
                                            .AddWithValue("SHP_Shipping_Fee_Rebate", 0)
                                        End If
                                        If orderIncome.commission_fee > 0 Then
                                            .AddWithValue("SHP_Commission_Fee", orderIncome.commission_fee)
                                        Else
                                            .AddWithValue("SHP_Commission_Fee", 0)
                                        End If
                                        ' Seller voucher codes are joined one per line, each with
                                        ' a trailing line break; ["A","B"] becomes "A" newline "B"
                                        ' newline, and an empty list gives an empty string.
                                        Dim vsb As New StringBuilder
                                        For Each sSeller_Voucher_Code As String In orderIncome.seller_voucher_code
                                            vsb.AppendLine(sSeller_Voucher_Code)
                                        Next
                                        .AddWithValue("SHP_Voucher_Code", vsb.ToString)
                                        .AddWithValue("SHP_Voucher_Name", String.Empty)
                                        If orderIncome.escrow_amount > 0 Then
                                            .AddWithValue("SHP_Escrow_Amount", orderIncome.escrow_amount)
                                        Else
                                            .AddWithValue("SHP_Escrow_Amount", 0)
                                        End If
                                        If orderIncome.cross_border_tax > 0 Then
                                            .AddWithValue("SHP_Cross_Border_Tax", orderIncome.cross_border_tax)
                                        Else
                                            .AddWithValue("SHP_Cross_Border_Tax", 0)
                                        End If
                                        If orderIncome.buyer_transaction_fee > 0 Then
                                            .AddWithValue("SHP_CreditCard_Transaction_Fee", orderIncome.buyer_transaction_fee)
                                        Else
                                            .AddWithValue("SHP_CreditCard_Transaction_Fee", orderIncome.buyer_transaction_fee)
                                        End If
                                        If orderIncome.service_fee > 0 Then
                                            .AddWithValue("SHP_Service_Fee", orderIncome.service_fee)
                                        Else
                                            .AddWithValue("SHP_Service_Fee", 0)
                                        End If
                                        If orderIncome.buyer_total_amount_pri > 0 Then
                                            .AddWithValue("SHP_Buyer_Shopee_Kredit", orderIncome.buyer_total_amount_pri)
                                        Else
                                            .AddWithValue("SHP_Buyer_Shopee_Kredit", 0)
                                        End If
                                        If orderIncome.seller_coin_cash_back > 0 Then
                                            .AddWithValue("SHP_Seller_Coin_Cashback", orderIncome.seller_coin_cash_back)
                                        Else
                                            .AddWithValue("SHP_Seller_Coin_Cashback", 0)
                                        End If
                                        If orderIncome.final_shipping_fee > 0 Then
                                            .AddWithValue("SHP_Final_Shipping_Fee", orderIncome.final_shipping_fee)
                                        Else
                                            .AddWithValue("SHP_Final_Shipping_Fee", 0)
                                        End If
                                        If orderIncome.seller_return_refund > 0 Then
                                            .AddWithValue("SHP_Seller_Return_Refund_Amount", orderIncome.seller_return_refund)
                                        Else
                                            .AddWithValue("SHP_Seller_Return_Refund_Amount", 0)
                                        End If
                                        If orderIncome.credit_card_promotion > 0 Then
                                            .AddWithValue("SHP_CreditCard_Promotion", orderIncome.credit_card_promotion)
                                        Else
                                            .AddWithValue("SHP_CreditCard_Promotion", 0)
                                        End If
                                        ' Fields the escrow response does not supply are sent as
                                        ' fixed values: "N", empty strings or 0.
                                        .AddWithValue("SHP_IsCompleted", "N")
                                        .AddWithValue("SHP_Shipping_Carrier", String.Empty)
                                        .AddWithValue("SHP_Escrow_Currency", 0)
                                        If orderIncome.exchange_rate > 0 Then
                                            .AddWithValue("SHP_Exchange_Rate", orderIncome.exchange_rate)
                                        Else
                                            .AddWithValue("SHP_Exchange_Rate", 0)
                                        End If
                                        .AddWithValue("SHP_Escrow_Channel", 0)
                                        .AddWithValue("SHP_Payee_ID", 0)
                                        .AddWithValue("SHP_Bank_Name", String.Empty)
                                        .AddWithValue("SHP_Bank_Account_Number", 0)
                                        .AddWithValue("SHP_Bank_Account_Country", 0)
                                        .AddWithValue("SHP_JsonResult", responseJSON)

                                        If orderIncome.final_product_protection > 0 Then
                                            .AddWithValue("SHP_Final_Product_Protection", orderIncome.final_product_protection)
                                        Else
                                            .AddWithValue("SHP_Final_Product_Protection", 0)
                                        End If

                                        ' Master and item rows are written under the user "SMART",
                                        ' while error-log rows use "PROCESS MANAGER".
                                        .AddWithValue("UserID", "SMART")
                                        ' The master row is written before any item row, so each
                                        ' item row's AcShopeeEscrowMID refers to a master that has
                                        ' already been sent.
                                        EscrowM.ExecuteNonQuery()
                                    End With

                                    ' iiitem numbers the items from 1 in response order; stmp
                                    ' holds the last bundle activity ID seen, and bno is the
                                    ' running bundle counter.
                                    Dim iiitem As Int32 = 1
                                    Dim stmp As UInt64 = 0
                                    Dim bno As Int32 = 0
                                    For Each aItem As Payment_GetEscrowDetail_Response.Item In orderIncome.items
                                        Dim Escrow As New SqlCommand("pfMarketplaceShopeeEscrowDAddNewUpdateExists", MyConnection)
                                        With Escrow
                                            .CommandType = CommandType.StoredProcedure
                                            .CommandTimeout = 600
                                            With .Parameters
                                                .AddWithValue("AcShopeeEscrowDID", Guid.NewGuid().ToString())
                                                .AddWithValue("AcShopeeEscrowMID", vShopeeEscrowMID)
                                                .AddWithValue("AcShopeeStoreID", MyStore.AcShopeeStoreID)
                                                .AddWithValue("AcCompanyID", myrow("AcCompanyID").ToString)
                                                .AddWithValue("SHP_OrderSN", scCurOrder.order_sn)

                                                .AddWithValue("SHP_Item_ID", Convert.ToInt64(aItem.item_id))
                                                .AddWithValue("SHP_Item_Name", aItem.item_name)
                                                .AddWithValue("SHP_Item_SKU", aItem.item_sku)
                                                .AddWithValue("SHP_Variation_ID", Convert.ToInt64(aItem.model_id))
                                                .AddWithValue("SHP_Variation_Name", aItem.model_name)
                                                .AddWithValue("SHP_Variation_SKU", aItem.model_sku)
                                                If aItem.quantity_purchased > 0 Then
                                                    .AddWithValue("SHP_Quantity_Purchased", aItem.quantity_purchased)
                                                Else
                                                    .AddWithValue("SHP_Quantity_Purchased", 0)
                                                End If
                                                If aItem.original_price > 0 Then
                                                    .AddWithValue("SHP_Original_Price", aItem.original_price)
                                                Else
                                                    .AddWithValue("SHP_Original_Price", 0)
                                                End If
                                                If aItem.discounted_price > 0 Then
                                                    .AddWithValue("SHP_Discounted_Price", aItem.discounted_price)
                                                Else
                                                    .AddWithValue("SHP_Discounted_Price", 0)
                                                End If
                                                If aItem.discount_from_coin > 0 Then
                                                    .AddWithValue("SHP_Discount_From_Coin", aItem.discount_from_coin)
                                                Else
                                                    .AddWithValue("SHP_Discount_From_Coin", 0)
                                                End If
                                                If aItem.discount_from_voucher_shopee > 0 Then
                                                    .AddWithValue("SHP_Discount_From_Voucher", aItem.discount_from_voucher_shopee)
                                                Else
                                                    .AddWithValue("SHP_Discount_From_Voucher", 0)
                                                End If
                                                If aItem.discount_from_voucher_seller > 0 Then
                                                    .AddWithValue("SHP_Discount_From_Voucher_Seller", aItem.discount_from_voucher_seller)
                                                Else
                                                    .AddWithValue("SHP_Discount_From_Voucher_Seller", 0)
                                                End If
                                                .AddWithValue("SHP_Seller_Rebate", 0)
                                                ' SHP_Deal_Price takes the same discounted_price
                                                ' value as SHP_Discounted_Price, with the same clamp
                                                ' to 0.
                                                If aItem.discounted_price > 0 Then
                                                    .AddWithValue("SHP_Deal_Price", aItem.discounted_price)
                                                Else
                                                    .AddWithValue("SHP_Deal_Price", 0)
                                                End If
                                                .AddWithValue("SHP_CreditCard_Promotion", 0)
                                                .AddWithValue("SHP_IsAddOnDeal", "N")
                                                If aItem.is_main_item = True Then
                                                    .AddWithValue("SHP_IsMainItem", "Y")
                                                Else
                                                    .AddWithValue("SHP_IsMainItem", "N")
                                                End If
                                                .AddWithValue("SHP_AddOnDeal_ID", 0)

                                                .AddWithValue("UserID", "SMART")
                                                .AddWithValue("ItemNo", iiitem)
                                                .AddWithValue("SHP_Activity_ID", Convert.ToInt64(aItem.activity_id))
                                                .AddWithValue("SHP_Activity_Type", aItem.activity_type)
                                                ' The bundle number increases only when a
                                                ' BUNDLE_DEAL item's activity ID differs from the
                                                ' previous bundle's ID, and other items keep the
                                                ' current number. Activity types [BUNDLE_DEAL 5,
                                                ' BUNDLE_DEAL 5, none, BUNDLE_DEAL 9] give BundleNo
                                                ' 1, 1, 1, 2. Because stmp starts at 0, a first
                                                ' bundle with activity ID 0 keeps BundleNo 0.
                                                If aItem.activity_type.ToUpper = "BUNDLE_DEAL" Then
                                                    If aItem.activity_id <> stmp Then
                                                        stmp = aItem.activity_id
                                                        bno += 1
                                                    End If
                                                End If
                                                .AddWithValue("BundleNo", bno)
                                                Escrow.ExecuteNonQuery()
                                            End With
                                            iiitem += 1
                                        End With
                                    Next


                                End With

                            End If
                        Catch webEx As ShopeeV2OPAPI_WebException
                            ' Only a 403 is recorded in the returned text. Any other API error
                            ' from the escrow request is dropped here, and processing still moves
                            ' on to the tracking and detail requests for this order.
                            If webEx.StatusCode = HttpStatusCode.Forbidden Then
                                finalErrorMessage.AppendLine(String.Format("Error downloading orders from Shopee.{0}{0}{1}", vbNewLine, webEx.GetShopeeErrorApiPOCO.message))
                                Exit Try
                            End If
                        End Try

                        Dim vmessage As String = String.Empty

                        Try
                            ' As with the escrow request, only a 403 from this request reaches the
                            ' returned text; other API errors are dropped and the order still goes
                            ' on to the detail step.
                            Dim resultIncome As Logistics_GetTrackingNumber_Response = myShopeeManager.Logistics_GetTrackingNumber(POID)
                            If resultIncome IsNot Nothing Then
                                If resultIncome.response IsNot Nothing Then
                                    With resultIncome.response
                                        Dim tn As String = resultIncome.response.tracking_number
                                    End With
                                End If

                            End If
                        Catch webEx As ShopeeV2OPAPI_WebException
                            If webEx.StatusCode = HttpStatusCode.Forbidden Then
                                finalErrorMessage.AppendLine(String.Format("Error downloading orders from Shopee.{0}{0}{1}", vbNewLine, webEx.GetShopeeErrorApiPOCO.message))
                                Exit Try
                            End If
                        End Try

                        ' The detail request takes an array of order numbers, and here it is built
                        ' with only the current one.
                        Dim ListOfOrderID As New List(Of String)
                        ListOfOrderID.Add(POID)

                        Try
                            ' Each order returned is saved by the helper together with the
                            ' shipping fee found in the escrow step, or 0 if that step gave none.
                            Dim scResultOrderDetails As Order_GetOrderDetail_Response = myHelper.GetShopeeOrderDetailsByOrderID(myShopeeManager, ListOfOrderID.ToArray)

                            If scResultOrderDetails IsNot Nothing AndAlso scResultOrderDetails.response.order_list IsNot Nothing Then
                                For Each scCur As Order_GetOrderDetail_Response.Order_List In scResultOrderDetails.response.order_list
                                    myHelper.DoSaveShopeeOrderByOrderID(POID, MyStore, myShopeeManager, scCur, buyer_paid_shipping_fee, myrow("AcCompanyID").ToString, MyConnection)
                                Next
                            End If

                        Catch apiError As ShopeeV2OPAPI_WebException
                            ' A 403 is reported to the caller and the order is not logged. Other
                            ' API errors are logged so that DoRedownloadOrders retries the order
                            ' for this store on a later run.
                            If apiError.StatusCode = HttpStatusCode.Forbidden Then
                                finalErrorMessage.AppendLine(String.Format("Error downloading orders from Shopee.{0}{0}{1}", vbNewLine, apiError.GetShopeeErrorApiPOCO.message))
                                GoTo NextItem
                            Else
                                DoAddToShopeeOrderErrorLog(MyStore.AcShopeeStoreID, POID, myrow("AcCompanyID").ToString, apiError.Message, MyConnection)

                            End If
                        End Try

NextItem:
                    Next
                Next

            Catch webEx As ShopeeV2OPAPI_WebException
                ' On an error from listing or the per-store loop, a 403 with a message adds a line
                ' naming the store. Control reaches NextStore in every case, so the remaining
                ' stores are still processed.
                If webEx.GetShopeeErrorApiPOCO IsNot Nothing AndAlso
                   webEx.GetShopeeErrorApiPOCO.message IsNot Nothing Then
                    If webEx.StatusCode = HttpStatusCode.Forbidden Then
                        finalErrorMessage.AppendLine(String.Format("Error downloading orders from {0}{1}{2}{1}", MyStore.AcShopeeStoreID, vbNewLine, webEx.GetShopeeErrorApiPOCO.message))
                        GoTo NextStore
                    End If
                End If
            End Try

NextStore:
            MyCount += 1

            StartDateDL = DateAndTime.Now.Date.AddDays(-30)
        Loop

        ' After all stores the bar is filled and the label set to a completion message, whatever
        ' errors were collected.
        pbarMaster.Properties.Maximum = 100

        pbarMaster.Position = 100

        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        Return finalErrorMessage.ToString

    End Function
    ''' <summary>
    ''' Retries each order in the store and company's error log by fetching its shipping fee and
    ''' details and saving them as the main download does. Unlike the main pass, it saves no escrow
    ''' master or item rows.
    ''' </summary>
    Private Sub DoRedownloadOrders(ByVal MyStore As SmartShopeeOPStoreV2, ByVal CompanyID As String, ByVal myShopeeManager As SmartShopeeOPManagerV2, ByVal myHelper As SmartShopeeOPHelperV2, ByVal myConnection As SqlConnection)
        Dim EndDateDL As Date = DateAndTime.Now
        Dim vSQL As String = String.Empty
        'Redownload Orders
        Dim dtShopeeOrderError As New DataTable
        ' The query text is built from the SymeTra object with the store and company values set on
        ' it, and the resulting script is what the adapter runs.
        Dim cmdGetErrorLog As New SymeTra("SELECT * FROM AcShopeeOrderErrorLog WHERE AcShopeeStoreID = @AcShopeeStoreID#s AND AcCompanyID = @AcCompanyID#s")
        cmdGetErrorLog.SetParameter("AcShopeeStoreID", MyStore.AcShopeeStoreID, True)
        cmdGetErrorLog.SetParameter("AcCompanyID", CompanyID, True)
        vSQL = cmdGetErrorLog.GenerateScript(False)
        Using adt As New SqlDataAdapter(vSQL, myConnection)
            adt.Fill(dtShopeeOrderError)
            Application.DoEvents()
        End Using
        ' If the log holds several rows for the same order, each row is processed. After the first
        ' success deletes all of them, the later rows in this DataTable still fetch and save the
        ' order again.
        For Each errorRow As DataRow In dtShopeeOrderError.Rows
            Dim BW_OrderID As String = errorRow("SHP_OrderSN").ToString
            Dim buyer_paid_shipping_fee As Decimal = 0


            Try
                ' Only buyer_paid_shipping_fee is taken from the escrow response. On a 403 or any
                ' other API error it stays 0 and the detail step still runs.
                Dim scResult_Payment_GetEscrowDetail As Payment_GetEscrowDetail_Response = myShopeeManager.Payment_GetEscrowDetail(BW_OrderID)
                If scResult_Payment_GetEscrowDetail.response IsNot Nothing Then
                    buyer_paid_shipping_fee = scResult_Payment_GetEscrowDetail.response.order_income.buyer_paid_shipping_fee
                End If
            Catch webEx As ShopeeV2OPAPI_WebException
                If webEx.StatusCode = HttpStatusCode.Forbidden Then
                    Exit Try
                End If
            End Try

            Dim ListOfOrderID As New List(Of String)
            ListOfOrderID.Add(BW_OrderID)
            Try
                Dim scResultOrderDetails As Order_GetOrderDetail_Response = myHelper.GetShopeeOrderDetailsByOrderID(myShopeeManager, ListOfOrderID.ToArray)

                If scResultOrderDetails IsNot Nothing AndAlso scResultOrderDetails.response.order_list IsNot Nothing Then
                    For Each scCur As Order_GetOrderDetail_Response.Order_List In scResultOrderDetails.response.order_list
                        myHelper.DoSaveShopeeOrderByOrderID(BW_OrderID, MyStore, myShopeeManager, scCur, buyer_paid_shipping_fee, CompanyID, myConnection)

                        ' The log entries for this order, store and company are deleted only after
                        ' a save returns without an exception, so a failed save leaves them in
                        ' place for another retry.
                        Dim vSQLDelete As String = "DELETE FROM AcShopeeOrderErrorLog WHERE SHP_OrderSN = @SHP_OrderSN#s AND AcShopeeStoreID = @AcShopeeStoreID#s AND AcCompanyID = @AcCompanyID#s"
                        Dim vcmdDelete As New SymeTra(vSQLDelete)
                        vcmdDelete.SetParameter("SHP_OrderSN", BW_OrderID, True)
                        vcmdDelete.SetParameter("AcShopeeStoreID", MyStore.AcShopeeStoreID, True)
                        vcmdDelete.SetParameter("AcCompanyID", CompanyID, True)

                        Dim oCloneCommand4 As New SqlCommand(vcmdDelete.GenerateScript(False), myConnection)
                        oCloneCommand4.CommandType = CommandType.Text
                        oCloneCommand4.CommandTimeout = 600
                        oCloneCommand4.ExecuteNonQuery()

                    Next
                End If
            Catch apiError As ShopeeV2OPAPI_WebException
                ' A 403 leaves the existing log rows untouched. Any other error adds a log entry
                ' for the order through DoAddToShopeeOrderErrorLog.
                If apiError.StatusCode = HttpStatusCode.Forbidden Then
                    GoTo NextLog
                Else
                    DoAddToShopeeOrderErrorLog(MyStore.AcShopeeStoreID, BW_OrderID, CompanyID, apiError.Message, myConnection)

                End If
            End Try
NextLog:

        Next
    End Sub


    ''' <summary>
    ''' Writes one "Download Order" error entry through the stored procedure, using a new GUID as
    ''' its ID, so that DoRedownloadOrders picks the order up on a later run for the same store and
    ''' company.
    ''' </summary>
    Private Sub DoAddToShopeeOrderErrorLog(ByVal paramStoreID As String, ByVal paramOrderID As String, ByVal paramCompanyID As String, ByVal paramErrorMessage As String, ByVal myConnection As SqlConnection)
        Dim vCurTime As Date = DateAndTime.Now

        ' The EXEC statement is rendered to text by SymeTra from the parameters set below and run
        ' as a plain text command.
        Dim vSQL As New SymeTra("EXEC dbo.pfMarketplaceShopeeOrderErrorLogAddNewUpdateExists @AcShopeeOrderErrorLogID#s, @AcShopeeStoreID#s, @SHP_OrderSN#s, @AcCompanyID#s, @Activity_Type#s, @Activity_Date#t, @Activity_Timestamp#t, @ErrorMessage#s, @JSON_Request#s, @JSON_Result#s, @UserID#s")
        With vSQL
            .SetParameter("AcShopeeOrderErrorLogID", Guid.NewGuid().ToString, True)
            .SetParameter("AcShopeeStoreID", paramStoreID, True)
            .SetParameter("SHP_OrderSN", paramOrderID, True)
            .SetParameter("AcCompanyID", paramCompanyID, True)
            .SetParameter("Activity_Type", "Download Order", True)
            ' The same captured time fills both the date-only field and the full timestamp, so the
            ' two always describe the same moment.
            .SetParameter("Activity_Date", vCurTime.Date)
            .SetParameter("Activity_Timestamp", vCurTime)
            .SetParameter("ErrorMessage", paramErrorMessage, True)
            ' No request or response JSON is available at this point, so both fields are empty.
            .SetParameter("JSON_Request", String.Empty, True)
            .SetParameter("JSON_Result", String.Empty, True)
            .SetParameter("UserID", "PROCESS MANAGER", True)
        End With

        Dim cmdEXEC As New SqlCommand(vSQL.GenerateScript(False), myConnection)
        cmdEXEC.CommandType = CommandType.Text
        cmdEXEC.CommandTimeout = 600

        cmdEXEC.ExecuteNonQuery()

    End Sub
    ''' <summary>
    ''' Uses the non-V2 manager to look up the buyer-paid shipping fee. It returns the fee from
    ''' paymentinfo.order_income when OrderAPI_GetBuyerPaidShippingFee returns True, and 0
    ''' otherwise.
    ''' </summary>
    Private Function DoGetBuyerPaidShippingFee(ByVal paramShopeeManager As SmartShopeeOPManager, ByVal paramOrderID As String) As Decimal
        Dim paymentinfo As New SmartShopeeOP_OrderAPI_MyIncome
        ' The JSON request and result strings are passed to the API call but are not read again in
        ' this method.
        Dim scJSON_Request As String = String.Empty
        Dim scJSON_Result As String = String.Empty

        Dim vResult As Decimal = 0

        If paramShopeeManager.OrderAPI_GetBuyerPaidShippingFee(paymentinfo, paramOrderID, scJSON_Request, scJSON_Result) Then
            With paymentinfo.order_income
                vResult = .buyer_paid_shipping_fee
            End With
        End If

        Return vResult
    End Function

End Class
