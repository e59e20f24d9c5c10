' Fetches single products from the CalteVan, Shopee and Lazada APIs through store-specific manager
' classes, maps each reply onto database rows and writes them over the caller's SqlConnection, and
' refreshes the tokens of every TikTok store row. CalteVan products become one AcCalteVanProductM
' record per option value through DoProductSaveToDatabase. Shopee items and their variations go
' through two stored procedures, and Lazada SKUs update existing AcLazadaProductM rows in place.
' The ExecuteNonQuery calls here need the connection already open. Shopee and Lazada write
' failures go to DoAddLog, while the TikTok refresh returns the IDs of stores whose refresh gave
' no data.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Forms
Imports Newtonsoft.Json

Partial Public Class SmartSyncManager

#Region " CalteVan - DoDownloadCalteVanProductByID "
    ''' <summary>
    ''' Fetches one CalteVan product by ID and saves it as one record per option value, or as a
    ''' single record when it has no options. When GetProductByProductID returns False nothing is
    ''' saved, and the error code and description it fills are not used. AcStockID and AcStockUOMID
    ''' start empty, so the saved rows are not linked to a stock item yet.
    ''' </summary>
    Private Sub DoDownloadCalteVanProductByID(paramStore As SmartCalteVanStore, paramProductID As String,
                                               paramCompanyID As String, paramConnection As SqlConnection)

        Dim myCalteVanManager As New SmartCalteVanManager(paramStore)

        Dim myAPIResultX As New SmartCalteVan_ProductAPI_GetProductByProductID
        Dim myErrorCode As String = String.Empty
        Dim myErrorDesc As String = String.Empty
        Dim myRes As Boolean = myCalteVanManager.GetProductByProductID(myAPIResultX, paramProductID, myErrorCode, myErrorDesc)

        If myRes = True Then

            ' Data is read without a null check, so a successful call must carry a product;
            ' Nothing here throws on the first field access, and this method has no handler of its
            ' own.
            Dim myCalteVanAPIData As SmartCalteVan_ProductAPI_GetProducts_Product = myAPIResultX.Data

            Dim myData As New AcCalteVanProductM
            With myData
                .AcCalteVanProductMID = Guid.NewGuid.ToString
                .AcCalteVanStoreID = paramStore.AcCalteVanStoreID
                .AcCompanyID = paramCompanyID
                .AcStockID = String.Empty
                .AcStockUOMID = String.Empty

                ' Nullable text fields are copied only when present, so a missing value leaves the
                ' property as the new object holds it instead of writing Nothing.
                If myCalteVanAPIData.Id IsNot Nothing Then
                    .SG_ID = myCalteVanAPIData.Id
                End If

                If myCalteVanAPIData.Manufacturer IsNot Nothing Then
                    .SG_Manufacturer = myCalteVanAPIData.Manufacturer
                End If

                If myCalteVanAPIData.SKUModel IsNot Nothing Then
                    .SG_SKU_Model = myCalteVanAPIData.SKUModel
                End If

                ' SG_Product_Price starts as the selling price, not the API's Product_Price, which
                ' goes to SG_Original_Product_Price. For option values it is recomputed below from
                ' the same selling price. Convert.ToDecimal throws on a value it cannot read as a
                ' number.
                .SG_Product_Price = Convert.ToDecimal(myCalteVanAPIData.Selling_Price)
                .SG_Selling_Price = Convert.ToDecimal(myCalteVanAPIData.Selling_Price)
                .SG_Original_Product_Price = Convert.ToDecimal(myCalteVanAPIData.Product_Price)
                .SG_GST_Status = myCalteVanAPIData.GST_Status
                .SG_Tax_Class_Id = myCalteVanAPIData.Tax_Class_Id

                If myCalteVanAPIData.Tax_Class_Name IsNot Nothing Then
                    .SG_Tax_Class_Name = myCalteVanAPIData.Tax_Class_Name
                End If

                .SG_Quantity = Convert.ToInt32(myCalteVanAPIData.Quantity)

                .SG_Subtract = Convert.ToInt32(myCalteVanAPIData.Subtract)
                .SG_Status = Convert.ToInt32(myCalteVanAPIData.Status)

                ' A missing or unreadable added date falls back to the current time, and a bad
                ' modified date falls back to that added date, so both date columns always hold a
                ' value.
                If IsDate(myCalteVanAPIData.Date_Added) Then
                    .SG_Date_Added = Convert.ToDateTime(myCalteVanAPIData.Date_Added)
                Else
                    .SG_Date_Added = Date.Now
                End If

                If IsDate(myCalteVanAPIData.Date_Modified) Then
                    .SG_Date_Modified = Convert.ToDateTime(myCalteVanAPIData.Date_Modified)
                Else
                    .SG_Date_Modified = .SG_Date_Added
                End If

                If myCalteVanAPIData.Weight_Class IsNot Nothing Then
                    .SG_Weight_Class = myCalteVanAPIData.Weight_Class
                End If

                If myCalteVanAPIData.Length_Class IsNot Nothing Then
                    .SG_Length_Class = myCalteVanAPIData.Length_Class
                End If

                .SG_Weight = Convert.ToDecimal(myCalteVanAPIData.Weight)
                .SG_Length = Convert.ToDecimal(myCalteVanAPIData.Length)
                .SG_Width = Convert.ToDecimal(myCalteVanAPIData.Width)
                .SG_Height = Convert.ToDecimal(myCalteVanAPIData.Height)

                If myCalteVanAPIData.SEO_Keyword IsNot Nothing Then
                    .SG_SEO_Keyword = myCalteVanAPIData.SEO_Keyword
                End If

                If myCalteVanAPIData.Main_Image IsNot Nothing Then
                    .SG_Main_Image = myCalteVanAPIData.Main_Image
                End If

                ' The counter starts at 1 to line up with SG_Image_1. Images past the eighth still
                ' advance it but match no branch and are dropped. With three images, slots 1 to 3
                ' are filled and 4 to 8 are left as they were.
                Dim myCountI As Integer = 1

                For Each myItem As String In myCalteVanAPIData.Product_Images

                    If myCountI = 1 Then
                        .SG_Image_1 = myItem
                    ElseIf myCountI = 2 Then
                        .SG_Image_2 = myItem
                    ElseIf myCountI = 3 Then
                        .SG_Image_3 = myItem
                    ElseIf myCountI = 4 Then
                        .SG_Image_4 = myItem
                    ElseIf myCountI = 5 Then
                        .SG_Image_5 = myItem
                    ElseIf myCountI = 6 Then
                        .SG_Image_6 = myItem
                    ElseIf myCountI = 7 Then
                        .SG_Image_7 = myItem
                    ElseIf myCountI = 8 Then
                        .SG_Image_8 = myItem
                    End If
                    myCountI = myCountI + 1
                Next

                .SG_PreOrder = Convert.ToInt32(myCalteVanAPIData.PreOrder)
                .SG_Minimum = Convert.ToInt32(myCalteVanAPIData.Minimum)
                .SG_Maximum = Convert.ToInt32(myCalteVanAPIData.Maximum)
                .SG_Free_Shipping = Convert.ToInt32(myCalteVanAPIData.Free_Shipping)

                If myCalteVanAPIData.Stock_Status IsNot Nothing Then
                    .SG_Stock_Status = myCalteVanAPIData.Stock_Status
                End If

                .SG_Cost = Convert.ToDecimal(myCalteVanAPIData.Cost)
                .SG_Required_Shipping = Convert.ToInt32(myCalteVanAPIData.Required_Shipping)

                ' Only the first description entry is read, because both exits below leave after
                ' one pass: with descriptions in two languages, only the first language's name and
                ' text are kept. A null WhatBox exits early and leaves SG_Product_WhatBox unset,
                ' while Description is copied even when null.
                For Each myProduct_Description As SmartCalteVan_ProductAPI_GetProducts_Product_Description In myCalteVanAPIData.Product_Description
                    .SG_Product_Language_Id = Convert.ToInt32(myProduct_Description.Language_Id)
                    If myProduct_Description.Name IsNot Nothing Then
                        .SG_Product_Name = myProduct_Description.Name
                    End If
                    .SG_Product_Description = myProduct_Description.Description
                    If myProduct_Description.Meta_Description IsNot Nothing Then
                        .SG_Product_Meta_Description = myProduct_Description.Meta_Description
                    End If
                    If myProduct_Description.Meta_Keyword IsNot Nothing Then
                        .SG_Product_Meta_Keyword = myProduct_Description.Meta_Keyword
                    End If
                    If myProduct_Description.Tag IsNot Nothing Then
                        .SG_Product_Tag = myProduct_Description.Tag
                    End If
                    If myProduct_Description.Page_Title IsNot Nothing Then
                        .SG_Product_Page_Title = myProduct_Description.Page_Title
                    End If
                    If myProduct_Description.Highlight IsNot Nothing Then
                        .SG_Product_Highlight = myProduct_Description.Highlight
                    End If
                    If myProduct_Description.WhatBox Is Nothing = True Then
                        Exit For
                    End If
                    .SG_Product_WhatBox = myProduct_Description.WhatBox
                    Exit For
                Next

                ' Only the first category is kept; an empty list leaves the category fields unset.
                For Each myCategoryData As SmartCalteVan_ProductAPI_GetProducts_Product_Category In myCalteVanAPIData.Category
                    .SG_Category_ID = myCategoryData.Category_Id
                    .SG_Category_Name = myCategoryData.Name
                    Exit For
                Next

                ' Every option value saves the same myData object, each with its own
                ' AcCalteVanProductMID. Only the ID and the option and variant fields change
                ' between saves.
                For Each myOptionData As SmartCalteVan_ProductAPI_GetProducts_Product_Options In myCalteVanAPIData.Options

                    ' Option-level fields are overwritten per option, so each saved row carries
                    ' the option that its value belongs to.
                    .SG_Option_ID = myOptionData.Option_Id
                    .SG_Option_Product_Option_ID = myOptionData.Product_Option_Id
                    .SG_Option_Name = myOptionData.Name
                    .SG_Option_Type = myOptionData.Type
                    .SG_Option_Required = myOptionData.Required

                    For Each myOptionValueData As SmartCalteVan_ProductAPI_GetProducts_Product_Options_Value In myOptionData.Option_Value
                        .AcCalteVanProductMID = Guid.NewGuid.ToString
                        .SG_Variant_Radio = myOptionValueData.Name
                        .SG_Variant_SKU = myOptionValueData.Option_SKU
                        .SG_Variant_Price_Prefix = myOptionValueData.Price_Prefix
                        .SG_Variant_Price = Convert.ToDecimal(myOptionValueData.Price)

                        ' The variant price adjusts the base selling price by the value's Price.
                        ' With Selling_Price 50 and Price 5, a "-" prefix gives 45, and any other
                        ' prefix, including "+" or empty, gives 55. The base is re-read from the
                        ' API data each time, so adjustments never accumulate across values.
                        If .SG_Variant_Price_Prefix = "-" Then
                            .SG_Product_Price = Convert.ToDecimal(myCalteVanAPIData.Selling_Price) - Convert.ToDecimal(myOptionValueData.Price)
                        Else
                            .SG_Product_Price = Convert.ToDecimal(myCalteVanAPIData.Selling_Price) + Convert.ToDecimal(myOptionValueData.Price)
                        End If

                        .SG_Variant_Product_Option_Value_ID = myOptionValueData.Product_Option_Value_Id
                        .SG_Variant_Option_Value_ID = myOptionValueData.Option_value_Id
                        .SG_Variant_Quantity = Convert.ToInt32(myOptionValueData.Quantity)
                        ' Product-level quantity and subtract take the variant's values, so each
                        ' row reports the stock of its own option value rather than a product
                        ' total.
                        .SG_Quantity = .SG_Variant_Quantity
                        .SG_Variant_Subtract = myOptionValueData.Subtract
                        .SG_Subtract = .SG_Variant_Subtract
                        .SG_Variant_Weight = Convert.ToDecimal(myOptionValueData.Weight)

                        ' Audit fields are reset before every save, so each row gets its own
                        ' CreateDate and starts at Stamp 0.
                        .SG_JsonResult = String.Empty

                        .CreateBy = "SMART"
                        .CreateDate = Now
                        .EditBy = .CreateBy
                        .EditDate = .CreateDate
                        .Stamp = 0

                        ' An option whose Option_Value list is empty produces no row. A product
                        ' whose options all lack values is therefore not saved at all, since the
                        ' single save below needs zero options.
                        DoProductSaveToDatabase(myData, paramConnection)
                    Next

                Next

                ' These audit values serve the single save below for a product without options;
                ' rows for option values were stamped inside the loop.
                .SG_JsonResult = String.Empty

                .CreateBy = "SMART"
                .CreateDate = Now
                .EditBy = .CreateBy
                .EditDate = .CreateDate
                .Stamp = 0

            End With

            ' Options, like Product_Images, Product_Description and Category above, must be a list
            ' and not Nothing, because For Each and Count throw on Nothing. A product without
            ' options is saved once with its option and variant fields left unset.
            If myCalteVanAPIData.Options.Count = 0 Then
                DoProductSaveToDatabase(myData, paramConnection)
            End If

        End If

    End Sub
