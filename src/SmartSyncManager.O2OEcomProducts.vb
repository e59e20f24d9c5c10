' Downloads the product catalogue of every active store flagged for automatic product download and
' writes it into SQL Server through stored procedures. For each store row, a SmartO2OEcomManager
' built from that row returns product pages. Each product's attributes, option values and
' categories are written as soon as they are read, and the product row itself is written last
' through DoO2OProductSaveToDatabase. After a store's products, optional SKU and barcode matching
' runs, then DoGetO2OEcomProductOptions and DoGetO2OEcomManufacturer fetch more data for that
' store. All commands share the caller's connection, and nothing here catches exceptions, so one
' failing conversion or command stops every remaining store while rows already written stay.
Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Returns the IDs of stores whose product fetch returned False, one per line, or an empty
    ''' string when every fetch succeeds or no store qualifies. The connection must already be open:
    ''' SqlDataAdapter.Fill opens a closed connection and closes it again, but each ExecuteNonQuery
    ''' below requires an open one.
    ''' </summary>
    Public Function DoProcess_Download_O2OEcom_Products(ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim conn As SqlClient.SqlConnection = paramConnection
        Dim strb As New Text.StringBuilder
        Dim tb As New DataTable
        ' Only stores that are active, have an ID and are set to auto-download products are
        ' loaded. The adapter is disposed right after Fill, and the rows stay in the local
        ' DataTable.
        Using da As New SqlClient.SqlDataAdapter("SELECT * FROM AcO2OEcomStore WHERE IsActive = 'Y' AND AcO2OEcomStoreID IS NOT NULL AND IsAutoDownloadProducts = 'Y'", conn)
            da.Fill(tb)
            ' Lets the Windows message loop process pending messages, so a form running this stays
            ' responsive between the query and the long download loop.
            Application.DoEvents()
        End Using
        Dim i As Integer = 0
        ' Collects store IDs whose GetProductsByPage call fails. These IDs become the method's
        ' return value.
        Dim strb_no_downloaded_products As New Text.StringBuilder
        ' Each pass handles one store row end to end, covering download, matching, options and
        ' manufacturers, before the next row starts.
        Do While i < tb.Rows.Count
            Dim dr As DataRow = tb.Rows(i)
            ' The store object and its manager are built fresh from the current row, so each
            ' store's API calls use only that row's settings.
            Dim o2oecom_store As New SmartO2OEcomStore(dr)
            Dim O2OEcomPluginM As New SmartO2OEcomManager(o2oecom_store)

            Dim apiGetProducts As New List(Of SmartO2OEcom_ProductsAPI_GetProducts)
            Dim ErrorMsg As String = String.Empty
            Dim ReturnResp As String = String.Empty

            ' On True, apiGetProducts holds one entry per fetched page, each with a data list of
            ' products. On False, none of this store's products are written, but the matching and
            ' option/manufacturer steps further down still run.
            If O2OEcomPluginM.GetProductsByPage(apiGetProducts, ErrorMsg, ReturnResp) Then
                For Each api_get_product_list As SmartO2OEcom_ProductsAPI_GetProducts In apiGetProducts
                    For Each api_get_product_data As SmartO2OEcom_ProductsAPI_GetProducts_Products In api_get_product_list.data
                        ' One product object per API product. Its fields are filled in the order
                        ' below, and it is saved only at the end of this With block, after its
                        ' child rows.
                        Dim o2oecom_product_download As New AcO2OEcomProductM
                        'Handling Product Table
                        With o2oecom_product_download
                            ' A fresh GUID is generated per product on every run, so the value
                            ' differs each time the same remote product is downloaded.
                            .AcO2OEcomProductMID = Guid.NewGuid.ToString
                            .AcO2OEcomStoreID = o2oecom_store.AcO2OEcomStoreID
                            .AcCompanyID = dr("AcCompanyID").ToString

                            ' Stock links start empty. They can only be filled afterwards by the
                            ' SKU or barcode matching procedures that run for the store when its
                            ' flags are "Y".
                            .AcStockID = String.Empty
                            .AcStockUOMID = String.Empty

                            .O2OEcom_ID = api_get_product_data.id
                            ' Optional text fields are copied only when the API sent them.
                            ' Otherwise the property keeps whatever a new AcO2OEcomProductM starts
                            ' with.
                            If Not api_get_product_data.manufacturer Is Nothing Then
                                .O2OEcom_Manufacturer = api_get_product_data.manufacturer
                            End If
                            If Not api_get_product_data.sku Is Nothing Then
                                .O2OEcom_SKU = api_get_product_data.sku
                            End If
                            If Not api_get_product_data.model Is Nothing Then
                                .O2OEcom_Model = api_get_product_data.model
                            End If
                            If Not api_get_product_data.image Is Nothing Then
                                .O2OEcom_Image = api_get_product_data.image
                            End If
                            ' Convert.ToDecimal and CInt throw on text that isn't a number, and
                            ' that exception ends the whole run. CInt also rounds to the nearest
                            ' even integer, so a rating of "4.5" becomes 4 and "3.5" becomes 4.
                            .O2OEcom_Price = Convert.ToDecimal(api_get_product_data.price)
                            .O2OEcom_Price_Formatted = api_get_product_data.price_formated
                            .O2OEcom_Tax_Value = Convert.ToDecimal(api_get_product_data.tax_value)
                            .O2OEcom_Rating = CInt(api_get_product_data.rating)
                            Dim api_get_product_description_list As New List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Description)
                            ' Collects every language's description from the dictionary and sorts
                            ' the list. After the loop, element (0) is the first item in the
                            ' description type's own sort order, not in the dictionary's key
                            ' order.
                            For Each api_get_product_description_data As KeyValuePair(Of String, SmartO2OEcom_ProductsAPI_GetProducts_Products_Description) In api_get_product_data.product_description
                                api_get_product_description_list.Add(api_get_product_description_data.Value)
                                api_get_product_description_list.Sort()
                            Next

                            ' Only one description is kept per product. With no descriptions, the
                            ' name, description, meta fields and tag keep their defaults.
                            If api_get_product_description_list.Count > 0 Then
                                Dim api_get_product_description As SmartO2OEcom_ProductsAPI_GetProducts_Products_Description
                                api_get_product_description = api_get_product_description_list(0)

                                .O2OEcom_Language_ID = api_get_product_description.language_id
                                .O2OEcom_Name = api_get_product_description.name
                                .O2OEcom_Description = api_get_product_description.description
                                .O2OEcom_Meta_Description = api_get_product_description.meta_description
                                .O2OEcom_Meta_Keyword = api_get_product_description.meta_keyword
                                .O2OEcom_Tag = api_get_product_description.tag
                            End If

                            ' Attributes arrive nested three dictionaries deep. They are flattened
                            ' into one list so each leaf attribute becomes one stored procedure
                            ' call. Only the outer dictionary is checked for Nothing.
                            Dim api_get_product_attribute_list As New List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Attributes)
                            If Not api_get_product_data.product_attributes Is Nothing Then
                                For Each api_get_product_attribute_data_1 As KeyValuePair(Of String, Dictionary(Of String, Dictionary(Of String, SmartO2OEcom_ProductsAPI_GetProducts_Products_Attributes))) In api_get_product_data.product_attributes
                                    For Each api_get_product_attribute_data_2 As KeyValuePair(Of String, Dictionary(Of String, SmartO2OEcom_ProductsAPI_GetProducts_Products_Attributes)) In api_get_product_attribute_data_1.Value
                                        For Each api_get_product_attribute_data_3 As KeyValuePair(Of String, SmartO2OEcom_ProductsAPI_GetProducts_Products_Attributes) In api_get_product_attribute_data_2.Value
                                            api_get_product_attribute_list.Add(api_get_product_attribute_data_3.Value)
                                        Next
                                    Next
                                Next
                            End If

                            For Each api_get_product_attribute In api_get_product_attribute_list
                                ' Attribute rows are written before the product row itself is
                                ' saved at the end of this block. If a later conversion for the
                                ' same product throws, these attribute rows remain without the
                                ' product row.
                                Dim cmd As New SqlClient.SqlCommand("pfims51310AcO2OEcomProductAttributeAddNewUpdateExists", conn) With {
                                    .CommandType = CommandType.StoredProcedure,
                                    .CommandTimeout = 600
                                }
                                With cmd.Parameters
                                    .AddWithValue("AcO2OEcomProductAttributeID", Guid.NewGuid.ToString)
                                    .AddWithValue("AcO2OEcomStoreID", o2oecom_product_download.AcO2OEcomStoreID)
                                    .AddWithValue("AcCompanyID", o2oecom_product_download.AcCompanyID)
                                    ' The remote product ID, attribute ID, group ID and language
                                    ' ID are all sent as text through ToString.
                                    .AddWithValue("O2OEcom_Product_ID", o2oecom_product_download.O2OEcom_ID.ToString)
                                    .AddWithValue("O2OEcom_Attribute_ID", api_get_product_attribute.attribute_id.ToString)
                                    .AddWithValue("O2OEcom_Attribute_Name", api_get_product_attribute.name)
                                    .AddWithValue("O2OEcom_Attribute_Text", api_get_product_attribute.text)
                                    .AddWithValue("O2OEcom_Attribute_Group_ID", api_get_product_attribute.attribute_group_id.ToString)
                                    .AddWithValue("O2OEcom_Attribute_Language_ID", api_get_product_attribute.language_id.ToString)
                                    ' "SMART" is the same user name later placed in
                                    ' CreateBy/EditBy for the product row.
                                    .AddWithValue("UserID", "SMART")
                                    cmd.ExecuteNonQuery()
                                End With
                            Next

                            For Each api_get_product_special As SmartO2OEcom_ProductsAPI_GetProducts_Products_Special In api_get_product_data.special

                            Next

                            For Each api_get_product_discount As SmartO2OEcom_ProductsAPI_GetProducts_Products_Discounts In api_get_product_data.discounts

                            Next

                            ' The Has_Options flag is "Y" whenever the API lists at least one
                            ' option. An option with an empty option_value list still counts but
                            ' writes no rows.
                            If api_get_product_data.options.Count > 0 Then
                                .O2OEcom_Has_Options = "Y"

                                For Each api_get_product_option As SmartO2OEcom_ProductsAPI_GetProducts_Products_Options In api_get_product_data.options
                                    ' One object per option. The option-level fields are set once,
                                    ' and the value-level fields below are overwritten for each
                                    ' value before that value's row is written.
                                    Dim o2oecom_product_option_download_common As New AcO2OEcomProductOption()
                                    With o2oecom_product_option_download_common
                                        .O2OEcom_Option_Name = api_get_product_option.name
                                        .O2OEcom_Option_Type = api_get_product_option.type
                                        .O2OEcom_Option_Required = api_get_product_option.required
                                        .O2OEcom_Option_Product_Option_ID = api_get_product_option.product_option_id
                                        .O2OEcom_Option_ID = api_get_product_option.option_id

                                        ' Each option value becomes its own database row that
                                        ' repeats the parent option's name, type, required flag
                                        ' and IDs. One option with three values therefore produces
                                        ' three stored procedure calls.
                                        For Each api_get_product_option_value As SmartO2OEcom_ProductsAPI_GetProducts_Products_Options_Value In api_get_product_option.option_value
                                            .AcO2OEcomProductOptionID = Guid.NewGuid.ToString
                                            .AcO2OEcomStoreID = o2oecom_product_download.AcO2OEcomStoreID
                                            .AcCompanyID = o2oecom_product_download.AcCompanyID
                                            .AcStockID = String.Empty
                                            .AcStockUOMID = String.Empty
                                            .O2OEcom_Product_ID = o2oecom_product_download.O2OEcom_ID

                                            ' A missing value image is stored as an empty string
                                            ' rather than left at the property default.
                                            If Not api_get_product_option_value.image Is Nothing Then
                                                .O2OEcom_OptionValue_Image = api_get_product_option_value.image
                                            Else
                                                .O2OEcom_OptionValue_Image = String.Empty
                                            End If

                                            .O2OEcom_OptionValue_Price = api_get_product_option_value.price
                                            .O2OEcom_OptionValue_Price_Formatted = api_get_product_option_value.price_formated
                                            .O2OEcom_OptionValue_Price_Prefix = api_get_product_option_value.price_prefix
                                            .O2OEcom_OptionValue_Product_Option_Value_ID = api_get_product_option_value.product_option_value_id
                                            .O2OEcom_OptionValue_ID = api_get_product_option_value.option_value_id
                                            .O2OEcom_OptionValue_Name = api_get_product_option_value.name
                                            ' The quantity goes through CInt, with the same
                                            ' rounding and throw-on-text behaviour as the
                                            ' product's numeric fields.
                                            .O2OEcom_OptionValue_Quantity = CInt(api_get_product_option_value.quantity)
                                            .O2OEcom_OptionValue_SKU = api_get_product_option_value.sku

                                            ' The same command pattern as the attributes applies:
                                            ' a stored procedure on the shared connection with a
                                            ' 600-second timeout, executed once per option value.
                                            Dim cmd As New SqlClient.SqlCommand("pfims51310AcO2OEcomProductOptionAddNewUpdateExists", conn) With {
                                    .CommandType = CommandType.StoredProcedure,
                                    .CommandTimeout = 600
                                }
                                            With cmd.Parameters
                                                ' The row ID sent to the procedure is a fresh GUID
                                                ' generated here, separate from the GUID assigned to
                                                ' AcO2OEcomProductOptionID a few lines above.
                                                .AddWithValue("AcO2OEcomProductOptionID", Guid.NewGuid.ToString)
                                                .AddWithValue("AcO2OEcomStoreID", o2oecom_product_download.AcO2OEcomStoreID)
                                                .AddWithValue("AcCompanyID", o2oecom_product_download.AcCompanyID)
                                                .AddWithValue("O2OEcom_Product_ID", o2oecom_product_download.O2OEcom_ID.ToString)
                                                .AddWithValue("O2OEcom_Option_Name", o2oecom_product_option_download_common.O2OEcom_Option_Name)
                                                .AddWithValue("O2OEcom_Option_Type", o2oecom_product_option_download_common.O2OEcom_Option_Type)
                                                .AddWithValue("O2OEcom_Option_Required", o2oecom_product_option_download_common.O2OEcom_Option_Required)
                                                ' The ID fields are sent as text, while Required,
                                                ' Price, Quantity and the other fields are sent with
                                                ' whatever type the properties have.
                                                .AddWithValue("O2OEcom_Option_Product_Option_ID", o2oecom_product_option_download_common.O2OEcom_Option_Product_Option_ID.ToString)
                                                .AddWithValue("O2OEcom_Option_ID", o2oecom_product_option_download_common.O2OEcom_Option_ID.ToString)
                                                .AddWithValue("O2OEcom_OptionValue_Image", o2oecom_product_option_download_common.O2OEcom_OptionValue_Image)
                                                .AddWithValue("O2OEcom_OptionValue_Price", o2oecom_product_option_download_common.O2OEcom_OptionValue_Price)
                                                .AddWithValue("O2OEcom_OptionValue_Price_Formatted", o2oecom_product_option_download_common.O2OEcom_OptionValue_Price_Formatted)
                                                .AddWithValue("O2OEcom_OptionValue_Price_Prefix", o2oecom_product_option_download_common.O2OEcom_OptionValue_Price_Prefix)
                                                .AddWithValue("O2OEcom_OptionValue_Product_Option_Value_ID", o2oecom_product_option_download_common.O2OEcom_OptionValue_Product_Option_Value_ID.ToString)
                                                .AddWithValue("O2OEcom_OptionValue_ID", o2oecom_product_option_download_common.O2OEcom_OptionValue_ID.ToString)
                                                .AddWithValue("O2OEcom_OptionValue_Name", o2oecom_product_option_download_common.O2OEcom_OptionValue_Name)
                                                .AddWithValue("O2OEcom_OptionValue_Quantity", o2oecom_product_option_download_common.O2OEcom_OptionValue_Quantity)
                                                .AddWithValue("O2OEcom_OptionValue_SKU", o2oecom_product_option_download_common.O2OEcom_OptionValue_SKU)
                                                .AddWithValue("UserID", "SMART")
                                                cmd.ExecuteNonQuery()
                                            End With
                                        Next
                                    End With
                                Next
                            Else
                                .O2OEcom_Has_Options = "N"
                            End If

                            ' The remaining scalar fields are copied after the child rows are
                            ' written. Any CInt among them that fails on non-numeric text throws
                            ' after the attribute and option rows already exist.
                            .O2OEcom_Minimum = CInt(api_get_product_data.minimum)
                            .O2OEcom_UPC = api_get_product_data.upc
                            .O2OEcom_EAN = api_get_product_data.ean
                            .O2OEcom_JAN = api_get_product_data.jan
                            .O2OEcom_ISBN = api_get_product_data.isbn
                            .O2OEcom_MPN = api_get_product_data.mpn
                            .O2OEcom_Location = api_get_product_data.location
                            .O2OEcom_Stock_Status = api_get_product_data.stock_status
                            ' The manufacturer ID is copied only when present, just like the
                            ' optional text fields above.
                            If Not api_get_product_data.manufacturer_id Is Nothing Then
                                .O2OEcom_Manufacturer_ID = api_get_product_data.manufacturer_id
                            End If
                            .O2OEcom_Tax_Class_ID = CInt(api_get_product_data.tax_class_id)
                            ' IsDate guards each date. Empty text or a value that cannot be
                            ' parsed, such as a zero date "0000-00-00", skips the assignment and
                            ' leaves the property default.
                            If IsDate(api_get_product_data.date_available) Then
                                .O2OEcom_Date_Available = Convert.ToDateTime(api_get_product_data.date_available)
                            End If
                            .O2OEcom_Weight = api_get_product_data.weight
                            .O2OEcom_Weight_Class_ID = CInt(api_get_product_data.weight_class_id)
                            .O2OEcom_Length = api_get_product_data.length
                            .O2OEcom_Width = api_get_product_data.width
                            .O2OEcom_Height = api_get_product_data.height
                            .O2OEcom_Length_Class_ID = CInt(api_get_product_data.length_class_id)
                            .O2OEcom_Subtract = CInt(api_get_product_data.subtract)
                            ' Convert.ToInt32 rounds like CInt, to the nearest even integer for .5
                            ' values, and throws on non-numeric text.
                            .O2OEcom_Sort_Order = Convert.ToInt32(api_get_product_data.sort_order)
                            .O2OEcom_Status = CInt(api_get_product_data.status)
                            If IsDate(api_get_product_data.date_added) Then
                                .O2OEcom_Date_Added = Convert.ToDateTime(api_get_product_data.date_added)
                            End If
                            If IsDate(api_get_product_data.date_modified) Then
                                .O2OEcom_Date_Modified = Convert.ToDateTime(api_get_product_data.date_modified)
                            End If
                            .O2OEcom_Viewed = CInt(api_get_product_data.viewed)
                            .O2OEcom_Weight_Class = api_get_product_data.weight_class
                            .O2OEcom_Length_Class = api_get_product_data.length_class
                            ' In Visual Basic, = treats Nothing and "" as equal, so both a missing
                            ' and an empty reward skip CInt and leave the default. The same
                            ' applies to points below.
                            If Not api_get_product_data.reward = String.Empty Then
                                .O2OEcom_Reward = CInt(api_get_product_data.reward)
                            End If
                            If Not api_get_product_data.points = String.Empty Then
                                .O2OEcom_Points = CInt(api_get_product_data.points)
                            End If
                            .O2OEcom_Keyword = api_get_product_data.keyword
                            .O2OEcom_Shipping = CInt(api_get_product_data.shipping)

                            ' Categories arrive as a dictionary of lists. They are flattened, and
                            ' each category is written as its own row only when the category
                            ' dictionary is present.
                            Dim api_product_category_list As New List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Category)
                            If Not api_get_product_data.category Is Nothing Then
                                For Each api_product_category As KeyValuePair(Of String, List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Category)) In api_get_product_data.category
                                    For Each api_get_product_category As SmartO2OEcom_ProductsAPI_GetProducts_Products_Category In api_product_category.Value
                                        api_product_category_list.Add(api_get_product_category)
                                    Next
                                Next

                                For Each api_get_product_category As SmartO2OEcom_ProductsAPI_GetProducts_Products_Category In api_product_category_list
                                    ' Category rows are written before the product row, just like
                                    ' attributes and options. The product ID is sent as text,
                                    ' while the sort order and language ID are sent as they arrive
                                    ' from the API.
                                    Dim cmd As New SqlClient.SqlCommand("pfims51310AcO2OEcomProductCategoryAddNewUpdateExists", conn) With {
                                    .CommandType = CommandType.StoredProcedure,
                                    .CommandTimeout = 600
                                }
                                    With cmd.Parameters
                                        .AddWithValue("AcO2OEcomProductCategoryID", Guid.NewGuid.ToString)
                                        .AddWithValue("AcO2OEcomStoreID", o2oecom_product_download.AcO2OEcomStoreID)
                                        .AddWithValue("AcCompanyID", o2oecom_product_download.AcCompanyID)
                                        .AddWithValue("O2OEcom_Product_ID", o2oecom_product_download.O2OEcom_ID.ToString)
                                        .AddWithValue("O2OEcom_Category_ID", api_get_product_category.category_id.ToString)
                                        .AddWithValue("O2OEcom_Category_Name", api_get_product_category.name)
                                        .AddWithValue("O2OEcom_Category_Description", api_get_product_category.description)
                                        .AddWithValue("O2OEcom_Category_Sort_Order", api_get_product_category.sort_order)
                                        .AddWithValue("O2OEcom_Category_Meta_Description", api_get_product_category.meta_description)
                                        .AddWithValue("O2OEcom_Category_Meta_Keyword", api_get_product_category.meta_keyword)
                                        .AddWithValue("O2OEcom_Category_Language_ID", api_get_product_category.language_id)
                                        .AddWithValue("UserID", "SMART")
                                        cmd.ExecuteNonQuery()
                                    End With
                                Next
                            End If

                            ' Quantity and currency ID go through CInt, while the code, value and
                            ' dimension fields above are assigned as delivered.
                            .O2OEcom_Quantity = CInt(api_get_product_data.quantity)
                            .O2OEcom_Currency_ID = CInt(api_get_product_data.currency_id)
                            .O2OEcom_Currency_Code = api_get_product_data.currency_code
                            .O2OEcom_Currency_Value = api_get_product_data.currency_value
                            ' Created and edited audit fields are set identically.
                            ' DoO2OProductSaveToDatabase passes only EditBy, as AcUserID.
                            .CreateBy = "SMART"
                            .CreateDate = Now
                            .EditBy = .CreateBy
                            .EditDate = .CreateDate
                            .Stamp = 0

                            ' The product row is written last, after all of its attribute, option
                            ' and category rows.
                            DoO2OProductSaveToDatabase(o2oecom_product_download, conn)
                        End With
                    Next
                Next
            Else
                ' Only a False result from GetProductsByPage records the store here. Exceptions
                ' thrown during the download are not caught and are not listed.
                strb_no_downloaded_products.AppendLine(dr("AcO2OEcomStoreID").ToString)
            End If

            ' The counter advances before the per-store steps below. Those steps still use dr and
            ' o2oecom_store, which were captured at the top of this pass.
            i += 1

            ' SKU matching runs once per store, after that store's products are saved, whether or
            ' not the download succeeded. It therefore also works on products saved by earlier
            ' runs.
            If dr("IsMatchWithStockID").ToString = "Y" Then
                'Update StockID via SKU Matching
                Dim cmd As New SqlClient.SqlCommand("pfO2OEcomProductSKUMatchStock", conn) With {
                   .CommandType = CommandType.StoredProcedure,
                   .CommandTimeout = 600
               }
                With cmd.Parameters
                    .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                    .AddWithValue("AcO2OEcomStoreID", o2oecom_store.AcO2OEcomStoreID)
                    cmd.ExecuteNonQuery()
                End With
            End If

            ' Barcode matching is independent of SKU matching. When both flags are "Y", it runs
            ' after the SKU procedure.
            If dr("IsMatchWithBarcode").ToString = "Y" Then
                'Update StockID via Barcode Matching
                Dim cmd As New SqlClient.SqlCommand("pfO2OEcomProductSKUMatchBarcode", conn) With {
                   .CommandType = CommandType.StoredProcedure,
                   .CommandTimeout = 600
               }
                With cmd.Parameters
                    .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                    .AddWithValue("AcO2OEcomStoreID", o2oecom_store.AcO2OEcomStoreID)
                    cmd.ExecuteNonQuery()
                End With
            End If

            ' Options and then manufacturers are fetched for every qualifying store regardless of
            ' the product download result. paramConnection is the same connection object as conn.
            DoGetO2OEcomProductOptions(o2oecom_store, dr("AcCompanyID").ToString, paramConnection)
            DoGetO2OEcomManufacturer(o2oecom_store, dr("AcCompanyID").ToString, paramConnection)
        Loop
        ' Each failed store ID ends with a line break from AppendLine, so two failures produce two
        ' lines.
        Return strb_no_downloaded_products.ToString
    End Function

    ''' <summary>
    ''' Writes one downloaded product through a single stored procedure call, passing each product
    ''' field as a named parameter. The connection must be open, and any SQL error propagates to the
    ''' caller.
    ''' </summary>
    Public Sub DoO2OProductSaveToDatabase(ByVal paramProduct As AcO2OEcomProductM, ByVal paramConnection As SqlClient.SqlConnection)
        Dim cmd As New SqlClient.SqlCommand("pfO2OEcomProductAddNewUpdateExists", paramConnection) With {
                .CommandType = CommandType.StoredProcedure,
                .CommandTimeout = 600
            }
        With cmd.Parameters
            .AddWithValue("AcO2OEcomStoreID", paramProduct.AcO2OEcomStoreID)
            .AddWithValue("AcCompanyID", paramProduct.AcCompanyID)
            .AddWithValue("AcStockID", paramProduct.AcStockID)
            .AddWithValue("AcStockUOMID", paramProduct.AcStockUOMID)
            ' The remote product ID is sent as text, the same way the attribute, option and
            ' category calls send it, so all of them refer to the product with the same string.
            .AddWithValue("O2OEcom_ID", paramProduct.O2OEcom_ID.ToString)
            .AddWithValue("O2OEcom_SEO_H1", paramProduct.O2OEcom_SEO_H1)  'ADD SEO 
            .AddWithValue("O2OEcom_Manufacturer", paramProduct.O2OEcom_Manufacturer)
            .AddWithValue("O2OEcom_SKU", paramProduct.O2OEcom_SKU)
            .AddWithValue("O2OEcom_Model", paramProduct.O2OEcom_Model)
            .AddWithValue("O2OEcom_Image", paramProduct.O2OEcom_Image)
            .AddWithValue("O2OEcom_Price", paramProduct.O2OEcom_Price)
            .AddWithValue("O2OEcom_Price_Formatted", paramProduct.O2OEcom_Price_Formatted)
            .AddWithValue("O2OEcom_Tax_Value", paramProduct.O2OEcom_Tax_Value)
            .AddWithValue("O2OEcom_Rating", paramProduct.O2OEcom_Rating)

            ' The "Y" or "N" flag set by the caller from the options count.
            .AddWithValue("O2OEcom_Has_Options", paramProduct.O2OEcom_Has_Options)

            ' The language ID comes from the single description chosen in the download loop and is
            ' sent as text.
            .AddWithValue("O2OEcom_Language_ID", paramProduct.O2OEcom_Language_ID.ToString)
            .AddWithValue("O2OEcom_Name", paramProduct.O2OEcom_Name)
            .AddWithValue("O2OEcom_Description", paramProduct.O2OEcom_Description)

            .AddWithValue("O2OEcom_Meta_Description", paramProduct.O2OEcom_Meta_Description)
            .AddWithValue("O2OEcom_Meta_Keyword", paramProduct.O2OEcom_Meta_Keyword)
            .AddWithValue("O2OEcom_Tag", paramProduct.O2OEcom_Tag)

            .AddWithValue("O2OEcom_Minimum", paramProduct.O2OEcom_Minimum)
            .AddWithValue("O2OEcom_UPC", paramProduct.O2OEcom_UPC)
            .AddWithValue("O2OEcom_EAN", paramProduct.O2OEcom_EAN)
            .AddWithValue("O2OEcom_JAN", paramProduct.O2OEcom_JAN)
            .AddWithValue("O2OEcom_ISBN", paramProduct.O2OEcom_ISBN)
            .AddWithValue("O2OEcom_MPN", paramProduct.O2OEcom_MPN)
            .AddWithValue("O2OEcom_Location", paramProduct.O2OEcom_Location)
            .AddWithValue("O2OEcom_Stock_Status", paramProduct.O2OEcom_Stock_Status)
            .AddWithValue("O2OEcom_Manufacturer_ID", paramProduct.O2OEcom_Manufacturer_ID)
            .AddWithValue("O2OEcom_Tax_Class_ID", paramProduct.O2OEcom_Tax_Class_ID)
            ' Each date carries whatever the caller set. If IsDate rejected the API text, this is
            ' the property default.
            .AddWithValue("O2OEcom_Date_Available", paramProduct.O2OEcom_Date_Available)
            .AddWithValue("O2OEcom_Weight", paramProduct.O2OEcom_Weight)
            .AddWithValue("O2OEcom_Weight_Class_ID", paramProduct.O2OEcom_Weight_Class_ID)

            .AddWithValue("O2OEcom_Length", paramProduct.O2OEcom_Length)
            .AddWithValue("O2OEcom_Width", paramProduct.O2OEcom_Width)
            .AddWithValue("O2OEcom_Height", paramProduct.O2OEcom_Height)
            .AddWithValue("O2OEcom_Length_Class_ID", paramProduct.O2OEcom_Length_Class_ID)

            .AddWithValue("O2OEcom_Subtract", paramProduct.O2OEcom_Subtract)
            .AddWithValue("O2OEcom_Sort_Order", paramProduct.O2OEcom_Sort_Order)
            .AddWithValue("O2OEcom_Status", paramProduct.O2OEcom_Status)
            .AddWithValue("O2OEcom_Date_Added", paramProduct.O2OEcom_Date_Added)
            .AddWithValue("O2OEcom_Date_Modified", paramProduct.O2OEcom_Date_Modified)
            .AddWithValue("O2OEcom_Viewed", paramProduct.O2OEcom_Viewed)

            .AddWithValue("O2OEcom_Weight_Class", paramProduct.O2OEcom_Weight_Class)
            .AddWithValue("O2OEcom_Length_Class", paramProduct.O2OEcom_Length_Class)
            ' Reward and points are the default when the API sent Nothing or an empty string.
            .AddWithValue("O2OEcom_Reward", paramProduct.O2OEcom_Reward)
            .AddWithValue("O2OEcom_Points", paramProduct.O2OEcom_Points)
            .AddWithValue("O2OEcom_Keyword", paramProduct.O2OEcom_Keyword)
            .AddWithValue("O2OEcom_Shipping", paramProduct.O2OEcom_Shipping)

            .AddWithValue("O2OEcom_Quantity", paramProduct.O2OEcom_Quantity)
            .AddWithValue("O2OEcom_Currency_ID", paramProduct.O2OEcom_Currency_ID)
            .AddWithValue("O2OEcom_Currency_Code", paramProduct.O2OEcom_Currency_Code)
            .AddWithValue("O2OEcom_Currency_Value", paramProduct.O2OEcom_Currency_Value)

            ' The procedure receives EditBy as its user. No create date, edit date or Stamp is
            ' sent.
            .AddWithValue("AcUserID", paramProduct.EditBy)
            ' Executes once per product. Nothing here catches exceptions, so a failure stops the
            ' calling download loop.
            cmd.ExecuteNonQuery()
        End With
    End Sub

End Class
