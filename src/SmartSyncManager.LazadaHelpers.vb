' Moves Lazada marketplace data between the Lazada open-platform client and SQL Server for the
' sync manager. Product details for one seller SKU are fetched and written over the matching
' AcLazadaProductM rows. A stored procedure supplies the pending stock quantity, and an order
' header ID is either looked up or minted as a new GUID. Order line items are saved in one of two
' ways: for a single order, one procedure call runs per item right away; for many orders, EXEC
' scripts are generated and grouped into batches that the caller runs later. Every method works on
' the SqlConnection passed in; the methods that call ExecuteNonQuery need it already open, while
' DataAdapter.Fill opens and closes a closed connection by itself.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Button
Imports BoostApiSDK
Imports BoostApiSDK.BoostApiModel.BoostApiResponse
Imports CsvHelper
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json
Imports SmartAccLibrary
Imports SmartGrabFoodIntegration
Imports SmartGrabMartIntegration

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Reads the pending quantity for one seller SKU in one store and company through a stored
    ''' procedure. When no rows come back, the result stays 0. When several rows come back, the loop
    ''' overwrites iResult on each row, so the last row's PendingQuantity is returned. CInt throws
    ''' on a DBNull value in that column.
    ''' </summary>
    Private Function GetLazadaPendingQuantity(ByVal paramProductSKU As String, ByVal paramStoreID As String, ByVal paramCompanyID As String, ByVal paramConnection As SqlClient.SqlConnection) As Integer
        Dim iResult As Integer = 0
        Dim mystr = "pfMarketplaceLazadaSyncQuantityGetPendingQuantity"

        Dim MyData As New DataTable
        Using MyAdapter As New SqlClient.SqlDataAdapter(mystr, paramConnection)
            MyAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
            ' The 600-second timeout covers the procedure call only. The adapter is disposed when
            ' the Using block ends, but MyData keeps the filled rows for the loop below.
            MyAdapter.SelectCommand.CommandTimeout = 600

            Dim myparam = MyAdapter.SelectCommand.Parameters
            myparam.AddWithValue("AcCompanyID", paramCompanyID)
            myparam.AddWithValue("AcLazadaStoreID", paramStoreID)
            myparam.AddWithValue("LazadaProductSKU", paramProductSKU)

            MyAdapter.Fill(MyData)
        End Using

        For Each Row As DataRow In MyData.Rows
            iResult = CInt(Row("PendingQuantity"))
        Next


        Return iResult
    End Function

    ''' <summary>
    ''' Refreshes the stored copy of a product SKU from Lazada. The SKU is sent as a one-element
    ''' JSON array, so ABC goes out as ["ABC"]. Every SKU of every product returned is written to
    ''' the AcLazadaProductM row with the same store and seller SKU. This is an UPDATE only, so a
    ''' SKU without a row changes nothing and no row is inserted. If the API call returns False,
    ''' nothing is written, logged or thrown, and sbErrorResponse, sUrl and sResponse are not read
    ''' afterwards.
    ''' </summary>
    Private Sub DoDownloadLazadaProductByID(paramStore As SmartLazadaOPStore, ByVal paramProductSKU As String, ByVal paramCompanyID As String, ByVal paramConnection As SqlClient.SqlConnection)
        Dim sbProductJson As New StringBuilder
        Dim listProd As New List(Of String) From {paramProductSKU}
        Dim json = JsonConvert.SerializeObject(listProd)

        Dim LZDOP = New SmartLazadaOPManager(paramStore)

        Dim objProduct As New SmartLazadaOP_ProductAPI_GetProducts
        Dim sbErrorResponse As SmartLazadaOP_ErrorResponse = Nothing
        Dim sUrl As String = String.Empty
        Dim sResponse As String = String.Empty
        If LZDOP.GetProducts_BySellerSKU(objProduct, json, sbErrorResponse, sUrl, sResponse) Then
            For Each Prod In objProduct.Data.Products
                For Each SKU In Prod.SKUs
                    ' Each SKU has its own Try, so a failed update is logged through DoAddLog and
                    ' the loop moves on to the next SKU instead of stopping the download.
                    Try
                        ' ExecuteNonQuery does not open the connection, so paramConnection must
                        ' already be open. EditDate is set by the server clock and Stamp goes up
                        ' by one on every successful update of the row.
                        Dim command As New SqlClient.SqlCommand("UPDATE AcLazadaProductM SET LZD_PrimaryCategory=@LZD_PrimaryCategory,LZD_Name=@LZD_Name,LZD_Price=@LZD_Price,LZD_SpecialPrice=@LZD_SpecialPrice,LZD_SpecialTimeFormat=@LZD_SpecialTimeFormat,LZD_SpecialFromDate=@LZD_SpecialFromDate,LZD_SpecialFromTime=@LZD_SpecialFromTime,LZD_SpecialToDate=@LZD_SpecialToDate,LZD_SpecialToTime=@LZD_SpecialToTime,LZD_Quantity=@LZD_Quantity,LZD_QuantityAvailable=@LZD_QuantityAvailable,LZD_Brand=@LZD_Brand,LZD_Model=@LZD_Model,LZD_Status=@LZD_Status, LZD_URL=@LZD_URL,LZD_Image1=@LZD_Image1,LZD_Image2=@LZD_Image2,LZD_Image3=@LZD_Image3,LZD_Image4=@LZD_Image4,LZD_Image5=@LZD_Image5,LZD_Image6=@LZD_Image6,LZD_Image7=@LZD_Image7,LZD_Image8=@LZD_Image8,LZD_JsonResult=@LZD_JsonResult,EditBy=@EditBy,EditDate=GETDATE(),Stamp=Stamp+1 Where AcLazadaStoreID=@AcLazadaStoreID And LZD_SellerSKU=@LZD_SellerSKU", paramConnection)
                        With command
                            .CommandType = CommandType.Text
                            .CommandTimeout = 600

                            With .Parameters

                                .AddWithValue("@LZD_PrimaryCategory", Prod.Primary_Category)
                                .AddWithValue("@LZD_Name", Prod.Attributes.Name)
                                .AddWithValue("@LZD_Price", SKU.Price)
                                .AddWithValue("@LZD_SpecialPrice", SKU.Special_Price)
                                ' The special time format is always written as an empty string,
                                ' and the from-date always gets the low sentinel date; only the
                                ' time columns carry values from the API.
                                .AddWithValue("@LZD_SpecialTimeFormat", String.Empty)
                                .AddWithValue("@LZD_SpecialFromDate", "1900-01-01")
                                ' A start time is stored only when it is present, passes IsDate
                                ' and is later than the sentinel. A missing, unparseable or
                                ' earlier value stores the sentinel itself, so the column is never
                                ' left without a value.
                                If Not IsNothing(SKU.Special_From_Time) AndAlso IsDate(SKU.Special_From_Time) AndAlso SKU.Special_From_Time > "1900-01-01" Then
                                    .AddWithValue("@LZD_SpecialFromTime", SKU.Special_From_Time)
                                Else
                                    .AddWithValue("@LZD_SpecialFromTime", "1900-01-01")
                                End If
                                ' dToDateValid holds the API end time, or the sentinel when that
                                ' value is missing or invalid. It feeds SpecialToTime directly and
                                ' also serves as the fallback for SpecialToDate.
                                Dim dToDateValid As Date = "1900-01-01"
                                If Not IsNothing(SKU.Special_To_Time) AndAlso IsDate(SKU.Special_To_Time) AndAlso SKU.Special_To_Time > "1900-01-01" Then
                                    dToDateValid = SKU.Special_To_Time
                                End If

                                ' When Special_To_Date is unusable, the date part of the end time
                                ' is stored instead, so a SKU that only has an end time still gets
                                ' a matching to-date. When neither value is usable, both columns
                                ' get the sentinel.
                                If Not IsNothing(SKU.Special_To_Date) AndAlso IsDate(SKU.Special_To_Date) AndAlso SKU.Special_To_Date > "1900-01-01" Then
                                    .AddWithValue("@LZD_SpecialToDate", SKU.Special_To_Date)
                                Else
                                    .AddWithValue("@LZD_SpecialToDate", dToDateValid.Date)
                                End If
                                .AddWithValue("@LZD_SpecialToTime", dToDateValid)
                                .AddWithValue("@LZD_Quantity", SKU.Quantity)
                                .AddWithValue("@LZD_QuantityAvailable", SKU.Available)
                                ' A brand of Nothing is stored as an empty string; model, status
                                ' and URL are passed exactly as the API returned them.
                                If Prod.Attributes.Brand Is Nothing Then
                                    .AddWithValue("@LZD_Brand", String.Empty)
                                Else
                                    .AddWithValue("@LZD_Brand", Prod.Attributes.Brand)
                                End If
                                .AddWithValue("@LZD_Model", Prod.Attributes.Model)
                                .AddWithValue("@LZD_Status", SKU.Status)
                                .AddWithValue("@LZD_URL", SKU.Url)

                                ' Binds @LZD_Image1 through @LZD_Image8 from the first eight
                                ' images, using a one-based suffix for the zero-based index.
                                ' Missing or Nothing entries become empty strings. For example, a
                                ' SKU with three images fills Image1 to Image3 and blanks Image4
                                ' to Image8, and any images after the eighth are not stored.
                                For iCtr = 0 To 7
                                    Dim imgURL As String = String.Empty
                                    If SKU.Images.Count > iCtr AndAlso SKU.Images(iCtr) IsNot Nothing Then
                                        imgURL = CStr(SKU.Images.Item(iCtr))
                                    End If
                                    .AddWithValue(String.Format("@LZD_Image{0}", (iCtr + 1).ToString), imgURL)
                                Next

                                ' Builds a product that holds only the current SKU, so the JSON
                                ' stored on each row describes that SKU together with the shared
                                ' category and attributes, not its sibling SKUs.
                                Dim objProdTemp As New SmartLazadaOP_ProductAPI_GetProducts_Products
                                objProdTemp.Primary_Category = Prod.Primary_Category
                                objProdTemp.Attributes = Prod.Attributes
                                objProdTemp.SKUs.Add(SKU)


                                .AddWithValue("@LZD_JsonResult", JsonConvert.SerializeObject(objProdTemp))
                                .AddWithValue("@EditBy", "SMART")

                                ' The WHERE keys come from the store and from the SKU the API
                                ' returned, not from paramProductSKU, so each returned SKU updates
                                ' its own row.
                                .AddWithValue("@LZD_SellerSKU", SKU.SellerSku)
                                .AddWithValue("@AcLazadaStoreID", paramStore.AcLazadaStoreID)
                            End With
                            .ExecuteNonQuery()
                        End With

                    Catch ex As Exception
                        DoAddLog(String.Format("Failed to update Lazada SKU {0} of store {1}: {2}", SKU.SellerSku, paramStore.AcLazadaStoreID, ex.Message))
                    End Try
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the AcLazadaOrdermID already stored for this company, store and Lazada order, or a
    ''' fresh GUID string when no row exists. Callers therefore get a stable header ID for an order
    ''' seen before and a new one otherwise. Nothing is inserted here, so two calls for an order
    ''' that has not been saved return two different IDs. The method is Shared and needs no manager
    ''' instance.
    ''' </summary>
    Public Shared Function GetNewLazadaTransactionID(ByVal paramAcCompanyID As String,
                                                 ByVal paramAcLazadaStoreID As String,
                                                 ByVal paramLZD_OrderId As Long,
                                                 ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim ConnSQL As SqlClient.SqlConnection = paramConnection
        Dim LazadaTransID As String = Guid.NewGuid.ToString
        Dim MyData As New DataTable

        Using MyAdapter As New SqlClient.SqlDataAdapter("SELECT AcLazadaOrdermID FROM AcLazadaOrderM " +
                                                        "WHERE AcCompanyID = @AcCompanyID " +
                                                        "AND AcLazadaStoreID = @AcLazadaStoreID " +
                                                        "AND LZD_OrderId = @LZD_OrderId",
                                                        ConnSQL)
            MyAdapter.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramAcCompanyID)
            MyAdapter.SelectCommand.Parameters.AddWithValue("AcLazadaStoreID", paramAcLazadaStoreID)
            MyAdapter.SelectCommand.Parameters.AddWithValue("LZD_OrderId", paramLZD_OrderId)
            MyAdapter.Fill(MyData)
            ' Application.DoEvents lets the UI process pending messages after the query, so other
            ' event handlers can run before this method returns.
            Application.DoEvents()
        End Using

        ' When several rows match, the first one is taken. Any exception while reading it is
        ' swallowed, and the GUID created above is returned instead.
        Try
            If MyData.Rows.Count > 0 Then
                LazadaTransID = MyData.Rows(0)("AcLazadaOrdermID").ToString
            End If
        Catch ex As Exception

        End Try

        Return LazadaTransID
    End Function

    ''' <summary>
    ''' Writes the line items of one order straight to the database, with one procedure call per
    ''' item. If the item request returns False, nothing is written and its error is thrown.
    ''' </summary>
    Private Sub DoGetLazadaOrderItems_ByOrderID(myStore As SmartLazadaOPStore,
                                                    ByVal sOrderID As String,
                                                    ByVal sAcLazadaOrderMID As String,
                                                    ByVal sAcCompanyID As String,
                                                    ByRef bIsContinue As Boolean,
                                                    ByRef sbOrderD As StringBuilder,
                                                    ByVal sConnection As SqlClient.SqlConnection)
        Dim lzdOP = New SmartLazadaOPManager(myStore)
        Dim svrOPItems As SmartLazadaOP_OrderAPI_GetOrderItems = Nothing
        Dim iErrResponse As SmartLazadaOP_ErrorResponse = Nothing
        Dim sUrl As String = String.Empty
        Dim sResponse As String = String.Empty
        Dim ConnSQL As SqlClient.SqlConnection = sConnection

        ' On success, each item in svrOPItems.Data is sent to the procedure straight away on the
        ' open connection. No transaction wraps the loop, so an exception on one item stops the
        ' loop and leaves the items already sent in place.
        If lzdOP.GetOrdersItems(svrOPItems, sOrderID, iErrResponse, sUrl, sResponse) Then
            For Each dataOPItem In svrOPItems.Data
                Dim command As New SqlClient.SqlCommand("pfims50860AcLazadaOrderDAddNewUpdateExists", ConnSQL)
                With command
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = 600

                    With .Parameters
                        ' A new GUID is passed as AcLazadaOrderDID on every call, so running this
                        ' again for the same order sends a different detail ID each time.
                        .AddWithValue("AcLazadaOrderDID", Guid.NewGuid.ToString)
                        .AddWithValue("AcLazadaOrderMID", sAcLazadaOrderMID)
                        .AddWithValue("AcLazadaStoreID", myStore.AcLazadaStoreID)
                        .AddWithValue("AcCompanyID", sAcCompanyID)
                        ' Stock and unit IDs are sent empty; this method does not map Lazada items
                        ' to stock.
                        .AddWithValue("AcStockID", String.Empty)
                        .AddWithValue("AcStockUOMID", String.Empty)
                        .AddWithValue("LZD_OrderItemId", dataOPItem.Order_Item_ID)
                        .AddWithValue("LZD_OrderId", dataOPItem.Order_ID)
                        .AddWithValue("LZD_ShopId", dataOPItem.Shop_ID)
                        .AddWithValue("LZD_Name", dataOPItem.Name)
                        .AddWithValue("LZD_SKU", dataOPItem.SKU)
                        .AddWithValue("LZD_ShopSKU", dataOPItem.Shop_SKU)
                        .AddWithValue("LZD_ShippingType", dataOPItem.Shipping_Type)
                        .AddWithValue("LZD_ItemPrice", dataOPItem.Item_Price)
                        .AddWithValue("LZD_PaidPrice", dataOPItem.Paid_Price)
                        .AddWithValue("LZD_Currency", dataOPItem.Currency)
                        ' Amount strings that are Nothing or empty are sent as 0, so the parameter
                        ' always carries a value. Non-empty strings are passed on as text,
                        ' unchanged.
                        If String.IsNullOrEmpty(dataOPItem.Waller_Credits) Then
                            .AddWithValue("LZD_WalletCredits", 0)
                        Else
                            .AddWithValue("LZD_WalletCredits", dataOPItem.Waller_Credits)
                        End If
                        If String.IsNullOrEmpty(dataOPItem.Tax_Amount) Then
                            .AddWithValue("LZD_TaxAmount", 0)
                        Else
                            .AddWithValue("LZD_TaxAmount", dataOPItem.Tax_Amount)
                        End If
                        If String.IsNullOrEmpty(dataOPItem.Shipping_Amount) Then
                            .AddWithValue("LZD_ShippingAmount", 0)
                        Else
                            .AddWithValue("LZD_ShippingAmount", dataOPItem.Shipping_Amount)
                        End If
                        If String.IsNullOrEmpty(dataOPItem.Shipping_Service_Cost) Then
                            .AddWithValue("LZD_ShippingServiceCost", 0)
                        Else
                            .AddWithValue("LZD_ShippingServiceCost", dataOPItem.Shipping_Service_Cost)
                        End If
                        If String.IsNullOrEmpty(dataOPItem.Voucher_Amount) Then
                            .AddWithValue("LZD_VoucherAmount", 0)
                        Else
                            .AddWithValue("LZD_VoucherAmount", dataOPItem.Voucher_Amount)
                        End If
                        .AddWithValue("LZD_VoucherCode", dataOPItem.Voucher_Code)
                        .AddWithValue("LZD_Status", dataOPItem.Status)
                        .AddWithValue("LZD_ShipmentProvider", dataOPItem.Shipment_Provider)
                        .AddWithValue("LZD_IsDigital", dataOPItem.Is_Digital)
                        .AddWithValue("LZD_DigitalDeliveryInfo", dataOPItem.Digital_Delivery_Info)
                        .AddWithValue("LZD_TrackingCode", dataOPItem.Tracking_Code)
                        .AddWithValue("LZD_TrackingCodePre", dataOPItem.Tracking_Code_Pre)
                        .AddWithValue("LZD_Reason", dataOPItem.Reason)
                        .AddWithValue("LZD_ReasonDetail", dataOPItem.Reason_Detail)
                        .AddWithValue("LZD_PurchaseOrderId", dataOPItem.Purchase_Order_ID)
                        .AddWithValue("LZD_PurchaseOrderNumber", dataOPItem.Purchase_Order_Number)
                        .AddWithValue("LZD_PackageId", dataOPItem.Package_ID)
                        ' Date.TryParse sets its output to Date.MinValue when parsing fails, so
                        ' the Else branch resets it to SmartLib.SmartMinDate. As a result, an
                        ' empty or unparseable promised shipping time is stored as that value
                        ' rather than as Date.MinValue.
                        Dim dTimeValid As Date = SmartLib.SmartMinDate
                        If Date.TryParse(dataOPItem.Promised_Shipping_Time, dTimeValid) Then
                        Else
                            dTimeValid = SmartLib.SmartMinDate
                        End If
                        .AddWithValue("LZD_PromisedShippingTime", dTimeValid)
                        .AddWithValue("LZD_ExtraAttributes", dataOPItem.Extra_Attributes)
                        .AddWithValue("LZD_ShippingProviderType", dataOPItem.Shipping_Provider_Type)
                        ' The created and updated times follow the same parse-or-SmartMinDate
                        ' rule, each with its own variable.
                        Dim dCreatedAtValid As Date = SmartLib.SmartMinDate
                        If Date.TryParse(dataOPItem.Created_At, dCreatedAtValid) Then
                        Else
                            dCreatedAtValid = SmartLib.SmartMinDate
                        End If
                        Dim dUpdatedAtValid As Date = SmartLib.SmartMinDate
                        If Date.TryParse(dataOPItem.Updated_At, dUpdatedAtValid) Then
                        Else
                            dUpdatedAtValid = SmartLib.SmartMinDate
                        End If
                        .AddWithValue("LZD_CreatedAt", dCreatedAtValid)
                        .AddWithValue("LZD_UpdatedAt", dUpdatedAtValid)
                        .AddWithValue("LZD_ReturnStatus", dataOPItem.Return_Status)
                        .AddWithValue("LZD_ProductMainImage", dataOPItem.Product_Main_Image)
                        .AddWithValue("LZD_Variation", dataOPItem.Variation)
                        .AddWithValue("LZD_ProductDetailUrl", dataOPItem.Product_Detail_URL)
                        .AddWithValue("LZD_InvoiceNumber", dataOPItem.Invoice_Number)
                        .AddWithValue("LZD_WarehouseCode", dataOPItem.Warehouse_Code)
                        ' The audit user is fixed to SMART, and Stamp is always sent as 0 from
                        ' this path.
                        .AddWithValue("UserID", "SMART")
                        .AddWithValue("Stamp", 0)
                        .AddWithValue("LZD_VoucherCodeSeller", dataOPItem.voucher_code_seller)
                        .AddWithValue("LZD_VoucherCodePlatform", dataOPItem.voucher_code_platform)

                        ' The seller and platform voucher amounts, including the two _lpi
                        ' variants, use the same empty-to-0 rule as the other amounts.
                        If String.IsNullOrEmpty(dataOPItem.voucher_seller) Then
                            .AddWithValue("LZD_VoucherSeller", 0)
                        Else
                            .AddWithValue("LZD_VoucherSeller", dataOPItem.voucher_seller)
                        End If
                        If String.IsNullOrEmpty(dataOPItem.voucher_platform) Then
                            .AddWithValue("LZD_VoucherPlatform", 0)
                        Else
                            .AddWithValue("LZD_VoucherPlatform", dataOPItem.voucher_platform)
                        End If
                        If String.IsNullOrEmpty(dataOPItem.voucher_seller_lpi) Then
                            .AddWithValue("LZD_VoucherSeller_Lpi", 0)
                        Else
                            .AddWithValue("LZD_VoucherSeller_Lpi", dataOPItem.voucher_seller_lpi)
                        End If
                        If String.IsNullOrEmpty(dataOPItem.voucher_platform_lpi) Then
                            .AddWithValue("LZD_VoucherPlatform_Lpi", 0)
                        Else
                            .AddWithValue("LZD_VoucherPlatform_Lpi", dataOPItem.voucher_platform_lpi)
                        End If

                    End With

                    .ExecuteNonQuery()

                End With
            Next
        Else
            ' Builds the error text as the order ID, a colon and the error response message, so a
            ' failure names the order it belongs to. No item of that order has been written at
            ' this point.
            Throw New Exception(sOrderID & ": " & iErrResponse.Message)
        End If
    End Sub

    ''' <summary>
    ''' Builds EXEC scripts that save the items of many orders and appends them to batchCommands
    ''' without running any of them. sOrderIDs maps each Lazada order ID to its AcLazadaOrderMID.
    ''' All keys go out in one multi-order request, which also receives pbarMaster and lblProgress.
    ''' If that request returns False, nothing is added and no exception is raised, unlike the
    ''' single-order method.
    ''' </summary>
    Private Sub DoGetLazadaOrderItems_ByMultipleOrderID(myStore As SmartLazadaOPStore,
                                                    ByVal sOrderIDs As Dictionary(Of String, String),
                                                    ByVal sAcCompanyID As String,
                                                    ByRef batchCommands As List(Of String),
                                                    ByVal sConnection As SqlClient.SqlConnection)

        Dim ConnSQL As SqlClient.SqlConnection = sConnection
        Dim sCMD As New StringBuilder
        Dim lzdOP = New SmartLazadaOPManager(myStore)
        Dim iCtrBatch As Integer

        Dim svrOPItems As New List(Of SmartLazadaOP_OrderAPI_GetMultipleOrderItems)
        Dim iErrResponse As SmartLazadaOP_ErrorResponse = Nothing
        Dim sUrl As String = String.Empty
        Dim sResponse As String = String.Empty

        ' The dictionary keys are copied into a List because the multi-order request takes a list
        ' of order IDs.
        Dim sOrderList As New List(Of String)(sOrderIDs.Keys)

        If lzdOP.GetMultipleOrdersItems(svrOPItems, sOrderList, iErrResponse, sUrl, sResponse, pbarMaster, lblProgress) Then
            ' svrOPItems is a list of responses. Each response's Data has one entry per order, and
            ' each entry holds that order's items.
            For Each result In svrOPItems
                For Each dataOrdersItem In result.Data
                    Dim sLZD_OrderId = dataOrdersItem.Order_ID
                    ' An order ID that is not in the dictionary gets an empty AcLazadaOrderMID
                    ' instead of raising KeyNotFoundException.
                    Dim sAcLazadaOrderMID = If(sOrderIDs.ContainsKey(sLZD_OrderId), sOrderIDs(sLZD_OrderId), String.Empty)
                    For Each dataOPItem In dataOrdersItem.Order_Items
                        ' Every placeholder named in this template is given a value by a
                        ' SetParameter call with the same name below. When a procedure parameter
                        ' is added or removed, the template and those calls need to change
                        ' together.
                        Dim sqlCmd As New SymeTra(
                            $"EXEC pfims50860AcLazadaOrderDAddNewUpdateExists " _
                                & "@AcLazadaOrderDID#s," _
                                & "@AcLazadaOrderMID#s," _
                                & "@AcLazadaStoreID#s," _
                                & "@AcCompanyID#s," _
                                & "@AcStockID#s," _
                                & "@AcStockUOMID#s," _
                                & "@LZD_OrderItemId#n," _
                                & "@LZD_OrderId#s," _
                                & "@LZD_ShopId#s," _
                                & "@LZD_Name#s," _
                                & "@LZD_SKU#s," _
                                & "@LZD_SkuID#s, " _
                                & "@LZD_ShopSKU#s," _
                                & "@LZD_ShippingType#s," _
                                & "@LZD_ItemPrice#n," _
                                & "@LZD_PaidPrice#n," _
                                & "@LZD_Currency#s," _
                                & "@LZD_WalletCredits#n," _
                                & "@LZD_TaxAmount#n," _
                                & "@LZD_ShippingAmount#n," _
                                & "@LZD_ShippingServiceCost#n," _
                                & "@LZD_VoucherAmount#n," _
                                & "@LZD_VoucherCode#s," _
                                & "@LZD_Status#s," _
                                & "@LZD_ShipmentProvider#s," _
                                & "@LZD_IsDigital#n," _
                                & "@LZD_DigitalDeliveryInfo#s," _
                                & "@LZD_TrackingCode#s," _
                                & "@LZD_TrackingCodePre#s," _
                                & "@LZD_Reason#s," _
                                & "@LZD_ReasonDetail#s," _
                                & "@LZD_PurchaseOrderId#s," _
                                & "@LZD_PurchaseOrderNumber#s," _
                                & "@LZD_PackageId#s," _
                                & "@LZD_PromisedShippingTime#t," _
                                & "@LZD_ExtraAttributes#s," _
                                & "@LZD_ShippingProviderType#s," _
                                & "@LZD_CreatedAt#t," _
                                & "@LZD_UpdatedAt#t," _
                                & "@LZD_ReturnStatus#s," _
                                & "@LZD_ProductMainImage#s," _
                                & "@LZD_Variation#s," _
                                & "@LZD_ProductDetailUrl#s," _
                                & "@LZD_InvoiceNumber#s," _
                                & "@LZD_WarehouseCode#s," _
                                & "@UserID#s," _
                                & "@Stamp#s," _
                                & "@LZD_VoucherCodeSeller#s," _
                                & "@LZD_VoucherCodePlatform#s," _
                                & "@LZD_VoucherSeller#n," _
                                & "@LZD_VoucherPlatform#n," _
                                & "@LZD_VoucherSeller_Lpi#n," _
                                & "@LZD_VoucherPlatform_Lpi#n"
                        )

                        With sqlCmd
                            .SetParameter("AcLazadaOrderDID", Guid.NewGuid.ToString, True)
                            .SetParameter("AcLazadaOrderMID", sAcLazadaOrderMID, True)
                            .SetParameter("AcLazadaStoreID", myStore.AcLazadaStoreID, True)
                            .SetParameter("AcCompanyID", sAcCompanyID, True)
                            .SetParameter("AcStockID", String.Empty, True)
                            .SetParameter("AcStockUOMID", String.Empty, True)
                            .SetParameter("LZD_OrderItemId", dataOPItem.Order_Item_ID)
                            .SetParameter("LZD_OrderId", dataOPItem.Order_ID, True)
                            .SetParameter("LZD_ShopId", dataOPItem.Shop_ID, True)
                            .SetParameter("LZD_Name", dataOPItem.Name, True)
                            .SetParameter("LZD_SKU", dataOPItem.SKU, True)
                            .SetParameter("LZD_ShopSKU", dataOPItem.Shop_SKU, True)
                            .SetParameter("LZD_ShippingType", dataOPItem.Shipping_Type, True)
                            .SetParameter("LZD_ItemPrice", dataOPItem.Item_Price, True)
                            .SetParameter("LZD_PaidPrice", dataOPItem.Paid_Price, True)
                            .SetParameter("LZD_Currency", dataOPItem.Currency, True)
                            ' LZD_SkuID is passed only in this batched path; the single-order
                            ' method does not send it.
                            .SetParameter("LZD_SkuID", dataOPItem.sku_id, True)
                            ' Empty or Nothing amount strings are sent as 0, as in the
                            ' single-order method.
                            If String.IsNullOrEmpty(dataOPItem.Waller_Credits) Then
                                .SetParameter("LZD_WalletCredits", 0)
                            Else
                                .SetParameter("LZD_WalletCredits", dataOPItem.Waller_Credits, True)
                            End If
                            If String.IsNullOrEmpty(dataOPItem.Tax_Amount) Then
                                .SetParameter("LZD_TaxAmount", 0)
                            Else
                                .SetParameter("LZD_TaxAmount", dataOPItem.Tax_Amount, True)
                            End If
                            If String.IsNullOrEmpty(dataOPItem.Shipping_Amount) Then
                                .SetParameter("LZD_ShippingAmount", 0)
                            Else
                                .SetParameter("LZD_ShippingAmount", dataOPItem.Shipping_Amount, True)
                            End If
                            If String.IsNullOrEmpty(dataOPItem.Shipping_Service_Cost) Then
                                .SetParameter("LZD_ShippingServiceCost", 0)
                            Else
                                .SetParameter("LZD_ShippingServiceCost", dataOPItem.Shipping_Service_Cost)
                            End If
                            If String.IsNullOrEmpty(dataOPItem.Voucher_Amount) Then
                                .SetParameter("LZD_VoucherAmount", 0)
                            Else
                                .SetParameter("LZD_VoucherAmount", dataOPItem.Voucher_Amount, True)
                            End If
                            .SetParameter("LZD_VoucherCode", dataOPItem.Voucher_Code, True)
                            .SetParameter("LZD_Status", dataOPItem.Status, True)
                            .SetParameter("LZD_ShipmentProvider", dataOPItem.Shipment_Provider, True)
                            .SetParameter("LZD_IsDigital", dataOPItem.Is_Digital)
                            .SetParameter("LZD_DigitalDeliveryInfo", dataOPItem.Digital_Delivery_Info, True)
                            .SetParameter("LZD_TrackingCode", dataOPItem.Tracking_Code, True)
                            .SetParameter("LZD_TrackingCodePre", dataOPItem.Tracking_Code_Pre, True)
                            .SetParameter("LZD_Reason", dataOPItem.Reason, True)
                            .SetParameter("LZD_ReasonDetail", dataOPItem.Reason_Detail, True)
                            .SetParameter("LZD_PurchaseOrderId", dataOPItem.Purchase_Order_ID, True)
                            .SetParameter("LZD_PurchaseOrderNumber", dataOPItem.Purchase_Order_Number, True)
                            .SetParameter("LZD_PackageId", dataOPItem.Package_ID, True)
                            ' This uses the same reset as the single-order method: when parsing
                            ' fails, TryParse leaves Date.MinValue, so each date is set back to
                            ' SmartLib.SmartMinDate.
                            Dim dTimeValid As Date = SmartLib.SmartMinDate
                            If Date.TryParse(dataOPItem.Promised_Shipping_Time, dTimeValid) Then
                            Else
                                dTimeValid = SmartLib.SmartMinDate
                            End If
                            .SetParameter("LZD_PromisedShippingTime", dTimeValid)
                            .SetParameter("LZD_ExtraAttributes", dataOPItem.Extra_Attributes, True)
                            .SetParameter("LZD_ShippingProviderType", dataOPItem.Shipping_Provider_Type, True)
                            Dim dCreatedAtValid As Date = SmartLib.SmartMinDate
                            If Date.TryParse(dataOPItem.Created_At, dCreatedAtValid) Then
                            Else
                                dCreatedAtValid = SmartLib.SmartMinDate
                            End If
                            Dim dUpdatedAtValid As Date = SmartLib.SmartMinDate
                            If Date.TryParse(dataOPItem.Updated_At, dUpdatedAtValid) Then
                            Else
                                dUpdatedAtValid = SmartLib.SmartMinDate
                            End If
                            .SetParameter("LZD_CreatedAt", dCreatedAtValid)
                            .SetParameter("LZD_UpdatedAt", dUpdatedAtValid)
                            .SetParameter("LZD_ReturnStatus", dataOPItem.Return_Status, True)
                            .SetParameter("LZD_ProductMainImage", dataOPItem.Product_Main_Image, True)
                            .SetParameter("LZD_Variation", dataOPItem.Variation, True)
                            .SetParameter("LZD_ProductDetailUrl", dataOPItem.Product_Detail_URL, True)
                            .SetParameter("LZD_InvoiceNumber", dataOPItem.Invoice_Number, True)
                            .SetParameter("LZD_WarehouseCode", dataOPItem.Warehouse_Code, True)
                            .SetParameter("UserID", "SMART", True)
                            ' The audit user and the Stamp of 0 match the single-order method.
                            .SetParameter("Stamp", 0)
                            .SetParameter("LZD_VoucherCodeSeller", dataOPItem.voucher_code_seller, True)
                            .SetParameter("LZD_VoucherCodePlatform", dataOPItem.voucher_code_platform, True)

                            If String.IsNullOrEmpty(dataOPItem.voucher_seller) Then
                                .SetParameter("LZD_VoucherSeller", 0)
                            Else
                                .SetParameter("LZD_VoucherSeller", dataOPItem.voucher_seller, True)
                            End If
                            If String.IsNullOrEmpty(dataOPItem.voucher_platform) Then
                                .SetParameter("LZD_VoucherPlatform", 0)
                            Else
                                .SetParameter("LZD_VoucherPlatform", dataOPItem.voucher_platform, True)
                            End If
                            If String.IsNullOrEmpty(dataOPItem.voucher_seller_lpi) Then
                                .SetParameter("LZD_VoucherSeller_Lpi", 0)
                            Else
                                .SetParameter("LZD_VoucherSeller_Lpi", dataOPItem.voucher_seller_lpi, True)
                            End If
                            If String.IsNullOrEmpty(dataOPItem.voucher_platform_lpi) Then
                                .SetParameter("LZD_VoucherPlatform_Lpi", 0)
                            Else
                                .SetParameter("LZD_VoucherPlatform_Lpi", dataOPItem.voucher_platform_lpi, True)
                            End If
                        End With

                        ' The script for this item is appended to sCMD as one line, and iCtrBatch
                        ' counts the items added since the last flush.
                        sCMD.AppendLine(sqlCmd.GenerateScript(False))
                        iCtrBatch += 1
                    Next

                    ' The size check runs after each whole order, not after each item, so all
                    ' items of one order always land in the same batch and a batch can go past 50.
                    ' For example, two orders of 30 items each leave 30 after the first check and
                    ' 60 after the second, which are flushed as one batch of 60 statements.
                    If iCtrBatch >= 50 Then
                        batchCommands.Add(sCMD.ToString)
                        sCMD.Clear()
                        iCtrBatch = 0
                    End If
                Next

                ' Whatever is left at the end of each response is flushed, so no batch spans two
                ' responses. The last batch of a response can be small: a response whose orders
                ' hold 20 items in total gives one batch of 20. Resetting iCtrBatch keeps the
                ' count for the next response starting at zero.
                If sCMD.Length > 0 Then
                    batchCommands.Add(sCMD.ToString)
                    sCMD.Clear()
                    iCtrBatch = 0
                End If
            Next
        End If
    End Sub

End Class
