' Pulls product, item and order data from the CalteVan ERP through one shared manager and writes
' single products and items into SQL Server. The list methods request pages of 100 records
' starting at page 1, keep the responses until one says there are no more, and return the pages
' gathered so far if a call throws. The save methods fetch one record by ID and copy its fields
' into a SymeTra command that calls a stored procedure. The text that command generates then runs
' on the caller's connection. A product save writes one row per variant before the product row.
' Two lookups read a stored order ID and a store's default warehouse.
Imports System.Data.SqlClient
Imports ValbeRo.CalteVanERP
Imports ValbeRo.CalteVanERP.POCO

''' <summary>
''' Wraps one CalteVan ERP manager to page through products, items and orders, and to save single
''' products and items through stored procedures. Methods that save use the caller's SqlConnection
''' and never close it.
''' </summary>
Public Class SmartCalteVanERPHelper
    ''' <summary>
    ''' Set once by the constructor and used by every request in the class. The save methods read
    ''' its RequestDebugInfo right after each fetch, so the JSON saved with a record is whatever the
    ''' manager holds as its last response at that moment.
    ''' </summary>
    Private myCalteVanERPManager As CalteVanERP.SmartCalteVanERPManager

    Public Sub New(ByVal paramCalteVanERPManager As CalteVanERP.SmartCalteVanERPManager)
        Me.myCalteVanERPManager = paramCalteVanERPManager
    End Sub

    ''' <summary>
    ''' Requests product pages from page 1 onward and adds every response to the list, even one
    ''' whose response part is Nothing; such a response also ends the loop. Example: pages 1 and 2
    ''' report more and page 3 does not, so three responses are returned. If page 2 throws, the
    ''' catch ends the loop and the caller receives only page 1.
    ''' </summary>
    Public Function GetCalteVanERPProductList() As List(Of GetProductList_ResponseParam)
        Dim iPage As Integer = 1
        Dim iCount As Integer = 100  '<--- [Maximum] 
        Dim AList As New List(Of GetProductList_ResponseParam)
        Dim IsContinue As Boolean = True

        Try
            While IsContinue = True
                Dim ResponseProduct As GetProductList_ResponseParam = myCalteVanERPManager.GetProductList(iPage, iCount, Nothing)
                AList.Add(ResponseProduct)
                If (ResponseProduct.response IsNot Nothing AndAlso ResponseProduct.response.more = True) Then
                    iPage += 1
                Else
                    IsContinue = False
                End If
            End While
        Catch ex As Exception
            IsContinue = False
        End Try
        Return AList
    End Function
    ''' <summary>
    ''' Fetches one product and saves it with its variants. Every error, from a non-numeric ID in
    ''' CInt to a failed SQL call, is passed on to the caller, so the caller can tell that the
    ''' product was not saved.
    ''' </summary>
    Public Sub DownloadAndSaveProductByID(ByVal paramStoreID As String, ByVal paramCompanyID As String, ByVal paramProductID As String, ByVal paramConnection As SqlConnection)
        Dim responseFullProduct As New GetProductByID_ResponseParam
        Dim JSONResult As String = String.Empty
        Try
            ' CInt turns the string ID into the Integer the manager takes, so a value such as
            ' "abc" throws before any request is sent.
            responseFullProduct = myCalteVanERPManager.GetProductByID(CInt(paramProductID))
            ' The raw response JSON is kept only when the manager exposes debug info; otherwise an
            ' empty string is passed as JSONResult.
            If myCalteVanERPManager.RequestDebugInfo IsNot Nothing Then
                JSONResult = myCalteVanERPManager.RequestDebugInfo.LastResponseJson
            End If
            ' A Nothing result from the fetch skips every write without raising anything.
            If responseFullProduct IsNot Nothing Then
                Dim prData As GetProductByID_ResponseParam.ResponseResult = responseFullProduct.response
                ' The placeholders here are filled by the SetParameter calls below, and the text
                ' from GenerateScript is what actually runs. Some of them, such as the variant
                ' flag, sort order and status, are set only after the variant loop.
                Dim acCmd As New SymeTra("EXEC dbo.pfMarketplaceCalteVanERPProductAddNewUpdateExists " &
                                          "@AcCalteVanERPStoreID#s, @AcCompanyID#s, @AcStockID#s, @AcStockUOMID#s, @SGE_Product_ID#n, @SGE_Item_ID#n, @SGE_Name#s, @SGE_SKU#s, @SGE_Description#s, @SGE_Brand#s, " &
                                          "@SGE_Cost#n, @SGE_Price#n, @SGE_Special_Price#n, @SGE_Special_Date_Start#t, @SGE_Special_Date_End#t, @SGE_Dimension_Length#n, @SGE_Dimension_Width#n, " &
                                          "@SGE_Dimension_Height#n, @SGE_Dimension_Unit#s, @SGE_Weight#n, @SGE_Weight_Unit#s, @SGE_Quantity#n, @SGE_Type#s, @SGE_Has_Variants#s, @SGE_Sort_Order#n, " &
                                          "@SGE_Status#s, @JSONResult#s, @AcUserID#s")

                acCmd.SetParameter("AcCalteVanERPStoreID", paramStoreID, True)
                acCmd.SetParameter("AcCompanyID", paramCompanyID, True)
                ' Stock ID and stock UOM ID are always sent empty by this method.
                acCmd.SetParameter("AcStockID", String.Empty, True)
                acCmd.SetParameter("AcStockUOMID", String.Empty, True)

                acCmd.SetParameter("SGE_Product_ID", prData.product_id)
                acCmd.SetParameter("SGE_Item_ID", prData.item_id)
                acCmd.SetParameter("SGE_Name", prData.name, True)
                acCmd.SetParameter("SGE_SKU", prData.sku, True)
                ' Null and empty descriptions both become String.Empty, so the parameter always
                ' receives a string.
                If String.IsNullOrEmpty(prData.description) Then
                    acCmd.SetParameter("SGE_Description", String.Empty, True)
                Else
                    acCmd.SetParameter("SGE_Description", prData.description, True)
                End If
                acCmd.SetParameter("SGE_Brand", prData.brand, True)

                acCmd.SetParameter("SGE_Cost", prData.cost, True)
                acCmd.SetParameter("SGE_Price", prData.price, True)
                acCmd.SetParameter("SGE_Special_Price", prData.special_price, True)
                '-----------------------
                If String.IsNullOrEmpty(prData.special_date_start) = False AndAlso IsDate(prData.special_date_start) Then
                    ' Only a non-empty value that IsDate accepts is sent. An empty or unparsable
                    ' value such as "n/a" gets the fixed fallback string in the Else branch
                    ' instead. The end date below and both variant dates follow the same rule.
                    acCmd.SetParameter("SGE_Special_Date_Start", prData.special_date_start, True)
                Else
                    acCmd.SetParameter("SGE_Special_Date_Start", "1899-01-01", True)
                End If
                '-------------------------------------
                If String.IsNullOrEmpty(prData.special_date_end) = False AndAlso IsDate(prData.special_date_end) Then
                    acCmd.SetParameter("SGE_Special_Date_End", prData.special_date_end, True)
                Else
                    acCmd.SetParameter("SGE_Special_Date_End", "1899-01-01", True)
                End If
                '-------------------------------------
                With prData.dimension
                    acCmd.SetParameter("SGE_Dimension_Length", .length, True)
                    acCmd.SetParameter("SGE_Dimension_Width", .width, True)
                    acCmd.SetParameter("SGE_Dimension_Height", .height, True)
                    acCmd.SetParameter("SGE_Dimension_Unit", .dimension_unit, True)
                End With

                With prData.weight
                    acCmd.SetParameter("SGE_Weight", .weight, True)
                    acCmd.SetParameter("SGE_Weight_Unit", .weight_unit, True)
                End With
                acCmd.SetParameter("SGE_Quantity", prData.quantity)

                acCmd.SetParameter("SGE_Quantity", prData.quantity)
                acCmd.SetParameter("SGE_Type", prData.type, True)

                ' Variants are written first, and each variant's stored procedure runs at once on
                ' the connection. For a product with three variants, four commands run, with the
                ' product last. If any variant call throws, the exception leaves the method before
                ' the product row is written.
                If prData.variants.Length > 0 Then
                    acCmd.SetParameter("SGE_Has_Variants", "Y", True)
                    For Each prVariantItem As GetProductByID_ResponseParam._Variant In prData.variants

                        ' A new command is built for each variant, and the parent's product_id is
                        ' passed with it so the variant row refers to its product.
                        Dim acCmd_Var As New SymeTra("EXEC dbo.pfMarketplaceCalteVanERPProductVariantAddNewUpdateExists " &
                                                  "@AcCalteVanERPStoreID#s, @AcCompanyID#s, @AcStockID#s, @AcStockUOMID#s, @SGE_Product_ID#n, @SGE_Product_Variant_ID#n, @SGE_Item_ID#n, @SGE_SKU#s, @SGE_Image_URL#s, @SGE_Image_Thumbnail_URL#s, " &
                                                  "@SGE_Barcode#s, @SGE_Width#n, @SGE_Length#n, @SGE_Height#n, @SGE_Dimension_Unit#s, @SGE_Weight#n, @SGE_Weight_Unit#s, @SGE_Cost#n, @SGE_Price#n, @SGE_Special_Price#n, @SGE_Special_Date_Start#t, @SGE_Special_Date_End#t, @SGE_Quantity#n, @SGE_Free_Shipping#s, " &
                                                  "@SGE_Taxable#n, @SGE_Set_Allocated_Stock#n, @SGE_Status#s, @AcUserID#s")
                        acCmd_Var.SetParameter("AcCalteVanERPStoreID", paramStoreID, True)
                        acCmd_Var.SetParameter("AcCompanyID", paramCompanyID, True)
                        acCmd_Var.SetParameter("AcStockID", String.Empty, True)
                        acCmd_Var.SetParameter("AcStockUOMID", String.Empty, True)

                        acCmd_Var.SetParameter("SGE_Product_ID", prData.product_id)
                        acCmd_Var.SetParameter("SGE_Product_Variant_ID", prVariantItem.product_variant_id)
                        acCmd_Var.SetParameter("SGE_Item_ID", prVariantItem.item_id)
                        acCmd_Var.SetParameter("SGE_SKU", prVariantItem.sku, True)
                        '----------------------------
                        Dim sThumbnaiURL As String = String.Empty
                        ' Both URLs default to empty strings when the image object, or either URL
                        ' on it, is Nothing.
                        Dim sImageURL As String = String.Empty
                        If prVariantItem.image IsNot Nothing Then
                            With prVariantItem.image
                                If .image_url IsNot Nothing Then
                                    sImageURL = .image_url
                                End If
                                If .thumbnail_url IsNot Nothing Then
                                    sThumbnaiURL = .thumbnail_url
                                End If
                            End With
                        End If
                        acCmd_Var.SetParameter("SGE_Image_URL", sImageURL, True)
                        acCmd_Var.SetParameter("SGE_Image_Thumbnail_URL", sThumbnaiURL, True)
                        '-----------------------------
                        acCmd_Var.SetParameter("SGE_Barcode", prVariantItem.barcode, True)
                        acCmd_Var.SetParameter("SGE_Width", prVariantItem.width, True)
                        acCmd_Var.SetParameter("SGE_Length", prVariantItem.length, True)
                        acCmd_Var.SetParameter("SGE_Height", prVariantItem.height, True)
                        acCmd_Var.SetParameter("SGE_Dimension_Unit", prVariantItem.dimension_unit, True)

                        acCmd_Var.SetParameter("SGE_Weight", prVariantItem.weight, True)
                        acCmd_Var.SetParameter("SGE_Weight_Unit", prVariantItem.weight_unit, True)
                        acCmd_Var.SetParameter("SGE_Cost", prVariantItem.cost, True)

                        acCmd_Var.SetParameter("SGE_Price", prVariantItem.price, True)
                        acCmd_Var.SetParameter("SGE_Special_Price", prVariantItem.special_price, True)
                        If String.IsNullOrEmpty(prVariantItem.special_date_start) = False AndAlso IsDate(prVariantItem.special_date_start) Then
                            acCmd_Var.SetParameter("SGE_Special_Date_Start", prVariantItem.special_date_start, True)
                        Else
                            acCmd_Var.SetParameter("SGE_Special_Date_Start", "1899-01-01", True)
                        End If
                        '--------------------------
                        If String.IsNullOrEmpty(prVariantItem.special_date_end) = False AndAlso IsDate(prVariantItem.special_date_end) Then
                            acCmd_Var.SetParameter("SGE_Special_Date_End", prVariantItem.special_date_end, True)
                        Else
                            acCmd_Var.SetParameter("SGE_Special_Date_End", "1899-01-01", True)
                        End If
                        '--------------------------
                        acCmd_Var.SetParameter("SGE_Quantity", prVariantItem.quantity)
                        ' Any casing of yes, such as "Yes" or "YES", becomes Y, and every other
                        ' value becomes N. Set-allocated-stock below uses the same mapping.
                        If prVariantItem.free_shipping.ToUpper = "YES" Then
                            acCmd_Var.SetParameter("SGE_Free_Shipping", "Y", True)
                        Else
                            acCmd_Var.SetParameter("SGE_Free_Shipping", "N", True)
                        End If
                        acCmd_Var.SetParameter("SGE_Taxable", prVariantItem.taxable)
                        If prVariantItem.set_allocated_stock.ToUpper = "YES" Then
                            acCmd_Var.SetParameter("SGE_Set_Allocated_Stock", "Y", True)
                        Else
                            acCmd_Var.SetParameter("SGE_Set_Allocated_Stock", "N", True)
                        End If
                        ' Each variant is saved with the parent product's status rather than a
                        ' status of its own.
                        acCmd_Var.SetParameter("SGE_Status", prData.status, True)
                        acCmd_Var.SetParameter("AcUserID", "SMART", True)
                        Dim ACmdVarY As New SqlCommand(acCmd_Var.GenerateScript(False), paramConnection)
                        ACmdVarY.CommandType = Data.CommandType.Text
                        ' Each stored procedure call may take up to 600 seconds. ExecuteNonQuery
                        ' needs the caller's connection to be open already, and this method never
                        ' closes it.
                        ACmdVarY.CommandTimeout = 600
                        ACmdVarY.ExecuteNonQuery()

                    Next
                Else
                    ' With no variants, only the flag N is set and no variant procedure runs.
                    acCmd.SetParameter("SGE_Has_Variants", "N", True)
                End If
                acCmd.SetParameter("SGE_Sort_Order", prData.sort_order)
                acCmd.SetParameter("SGE_Status", prData.status, True)
                acCmd.SetParameter("JSONResult", JSONResult, True)
                acCmd.SetParameter("AcUserID", "SMART", True)

                ' The product row is written only after every variant call has returned.
                Dim ACmdY As New SqlCommand(acCmd.GenerateScript(False), paramConnection)
                ACmdY.CommandType = Data.CommandType.Text
                ACmdY.CommandTimeout = 600
                ACmdY.ExecuteNonQuery()

                prData = Nothing
            End If
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Runs two complete paging passes, passing "yes" and then "no" as the fifth GetItemList
    ''' argument, and returns the pages of both in one list with the yes pages first. Each pass
    ''' restarts at page 1. A response that is Nothing, or whose response part is Nothing, ends that
    ''' pass without being added. An exception ends only the current pass: if the yes pass throws on
    ''' page 3, its first two pages are kept and the no pass still runs.
    ''' </summary>
    Public Function GetCalteVanERPItemList() As List(Of GetItemList_ResponseParam)
        Dim iCount As Integer = 100  '<--- [Maximum] 
        Dim AList As New List(Of GetItemList_ResponseParam)

        For Each sYN As String In {"yes", "no"}
            Dim iPage As Integer = 1
            Dim IsContinue As Boolean = True
            Try
                While IsContinue = True
                    Dim ResponseItem As GetItemList_ResponseParam = myCalteVanERPManager.GetItemList(iPage, iCount, "", "", sYN)
                    If ResponseItem IsNot Nothing AndAlso ResponseItem.response IsNot Nothing Then
                        AList.Add(ResponseItem)
                        If ResponseItem.response.more = True Then
                            iPage += 1
                        Else
                            IsContinue = False
                        End If

                    Else
                        IsContinue = False
                    End If
                End While
            Catch ex As Exception
                IsContinue = False
            End Try
        Next

        Return AList

    End Function
    ''' <summary>
    ''' Fetches one item and saves it with a single stored procedure call. Unlike the product save,
    ''' any error from CInt, the fetch or the SQL call is caught here. The method then returns
    ''' normally whether or not the row was written.
    ''' </summary>
    Public Sub DownloadAndSaveItemByID(ByVal paramStoreID As String, ByVal paramCompanyID As String, ByVal paramItemID As String, ByVal paramConnection As SqlConnection)
        Dim responseFullItem As New GetItemByID_ResponseParam
        Dim JSONResult As String = String.Empty
        Try
            responseFullItem = myCalteVanERPManager.GetItemByID(CInt(paramItemID))
            If myCalteVanERPManager.RequestDebugInfo IsNot Nothing Then
                JSONResult = myCalteVanERPManager.RequestDebugInfo.LastResponseJson
            End If
            ' Both the wrapper and its response part must be present; otherwise nothing is
            ' written.
            If responseFullItem IsNot Nothing AndAlso responseFullItem.response IsNot Nothing Then
                Dim itemData As GetItemByID_ResponseParam.GetItemByIDResponse = responseFullItem.response
                Dim acCmd As New SymeTra("EXEC dbo.pfMarketplaceCalteVanERPItemAddNewUpdateExists " &
                                          "@AcCalteVanERPStoreID#s, @AcCompanyID#s, @AcStockID#s, @AcStockUOMID#s, @SGE_Item_ID#n, @SGE_Item_Name#s, @SGE_iSKU#s, @SGE_Parent_iSKU#s, @SGE_iSKU_Item#s," &
                                          "@SGE_Image_URL#s, @SGE_Thumbnail_URL#s, @SGE_Full_Image_URL#s, @SGE_Cost_Price#n, @SGE_Price#n, @SGE_Dimension_Length#n, @SGE_Dimension_Width#n, @SGE_Dimension_Height#n, " &
                                          "@SGE_Weight#n, @SGE_Weight_Title#s, @SGE_Weight_Unit#s, " &
                                          "@SGE_TotalWarehouseQuantity_Available_Stock#n, @SGE_TotalWarehouseQuantity_Sellable_Stock#n, @SGE_TotalWarehouseQuantity_Non_Sellable_Stock#n, @SGE_TotalWarehouseQuantity_Allocated_Stock#n, " &
                                          "@SGE_TotalWarehouseQuantity_Non_Sellable_Allocated_Stock#n, @SGE_TotalWarehouseQuantity_Campaign_Stock#n, @SGE_TotalWarehouseQuantity_Reserved_Stock#n, " &
                                          "@SGE_Total_Available_Stock#n, @SGE_Is_Kit#s, " &
                                          "@SGE_Status#s, @JSONResult#s, @AcUserID#s")

                acCmd.SetParameter("AcCalteVanERPStoreID", paramStoreID, True)
                acCmd.SetParameter("AcCompanyID", paramCompanyID, True)
                acCmd.SetParameter("AcStockID", String.Empty, True)
                acCmd.SetParameter("AcStockUOMID", String.Empty, True)

                acCmd.SetParameter("SGE_Item_ID", itemData.item_id)
                acCmd.SetParameter("SGE_Item_Name", itemData.item_name, True)
                acCmd.SetParameter("SGE_iSKU", itemData.isku, True)
                acCmd.SetParameter("SGE_Parent_iSKU", itemData.parent_isku, True)
                acCmd.SetParameter("SGE_iSKU_Item", itemData.isku_item, True)
                acCmd.SetParameter("SGE_Image_URL", itemData.image_url, True)
                acCmd.SetParameter("SGE_Thumbnail_URL", itemData.thumbnail_url, True)
                acCmd.SetParameter("SGE_Full_Image_URL", itemData.full_image_url, True)
                acCmd.SetParameter("SGE_Cost_Price", itemData.cost_price)
                acCmd.SetParameter("SGE_Price", itemData.price)

                ' A missing dimension object sends zero for all three sizes instead of reading
                ' through Nothing.
                If itemData.dimension IsNot Nothing Then
                    acCmd.SetParameter("SGE_Dimension_Length", itemData.dimension.length)
                    acCmd.SetParameter("SGE_Dimension_Width", itemData.dimension.width)
                    acCmd.SetParameter("SGE_Dimension_Height", itemData.dimension.height)
                Else
                    acCmd.SetParameter("SGE_Dimension_Length", 0)
                    acCmd.SetParameter("SGE_Dimension_Width", 0)
                    acCmd.SetParameter("SGE_Dimension_Height", 0)
                End If
                ' A missing weight class sends weight zero with an empty title and unit.
                If itemData.weight_class IsNot Nothing Then
                    acCmd.SetParameter("SGE_Weight", itemData.weight_class.weight)
                    acCmd.SetParameter("SGE_Weight_Title", itemData.weight_class.weight_title, True)
                    acCmd.SetParameter("SGE_Weight_Unit", itemData.weight_class.weight_unit, True)
                Else
                    acCmd.SetParameter("SGE_Weight", 0)
                    acCmd.SetParameter("SGE_Weight_Title", String.Empty, True)
                    acCmd.SetParameter("SGE_Weight_Unit", String.Empty, True)
                End If
                '----------------------------------------------------------- 
                For Each tWhsItem As GetItemByID_ResponseParam.Total_Warehouse_Quantity In itemData.total_warehouse_quantity
                    ' Every warehouse entry sets the same parameter names on the one command. With
                    ' an empty list, none of these parameters is set before the script is
                    ' generated.
                    acCmd.SetParameter("SGE_TotalWarehouseQuantity_Available_Stock", tWhsItem.available_stock)
                    acCmd.SetParameter("SGE_TotalWarehouseQuantity_Sellable_Stock", tWhsItem.sellable_stock)
                    acCmd.SetParameter("SGE_TotalWarehouseQuantity_Non_Sellable_Stock", tWhsItem.non_sellable_stock)
                    acCmd.SetParameter("SGE_TotalWarehouseQuantity_Allocated_Stock", tWhsItem.allocated_stock)
                    acCmd.SetParameter("SGE_TotalWarehouseQuantity_Non_Sellable_Allocated_Stock", tWhsItem.non_sellable_allocated_stock)
                    acCmd.SetParameter("SGE_TotalWarehouseQuantity_Campaign_Stock", tWhsItem.campaign_stock)
                    acCmd.SetParameter("SGE_TotalWarehouseQuantity_Reserved_Stock", tWhsItem.reserved_stock)
                    acCmd.SetParameter("SGE_TotalWarehouseQuantity_Available_Stock", tWhsItem.available_stock)
                Next

                acCmd.SetParameter("SGE_Total_Available_Stock", itemData.total_available_stock)

                ' Uses the same yes-to-Y, otherwise-N mapping as the variant flags.
                If itemData.is_kit.ToUpper = "YES" Then
                    acCmd.SetParameter("SGE_Is_Kit", "Y", True)
                Else
                    acCmd.SetParameter("SGE_Is_Kit", "N", True)
                End If
                acCmd.SetParameter("SGE_Status", itemData.status, True)

                acCmd.SetParameter("JSONResult", JSONResult, True)
                acCmd.SetParameter("AcUserID", "SMART", True)

                Dim ACmdY As New SqlCommand(acCmd.GenerateScript(False), paramConnection)
                ACmdY.CommandType = Data.CommandType.Text
                ACmdY.CommandTimeout = 600
                ' The item command has the same 600-second limit as the product commands, and it
                ' too leaves the caller's connection open.
                ACmdY.ExecuteNonQuery()

                itemData = Nothing
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Builds one optional-parameter object holding the date range and reuses it for every page
    ''' request. Paging works like the product list: each response is added, the loop stops when
    ''' more is false, and an exception ends the loop, returning the pages gathered so far.
    ''' </summary>
    Public Function DownloadOrderbyDate(ByVal paramDateFrom As Date, ByVal paramDateTo As Date) As List(Of GetOrderList_ResponseParam)
        Dim iPage As Integer = 1
        Dim iCount As Integer = 100  '<--- [Maximum] 
        Dim AList As New List(Of GetOrderList_ResponseParam)
        Dim IsContinue As Boolean = True

        Try
            Dim OptionalParam As New GetOrderList_OptionalParam
            With OptionalParam
                .SetDateFrom(paramDateFrom)
                .SetDateTo(paramDateTo)
            End With
            While IsContinue = True
                Dim ResponseOrderList As GetOrderList_ResponseParam = myCalteVanERPManager.GetOrderList(iPage, iCount, OptionalParam)
                AList.Add(ResponseOrderList)
                If (ResponseOrderList.response.more = True) Then
                    iPage += 1
                Else
                    IsContinue = False
                End If

            End While
        Catch ex As Exception
            IsContinue = False
        End Try


        Return AList

    End Function
    ''' <summary>
    ''' Returns the stored AcCalteVanERPOrderMID for this company, store and order, so an order
    ''' downloaded again keeps its ID. When no row exists, a new GUID is returned; it is not saved
    ''' here.
    ''' </summary>
    Public Function GetCalteVanERPNewTransactionID(ByVal paramAcCompanyID As String, ByVal paramStoreID As String, ByVal paramOrderID As String, ByVal paramConnection As SqlConnection) As String
        ' The result is preset to a new GUID, and it is replaced only when a matching row is
        ' found. A caller that never saves the returned GUID gets a different one on the next call
        ' for the same order.
        Dim cn As SqlConnection = paramConnection
        Dim Result As String = Guid.NewGuid.ToString

        Dim TransDt As New DataTable
        ' The three filter values go in as SqlParameters, so the order, store and company IDs are
        ' never joined into the SQL text.
        Using CmDA As New SqlDataAdapter("SELECT AcCalteVanERPOrderMID FROM AcCalteVanERPOrderM " & _
                                         "WHERE AcCompanyID = @AcCompanyID AND AcCalteVanERPStoreID =  @AcCalteVanERPStoreID AND SGE_Order_ID = @SGE_Order_ID", cn)
            CmDA.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramAcCompanyID)
            CmDA.SelectCommand.Parameters.AddWithValue("AcCalteVanERPStoreID", paramStoreID)
            CmDA.SelectCommand.Parameters.AddWithValue("SGE_Order_ID", paramOrderID)
            ' SqlDataAdapter.Fill opens the connection itself if it is closed and then restores
            ' its earlier state. This lookup therefore works on either an open or a closed
            ' connection.
            CmDA.Fill(TransDt)
            ' This lets the Windows Forms message loop handle pending events once the query has
            ' finished.
            Application.DoEvents()
        End Using
        Try
            If TransDt.Rows.Count > 0 Then
                ' Only the first row is read; if several rows match, the first one returned
                ' supplies the ID.
                Result = TransDt.Rows(0)("AcCalteVanERPOrderMID").ToString
            End If
        Catch ex As Exception

        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Returns zero when no store row matches. If several rows match, each pass of the loop below
    ''' overwrites the result, so the last row's warehouse ID is returned.
    ''' </summary>
    Public Function GetDefaultWarehouseID(ByVal paramAcCompanyID As String, ByVal paramCalteVanERPStoreID As String, ByVal paramConnection As SqlConnection) As Long
        Dim Result As Long = 0

        Dim acCmd As New SymeTra("SELECT SGE_DefaultWarehouse_ID FROM AcCalteVanERPStore WHERE AcCalteVanERPStoreID = @AcCalteVanERPStoreID#s AND AcCompanyID = @AcCompanyID#s")
        acCmd.SetParameter("AcCalteVanERPStoreID", paramCalteVanERPStoreID, True)
        acCmd.SetParameter("AcCompanyID", paramAcCompanyID, True)

        ' Unlike the order lookup above, this query runs as the text SymeTra generates, with no
        ' SqlParameters attached to the adapter.
        Dim AcCommand As String = acCmd.GenerateScript(False)

        Dim myDataTable As New DataTable
        Using DaDapter As New SqlDataAdapter(AcCommand, paramConnection)
            DaDapter.Fill(myDataTable)
            Application.DoEvents()
        End Using
        For Each drow As DataRow In myDataTable.Rows
            Result = CLng(drow("SGE_DefaultWarehouse_ID"))
        Next
        Return Result
    End Function

End Class