#End Region

#Region " Shopee - DoDownloadShopeeProductByID "
    ''' <summary>
    ''' Fetches one Shopee item, fetches its detail again by the Item_ID from the first reply, then
    ''' writes each variation and finally the item through two stored procedures. A False result
    ''' from either fetch saves nothing and logs nothing.
    ''' </summary>
    Private Sub DoDownloadShopeeProductByID(paramStore As SmartShopeeOPStore, paramProductID As Long,
                                            paramCompanyID As String, paramConnection As SqlConnection)

        Dim mySB As New StringBuilder

        Dim myShopeeManager As New SmartShopeeOPManager(paramStore)
        Dim myAPIData As New SmartShopeeOP_ItemAPI_GetItemDetail
        Dim myAPIError As String = String.Empty
        Dim myAPIDesc As String = String.Empty

        If myShopeeManager.ItemAPI_GetItemDetail(myAPIData,
                                                 myAPIError,
                                                 myAPIDesc,
                                                 paramProductID) = True Then
            ' Exceptions from the second fetch or the database are caught and logged.
            Try
                Dim myItemFeed As SmartShopeeOP_ItemAPI_Item = myAPIData.Item
                ' Store, company, item and shop IDs are added first. The remaining parameters are
                ' added only if the second fetch succeeds, and the command runs only in that case.
                Dim myCmd1 As New SqlClient.SqlCommand("pfMarketplaceShopeeProductAddNewUpdateExists", paramConnection)
                With myCmd1
                    .CommandType = CommandType.StoredProcedure
                    .CommandTimeout = 3000

                    .Parameters.AddWithValue("AcShopeeStoreID", paramStore.AcShopeeStoreID)
                    .Parameters.AddWithValue("AcCompanyID", paramCompanyID)
                    .Parameters.AddWithValue("SHP_Item_ID", Convert.ToInt64(myItemFeed.Item_ID))
                    .Parameters.AddWithValue("SHP_ShopID", Convert.ToInt32(myItemFeed.ShopID))

                    Dim myData As New SmartShopeeOP_ItemAPI_GetItemDetail
                    Dim myAPIError2 As String = String.Empty
                    Dim myAPIDesc2 As String = String.Empty

                    ' Name, description, images, prices and the saved JSON text come from this
                    ' second reply; only the IDs come from myItemFeed. myAPIDesc2, the description
                    ' output of this call, is what gets stored as SHP_JsonResult.
                    If myShopeeManager.ItemAPI_GetItemDetail(myData, myAPIError2, myAPIDesc2, myItemFeed.Item_ID) = True Then
                        Dim myItem As SmartShopeeOP_ItemAPI_Item = myData.Item
                        .Parameters.AddWithValue("SHP_Item_SKU", myItem.Item_SKU)
                        .Parameters.AddWithValue("SHP_Status", myItem.Status)
                        .Parameters.AddWithValue("SHP_Name", myItem.Name)
                        .Parameters.AddWithValue("SHP_Description", myItem.Description)

                        ' Exactly nine parameters are always added, SHP_Image1 to SHP_Image9.
                        ' myCount indexes the list from 0 while myPropertyCount names the
                        ' parameter from 1. With four images, SHP_Image1 to SHP_Image4 get the
                        ' URLs and SHP_Image5 to SHP_Image9 get empty strings; images past the
                        ' ninth are ignored.
                        Dim myCount As Integer = 0
                        Dim myPropertyCount As Integer = 1
                        Dim myTotalImageCount As Integer = myItem.Images.Count
                        Do While myCount < 9
                            Dim myItemImageItemURL As String = String.Empty

                            If myCount < myTotalImageCount Then
                                myItemImageItemURL = myItem.Images(myCount)
                            End If

                            .Parameters.AddWithValue(String.Format("SHP_Image{0}", myPropertyCount.ToString), myItemImageItemURL)
                            myCount = myCount + 1
                            myPropertyCount = myPropertyCount + 1
                        Loop

                        .Parameters.AddWithValue("SHP_Currency", myItem.Currency)
                        ' Has_Variation arrives as text and is compared without regard to case:
                        ' "true" or "True" become "Y", and anything else, including "false" or an
                        ' empty string, becomes "N". A Nothing value throws on ToUpper and is
                        ' logged by the handler below.
                        If myItem.Has_Variation.ToUpper.Equals("TRUE") Then
                            .Parameters.AddWithValue("SHP_HasVariation", "Y")
                        Else
                            .Parameters.AddWithValue("SHP_HasVariation", "N")
                        End If

                        .Parameters.AddWithValue("SHP_Price", Convert.ToDecimal(myItem.Price))
                        .Parameters.AddWithValue("SHP_Stock", Convert.ToInt32(myItem.Stock))

                        ' Create and update times are Unix seconds added to midnight on 1970-01-01
                        ' with no time zone applied. The stored value is therefore UTC clock time:
                        ' a Create_Time of 3600 gives one o'clock on that first day.
                        Dim myProductCreateDateTime As New DateTime(1970, 1, 1)
                        Dim myProductUpdateDateTime As New DateTime(1970, 1, 1)

                        .Parameters.AddWithValue("SHP_CreateTime", myProductCreateDateTime.AddSeconds(myItem.Create_Time))
                        .Parameters.AddWithValue("SHP_UpdateTime", myProductUpdateDateTime.AddSeconds(myItem.Update_Time))

                        .Parameters.AddWithValue("SHP_Weight", myItem.Weight)
                        .Parameters.AddWithValue("SHP_Category_ID", Convert.ToInt32(myItem.Category_ID))
                        .Parameters.AddWithValue("SHP_Original_Price", myItem.Original_Price)
                        .Parameters.AddWithValue("SHP_Rating_Star", myItem.Rating_Star)
                        .Parameters.AddWithValue("SHP_Cmt_Count", Convert.ToInt32(myItem.Cmt_Count))
                        .Parameters.AddWithValue("SHP_Sales", Convert.ToInt32(myItem.Sales))
                        .Parameters.AddWithValue("SHP_Views", Convert.ToInt32(myItem.Views))
                        .Parameters.AddWithValue("SHP_Package_Length", Convert.ToInt32(myItem.Package_Length))
                        .Parameters.AddWithValue("SHP_Package_Width", Convert.ToInt32(myItem.Package_Width))
                        .Parameters.AddWithValue("SHP_Package_Height", Convert.ToInt32(myItem.Package_Height))
                        .Parameters.AddWithValue("SHP_Days_To_Shop", Convert.ToInt32(myItem.Days_To_Shop))

                        .Parameters.AddWithValue("SHP_JsonResult", myAPIDesc2)

                        'Save into Product Variance
                        For Each myProductVariation As SmartShopeeOP_ItemAPI_Item_Variations In myItem.Variations

                            Dim myCreateDateTime As New DateTime(1970, 1, 1)
                            Dim myUpdateDateTime As New DateTime(1970, 1, 1)
                            Dim myCmd2 As New SqlClient.SqlCommand("pfMarketplaceShopeeProductVarianceAddNewUpdateExists", paramConnection)
                            myCmd2.CommandType = CommandType.StoredProcedure
                            myCmd2.CommandTimeout = 3000

                            With myProductVariation
                                myCmd2.Parameters.AddWithValue("AcShopeeStoreID", paramStore.AcShopeeStoreID)
                                myCmd2.Parameters.AddWithValue("AcCompanyID", paramCompanyID)
                                myCmd2.Parameters.AddWithValue("SHP_Item_ID", Convert.ToInt64(myItemFeed.Item_ID))
                                ' Each variation row carries the item ID from the first reply
                                ' together with its own variation ID.
                                myCmd2.Parameters.AddWithValue("SHP_Variation_ID", Convert.ToInt64(.Variation_ID))
                                myCmd2.Parameters.AddWithValue("SHP_Variation_SKU", myProductVariation.Variation_SKU)
                                myCmd2.Parameters.AddWithValue("SHP_Variation_Name", .Name)
                                myCmd2.Parameters.AddWithValue("SHP_Variation_Price", Convert.ToDecimal(.Price))
                                myCmd2.Parameters.AddWithValue("SHP_Variation_Stock", Convert.ToInt32(.Stock))
                                myCmd2.Parameters.AddWithValue("SHP_Variation_Status", .Status)
                                ' Variation times use the same Unix-seconds conversion as the item
                                ' times.
                                myCmd2.Parameters.AddWithValue("SHP_Variation_CreateTime", myCreateDateTime.AddSeconds(.Create_Time))
                                myCmd2.Parameters.AddWithValue("SHP_Variation_UpdateTime", myUpdateDateTime.AddSeconds(.Update_Time))
                                myCmd2.Parameters.AddWithValue("SHP_Variation_Original_Price", Convert.ToDecimal(.Original_Price))
                                myCmd2.Parameters.AddWithValue("SHP_Variation_Discount_ID", Convert.ToInt32(.Discount_ID))

                                myCmd2.Parameters.AddWithValue("CreateBy", "SMART")
                                myCmd2.Parameters.AddWithValue("EditBy", "SMART")

                                ' Runs inside the loop, so each variation is written as soon as
                                ' its parameters are set; an exception here skips the remaining
                                ' variations and the item write.
                                myCmd2.ExecuteNonQuery()
                            End With

                        Next

                        ' The audit parameters are added after the variation loop, so the item is
                        ' written only after every variation has been written without an
                        ' exception.
                        .Parameters.AddWithValue("CreateBy", "SMART")
                        .Parameters.AddWithValue("EditBy", "SMART")

                        .ExecuteNonQuery()

                    End If

                End With
            Catch myEx As Exception
                ' The log names the requested ID, not the Item_ID returned by the API. The method
                ' then returns normally, so the caller goes on with its next product.
                DoAddLog(String.Format("Failed to save Shopee product {0}: {1}", paramProductID, myEx.Message))
            End Try
        End If

    End Sub
#End Region

#Region " Lazada - DoDownloadLazadaProductByID "
    ''' <summary>
    ''' Looks up one Lazada seller SKU and updates the AcLazadaProductM row of this store for each
    ''' SKU in the reply. The statement is an UPDATE only, so a SKU with no row for this store
    ''' changes nothing and raises no error. A False result from GetProducts_BySellerSKU ends the
    ''' method, and the error details it fills are not used.
    ''' </summary>
    Private Sub DoDownloadLazadaProductByID(paramStore As SmartLazadaOPStore, paramProductSKU As String,
                                            paramCompanyID As String, paramConnection As SqlConnection)

        Dim mySB As New StringBuilder
        ' The request body is a JSON array holding the one SKU, so "ABC-1" is sent as ["ABC-1"].
        Dim myParamRequestBody As String = JsonConvert.SerializeObject(New List(Of String) From {paramProductSKU})

        Dim myLazadaManager As New SmartLazadaOPManager(paramStore)
        Dim myAPIResult As New SmartLazadaOP_ProductAPI_GetProducts
        Dim myAPIError As SmartLazadaOP_ErrorResponse = Nothing
        Dim myErrorCode As String = String.Empty
        Dim myErrorDesc As String = String.Empty

        If myLazadaManager.GetProducts_BySellerSKU(myAPIResult, myParamRequestBody, myAPIError, myErrorCode, myErrorDesc) = True Then

            ' The reply is not filtered: each product and each of its SKUs is written, and each
            ' write matches only the row with that SKU's own SellerSku.
            For Each myProduct As SmartLazadaOP_ProductAPI_GetProducts_Products In myAPIResult.Data.Products

                'Pass to Product SKU 
                For Each mySKu As SmartLazadaOP_ProductAPI_GetProducts_SKUs In myProduct.SKUs
                    ' The Try sits inside the SKU loop, so a failing SKU is logged and the
                    ' remaining SKUs are still written.
                    Try


                        Dim mySQL As String

                        ' EditDate comes from the server clock and Stamp is incremented in the
                        ' same statement, so every update bumps the row version even when no value
                        ' changed. The WHERE clause limits the update to this store, so the same
                        ' SKU in another store is untouched.
                        mySQL = "UPDATE AcLazadaProductM " _
                              & "SET LZD_PrimaryCategory=@LZD_PrimaryCategory," _
                              & "LZD_Name=@LZD_Name," _
                              & "LZD_Price=@LZD_Price," _
                              & "LZD_SpecialPrice=@LZD_SpecialPrice," _
                              & "LZD_SpecialTimeFormat=@LZD_SpecialTimeFormat," _
                              & "LZD_SpecialFromDate=@LZD_SpecialFromDate," _
                              & "LZD_SpecialFromTime=@LZD_SpecialFromTime," _
                              & "LZD_SpecialToDate=@LZD_SpecialToDate," _
                              & "LZD_SpecialToTime=@LZD_SpecialToTime," _
                              & "LZD_Quantity=@LZD_Quantity," _
                              & "LZD_QuantityAvailable=@LZD_QuantityAvailable," _
                              & "LZD_Brand=@LZD_Brand," _
                              & "LZD_Model=@LZD_Model," _
                              & "LZD_Status=@LZD_Status, " _
                              & "LZD_URL=@LZD_URL," _
                              & "LZD_Image1=@LZD_Image1," _
                              & "LZD_Image2=@LZD_Image2," _
                              & "LZD_Image3=@LZD_Image3," _
                              & "LZD_Image4=@LZD_Image4," _
                              & "LZD_Image5=@LZD_Image5," _
                              & "LZD_Image6=@LZD_Image6," _
                              & "LZD_Image7=@LZD_Image7," _
                              & "LZD_Image8=@LZD_Image8," _
                              & "LZD_JsonResult=@LZD_JsonResult," _
                              & "EditBy=@EditBy," _
                              & "EditDate=GETDATE()," _
                              & "Stamp=Stamp+1 " _
                              & "Where AcLazadaStoreID=@AcLazadaStoreID And " _
                              & "LZD_SellerSKU=@LZD_SellerSKU"

                        Dim myCmd As New SqlCommand(mySQL, paramConnection)
                        With myCmd
                            .CommandType = CommandType.Text
                            .CommandTimeout = 600

                            With .Parameters
                                .AddWithValue("@LZD_PrimaryCategory", myProduct.Primary_Category)
                                .AddWithValue("@LZD_Name", myProduct.Attributes.Name)
                                .AddWithValue("@LZD_Price", mySKu.Price)
                                .AddWithValue("@LZD_SpecialPrice", mySKu.Special_Price)
                                .AddWithValue("@LZD_SpecialTimeFormat", String.Empty)
                                ' The from-date column is always written as 1900-01-01 and the
                                ' special time format as empty text; only the from-time column
                                ' receives the API's start value.
                                .AddWithValue("@LZD_SpecialFromDate", "1900-01-01")

                                ' A from-time is used only when present, readable as a date and
                                ' past the 1900-01-01 floor; otherwise the floor is stored, so the
                                ' column never receives Nothing. AndAlso stops at the first failed
                                ' test, so the comparison is never reached for a missing value.
                                If IsNothing(mySKu.Special_From_Time) = False AndAlso
                                        IsDate(mySKu.Special_From_Time) = True AndAlso
                                mySKu.Special_From_Time > "1900-01-01" Then
                                    .AddWithValue("@LZD_SpecialFromTime", mySKu.Special_From_Time)
                                Else
                                    .AddWithValue("@LZD_SpecialFromTime", "1900-01-01")
                                End If

                                ' The to-time is parsed first because it is also the fallback for
                                ' the to-date. When Special_To_Date is not usable, the date part
                                ' of the to-time is stored, so 18:30 on some day yields that day
                                ' at midnight. When neither is valid, both columns get 1900-01-01.
                                Dim mySpecialToTime As Date = "1900-01-01"
                                If IsNothing(mySKu.Special_To_Time) = False AndAlso
                                    IsDate(mySKu.Special_To_Time) = True AndAlso
                             mySKu.Special_To_Time > "1900-01-01" Then
                                    mySpecialToTime = CDate(mySKu.Special_To_Time)
                                End If

                                If IsNothing(mySKu.Special_To_Date) = False AndAlso
                                        IsDate(mySKu.Special_To_Date) = True AndAlso
                                mySKu.Special_To_Date > "1900-01-01" Then
                                    .AddWithValue("@LZD_SpecialToDate", mySKu.Special_To_Date)
                                Else
                                    .AddWithValue("@LZD_SpecialToDate", mySpecialToTime.Date)
                                End If
                                .AddWithValue("@LZD_SpecialToTime", mySpecialToTime)

                                ' Quantity and availability come from the SKU, not the product, so
                                ' each variant keeps its own stock.
                                .AddWithValue("@LZD_Quantity", mySKu.Quantity)
                                .AddWithValue("@LZD_QuantityAvailable", mySKu.Available)

                                ' A missing brand is stored as an empty string; Model is passed
                                ' without that check.
                                If myProduct.Attributes.Brand Is Nothing Then
                                    .AddWithValue("@LZD_Brand", String.Empty)
                                Else
                                    .AddWithValue("@LZD_Brand", myProduct.Attributes.Brand)
                                End If

                                .AddWithValue("@LZD_Model", myProduct.Attributes.Model)
                                .AddWithValue("@LZD_Status", mySKu.Status)
                                .AddWithValue("@LZD_URL", mySKu.Url)
                                ' @LZD_Image1 to @LZD_Image8 are always added to match the eight
                                ' placeholders in the statement. Missing or Nothing entries become
                                ' empty strings, and images past the eighth are ignored. With two
                                ' images, n = 0 and 1 fill Image1 and Image2, and the other six
                                ' are cleared.
                                For n As Integer = 0 To 7
                                    Dim myItemImageItemURL As String = String.Empty
                                    If mySKu.Images.Count > n Then
                                        If mySKu.Images(n) Is Nothing = False Then
                                            myItemImageItemURL = mySKu.Images(n)
                                        End If
                                    End If
                                    .AddWithValue(String.Format("@LZD_Image{0}", (n + 1).ToString), myItemImageItemURL)
                                Next

                                'Save JsonResponse for this variant 
                                Dim myTempProduct As New SmartLazadaOP_ProductAPI_GetProducts_Products
                                ' The stored JSON is rebuilt as a product holding only this SKU,
                                ' so each variant row keeps its own part of the reply instead of
                                ' the whole response.
                                With myTempProduct
                                    .Primary_Category = myProduct.Primary_Category
                                    .Attributes = myProduct.Attributes
                                    .SKUs.Add(mySKu)
                                End With
                                .AddWithValue("@LZD_JsonResult", JsonConvert.SerializeObject(myTempProduct))

                                .AddWithValue("@EditBy", "SMART")
                                ' The WHERE values are added last. Text commands bind parameters
                                ' by name, so their order in the collection does not affect the
                                ' statement.
                                .AddWithValue("@LZD_SellerSKU", mySKu.SellerSku)
                                .AddWithValue("@AcLazadaStoreID", paramStore.AcLazadaStoreID)

                            End With

                            .ExecuteNonQuery()
                        End With

                    Catch ex As Exception
                        ' The log names the SKU and the store so that a failed variant can be
                        ' traced; the loop then continues with the next SKU.
                        DoAddLog(String.Format("Failed to update Lazada SKU {0} of store {1}: {2}", mySKu.SellerSku, paramStore.AcLazadaStoreID, ex.Message))
                    End Try
                Next
            Next
        End If

    End Sub
#End Region


#Region " Do Refersh Token "
    ''' <summary>
    ''' Refreshes the token of each row in AcTikTokStore and stores the new tokens through
    ''' pfAcTikTokStoreRefreshToken. It returns one line per store whose refresh gave no data, each
    ''' holding that store's ID, or an empty string when every store succeeded. Exceptions from the
    ''' API call or the procedure are not caught here, so one of them ends the run for the remaining
    ''' stores.
    ''' </summary>
    Public Function DoProcess_Refresh_TikTok_AccessToken(ByVal paramConnection As SqlClient.SqlConnection) As String
        Dim myCN As SqlConnection = paramConnection

        Dim myDT As New DataTable
        ' Fill opens a closed connection itself and closes it again afterwards, but the later
        ' ExecuteNonQuery needs it open. DoEvents lets the form handle pending messages after a
        ' possibly slow load.
        Using da As New SqlClient.SqlDataAdapter("SELECT * FROM AcTikTokStore WHERE AcTikTokStoreID IS NOT NULL", myCN)
            da.Fill(myDT)
            Application.DoEvents()
        End Using

        Dim myStoreIndex As Integer = 0
        Dim myErrorSB As New StringBuilder

        ' The index advances once in each branch, so each store row is visited once whether its
        ' refresh succeeds or not.
        Do While myStoreIndex < myDT.Rows.Count
            Dim myData As DataRow = myDT.Rows(myStoreIndex)
            ' Each store gets its own manager built from its row, and the request uses that row's
            ' app key, secret and current refresh token.
            Dim myStore As New SmartTikTokStore(myData)
            Dim myTikTokManager As New ValbeRo.TikTok.SmartTikTokManager(myStore, myCN)

            Dim myParam As New ValbeRo.TikTok.POCO.DoRefreshToken_RequestParam
            With myParam
                .app_key = myStore.TikTokAppKey
                .app_secret = myStore.TikTokAppSecret
                .refresh_token = myStore.RefreshToken
            End With

            Dim myResponseData As ValbeRo.TikTok.POCO.DoRefreshToken_ResponseParam = myTikTokManager.DoRefreshToken(myParam)
            ' A null response, or a response without data, counts as a failure. Only the store ID
            ' is recorded; no error details from the API are kept.
            If myResponseData Is Nothing = False AndAlso myResponseData.data Is Nothing = False Then
                Dim myDebugData As String = myTikTokManager.RequestDebugInfo.LastResponseJson
                Dim myCmd As New SqlCommand("pfAcTikTokStoreRefreshToken", myCN) With {
                    .CommandType = CommandType.StoredProcedure,
                    .CommandTimeout = 600
                }
                With myCmd
                    Dim myP As SqlParameterCollection = .Parameters
                    myP.AddWithValue("TikTokAccessToken", myResponseData.data.access_token)
                    myP.AddWithValue("AccessTokenExpireIn", myResponseData.data.access_token_expire_in)
                    myP.AddWithValue("AccessTokenDateGenerated", Now)

                    Dim myDateTime As New DateTime(1970, 1, 1)
                    ' Each expire_in value is saved as received and is also read as a Unix time in
                    ' milliseconds, which is converted to local time for the expiry column. A
                    ' value of 60000 maps to one minute past the 1970 epoch in UTC, before the
                    ' local shift.
                    myDateTime = DateTimeOffset.FromUnixTimeMilliseconds(myResponseData.data.access_token_expire_in).LocalDateTime
                    myP.AddWithValue("AccessTokenDateExpiry", myDateTime)

                    myP.AddWithValue("RefreshToken", myResponseData.data.refresh_token)
                    myP.AddWithValue("RefreshTokenExpireIn", myResponseData.data.refresh_token_expire_in)
                    myP.AddWithValue("RefreshTokenDateGenerated", Now)

                    Dim myRefreshDateTime As New DateTime(1970, 1, 1)
                    myRefreshDateTime = DateTimeOffset.FromUnixTimeMilliseconds(myResponseData.data.refresh_token_expire_in).LocalDateTime
                    myP.AddWithValue("RefreshTokenExpiryDate", myRefreshDateTime)

                    myP.AddWithValue("AccessTokenOpenID", myResponseData.data.open_id)
                    myP.AddWithValue("AccessTokenSellerName", myResponseData.data.seller_name)
                    myP.AddWithValue("AccessTokenSellerBaseRegion", myResponseData.data.seller_base_region)
                    myP.AddWithValue("AccessTokenUserType", myResponseData.data.user_type)

                    ' Store and company IDs come from the loaded row and name the store whose
                    ' credentials were just used.
                    myP.AddWithValue("AcTikTokStoreID", myData("AcTikTokStoreID").ToString)
                    myP.AddWithValue("AcCompanyID", myData("AcCompanyID").ToString)

                    .ExecuteNonQuery()
                End With

                myStoreIndex += 1
            Else
                If myStoreIndex < myDT.Rows.Count Then
                    myStoreIndex += 1
                    myErrorSB.AppendLine(myData("AcTikTokStoreID").ToString)
                Else
                    Exit Do
                End If
            End If
        Loop

        ' AppendLine ends each ID with the system newline, so a non-empty result also ends with
        ' one after the last ID.
        Return myErrorSB.ToString
    End Function
#End Region


End Class
