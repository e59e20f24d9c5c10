' Downloads products, categories and manufacturers for each store flagged for automatic download,
' and writes them to SQL Server through stored procedures. DoProcess_Download_CalteVan_Products
' drives the run. For each store it builds one record per product and saves it either once or once
' per option value. It then runs stock and barcode matching if flagged, and finally calls
' DoGetCategories and DoGetManufacturer for the same store. Every database step uses the
' connection the caller passes in, which must already be open because ExecuteNonQuery does not
' open it. The returned text gathers report lines from all stores.
Imports System.Data.SqlClient
Imports System.Text

Partial Public Class SmartSyncManager

#Region "Download Siteearth Products"

    ''' <summary>
    ''' Processes stores one at a time, in the order the query returns them. There is no Try block,
    ''' so an exception from an API call, a conversion or a procedure ends the whole run, and
    ''' earlier saves are not undone here. Returns an empty string when every store's call succeeds,
    ''' every product has both an ID and an SKU model, and no parameter text comes back.
    ''' </summary>
    Public Function DoProcess_Download_CalteVan_Products(ByVal paramConnection As SqlConnection) As String
        Dim mainConnection As SqlConnection = paramConnection


        ' Becomes True once any option value of the current product is saved as its own row. It
        ' decides below whether the plain product row is saved.
        Dim HasVariant As Boolean = False

        'Start Retrieve Api
        Dim myAccCalteVan As New DataTable
        ' Reads only stores that are active, flagged for automatic download and have a non-null
        ' ID. All columns are read because later steps take AcCompanyID, IsMatchWithStockID and
        ' IsMatchWithBarcode from the same row.
        Using da As New SqlDataAdapter("SELECT * FROM AcCalteVanStore WHERE IsActive = 'Y' AND AcCalteVanStoreID IS NOT NULL AND IsAutoDownloadProducts = 'Y'", mainConnection)
            da.Fill(myAccCalteVan)
            ' Lets a Windows Forms host handle pending messages after the fill, so the window
            ' keeps responding.
            Application.DoEvents()
        End Using

        Dim I As Integer = 0

        ' Holds the report text returned to the caller. It is shared across all stores, so lines
        ' from every store end up in one string.
        Dim tmpSG_SKUNoneExists As New StringBuilder
        While I < myAccCalteVan.Rows.Count
            Dim dr As DataRow = myAccCalteVan.Rows(I)

            ' A new store object and manager are built from each row, so every API call below uses
            ' that store's own settings.
            Dim mySG_Store As New SmartCalteVanStore(dr)
            Dim str As New SmartCalteVanManager(mySG_Store)

            Dim myProduct As New List(Of SmartCalteVan_ProductAPI_GetProducts)
            Dim tmpMessage As String = String.Empty
            Dim tmpJsonResult As String = String.Empty
            Dim tmpJsonParam As String = String.Empty

            ' GetProducts fills myProduct with response objects, each holding a Data list of
            ' products. When it returns False, the store ID goes into the report and only the
            ' product pass is skipped; matching, categories and manufacturers still run for the
            ' store.
            If str.GetProducts(myProduct, tmpMessage, tmpJsonResult, tmpJsonParam) = True Then

                For Each fItem_Product As SmartCalteVan_ProductAPI_GetProducts In myProduct
                    For Each fItem_Product_Details As SmartCalteVan_ProductAPI_GetProducts_Product In fItem_Product.Data
                        ' Each product gets a fresh record, so nothing carries over from the
                        ' previous product. Within one product, the same record is reused for
                        ' every variant save.
                        Dim SGProduct As New AcCalteVanProductM
                        With SGProduct
                            ' Reset per product so that an earlier product's variants do not stop
                            ' this product from being saved.
                            HasVariant = False

                            ' Set once per product. Each variant save below takes its own ID.
                            .AcCalteVanProductMID = Guid.NewGuid.ToString
                            .AcCalteVanStoreID = mySG_Store.AcCalteVanStoreID
                            .AcCompanyID = dr("AcCompanyID").ToString
                            .AcStockID = String.Empty
                            .AcStockUOMID = String.Empty

                            ' A product without an ID is still saved, but its SKU model is written
                            ' to the report so the product can be traced.
                            If fItem_Product_Details.Id IsNot Nothing Then .SG_ID = fItem_Product_Details.Id Else tmpSG_SKUNoneExists.AppendLine(fItem_Product_Details.SKUModel)
                            If fItem_Product_Details.Manufacturer IsNot Nothing Then .SG_Manufacturer = fItem_Product_Details.Manufacturer
                            ' Likewise, a missing SKU model puts the product ID into the report.
                            If fItem_Product_Details.SKUModel IsNot Nothing Then .SG_SKU_Model = fItem_Product_Details.SKUModel Else tmpSG_SKUNoneExists.AppendLine(fItem_Product_Details.Id)
                            ' SG_Product_Price starts as the selling price, and variant saves
                            ' overwrite it with the adjusted price. SG_Selling_Price keeps the
                            ' base value, and SG_Original_Product_Price keeps the API's
                            ' Product_Price.
                            .SG_Product_Price = Convert.ToDecimal(fItem_Product_Details.Selling_Price)
                            .SG_Selling_Price = Convert.ToDecimal(fItem_Product_Details.Selling_Price)
                            .SG_Original_Product_Price = Convert.ToDecimal(fItem_Product_Details.Product_Price)
                            .SG_GST_Status = fItem_Product_Details.GST_Status
                            .SG_Tax_Class_Id = fItem_Product_Details.Tax_Class_Id
                            If fItem_Product_Details.Tax_Class_Name IsNot Nothing Then
                                .SG_Tax_Class_Name = fItem_Product_Details.Tax_Class_Name
                            End If
                            .SG_Quantity = Convert.ToInt32(fItem_Product_Details.Quantity)
                            .SG_Subtract = Convert.ToInt32(fItem_Product_Details.Subtract)
                            .SG_Status = Convert.ToInt32(fItem_Product_Details.Status)

                            ' IsDate guards against text that will not parse. A missing or
                            ' unparseable Date_Added falls back to the current local time.
                            If IsDate(fItem_Product_Details.Date_Added) Then
                                .SG_Date_Added = Convert.ToDateTime(fItem_Product_Details.Date_Added)
                            Else
                                .SG_Date_Added = DateTime.Now
                            End If
                            ' When Date_Modified cannot be parsed, it copies Date_Added, so the
                            ' two dates match.
                            If IsDate(fItem_Product_Details.Date_Modified) Then
                                .SG_Date_Modified = Convert.ToDateTime(fItem_Product_Details.Date_Modified)
                            Else
                                .SG_Date_Modified = .SG_Date_Added
                            End If

                            If fItem_Product_Details.Weight_Class IsNot Nothing Then
                                .SG_Weight_Class = fItem_Product_Details.Weight_Class
                            End If
                            If fItem_Product_Details.Length_Class IsNot Nothing Then
                                .SG_Length_Class = fItem_Product_Details.Length_Class
                            End If
                            .SG_Weight = Convert.ToDecimal(fItem_Product_Details.Weight)
                            .SG_Length = Convert.ToDecimal(fItem_Product_Details.Length)
                            .SG_Width = Convert.ToDecimal(fItem_Product_Details.Width)
                            .SG_Height = Convert.ToDecimal(fItem_Product_Details.Height)
                            If fItem_Product_Details.SEO_Keyword IsNot Nothing Then
                                .SG_SEO_Keyword = fItem_Product_Details.SEO_Keyword
                            End If

                            If fItem_Product_Details.Main_Image IsNot Nothing Then
                                .SG_Main_Image = fItem_Product_Details.Main_Image
                            End If

                            ' Images fill eight fixed slots in API order. With 10 images, the 9th
                            ' and 10th are counted but not stored, and with 3 images, slots 4 to 8
                            ' keep whatever the record started with.
                            Dim tmpImageNo As Integer = 1
                            For Each fI As String In fItem_Product_Details.Product_Images

                                If tmpImageNo = 1 Then
                                    .SG_Image_1 = fI
                                ElseIf tmpImageNo = 2 Then
                                    .SG_Image_2 = fI
                                ElseIf tmpImageNo = 3 Then
                                    .SG_Image_3 = fI
                                ElseIf tmpImageNo = 4 Then
                                    .SG_Image_4 = fI
                                ElseIf tmpImageNo = 5 Then
                                    .SG_Image_5 = fI
                                ElseIf tmpImageNo = 6 Then
                                    .SG_Image_6 = fI
                                ElseIf tmpImageNo = 7 Then
                                    .SG_Image_7 = fI
                                ElseIf tmpImageNo = 8 Then
                                    .SG_Image_8 = fI

                                End If

                                tmpImageNo += 1
                            Next

                            .SG_PreOrder = Convert.ToInt32(fItem_Product_Details.PreOrder)
                            .SG_Minimum = Convert.ToInt32(fItem_Product_Details.Minimum)
                            .SG_Maximum = Convert.ToInt32(fItem_Product_Details.Maximum)

                            .SG_Free_Shipping = Convert.ToInt32(fItem_Product_Details.Free_Shipping)
                            If fItem_Product_Details.Stock_Status IsNot Nothing Then
                                .SG_Stock_Status = fItem_Product_Details.Stock_Status
                            End If
                            .SG_Cost = Convert.ToDecimal(fItem_Product_Details.Cost)
                            .SG_Required_Shipping = Convert.ToInt32(fItem_Product_Details.Required_Shipping)

                            ' Only the first description entry is used, because of the Exit For
                            ' below. An empty list leaves every description field unset.
                            For Each fItem_Product_Descriptions As SmartCalteVan_ProductAPI_GetProducts_Product_Description In fItem_Product_Details.Product_Description
                                .SG_Product_Language_Id = Convert.ToInt32(fItem_Product_Descriptions.Language_Id)
                                If fItem_Product_Descriptions.Name IsNot Nothing Then
                                    .SG_Product_Name = fItem_Product_Descriptions.Name
                                End If

                                .SG_Product_Description = fItem_Product_Descriptions.Description
                                If fItem_Product_Descriptions.Meta_Description IsNot Nothing Then
                                    .SG_Product_Meta_Description = fItem_Product_Descriptions.Meta_Description
                                End If
                                If fItem_Product_Descriptions.Meta_Keyword IsNot Nothing Then
                                    .SG_Product_Meta_Keyword = fItem_Product_Descriptions.Meta_Keyword
                                End If
                                If fItem_Product_Descriptions.Tag IsNot Nothing Then
                                    .SG_Product_Tag = fItem_Product_Descriptions.Tag
                                End If
                                If fItem_Product_Descriptions.Page_Title IsNot Nothing Then
                                    .SG_Product_Page_Title = fItem_Product_Descriptions.Page_Title
                                End If
                                If fItem_Product_Descriptions.Highlight IsNot Nothing Then
                                    .SG_Product_Highlight = fItem_Product_Descriptions.Highlight
                                End If
                                If fItem_Product_Descriptions.WhatBox IsNot Nothing Then
                                    .SG_Product_WhatBox = fItem_Product_Descriptions.WhatBox
                                End If
                                Exit For
                            Next

                            'End Product Descriptions
                            For Each fItem_Product_Categories As SmartCalteVan_ProductAPI_GetProducts_Product_Category In fItem_Product_Details.Category
                                ' As with descriptions, only the first category is kept on the
                                ' product record.
                                .SG_Category_ID = fItem_Product_Categories.Category_Id
                                .SG_Category_Name = fItem_Product_Categories.Name
                                Exit For
                            Next

                            Dim tmpOption_Id As Integer = 0
                            Dim myProductOption_IdSKU As New StringBuilder

                            ' The option fields are overwritten for each option, so every variant
                            ' save carries the option its value belongs to.
                            For Each fItem_Product_Variants As SmartCalteVan_ProductAPI_GetProducts_Product_Options In fItem_Product_Details.Options
                                .SG_Option_ID = fItem_Product_Variants.Option_Id
                                .SG_Option_Product_Option_ID = fItem_Product_Variants.Product_Option_Id
                                .SG_Option_Name = fItem_Product_Variants.Name
                                .SG_Option_Type = fItem_Product_Variants.Type
                                .SG_Option_Required = fItem_Product_Variants.Required

                                ' Each option value becomes its own saved row. A product with
                                ' options of 3 and 2 values is saved 5 times, and an option with
                                ' an empty value list adds no rows.
                                For Each fItem_Product_Sub_Variants As SmartCalteVan_ProductAPI_GetProducts_Product_Options_Value In fItem_Product_Variants.Option_Value
                                    HasVariant = True


                                    .AcCalteVanProductMID = Guid.NewGuid.ToString
                                    .SG_Variant_Radio = fItem_Product_Sub_Variants.Name
                                    .SG_Variant_SKU = fItem_Product_Sub_Variants.Option_SKU
                                    .SG_Variant_Price_Prefix = fItem_Product_Sub_Variants.Price_Prefix
                                    .SG_Variant_Price = Convert.ToDecimal(fItem_Product_Sub_Variants.Price)

                                    ' The price is always rebuilt from the product's base selling
                                    ' price, never from the previous variant, so adjustments do
                                    ' not add up. With a selling price of 50, the values "+" 5 and
                                    ' "-" 10 give 55 and 40. Any prefix other than "-", including
                                    ' an empty one, is treated as an addition.
                                    If .SG_Variant_Price_Prefix = "-" Then
                                        .SG_Product_Price = Convert.ToDecimal(fItem_Product_Details.Selling_Price) - Convert.ToDecimal(fItem_Product_Sub_Variants.Price)
                                    Else
                                        .SG_Product_Price = Convert.ToDecimal(fItem_Product_Details.Selling_Price) + Convert.ToDecimal(fItem_Product_Sub_Variants.Price)
                                    End If

                                    .SG_Variant_Product_Option_Value_ID = fItem_Product_Sub_Variants.Product_Option_Value_Id
                                    .SG_Variant_Option_Value_ID = fItem_Product_Sub_Variants.Option_value_Id
                                    .SG_Variant_Quantity = Convert.ToInt32(fItem_Product_Sub_Variants.Quantity)
                                    ' The product-level quantity is replaced by this value's
                                    ' quantity, so each variant row reports its own stock.
                                    .SG_Quantity = .SG_Variant_Quantity
                                    .SG_Variant_Subtract = fItem_Product_Sub_Variants.Subtract
                                    .SG_Variant_Weight = Convert.ToDecimal(fItem_Product_Sub_Variants.Weight)

                                    ' Audit fields are set just before each save, so every variant
                                    ' row gets its own creation time.
                                    .SG_JsonResult = String.Empty
                                    .CreateBy = "SMART"
                                    .CreateDate = Now
                                    .EditBy = .CreateBy
                                    .EditDate = .CreateDate
                                    .Stamp = 0

                                    myProductOption_IdSKU.Append("'" & .SG_Variant_Product_Option_Value_ID & "'")
                                    myProductOption_IdSKU.Append(",")

                                    ' Saves the record as it stands now. Later iterations keep
                                    ' changing the same object, so the save has to happen inside
                                    ' this loop.
                                    DoProductSaveToDatabase(SGProduct, mainConnection)
                                Next
                            Next

                            ' These audit fields matter only for the plain product save below.
                            ' When variants exist, they were already set before each variant save.
                            .SG_JsonResult = String.Empty
                            .CreateBy = "SMART"
                            .CreateDate = Now
                            .EditBy = .CreateBy
                            .EditDate = .CreateDate
                            .Stamp = 0

                        End With

                        ' The plain product row is saved only when no option value was found, so a
                        ' product with variants appears only as its variant rows.
                        If Not HasVariant Then
                            DoProductSaveToDatabase(SGProduct, mainConnection)
                        End If
                    Next
                Next

            Else
                ' Records the ID of a store whose product call failed.
                tmpSG_SKUNoneExists.AppendLine(dr("AcCalteVanStoreID").ToString)
            End If


            ' Any parameter text from the product call is added to the report, whether the call
            ' succeeded or failed.
            If tmpJsonParam.Length > 0 Then
                tmpSG_SKUNoneExists.AppendLine(tmpJsonParam.ToString)
            End If

            ' The index moves on here, but dr still refers to the current store, so the steps
            ' below use the right row.
            I += 1

            ' Stock matching runs only after the store's whole product pass has been saved, and
            ' only when the flag is exactly "Y". The 600-second timeout allows for long runs.
            If dr("IsMatchWithStockID").ToString = "Y" Then
                Dim sqlComm As New SqlCommand("pfMarketplaceCalteVanProductMatchStock", mainConnection)
                With sqlComm
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = 600

                    With .Parameters
                        .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                        .AddWithValue("AcCalteVanStoreID", mySG_Store.AcCalteVanStoreID)
                    End With

                    .ExecuteNonQuery()
                End With
            End If

            ' Barcode matching has its own flag. A store with both flags set runs stock matching
            ' first, then barcode matching.
            If dr("IsMatchWithBarcode").ToString = "Y" Then
                Dim sqlComm As New SqlCommand("pfMarketplaceCalteVanProductMatchBarcode", mainConnection)
                With sqlComm
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = 600

                    With .Parameters
                        .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                        .AddWithValue("AcCalteVanStoreID", mySG_Store.AcCalteVanStoreID)
                    End With

                    .ExecuteNonQuery()
                End With
            End If

            ' Categories and manufacturers are refreshed for every store the query returned,
            ' whether or not its product call succeeded.
            DoGetCategories(mySG_Store, dr("AcCompanyID").ToString, mainConnection)
            DoGetManufacturer(mySG_Store, dr("AcCompanyID").ToString, mainConnection)


        End While

        ' Lines appear in the order stores and products were processed.
        Return tmpSG_SKUNoneExists.ToString
    End Function

    ''' <summary>
    ''' Copies the category tree into the database by walking up to five levels: the top categories
    ''' and four nested levels below them. Each parent is saved before its children, and nodes
    ''' nested deeper than that are not visited. A failed GetCategories call saves nothing and adds
    ''' nothing to the report.
    ''' </summary>
    Private Sub DoGetCategories(ByVal paramSG_Store As SmartCalteVanStore, ByVal paramCompanyID As String, ByVal paramConnection As SqlConnection)
        Dim mySG_Store As SmartCalteVanStore = paramSG_Store
        Dim str As New SmartCalteVanManager(mySG_Store)

        Dim myCategoriesDetails As New SmartCalteVan_CategoriesAPI_GetCategories
        Dim tmpMessage As String = String.Empty
        Dim tmpJsonResult As String = String.Empty

        If str.GetCategories(myCategoriesDetails, tmpMessage, tmpJsonResult) = True Then
            With myCategoriesDetails.data
                ' Each node gets a new record and GUID. The same variable is reassigned at every
                ' level, which works because each record is saved before the next one is built.
                For Each fItem_Data As SmartCalteVan_CategoriesAPI_GetCategories_Categories_Details In .categories
                    Dim SGCategory As New SmartCalteVanProductCategory
                    With SGCategory
                        .AcCalteVanProductCategoryID = Guid.NewGuid.ToString
                        .AcCalteVanStoreID = mySG_Store.AcCalteVanStoreID
                        .AcCompanyID = paramCompanyID

                        .SG_Category_ID = fItem_Data.category_id
                        .SG_Category_Name = fItem_Data.name
                        .SG_Category_Description = fItem_Data.description
                        .SG_Category_Sort_Order = fItem_Data.sort_order
                        .SG_Category_Meta_Description = fItem_Data.meta_description
                        .SG_Category_Meta_Keyword = fItem_Data.meta_keyword
                        .SG_Category_Language_ID = fItem_Data.language_id
                        .SG_Category_Image = fItem_Data.image
                    End With

                    ' No parent ID is sent, so each saved row carries only the category's own
                    ' fields and store and company IDs.
                    DoCategorySaveToDatabase(SGCategory, paramConnection)

                    ' A node's children sit in a nested categories object, whose own categories
                    ' list holds them.
                    For Each fItem_SubCategories As SmartCalteVan_CategoriesAPI_GetCategories_Categories_Details In fItem_Data.categories.categories
                        SGCategory = New SmartCalteVanProductCategory
                        With SGCategory
                            .AcCalteVanProductCategoryID = Guid.NewGuid.ToString
                            .AcCalteVanStoreID = mySG_Store.AcCalteVanStoreID
                            .AcCompanyID = paramCompanyID

                            .SG_Category_ID = fItem_SubCategories.category_id
                            .SG_Category_Name = fItem_SubCategories.name
                            .SG_Category_Description = fItem_SubCategories.description
                            .SG_Category_Sort_Order = fItem_SubCategories.sort_order
                            .SG_Category_Meta_Description = fItem_SubCategories.meta_description
                            .SG_Category_Meta_Keyword = fItem_SubCategories.meta_keyword
                            .SG_Category_Language_ID = fItem_SubCategories.language_id
                            .SG_Category_Image = fItem_SubCategories.image
                        End With


                        DoCategorySaveToDatabase(SGCategory, paramConnection)

                        For Each fItem_SubCategories_2 As SmartCalteVan_CategoriesAPI_GetCategories_Categories_Details In fItem_SubCategories.categories.categories
                            SGCategory = New SmartCalteVanProductCategory
                            With SGCategory
                                .AcCalteVanProductCategoryID = Guid.NewGuid.ToString
                                .AcCalteVanStoreID = mySG_Store.AcCalteVanStoreID
                                .AcCompanyID = paramCompanyID

                                .SG_Category_ID = fItem_SubCategories_2.category_id
                                .SG_Category_Name = fItem_SubCategories_2.name
                                .SG_Category_Description = fItem_SubCategories_2.description
                                .SG_Category_Sort_Order = fItem_SubCategories_2.sort_order
                                .SG_Category_Meta_Description = fItem_SubCategories_2.meta_description
                                .SG_Category_Meta_Keyword = fItem_SubCategories_2.meta_keyword
                                .SG_Category_Language_ID = fItem_SubCategories_2.language_id
                                .SG_Category_Image = fItem_SubCategories_2.image
                            End With


                            DoCategorySaveToDatabase(SGCategory, paramConnection)

                            For Each fItem_SubCategories_3 As SmartCalteVan_CategoriesAPI_GetCategories_Categories_Details In fItem_SubCategories_2.categories.categories
                                SGCategory = New SmartCalteVanProductCategory
                                With SGCategory
                                    .AcCalteVanProductCategoryID = Guid.NewGuid.ToString
                                    .AcCalteVanStoreID = mySG_Store.AcCalteVanStoreID
                                    .AcCompanyID = paramCompanyID

                                    .SG_Category_ID = fItem_SubCategories_3.category_id
                                    .SG_Category_Name = fItem_SubCategories_3.name
                                    .SG_Category_Description = fItem_SubCategories_3.description
                                    .SG_Category_Sort_Order = fItem_SubCategories_3.sort_order
                                    .SG_Category_Meta_Description = fItem_SubCategories_3.meta_description
                                    .SG_Category_Meta_Keyword = fItem_SubCategories_3.meta_keyword
                                    .SG_Category_Language_ID = fItem_SubCategories_3.language_id
                                    .SG_Category_Image = fItem_SubCategories_3.image
                                End With


                                DoCategorySaveToDatabase(SGCategory, paramConnection)

                                ' This is the fifth and deepest level walked; children of these
                                ' nodes are ignored.
                                For Each fItem_SubCategories_4 As SmartCalteVan_CategoriesAPI_GetCategories_Categories_Details In fItem_SubCategories_3.categories.categories
                                    SGCategory = New SmartCalteVanProductCategory
                                    With SGCategory
                                        .AcCalteVanProductCategoryID = Guid.NewGuid.ToString
                                        .AcCalteVanStoreID = mySG_Store.AcCalteVanStoreID
                                        .AcCompanyID = paramCompanyID

                                        .SG_Category_ID = fItem_SubCategories_4.category_id
                                        .SG_Category_Name = fItem_SubCategories_4.name
                                        .SG_Category_Description = fItem_SubCategories_4.description
                                        .SG_Category_Sort_Order = fItem_SubCategories_4.sort_order
                                        .SG_Category_Meta_Description = fItem_SubCategories_4.meta_description
                                        .SG_Category_Meta_Keyword = fItem_SubCategories_4.meta_keyword
                                        .SG_Category_Language_ID = fItem_SubCategories_4.language_id
                                        .SG_Category_Image = fItem_SubCategories_4.image
                                    End With


                                    DoCategorySaveToDatabase(SGCategory, paramConnection)

                                Next
                            Next
                        Next

                    Next

                Next


            End With
        End If

    End Sub


    ''' <summary>
    ''' Sends one category to the stored procedure on the caller's open connection. AddWithValue
    ''' infers each SQL type from the .NET value passed in.
    ''' </summary>
    Private Sub DoCategorySaveToDatabase(ByVal paramCategory As SmartCalteVanProductCategory, ByVal paramConnection As SqlConnection)

        Dim sqlComm As New SqlCommand("pfMarketplaceCalteVanCategoriesAddNewUpdateExists", paramConnection)
        With sqlComm
            .CommandType = CommandType.StoredProcedure
            .CommandTimeout = 600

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

                ' The user is fixed to "SMART", the same value product rows get as CreateBy.
                .AddWithValue("AcUserID", "SMART")
            End With

            .ExecuteNonQuery()
        End With
    End Sub

    ''' <summary>
    ''' Saves each manufacturer from every response object that GetManufacturer returns, with one
    ''' procedure call per manufacturer on the caller's connection. A failed call writes nothing and
    ''' adds nothing to the report.
    ''' </summary>
    Private Sub DoGetManufacturer(ByVal paramSG_Store As SmartCalteVanStore, ByVal paramCompanyID As String, ByVal paramConnection As SqlConnection)
        Dim mySG_Store As SmartCalteVanStore = paramSG_Store
        Dim str As New SmartCalteVanManager(mySG_Store)

        Dim myManufacutureDetails As New List(Of SmartCalteVan_ManufacturerAPI_GetManufacturer)
        Dim tmpMessage As String = String.Empty
        Dim tmpJsonResult As String = String.Empty

        If str.GetManufacturer(myManufacutureDetails, tmpMessage, tmpJsonResult) = True Then
            For Each fItem_Data As SmartCalteVan_ManufacturerAPI_GetManufacturer In myManufacutureDetails
                For Each fItem_MDetails As SmartCalteVan_ManufacturerAPI_GetManufacturer_Details In fItem_Data.data
                    ' A new command is built per manufacturer, so parameters from one row never
                    ' mix with the next.
                    Dim sqlComm As New SqlCommand("pfMarketplaceCalteVanManufacturerAddNewUpdateExists", paramConnection)
                    With sqlComm
                        .CommandType = CommandType.StoredProcedure
                        .CommandTimeout = 600

                        With .Parameters
                            .AddWithValue("AcCalteVanStoreID", mySG_Store.AcCalteVanStoreID)
                            .AddWithValue("AcCompanyID", paramCompanyID)

                            .AddWithValue("SG_Manufacturer_ID", fItem_MDetails.manufacturer_id)
                            .AddWithValue("SG_Manufacturer_Name", fItem_MDetails.name)
                            .AddWithValue("SG_Manufacturer_Sort_Order", fItem_MDetails.sort_order)
                            .AddWithValue("SG_Manufacturer_Image", fItem_MDetails.image)


                            .AddWithValue("AcUserID", "SMART")
                        End With

                        .ExecuteNonQuery()
                    End With
                Next
            Next


        End If

    End Sub

#End Region

End Class
