' Downloads one CalteVan product by ID into the local product table, and runs two TikTok jobs over
' the stored shops: one refreshes access tokens and one pushes stock quantities. All of them work
' through the caller's SqlConnection, which must already be open because commands run
' ExecuteNonQuery on it directly. The TikTok jobs update the form's progress label and bar and
' call Application.DoEvents so the window keeps repainting during long loops. The CalteVan
' download fills one header object and saves it once per option value, or once in total when the
' product has no options. Both TikTok jobs collect per-store failures in a StringBuilder and
' return that text, which is empty when nothing failed.
Imports System.Data.SqlClient
Imports System.Text
Imports DevExpress.XtraRichEdit.Model
Imports Stimulsoft.Base
Imports Stimulsoft.Base.Json
Imports ValbeRo.BoostAPI.POCO

Partial Public Class SmartSyncManager


#Region "CalteVan"

    ''' <summary>
    ''' Fetches one product from the CalteVan API and turns it into AcCalteVanProductM rows. The
    ''' rows are written through DoProductSaveToDatabase. Nothing is written when the API call
    ''' returns False.
    ''' </summary>
    Private Sub DoDownloadCalteVanProductByID(paramStore As SmartCalteVanStore,
                                               paramProductID As String,
                                               paramCompanyID As String,
                                               paramConnection As SqlConnection)

        Dim SGManager As New SmartCalteVanManager(paramStore)
        Dim APIResult As New SmartCalteVan_ProductAPI_GetProductByProductID
        Dim errorDesc As String = String.Empty
        Dim jsonResult As String = String.Empty
        ' The call fills APIResult.Data and reports success through its return value; errorDesc
        ' and jsonResult are filled by reference but not used further here.
        Dim result As Boolean = SGManager.GetProductByProductID(APIResult, paramProductID, errorDesc, jsonResult)
        If result Then
            Dim data = APIResult.Data
            Dim header As New AcCalteVanProductM
            With header
                ' This key is used only for the no-options save at the end; each saved variant row
                ' gets a fresh key further down.
                .AcCalteVanProductMID = Guid.NewGuid.ToString
                .AcCalteVanStoreID = paramStore.AcCalteVanStoreID
                .AcCompanyID = paramCompanyID

                ' The link to a local stock item is left empty here, so a downloaded product is
                ' not yet mapped to any stock.
                .AcStockID = String.Empty
                .AcStockUOMID = String.Empty

                ' The Nothing checks keep the property's existing default when the API omits a
                ' text field, instead of copying Nothing over it.
                If data.Id IsNot Nothing Then .SG_ID = data.Id
                If data.Manufacturer IsNot Nothing Then .SG_Manufacturer = data.Manufacturer
                If data.SKUModel IsNot Nothing Then .SG_SKU_Model = data.SKUModel

                ' Product price starts as the selling price and is recomputed per variant below,
                ' while the original price keeps the API's Product_Price.
                .SG_Product_Price = data.Selling_Price
                .SG_Selling_Price = data.Selling_Price
                .SG_Original_Product_Price = data.Product_Price

                .SG_GST_Status = data.GST_Status
                .SG_Tax_Class_Id = data.Tax_Class_Id
                If data.Tax_Class_Name IsNot Nothing Then .SG_Tax_Class_Name = data.Tax_Class_Name

                .SG_Quantity = data.Quantity
                .SG_Subtract = data.Subtract
                .SG_Status = data.Status
                ' Unparseable or missing dates fall back to the current time, and a bad modified
                ' date falls back to the added date, so both columns always get a value.
                If IsDate(data.Date_Added) Then
                    .SG_Date_Added = Convert.ToDateTime(data.Date_Added)
                Else
                    .SG_Date_Added = Date.Now
                End If
                If IsDate(data.Date_Modified) Then
                    .SG_Date_Modified = Convert.ToDateTime(data.Date_Modified)
                Else
                    .SG_Date_Modified = .SG_Date_Added
                End If

                If data.Weight_Class IsNot Nothing Then .SG_Weight_Class = data.Weight_Class
                If data.Length_Class IsNot Nothing Then .SG_Length_Class = data.Length_Class

                .SG_Weight = data.Weight
                .SG_Length = data.Length
                .SG_Width = data.Width
                .SG_Height = data.Height

                If data.SEO_Keyword IsNot Nothing Then .SG_SEO_Keyword = data.SEO_Keyword

                If data.Main_Image IsNot Nothing Then .SG_Main_Image = data.Main_Image
                ' Images fill slots 1 to 8 in API order; a ninth or later image is counted but not
                ' stored anywhere.
                Dim counter As Integer = 1
                For Each item In data.Product_Images
                    If counter = 1 Then
                        .SG_Image_1 = item
                    ElseIf counter = 2 Then
                        .SG_Image_2 = item
                    ElseIf counter = 3 Then
                        .SG_Image_3 = item
                    ElseIf counter = 4 Then
                        .SG_Image_4 = item
                    ElseIf counter = 5 Then
                        .SG_Image_5 = item
                    ElseIf counter = 6 Then
                        .SG_Image_6 = item
                    ElseIf counter = 7 Then
                        .SG_Image_7 = item
                    ElseIf counter = 8 Then
                        .SG_Image_8 = item
                    End If
                    counter += 1
                Next

                .SG_PreOrder = data.PreOrder
                .SG_Minimum = data.Minimum
                .SG_Maximum = data.Maximum
                .SG_Free_Shipping = data.Free_Shipping
                If data.Stock_Status IsNot Nothing Then
                    .SG_Stock_Status = data.Stock_Status
                End If
                .SG_Cost = data.Cost
                .SG_Required_Shipping = data.Required_Shipping

                ' Exit For at the end means only the first description is applied; an empty
                ' collection leaves every description field at its default.
                For Each item As SmartCalteVan_ProductAPI_GetProducts_Product_Description In data.Product_Description
                    .SG_Product_Language_Id = item.Language_Id
                    If item.Name IsNot Nothing Then
                        .SG_Product_Name = item.Name
                    End If
                    .SG_Product_Description = item.Description
                    If item.Meta_Description IsNot Nothing Then
                        .SG_Product_Meta_Description = item.Meta_Description
                    End If
                    If item.Meta_Keyword IsNot Nothing Then
                        .SG_Product_Meta_Keyword = item.Meta_Keyword
                    End If
                    If item.Tag IsNot Nothing Then
                        .SG_Product_Tag = item.Tag
                    End If
                    If item.Page_Title IsNot Nothing Then
                        .SG_Product_Page_Title = item.Page_Title
                    End If
                    If item.Highlight IsNot Nothing Then
                        .SG_Product_Highlight = item.Highlight
                    End If
                    If item.WhatBox IsNot Nothing Then
                        .SG_Product_WhatBox = item.WhatBox
                    End If
                    Exit For
                Next

                ' Only the first category is kept, for the same reason as the descriptions above.
                For Each item As SmartCalteVan_ProductAPI_GetProducts_Product_Category In data.Category
                    .SG_Category_ID = item.Category_Id
                    .SG_Category_Name = item.Name
                    Exit For
                Next

                ' Every value of every option becomes its own saved row, so a product with options
                ' of 3 and 2 values produces 5 saves.
                For Each item As SmartCalteVan_ProductAPI_GetProducts_Product_Options In data.Options
                    .SG_Option_ID = item.Option_Id
                    .SG_Option_Product_Option_ID = item.Product_Option_Id
                    .SG_Option_Name = item.Name
                    .SG_Option_Type = item.Type
                    .SG_Option_Required = item.Required
                    For Each item2 As SmartCalteVan_ProductAPI_GetProducts_Product_Options_Value In item.Option_Value
                        ' A new key per value keeps each saved row distinct. The same header
                        ' object is reused, though, so any field not overwritten here keeps the
                        ' value from the previous option or value.
                        .AcCalteVanProductMID = Guid.NewGuid.ToString
                        .SG_Variant_Radio = item2.Name
                        .SG_Variant_SKU = item2.Option_SKU
                        .SG_Variant_Price_Prefix = item2.Price_Prefix
                        .SG_Variant_Price = item2.Price
                        'CalteVan formatting.
                        If .SG_Variant_Price_Prefix = "-" Then
                            ' Example: Selling_Price 50 with prefix "-" and variant Price 5 gives
                            ' 45. Any other prefix, including "+" or an empty one, adds, giving
                            ' 55.
                            .SG_Product_Price = CDec(data.Selling_Price) - CDec(item2.Price)
                        Else
                            .SG_Product_Price = CDec(data.Selling_Price) + CDec(item2.Price)
                        End If

                        .SG_Variant_Product_Option_Value_ID = item2.Product_Option_Value_Id
                        .SG_Variant_Option_Value_ID = item2.Option_value_Id
                        .SG_Variant_Quantity = item2.Quantity
                        ' The product-level quantity and subtract flag are overwritten with the
                        ' variant's, so each saved row reports that variant's stock.
                        .SG_Quantity = .SG_Variant_Quantity
                        .SG_Variant_Subtract = item2.Subtract
                        .SG_Subtract = .SG_Variant_Subtract
                        .SG_Variant_Weight = item2.Weight

                        ' Audit fields are stamped just before each save, so every variant row
                        ' gets its own CreateDate.
                        .SG_JsonResult = String.Empty
                        .CreateBy = "SMART"
                        .CreateDate = Now
                        .EditBy = .CreateBy
                        .EditDate = .CreateDate
                        .Stamp = 0

                        ' Saves the header as it stands at this moment, one row per option value.
                        DoProductSaveToDatabase(header, paramConnection)
                    Next
                Next

                ' These audit values only reach the database through the no-options save below;
                ' when options exist, every row has already been saved inside the loop.
                .SG_JsonResult = String.Empty
                .CreateBy = "SMART"
                .CreateDate = Now
                .EditBy = .CreateBy
                .EditDate = .CreateDate
                .Stamp = 0

            End With

            ' The product row is saved here only when there are no options. A product whose
            ' options all have empty value lists is therefore saved zero times.
            If data.Options.Count = 0 Then
                DoProductSaveToDatabase(header, paramConnection)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Asks a stored procedure for the pending quantity of one CalteVan product variant in one
    ''' store and company.
    ''' </summary>
    Private Function GetPendingQuantity(paramProductID As String, paramStoreID As String, paramCompanyID As String, paramVariantID As String, paramConnection As SqlConnection) As Integer

        Dim result = 0

        Dim table As New DataTable

        Using adapter As New SqlClient.SqlDataAdapter("pfMarketplaceCalteVanSyncQuantityGetPendingQuantity", paramConnection)
            adapter.SelectCommand.CommandType = CommandType.StoredProcedure
            ' A 600-second timeout allows a slow procedure to finish instead of failing at the
            ' default 30 seconds.
            adapter.SelectCommand.CommandTimeout = 600
            With adapter.SelectCommand.Parameters
                .AddWithValue("AcCompanyID", paramCompanyID)
                .AddWithValue("AcCalteVanStoreID", paramStoreID)
                .AddWithValue("CalteVanProductID", paramProductID)
                .AddWithValue("CalteVanVariantID", paramVariantID)
            End With
            adapter.Fill(table)
        End Using

        ' When several rows come back, the last row's PendingQuantity wins. With no rows the
        ' result stays 0.
        For Each row As DataRow In table.Rows
            result = row("PendingQuantity")
        Next

        Return result

    End Function

#End Region

#Region "TikTok"

    ''' <summary>
    ''' Renews the TikTok access token for each stored shop using its saved refresh token, and
    ''' writes the new tokens back. It returns the IDs of shops whose refresh failed, one per line.
    ''' </summary>
    Public Function DoProcess_Refresh_TikTok_AccessToken(paramConnection As SqlConnection) As String

        Dim connection As SqlConnection = paramConnection
        Dim table As New DataTable

        ' Selects every shop with an ID, with no IsActive filter, so inactive shops are refreshed
        ' too.
        Using adapter As New SqlDataAdapter("SELECT * FROM AcTikTokStore WHERE AcTikTokStoreID IS NOT NULL", connection)
            adapter.Fill(table)
            Application.DoEvents()
        End Using

        Dim index As Integer = 0
        Dim errorList As New StringBuilder

        ' A While loop with a manual index is used; both branches below advance the index, so each
        ' row is tried exactly once.
        While index < table.Rows.Count
            Dim row As DataRow = table.Rows(index)
            Dim store As New SmartTikTokStoreV2(row)
            ' The manager is built per shop because it carries that shop's keys; RequestDebugInfo
            ' therefore reflects only this shop's last call.
            Dim manager As New TikTokV2.SmartTikTokManagerV2(store, connection)
            Dim requestParam As New TikTokV2.POCO.DoRefreshToken_RequestParam
            requestParam.app_key = store.TikTokAppKey
            requestParam.app_secret = store.TikTokAppSecret
            requestParam.refresh_token = store.RefreshToken

            Dim response As TikTokV2.POCO.DoRefreshToken_ResponseParam = manager.DoRefreshToken(requestParam)
            ' A refresh counts as successful only when both the response and its data block are
            ' present; anything else is recorded as a failure for this shop.
            If response IsNot Nothing AndAlso response.data IsNot Nothing Then
                Dim jsonResult As String = manager.RequestDebugInfo.LastResponseJson

                ' The stored procedure receives the new tokens, their raw expiry values, computed
                ' expiry dates and seller details, all keyed by shop and company.
                Dim cmd As New SqlCommand("pfAcTikTokStoreRefreshToken", connection) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
                With cmd.Parameters
                    .AddWithValue("TikTokAccessToken", response.data.access_token)
                    .AddWithValue("AccessTokenExpireIn", response.data.access_token_expire_in)
                    .AddWithValue("AccessTokenDateGenerated", Now)
                    Dim accessTokenExpiry As New DateTime(1970, 1, 1)
                    ' The expire_in value is read as Unix epoch milliseconds and converted to
                    ' local time. The raw number is also passed alongside it as
                    ' AccessTokenExpireIn.
                    accessTokenExpiry = DateTimeOffset.FromUnixTimeMilliseconds(response.data.access_token_expire_in).LocalDateTime
                    .AddWithValue("AccessTokenDateExpiry", accessTokenExpiry)
                    .AddWithValue("RefreshToken", response.data.refresh_token)
                    .AddWithValue("RefreshTokenExpireIn", response.data.refresh_token_expire_in)
                    .AddWithValue("RefreshTokenDateGenerated", Now)
                    Dim refreshTokenExpiry As New DateTime(1970, 1, 1)
                    ' The refresh-token expiry goes through the same millisecond conversion as the
                    ' access-token expiry.
                    refreshTokenExpiry = DateTimeOffset.FromUnixTimeMilliseconds(response.data.refresh_token_expire_in).LocalDateTime
                    .AddWithValue("RefreshTokenExpiryDate", refreshTokenExpiry)
                    .AddWithValue("AccessTokenOpenID", response.data.open_id)
                    .AddWithValue("AccessTokenSellerName", response.data.seller_name)
                    .AddWithValue("AccessTokenSellerBaseRegion", response.data.seller_base_region)
                    .AddWithValue("AccessTokenUserType", response.data.user_type)
                    ' Shop and company IDs come from the database row rather than from the store
                    ' object, so the update targets exactly the row that was read.
                    .AddWithValue("AcTikTokStoreID", row("AcTikTokStoreID").ToString)
                    .AddWithValue("AcCompanyID", row("AcCompanyID").ToString)
                End With
                cmd.ExecuteNonQuery()

                index += 1
            Else
                If index >= table.Rows.Count Then
                    Exit While
                End If
                index += 1
                ' Failed shops are listed by ID only; the API message is not kept.
                errorList.AppendLine(row("AcTikTokStoreID").ToString)
            End If
        End While

        Return errorList.ToString

    End Function

    ''' <summary>
    ''' Pushes local stock balances, minus pending quantities, to TikTok for each active shop set to
    ''' auto-sync, one API call per product. It records each pushed SKU quantity locally and stamps
    ''' LastSyncDate only for shops where no product failed.
    ''' </summary>
    Public Function DoProcess_Sync_TikTok_Quantity(paramConnection As SqlConnection) As String

        Dim connection As SqlConnection = paramConnection
        Dim counter As Integer = 0
        Dim totalCount As Integer = 0
        Dim storeTable As New DataTable

        ' Only shops flagged 'Y' for both IsActive and IsAutoSyncQuantity take part; the flags are
        ' compared as exact uppercase text.
        Using adapter As New SqlDataAdapter("SELECT * FROM AcTikTokStore WHERE IsActive = 'Y' AND AcTikTokStoreID IS NOT NULL AND IsAutoSyncQuantity = 'Y'", connection)
            adapter.Fill(storeTable)
            Application.DoEvents()
        End Using

        Dim storeIndex As Integer = 0
        Dim errorList As New StringBuilder

        While storeIndex < storeTable.Rows.Count
            Dim failedCount As Integer = 0
            Dim storeRow As DataRow = storeTable.Rows(storeIndex)
            Dim store As New SmartTikTokStoreV2(storeRow)

            ' The counter restarts at 1 for each shop, so the label shows progress within the
            ' current shop only.
            counter = 1
            lblProgress.Text = "Retrieving TikTok Products..."

            Dim itemTable As New DataTable
            Dim procedureName As String
            ' "COMPANY" in any letter case selects the company-wide item query; any other value,
            ' including an empty one, selects the location-based query using the shop's
            ' AcLocationID.
            If storeRow("AutoSyncQuantitySelection").ToString.ToUpper = "COMPANY" Then
                procedureName = "pfMarketplaceTikTokSyncQuantityGetItemsByCompany"
            Else
                procedureName = "pfMarketplaceTikTokSyncQuantityGetItemsByLocation"
            End If

            Using adapter As New SqlDataAdapter(procedureName, connection)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                With adapter.SelectCommand.Parameters
                    .AddWithValue("AcCompanyID", store.AcCompanyID)
                    .AddWithValue("AcTikTokStoreID", store.AcTikTokStoreID)
                    .AddWithValue("AcLocationID", store.AcLocationID)
                End With
                adapter.Fill(itemTable)
                ' The column holds the computed quantity per SKU row, so the success write-back
                ' can reuse exactly the figure that was sent.
                If Not itemTable.Columns.Contains("New_TT_Quantity") Then
                    itemTable.Columns.Add("New_TT_Quantity", GetType(Integer))
                End If
            End Using

            Dim manager As New TikTokV2.SmartTikTokManagerV2(store, connection)

            ' SKU rows are grouped by trimmed, lowercased product ID, so " AB1" and "ab1" form one
            ' group and one API call.
            Dim productGroups As New Dictionary(Of String, List(Of DataRow))
            For Each itemRow As DataRow In itemTable.Rows
                Dim productKey As String = itemRow("TT_ProductID").ToString.Trim.ToLower
                If Not productGroups.ContainsKey(productKey) Then
                    productGroups.Add(productKey, New List(Of DataRow))
                End If
                productGroups(productKey).Add(itemRow)
            Next

            ' The progress bar counts products, not SKUs.
            totalCount = productGroups.Count
            pbarMaster.Properties.Maximum = totalCount
            pbarMaster.Position = 0

            ' Pending quantities are loaded once per shop and keyed "product|sku"; if a pair
            ' repeats, the last row read overwrites the earlier one.
            Dim pendingTable As DataTable = GetTikTokPendingQuantity(store.AcCompanyID, store.AcTikTokStoreID, connection)
            Dim pendingQuantities As New Dictionary(Of String, Integer)
            For Each pendingRow As DataRow In pendingTable.Rows
                Dim pendingProductID As String = pendingRow("TT_ProductID").ToString.Trim
                Dim pendingSkuID As String = pendingRow("TT_SKUID").ToString.Trim
                Dim pendingValue As Integer = Convert.ToInt32(pendingRow("Pending_Quantity"))
                Dim pendingEntryKey As String = String.Format("{0}|{1}", pendingProductID, pendingSkuID)
                pendingQuantities(pendingEntryKey) = pendingValue
            Next

            For Each productGroup As KeyValuePair(Of String, List(Of DataRow)) In productGroups
                ' Splitting on "|" keeps everything before the first bar; a group key without a
                ' bar is used whole.
                Dim productID As String = productGroup.Key.Split("|"c)(0)
                ' A fresh store object is built from the same row for each product; its IDs are
                ' used in the write-back and in error messages.
                Dim currentStore As New SmartTikTokStoreV2(storeRow)
                Dim skus As New List(Of TikTokV2.POCO.Product_SyncQuantity_RequestBody.skusList)

                For Each skuRow As DataRow In productGroup.Value
                    ' ULong.Parse throws on a blank or non-numeric SKU ID. Because this line sits
                    ' outside the Try, that exception ends the whole run.
                    Dim skuID As ULong = ULong.Parse(skuRow("TT_SKU_ID").ToString)
                    Dim pendingKey As String = String.Format("{0}|{1}", productID, skuID)
                    Dim pendingQuantity As Integer = 0
                    If pendingQuantities.ContainsKey(pendingKey) Then
                        pendingQuantity = pendingQuantities(pendingKey)
                    End If
                    ' Example: balance 10 with pending 3 sends 7. Balance 2 with pending 5 would
                    ' give -3 and is clamped to 0, so TikTok never receives a negative stock.
                    Dim newQuantity As Integer = Convert.ToInt32(skuRow("BalanceQuantity")) - pendingQuantity
                    If newQuantity < 0 Then
                        newQuantity = 0
                    End If
                    skuRow("New_TT_Quantity") = newQuantity

                    Dim inventories As New List(Of TikTokV2.POCO.Product_SyncQuantity_RequestBody.inventory)
                    ' Each SKU is sent with exactly one inventory entry, for the warehouse stored
                    ' on its row.
                    Dim inventoryItem As New TikTokV2.POCO.Product_SyncQuantity_RequestBody.inventory With {.warehouse_id = skuRow("TT_SKU_StockInfo_WarehouseID").ToString, .quantity = newQuantity}
                    inventories.Add(inventoryItem)
                    Dim skuItem As New TikTokV2.POCO.Product_SyncQuantity_RequestBody.skusList With {.id = CStr(skuID), .inventory = inventories.ToArray}
                    skus.Add(skuItem)
                Next

                lblProgress.Text = String.Format("Synchronizing TikTok Quantity | Product SKU: {0} [{1}/{2}]...", productID, counter.ToString, totalCount.ToString)
                pbarMaster.Position += 1
                Application.DoEvents()

                Try
                    With manager
                        Dim response As TikTokV2.POCO.Product_SyncQuantity_Response = .Product_SyncQuantity(productID, skus.ToArray)
                        ' Every SKU starts as successful; those TikTok reports as failed are
                        ' removed below, and the rest are written back.
                        Dim successSkus As List(Of String) = skus.Select(Function(sku) sku.id.ToString).ToList
                        Dim jsonResult As String = If(.RequestDebugInfo Is Nothing, String.Empty, .RequestDebugInfo.LastResponseJson)

                        If response.data IsNot Nothing Then
                            ' A product counts once toward failedCount however many of its SKUs
                            ' failed, and its other SKUs are still recorded as successful.
                            If response.data.failed_skus IsNot Nothing AndAlso response.data.failed_skus.Count() > 0 Then
                                failedCount += 1
                                For Each failedSku As TikTokV2.POCO.failed_skus In response.data.failed_skus
                                    Dim failedRow As DataRow = productGroup.Value.FirstOrDefault(Function(row) row("TT_SKU_ID").ToString = failedSku.id)
                                    successSkus.Remove(failedSku.id)
                                Next
                            End If

                            For Each successSkuID As String In successSkus
                                ' SKU IDs are matched as text against the row values, and each
                                ' successful SKU's New_TT_Quantity is written back through the
                                ' stored procedure.
                                Dim successRow As DataRow = productGroup.Value.FirstOrDefault(Function(row) row("TT_SKU_ID").ToString = successSkuID)
                                If successRow IsNot Nothing Then
                                    Using cmd As New SqlCommand("pfMarketplaceTikTokProductSyncQuantity", connection)
                                        cmd.CommandType = CommandType.StoredProcedure
                                        cmd.CommandTimeout = 600
                                        With cmd.Parameters
                                            .AddWithValue("AcTikTokStoreID", currentStore.AcTikTokStoreID)
                                            .AddWithValue("AcCompanyID", currentStore.AcCompanyID)
                                            .AddWithValue("TT_ProductID", productID)
                                            .AddWithValue("TT_SKU_ID", successSkuID)
                                            .AddWithValue("Quantity", successRow("New_TT_Quantity"))
                                            .AddWithValue("UserID", "SMART")
                                        End With
                                        cmd.ExecuteNonQuery()
                                    End Using
                                End If
                            Next
                        Else
                            ' A response without data fails the whole product. A message is logged
                            ' only when TikTok returned one, and none of its SKUs are written
                            ' back.
                            failedCount += 1
                            If response.message IsNot Nothing Then
                                Dim skuIDs As List(Of String) = skus.Select(Function(sku) sku.id).ToList
                                errorList.AppendLine(String.Format("Store ID: {0}, Product ID: {1}, SKU ID: {2}, Error: {3}", currentStore.AcTikTokStoreID, productID, String.Join(", ", skuIDs), response.message.ToString))
                            End If
                        End If
                    End With
                Catch err As System.Net.WebException
                    ' Only network failures are caught here; they are logged with all SKU IDs of
                    ' the product and the loop moves on to the next product. Any other exception
                    ' type propagates out of the method.
                    failedCount += 1
                    Dim skuIDs As List(Of String) = skus.Select(Function(sku) sku.id).ToList
                    errorList.AppendLine(String.Format("Store ID: {0}, Product ID: {1}, SKU ID: {2}, Error: {3}", currentStore.AcTikTokStoreID, productID, String.Join(", ", skuIDs), err.Message))
                End Try

                counter += 1
            Next

            ' The index advances before the result is recorded, which has no effect on the check
            ' below because it uses the store object, not the index.
            storeIndex += 1

            ' LastSyncDate moves forward only when every product of the shop succeeded; otherwise
            ' a summary line with the failed-product count is added to the returned text.
            If failedCount > 0 Then
                errorList.AppendLine(String.Format("Store ID: {0}, Total failed products: {1}", store.AcTikTokStoreID, failedCount.ToString))
            Else
                ' Stamp is incremented rather than set, which keeps the row's edit counter
                ' consistent with other updates to AcTikTokStore.
                Using cmd As New SqlCommand("UPDATE AcTikTokStore SET LastSyncDate = @LastSyncDate, EditBy = @EditBy, EditDate = @EditDate, Stamp = Stamp + 1 WHERE AcTikTokStoreID = @AcTikTokStoreID AND AcCompanyID = @AcCompanyID", connection)
                    cmd.CommandTimeout = 600
                    cmd.CommandType = CommandType.Text
                    With cmd.Parameters
                        .AddWithValue("LastSyncDate", DateTime.Now)
                        .AddWithValue("EditBy", "SMART")
                        .AddWithValue("EditDate", DateTime.Now)
                        .AddWithValue("AcTikTokStoreID", store.AcTikTokStoreID)
                        .AddWithValue("AcCompanyID", store.AcCompanyID)
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End While

        ' The bar is reset to a 0–100 range and filled, so it shows complete even when no shop was
        ' processed.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        Return errorList.ToString

    End Function

#End Region

End Class
