' Pulls product and order data from Lazada through SmartLazadaOPManager, one store at a time, and
' saves it into SQL Server over a connection the caller supplies. Both routines read their stores
' from AcLazadaStore, filtered by active and auto-download flags, build a SmartLazadaOPStore from
' each row, and collect failures into a text block that is returned to the caller. Products are
' written per SKU as soon as they are read, each through an UPDATE and a stored procedure. Orders
' are turned into EXEC scripts, grouped into batches, handed with an Order_ID-to-GUID map to
' DoGetLazadaOrderItems_ByMultipleOrderID and then executed batch by batch. The order routine also
' drives the form's pbarMaster and lblProgress and calls Application.DoEvents so the window keeps
' repainting during long runs.
Imports System.Net.Http.Headers
Imports System.Text
Imports CheckThreadManager
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports MailBee.Mime
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Web
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Data.Common

Partial Public Class SmartSyncManager


    ''' <summary>
    ''' Downloads every product of each active store set to auto-download products, upserts one row
    ''' per SKU, then optionally runs the stock and barcode matching. Returns, one per line, the
    ''' store ID, SKU ID and error message of each SKU that could not be saved, and the store ID and
    ''' error message of each store whose download failed, or an empty string.
    ''' </summary>
    Public Function DoProcess_Download_Lazada_Products(ByVal paramConnection As SqlConnection) As String
        ' The caller owns the connection and must have it open: the adapter would open and close a
        ' closed connection just for Fill, but every ExecuteNonQuery that follows needs it already
        ' open.
        Dim cn As SqlConnection = paramConnection
        Dim tSQL As String
        ' The Y/N flags are compared as literal 'Y' strings, so any other value, including null,
        ' leaves the store out.
        tSQL = "SELECT * FROM AcLazadaStore WHERE IsActive = 'Y' AND IsAutoDownloadProducts = 'Y' AND AcLazadaStoreID IS NOT NULL"

        Dim dtSource As New DataTable

        Using da As New SqlClient.SqlDataAdapter(tSQL, cn)
            da.Fill(dtSource)
            ' Lets the form process pending window messages after a possibly slow fill, so the UI
            ' does not freeze.
            Application.DoEvents()
        End Using

        Dim index As Integer = 0
        Dim sbNoStore As New StringBuilder
        ' Each row is one store, and index advances only at the loop's end, so every row is
        ' visited once in table order.
        While index < dtSource.Rows.Count

            Dim dr As DataRow
            dr = dtSource.Rows(index)

            Dim oStore As SmartLazadaOPStore
            oStore = New SmartLazadaOPStore(dr)

            Dim oManager As SmartLazadaOPManager
            oManager = New SmartLazadaOPManager(oStore)

            Dim lOP_ProductAPI_GetProducts As List(Of SmartLazadaOP_ProductAPI_GetProducts)
            lOP_ProductAPI_GetProducts = New List(Of SmartLazadaOP_ProductAPI_GetProducts)

            Dim oErrorResponse As SmartLazadaOP_ErrorResponse = Nothing
            Dim msgError As String = String.Empty
            Dim JsonResult As String = String.Empty

            Dim dictParameter_Process_DoDeliveryOrderFulfilled As New Dictionary(Of String, String)

            ' GetAllProducts fills the list by reference. On a False return the store is logged as
            ' 'storeID: message', but the SKU loop below still runs over whatever the list holds,
            ' and the matching procedures still run.
            If Not oManager.GetAllProducts(lOP_ProductAPI_GetProducts, oErrorResponse, msgError, JsonResult) Then
                sbNoStore.AppendLine(String.Format("{0}: {1}", oStore.AcLazadaStoreID, oErrorResponse.Message))
            End If

            'Update to DB
            For Each itemProduct In lOP_ProductAPI_GetProducts
                ' There are three levels: each response in the list carries Data.Products, and
                ' each product carries its SKUs. One upsert is done per SKU, so product-level
                ' fields are repeated on every SKU row.
                For Each itemProducts In itemProduct.Data.Products
                    For Each itemSKU In itemProducts.SKUs
                        ' Any failure for one SKU is recorded and skipped, so the remaining SKUs and
                        ' stores still get processed.
                        Try
                            ' Before the upsert, this copies the Lazada item and SKU IDs onto an
                            ' existing AcLazadaProductM row with the same URL. It only touches
                            ' rows where both IDs are still null or empty, so a row that already
                            ' holds IDs is never overwritten here.
                            Dim oSLC As New SymeTra("UPDATE AcLazadaProductM SET LZD_Item_ID = @LZD_Item_ID#s, LZD_SkuID = @LZD_SkuID#s" &
                                                                            " WHERE LZD_URL = @LZD_URL#s" &
                                                                            " AND ISNULL(LZD_Item_ID,'') = ''" &
                                                                            " AND ISNULL(LZD_SkuID,'') = ''")
                            oSLC.SetParameter("LZD_URL", itemSKU.Url, True)
                            oSLC.SetParameter("LZD_SkuID", itemSKU.SkuId)
                            oSLC.SetParameter("LZD_Item_ID", itemProducts.Item_ID)
                            ' The generated script is executed as-is, with no SqlParameter objects
                            ' attached.
                            Dim cmdSQL As New SqlClient.SqlCommand(oSLC.GenerateScript(False), cn)
                            cmdSQL.CommandType = CommandType.Text
                            cmdSQL.CommandTimeout = 600
                            cmdSQL.ExecuteNonQuery()

                            ' Parameters are added by name with AddWithValue, so SQL types are
                            ' inferred from the .NET values, and a stored-procedure call binds
                            ' them by name rather than by the order of the Add calls.
                            Dim cmd As New SqlClient.SqlCommand("pfMarketplaceLazadaProductAddNewUpdateExists", cn)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandTimeout = 600
                            With cmd.Parameters
                                .AddWithValue("AcLazadaStoreID", oStore.AcLazadaStoreID)
                                ' AcCompanyID comes from the store row, not from the API, so every
                                ' SKU of a store is saved under that store's company.
                                .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                                .AddWithValue("LZD_PrimaryCategory", itemProducts.Primary_Category)
                                .AddWithValue("LZD_Name", itemProducts.Attributes.Name)
                                .AddWithValue("LZD_SellerSKU", itemSKU.SellerSku)
                                .AddWithValue("LZD_Price", itemSKU.Price)
                                .AddWithValue("LZD_SpecialPrice", itemSKU.Special_Price)
                                ' The special-price time format is always sent empty and the
                                ' from-date always as 1900-01-01. Only the from-time can carry an
                                ' API value.
                                .AddWithValue("LZD_SpecialTimeFormat", String.Empty)
                                .AddWithValue("LZD_SpecialFromDate", "1900-01-01")
                                ' A from-time is kept only when it is present, parses as a date
                                ' and passes the greater-than test against '1900-01-01'. Otherwise
                                ' '1900-01-01' itself is sent.
                                If IsNothing(itemSKU.Special_From_Time) = False _
                                    AndAlso IsDate(itemSKU.Special_From_Time) = True _
                                    AndAlso itemSKU.Special_From_Time > "1900-01-01" Then
                                    .AddWithValue("LZD_SpecialFromTime", itemSKU.Special_From_Time)
                                Else
                                    .AddWithValue("LZD_SpecialFromTime", "1900-01-01")
                                End If
                                ' adate2 starts at 1900-01-01 and takes the API to-time when that
                                ' is valid. It feeds LZD_SpecialToTime and also serves as the
                                ' fallback for LZD_SpecialToDate.
                                Dim adate2 As DateTime = "1900-01-01"
                                If IsNothing(itemSKU.Special_To_Time) = False _
                                    AndAlso IsDate(itemSKU.Special_To_Time) = True _
                                    AndAlso itemSKU.Special_To_Time > "1900-01-01" Then
                                    adate2 = CDate(itemSKU.Special_To_Time)
                                End If
                                ' When Special_To_Date is missing or fails the checks, the date
                                ' part of adate2 is used instead. A to-time of 23:59 on some day
                                ' gives that day at midnight, and with no valid to-time either,
                                ' both parameters end up at 1900-01-01.
                                If IsNothing(itemSKU.Special_To_Date) = False _
                                    AndAlso IsDate(itemSKU.Special_To_Date) = True _
                                    AndAlso itemSKU.Special_To_Date > "1900-01-01" Then
                                    .AddWithValue("LZD_SpecialToDate", itemSKU.Special_To_Date)
                                Else
                                    .AddWithValue("LZD_SpecialToDate", adate2.Date)
                                End If
                                .AddWithValue("LZD_SpecialToTime", adate2)
                                .AddWithValue("LZD_Quantity", itemSKU.Quantity)
                                .AddWithValue("LZD_QuantityAvailable", itemSKU.Available)
                                ' A missing brand is sent as an empty string rather than Nothing.
                                If itemProducts.Attributes.Brand Is Nothing Then
                                    .AddWithValue("LZD_Brand", String.Empty)
                                Else
                                    .AddWithValue("LZD_Brand", itemProducts.Attributes.Brand)
                                End If

                                .AddWithValue("LZD_Model", itemProducts.Attributes.Model)
                                .AddWithValue("LZD_Status", itemSKU.Status)
                                .AddWithValue("LZD_URL", itemSKU.Url)
                                ' Exactly eight image parameters, LZD_Image1 to LZD_Image8, are
                                ' added for every SKU. With three images, Image1 to Image3 get the
                                ' URLs and Image4 to Image8 get empty strings, and any image past
                                ' the eighth is dropped. A Nothing entry inside the list also
                                ' becomes an empty string.
                                For i = 0 To 7
                                    Dim sLZD_Image As String = String.Empty
                                    If itemSKU.Images.Count > i Then
                                        If itemSKU.Images(i) IsNot Nothing Then
                                            sLZD_Image = itemSKU.Images(i)
                                        End If
                                    End If
                                    .AddWithValue(String.Format("LZD_Image{0}", (i + 1).ToString), sLZD_Image)
                                Next
                                Try
                                    ' The stored JSON is not the raw API text. A fresh product
                                    ' object is built holding only the category, the shared
                                    ' attributes and this single SKU, so each SKU row carries its
                                    ' own one-SKU snapshot.
                                    Dim cop As New SmartLazadaOP_ProductAPI_GetProducts_Products
                                    cop.Primary_Category = itemProducts.Primary_Category
                                    cop.Attributes = itemProducts.Attributes
                                    cop.SKUs.Add(itemSKU)
                                    .AddWithValue("LZD_JsonResult", JsonConvert.SerializeObject(cop))
                                Catch ex As Exception
                                    ' If building or serializing the snapshot throws, an empty
                                    ' string is stored and the SKU is still saved.
                                    .AddWithValue("LZD_JsonResult", String.Empty)
                                End Try

                                ' The IDs go to the procedure as well as being copied by the
                                ' UPDATE above.
                                .AddWithValue("LZD_SkuID", itemSKU.SkuId)
                                .AddWithValue("LZD_Item_ID", itemProducts.Item_ID)

                                ' Rows written by this process carry the fixed user name SMART in
                                ' both stamp columns.
                                .AddWithValue("CreateBy", "SMART")
                                .AddWithValue("EditBy", "SMART")
                            End With
                            cmd.ExecuteNonQuery()

                        Catch ex As Exception
                            ' Entries here have the form 'storeID skuID: message', which tells
                            ' them apart from store-level failures written as 'storeID: message'.
                            sbNoStore.AppendLine(String.Format("{0} {1}: {2}", oStore.AcLazadaStoreID, itemSKU.SkuId, ex.Message))
                        End Try
                    Next

                Next

            Next

            ' The matching procedures run once per store, after all its SKUs, each only when the
            ' store's own flag is exactly 'Y'. They sit outside any Try, so an exception here ends
            ' the whole call instead of being logged, and later stores are not processed.
            If dr("IsMatchWithStockID").ToString = "Y" Then
                Dim cmd As New SqlClient.SqlCommand("pfMarketplaceLazadaProductMatchStock", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 600
                With cmd.Parameters
                    .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                    .AddWithValue("AcLazadaStoreID", oStore.AcLazadaStoreID)
                End With
                cmd.ExecuteNonQuery()
            End If

            ' When both flags are set, barcode matching runs after stock matching.
            If dr("IsMatchWithBarcode").ToString = "Y" Then
                Dim cmd As New SqlClient.SqlCommand("pfMarketplaceLazadaProductMatchBarcode", cn)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 600
                With cmd.Parameters
                    .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                    .AddWithValue("AcLazadaStoreID", oStore.AcLazadaStoreID)
                End With
                cmd.ExecuteNonQuery()
            End If

            index += 1
        End While

        ' Empty when every store and SKU succeeded; otherwise one line per failure, each ended by
        ' AppendLine.
        Return sbNoStore.ToString
    End Function

    ''' <summary>
    ''' Downloads the orders created within each eligible store's configured day window and saves
    ''' them in batches of EXEC scripts. It returns the text gathered in sbNoStore: the ID of each
    ''' store whose download failed, plus whatever GetOrders_CreatedByDate appends to it.
    ''' </summary>
    Public Function DoProcess_Download_Lazada_Orders(ByVal paramConnection As SqlConnection) As String

        Dim sbLogFile_Lazada As New StringBuilder
        Dim sbAllOrd_Lazada As New StringBuilder
        Dim cn As SqlConnection = paramConnection
        Dim tSQL As String
        ' This is the same store query as the product routine, but keyed on IsAutoDownloadOrders.
        tSQL = "SELECT * FROM AcLazadaStore WHERE IsActive = 'Y' AND IsAutoDownloadOrders = 'Y' AND AcLazadaStoreID IS NOT NULL"

        Dim dtSource As New DataTable

        Using da As New SqlClient.SqlDataAdapter(tSQL, cn)
            da.Fill(dtSource)
            Application.DoEvents()
        End Using

        Dim index As Integer = 0
        Dim sbNoStore As New StringBuilder
        While index < dtSource.Rows.Count

            Dim dr As DataRow
            dr = dtSource.Rows(index)

            Dim oStore As SmartLazadaOPStore
            oStore = New SmartLazadaOPStore(dr)

            ' LZD_OrderDownloadFromDays is negated so the window reaches back in time. A value of
            ' 7 gives -7, so StartDate is seven days before today and endDate is today.
            Dim intDownloadFromDays As Integer = Convert.ToInt32(dr("LZD_OrderDownloadFromDays") * -1)

            Dim StartDate As Date = Now.Date.AddDays(intDownloadFromDays)

            Dim endDate As Date = Today

            'Load Orders from Lazada
            sbAllOrd_Lazada.Length = 0
            Dim oManager As SmartLazadaOPManager
            oManager = New SmartLazadaOPManager(oStore)

            Dim oErrorResponse As SmartLazadaOP_ErrorResponse = Nothing
            Dim msgError As String = String.Empty
            Dim JsonResult As String = String.Empty

            ' Total_Order counts orders across all returned pages and sizes the progress bar.
            ' Total_Order_Downloaded counts progress, first per order and later per batch.
            Dim Total_Order As Integer = 0
            ' Maps each Lazada Order_ID to the GUID generated for it below. It is passed to
            ' DoGetLazadaOrderItems_ByMultipleOrderID once all orders of the store are scripted.
            Dim dictParameter_Process_DoDeliveryOrderFulfilled As New Dictionary(Of String, String)
            Dim Total_Order_Downloaded As Integer = 0

            Dim lOP_OrderAPI_GetOrders As List(Of SmartLazadaOP_OrderAPI_GetOrders)
            lOP_OrderAPI_GetOrders = New List(Of SmartLazadaOP_OrderAPI_GetOrders)

            Dim sbInsert_Lazada As New StringBuilder
            ' Scripts are grouped into batches of about 50 orders, but the size is checked only
            ' after a whole response page has been scripted. A single page of 120 orders therefore
            ' yields one batch of 120, while pages of 30 yield batches of 60.
            Dim SBSource_CountRow_Limit As Integer = 50
            Dim SBSource_CountRow As Integer = 0
            Dim lSBSourceScriptLst As New List(Of String)
            ' The list is filled by reference for the date window. sbNoStore and lblProgress are
            ' passed directly, so anything the call appends to sbNoStore becomes part of the
            ' return value.
            If oManager.GetOrders_CreatedByDate(lOP_OrderAPI_GetOrders, StartDate, endDate, oErrorResponse, msgError, JsonResult, sbNoStore, Me.lblProgress) Then

                ' This first pass only counts orders, so the progress bar's maximum is known
                ' before any scripting starts.
                For Each item1 As SmartLazadaOP_OrderAPI_GetOrders In lOP_OrderAPI_GetOrders
                    Total_Order += item1.Data.Orders.Count
                Next
                pbarMaster.Properties.Maximum = Total_Order
                pbarMaster.Position = Total_Order_Downloaded

                For Each item1 As SmartLazadaOP_OrderAPI_GetOrders In lOP_OrderAPI_GetOrders
                    For Each item2 As SmartLazadaOP_OrderAPI_GetOrders_Orders In item1.Data.Orders
                        Total_Order_Downloaded += 1
                        ' Progress advances one step per order, and DoEvents lets the bar repaint.
                        pbarMaster.Position += 1
                        Application.DoEvents()
                        ' Each order becomes one EXEC statement. The suffix on each placeholder
                        ' lines up with the kind of value set below: #t for the three dates, #n
                        ' for price, item count and shipping fee.
                        Dim oSLC As New SymeTra("EXEC pfims50860AcLazadaOrderMAddNewUpdateExists @AcLazadaOrderMID#s,@AcLazadaStoreID#s,@AcCompanyID#s,@LZD_OrderId#s,@LZD_CustomerFirstName#s" &
                                                     ",@LZD_CustomerLastName#s,@LZD_OrderNumber#s,@LZD_PaymentMethod#s,@LZD_Remarks#s,@LZD_DeliveryInfo#s,@LZD_Price#n,@LZD_GiftOption#s" &
                                                     ",@LZD_GiftMessage#s,@LZD_VoucherCode#s,@LZD_CreatedAt#t,@LZD_UpdatedAt#t,@LZD_AddressBilling_FirstName#s,@LZD_AddressBilling_LastName#s" &
                                                     ",@LZD_AddressBilling_Phone#s,@LZD_AddressBilling_Phone2#s,@LZD_AddressBilling_Address1#s,@LZD_AddressBilling_Address2#s" &
                                                     ",@LZD_AddressBilling_Address3#s,@LZD_AddressBilling_Address4#s,@LZD_AddressBilling_Address5#s,@LZD_AddressBilling_CustomerEmail#s" &
                                                     ",@LZD_AddressBilling_City#s,@LZD_AddressBilling_PostCode#s,@LZD_AddressBilling_Country#s,@LZD_AddressShipping_FirstName#s" &
                                                     ",@LZD_AddressShipping_LastName#s,@LZD_AddressShipping_Phone#s,@LZD_AddressShipping_Phone2#s,@LZD_AddressShipping_Address1#s" &
                                                     ",@LZD_AddressShipping_Address2#s,@LZD_AddressShipping_Address3#s,@LZD_AddressShipping_Address4#s,@LZD_AddressShipping_Address5#s" &
                                                     ",@LZD_AddressShipping_CustomerEmail#s,@LZD_AddressShipping_City#s,@LZD_AddressShipping_PostCode#s,@LZD_AddressShipping_Country#s" &
                                                     ",@LZD_NationalRegistrationNumber#s,@LZD_ItemsCount#n,@LZD_PromisedShippingTimes#t,@LZD_ExtraAttributes#s,@LZD_Statuses#s,@LZD_Voucher#s" &
                                                     ",@LZD_ShippingFee#n,@UserID#s,@Stamp#s")

                        ' A new GUID is made for every order on every run and recorded against its
                        ' Order_ID in the dictionary, so the items step receives the same value
                        ' that the order script carries.
                        Dim strNewLazadaOrderMID As String = Guid.NewGuid.ToString

                        Dim strAcCompanyID As String = dr("AcCompanyID").ToString

                        With oSLC
                            .SetParameter("AcLazadaOrderMID", strNewLazadaOrderMID, True)
                            .SetParameter("AcLazadaStoreID", oStore.AcLazadaStoreID, True)
                            .SetParameter("AcCompanyID", dr("AcCompanyID").ToString, True)
                            .SetParameter("LZD_OrderId", item2.Order_ID, True)
                            .SetParameter("LZD_CustomerFirstName", item2.Customer_First_Name, True)
                            .SetParameter("LZD_CustomerLastName", item2.Customer_Last_Name, True)
                            .SetParameter("LZD_OrderNumber", item2.Order_Number, True)
                            .SetParameter("LZD_PaymentMethod", item2.Payment_Method, True)
                            .SetParameter("LZD_Remarks", item2.Remarks, True)
                            .SetParameter("LZD_DeliveryInfo", item2.Delivery_Info, True)
                            ' An empty or missing price becomes the number 0, so the price slot
                            ' never receives an empty string.
                            If String.IsNullOrEmpty(item2.Price) Then
                                .SetParameter("LZD_Price", 0)
                            Else
                                .SetParameter("LZD_Price", item2.Price)
                            End If
                            ' The text flag is folded to Y/N without regard to case: 'True' or
                            ' 'TRUE' gives Y, and anything else, including an empty string, gives
                            ' N.
                            If item2.Gift_Option.ToLower = "true" Then
                                .SetParameter("LZD_GiftOption", "Y", True)
                            Else
                                .SetParameter("LZD_GiftOption", "N", True)
                            End If
                            .SetParameter("LZD_GiftMessage", item2.Gift_Message, True)
                            .SetParameter("LZD_VoucherCode", item2.Voucher_Code, True)
                            ' DateTime.TryParse sets its output to DateTime.MinValue on failure,
                            ' overwriting the initial value, so the SmartLib.SmartMinDate fallback
                            ' must be re-assigned in the failure branch. Parsing follows the
                            ' machine's current culture.
                            Dim tdateLZD_CreatedAt As Date = SmartLib.SmartMinDate
                            If Not DateTime.TryParse(item2.Created_At, tdateLZD_CreatedAt) Then
                                tdateLZD_CreatedAt = SmartLib.SmartMinDate
                            End If
                            Dim tdateLZD_UpdatedAt As Date = SmartLib.SmartMinDate
                            ' The update time from Update_At follows the same parse-and-fallback
                            ' rule.
                            If Not DateTime.TryParse(item2.Update_At, tdateLZD_UpdatedAt) Then
                                tdateLZD_UpdatedAt = SmartLib.SmartMinDate
                            End If
                            .SetParameter("LZD_CreatedAt", tdateLZD_CreatedAt)
                            .SetParameter("LZD_UpdatedAt", tdateLZD_UpdatedAt)
                            ' Billing and shipping addresses are copied field by field.
                            ' Address_Billing and Address_Shipping must both be present, because
                            ' their members are read without a null check.
                            .SetParameter("LZD_AddressBilling_FirstName", item2.Address_Billing.First_Name, True)
                            .SetParameter("LZD_AddressBilling_LastName", item2.Address_Billing.Last_Name, True)
                            .SetParameter("LZD_AddressBilling_Phone", item2.Address_Billing.Phone, True)
                            .SetParameter("LZD_AddressBilling_Phone2", item2.Address_Billing.Phone2, True)
                            .SetParameter("LZD_AddressBilling_Address1", item2.Address_Billing.Address1, True)
                            .SetParameter("LZD_AddressBilling_Address2", item2.Address_Billing.Address2, True)
                            .SetParameter("LZD_AddressBilling_Address3", item2.Address_Billing.Address3, True)
                            .SetParameter("LZD_AddressBilling_Address4", item2.Address_Billing.Address4, True)
                            .SetParameter("LZD_AddressBilling_Address5", item2.Address_Billing.Address5, True)
                            .SetParameter("LZD_AddressBilling_CustomerEmail", item2.Address_Billing.Customer_Email, True)
                            .SetParameter("LZD_AddressBilling_City", item2.Address_Billing.City, True)
                            .SetParameter("LZD_AddressBilling_PostCode", item2.Address_Billing.Post_Code, True)
                            .SetParameter("LZD_AddressBilling_Country", item2.Address_Billing.Country, True)
                            .SetParameter("LZD_AddressShipping_FirstName", item2.Address_Shipping.First_Name, True)
                            .SetParameter("LZD_AddressShipping_LastName", item2.Address_Shipping.Last_Name, True)
                            .SetParameter("LZD_AddressShipping_Phone", item2.Address_Shipping.Phone, True)
                            .SetParameter("LZD_AddressShipping_Phone2", item2.Address_Shipping.Phone2, True)
                            .SetParameter("LZD_AddressShipping_Address1", item2.Address_Shipping.Address1, True)
                            .SetParameter("LZD_AddressShipping_Address2", item2.Address_Shipping.Address2, True)
                            .SetParameter("LZD_AddressShipping_Address3", item2.Address_Shipping.Address3, True)
                            .SetParameter("LZD_AddressShipping_Address4", item2.Address_Shipping.Address4, True)
                            .SetParameter("LZD_AddressShipping_Address5", item2.Address_Shipping.Address5, True)
                            .SetParameter("LZD_AddressShipping_CustomerEmail", item2.Address_Shipping.Customer_Email, True)
                            .SetParameter("LZD_AddressShipping_City", item2.Address_Shipping.City, True)
                            .SetParameter("LZD_AddressShipping_PostCode", item2.Address_Shipping.Post_Code, True)
                            .SetParameter("LZD_AddressShipping_Country", item2.Address_Shipping.Country, True)
                            .SetParameter("LZD_NationalRegistrationNumber", item2.National_Registration_Number, True)
                            .SetParameter("LZD_ItemsCount", item2.Items_Count)
                            ' The promised shipping time follows the same TryParse fallback.
                            Dim tdateLZD_PromisedShippingTimes As Date = SmartLib.SmartMinDate
                            If Not DateTime.TryParse(item2.Promised_Shipping_Times, tdateLZD_PromisedShippingTimes) Then
                                tdateLZD_PromisedShippingTimes = SmartLib.SmartMinDate
                            End If
                            .SetParameter("LZD_PromisedShippingTimes", tdateLZD_PromisedShippingTimes)
                            .SetParameter("LZD_ExtraAttributes", item2.Extra_Attributes, True)
                            ' Statuses are joined with '|' and the trailing bar is cut off:
                            ' ['pending','ready'] builds 'pending|ready|' and is stored as
                            ' 'pending|ready'. At least one status is required, because with none
                            ' the length is 0 and Substring is asked for -1 characters, which
                            ' throws.
                            Dim tmpStatuses As New StringBuilder
                            For Each StatusesItem In item2.Statuses
                                tmpStatuses.AppendFormat("{0}|", StatusesItem)
                            Next
                            .SetParameter("LZD_Statuses", tmpStatuses.ToString.Substring(0, tmpStatuses.Length - 1), True)
                            ' An empty voucher becomes the number 0 without the True flag, while a
                            ' present voucher is passed as a string with it.
                            If String.IsNullOrEmpty(item2.Voucher) Then
                                .SetParameter("LZD_Voucher", 0)
                            Else
                                .SetParameter("LZD_Voucher", item2.Voucher, True)
                            End If
                            ' Shipping fee follows the price rule: empty gives 0, otherwise the
                            ' API string.
                            If String.IsNullOrEmpty(item2.Shipping_Fee) Then
                                .SetParameter("LZD_ShippingFee", 0)
                            Else
                                .SetParameter("LZD_ShippingFee", item2.Shipping_Fee)
                            End If
                            .SetParameter("UserID", "SMART", True)
                            .SetParameter("Stamp", 0)

                        End With

                        ' The order is only scripted here; nothing reaches the database until the
                        ' batch loop at the end of this store's pass.
                        sbInsert_Lazada.AppendLine(oSLC.GenerateScript(False))
                        SBSource_CountRow += 1

                        ' Dictionary.Add throws ArgumentException if the same Order_ID appears
                        ' twice across the returned pages, and nothing here catches it.
                        dictParameter_Process_DoDeliveryOrderFulfilled.Add(item2.Order_ID, strNewLazadaOrderMID)

                    Next

                    ' Closes the current batch once this page has brought it to 50 or more
                    ' scripts, then starts a new one.
                    If SBSource_CountRow >= SBSource_CountRow_Limit Then
                        lSBSourceScriptLst.Add(sbInsert_Lazada.ToString)
                        sbInsert_Lazada.Clear()
                        SBSource_CountRow = 0
                    End If
                Next
                ' Whatever remains after the last page, always fewer than 50 scripts, becomes the
                ' final batch.
                If sbInsert_Lazada.Length > 0 Then
                    lSBSourceScriptLst.Add(sbInsert_Lazada.ToString)
                    sbInsert_Lazada.Clear()
                    SBSource_CountRow = 0
                End If

                ' Called after every batch for this store is built but before any of them runs. It
                ' receives the Order_ID-to-GUID map, the company ID, the batch list itself and the
                ' connection.
                DoGetLazadaOrderItems_ByMultipleOrderID(oStore, dictParameter_Process_DoDeliveryOrderFulfilled, dr("AcCompanyID").ToString, lSBSourceScriptLst, cn)

            Else
                If index >= dtSource.Rows.Count Then
                    Exit While
                Else
                    ' When the download fails, only the bare store ID is recorded, without the API
                    ' message the product routine logs. The save loop below then finds the list
                    ' empty and executes nothing.
                    sbNoStore.AppendLine(dr("AcLazadaStoreID").ToString)
                End If
            End If
            Total_Order_Downloaded = 0
            ' Progress here counts 50 per batch, whatever each batch's real size. With three
            ' batches the maximum is 150 and the label reads 50/150, 100/150 and 150/150, even if
            ' the batches held 60, 55 and 12 orders.
            pbarMaster.Properties.Maximum = 50 * lSBSourceScriptLst.Count
            pbarMaster.Position = 0
            For Each cs In lSBSourceScriptLst
                Total_Order_Downloaded += 50
                pbarMaster.Position += 50
                lblProgress.Text = String.Format("Saving Lazada order [{0}] [{1}/{2}]", oStore.AcLazadaStoreDesc, Total_Order_Downloaded.ToString, 50 * lSBSourceScriptLst.Count)
                Application.DoEvents()
                ' Each batch of EXEC statements runs as one text command with a 600-second
                ' timeout. An exception is not caught: it ends the whole call, and batches that
                ' already ran stay executed.
                Dim cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(cs.ToString, paramConnection)
                cmd.CommandType = CommandType.Text
                cmd.CommandTimeout = 600
                cmd.ExecuteNonQuery()
            Next
            lSBSourceScriptLst.Clear()

            ' The bar and label are set to complete after every store, not only after the last
            ' one.
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            lblProgress.Text = "Process Completed"
            index += 1
            StartDate = Now.Date.AddDays(-30)
        End While
        ' Holds the failed store IDs plus anything GetOrders_CreatedByDate appended, or an empty
        ' string when there is nothing.
        Return sbNoStore.ToString
    End Function
End Class
