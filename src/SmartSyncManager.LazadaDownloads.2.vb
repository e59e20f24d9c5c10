' Downloads products and orders from Lazada stores and writes them into SQL Server through the
' connection the caller passes in. Each of the two routines reads the qualifying rows of
' AcLazadaStore, builds a SmartLazadaOPManager for each store, fetches pages from the API, and
' saves each record. Products are saved one SKU at a time by an UPDATE and then a stored
' procedure, followed by optional stock and barcode matching. Orders are turned into EXEC scripts,
' grouped into batches, handed with an order-ID map to DoGetLazadaOrderItems_ByMultipleOrderID,
' and then run batch by batch. Both routines return their accumulated log text, and the order
' routine reports progress through the two UI controls declared here.
Imports System.Data.SqlClient
Imports System.Text
Imports Atp
Imports CsvHelper
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json
Imports Stimulsoft.Base
Imports Stimulsoft.Report.Export
Imports System.Math
Imports DevExpress.XtraEditors.Filtering.Templates
Imports System.Windows.Forms.LinkLabel
Imports SmartEInvoiceRestClient
Imports Stimulsoft.Report

Partial Public Class SmartSyncManager
    ''' <summary>
    ''' Progress bar driven by the order download. It is never assigned in this file, so the caller
    ''' must set it and lblProgress before calling DoProcess_Download_Lazada_Orders, or the first
    ''' access throws.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Status label, also passed to GetOrders_CreatedByDate so the manager can report its own fetch
    ''' progress.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

#Region "Download Marketplace Products"

    ''' <summary>
    ''' Returns one log line per store whose product fetch failed and one per SKU that failed to
    ''' save, or an empty string when nothing was logged. It runs on the caller's thread and pumps
    ''' UI messages with Application.DoEvents, so it is meant to be called from the UI thread with
    ''' an open connection.
    ''' </summary>
    Public Function DoProcess_Download_Lazada_Products(paramConnection As SqlConnection) As String

        Dim connSQL As SqlConnection = paramConnection

        Dim dtLazadaStore As New DataTable()
        ' Only stores flagged both active and auto-download-products are processed. The adapter
        ' opens and closes the connection itself only if it is closed, so an open connection stays
        ' open.
        Using sdaLazadaStore As New SqlClient.SqlDataAdapter("SELECT * FROM AcLazadaStore WHERE IsActive = 'Y' AND IsAutoDownloadProducts = 'Y' AND AcLazadaStoreID IS NOT NULL", connSQL)
            sdaLazadaStore.Fill(dtLazadaStore)

            Application.DoEvents()
        End Using

        Dim intStoreCounter As Integer = 0
        Dim sbLogs As New StringBuilder()

        ' One pass per store row; the counter is advanced at the bottom of the loop, and any
        ' exception outside the per-SKU Try ends the whole run for the remaining stores.
        Do While intStoreCounter < dtLazadaStore.Rows.Count

            Dim drCurrent_AcLazadaStore As DataRow = dtLazadaStore.Rows(intStoreCounter)

            Dim objSettings As New SmartLazadaOPStore(drCurrent_AcLazadaStore)
            Dim objManager As New SmartLazadaOPManager(objSettings)

            Dim lsobjResults As New List(Of SmartLazadaOP_ProductAPI_GetProducts)
            Dim objError As SmartLazadaOP_ErrorResponse = Nothing

            Dim strError_Code As String = String.Empty
            Dim strError_Message As String = String.Empty

            Dim dicTags As New Dictionary(Of String, String)

            ' A failed fetch is logged but does not skip the store: whatever pages are in
            ' lsobjResults are still walked, and the matching procedures below still run.
            If Not objManager.GetAllProducts(lsobjResults, objError, strError_Code, strError_Message) Then
                sbLogs.AppendLine(String.Format("{0}: {1}", objSettings.AcLazadaStoreID, objError.Message))
            End If

            For Each objResults As SmartLazadaOP_ProductAPI_GetProducts In lsobjResults

                For Each objProduct As SmartLazadaOP_ProductAPI_GetProducts_Products In objResults.Data.Products

                    For Each objSKU As SmartLazadaOP_ProductAPI_GetProducts_SKUs In objProduct.SKUs

                        ' Only the per-SKU work is guarded. Any failure is recorded, and the SKU
                        ' is skipped. A page whose Data or Products is Nothing throws outside this
                        ' Try and ends the function.
                        Try

                            ' Backfills Item_ID and SkuId onto an existing row that was recorded
                            ' with only its URL. Both IDs must still be empty, so a row that
                            ' already has IDs is never overwritten. It runs before the stored
                            ' procedure so that such a row already carries these IDs when the
                            ' procedure is called.
                            Dim strLazadaExists_Update As New SymeTra("UPDATE AcLazadaProductM SET LZD_Item_ID = @LZD_Item_ID#s, LZD_SkuID = @LZD_SkuID#s WHERE LZD_URL = @LZD_URL#s AND ISNULL(LZD_Item_ID,'') = '' AND ISNULL(LZD_SkuID,'') = ''")
                            strLazadaExists_Update.SetParameter("LZD_URL", objSKU.Url, True)
                            ' CDec throws on a non-numeric SkuId or Item_ID; the Catch below then
                            ' logs the SKU and skips it, including the stored procedure call.
                            strLazadaExists_Update.SetParameter("LZD_SkuID", CDec(objSKU.SkuId))
                            strLazadaExists_Update.SetParameter("LZD_Item_ID", CDec(objProduct.Item_ID))

                            Dim cmdLazadaExists_Update As New SqlCommand(strLazadaExists_Update.GenerateScript(False), connSQL)
                            cmdLazadaExists_Update.CommandType = CommandType.Text
                            cmdLazadaExists_Update.CommandTimeout = 600
                            cmdLazadaExists_Update.ExecuteNonQuery()

                            ' Insert-or-update of the SKU row. Parameters are matched to the
                            ' procedure by name, so renaming one here requires the same change in
                            ' the procedure.
                            Dim objCommand As New SqlCommand("pfMarketplaceLazadaProductAddNewUpdateExists", connSQL)
                            objCommand.CommandType = CommandType.StoredProcedure
                            objCommand.CommandTimeout = 600

                            With objCommand.Parameters

                                .AddWithValue("AcLazadaStoreID", objSettings.AcLazadaStoreID)
                                .AddWithValue("AcCompanyID", drCurrent_AcLazadaStore("AcCompanyID").ToString())
                                .AddWithValue("LZD_PrimaryCategory", objProduct.Primary_Category)
                                .AddWithValue("LZD_Name", objProduct.Attributes.Name)
                                .AddWithValue("LZD_SellerSKU", objSKU.SellerSku)
                                .AddWithValue("LZD_Price", objSKU.Price)
                                .AddWithValue("LZD_SpecialPrice", objSKU.Special_Price)
                                .AddWithValue("LZD_SpecialTimeFormat", String.Empty)
                                ' 1900-01-01 is the sentinel for "no special price date". Every
                                ' special date below falls back to it when the source is missing,
                                ' not a date, or not later than it.
                                .AddWithValue("LZD_SpecialFromDate", "1900-01-01")
                                If Not IsNothing(objSKU.Special_From_Time) AndAlso IsDate(objSKU.Special_From_Time) AndAlso objSKU.Special_From_Time > "1900-01-01" Then
                                    .AddWithValue("LZD_SpecialFromTime", objSKU.Special_From_Time)
                                Else
                                    .AddWithValue("LZD_SpecialFromTime", "1900-01-01")
                                End If

                                ' The special end time is resolved first because the end date
                                ' falls back to its date part. For example, an empty
                                ' Special_To_Date with a to-time at 15:30 on some day stores that
                                ' day at midnight as the date and the full 15:30 value as the
                                ' time.
                                Dim dtSpecialToTime As Date = CDate("1900-01-01")

                                If Not IsNothing(objSKU.Special_To_Time) AndAlso IsDate(objSKU.Special_To_Time) AndAlso objSKU.Special_To_Time > "1900-01-01" Then
                                    dtSpecialToTime = CDate(objSKU.Special_To_Time)
                                End If

                                If Not IsNothing(objSKU.Special_To_Date) AndAlso IsDate(objSKU.Special_To_Date) AndAlso objSKU.Special_To_Date > "1900-01-01" Then
                                    .AddWithValue("LZD_SpecialToDate", objSKU.Special_To_Date)
                                Else
                                    .AddWithValue("LZD_SpecialToDate", dtSpecialToTime.Date)
                                End If

                                .AddWithValue("LZD_SpecialToTime", dtSpecialToTime)
                                .AddWithValue("LZD_Quantity", objSKU.Quantity)
                                .AddWithValue("LZD_QuantityAvailable", objSKU.Available)

                                ' A missing brand is sent as an empty string rather than Nothing.
                                ' AddWithValue with a Nothing value creates no usable value, and
                                ' the call would fail for a required parameter.
                                If objProduct.Attributes.Brand Is Nothing Then
                                    .AddWithValue("LZD_Brand", String.Empty)
                                Else
                                    .AddWithValue("LZD_Brand", objProduct.Attributes.Brand)
                                End If

                                .AddWithValue("LZD_Model", objProduct.Attributes.Model)

                                .AddWithValue("LZD_Status", objSKU.Status)
                                .AddWithValue("LZD_URL", objSKU.Url)

                                ' Exactly eight image parameters are always sent, LZD_Image1 to
                                ' LZD_Image8. A SKU with three images fills Image1 to Image3 and
                                ' sends empty strings for Image4 to Image8; images past the eighth
                                ' are dropped. Images itself must not be Nothing, or Count throws
                                ' and the SKU is skipped.
                                For intImageCount As Integer = 0 To 7

                                    Dim strImageUrl As String = String.Empty

                                    If objSKU.Images.Count > intImageCount AndAlso Not objSKU.Images(intImageCount) Is Nothing Then
                                        strImageUrl = objSKU.Images(intImageCount)
                                    End If

                                    .AddWithValue(String.Format("LZD_Image{0}", (intImageCount + 1).ToString()), strImageUrl)

                                Next

                                ' Stores a JSON snapshot of the product containing only this one
                                ' SKU, so each SKU row keeps its own copy. Any serialization
                                ' failure, including SKUs not being initialized by the
                                ' constructor, is swallowed and an empty string is sent instead.
                                Try
                                    Dim objResult_Serialize As New SmartLazadaOP_ProductAPI_GetProducts_Products()
                                    objResult_Serialize.Primary_Category = objProduct.Primary_Category
                                    objResult_Serialize.Attributes = objProduct.Attributes
                                    objResult_Serialize.SKUs.Add(objSKU)

                                    Dim strJson As String = JsonConvert.SerializeObject(objResult_Serialize)

                                    .AddWithValue("LZD_JsonResult", strJson)

                                Catch ex4 As Exception

                                    .AddWithValue("LZD_JsonResult", String.Empty)

                                End Try

                                ' These are passed as received from the API, unlike the CDec
                                ' conversions used for the UPDATE above.
                                .AddWithValue("LZD_SkuID", objSKU.SkuId)
                                .AddWithValue("LZD_Item_ID", objProduct.Item_ID)

                                .AddWithValue("CreateBy", "SMART")
                                .AddWithValue("EditBy", "SMART")

                            End With

                            objCommand.ExecuteNonQuery()

                        Catch ex As Exception
                            ' The log line holds the store, the SKU and the exception text;
                            ' processing continues with the next SKU.
                            sbLogs.AppendLine(String.Format("{0} {1}: {2}", objSettings.AcLazadaStoreID, objSKU.SkuId, ex.Message))
                        End Try

                    Next

                Next

            Next

            ' Stock matching runs once per store after all its SKUs are saved, and only when the
            ' store's flag is exactly "Y". It is not inside a Try, so a failure here ends the
            ' function.
            If drCurrent_AcLazadaStore("IsMatchWithStockID").ToString = "Y" Then

                Dim objCommand As New SqlCommand("pfMarketplaceLazadaProductMatchStock", connSQL)
                objCommand.CommandType = CommandType.StoredProcedure
                objCommand.CommandTimeout = 600

                With objCommand.Parameters

                    .AddWithValue("AcCompanyID", drCurrent_AcLazadaStore("AcCompanyID").ToString())
                    .AddWithValue("AcLazadaStoreID", objSettings.AcLazadaStoreID)

                End With

                objCommand.ExecuteNonQuery()

            End If

            ' Barcode matching follows the same rules as stock matching and runs after it when
            ' both flags are set.
            If drCurrent_AcLazadaStore("IsMatchWithBarcode").ToString = "Y" Then

                Dim objCommand As New SqlCommand("pfMarketplaceLazadaProductMatchBarcode", connSQL)
                objCommand.CommandType = CommandType.StoredProcedure
                objCommand.CommandTimeout = 600

                With objCommand.Parameters

                    .AddWithValue("AcCompanyID", drCurrent_AcLazadaStore("AcCompanyID").ToString())
                    .AddWithValue("AcLazadaStoreID", objSettings.AcLazadaStoreID)

                End With

                objCommand.ExecuteNonQuery()

            End If

            intStoreCounter = intStoreCounter + 1

        Loop

        Return sbLogs.ToString()

    End Function

#End Region

#Region "Download Marketplace Orders"

    ''' <summary>
    ''' Returns the log text gathered for all stores, including what GetOrders_CreatedByDate writes
    ''' into sbLogs. Unlike the product download, nothing in the order loop is inside a Try, so any
    ''' failed record, API shape or SQL batch ends the run for every remaining store.
    ''' </summary>
    Public Function DoProcess_Download_Lazada_Orders(paramConnection As SqlClient.SqlConnection) As String

        Dim sbLogs_FoundItems As New StringBuilder()
        Dim sbTemp As New System.Text.StringBuilder()

        Dim connSQL As SqlConnection = paramConnection

        Dim dtLazadaStore As New DataTable()

        ' Same store selection as the product download, but keyed on the auto-download-orders
        ' flag.
        Using sdaLazadaStore As New SqlClient.SqlDataAdapter("SELECT * FROM AcLazadaStore WHERE IsActive = 'Y' AND IsAutoDownloadOrders = 'Y' AND AcLazadaStoreID IS NOT NULL", connSQL)
            sdaLazadaStore.Fill(dtLazadaStore)

            Application.DoEvents()
        End Using

        Dim intStoreCounter As Integer = 0
        Dim sbLogs As New StringBuilder()

        Do While intStoreCounter < dtLazadaStore.Rows.Count

            Dim drCurrent_AcLazadaStore As DataRow = dtLazadaStore.Rows(intStoreCounter)

            Dim objSettings As New SmartLazadaOPStore(drCurrent_AcLazadaStore)

            ' The configured day count is negated to step backwards. For example, a value of 14
            ' gives -14, so the window runs from midnight 14 days ago to midnight today. A null
            ' cell makes the conversion throw.
            Dim intDays As Integer = Convert.ToInt32(drCurrent_AcLazadaStore("LZD_OrderDownloadFromDays") * (-1))
            Dim dtStart As Date = Now.Date.AddDays(intDays)
            Dim dtEnd As Date = Today

            sbTemp.Length = 0

            Dim objManager As New SmartLazadaOPManager(objSettings)
            Dim objError As SmartLazadaOP_ErrorResponse = Nothing
            Dim strError_Code As String = String.Empty
            Dim strError_Message As String = String.Empty

            Dim intTotalCount As Integer = 0
            ' Maps each Lazada order ID to the GUID generated for it in this run. Add throws on a
            ' repeated order ID, so each order may appear only once across all pages of a store.
            Dim dicOrderIDs As New Dictionary(Of String, String)
            Dim intRecordCounter As Integer = 0

            Dim lsobjResults As New List(Of SmartLazadaOP_OrderAPI_GetOrders)

            Dim sbSave_Script As New StringBuilder()
            ' Target number of EXEC statements per SQL batch; the same 50 is also used as the
            ' progress step in the save phase below.
            Dim intSaveRowCount As Integer = 50
            Dim intSaveCounter As Integer = 0
            Dim lsSaveList As New List(Of String)

            ' The manager fills lsobjResults with one entry per fetched page and may also write to
            ' sbLogs and lblProgress itself.
            If objManager.GetOrders_CreatedByDate(lsobjResults, dtStart, dtEnd, objError, strError_Code, strError_Message, sbLogs, lblProgress) Then

                For Each objResults As SmartLazadaOP_OrderAPI_GetOrders In lsobjResults
                    ' Orders are counted across all pages first so the progress bar has its
                    ' maximum before any record is processed.
                    intTotalCount += objResults.Data.Orders.Count()
                Next

                pbarMaster.Properties.Maximum = intTotalCount
                pbarMaster.Position = intRecordCounter

                For Each objResults As SmartLazadaOP_OrderAPI_GetOrders In lsobjResults

                    For Each objData As SmartLazadaOP_OrderAPI_GetOrders_Orders In objResults.Data.Orders

                        intRecordCounter += 1
                        pbarMaster.Position += 1

                        Application.DoEvents()

                        ' A new GUID is generated for every order on every run and is passed as
                        ' AcLazadaOrderMID; dicOrderIDs is how the item download later ties items
                        ' to the same GUID.
                        Dim strLazadaOrderID As String = System.Guid.NewGuid().ToString()
                        Dim scriptAuditSave As SymeTra

                        scriptAuditSave = New SymeTra("EXEC pfims50860AcLazadaOrderMAddNewUpdateExists @AcLazadaOrderMID#s,@AcLazadaStoreID#s,@AcCompanyID#s,@LZD_OrderId#s,@LZD_CustomerFirstName#s,@LZD_CustomerLastName#s,@LZD_OrderNumber#s,@LZD_PaymentMethod#s,@LZD_Remarks#s,@LZD_DeliveryInfo#s,@LZD_Price#n,@LZD_GiftOption#s,@LZD_GiftMessage#s,@LZD_VoucherCode#s,@LZD_CreatedAt#t,@LZD_UpdatedAt#t,@LZD_AddressBilling_FirstName#s,@LZD_AddressBilling_LastName#s,@LZD_AddressBilling_Phone#s,@LZD_AddressBilling_Phone2#s,@LZD_AddressBilling_Address1#s,@LZD_AddressBilling_Address2#s,@LZD_AddressBilling_Address3#s,@LZD_AddressBilling_Address4#s,@LZD_AddressBilling_Address5#s,@LZD_AddressBilling_CustomerEmail#s,@LZD_AddressBilling_City#s,@LZD_AddressBilling_PostCode#s,@LZD_AddressBilling_Country#s,@LZD_AddressShipping_FirstName#s,@LZD_AddressShipping_LastName#s,@LZD_AddressShipping_Phone#s,@LZD_AddressShipping_Phone2#s,@LZD_AddressShipping_Address1#s,@LZD_AddressShipping_Address2#s,@LZD_AddressShipping_Address3#s,@LZD_AddressShipping_Address4#s,@LZD_AddressShipping_Address5#s,@LZD_AddressShipping_CustomerEmail#s,@LZD_AddressShipping_City#s,@LZD_AddressShipping_PostCode#s,@LZD_AddressShipping_Country#s,@LZD_NationalRegistrationNumber#s,@LZD_ItemsCount#n,@LZD_PromisedShippingTimes#t,@LZD_ExtraAttributes#s,@LZD_Statuses#s,@LZD_Voucher#s,@LZD_ShippingFee#n,@UserID#s,@Stamp#s")

                        scriptAuditSave.SetParameter("AcLazadaOrderMID", strLazadaOrderID, True)
                        scriptAuditSave.SetParameter("AcLazadaStoreID", objSettings.AcLazadaStoreID, True)
                        scriptAuditSave.SetParameter("AcCompanyID", drCurrent_AcLazadaStore("AcCompanyID").ToString(), True)
                        scriptAuditSave.SetParameter("LZD_OrderId", objData.Order_ID, True)
                        scriptAuditSave.SetParameter("LZD_CustomerFirstName", objData.Customer_First_Name, True)
                        scriptAuditSave.SetParameter("LZD_CustomerLastName", objData.Customer_Last_Name, True)
                        scriptAuditSave.SetParameter("LZD_OrderNumber", objData.Order_Number, True)
                        scriptAuditSave.SetParameter("LZD_PaymentMethod", objData.Payment_Method, True)
                        scriptAuditSave.SetParameter("LZD_Remarks", objData.Remarks, True)
                        scriptAuditSave.SetParameter("LZD_DeliveryInfo", objData.Delivery_Info, True)

                        ' An empty or missing price is sent as the number 0 instead of the string,
                        ' so the numeric parameter always gets a value.
                        If String.IsNullOrEmpty(objData.Price) Then
                            scriptAuditSave.SetParameter("LZD_Price", 0)
                        Else
                            scriptAuditSave.SetParameter("LZD_Price", objData.Price)
                        End If

                        ' The comparison ignores case, so "True" and "true" both give "Y" and any
                        ' other text gives "N". A Nothing Gift_Option throws here.
                        If objData.Gift_Option.ToLower = "true" Then
                            scriptAuditSave.SetParameter("LZD_GiftOption", "Y", True)
                        Else
                            scriptAuditSave.SetParameter("LZD_GiftOption", "N", True)
                        End If

                        scriptAuditSave.SetParameter("LZD_GiftMessage", objData.Gift_Message, True)
                        scriptAuditSave.SetParameter("LZD_VoucherCode", objData.Voucher_Code, True)

                        ' TryParse sets its output to Date.MinValue when parsing fails,
                        ' overwriting the preset value, so SmartLib.SmartMinDate has to be
                        ' assigned again in the failure branch.
                        Dim dtLZD_CreatedAt As Date = SmartLib.SmartMinDate
                        If Not Date.TryParse(objData.Created_At, dtLZD_CreatedAt) Then
                            dtLZD_CreatedAt = SmartLib.SmartMinDate
                        End If

                        Dim dtLZD_UpdatedAt As Date = SmartLib.SmartMinDate
                        If Not Date.TryParse(objData.Update_At, dtLZD_UpdatedAt) Then
                            dtLZD_UpdatedAt = SmartLib.SmartMinDate
                        End If

                        scriptAuditSave.SetParameter("LZD_CreatedAt", dtLZD_CreatedAt)
                        scriptAuditSave.SetParameter("LZD_UpdatedAt", dtLZD_UpdatedAt)

                        ' Address_Billing and Address_Shipping must both be present; a Nothing
                        ' address throws on the first field.
                        scriptAuditSave.SetParameter("LZD_AddressBilling_FirstName", objData.Address_Billing.First_Name, True)
                        scriptAuditSave.SetParameter("LZD_AddressBilling_LastName", objData.Address_Billing.Last_Name, True)
                        scriptAuditSave.SetParameter("LZD_AddressBilling_Phone", objData.Address_Billing.Phone, True)
                        scriptAuditSave.SetParameter("LZD_AddressBilling_Phone2", objData.Address_Billing.Phone2, True)
                        scriptAuditSave.SetParameter("LZD_AddressBilling_Address1", objData.Address_Billing.Address1, True)
                        scriptAuditSave.SetParameter("LZD_AddressBilling_Address2", objData.Address_Billing.Address2, True)
                        scriptAuditSave.SetParameter("LZD_AddressBilling_Address3", objData.Address_Billing.Address3, True)
                        scriptAuditSave.SetParameter("LZD_AddressBilling_Address4", objData.Address_Billing.Address4, True)
                        scriptAuditSave.SetParameter("LZD_AddressBilling_Address5", objData.Address_Billing.Address5, True)
                        scriptAuditSave.SetParameter("LZD_AddressBilling_CustomerEmail", objData.Address_Billing.Customer_Email, True)
                        scriptAuditSave.SetParameter("LZD_AddressBilling_City", objData.Address_Billing.City, True)
                        scriptAuditSave.SetParameter("LZD_AddressBilling_PostCode", objData.Address_Billing.Post_Code, True)
                        scriptAuditSave.SetParameter("LZD_AddressBilling_Country", objData.Address_Billing.Country, True)

                        scriptAuditSave.SetParameter("LZD_AddressShipping_FirstName", objData.Address_Shipping.First_Name, True)
                        scriptAuditSave.SetParameter("LZD_AddressShipping_LastName", objData.Address_Shipping.Last_Name, True)
                        scriptAuditSave.SetParameter("LZD_AddressShipping_Phone", objData.Address_Shipping.Phone, True)
                        scriptAuditSave.SetParameter("LZD_AddressShipping_Phone2", objData.Address_Shipping.Phone2, True)
                        scriptAuditSave.SetParameter("LZD_AddressShipping_Address1", objData.Address_Shipping.Address1, True)
                        scriptAuditSave.SetParameter("LZD_AddressShipping_Address2", objData.Address_Shipping.Address2, True)
                        scriptAuditSave.SetParameter("LZD_AddressShipping_Address3", objData.Address_Shipping.Address3, True)
                        scriptAuditSave.SetParameter("LZD_AddressShipping_Address4", objData.Address_Shipping.Address4, True)
                        scriptAuditSave.SetParameter("LZD_AddressShipping_Address5", objData.Address_Shipping.Address5, True)
                        scriptAuditSave.SetParameter("LZD_AddressShipping_CustomerEmail", objData.Address_Shipping.Customer_Email, True)
                        scriptAuditSave.SetParameter("LZD_AddressShipping_City", objData.Address_Shipping.City, True)
                        scriptAuditSave.SetParameter("LZD_AddressShipping_PostCode", objData.Address_Shipping.Post_Code, True)
                        scriptAuditSave.SetParameter("LZD_AddressShipping_Country", objData.Address_Shipping.Country, True)

                        scriptAuditSave.SetParameter("LZD_NationalRegistrationNumber", objData.National_Registration_Number, True)
                        scriptAuditSave.SetParameter("LZD_ItemsCount", objData.Items_Count)

                        Dim dtLZD_PromisedShippingTimes As Date = SmartLib.SmartMinDate
                        If Not Date.TryParse(objData.Promised_Shipping_Times, dtLZD_PromisedShippingTimes) Then
                            dtLZD_PromisedShippingTimes = SmartLib.SmartMinDate
                        End If

                        scriptAuditSave.SetParameter("LZD_PromisedShippingTimes", dtLZD_PromisedShippingTimes)

                        scriptAuditSave.SetParameter("LZD_ExtraAttributes", objData.Extra_Attributes, True)

                        ' Statuses are joined with "|" and the trailing separator is cut off, so
                        ' "pending" and "ready" become "pending|ready". Statuses must hold at
                        ' least one entry, because an empty list makes the Substring length -1 and
                        ' throws.
                        Dim sbStatuses As New StringBuilder()
                        For Each value As String In objData.Statuses
                            sbStatuses.AppendFormat("{0}|", value)
                        Next

                        scriptAuditSave.SetParameter("LZD_Statuses", sbStatuses.ToString.Substring(0, sbStatuses.Length - 1), True)

                        ' An empty voucher is sent as the number 0, while a present one is sent as
                        ' text.
                        If String.IsNullOrEmpty(objData.Voucher) Then
                            scriptAuditSave.SetParameter("LZD_Voucher", 0)
                        Else
                            scriptAuditSave.SetParameter("LZD_Voucher", objData.Voucher, True)
                        End If

                        If String.IsNullOrEmpty(objData.Shipping_Fee) Then
                            scriptAuditSave.SetParameter("LZD_ShippingFee", 0)
                        Else
                            scriptAuditSave.SetParameter("LZD_ShippingFee", objData.Shipping_Fee)
                        End If

                        scriptAuditSave.SetParameter("UserID", "SMART", True)
                        scriptAuditSave.SetParameter("Stamp", 0)

                        ' Each order becomes one EXEC line appended to the current batch; nothing
                        ' is sent to the database yet.
                        sbSave_Script.AppendLine(scriptAuditSave.GenerateScript(False))
                        intSaveCounter += 1

                        dicOrderIDs.Add(objData.Order_ID, strLazadaOrderID)

                    Next

                    ' The batch size is checked only after a whole page, so a batch holds at least
                    ' 50 orders plus the rest of that page. For example, two pages of 40 orders
                    ' give a single batch of 80.
                    If intSaveCounter >= intSaveRowCount Then
                        lsSaveList.Add(sbSave_Script.ToString())
                        sbSave_Script.Clear()
                        intSaveCounter = 0
                    End If

                Next

                ' Flushes the last partial batch, such as 30 orders left after the final full
                ' batch.
                If sbSave_Script.Length > 0 Then
                    lsSaveList.Add(sbSave_Script.ToString())
                    sbSave_Script.Clear()
                    intSaveCounter = 0
                End If

                ' The order-ID map and the batch list are handed over before any batch is run, so
                ' the header scripts below execute only after this call returns.
                DoGetLazadaOrderItems_ByMultipleOrderID(objSettings, dicOrderIDs, drCurrent_AcLazadaStore("AcCompanyID").ToString(), lsSaveList, connSQL)

            Else
                ' Reached when the order fetch reports failure. The store ID is logged and the
                ' store's save phase below runs with an empty batch list.
                If intStoreCounter >= dtLazadaStore.Rows.Count Then Exit Do Else sbLogs.AppendLine(drCurrent_AcLazadaStore("AcLazadaStoreID").ToString())
            End If

            ' The progress bar is reset for the save phase and counts 50 per batch, not actual
            ' orders. Three batches give a maximum of 150, and the label shows 50, 100 and 150
            ' even if the last batch is smaller.
            intRecordCounter = 0
            pbarMaster.Properties.Maximum = lsSaveList.Count * 50
            pbarMaster.Position = 0

            For Each saveScript As String In lsSaveList

                intRecordCounter += 50
                pbarMaster.Position += 50

                lblProgress.Text = String.Format("Saving Lazada order [{0}] [{1}/{2}]", objSettings.AcLazadaStoreDesc, intRecordCounter.ToString, lsSaveList.Count * 50)
                Application.DoEvents()

                ' Each batch is one round trip without a transaction, so if a later batch fails,
                ' the earlier batches stay saved and the exception ends the function.
                Dim cmdSaveAudit As New SqlCommand(saveScript.ToString, paramConnection)
                cmdSaveAudit.CommandType = CommandType.Text
                cmdSaveAudit.CommandTimeout = 600
                cmdSaveAudit.ExecuteNonQuery()

            Next

            ' The list is cleared so the next store starts with no batches, since it is declared
            ' inside the loop but shared with the called method.
            lsSaveList.Clear()

            ' The bar is forced to full after each store so the UI shows completion even when the
            ' store had no orders.
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            lblProgress.Text = "Process Completed"

            intStoreCounter += 1
            dtStart = Now.Date.AddDays(-30)

        Loop

        Return sbLogs.ToString()

    End Function

#End Region

End Class
