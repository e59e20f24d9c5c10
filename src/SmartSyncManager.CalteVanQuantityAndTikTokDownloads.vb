' Pushes local stock levels to CalteVan stores and pulls products and orders from TikTok stores,
' showing progress on the form's progress bar and label and returning the error text it collects.
' The CalteVan sync reads each active auto-sync store and asks a stored procedure for its
' products. It subtracts pending quantities, and for each product whose adjusted stock differs
' from the remote figure it sends a product update, downloads the product again, and pushes
' inventory to every channel of the store. CalculateMainQuantity supplies the parent quantity of a
' variant product, and DoProductSaveToDatabase writes one product row through a stored procedure.
' The TikTok routines loop over active stores and hand the per-product or per-order work to
' SmartTikTokHelper, all on the caller's SqlConnection.
Imports System.CodeDom
Imports System.Data.SqlClient
Imports System.Text
Imports ComponentPro.IO
Imports ComponentPro.Net
Imports CsvHelper
Imports DevExpress.CodeParser
Imports DevExpress.Utils.DirectXPaint
Imports DevExpress.Utils.Svg.CommonSvgImages
Imports DevExpress.XtraEditors
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.XtraRichEdit.Commands.Internal
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraRichEdit.Utils
Imports Newtonsoft.Json
Imports SmartInvoiceRestClient
Imports SmartInvoiceSDK
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Web


