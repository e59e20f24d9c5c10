' Downloads the product catalogue of each active Shopee store that has automatic product download
' switched on, and writes it into the local SQL Server database through stored procedures.
' DoProcess_Download_Shopee_Products reads the store rows and gets one API manager per store. It
' pulls every page of the item list, then fetches base info one item at a time and, for items with
' models, the model list, saving the model rows before the item row. After each store's download
' it may run stock-ID and barcode matching procedures, while updating the shared pbarMaster and
' lblProgress controls and collecting Shopee API errors into the returned text.
Imports System.Data.SqlClient
Imports ComponentPro.Net
Imports ComponentPro.Compression
Imports ComponentPro.IO
Imports ComponentPro.Net.FTP
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit
Imports SmartAccModule
Imports ValbeRo.SmartShopee.V2
Imports ValbeRo.SmartShopify
Imports Atp.Enums
Imports Atp.Option
Imports SmartAccLibrary
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Windows.Forms
Imports DevExpress.XtraBars.Alerter
Imports ValbeRo.SmartShopee.V2.POCO
Imports System.Text
Imports System.ComponentModel.Design
Imports DevExpress.DataAccess.Native
Imports Microsoft.Office.Interop
Imports System.Linq.Expressions
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.CodeParser
Imports FlexCel.Report
Imports System.ComponentModel
Imports DevExpress.DataProcessing
Imports ValbeRo.SmartShopee

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Progress bar driven by the download. Its Maximum is reset to the item total of each store,
    ''' and the method leaves it at 100 of 100 when it ends. It must be assigned before the download
    ''' is called, because the method writes to it with no null check.
    ''' </summary>
    Public Property pbarMaster As ProgressBarControl
    ''' <summary>
    ''' Label that shows the current store and item counters during the download and "Process
    ''' Completed" at the end. Like pbarMaster, the caller must set it beforehand.
    ''' </summary>
    Public Property lblProgress As LabelControl

#Region "DoSyncProcesses"


#Region "Shopee Sync Processes"


    ''' <summary>
    ''' Runs the download for every qualifying store over the given open connection, which serves
    ''' both the store query and every stored procedure call. Returns the collected Shopee API error
    ''' messages, or an empty string when none occurred. Exceptions other than
    ''' ShopeeV2OPAPI_WebException, including SQL errors from the save procedures, are not caught
    ''' here and end the whole run.
    ''' </summary>
    Public Function DoProcess_Download_Shopee_Products(ByVal paramConnection As SqlClient.SqlConnection) As String

        Dim myConnection As SqlClient.SqlConnection = paramConnection

        Dim theShopeeStore_Table As DataTable = New DataTable

        ' Loads only stores that are flagged active, set for automatic product download and have a
        ' non-null store ID. With no matching rows the store loop is skipped and only the final
        ' progress state is written.
        Using da As New SqlDataAdapter("SELECT * FROM AcShopeeStore WHERE IsActive = 'Y' AND AcShopeeStoreID IS NOT NULL AND IsAutoDownloadProducts = 'Y'", myConnection)
            da.Fill(theShopeeStore_Table)

            Application.DoEvents()
        End Using

        ' i is the store index. It also drives the store counter in the progress label, where it
        ' is shown one-based as i + 1.
        Dim i As Integer = 0
        ' Collects error text across all stores, so one failing store does not stop the others.
        Dim theErrors As StringBuilder = New StringBuilder
        Do While i < theShopeeStore_Table.Rows.Count
            Dim aRow As DataRow = theShopeeStore_Table.Rows(i)

            ' Wraps the store row to expose its API URL, partner credentials, shop ID and store ID
            ' for the calls below.
            Dim aShopeeStore As New SmartShopeeOPStoreV2(aRow)

            ' One manager is created per store and is used for every API call of that store: the
            ' item list pages, base info and model lists.
            Dim aSmartShopeeOPManager As SmartShopeeOPManagerV2 = SmartShopeeOPManagerV2Factory.GetInstance.GetManagerWithNewAccessToken(myConnection,
                                                                                                                                   aShopeeStore.ShopeeAPIURL,
                                                                                                                                   aShopeeStore.ShopeePartnerID,
                                                                                                                                   aShopeeStore.ShopeePartnerKey,
                                                                                                                                   aShopeeStore.ShopeeShopID)

            ' Each element is one response page of the item list, so item IDs are spread across
            ' several pages.
            Dim theProductsList As New List(Of Product_GetItemList_Response)
            Dim theLastUpdatedID As String = String.Empty
            Dim thenReadData As New StringBuilder
            Dim aShopeeOPHelper As New SmartShopeeOPHelperV2
            ' The Try covers the whole download of one store. An API error stops the remaining
            ' items of this store, yet the matching steps after End Try and the next store still
            ' run.
            Try
                ' Fetches all pages of the store's item list before any item details are
                ' requested.
                theProductsList = aShopeeOPHelper.GetAllShopeeProducts(aSmartShopeeOPManager)

                ' A first pass counts items over all pages so the progress bar has a fixed
                ' maximum; pages with a null item array count as zero. For example, pages of 100
                ' and 37 items give 137.
                Dim totalItems As Integer = 0

                Dim aProduct As Product_GetItemList_Response

                For Each aProduct In theProductsList
                    If aProduct.response.item IsNot Nothing Then
                        totalItems = totalItems + aProduct.response.item.Length
                    End If
                Next

                pbarMaster.Properties.Maximum = totalItems
                pbarMaster.Position = 0


                ' j counts items across all pages of this store and feeds the label, while
                ' pbarMaster advances by one for each item.
                Dim j As Integer = 0

                For Each aProduct In theProductsList
                    If aProduct.response.item IsNot Nothing Then
                        For Each item In aProduct.response.item
                            Dim itemID As ULong = item.item_id

                            j = j + 1

                            pbarMaster.Position += 1

                            ' For store 2 of 3 and item 5 of 137, the label shows [2/3] and Items
                            ' 5/137 after the store description.
                            lblProgress.Text = String.Format("Downloading from Shopee [{0}] [{1}/{2}], Items {3}/{4}...", aShopeeStore.ACShopeeStoreDesc, (i + 1).ToString, theShopeeStore_Table.Rows.Count.ToString, j.ToString, totalItems.ToString)
                            Application.DoEvents()

                            ' Base info is requested for a single item ID per call. A store with N
                            ' items therefore costs N base info calls, plus one model list call
                            ' for each item that has models.
                            Dim theItemsID As New List(Of ULong)
                            theItemsID.Add(itemID)

                            Dim theProductInfos As Product_GetItemBaseInfo_Response.Item_List() = aSmartShopeeOPManager.Product_GetItemBaseInfo(theItemsID.ToArray(), False, False).response.item_list

                            For Each aProductInfo In theProductInfos
                                ' The response body is read right after Product_GetItemBaseInfo
                                ' and before any model list call below, and is saved as the item's
                                ' JSON.
                                Dim theReturnItemsBodyAsJSON As String = Shopee_WebRequestInfo_Container.GetInstance.ResponseBody

                                Application.DoEvents()
                                ' The product command is built here but executed only after its
                                ' model rows are saved, so the variation procedure runs before the
                                ' product procedure for the same item.
                                Dim insertCmd As SqlCommand = New SqlCommand("pfMarketplaceShopeeProductAddNewUpdateExists", paramConnection)
                                insertCmd.CommandType = CommandType.StoredProcedure
                                ' Each procedure call may run for up to 600 seconds before timing
                                ' out.
                                insertCmd.CommandTimeout = 600
                                insertCmd.Parameters.AddWithValue("AcShopeeStoreID", aShopeeStore.AcShopeeStoreID)
                                insertCmd.Parameters.AddWithValue("AcCompanyID", aRow("AcCompanyID").ToString)

                                ' Item IDs arrive unsigned and are converted to Int64 for the
                                ' procedure. A value above Int64.MaxValue would raise an
                                ' OverflowException, which is not caught here.
                                insertCmd.Parameters.AddWithValue("SHP_Item_ID", Convert.ToInt64(aProductInfo.item_id))

                                insertCmd.Parameters.AddWithValue("SHP_ShopID", aShopeeStore.ShopeeShopID)
                                insertCmd.Parameters.AddWithValue("SHP_Item_SKU", aProductInfo.item_sku)
                                insertCmd.Parameters.AddWithValue("SHP_Status", aProductInfo.item_status)
                                insertCmd.Parameters.AddWithValue("SHP_Name", aProductInfo.item_name)

                                ' items.description_type == 'extended'
                                Dim theDescriptions As String = String.Empty

                                ' A NORMAL description is taken as is. For any other type the text
                                ' comes from the extended description fields, and when several
                                ' TEXT fields exist the last one overwrites the earlier ones. With
                                ' no description_info the description stays empty.
                                If aProductInfo.description_type.ToUpper = "NORMAL" Then
                                    theDescriptions = aProductInfo.description
                                Else
                                    If aProductInfo.description_info IsNot Nothing Then
                                        For Each aInfo As Product_GetItemBaseInfo_Response.Field_List In aProductInfo.description_info.extended_description.field_list
                                            If aInfo.field_type.ToUpper = "TEXT" Then
                                                theDescriptions = aInfo.text
                                            End If
                                        Next
                                    End If

                                End If

                                insertCmd.Parameters.AddWithValue("SHP_Description", theDescriptions)

                                ' The procedure always receives nine image parameters, SHP_Image1
                                ' to SHP_Image9. totalRows is the number of URLs available, capped
                                ' at nine.
                                Dim iheader As Integer = 1
                                Dim idetail As Integer = 1
                                Dim totalRows As Integer = 0

                                ' The loop exits once idetail passes 9, which happens right after
                                ' the ninth URL. So 12 URLs give totalRows = 9 and 3 URLs give 3.
                                For Each theItemPicture In aProductInfo.image.image_url_list
                                    Dim ss = theItemPicture
                                    totalRows = totalRows + 1

                                    idetail = idetail + 1
                                    If idetail > 9 Then Exit For
                                Next

                                ' Fills slots 1 to 9 in order, and slots beyond totalRows get an
                                ' empty string. With 3 URLs, Image4 to Image9 are empty.
                                Do While iheader <= 9
                                    Dim aImgLink As String = String.Empty
                                    If iheader <= totalRows Then
                                        aImgLink = aProductInfo.image.image_url_list(iheader - 1)
                                    End If
                                    insertCmd.Parameters.AddWithValue(String.Format("SHP_Image{0}", iheader.ToString()), aImgLink)
                                    iheader += 1
                                    idetail += 1
                                Loop

                                ' Currency, price and original price are each taken from the
                                ' price_info entries. An item with no price_info gets an empty
                                ' currency and zero prices.
                                If aProductInfo.price_info IsNot Nothing Then
                                    For Each price_information As Product_GetItemBaseInfo_Response.Price_Info In aProductInfo.price_info
                                        insertCmd.Parameters.AddWithValue("SHP_Currency", price_information.currency)
                                    Next
                                Else
                                    insertCmd.Parameters.AddWithValue("SHP_Currency", String.Empty)
                                End If


                                ' has_model also decides below whether the model list is fetched
                                ' and variation rows are saved.
                                If aProductInfo.has_model = True Then
                                    insertCmd.Parameters.AddWithValue("SHP_HasVariation", "Y")
                                Else
                                    insertCmd.Parameters.AddWithValue("SHP_HasVariation", "N")
                                End If

                                If aProductInfo.price_info IsNot Nothing Then
                                    For Each aPriceInfo As Product_GetItemBaseInfo_Response.Price_Info In aProductInfo.price_info
                                        insertCmd.Parameters.AddWithValue("SHP_Price", aPriceInfo.current_price)
                                    Next
                                Else
                                    insertCmd.Parameters.AddWithValue("SHP_Price", 0)
                                End If



                                ' Product stock is taken from the seller_stock entries as they
                                ' are, not summed the way the variation stock is further down.
                                ' With no stock_info_v2 or no seller_stock it is 0.
                                If aProductInfo.stock_info_v2 IsNot Nothing AndAlso aProductInfo.stock_info_v2.seller_stock IsNot Nothing Then
                                    For Each aSellerStock As Product_GetItemBaseInfo_Response.Seller_Stock In aProductInfo.stock_info_v2.seller_stock
                                        insertCmd.Parameters.AddWithValue("SHP_Stock", aSellerStock.stock)
                                    Next
                                Else
                                    insertCmd.Parameters.AddWithValue("SHP_Stock", 0)
                                End If

                                ' create_time and update_time are Unix seconds added to
                                ' 1970-01-01, so 86400 becomes 1970-01-02 00:00:00. The resulting
                                ' Date carries no time zone.
                                Dim dtStart As New Date(1970, 1, 1)
                                Dim dtEnd As New Date(1970, 1, 1)

                                insertCmd.Parameters.AddWithValue("SHP_CreateTime", dtStart.AddSeconds(aProductInfo.create_time))
                                insertCmd.Parameters.AddWithValue("SHP_UpdateTime", dtEnd.AddSeconds(aProductInfo.update_time))
                                insertCmd.Parameters.AddWithValue("SHP_Weight", aProductInfo.weight)
                                insertCmd.Parameters.AddWithValue("SHP_Category_ID", Convert.ToInt64(aProductInfo.category_id))
                                If aProductInfo.price_info IsNot Nothing Then
                                    For Each aPriceInfo As Product_GetItemBaseInfo_Response.Price_Info In aProductInfo.price_info
                                        insertCmd.Parameters.AddWithValue("SHP_Original_Price", aPriceInfo.original_price)
                                    Next
                                Else
                                    insertCmd.Parameters.AddWithValue("SHP_Original_Price", 0)
                                End If

                                ' Rating, comment count, sales, views and days to ship are not
                                ' read from the response and are always sent as 0.
                                insertCmd.Parameters.AddWithValue("SHP_Rating_Star", 0)
                                insertCmd.Parameters.AddWithValue("SHP_Cmt_Count", 0)
                                insertCmd.Parameters.AddWithValue("SHP_Sales", 0)
                                insertCmd.Parameters.AddWithValue("SHP_Views", 0)
                                insertCmd.Parameters.AddWithValue("SHP_Package_Length", aProductInfo.dimension.package_length)
                                insertCmd.Parameters.AddWithValue("SHP_Package_Width", aProductInfo.dimension.package_width)
                                insertCmd.Parameters.AddWithValue("SHP_Package_Height", aProductInfo.dimension.package_height)
                                insertCmd.Parameters.AddWithValue("SHP_Days_To_Shop", 0)
                                insertCmd.Parameters.AddWithValue("SHP_JsonResult", theReturnItemsBodyAsJSON)
                                ' CreateBy and EditBy are always the fixed text "SMART" for rows
                                ' written by this download.
                                insertCmd.Parameters.AddWithValue("CreateBy", "SMART")
                                insertCmd.Parameters.AddWithValue("EditBy", "SMART")

                                If aProductInfo.has_model Then
                                    ' The model list is requested by itemID from the outer loop,
                                    ' the same single ID sent to Product_GetItemBaseInfo. Its
                                    ' response body is saved on every model row of the item.
                                    Dim theProductVariance As Product_GetModelList_Response = aSmartShopeeOPManager.Product_GetModelList(itemID)
                                    Dim theReturnVarianceBodyAsJSON As String = Shopee_WebRequestInfo_Container.GetInstance.ResponseBody

                                    For Each aVariance In theProductVariance.response.model
                                        ' One variation procedure call is made per model, keyed by
                                        ' store, company, item ID and model ID. A null SKU or name
                                        ' is sent as an empty string.
                                        Dim insertVarianceCmd As SqlCommand = New SqlCommand("pfMarketplaceShopeeProductVarianceAddNewUpdateExists", paramConnection)
                                        insertVarianceCmd.CommandType = CommandType.StoredProcedure
                                        insertVarianceCmd.CommandTimeout = 600
                                        insertVarianceCmd.Parameters.AddWithValue("AcShopeeStoreID", aShopeeStore.AcShopeeStoreID)
                                        insertVarianceCmd.Parameters.AddWithValue("AcCompanyID", aRow("AcCompanyID").ToString)
                                        insertVarianceCmd.Parameters.AddWithValue("SHP_Item_ID", Convert.ToInt64(aProductInfo.item_id))
                                        insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_ID", Convert.ToInt64(aVariance.model_id))
                                        If aVariance.model_sku IsNot Nothing Then
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_SKU", aVariance.model_sku)
                                        Else
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_SKU", String.Empty)
                                        End If

                                        If aVariance.model_name IsNot Nothing Then
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Name", aVariance.model_name)
                                        Else
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Name", String.Empty)
                                        End If

                                        If aVariance.price_info IsNot Nothing Then
                                            For Each aPriceInfo In aVariance.price_info
                                                insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Price", aPriceInfo.current_price)
                                            Next
                                        Else
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Price", 0)
                                        End If

                                        If aVariance.stock_info_v2 IsNot Nothing AndAlso aVariance.stock_info_v2.seller_stock IsNot Nothing Then
                                            ' Variation stock is the sum over all seller_stock
                                            ' locations, so locations holding 5 and 7 give 12.
                                            ' With no stock data it is 0.
                                            Dim theVariationStock As Long = 0
                                            For Each aStockInfo In aVariance.stock_info_v2.seller_stock
                                                theVariationStock += aStockInfo.stock
                                            Next
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Stock", theVariationStock)
                                        Else
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Stock", 0)
                                        End If

                                        ' Status is always empty. Both variation times are the
                                        ' local clock at save time, not values from the response.
                                        insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Status", String.Empty)

                                        insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_CreateTime", Now())
                                        insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_UpdateTime", Now())

                                        If aVariance.price_info IsNot Nothing Then
                                            For Each aPriceInfo In aVariance.price_info
                                                insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Original_Price", aPriceInfo.original_price)
                                            Next
                                        Else
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Original_Price", 0)
                                        End If

                                        ' promotion_id is converted to Int64 for the discount ID
                                        ' column.
                                        insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Discount_ID", Convert.ToInt64(aVariance.promotion_id))
                                        insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_JsonResult", theReturnVarianceBodyAsJSON)

                                        ' The pre-order flag is stored as Y or N, and days to ship
                                        ' is copied from the same pre_order block.
                                        If aVariance.pre_order.is_pre_order = True Then
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Logistic_Is_Pre_Order", "Y")
                                        Else
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Logistic_Is_Pre_Order", "N")
                                        End If

                                        insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Logistic_Days_To_Ship", aVariance.pre_order.days_to_ship)

                                        ' Reserved and available totals come from summary_info
                                        ' when stock_info_v2 is present; otherwise both are 0.
                                        If aVariance.stock_info_v2 IsNot Nothing Then
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Total_Reserved_Stock", aVariance.stock_info_v2.summary_info.total_reserved_stock)
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Total_Available_Stock", aVariance.stock_info_v2.summary_info.total_available_stock)
                                        Else
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Total_Reserved_Stock", 0)
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Total_Available_Stock", 0)
                                        End If

                                        ' Inflated prices follow the same rule as the other
                                        ' prices: they are taken from price_info, or sent as 0
                                        ' when it is missing.
                                        If aVariance.price_info IsNot Nothing Then
                                            For Each aPriceInfo In aVariance.price_info
                                                insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Inflated_Price_Of_Current_Price", aPriceInfo.inflated_price_of_current_price)
                                                insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Inflated_Price_Of_Original_Price", aPriceInfo.inflated_price_of_original_price)
                                            Next
                                        Else
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Inflated_Price_Of_Current_Price", 0)
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Inflated_Price_Of_Original_Price", 0)
                                        End If

                                        If aVariance.stock_info_v2 IsNot Nothing AndAlso aVariance.stock_info_v2.seller_stock IsNot Nothing Then
                                            For Each aSellerStock In aVariance.stock_info_v2.seller_stock
                                                ' A missing location is saved as an empty string.
                                                ' Only the first location's ID is saved.
                                                If aSellerStock.location_id IsNot Nothing Then
                                                    insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Location_Id", aSellerStock.location_id)
                                                Else
                                                    insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Location_Id", String.Empty)
                                                End If
                                                Exit For

                                            Next
                                        Else
                                            insertVarianceCmd.Parameters.AddWithValue("SHP_Variation_Location_Id", String.Empty)
                                        End If


                                        insertVarianceCmd.Parameters.AddWithValue("CreateBy", "SMART")
                                        insertVarianceCmd.Parameters.AddWithValue("EditBy", "SMART")

                                        ' Each model row is written immediately, inside the model
                                        ' loop.
                                        insertVarianceCmd.ExecuteNonQuery()
                                    Next
                                End If

                                ' The product row is written last for the item, after all of its
                                ' variation rows.
                                insertCmd.ExecuteNonQuery()
                            Next
                        Next
                    End If
                Next

            Catch ex As ShopeeV2OPAPI_WebException
                ' Only the message from the Shopee error object is kept, after a blank line; the
                ' store name is not part of the text.
                theErrors.AppendLine(String.Format("Error downloading products from Shopee.{0}{0}{1}", vbCrLf, ex.GetShopeeErrorApiPOCO.message))
            End Try

            ' Matching runs after the download attempt whether or not it failed, using the flags
            ' from the same store row. Each procedure gets the company and store IDs.
            Dim theIsMatchWithStockID As String = aRow("IsMatchWithStockID").ToString
            If theIsMatchWithStockID = "Y" Then
                Dim theCmd As New SqlCommand("pfMarketplaceShopeeProductMatchStock", myConnection)
                theCmd.CommandType = CommandType.StoredProcedure
                theCmd.CommandTimeout = 600
                With theCmd.Parameters
                    .AddWithValue("AcCompanyID", aRow("AcCompanyID").ToString)
                    .AddWithValue("AcShopeeStoreID", aShopeeStore.AcShopeeStoreID)
                    theCmd.ExecuteNonQuery()
                End With
            End If

            ' When both flags are Y, barcode matching runs after stock-ID matching.
            Dim theIsMatchWithBarcode As String = aRow("IsMatchWithBarcode").ToString
            If theIsMatchWithBarcode = "Y" Then
                Dim theCmd As New SqlCommand("pfMarketplaceShopeeProductMatchBarcode", myConnection)
                theCmd.CommandType = CommandType.StoredProcedure
                theCmd.CommandTimeout = 600
                With theCmd.Parameters
                    .AddWithValue("AcCompanyID", aRow("AcCompanyID").ToString)
                    .AddWithValue("AcShopeeStoreID", aShopeeStore.AcShopeeStoreID)
                    theCmd.ExecuteNonQuery()
                End With
            End If

            ' Moves to the next store; a store that failed is not retried.
            i = i + 1
        Loop

        ' After all stores the bar is set full on a 0 to 100 scale, independent of the item counts
        ' used during the download.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100

        lblProgress.Text = "Process Completed"

        Application.DoEvents()

        ' An empty string means no Shopee API error was caught for any store.
        Return theErrors.ToString

    End Function

#End Region

#End Region


End Class
