' Downloads the product catalogue of each active CalteVan store flagged for auto-download and
' writes it to SQL Server, then refreshes that store's categories and manufacturers.
' DoProcess_Download_CalteVan_Products drives a loop over the store rows. For each row it builds a
' SmartCalteVanStore and a SmartCalteVanManager and turns every returned product into
' AcCalteVanProductM rows. It may then run the stock and barcode matching procedures, and it
' finishes the row by calling DoGetCategories and DoGetManufacturer. All reads and writes share
' the one SqlConnection passed in, and problems with the data are collected as text lines and
' returned as one string.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class SmartSyncManager
    ''' <summary>
    ''' Walks the qualifying stores in table order and returns the collected error text. An empty
    ''' string means nothing was recorded. No exception is caught here, so a failing API call,
    ''' conversion or stored procedure stops the remaining stores and the collected text is not
    ''' returned.
    ''' </summary>
    Public Function DoProcess_Download_CalteVan_Products(paramConnection As SqlConnection) As String
        Dim MainConnection As SqlConnection = paramConnection
        Dim blnHaveVariant As Boolean = False
        Dim strBuilder As New StringBuilder
        Dim dtbStore As New DataTable
        ' Only stores with IsActive = 'Y', IsAutoDownloadProducts = 'Y' and a non-null
        ' AcCalteVanStoreID are loaded. The matching flags IsMatchWithStockID and
        ' IsMatchWithBarcode, and AcCompanyID, are read from these same rows later.
        Using adp As New SqlDataAdapter("SELECT * FROM AcCalteVanStore WHERE IsActive = 'Y' AND AcCalteVanStoreID IS NOT NULL AND IsAutoDownloadProducts = 'Y'", MainConnection)
            adp.Fill(dtbStore)
            ' Lets the Windows Forms message loop handle pending events after the possibly slow
            ' fill, so the UI stays responsive.
            Application.DoEvents()
        End Using

        Dim j As Integer = 0
        ' Accumulates one line per problem: a product missing its Id or SKU, the ID of a store
        ' whose download failed, and any JSON result text the manager hands back.
        Dim ErrorDescription As New StringBuilder
        While j < dtbStore.Rows.Count
            ' The With target is fixed when the block is entered, so .Item below still reads this
            ' store's row after j is incremented.
            With dtbStore.Rows(j)
                Dim Mystore As New SmartCalteVanStore(dtbStore.Rows(j))
                Dim _SG_Manager As New SmartCalteVanManager(Mystore)
                Dim result_GetProduct As New List(Of SmartCalteVan_ProductAPI_GetProducts)
                Dim sg_ErrorStatus As String = String.Empty
                Dim sg_SuccessStatus As String = String.Empty
                Dim sg_JsonResultString As String = String.Empty
                ' Product data is read only when GetProducts returns True. The result list can
                ' hold several responses, and each one carries its own Data collection of
                ' products.
                If _SG_Manager.GetProducts(result_GetProduct, sg_ErrorStatus, sg_SuccessStatus, sg_JsonResultString) = True Then
                    For Each rst In result_GetProduct
                        For Each _MainProduct In rst.Data
                            ' One object per product. When the product has option values it is
                            ' reused, and changed, for each of its variant rows.
                            Dim newMaster As New AcCalteVanProductM
                            With newMaster
                                'BUFFERED
                                blnHaveVariant = False

                                ' A fresh key per product. The variant loop replaces it again
                                ' before every variant save, so no two saved rows share a key.
                                .AcCalteVanProductMID = Guid.NewGuid.ToString
                                .AcCalteVanStoreID = Mystore.AcCalteVanStoreID
                                .AcCompanyID = dtbStore.Rows(j)("AcCompanyID").ToString()
                                .AcStockID = String.Empty
                                .AcStockUOMID = String.Empty

                                'CALTEVAN FIELDS
                                If _MainProduct.Id IsNot Nothing Then .SG_ID = _MainProduct.Id Else ErrorDescription.AppendLine(_MainProduct.SKUModel)
                                If _MainProduct.Manufacturer IsNot Nothing Then .SG_Manufacturer = _MainProduct.Manufacturer
                                If _MainProduct.SKUModel IsNot Nothing Then .SG_SKU_Model = _MainProduct.SKUModel Else ErrorDescription.AppendLine(_MainProduct.Id)
                                ' Both the product price and the selling price start from
                                ' Selling_Price. Product_Price is kept separately as the original
                                ' price. Variant rows later replace SG_Product_Price with a price
                                ' adjusted for that variant.
                                .SG_Product_Price = Convert.ToDecimal(_MainProduct.Selling_Price)
                                .SG_Selling_Price = Convert.ToDecimal(_MainProduct.Selling_Price)
                                .SG_Original_Product_Price = Convert.ToDecimal(_MainProduct.Product_Price)
                                .SG_GST_Status = _MainProduct.GST_Status
                                .SG_Tax_Class_Id = _MainProduct.Tax_Class_Id
                                If _MainProduct.Tax_Class_Name IsNot Nothing Then .SG_Tax_Class_Name = _MainProduct.Tax_Class_Name
                                .SG_Quantity = Convert.ToInt32(_MainProduct.Quantity)
                                .SG_Subtract = Convert.ToInt32(_MainProduct.Subtract)
                                .SG_Status = Convert.ToInt32(_MainProduct.Status)
                                ' An unparseable or missing Date_Added falls back to the current
                                ' time. Date_Modified in turn falls back to whatever Date_Added
                                ' resolved to, so both dates are always set.
                                If IsDate(_MainProduct.Date_Added) Then .SG_Date_Added = Convert.ToDateTime(_MainProduct.Date_Added) Else .SG_Date_Added = Date.Now
                                If IsDate(_MainProduct.Date_Modified) Then .SG_Date_Modified = Convert.ToDateTime(_MainProduct.Date_Modified) Else .SG_Date_Modified = .SG_Date_Added
                                If _MainProduct.Weight_Class IsNot Nothing Then .SG_Weight_Class = _MainProduct.Weight_Class
                                If _MainProduct.Length_Class IsNot Nothing Then .SG_Length_Class = _MainProduct.Length_Class
                                .SG_Weight = Convert.ToDecimal(_MainProduct.Weight)
                                .SG_Length = Convert.ToDecimal(_MainProduct.Length)
                                .SG_Width = Convert.ToDecimal(_MainProduct.Width)
                                .SG_Height = Convert.ToDecimal(_MainProduct.Height)
                                If _MainProduct.SEO_Keyword IsNot Nothing Then .SG_SEO_Keyword = _MainProduct.SEO_Keyword
                                If _MainProduct.Main_Image IsNot Nothing Then .SG_Main_Image = _MainProduct.Main_Image
                                ' Only the first eight images are stored, in order, in slots
                                ' SG_Image_1 to SG_Image_8. With ten images, for example, the
                                ' counter runs to 10 but images 9 and 10 match no branch and are
                                ' dropped.
                                Dim imageCounter As Integer = 1
                                For Each strImage In _MainProduct.Product_Images
                                    If imageCounter = 1 Then
                                        .SG_Image_1 = strImage
                                    ElseIf imageCounter = 2 Then
                                        .SG_Image_2 = strImage
                                    ElseIf imageCounter = 3 Then
                                        .SG_Image_3 = strImage
                                    ElseIf imageCounter = 4 Then
                                        .SG_Image_4 = strImage
                                    ElseIf imageCounter = 5 Then
                                        .SG_Image_5 = strImage
                                    ElseIf imageCounter = 6 Then
                                        .SG_Image_6 = strImage
                                    ElseIf imageCounter = 7 Then
                                        .SG_Image_7 = strImage
                                    ElseIf imageCounter = 8 Then
                                        .SG_Image_8 = strImage
                                    End If
                                    imageCounter += 1
                                Next
                                .SG_PreOrder = Convert.ToInt32(_MainProduct.PreOrder)
                                .SG_Minimum = Convert.ToInt32(_MainProduct.Minimum)
                                .SG_Maximum = Convert.ToInt32(_MainProduct.Maximum)
                                .SG_Free_Shipping = Convert.ToInt32(_MainProduct.Free_Shipping)
                                If _MainProduct.Stock_Status IsNot Nothing Then .SG_Stock_Status = _MainProduct.Stock_Status
                                .SG_Cost = Convert.ToDecimal(_MainProduct.Cost)
                                .SG_Required_Shipping = Convert.ToInt32(_MainProduct.Required_Shipping)


                                ' Exit For keeps only the first description, whatever its
                                ' language. An empty list leaves every description field,
                                ' including the language ID, at its default.
                                For Each _Description In _MainProduct.Product_Description
                                    .SG_Product_Language_Id = Convert.ToInt32(_Description.Language_Id)
                                    If _Description.Name IsNot Nothing Then .SG_Product_Name = _Description.Name
                                    .SG_Product_Description = _Description.Description
                                    If _Description.Meta_Description IsNot Nothing Then .SG_Product_Meta_Description = _Description.Meta_Description
                                    If _Description.Meta_Keyword IsNot Nothing Then .SG_Product_Meta_Keyword = _Description.Meta_Keyword
                                    If _Description.Tag IsNot Nothing Then .SG_Product_Tag = _Description.Tag
                                    If _Description.Page_Title IsNot Nothing Then .SG_Product_Page_Title = _Description.Page_Title
                                    If _Description.Highlight IsNot Nothing Then .SG_Product_Highlight = _Description.Highlight
                                    If _Description.WhatBox IsNot Nothing Then .SG_Product_WhatBox = _Description.WhatBox
                                    Exit For
                                Next

                                ' As with descriptions, only the first category is kept on the
                                ' product row. Any further categories are ignored here.
                                For Each _Category In _MainProduct.Category
                                    .SG_Category_ID = _Category.Category_Id
                                    .SG_Category_Name = _Category.Name
                                    Exit For
                                Next
                                Dim variantIndex As Integer = 0
                                Dim lineSequence As New StringBuilder
                                ' Options are not combined into a cross product. Each option value
                                ' becomes one row carrying its own option's fields. For example,
                                ' an option with 2 values and another with 3 values produce 5
                                ' rows, not 6.
                                For Each _Option In _MainProduct.Options
                                    .SG_Option_ID = _Option.Option_Id
                                    .SG_Option_Product_Option_ID = _Option.Product_Option_Id
                                    .SG_Option_Name = _Option.Name
                                    .SG_Option_Type = _Option.Type
                                    .SG_Option_Required = _Option.Required
                                    For Each _value In _Option.Option_Value
                                        ' Set only when an option actually has a value. Options
                                        ' whose value list is empty leave the product on the
                                        ' single-row path below, with the last option's fields
                                        ' still on it.
                                        blnHaveVariant = True

                                        ' Each variant gets a new key before it is saved, because
                                        ' the same object is saved repeatedly and each row needs
                                        ' its own key.
                                        .AcCalteVanProductMID = Guid.NewGuid.ToString
                                        .SG_Variant_Radio = _value.Name
                                        .SG_Variant_SKU = _value.Option_SKU
                                        .SG_Variant_Price_Prefix = _value.Price_Prefix
                                        .SG_Variant_Price = Convert.ToDecimal(_value.Price)
                                        ' The variant price is applied to the selling price by its
                                        ' prefix. With Selling_Price 100 and Price 15, a "-"
                                        ' prefix gives 85. Any other prefix, including "+" or an
                                        ' empty one, gives 115.
                                        If .SG_Variant_Price_Prefix = "-" Then
                                            .SG_Product_Price = Convert.ToDecimal(_MainProduct.Selling_Price) - Convert.ToDecimal(_value.Price)
                                        Else
                                            .SG_Product_Price = Convert.ToDecimal(_MainProduct.Selling_Price) + Convert.ToDecimal(_value.Price)
                                        End If
                                        .SG_Variant_Product_Option_Value_ID = _value.Product_Option_Value_Id
                                        .SG_Variant_Option_Value_ID = _value.Option_value_Id
                                        .SG_Variant_Quantity = Convert.ToInt32(_value.Quantity)
                                        ' For a variant row, the row quantity is the variant's own
                                        ' quantity rather than the product total.
                                        .SG_Quantity = .SG_Variant_Quantity
                                        .SG_Variant_Subtract = _value.Subtract
                                        .SG_Variant_Weight = Convert.ToDecimal(_value.Weight)

                                        ' The audit fields must be set here, because this save
                                        ' runs inside the loop, before the audit block after the
                                        ' loop has been reached.
                                        .SG_JsonResult = String.Empty
                                        .CreateBy = "SMART"
                                        .CreateDate = Now
                                        .EditBy = .CreateBy
                                        .EditDate = .CreateDate
                                        .Stamp = 0

                                        lineSequence.Append("'" + .SG_Variant_Product_Option_Value_ID + "'")
                                        lineSequence.Append(",")

                                        ' The same newMaster object is saved once per option value
                                        ' and changed in place between saves. Every variant row
                                        ' therefore shares the master fields, with its own
                                        ' AcCalteVanProductMID and the current option and value
                                        ' fields.
                                        DoProductSaveToDatabase(newMaster, MainConnection)
                                    Next
                                Next
                                ' These audit values serve the single-row save below. When
                                ' variants exist they only overwrite the object after all its rows
                                ' have been saved.
                                .SG_JsonResult = String.Empty
                                .CreateBy = "SMART"
                                .CreateDate = Now
                                .EditBy = .CreateBy
                                .EditDate = .CreateDate
                                .Stamp = 0
                            End With

                            ' A product with no option values at all is saved once, as a plain row
                            ' keyed by the GUID set at the start.
                            If blnHaveVariant = False Then DoProductSaveToDatabase(newMaster, MainConnection)
                        Next
                    Next
                Else
                    ' A failed product download records the store's ID. Matching, categories and
                    ' manufacturers still run for this store.
                    ErrorDescription.AppendLine(dtbStore.Rows(j)("AcCalteVanStoreID").ToString())
                End If

                ' The JSON text is appended whether GetProducts succeeded or failed, whenever the
                ' manager filled it.
                If sg_JsonResultString.Length > 0 Then
                    ErrorDescription.AppendLine(sg_JsonResultString.ToString())
                End If

                ' The counter advances before the matching steps, so they read the current row as
                ' Rows(j - 1). The .Item calls read it through the With target.
                j += 1

                ' The optional stock matching runs after every product of the store has been
                ' saved. CommandTimeout is in seconds, so 10 * 60 allows ten minutes.
                ' ExecuteNonQuery needs the connection to be open already.
                If .Item("IsMatchWithStockID").ToString() = "Y" Then
                    Dim commandSPFunc As New SqlCommand("pfMarketplaceCalteVanProductMatchStock", MainConnection)
                    With commandSPFunc
                        .CommandType = CommandType.StoredProcedure
                        .CommandTimeout = 10 * 60
                        With .Parameters
                            .AddWithValue("AcCompanyID", dtbStore.Rows(j - 1)("AcCompanyID").ToString())
                            .AddWithValue("AcCalteVanStoreID", Mystore.AcCalteVanStoreID)
                        End With
                        .ExecuteNonQuery()
                    End With
                End If

                ' The barcode matching is independent of the stock matching. When both flags are
                ' 'Y', it runs second.
                If .Item("IsMatchWithBarcode").ToString() = "Y" Then
                    Dim commandSPFunc As New SqlCommand("pfMarketplaceCalteVanProductMatchBarcode", MainConnection)
                    With commandSPFunc
                        .CommandType = CommandType.StoredProcedure
                        .CommandTimeout = 10 * 60
                        With .Parameters
                            .AddWithValue("AcCompanyID", dtbStore.Rows(j - 1)("AcCompanyID").ToString())
                            .AddWithValue("AcCalteVanStoreID", Mystore.AcCalteVanStoreID)
                        End With
                        .ExecuteNonQuery()
                    End With
                End If

                ' Categories and manufacturers are refreshed for every store row, even when the
                ' product download failed. Their errors are not added to the returned text.
                DoGetCategories(Mystore, .Item("AcCompanyID").ToString(), MainConnection)
                DoGetManufacturer(Mystore, .Item("AcCompanyID").ToString(), MainConnection)
            End With
        End While
        Return ErrorDescription.ToString
    End Function
    ''' <summary>
    ''' Saves the store's category tree, parent before child, to a depth of five levels: the top
    ''' level plus four nested levels. Children below the fifth level are not visited. Nothing is
    ''' recorded when GetCategories returns False.
    ''' </summary>
    Private Sub DoGetCategories(paramSG_Store As SmartCalteVanStore, paramCompanyID As String, paramConnection As SqlConnection)
        Dim myStore As SmartCalteVanStore = paramSG_Store
        Dim _SG_Manager As New SmartCalteVanManager(myStore)
        Dim result_GetProduct As New SmartCalteVan_CategoriesAPI_GetCategories
        Dim sg_ErrorStatus As String = String.Empty
        Dim sg_SuccessStatus As String = String.Empty
        If _SG_Manager.GetCategories(result_GetProduct, sg_ErrorStatus, sg_SuccessStatus) = True Then
            With result_GetProduct.data
                For Each _value In .categories
                    Dim newCategory As New SmartCalteVanProductCategory
                    With newCategory
                        ' Every category row gets a fresh GUID. This key is not among the
                        ' parameters DoCategorySaveToDatabase sends.
                        .AcCalteVanProductCategoryID = Guid.NewGuid.ToString
                        .AcCalteVanStoreID = myStore.AcCalteVanStoreID
                        .AcCompanyID = paramCompanyID
                        .SG_Category_ID = _value.category_id
                        .SG_Category_Name = _value.name
                        .SG_Category_Description = _value.description
                        .SG_Category_Sort_Order = _value.sort_order
                        .SG_Category_Meta_Description = _value.meta_description
                        .SG_Category_Meta_Keyword = _value.meta_keyword
                        .SG_Category_Language_ID = _value.language_id
                        .SG_Category_Image = _value.image
                    End With
                    ' The parent is saved before its children are walked, so each level reaches
                    ' the database in top-down order.
                    DoCategorySaveToDatabase(newCategory, paramConnection)

                    ' Each level's children sit in a nested wrapper and are read through
                    ' .categories.categories. The four nested loops repeat the same field mapping
                    ' at each depth.
                    For Each _c1 In _value.categories.categories
                        newCategory = New SmartCalteVanProductCategory
                        With newCategory
                            .AcCalteVanProductCategoryID = Guid.NewGuid.ToString
                            .AcCalteVanStoreID = myStore.AcCalteVanStoreID
                            .AcCompanyID = paramCompanyID
                            .SG_Category_ID = _c1.category_id
                            .SG_Category_Name = _c1.name
                            .SG_Category_Description = _c1.description
                            .SG_Category_Sort_Order = _c1.sort_order
                            .SG_Category_Meta_Description = _c1.meta_description
                            .SG_Category_Meta_Keyword = _c1.meta_keyword
                            .SG_Category_Language_ID = _c1.language_id
                            .SG_Category_Image = _c1.image
                        End With
                        DoCategorySaveToDatabase(newCategory, paramConnection)
                        For Each _c2 In _c1.categories.categories
                            newCategory = New SmartCalteVanProductCategory
                            With newCategory
                                .AcCalteVanProductCategoryID = Guid.NewGuid.ToString
                                .AcCalteVanStoreID = myStore.AcCalteVanStoreID
                                .AcCompanyID = paramCompanyID
                                .SG_Category_ID = _c2.category_id
                                .SG_Category_Name = _c2.name
                                .SG_Category_Description = _c2.description
                                .SG_Category_Sort_Order = _c2.sort_order
                                .SG_Category_Meta_Description = _c2.meta_description
                                .SG_Category_Meta_Keyword = _c2.meta_keyword
                                .SG_Category_Language_ID = _c2.language_id
                                .SG_Category_Image = _c2.image
                            End With
                            DoCategorySaveToDatabase(newCategory, paramConnection)
                            For Each _c3 In _c2.categories.categories
                                newCategory = New SmartCalteVanProductCategory
                                With newCategory
                                    .AcCalteVanProductCategoryID = Guid.NewGuid.ToString
                                    .AcCalteVanStoreID = myStore.AcCalteVanStoreID
                                    .AcCompanyID = paramCompanyID
                                    .SG_Category_ID = _c3.category_id
                                    .SG_Category_Name = _c3.name
                                    .SG_Category_Description = _c3.description
                                    .SG_Category_Sort_Order = _c3.sort_order
                                    .SG_Category_Meta_Description = _c3.meta_description
                                    .SG_Category_Meta_Keyword = _c3.meta_keyword
                                    .SG_Category_Language_ID = _c3.language_id
                                    .SG_Category_Image = _c3.image
                                End With
                                DoCategorySaveToDatabase(newCategory, paramConnection)
                                ' This is the deepest level read. Any children of _c4 are not
                                ' visited.
                                For Each _c4 In _c3.categories.categories
                                    newCategory = New SmartCalteVanProductCategory
                                    With newCategory
                                        .AcCalteVanProductCategoryID = Guid.NewGuid.ToString
                                        .AcCalteVanStoreID = myStore.AcCalteVanStoreID
                                        .AcCompanyID = paramCompanyID
                                        .SG_Category_ID = _c4.category_id
                                        .SG_Category_Name = _c4.name
                                        .SG_Category_Description = _c4.description
                                        .SG_Category_Sort_Order = _c4.sort_order
                                        .SG_Category_Meta_Description = _c4.meta_description
                                        .SG_Category_Meta_Keyword = _c4.meta_keyword
                                        .SG_Category_Language_ID = _c4.language_id
                                        .SG_Category_Image = _c4.image
                                    End With
                                    DoCategorySaveToDatabase(newCategory, paramConnection)
                                Next
                            Next
                        Next
                    Next
                Next
            End With
        End If
    End Sub
    ''' <summary>
    ''' Sends one category to an add-or-update stored procedure with a ten-minute timeout. AcUserID
    ''' is fixed to SMART, the same name product rows use for CreateBy. The connection must already
    ''' be open.
    ''' </summary>
    Private Sub DoCategorySaveToDatabase(paramCategory As SmartCalteVanProductCategory, paramConnection As SqlConnection)
        Dim commandSPFunc As New SqlCommand("pfMarketplaceCalteVanCategoriesAddNewUpdateExists", paramConnection)
        With commandSPFunc
            .CommandType = CommandType.StoredProcedure
            .CommandTimeout = 10 * 60
            With .Parameters
                .AddWithValue("AcCalteVanStoreID", paramCategory.AcCalteVanStoreID)
                .AddWithValue("AcCompanyID", paramCategory.AcCompanyID)
                .AddWithValue("SG_Category_ID", paramCategory.SG_Category_ID)
                .AddWithValue("SG_Category_Name", paramCategory.SG_Category_Name)
                .AddWithValue("SG_Category_Description", paramCategory.SG_Category_Description)
                .AddWithValue("SG_Category_Sort_Order", paramCategory.SG_Category_Sort_Order)
                .AddWithValue("SG_Category_Meta_Description", paramCategory.SG_Category_Meta_Description)
                .AddWithValue("SG_Category_Meta_Keyword", paramCategory.SG_Category_Meta_Keyword)
                .AddWithValue("SG_Category_Language_ID", paramCategory.SG_Category_Language_ID)
                .AddWithValue("SG_Category_Image", paramCategory.SG_Category_Image)

                .AddWithValue("AcUserID", "SMART")
            End With
            .ExecuteNonQuery()
        End With
    End Sub


    ''' <summary>
    ''' Saves each manufacturer from every returned page through its own add-or-update stored
    ''' procedure call, tagged with the store, the company and the user SMART. Nothing is recorded
    ''' when GetManufacturer returns False.
    ''' </summary>
    Private Sub DoGetManufacturer(paramSG_Store As SmartCalteVanStore, paramCompanyID As String, paramConnection As SqlConnection)
        Dim MyStore As SmartCalteVanStore = paramSG_Store
        Dim _SG_Manager As New SmartCalteVanManager(MyStore)
        Dim result_GetProduct As New List(Of SmartCalteVan_ManufacturerAPI_GetManufacturer)
        Dim sg_ErrorStatus As String = String.Empty
        Dim sg_SuccessStatus As String = String.Empty
        If _SG_Manager.GetManufacturer(result_GetProduct, sg_ErrorStatus, sg_SuccessStatus) = True Then
            For Each _value In result_GetProduct
                For Each _data In _value.data
                    ' A new command is built for each manufacturer, so parameters never carry over
                    ' from one row to the next.
                    Dim commandSPFunc As New SqlCommand("pfMarketplaceCalteVanManufacturerAddNewUpdateExists", paramConnection)
                    With commandSPFunc
                        .CommandType = CommandType.StoredProcedure
                        .CommandTimeout = 10 * 60
                        With .Parameters
                            .AddWithValue("AcCalteVanStoreID", MyStore.AcCalteVanStoreID)
                            .AddWithValue("AcCompanyID", paramCompanyID)
                            .AddWithValue("SG_Manufacturer_ID", _data.manufacturer_id)
                            .AddWithValue("SG_Manufacturer_Name", _data.name)
                            .AddWithValue("SG_Manufacturer_Sort_Order", _data.sort_order)
                            .AddWithValue("SG_Manufacturer_Image", _data.image)

                            .AddWithValue("AcUserID", "SMART")
                        End With
                        .ExecuteNonQuery()
                    End With
                Next
            Next
        End If
    End Sub


End Class