Partial Public Class SmartSyncManager


    ''' <summary>
    ''' Returns an empty string when every store syncs cleanly. Otherwise the text holds two lines
    ''' per failed call: the store and product ID, then the error. It runs on the UI thread and
    ''' calls DoEvents so the form keeps repainting while it works.
    ''' </summary>
    Public Function DoProcess_Sync_CalteVan_Quantity(ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim SqlConn As SqlClient.SqlConnection = paramConnection
        Dim SQLStr As String

        Dim currentValue As Integer = 0
        Dim maxValue As Integer = 0

        Dim dtStore As New DataTable
        ' Only stores flagged active and auto-sync, with a non-null store ID, are processed, and
        ' each pass of the outer loop handles one row.
        SQLStr = "SELECT * FROM AcCalteVanStore WHERE IsActive = 'Y' AND AcCalteVanStoreID IS NOT NULL AND IsAutoSyncQuantity = 'Y'"
        Using da As New SqlClient.SqlDataAdapter(SQLStr, SqlConn)
            da.Fill(dtStore)
            System.Windows.Forms.Application.DoEvents()
        End Using

        Dim RecIndex As Integer = 0
        Dim ErrorMessage As New StringBuilder

        While (RecIndex < dtStore.Rows.Count)

            ' boolContinue is reset for each store, so a failing product blocks only its own
            ' store's LastSyncDate update, not the other stores'.
            Dim boolContinue As Boolean = True
            Dim newDate As DateTime = DateTime.Now
            ' Captured before any product work starts and later stored as LastSyncDate. Taking it
            ' ten minutes early means the next run, which passes LastSyncDate to the product
            ' procedures, covers a window that overlaps the end of this one. For a store started
            ' at 14:30 the saved value is 14:20.
            Dim dateValue = newDate.AddMinutes(-10)

            Dim drSource As DataRow = dtStore.Rows(RecIndex)
            Dim objStore As New SmartCalteVanStore(drSource)

            ' The counter restarts for each store so the label shows the position within the
            ' current store's products.
            currentValue = 0
            lblProgress.Text = "Retrieving CalteVan Products..."
            Dim dtb As New DataTable
            ' AutoSyncQuantitySelection picks the product source. "COMPANY", compared
            ' case-insensitively, reads products for the whole company. Any other value, including
            ' empty, also passes the store's AcLocationID.
            If drSource("AutoSyncQuantitySelection").ToString().ToUpper() = "COMPANY" Then
                Using da As New SqlClient.SqlDataAdapter("pfMarketplaceCalteVanSyncQuantityGetProductsByCompany", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    ' The timeout is 600 seconds, ten minutes, instead of the SqlCommand default
                    ' of 30.
                    da.SelectCommand.CommandTimeout = 600
                    With da.SelectCommand.Parameters
                        .AddWithValue("AcCompanyID", drSource("AcCompanyID").ToString())
                        .AddWithValue("AcCalteVanStoreID", objStore.AcCalteVanStoreID)
                        .AddWithValue("LastSyncDate", drSource("LastSyncDate"))
                    End With
                    da.Fill(dtb)
                End Using
            Else
                Using da As New SqlClient.SqlDataAdapter("pfMarketplaceCalteVanSyncQuantityGetProductsByLocation", SqlConn)
                    da.SelectCommand.CommandType = CommandType.StoredProcedure
                    da.SelectCommand.CommandTimeout = 600
                    With da.SelectCommand.Parameters
                        .AddWithValue("AcCompanyID", drSource("AcCompanyID").ToString())
                        .AddWithValue("AcCalteVanStoreID", objStore.AcCalteVanStoreID)
                        .AddWithValue("LastSyncDate", drSource("LastSyncDate"))
                        .AddWithValue("AcLocationID", drSource("AcLocationID").ToString())
                    End With
                    da.Fill(dtb)
                End Using
            End If

            ' The progress bar is rescaled for each store, so its position restarts at zero with
            ' every store.
            maxValue = dtb.Rows.Count
            pbarMaster.Properties.Maximum = maxValue
            pbarMaster.Position = 0

            For Each dtr As DataRow In dtb.Rows

                currentValue += 1
                lblProgress.Text = String.Format("Synchronizing CalteVan Quantity | Product SKU: {0} [{1} / {2}]...", dtr("CalteVan_ProductSKU").ToString(), currentValue.ToString(), maxValue.ToString())
                pbarMaster.Position += 1
                System.Windows.Forms.Application.DoEvents()

                Dim ProductID As String = dtr("CalteVan_ProductID").ToString()
                Dim VariantOptionValueID As String = dtr("CalteVan_VariantOptionValueID").ToString()
                Dim IsAssignedVariant As Boolean = False
                Dim ProductSKU As String = dtr("CalteVan_ProductSKU").ToString()

                ' CInt throws on DBNull, so the procedure must return a number in both
                ' StockQuantity and CalteVan_Quantity for every row.
                Dim Quantity As Integer = CInt(dtr("StockQuantity"))
                Dim RemoteQuantity As Integer = CInt(dtr("CalteVan_Quantity"))

                ' Stock counted by GetPendingQuantity is taken off before comparing. For example,
                ' 20 in stock with 3 pending gives 17, and if CalteVan already shows 17 the
                ' product is skipped with no API calls.
                Quantity = Quantity - GetPendingQuantity(ProductID, objStore.AcCalteVanStoreID, drSource("AcCompanyID").ToString(), VariantOptionValueID, SqlConn)

                ' Only products whose adjusted quantity differs from the remote one are sent, so
                ' unchanged items cost no requests.
                If Quantity <> RemoteQuantity Then
                    Dim objManager As New SmartCalteVanManager(objStore)

                    ' A non-empty CalteVan_VariantOptionValueID marks the row as one variant of a
                    ' product. The update then carries a single option holding a single option
                    ' value with the new variant quantity.
                    If VariantOptionValueID = String.Empty Then
                        IsAssignedVariant = False
                    Else
                        IsAssignedVariant = True
                    End If

                    ' Model and price are copied from the row, so the update carries them along
                    ' with the quantity.
                    Dim obj As New SmartCalteVan_ProductAPI_UpdateProduct_Product
                    With obj
                        .model = dtr("CalteVan_ProductSKU").ToString()
                        .price = dtr("CalteVan_ProductPrice").ToString()
                        If IsAssignedVariant = True Then
                            obj.product_option = New List(Of SmartCalteVan_ProductAPI_UpdateProduct_Product_Option)
                            Dim objPO As New SmartCalteVan_ProductAPI_UpdateProduct_Product_Option
                            With objPO
                                .option_id = dtr("CalteVan_OptionID").ToString()
                                .product_option_id = dtr("CalteVan_ProductOptionID").ToString()
                                .name = dtr("CalteVan_OptionName").ToString()
                                .type = dtr("CalteVan_OptionType").ToString()
                                .required = dtr("CalteVan_OptionRequired").ToString()
                            End With
                            obj.product_option.Add(objPO)

                            objPO.product_option_value = New List(Of SmartCalteVan_ProductAPI_UpdateProduct_Product_Option_Value)
                            Dim objPOV As New SmartCalteVan_ProductAPI_UpdateProduct_Product_Option_Value
                            With objPOV
                                .option_value_id = dtr("CalteVan_VariantOptionValueID").ToString()
                                .product_option_value_id = dtr("CalteVan_VariantProductOptionValueID").ToString()
                                .price = dtr("CalteVan_VariantPrice").ToString()
                                .price_prefix = dtr("CalteVan_VariantPricePrefix").ToString()
                                .quantity = Quantity
                                .subtract = dtr("CalteVan_Subtract").ToString()
                                .sku = dtr("CalteVan_VariantSKU").ToString()
                                .name = dtr("CalteVan_VariantName").ToString()
                            End With
                            objPO.product_option_value.Add(objPOV)
                        End If
                        ' For a variant, the product-level quantity comes from
                        ' CalculateMainQuantity: the other variants' stored quantities plus this
                        ' variant's new one. A plain product just gets Quantity.
                        If IsAssignedVariant = True Then
                            .quantity = CalculateMainQuantity(ProductID, objStore.AcCalteVanStoreID, drSource("AcCompanyID").ToString(), VariantOptionValueID, Quantity, SqlConn)
                        Else
                            .quantity = Quantity
                        End If
                    End With

                    Dim AcCalteVanProductMID As String = String.Empty
                    Dim ErrorLogs As String = String.Empty
                    ' On success the product is downloaded again by ID so the local copy reflects
                    ' CalteVan's response. On failure the error is logged and the store's
                    ' LastSyncDate is held back, but the marketplace push below still runs.
                    If objManager.UpdateProductByProductID(obj, ProductID, AcCalteVanProductMID, ErrorLogs) = True Then
                        DoDownloadCalteVanProductByID(objStore, ProductID, drSource("AcCompanyID").ToString(), paramConnection)
                    Else
                        boolContinue = False
                        ErrorMessage.AppendLine(String.Format("Store ID: {0}, Product ID: {1}", objStore.AcCalteVanStoreID, ProductID))
                        ErrorMessage.AppendLine(String.Format("Error: {0}", ErrorLogs))
                    End If


                    Dim objMarket As New SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory
                    Dim objProd As New SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory_Products
                    With objProd
                        If IsAssignedVariant = True Then
                            ' The marketplace is keyed by SKU: the variant SKU for a variant row,
                            ' and the product SKU otherwise.
                            .sku = dtr("CalteVan_VariantSKU").ToString()
                        Else
                            .sku = ProductSKU
                        End If
                        ' Negative stock, which can occur once pending quantities are subtracted,
                        ' goes to the marketplace as 0. For example, 2 in stock with 5 pending
                        ' gives -3, which is pushed as 0. The product update above has already
                        ' used the unclamped value.
                        If Quantity < 0 Then Quantity = 0
                        .quantity = Quantity
                    End With

                    Dim objList As New List(Of SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory_Products)
                    objList.Add(objProd)

                    Dim dtChannel As New DataTable
                    ' All of the store's channels are read for each product and sent in one
                    ' request, ordered by SG_Channel_ID. If the store has no channels the
                    ' marketplace push is skipped and counts as neither success nor failure.
                    Using da As New SqlDataAdapter("SELECT * FROM AcCalteVanChannel WHERE AcCompanyID = @AcCompanyID AND AcCalteVanStoreID = @AcCalteVanStoreID ORDER BY SG_Channel_ID", SqlConn)
                        da.SelectCommand.CommandType = CommandType.Text
                        da.SelectCommand.CommandTimeout = 600
                        With da.SelectCommand.Parameters
                            .AddWithValue("AcCompanyID", drSource("AcCompanyID").ToString())
                            .AddWithValue("AcCalteVanStoreID", objStore.AcCalteVanStoreID)
                        End With
                        da.Fill(dtChannel)
                    End Using

                    If dtChannel.Rows.Count > 0 Then
                        Dim lstChannel As New List(Of String)
                        For Each dtrChannel As DataRow In dtChannel.Rows
                            lstChannel.Add(dtrChannel("SG_Channel_ID").ToString())
                        Next

                        objMarket.channel_id = lstChannel
                        objMarket.products = objList
                        Dim AcCalteVanMarketplaceID As String = String.Empty
                        Dim ErrorLogsMarket As String = String.Empty
                        ' Errors from the marketplace update are added to ErrorMessage and block
                        ' the LastSyncDate update for the store.
                        If objManager.UpdateMarketplaceInventory(objMarket, AcCalteVanMarketplaceID, ErrorLogsMarket) = False Then
                            ' A marketplace failure is logged in the same two-line form as a
                            ' product update failure, so one product can add up to four lines.
                            boolContinue = False
                            ErrorMessage.AppendLine(String.Format("Store ID: {0}, Product ID: {1}", objStore.AcCalteVanStoreID, ProductID))
                            ErrorMessage.AppendLine(String.Format("Error: {0}", ErrorLogsMarket))
                        End If
                    End If

                    objManager = Nothing
                End If

            Next


            ' Only stores with no failures get a new LastSyncDate. A store with any failure keeps
            ' its old value, and the next run passes that earlier date to the product procedures
            ' again.
            If boolContinue = True Then
                ' Stamp is incremented on every update of the store row, and EditBy is fixed to
                ' "SMART" for these automatic changes.
                Using SqlCmd As New SqlClient.SqlCommand("UPDATE AcCalteVanStore SET LastSyncDate = @LastSyncDate, EditBy = @EditBy, EditDate = @EditDate, Stamp = Stamp + 1 WHERE AcCalteVanStoreID = @AcCalteVanStoreID AND AcCompanyID = @AcCompanyID", SqlConn)
                    SqlCmd.CommandTimeout = 600
                    SqlCmd.CommandType = CommandType.Text
                    With SqlCmd.Parameters
                        .AddWithValue("LastSyncDate", dateValue)
                        .AddWithValue("EditBy", "SMART")
                        .AddWithValue("EditDate", Date.Now)
                        .AddWithValue("AcCalteVanStoreID", objStore.AcCalteVanStoreID)
                        .AddWithValue("AcCompanyID", drSource("AcCompanyID").ToString())
                    End With
                    ' ExecuteNonQuery needs SqlConn to be open. Fill opens and closes a closed
                    ' connection by itself, so a closed connection would fail only at this point.
                    SqlCmd.ExecuteNonQuery()
                End Using

            End If


            RecIndex += 1
        End While

        ' Leaves the bar full whatever the number of stores or products, including when none were
        ' found.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"

        Return ErrorMessage.ToString()
    End Function

    ''' <summary>
    ''' Returns the product-level quantity for a variant product: the stored SG_Quantity of every
    ''' other variant row of the same product, store and company, plus paramQuantity. For example,
    ''' sibling variants holding 5 and 7 plus this variant's new quantity of 4 give 16.
    ''' </summary>
    Private Function CalculateMainQuantity(ByVal paramProductID As String, ByVal paramStoreID As String, ByVal paramCompanyID As String, ByVal paramVariantID As String, ByRef paramQuantity As String, ByVal paramConnection As SqlClient.SqlConnection) As Integer
        Dim SqlConn As SqlClient.SqlConnection = paramConnection

        Dim dt As New DataTable
        ' ISNULL turns a sum over no rows into 0, so a product whose only variant is this one
        ' returns just paramQuantity. Under SQL comparison rules, the NOT ... = test also leaves
        ' out rows whose SG_Variant_Option_Value_ID is NULL.
        Using da As New SqlClient.SqlDataAdapter("SELECT ISNULL(SUM(SG_Quantity),0) AS SumQuantity FROM AcCalteVanProductM WHERE SG_ID = @SG_ID AND AcCalteVanStoreID = @AcCalteVanStoreID AND AcCompanyID = @AcCompanyID AND NOT SG_Variant_Option_Value_ID = @SG_Variant_Option_Value_ID", SqlConn)
            da.SelectCommand.CommandType = CommandType.Text
            da.SelectCommand.CommandTimeout = 600
            With da.SelectCommand.Parameters
                .AddWithValue("SG_ID", paramProductID)
                .AddWithValue("AcCalteVanStoreID", paramStoreID)
                .AddWithValue("AcCompanyID", paramCompanyID)
                .AddWithValue("SG_Variant_Option_Value_ID", paramVariantID)
            End With
            da.Fill(dt)
        End Using

        If dt.Rows.Count > 0 Then
            Dim dr As DataRow = dt.Rows(0)
            Dim convQuantity As Integer = 0
            ' An empty paramQuantity counts as 0. Any other value is converted to an integer, and
            ' a non-numeric one throws from Convert.ToInt32.
            If Not (paramQuantity = String.Empty) And Not IsNumeric(paramQuantity) Then
                convQuantity = Convert.ToInt32(paramQuantity)
            ElseIf Not (paramQuantity = String.Empty) And IsNumeric(paramQuantity) Then
                convQuantity = CInt(paramQuantity)
            End If
            ' SumQuantity goes through ToString and Convert.ToInt32, so a sum beyond the Int32
            ' range throws here.
            Return Convert.ToInt32(dr("SumQuantity").ToString()) + convQuantity
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Writes one CalteVan product or variant row by passing every field of paramProduct to
    ''' pfMarketplaceCalteVanProductAddNewUpdateExists. The parameter names must match that
    ''' procedure's, which is why the variant subtract flag goes out as SG_Variant_Substract and
    ''' EditBy as AcUserID.
    ''' </summary>
    Public Sub DoProductSaveToDatabase(ByVal paramProduct As AcCalteVanProductM, ByVal paramConnection As SqlClient.SqlConnection)
        ' Unlike Fill, ExecuteNonQuery needs paramConnection to be open already.
        Using SqlCmd As New SqlClient.SqlCommand("pfMarketplaceCalteVanProductAddNewUpdateExists", paramConnection) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
        With SqlCmd.Parameters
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
            .AddWithValue("AcUserID", paramProduct.EditBy)

            .AddWithValue("SG_Variant_Radio", paramProduct.SG_Variant_Radio)
            .AddWithValue("SG_Variant_SKU", paramProduct.SG_Variant_SKU)
            .AddWithValue("SG_Variant_Price", paramProduct.SG_Variant_Price)
            .AddWithValue("SG_Variant_Price_Prefix", paramProduct.SG_Variant_Price_Prefix)
            .AddWithValue("SG_Variant_Product_Option_Value_ID", paramProduct.SG_Variant_Product_Option_Value_ID)
            .AddWithValue("SG_Variant_Option_Value_ID", paramProduct.SG_Variant_Option_Value_ID)
            .AddWithValue("SG_Variant_Quantity", paramProduct.SG_Variant_Quantity)
            .AddWithValue("SG_Variant_Substract", paramProduct.SG_Variant_Subtract)
            .AddWithValue("SG_Variant_Weight", paramProduct.SG_Variant_Weight)

            .AddWithValue("SG_Option_ID", paramProduct.SG_Option_ID)
            .AddWithValue("SG_Option_Product_Option_ID", paramProduct.SG_Option_Product_Option_ID)
            .AddWithValue("SG_Option_Name", paramProduct.SG_Option_Name)
            .AddWithValue("SG_Option_Type", paramProduct.SG_Option_Type)
            .AddWithValue("SG_Option_Required", paramProduct.SG_Option_Required)
        End With
        SqlCmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Downloads the product list of each active TikTok store that has automatic product download
    ''' enabled, and saves every product through SmartTikTokHelper. It can then match the products
    ''' to stock. Returns the collected exception messages, at most one per store, or an empty
    ''' string.
    ''' </summary>
    Public Function DoProcess_Download_TikTok_Products(ByVal paramConnection As SqlConnection) As String

        Dim LocalConnectionAsDtTikTokCheck As SqlConnection
        'LocalConnectionAsDt has been pass into inner function

        LocalConnectionAsDtTikTokCheck = paramConnection

        Dim dtTikTokShops As DataTable = New DataTable
        Using cmdAdapter = New SqlDataAdapter("SELECT * FROM AcTikTokStore WHERE IsActive = 'Y' AND AcTikTokStoreID IS NOT NULL AND IsAutoDownloadProducts = 'Y'", LocalConnectionAsDtTikTokCheck)
            cmdAdapter.Fill(dtTikTokShops)
            Application.DoEvents()

        End Using

        Dim n As Integer = 0
        Dim sLog = New StringBuilder

        ' Each pass builds a new SmartTikTokManager and helper around one store row, using the
        ' caller's connection.
        Do While n <= dtTikTokShops.Rows.Count - 1
            'Loop Shop
            Dim drSrc As DataRow = dtTikTokShops.Rows(n)
            Dim myStore As New SmartTikTokStore(drSrc)
            Dim mgr As New TikTok.SmartTikTokManager(myStore, paramConnection)
            Dim myTTHelper As New SmartTikTokHelper(mgr)

            Try
                ' GetTikTokProductList returns a list of responses, each carrying a batch of
                ' products in data.products. Responses with no data are skipped both when counting
                ' and when downloading.
                Dim lsAll As List(Of TikTok.POCO.GetProductList_ResponseParam) = New List(Of TikTok.POCO.GetProductList_ResponseParam)
                lsAll = myTTHelper.GetTikTokProductList()


                Dim iCnt As Integer = 0
                Dim iCrStep As Integer = 0

                ' Products are counted across all responses first, so the progress bar maximum
                ' equals the number of downloads. Responses of 100 and 37 products give a maximum
                ' of 137.
                For Each rsp In lsAll
                    If Not rsp.data Is Nothing Then
                        iCnt += rsp.data.products.Count
                    End If
                Next
                pbarMaster.Position = 0
                pbarMaster.Properties.Maximum = iCnt


                For Each rsp In lsAll
                    If rsp.data Is Nothing Then Continue For
                    For Each item In rsp.data.products
                        iCrStep += 1
                        pbarMaster.Position += 1
                        lblProgress.Text = String.Format("Downloading from TikTok [{0}] [{1}/{2}]...", myStore.AcTikTokStoreDesc, iCrStep.ToString, iCnt.ToString)
                        Application.DoEvents()
                        ' Each product is fetched again by its ID. An exception here ends this
                        ' store's remaining downloads and logs only its message, and control moves
                        ' on to the stock match and the next store.
                        myTTHelper.DownloadAndSaveTikTokProductByID(myStore.AcTikTokStoreID, myStore.AcCompanyID, CStr(item.id), LocalConnectionAsDtTikTokCheck)

                    Next
                Next

            Catch ex As Exception
                sLog.AppendLine(ex.Message)
            End Try

            ' Stock matching runs whenever the store's IsMatchWithStockID is "Y", even if the
            ' download above threw part-way through.
            If drSrc("IsMatchWithStockID").ToString = "Y" Then
                Dim sqlCmd As SqlCommand
                sqlCmd = New SqlCommand("pfMarketplaceTikTokProductMatchStock", LocalConnectionAsDtTikTokCheck)
                sqlCmd.CommandType = CommandType.StoredProcedure
                sqlCmd.CommandTimeout = 600
                With sqlCmd.Parameters
                    .AddWithValue("AcCompanyID", drSrc("AcCompanyID").ToString)
                    .AddWithValue("AcTikTokStoreID", myStore.AcTikTokStoreID)
                    ' The command runs directly on the shared connection, which must therefore be
                    ' open.
                    sqlCmd.ExecuteNonQuery()
                End With
            End If

            n = n + 1
        Loop

        ' Leaves the bar full and the label at "Process Completed", including when no store
        ' qualified.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        Return sLog.ToString

    End Function
    ''' <summary>
    ''' Downloads orders for each active TikTok store that has automatic order download enabled.
    ''' Fetching and saving are delegated to SmartTikTokHelper, which also drives the progress bar
    ''' and label and appends its own messages to sLog. A failing store adds an error line, and the
    ''' loop moves on to the next store.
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
            ' TT_OrderDownloadFromDays is negated to step back from today, so 7 gives -7. This
            ' line is outside the Try, so an exception here is not caught by this method.
            iOffSetDays = Convert.ToInt32(drSrc("TT_OrderDownloadFromDays") * -1)

            ' Now.Date is midnight today, so the window starts at the beginning of a day rather
            ' than at the current time. With 7 days it starts at midnight seven days back and ends
            ' at dtmNow.
            Dim dtmFrom As DateTime = Now.Date.AddDays(iOffSetDays)

            Dim mgr As New TikTok.SmartTikTokManager(myStore, paramConnection)
            ' This helper is given the form's progress bar and label, unlike the one in the
            ' product download, which updates them itself.
            Dim myTTHelper As New SmartTikTokHelper(mgr, pbarMaster, lblProgress)

            Try

                ' The helper receives sLog so it can add its own entries, and drSrc("AcCompanyID")
                ' is passed as the raw column value.
                myTTHelper.DownloadAndSaveTikTokOrders(myStore, drSrc("AcCompanyID"), dtmFrom, dtmNow, sLog, paramConnection)

            Catch ex As Exception
                ' The message is preceded by two line breaks, which separates it from entries the
                ' helper may already have written.
                sLog.AppendLine(String.Format("Error downloading orders from TikTok.{0}{0}{1}", vbCrLf, ex.Message))
            End Try

            dtmFrom = Now.Date.AddDays(-30)
            n = n + 1
        Loop

        ' Sets the same completion state as the product download, whatever the number of stores.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        Return sLog.ToString

    End Function

End Class
