' Runs scheduled sync jobs for Shopee and Shopify stores over one SqlConnection passed in by the
' caller. That connection must already be open, because the ExecuteNonQuery and ExecuteScalar
' calls below do not open it. The Shopee side reads a pending quantity from a stored procedure and
' saves one item with its variations from the Shopee API. It also pushes stock levels read from
' .xlsx files in a folder under the application directory, then moves each file to a Processed or
' Error subfolder. The Shopify side walks stores from LoadShopifyStores, skips those without
' credentials, and builds a SmartShopifyManager per store to renew its token, download product and
' variant pages, or download orders. The public jobs gather per-store or per-row problems as text
' and return it, so one failure does not stop the others, and they call Application.DoEvents
' between units of work.
Imports System.Data.SqlClient
Imports System.Text
Imports ValbeRo.Shopee.Open_Platform
Imports DevExpress.XtraEditors
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports System.IO
Imports System.ComponentModel
Imports ValbeRo.SmartShopee.V2

Partial Public Class SmartSyncManager
    ''' <summary>
    ''' Get shopee pending quantity (Unpaid Qty + To Ship Qty)
    ''' </summary>
    Private Function GetShopeePendingQuantity(ByVal paramProductID As String, ByVal paramStoreID As String, ByVal paramCompanyID As String, ByVal paramVariantID As String, ByVal paramConnection As SqlConnection) As Integer
        ' Stays 0 when the procedure returns no rows; when it returns several rows, the loop below
        ' keeps the value from the last one.
        Dim intPendingQuantity As Integer = 0

        Dim tempDataTable As DataTable = New DataTable
        Using da As SqlDataAdapter = New SqlDataAdapter("pfMarketplaceShopeeSyncQuantityGetPendingQuantity", paramConnection)
            da.SelectCommand.CommandType = CommandType.StoredProcedure
            ' Ten minutes, expressed in seconds.
            da.SelectCommand.CommandTimeout = 10 * 60

            With da.SelectCommand.Parameters
                .AddWithValue("AcCompanyID", paramCompanyID)
                .AddWithValue("AcShopeeStoreID", paramStoreID)
                .AddWithValue("ShopeeItemID", paramProductID)
                .AddWithValue("ShopeeVariantID", paramVariantID)
            End With

            da.Fill(tempDataTable)
        End Using

        For Each dr As DataRow In tempDataTable.Rows
            ' The column value is converted implicitly to Integer, and each row overwrites the
            ' previous value.
            intPendingQuantity = dr("PendingQuantity")
        Next

        Return intPendingQuantity
    End Function

    ''' <summary>
    ''' Writes one Shopee item into two stored procedures: each variation row first, then the item
    ''' header. Nothing is written and nothing is logged when either item-detail call returns False.
    ''' Because each variation command runs inside the loop and the header command runs only after
    ''' it, the header is saved only once every variation has succeeded.
    ''' </summary>
    Private Sub DoDownloadShopeeProductByID(ByVal paramStore As SmartShopeeOPStore, ByVal paramProductID As Int64, ByVal paramCompanyID As String, ByVal paramConnection As SqlConnection)
        Dim sbError As StringBuilder = New StringBuilder

        Dim myShopeeAPI As SmartShopeeOPManager = New SmartShopeeOPManager(paramStore)

        'Get Item Detail
        Dim myResult As SmartShopeeOP_ItemAPI_GetItemDetail = New SmartShopeeOP_ItemAPI_GetItemDetail()
        Dim myRawJson As String = String.Empty
        Dim myRawResult As String = String.Empty

        ' The first detail call supplies Item_ID and ShopID, which become the header keys and the
        ' key of each variation row.
        If myShopeeAPI.ItemAPI_GetItemDetail(myResult, myRawJson, myRawResult, paramProductID) Then
            ' Any exception inside this block is caught and logged. The item is skipped, and
            ' variant rows already written stay in the database.
            Try
                Dim myResultItem As SmartShopeeOP_ItemAPI_Item = myResult.Item

                ' This header command gathers parameters through the whole block and runs only at
                ' the end, after the variation loop.
                Dim cmd As SqlCommand = New SqlCommand("pfMarketplaceShopeeProductAddNewUpdateExists", paramConnection)
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = 3000

                cmd.Parameters.AddWithValue("AcShopeeStoreID", paramStore.AcShopeeStoreID)
                cmd.Parameters.AddWithValue("AcCompanyID", paramCompanyID)
                cmd.Parameters.AddWithValue("SHP_Item_ID", Convert.ToInt64(myResultItem.Item_ID))
                cmd.Parameters.AddWithValue("SHP_ShopID", Convert.ToInt32(myResultItem.ShopID))

                Dim myResultGetItemDetail As SmartShopeeOP_ItemAPI_GetItemDetail = New SmartShopeeOP_ItemAPI_GetItemDetail()
                Dim myRawJsonGetItemDetail As String = String.Empty
                Dim myRawResultGetItemDetail As String = String.Empty
                ' A second detail request, keyed by the Item_ID from the first result, supplies
                ' every other header field and the raw text saved as SHP_JsonResult.
                If myShopeeAPI.ItemAPI_GetItemDetail(myResultGetItemDetail, myRawJsonGetItemDetail, myRawResultGetItemDetail, myResultItem.Item_ID) Then
                    Dim myItemDetail As SmartShopeeOP_ItemAPI_Item = myResultGetItemDetail.Item

                    cmd.Parameters.AddWithValue("SHP_Item_SKU", myItemDetail.Item_SKU)
                    cmd.Parameters.AddWithValue("SHP_Status", myItemDetail.Status)
                    cmd.Parameters.AddWithValue("SHP_Name", myItemDetail.Name)
                    cmd.Parameters.AddWithValue("SHP_Description", myItemDetail.Description)

                    ' Always adds exactly nine image parameters, SHP_Image1 to SHP_Image9,
                    ' whatever the image count. For example, with 3 images, Image1 to Image3 get
                    ' the names and Image4 to Image9 get empty strings; any image past the ninth
                    ' is not sent.
                    Dim intCount As Integer = 0
                    Dim iCounter As Integer = 1
                    Dim iImageCount As Integer = myItemDetail.Images.Count
                    While intCount < 9
                        Dim sImageName As String = String.Empty
                        If intCount < iImageCount Then
                            sImageName = myItemDetail.Images.Item(intCount)
                        End If
                        cmd.Parameters.AddWithValue(String.Format("SHP_Image{0}", iCounter.ToString), sImageName)

                        intCount += 1
                        iCounter += 1
                    End While

                    cmd.Parameters.AddWithValue("SHP_Currency", myItemDetail.Currency)

                    ' The comparison ignores case, so "true" and "True" both give "Y"; any other
                    ' text gives "N".
                    If myItemDetail.Has_Variation.ToUpper.Equals("TRUE") Then
                        cmd.Parameters.AddWithValue("SHP_HasVariation", "Y")
                    Else
                        cmd.Parameters.AddWithValue("SHP_HasVariation", "N")
                    End If

                    cmd.Parameters.AddWithValue("SHP_Price", Convert.ToDecimal(myItemDetail.Price))
                    cmd.Parameters.AddWithValue("SHP_Stock", Convert.ToInt32(myItemDetail.Stock))

                    ' Create_Time and Update_Time are seconds added to 1970-01-01; for example,
                    ' 86400 gives 1970-01-02 00:00, with an unspecified DateTimeKind.
                    Dim myCreateDateTime As Date = New Date(1970, 1, 1)
                    Dim myUpdateDateTime As Date = New Date(1970, 1, 1)

                    cmd.Parameters.AddWithValue("SHP_CreateTime", myCreateDateTime.AddSeconds(myItemDetail.Create_Time))
                    cmd.Parameters.AddWithValue("SHP_UpdateTime", myUpdateDateTime.AddSeconds(myItemDetail.Update_Time))

                    cmd.Parameters.AddWithValue("SHP_Weight", myItemDetail.Weight)
                    cmd.Parameters.AddWithValue("SHP_Category_ID", Convert.ToInt32(myItemDetail.Category_ID))
                    cmd.Parameters.AddWithValue("SHP_Original_Price", myItemDetail.Original_Price)
                    cmd.Parameters.AddWithValue("SHP_Rating_Star", myItemDetail.Rating_Star)
                    cmd.Parameters.AddWithValue("SHP_Cmt_Count", Convert.ToInt32(myItemDetail.Cmt_Count))
                    cmd.Parameters.AddWithValue("SHP_Sales", Convert.ToInt32(myItemDetail.Sales))
                    cmd.Parameters.AddWithValue("SHP_Views", Convert.ToInt32(myItemDetail.Views))
                    cmd.Parameters.AddWithValue("SHP_Package_Length", Convert.ToInt32(myItemDetail.Package_Length))
                    cmd.Parameters.AddWithValue("SHP_Package_Width", Convert.ToInt32(myItemDetail.Package_Width))
                    cmd.Parameters.AddWithValue("SHP_Package_Height", Convert.ToInt32(myItemDetail.Package_Height))
                    cmd.Parameters.AddWithValue("SHP_Days_To_Shop", Convert.ToInt32(myItemDetail.Days_To_Shop))
                    cmd.Parameters.AddWithValue("SHP_JsonResult", myRawResultGetItemDetail)

                    ' Each variation gets its own command, run at once. An exception on any
                    ' variation jumps to the Catch, so earlier variations stay saved and the
                    ' header is not saved.
                    For Each myItemVariations As SmartShopeeOP_ItemAPI_Item_Variations In myItemDetail.Variations
                        Dim myCreateDateTime_Variations As Date = New Date(1970, 1, 1)
                        Dim myUpdateDateTime_Variations As Date = New Date(1970, 1, 1)

                        Dim myCommand As SqlCommand = New SqlCommand("pfMarketplaceShopeeProductVarianceAddNewUpdateExists", paramConnection)
                        myCommand.CommandType = CommandType.StoredProcedure
                        myCommand.CommandTimeout = 3000

                        With myCommand.Parameters
                            .AddWithValue("AcShopeeStoreID", paramStore.AcShopeeStoreID)
                            .AddWithValue("AcCompanyID", paramCompanyID)
                            .AddWithValue("SHP_Item_ID", Convert.ToInt64(myResultItem.Item_ID))
                            .AddWithValue("SHP_Variation_ID", Convert.ToInt64(myItemVariations.Variation_ID))
                            .AddWithValue("SHP_Variation_SKU", myItemVariations.Variation_SKU)
                            .AddWithValue("SHP_Variation_Name", myItemVariations.Name)
                            .AddWithValue("SHP_Variation_Price", Convert.ToDecimal(myItemVariations.Price))
                            .AddWithValue("SHP_Variation_Stock", Convert.ToInt32(myItemVariations.Stock))
                            .AddWithValue("SHP_Variation_Status", myItemVariations.Status)
                            .AddWithValue("SHP_Variation_CreateTime", myCreateDateTime_Variations.AddSeconds(myItemVariations.Create_Time))
                            .AddWithValue("SHP_Variation_UpdateTime", myUpdateDateTime_Variations.AddSeconds(myItemVariations.Update_Time))
                            .AddWithValue("SHP_Variation_Original_Price", Convert.ToDecimal(myItemVariations.Original_Price))
                            .AddWithValue("SHP_Variation_Discount_ID", Convert.ToInt32(myItemVariations.Discount_ID))
                            .AddWithValue("CreateBy", "SMART")
                            .AddWithValue("EditBy", "SMART")

                            myCommand.ExecuteNonQuery()
                        End With
                    Next

                    ' The audit parameters are added only here, after the variation loop and just
                    ' before the header runs.
                    cmd.Parameters.AddWithValue("CreateBy", "SMART")
                    cmd.Parameters.AddWithValue("EditBy", "SMART")

                    cmd.ExecuteNonQuery()
                End If
            Catch ex As Exception
                ' Only the message is logged, and the method returns normally, so the caller sees
                ' no difference between success and failure.
                Call DoAddLog($"Failed to save Shopee product {paramProductID}: {ex.Message}")

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Sends stock levels from .xlsx files to Shopee, one update call per spreadsheet row. Files
    ''' are handled in sorted path order, and only the first table of each import is read. The
    ''' result is all collected error text joined into one string, and it is empty when nothing went
    ''' wrong.
    ''' </summary>
    Public Function DoProcess_Sync_Shopee_Quantity_From_Excel(ByVal paramConnection As SqlConnection) As String

        Dim xcon As SqlConnection = paramConnection
        Dim myExcelLib As SmartExcelLib = New SmartExcelLib
        ' The folder is fixed relative to the executable's startup folder. Directory.GetFiles
        ' throws if the folder is missing, and that exception leaves this method.
        Dim strImportFolder As String = String.Format("{0}\{1}", Application.StartupPath, "Export Template\Marketplace\Shopee")
        Dim strErrorFolder As String = Path.Combine(strImportFolder, "Error")
        Dim strProcessedFolder As String = Path.Combine(strImportFolder, "Processed")

        Dim arrExcelFiles As String() = Directory.GetFiles(strImportFolder, "*.xlsx", SearchOption.TopDirectoryOnly)
        ' Sorting fixes the processing order, so files named by sequence or time are handled in
        ' that order.
        Array.Sort(arrExcelFiles)

        Dim sbError As StringBuilder = New StringBuilder

        For Each excelFile As String In arrExcelFiles
            Call DoAddLog("Processing file: " & excelFile & "...")

            myExcelLib.DoImportFile(excelFile, True)
            ' DatasetForProcessing is read right after each import, so it holds the current file's
            ' rows.
            Dim myDS As DataSet = myExcelLib.DatasetForProcessing

            ' All four column names must be present; a file missing any of them is moved to Error
            ' before any row is sent.
            If myDS.Tables(0).Columns.IndexOf("AcShopeeStoreID") < 0 Or _
            myDS.Tables(0).Columns.IndexOf("SHP_Item_ID") < 0 Or _
            myDS.Tables(0).Columns.IndexOf("SHP_Variation_ID") < 0 Or _
            myDS.Tables(0).Columns.IndexOf("SHP_Stock") < 0 Then

                sbError.AppendLine()
                sbError.AppendLine($"Invalid File Format: {excelFile} {vbCrLf}{vbCrLf}Columns must exists for ShopeeStoreID; ShopeeItemID; ShopeeItemVariationID; Quantity")

                If Not Directory.Exists(strErrorFolder) Then
                    Directory.CreateDirectory(strErrorFolder)
                End If

                Try
                    ' Copy with overwrite, then delete, works as a move that replaces an earlier
                    ' file of the same name. If the delete fails, the source stays in place and is
                    ' read again on the next run.
                    File.Copy(excelFile, Path.Combine(strErrorFolder, Path.GetFileName(excelFile)), True)
                    File.Delete(excelFile)
                Catch oEx As Exception
                    sbError.AppendLine($"Failed to move file to {strErrorFolder}. {oEx.Message}")
                End Try

                Continue For
            End If

            For Each diData As DataRow In myDS.Tables(0).Rows

                Dim strStoreID As String = diData("AcShopeeStoreID").ToString
                Dim strProductID As String = diData("SHP_Item_ID").ToString
                Dim strProductVariationID As String = diData("SHP_Variation_ID").ToString
                Dim strStock As String = diData("SHP_Stock").ToString

                Dim tmpStoreDataTable As DataTable = New DataTable
                ' The store is looked up again for each row, so rows in one file may target
                ' different stores.
                Using da As SqlDataAdapter = New SqlDataAdapter("SELECT * FROM AcShopeeStore WHERE AcShopeeStoreID = @AcShopeeStoreID", xcon)
                    da.SelectCommand.Parameters.AddWithValue("AcShopeeStoreID", strStoreID)

                    da.Fill(tmpStoreDataTable)
                    Application.DoEvents()
                End Using

                ' A row whose store ID has no match in AcShopeeStore is skipped without an error
                ' entry.
                If tmpStoreDataTable.Rows.Count > 0 Then
                    Dim dr As DataRow = tmpStoreDataTable.Rows(0)
                    Dim myStore As SmartShopeeOPStoreV2 = New SmartShopeeOPStoreV2(dr)

                    Dim objUpdateStockRequestBody As ValbeRo.SmartShopee.V2.POCO.Product_UpdateStock_RequestBody = New ValbeRo.SmartShopee.V2.POCO.Product_UpdateStock_RequestBody
                    ' Rows with a blank or non-numeric stock or ID cell are recorded and skipped.
                    If Not IsNumeric(strStock) OrElse Not IsNumeric(strProductID) OrElse Not IsNumeric(strProductVariationID) Then
                        sbError.AppendLine(String.Format("Store: {0}, ID: {1}, Error: {2}", myStore.AcShopeeStoreID, strProductID, "Invalid stock or ID value"))
                        Continue For
                    End If

                    ' The text is compared as a number through implicit conversion, and a negative
                    ' value such as "-5" becomes 0, so Shopee never receives a negative stock.
                    If strStock < 0 Then strStock = 0

                    ' The request carries exactly one stock_list entry holding one seller_stock
                    ' entry: item_id and model_id from the row's ID columns, and stock from the
                    ' quantity column.
                    Dim lstStockList As List(Of ValbeRo.SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.StockList) = New List(Of ValbeRo.SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.StockList)
                    ' Blank or non-numeric cells are skipped above, so CULng and CInt receive
                    ' numeric text here.
                    objUpdateStockRequestBody.item_id = CULng(strProductID)

                    Dim myStockInfo As ValbeRo.SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.StockList = New ValbeRo.SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.StockList
                    myStockInfo.model_id = CULng(strProductVariationID)

                    Dim lstStockSellerStockList2 As List(Of ValbeRo.SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.SellerStock) = New List(Of ValbeRo.SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.SellerStock)
                    Dim mySellerStock As ValbeRo.SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.SellerStock = New ValbeRo.SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.SellerStock
                    ' CInt rounds half to even on a decimal cell, so "12.5" sends 12 and "13.5"
                    ' sends 14.
                    mySellerStock.stock = CInt(strStock)
                    lstStockSellerStockList2.Add(mySellerStock)

                    myStockInfo.seller_stock = lstStockSellerStockList2.ToArray

                    lstStockList.Add(myStockInfo)

                    objUpdateStockRequestBody.stock_list = lstStockList.ToArray

                    Try
                        'Call Update Stock API
                        Dim myResult As ValbeRo.SmartShopee.V2.POCO.Product_UpdateStock_Response = SmartShopeeOPManagerV2Factory.GetInstance().GetManagerWithNewAccessToken(xcon, myStore.ShopeeAPIURL, myStore.ShopeePartnerID, myStore.ShopeePartnerKey, myStore.ShopeeShopID).Product_UpdateStock(objUpdateStockRequestBody.item_id, lstStockList.ToArray)

                        ' Each failure entry adds a line with the store, the item ID and Shopee's
                        ' failed_reason; the success list adds nothing to the result.
                        If myResult.response.failure_list.Length > 0 Then
                            For Each myFailureItem In myResult.response.failure_list
                                Dim myContainer As SmartShopee.V2.Shopee_WebRequestInfo_Container = SmartShopee.V2.Shopee_WebRequestInfo_Container.GetInstance
                                Dim strResponseBody As String = myContainer.ResponseBody

                                sbError.AppendLine(String.Format("Store: {0}, ID: {1}, Reason: {2}", myStore.AcShopeeStoreID, strProductID.ToString, myFailureItem.failed_reason))
                            Next
                        End If

                        If myResult.response.success_list.Length > 0 Then
                            For Each mySuccessItem In myResult.response.success_list
                                Dim myContainer As SmartShopee.V2.Shopee_WebRequestInfo_Container = SmartShopee.V2.Shopee_WebRequestInfo_Container.GetInstance
                                Dim strResponseBody As String = myContainer.ResponseBody
                            Next
                        End If
                    Catch soaEx As ValbeRo.SmartShopee.V2.ShopeeV2OPAPI_WebException
                        sbError.AppendLine(String.Format("Store: {0}, ID: {1}, Error: {2}", myStore.AcShopeeStoreID, strProductID.ToString, soaEx.Message))
                    End Try
                End If

            Next

            ' The file goes to Processed once every row has been tried, even if some rows failed;
            ' those failures appear only in the returned text.
            If Not Directory.Exists(strProcessedFolder) Then
                Directory.CreateDirectory(strProcessedFolder)
            End If

            Try
                File.Copy(excelFile, Path.Combine(strProcessedFolder, Path.GetFileName(excelFile)), True)
                File.Delete(excelFile)
            Catch oEx As Exception
                sbError.AppendLine(oEx.Message)
            End Try
        Next

        Return sbError.ToString
    End Function

    ''' <summary>
    ''' For every active Shopify store, force-renew the access token.
    ''' Skips stores with no Client ID / Client secret configured.
    ''' </summary>
    Public Function DoProcess_Refresh_Shopify_AccessToken(ByVal paramConnection As SqlConnection) As String

        ' A store adds a line only when it is skipped or throws, so an empty result means every
        ' active store with credentials went through.
        Dim sbResult As StringBuilder = New StringBuilder

        For Each diStore As DataRow In LoadShopifyStores("IsActive = 'Y'", paramConnection).Rows
            ' The store object is built outside the Try, so an exception here stops the whole
            ' method and not only this store.
            Dim myStore As ValbeRo.Shopify.SmartShopifyStore = New ValbeRo.Shopify.SmartShopifyStore(diStore)

            Try
                If Not myStore.HasCredentials Then
                    sbResult.AppendLine($"Shopify Store {myStore.AcShopifyStoreID}: no Client ID / Client secret configured.")
                    Continue For
                End If

                ' The persister is built on the same connection, so renewed tokens are saved
                ' through this caller's connection.
                Dim myManager As ValbeRo.Shopify.SmartShopifyManager = New ValbeRo.Shopify.SmartShopifyManager(myStore, ShopifyTokenPersister(paramConnection))
                ' Proactively renew if the constructor did not already just renew.
                If Not myManager.TokenRenewed Then
                    myManager.EnsureAccessToken(True)
                End If
                ' This runs only when the token step succeeded, because any exception above goes
                ' straight to the Catch.
                ShopifyRecordServedVersion(myStore, myManager, paramConnection)
            Catch ex As Exception
                sbResult.AppendLine($"Shopify Store {myStore.AcShopifyStoreID}: {ex.Message}")
            End Try

            ' Continue For skips this call, so it runs only for stores that had credentials.
            Application.DoEvents()
        Next

        Return sbResult.ToString
    End Function

    ''' <summary>
    ''' For every active Shopify store with Auto download = 'Y', download products
    ''' updated since the sync anchor (minus 10 minutes) and save each product and its
    ''' variants. After processing, the store's products are stock-matched.
    ''' </summary>
    Public Function DoProcess_Download_Shopify_Products(ByVal paramConnection As SqlConnection) As String

        Dim sbResult As StringBuilder = New StringBuilder

        For Each diStore As DataRow In LoadShopifyStores("IsActive = 'Y' AND IsAutoDownloadProducts = 'Y'", paramConnection).Rows
            Dim myStore As ValbeRo.Shopify.SmartShopifyStore = New ValbeRo.Shopify.SmartShopifyStore(diStore)

            Try
                If Not myStore.HasCredentials Then
                    sbResult.AppendLine($"Shopify Store {myStore.AcShopifyStoreID}: no Client ID / Client secret configured.")
                    Continue For
                End If

                Dim myManager As ValbeRo.Shopify.SmartShopifyManager = New ValbeRo.Shopify.SmartShopifyManager(myStore, ShopifyTokenPersister(paramConnection))

                ' With no previous anchor, dtmSince stays Nothing and GetProductsPage gets no
                ' start time. Otherwise the start is 10 minutes before the anchor, so products
                ' updated near the end of the last run are fetched and saved again.
                Dim dtmSince As Nullable(Of DateTime) = Nothing
                If myStore.LastProductSyncUpdatedAtUTC.HasValue Then
                    dtmSince = myStore.LastProductSyncUpdatedAtUTC.Value.AddMinutes(-10)
                End If
                ' The new anchor starts at the old one and only moves forward, to the largest
                ' UpdatedAt seen in UTC. Example: an anchor of 10:00 gives a start of 09:50;
                ' products updated at 09:55 and 10:20 are saved, and the new anchor becomes 10:20.
                Dim dtmNewSync As Nullable(Of DateTime) = myStore.LastProductSyncUpdatedAtUTC
                ' An empty cursor asks for the first page; each later request uses the previous
                ' page's EndCursor until HasNextPage is False.
                Dim strCursor As String = String.Empty
                Dim intCount As Integer = 0

                Dim pgeProducts As ValbeRo.Shopify.ShopifyPage(Of ValbeRo.Shopify.ShopifyProduct)
                Do
                    ShopifyProgress($"Downloading Shopify products [{myStore.AcShopifyStoreID}] ({intCount} so far)...")
                    pgeProducts = myManager.GetProductsPage(dtmSince, strCursor, 50, 20)

                    For Each myProduct As ValbeRo.Shopify.ShopifyProduct In pgeProducts.Items
                        ' Expand variants beyond the first page when needed.
                        If myProduct.VariantsHasNextPage Then
                            ' Variant paging resumes from the product's own end cursor and appends
                            ' every further page to myProduct.Variants. The saves below and
                            ' SHP_TotalVariants then see the full list.
                            Dim strVCursor As String = myProduct.VariantsEndCursor
                            Dim pgeVariants As ValbeRo.Shopify.ShopifyPage(Of ValbeRo.Shopify.ShopifyVariant)
                            Do
                                pgeVariants = myManager.GetProductVariantsPage(myProduct.GID, strVCursor)
                                myProduct.Variants.AddRange(pgeVariants.Items)
                                strVCursor = pgeVariants.EndCursor
                            Loop While pgeVariants.HasNextPage
                        End If

                        ' Save the product header first (its MID keys the variance rows).
                        Dim strProductMID As String = ShopifySaveProduct(myStore, myProduct, paramConnection)

                        ' Each variant is saved with the MID from ShopifySaveProduct, even when
                        ' that MID came back empty.
                        For Each myVariant As ValbeRo.Shopify.ShopifyVariant In myProduct.Variants
                            ShopifySaveVariant(myStore, strProductMID, myProduct, myVariant, paramConnection)
                        Next

                        intCount += 1
                        ' Converted to UTC so it compares correctly with the stored UTC anchor.
                        Dim dtmProductUpdatedAtUTC As Date = myProduct.UpdatedAt.ToUniversalTime
                        If Not dtmNewSync.HasValue OrElse dtmProductUpdatedAtUTC > dtmNewSync.Value Then
                            dtmNewSync = dtmProductUpdatedAtUTC
                        End If

                        Application.DoEvents()
                    Next

                    strCursor = pgeProducts.EndCursor
                Loop While pgeProducts.HasNextPage

                ' Match the store's downloaded products onto the main item list.
                Using cmd As SqlCommand = New SqlCommand("pfMarketplaceShopifyProductMatchStock", paramConnection)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 10 * 60
                    cmd.Parameters.AddWithValue("@AcCompanyID", myStore.AcCompanyID)
                    cmd.Parameters.AddWithValue("@AcShopifyStoreID", myStore.AcShopifyStoreID)
                    cmd.ExecuteNonQuery()
                End Using

                ' The anchor is saved only after all pages and the match procedure succeed. An
                ' exception anywhere above skips it, so the next run starts again from the old
                ' anchor and repeats the downloads.
                ShopifyUpdateSyncState(myStore, paramConnection, myStore.LastProductSyncUpdatedAtUTC, dtmNewSync, Nothing, Nothing)
                ShopifyRecordServedVersion(myStore, myManager, paramConnection)
            Catch ex As Exception
                ' The error covers the whole store; products saved before the failure stay in the
                ' database.
                sbResult.AppendLine($"Shopify Store {myStore.AcShopifyStoreID}: error downloading products: {ex.Message}")
            End Try
        Next

        Return sbResult.ToString
    End Function

    ''' <summary>
    ''' Saves one Shopify product header row and returns its MID, which serves as
    ''' the variance foreign key.
    ''' </summary>
    Private Function ShopifySaveProduct(ByVal myStore As ValbeRo.Shopify.SmartShopifyStore, ByVal p As ValbeRo.Shopify.ShopifyProduct, ByVal paramConnection As SqlConnection) As String

        Dim strProductMID As String
        ' ExecuteScalar returns the first column of the first row that the procedure produces, and
        ' that value becomes the product MID.
        Using myCommand As SqlCommand = New SqlCommand("pfMarketplaceShopifyProductMAddNewUpdateExists", paramConnection)
            myCommand.CommandType = CommandType.StoredProcedure
            myCommand.CommandTimeout = 10 * 60

            With myCommand.Parameters
                .AddWithValue("@AcShopifyStoreID", myStore.AcShopifyStoreID)
                .AddWithValue("@AcCompanyID", myStore.AcCompanyID)
                .AddWithValue("@ShopifyProductGID", p.GID)
                .AddWithValue("@ShopifyProductID", p.LegacyID)
                .AddWithValue("@ShopifyTitle", p.Title)
                .AddWithValue("@ShopifyHandle", p.Handle)
                .AddWithValue("@SHP_Status", p.Status)
                .AddWithValue("@SHP_HasOnlyDefaultVariant", If(p.HasOnlyDefaultVariant, "Y", "N"))
                ' Counts the variants after the extra variant pages have been appended, not only
                ' the first page.
                .AddWithValue("@SHP_TotalVariants", p.Variants.Count)
                .AddWithValue("@SHP_CreatedAt", p.CreatedAt)
                .AddWithValue("@SHP_UpdatedAt", p.UpdatedAt)
                .AddWithValue("@JSONResult", p.RawJson)
                .AddWithValue("@UserID", "DPM")

                Dim objResult As Object = myCommand.ExecuteScalar
                ' A null or DBNull result gives an empty string instead of an exception, and that
                ' empty MID is still passed to the variant saves.
                strProductMID = If(objResult Is Nothing OrElse IsDBNull(objResult), String.Empty, objResult.ToString)
            End With
        End Using

        Return strProductMID
    End Function

    ''' <summary>
    ''' Saves one Shopify variant row under its product header.
    ''' </summary>
    Private Sub ShopifySaveVariant(ByVal myStore As ValbeRo.Shopify.SmartShopifyStore, ByVal productMID As String, ByVal p As ValbeRo.Shopify.ShopifyProduct, ByVal v As ValbeRo.Shopify.ShopifyVariant, ByVal paramConnection As SqlConnection)

        Using myCommand As SqlCommand = New SqlCommand("pfMarketplaceShopifyProductVarianceAddNewUpdateExists", paramConnection)
            myCommand.CommandType = CommandType.StoredProcedure
            myCommand.CommandTimeout = 10 * 60

            With myCommand.Parameters
                .AddWithValue("@AcShopifyProductMID", productMID)
                .AddWithValue("@AcShopifyStoreID", myStore.AcShopifyStoreID)
                .AddWithValue("@AcCompanyID", myStore.AcCompanyID)
                .AddWithValue("@ShopifyProductGID", p.GID)
                .AddWithValue("@ShopifyVariantGID", v.GID)
                .AddWithValue("@ShopifyInventoryItemGID", v.InventoryItemGID)
                .AddWithValue("@SHP_VariantLegacyID", v.LegacyID)
                .AddWithValue("@SHP_Title", v.Title)
                .AddWithValue("@SHP_SKU", v.SKU)
                .AddWithValue("@SHP_Barcode", v.Barcode)
                .AddWithValue("@SHP_Price", v.Price)
                ' A missing compare-at price is sent as DBNull.Value, because a SqlParameter whose
                ' value is Nothing is not sent to SQL Server at all.
                .AddWithValue("@SHP_CompareAtPrice", If(v.CompareAtPrice.HasValue, CType(v.CompareAtPrice.Value, Object), DBNull.Value))
                .AddWithValue("@SHP_Options", v.Options)
                .AddWithValue("@SHP_Position", v.Position)
                ' Booleans are stored as "Y"/"N" text, the same way as the product's
                ' HasOnlyDefaultVariant flag.
                .AddWithValue("@SHP_Tracked", If(v.Tracked, "Y", "N"))
                .AddWithValue("@SHP_InventoryPolicy", v.InventoryPolicy)
                .AddWithValue("@SHP_DuplicateSkuCount", v.DuplicateSkuCount)
                .AddWithValue("@SHP_CreatedAt", v.CreatedAt)
                .AddWithValue("@SHP_UpdatedAt", v.UpdatedAt)
                .AddWithValue("@JSONResult", v.RawJson)
                .AddWithValue("@UserID", "DPM")

                myCommand.ExecuteNonQuery()
            End With
        End Using
    End Sub

    ''' <summary>
    ''' For every active Shopify store with Auto download = 'Y', download the
    ''' store's orders.
    ''' </summary>
    Public Function DoProcess_Download_Shopify_Orders(ByVal paramConnection As SqlConnection) As String

        ' Collects skip messages, thrown errors and whatever text each store's order download
        ' returns.
        Dim sbResult As StringBuilder = New StringBuilder

        For Each diStore As DataRow In LoadShopifyStores("IsActive = 'Y' AND IsAutoDownloadOrders = 'Y'", paramConnection).Rows
            Dim myStore As ValbeRo.Shopify.SmartShopifyStore = New ValbeRo.Shopify.SmartShopifyStore(diStore)

            Try
                If Not myStore.HasCredentials Then
                    sbResult.AppendLine($"Shopify Store {myStore.AcShopifyStoreID}: no Client ID / Client secret configured.")
                    Continue For
                End If

                ' Unlike the refresh job, this path forces no token renewal and records no served
                ' version; it only builds the manager and hands it on.
                Dim myManager As ValbeRo.Shopify.SmartShopifyManager = New ValbeRo.Shopify.SmartShopifyManager(myStore, ShopifyTokenPersister(paramConnection))
                ' Append, not AppendLine, keeps the returned text exactly as
                ' ShopifyDownloadStoreOrders formatted it, including its own line breaks.
                sbResult.Append(ShopifyDownloadStoreOrders(myStore, myManager, paramConnection))
            Catch ex As Exception
                sbResult.AppendLine($"Shopify Store {myStore.AcShopifyStoreID}: error downloading orders: {ex.Message}")
            End Try
        Next

        Return sbResult.ToString
    End Function

End Class
