' Downloads marketplace data into the database for the SmartSyncManager partial class. The TikTok
' product and order routines loop over the store rows flagged for automatic download. They build a
' manager and helper for each store and report progress through pbarMaster and lblProgress, which
' the caller must assign first. Errors from each store's download are collected into a
' StringBuilder, and its text is returned. The other members save a product through a stored
' procedure, resolve a Lazada order header ID and write Lazada order line items. Every member
' works on the caller's SqlConnection and never opens or closes it, so it must already be open
' before any ExecuteNonQuery runs.
Imports System.Data.SqlClient
Imports System.Text
Imports SmartAccLibrary

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Both DoProcess methods reset this bar for every store and leave it at Maximum 100 and
    ''' Position 100 when they finish.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Gets per-product status text during the product download and "Process Completed" at the end
    ''' of either DoProcess method.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl


    ''' <summary>
    ''' Returns the error messages gathered across all stores, one per line, or an empty string if
    ''' every store succeeded. A store with no products still runs its stock-matching step when its
    ''' row asks for it.
    ''' </summary>
    Public Function DoProcess_Download_TikTok_Products(ByVal paramConnection As SqlConnection) As String

        ' Only a second reference to paramConnection, so both names point to the same connection
        ' object.
        Dim LocalConnectionAsDtTikTokCheck As SqlConnection
        'LocalConnectionAsDt has been pass into inner function

        LocalConnectionAsDtTikTokCheck = paramConnection

        Dim dtTikTokShops As DataTable = New DataTable
        ' Only active stores that have an AcTikTokStoreID and have automatic product download
        ' switched on are selected. SqlDataAdapter.Fill opens a closed connection itself and
        ' closes it again afterwards.
        Using cmdAdapter = New SqlDataAdapter("SELECT * FROM AcTikTokStore WHERE IsActive = 'Y' AND AcTikTokStoreID IS NOT NULL AND IsAutoDownloadProducts = 'Y'", LocalConnectionAsDtTikTokCheck)
            cmdAdapter.Fill(dtTikTokShops)
            ' Pumps pending window messages so the UI stays responsive, because this work runs on
            ' the calling thread.
            Application.DoEvents()

        End Using

        Dim n As Integer = 0
        Dim sLog = New StringBuilder

        ' n indexes the store rows in order, and an empty result table skips the loop entirely.
        Do While n <= dtTikTokShops.Rows.Count - 1
            'Loop Shop
            Dim drSrc As DataRow = dtTikTokShops.Rows(n)
            Dim myStore As New SmartTikTokStore(drSrc)
            ' The manager and helper are rebuilt from each store row, so every download call
            ' targets that row's store.
            Dim mgr As New TikTok.SmartTikTokManager(myStore, paramConnection)
            Dim myTTHelper As New SmartTikTokHelper(mgr)

            Try
                ' This empty list is replaced at once by the helper's return value, which holds
                ' one response per page of products.
                Dim lsAll As List(Of TikTok.POCO.GetProductList_ResponseParam) = New List(Of TikTok.POCO.GetProductList_ResponseParam)
                lsAll = myTTHelper.GetTikTokProductList()


                Dim iCnt As Integer = 0
                Dim iCrStep As Integer = 0

                ' A first pass adds up the products on every page so the progress maximum is known
                ' before any download starts. Pages with null data are skipped here and again in
                ' the second pass. For example, pages of 50, 50 and 12 products give iCnt = 112,
                ' and the label counts from [1/112] to [112/112].
                For Each rsp In lsAll
                    If Not rsp.data Is Nothing Then
                        iCnt += rsp.data.products.Count
                    End If
                Next
                ' Resetting here makes the bar restart from zero for each store instead of running
                ' across all stores.
                pbarMaster.Position = 0
                pbarMaster.Properties.Maximum = iCnt


                For Each rsp In lsAll
                    If rsp.data Is Nothing Then Continue For
                    For Each item In rsp.data.products
                        ' iCrStep keeps counting across all pages of the store, so it matches the
                        ' total in iCnt instead of restarting on each page.
                        iCrStep += 1
                        pbarMaster.Position += 1
                        lblProgress.Text = String.Format("Downloading from TikTok [{0}] [{1}/{2}]...", myStore.AcTikTokStoreDesc, iCrStep.ToString, iCnt.ToString)
                        Application.DoEvents()
                        ' Each product is fetched and saved one by one by its ID, converted to a
                        ' string, on the shared connection.
                        myTTHelper.DownloadAndSaveTikTokProductByID(myStore.AcTikTokStoreID, myStore.AcCompanyID, CStr(item.id), LocalConnectionAsDtTikTokCheck)

                    Next
                Next

            Catch ex As Exception
                ' An exception stops the remaining products of this store only. Its message is
                ' logged, and the loop goes on to the stock match and then the next store.
                sLog.AppendLine(ex.Message)
            End Try

            ' Runs after the Try, so stock matching happens even when the download failed part
            ' way. An exception here is not caught, so it leaves the method and skips the
            ' remaining stores and the final progress update.
            If drSrc("IsMatchWithStockID").ToString = "Y" Then
                Dim sqlCmd As SqlCommand
                sqlCmd = New SqlCommand("pfMarketplaceTikTokProductMatchStock", LocalConnectionAsDtTikTokCheck)
                sqlCmd.CommandType = CommandType.StoredProcedure
                ' The timeout is in seconds, so the matching procedure may run for up to ten
                ' minutes.
                sqlCmd.CommandTimeout = 600
                With sqlCmd.Parameters
                    .AddWithValue("AcCompanyID", drSrc("AcCompanyID").ToString)
                    .AddWithValue("AcTikTokStoreID", myStore.AcTikTokStoreID)
                    sqlCmd.ExecuteNonQuery()
                End With
            End If

            n = n + 1
        Loop

        ' Forces the bar to read full whatever the last store's count was, including when there
        ' were no stores.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        Return sLog.ToString

    End Function
    ''' <summary>
    ''' For each store flagged for automatic order download, downloads orders created from a number
    ''' of days back until the moment this method started. Per-store failures are logged and the
    ''' returned text holds those messages.
    ''' </summary>
    Public Function DoProcess_Download_TikTok_Orders(ByVal paramConnection As SqlConnection) As String

        Dim LocalConnectionAsDtTikTokCheck As SqlConnection
        'LocalConnectionAsDt has been pass into inner function
        Dim dtmNow As DateTime = Now

        LocalConnectionAsDtTikTokCheck = paramConnection

        Dim dtTikTokShops As DataTable = New DataTable
        Using cmdAdapter = New SqlDataAdapter("SELECT * FROM AcTikTokStore WHERE IsActive = 'Y' AND AcTikTokStoreID IS NOT NULL AND IsAutoDownloadOrders = 'Y'", LocalConnectionAsDtTikTokCheck)
            cmdAdapter.Fill(dtTikTokShops)
            Application.DoEvents()

        End Using

        Dim n As Integer = 0
        Dim sLog = New StringBuilder

        Do While n <= dtTikTokShops.Rows.Count - 1
            'Loop Shop
            Dim drSrc As DataRow = dtTikTokShops.Rows(n)
            Dim myStore As New SmartTikTokStore(drSrc)

            Dim iOffSetDays As Integer
            ' The day count from the store row is negated to give a backward offset. For example,
            ' 7 becomes -7. This conversion sits outside the Try, so a conversion error leaves the
            ' method instead of being logged.
            iOffSetDays = Convert.ToInt32(drSrc("TT_OrderDownloadFromDays") * -1)

            ' Now.Date is midnight, so the window starts at the beginning of that day. With 7 days
            ' and a run on the 15th, the window starts at 00:00 on the 8th.
            Dim dtmFrom As DateTime = Now.Date.AddDays(iOffSetDays)

            Dim mgr As New TikTok.SmartTikTokManager(myStore, paramConnection)
            ' This helper is given the progress controls, so it updates the bar and label itself
            ' during the order download.
            Dim myTTHelper As New SmartTikTokHelper(mgr, pbarMaster, lblProgress)

            Try

                ' sLog is passed in so the helper can add its own messages to the same log this
                ' method returns. dtmNow was captured once, so every store shares the same end
                ' time.
                myTTHelper.DownloadAndSaveTikTokOrders(myStore, drSrc("AcCompanyID"), dtmFrom, dtmNow, sLog, paramConnection)

            Catch ex As Exception
                ' A heading followed by two line breaks and then the exception message separates
                ' this store's failure in the log.
                sLog.AppendLine(String.Format("Error downloading orders from TikTok.{0}{0}{1}", vbCrLf, ex.Message))
            End Try

            dtmFrom = Now.Date.AddDays(-30)
            n = n + 1
        Loop

        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        Return sLog.ToString

    End Function

    ''' <summary>
    ''' Sends every field of the product to the add-or-update stored procedure as a parameter of the
    ''' same name, then runs it once. EditBy goes in as AcUserID.
    ''' </summary>
    Public Sub DoProductSaveToDatabase(ByVal paramProduct As AcCalteVanProductM, paramConnection As SqlConnection)

        ' The Using block disposes the command even when ExecuteNonQuery throws.
        Using sqlcmd As New SqlCommand("pfMarketplaceCalteVanProductAddNewUpdateExists", paramConnection)
        sqlcmd.CommandType = CommandType.StoredProcedure
        sqlcmd.CommandTimeout = 600
        With sqlcmd.Parameters
            .AddWithValue("AcCalteVanStoreID", paramProduct.AcCalteVanStoreID)
            .AddWithValue("AcCompanyID", paramProduct.AcCompanyID)
            .AddWithValue("AcStockID", paramProduct.AcStockID)
            .AddWithValue("AcStockUOMID", paramProduct.AcStockUOMID)

            .AddWithValue("SG_ID", paramProduct.SG_ID)
            .AddWithValue("SG_Manufacturer", paramProduct.SG_Manufacturer)
            .AddWithValue("SG_SKU_Model", paramProduct.SG_SKU_Model)
            .AddWithValue("SG_Product_Price", paramProduct.SG_Product_Price)
            .AddWithValue("SG_Selling_Price", paramProduct.SG_Selling_Price)
            .AddWithValue("SG_Original_Product_Price", paramProduct.SG_Original_Product_Price)
            .AddWithValue("SG_GST_Status", paramProduct.SG_GST_Status)
            .AddWithValue("SG_Tax_Class_Id", paramProduct.SG_Tax_Class_Id)
            .AddWithValue("SG_Tax_Class_Name", paramProduct.SG_Tax_Class_Name)
            .AddWithValue("SG_Quantity", paramProduct.SG_Quantity)
            .AddWithValue("SG_Subtract", paramProduct.SG_Subtract)
            .AddWithValue("SG_Status", paramProduct.SG_Status)
            .AddWithValue("SG_Date_Added", paramProduct.SG_Date_Added)
            .AddWithValue("SG_Date_Modified", paramProduct.SG_Date_Modified)
            .AddWithValue("SG_Weight_Class", paramProduct.SG_Weight_Class)
            .AddWithValue("SG_Length_Class", paramProduct.SG_Length_Class)
            .AddWithValue("SG_Weight", paramProduct.SG_Weight)
            .AddWithValue("SG_Length", paramProduct.SG_Length)
            .AddWithValue("SG_Width", paramProduct.SG_Width)
            .AddWithValue("SG_Height", paramProduct.SG_Height)
            .AddWithValue("SG_SEO_Keyword", paramProduct.SG_SEO_Keyword)
            .AddWithValue("SG_Main_Image", paramProduct.SG_Main_Image)
            .AddWithValue("SG_Image_1", paramProduct.SG_Image_1)
            .AddWithValue("SG_Image_2", paramProduct.SG_Image_2)
            .AddWithValue("SG_Image_3", paramProduct.SG_Image_3)
            .AddWithValue("SG_Image_4", paramProduct.SG_Image_4)
            .AddWithValue("SG_Image_5", paramProduct.SG_Image_5)
            .AddWithValue("SG_Image_6", paramProduct.SG_Image_6)
            .AddWithValue("SG_Image_7", paramProduct.SG_Image_7)
            .AddWithValue("SG_Image_8", paramProduct.SG_Image_8)
            .AddWithValue("SG_PreOrder", paramProduct.SG_PreOrder)
            .AddWithValue("SG_Minimum", paramProduct.SG_Minimum)
            .AddWithValue("SG_Maximum", paramProduct.SG_Maximum)
            .AddWithValue("SG_Free_Shipping", paramProduct.SG_Free_Shipping)
            .AddWithValue("SG_Stock_Status", paramProduct.SG_Stock_Status)
            .AddWithValue("SG_Cost", paramProduct.SG_Cost)
            .AddWithValue("SG_Required_Shipping", paramProduct.SG_Required_Shipping)
            .AddWithValue("SG_Product_Language_Id", paramProduct.SG_Product_Language_Id)
            .AddWithValue("SG_Product_Name", paramProduct.SG_Product_Name)
            .AddWithValue("SG_Product_Description", paramProduct.SG_Product_Description)
            .AddWithValue("SG_Product_Meta_Description", paramProduct.SG_Product_Meta_Description)
            .AddWithValue("SG_Product_Meta_Keyword", paramProduct.SG_Product_Meta_Keyword)
            .AddWithValue("SG_Product_Tag", paramProduct.SG_Product_Tag)
            .AddWithValue("SG_Product_Page_Title", paramProduct.SG_Product_Page_Title)
            .AddWithValue("SG_Product_Highlight", paramProduct.SG_Product_Highlight)
            .AddWithValue("SG_Product_WhatBox", paramProduct.SG_Product_WhatBox)
            .AddWithValue("SG_Category_ID", paramProduct.SG_Category_ID)
            .AddWithValue("SG_Category_Name", paramProduct.SG_Category_Name)
            .AddWithValue("SG_JsonResult", paramProduct.SG_JsonResult)
            ' The editing user is passed under the procedure's AcUserID parameter name, not under
            ' a name matching the property.
            .AddWithValue("AcUserID", paramProduct.EditBy)

            .AddWithValue("SG_Variant_Radio", paramProduct.SG_Variant_Radio)
            .AddWithValue("SG_Variant_SKU", paramProduct.SG_Variant_SKU)
            .AddWithValue("SG_Variant_Price", paramProduct.SG_Variant_Price)
            .AddWithValue("SG_Variant_Price_Prefix", paramProduct.SG_Variant_Price_Prefix)
            .AddWithValue("SG_Variant_Product_Option_Value_ID", paramProduct.SG_Variant_Product_Option_Value_ID)
            .AddWithValue("SG_Variant_Option_Value_ID", paramProduct.SG_Variant_Option_Value_ID)
            .AddWithValue("SG_Variant_Quantity", paramProduct.SG_Variant_Quantity)
            ' The parameter name is spelled Substract while the property is SG_Variant_Subtract.
            ' The parameter name must match the procedure's declared parameter.
            .AddWithValue("SG_Variant_Substract", paramProduct.SG_Variant_Subtract)
            .AddWithValue("SG_Variant_Weight", paramProduct.SG_Variant_Weight)

            .AddWithValue("SG_Option_ID", paramProduct.SG_Option_ID)
            .AddWithValue("SG_Option_Product_Option_ID", paramProduct.SG_Option_Product_Option_ID)
            .AddWithValue("SG_Option_Name", paramProduct.SG_Option_Name)
            .AddWithValue("SG_Option_Type", paramProduct.SG_Option_Type)
            .AddWithValue("SG_Option_Required", paramProduct.SG_Option_Required)
            sqlcmd.ExecuteNonQuery()
        End With
        End Using

    End Sub


    ''' <summary>
    ''' Returns the existing AcLazadaOrdermID for the company, store and Lazada order ID, or a new
    ''' GUID string when no header exists yet. Before the header is saved, each call returns a
    ''' different GUID.
    ''' </summary>
    Public Shared Function GetNewLazadaTransactionID(paramAcCompanyID As String, paramAcLazadaStoreID As String, paramLZD_OrderId As Long, paramConnection As SqlConnection) As String


        Dim LocalConnection As SqlConnection

        LocalConnection = paramConnection

        ' The GUID is created up front so it is the fallback whenever no matching row is read.
        Dim sTransID As String = Guid.NewGuid.ToString
        Dim dt As DataTable = New DataTable
        ' All three keys are passed as parameters, so their values are never built into the SQL
        ' text.
        Using cmdAdapter = New SqlDataAdapter("SELECT AcLazadaOrdermID FROM AcLazadaOrderM WHERE AcCompanyID = @AcCompanyID AND AcLazadaStoreID = @AcLazadaStoreID AND LZD_OrderId = @LZD_OrderId", LocalConnection)
            With cmdAdapter
                .SelectCommand.Parameters.AddWithValue("AcCompanyID", paramAcCompanyID)
                .SelectCommand.Parameters.AddWithValue("AcLazadaStoreID", paramAcLazadaStoreID)
                .SelectCommand.Parameters.AddWithValue("LZD_OrderId", paramLZD_OrderId)
                .Fill(dt)
                Application.DoEvents()
            End With
        End Using

        Try
            ' If several headers match, only the first row returned is used.
            If dt.Rows.Count > 0 Then
                ' A failure while reading the column is swallowed and the new GUID is returned.
                ' Errors from Fill above are outside the Try and reach the caller.
                sTransID = dt.Rows(0).Item("AcLazadaOrdermID").ToString

            End If

        Catch ex As Exception

        End Try

        Return sTransID

    End Function

    ''' <summary>
    ''' Fetches the line items of one Lazada order and saves each through the add-or-update
    ''' procedure under the given header ID. If the API call returns False, no rows are written and
    ''' its error is thrown to the caller.
    ''' </summary>
    Private Sub DoGetLazadaOrderItems_ByOrderID(ByVal myStore As SmartLazadaOPStore, _
                                                ByVal sOrderID As String, _
                                                ByVal sAcLazadaOrderMID As String, _
                                                ByVal sAcCompanyID As String, _
                                                ByRef bIsContinue As Boolean, _
                                                ByRef sbOrderD As StringBuilder, _
                                                ByVal sConnection As SqlConnection)

        Dim LocalConnectionAsDtCheck As SqlConnection
        'LocalConnectionAsDt has been pass into inner function

        LocalConnectionAsDtCheck = sConnection


        ' A new Lazada manager is built for each call from the store passed in.
        Dim mgrLazadaOP As New SmartLazadaOPManager(myStore)
        Dim retOp_GetOrderItems As SmartLazadaOP_OrderAPI_GetOrderItems = Nothing
        Dim retErr As SmartLazadaOP_ErrorResponse = Nothing
        Dim sReqID As String = String.Empty
        Dim sResult As String = String.Empty
        ' When the call returns True, the order items are read from retOp_GetOrderItems. When it
        ' returns False, retErr supplies the error message.
        Dim bRet As Boolean = mgrLazadaOP.GetOrdersItems(retOp_GetOrderItems, _
                                                        sOrderID, _
                                                        retErr, _
                                                        sReqID, _
                                                        sResult)
        If bRet Then
            For Each oitem In retOp_GetOrderItems.Data

                ' One command is built and run for each line item. The detail ID is a new GUID
                ' every time, so whether a rerun updates an existing row depends on how the
                ' procedure matches rows.
                Dim sqlcmd As New SqlCommand("pfims50860AcLazadaOrderDAddNewUpdateExists", LocalConnectionAsDtCheck)
                sqlcmd.CommandType = CommandType.StoredProcedure
                sqlcmd.CommandTimeout = 600
                With sqlcmd.Parameters
                    .AddWithValue("AcLazadaOrderDID", Guid.NewGuid.ToString)
                    .AddWithValue("AcLazadaOrderMID", sAcLazadaOrderMID)
                    .AddWithValue("AcLazadaStoreID", myStore.AcLazadaStoreID)
                    .AddWithValue("AcCompanyID", sAcCompanyID)

                    ' Stock and UOM IDs are sent empty because this routine does not link line
                    ' items to stock.
                    .AddWithValue("AcStockID", String.Empty)
                    .AddWithValue("AcStockUOMID", String.Empty)

                    .AddWithValue("LZD_OrderItemId", oitem.Order_Item_ID)
                    .AddWithValue("LZD_OrderId", oitem.Order_ID)
                    .AddWithValue("LZD_ShopId", oitem.Shop_ID)
                    .AddWithValue("LZD_Name", oitem.Name)
                    .AddWithValue("LZD_SKU", oitem.SKU)
                    .AddWithValue("LZD_ShopSKU", oitem.Shop_SKU)
                    .AddWithValue("LZD_ShippingType", oitem.Shipping_Type)
                    .AddWithValue("LZD_ItemPrice", oitem.Item_Price)
                    .AddWithValue("LZD_PaidPrice", oitem.Paid_Price)
                    .AddWithValue("LZD_Currency", oitem.Currency)

                    ' The amount fields arrive as strings. A null or empty value is sent as 0, and
                    ' any other text is passed through unchanged for the server to convert. For
                    ' example, "" becomes 0 while "1.50" is sent as "1.50".
                    If String.IsNullOrEmpty(oitem.Waller_Credits) Then
                        .AddWithValue("LZD_WalletCredits", 0)
                    Else
                        .AddWithValue("LZD_WalletCredits", oitem.Waller_Credits)
                    End If

                    If String.IsNullOrEmpty(oitem.Tax_Amount) Then
                        .AddWithValue("LZD_TaxAmount", 0)
                    Else
                        .AddWithValue("LZD_TaxAmount", oitem.Tax_Amount)
                    End If
                    If String.IsNullOrEmpty(oitem.Shipping_Amount) Then
                        .AddWithValue("LZD_ShippingAmount", 0)
                    Else
                        .AddWithValue("LZD_ShippingAmount", oitem.Shipping_Amount)
                    End If

                    If String.IsNullOrEmpty(oitem.Shipping_Service_Cost) Then
                        .AddWithValue("LZD_ShippingServiceCost", 0)
                    Else
                        .AddWithValue("LZD_ShippingServiceCost", oitem.Shipping_Service_Cost)
                    End If

                    If String.IsNullOrEmpty(oitem.Voucher_Amount) Then
                        .AddWithValue("LZD_VoucherAmount", 0)
                    Else
                        .AddWithValue("LZD_VoucherAmount", oitem.Voucher_Amount)
                    End If

                    .AddWithValue("LZD_VoucherCode", oitem.Voucher_Code)

                    .AddWithValue("LZD_Status", oitem.Status)
                    .AddWithValue("LZD_ShipmentProvider", oitem.Shipment_Provider)
                    .AddWithValue("LZD_IsDigital", oitem.Is_Digital)
                    .AddWithValue("LZD_DigitalDeliveryInfo", oitem.Digital_Delivery_Info)
                    .AddWithValue("LZD_TrackingCode", oitem.Tracking_Code)
                    .AddWithValue("LZD_TrackingCodePre", oitem.Tracking_Code_Pre)
                    .AddWithValue("LZD_Reason", oitem.Reason)
                    .AddWithValue("LZD_ReasonDetail", oitem.Reason_Detail)
                    .AddWithValue("LZD_PurchaseOrderId", oitem.Purchase_Order_ID)
                    .AddWithValue("LZD_PurchaseOrderNumber", oitem.Purchase_Order_Number)

                    .AddWithValue("LZD_PackageId", oitem.Package_ID)

                    ' DateTime.TryParse sets its output to DateTime.MinValue when parsing fails,
                    ' so the value is reset to SmartMinDate after a failed parse. The same pattern
                    ' is repeated for the created and updated times.
                    Dim dtLZD_PromisedShippingTime As DateTime = SmartMinDate()
                    If Not DateTime.TryParse(oitem.Promised_Shipping_Time, dtLZD_PromisedShippingTime) Then
                        dtLZD_PromisedShippingTime = SmartMinDate()
                    End If
                    .AddWithValue("LZD_PromisedShippingTime", dtLZD_PromisedShippingTime)

                    .AddWithValue("LZD_ExtraAttributes", oitem.Extra_Attributes)
                    .AddWithValue("LZD_ShippingProviderType", oitem.Shipping_Provider_Type)

                    Dim dtLZD_CreatedAt As DateTime = SmartMinDate()
                    If Not DateTime.TryParse(oitem.Created_At, dtLZD_CreatedAt) Then
                        dtLZD_CreatedAt = SmartMinDate()
                    End If

                    Dim dtLZD_UpdatedAt As DateTime = SmartMinDate()
                    If Not DateTime.TryParse(oitem.Updated_At, dtLZD_UpdatedAt) Then
                        dtLZD_UpdatedAt = SmartMinDate()
                    End If

                    .AddWithValue("LZD_CreatedAt", dtLZD_CreatedAt)
                    .AddWithValue("LZD_UpdatedAt", dtLZD_UpdatedAt)

                    .AddWithValue("LZD_ReturnStatus", oitem.Return_Status)

                    .AddWithValue("LZD_ProductMainImage", oitem.Product_Main_Image)
                    .AddWithValue("LZD_Variation", oitem.Variation)
                    .AddWithValue("LZD_ProductDetailUrl", oitem.Product_Detail_URL)
                    .AddWithValue("LZD_InvoiceNumber", oitem.Invoice_Number)
                    .AddWithValue("LZD_WarehouseCode", oitem.Warehouse_Code)

                    ' Rows written here always record the fixed user "SMART" and a Stamp of 0.
                    .AddWithValue("UserID", "SMART")
                    .AddWithValue("Stamp", 0)

                    'Related to Lazada Marketplace version 1.2
                    'Add New Voucher VoucherCodeSeller VoucherCodePlatform VoucherSeller VoucherPlatform VoucherSeller_Lpi VoucherPlatform_Lpi
                    .AddWithValue("LZD_VoucherCodeSeller", oitem.voucher_code_seller)
                    .AddWithValue("LZD_VoucherCodePlatform", oitem.voucher_code_platform)

                    ' The seller and platform voucher amounts follow the same rule as the other
                    ' amounts, with null or empty sent as 0.
                    If String.IsNullOrEmpty(oitem.voucher_seller) Then
                        .AddWithValue("LZD_VoucherSeller", 0)
                    Else
                        .AddWithValue("LZD_VoucherSeller", oitem.voucher_seller)
                    End If
                    If String.IsNullOrEmpty(oitem.voucher_platform) Then
                        .AddWithValue("LZD_VoucherPlatform", 0)
                    Else
                        .AddWithValue("LZD_VoucherPlatform", oitem.voucher_platform)
                    End If

                    If String.IsNullOrEmpty(oitem.voucher_seller_lpi) Then
                        .AddWithValue("LZD_VoucherSeller_Lpi", 0)
                    Else
                        .AddWithValue("LZD_VoucherSeller_Lpi", oitem.voucher_seller_lpi)
                    End If
                    If String.IsNullOrEmpty(oitem.voucher_platform_lpi) Then
                        .AddWithValue("LZD_VoucherPlatform_Lpi", 0)
                    Else
                        .AddWithValue("LZD_VoucherPlatform_Lpi", oitem.voucher_platform_lpi)
                    End If

                End With
                ' An exception on any item stops the remaining items. Rows already written for
                ' this order stay in place, since no transaction wraps them.
                sqlcmd.ExecuteNonQuery()
            Next
        Else
            ' The error message is prefixed with the order ID, for example "12345: message", so
            ' the caller can tell which order failed.
            Throw New Exception(sOrderID & ": " & retErr.Message)
        End If
    End Sub


End Class
