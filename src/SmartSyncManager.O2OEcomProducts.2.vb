' Downloads products from each active online store flagged for automatic product download and
' stores them through stored procedures on the caller's connection. For each store row, a
' SmartO2OEcomManager built from that row fetches the product pages. Every product's attributes,
' option values and categories are written first, and its master record is saved last through
' DoO2OProductSaveToDatabase. The store's optional SKU matching procedures then run, followed by
' DoGetO2OEcomProductOptions and DoGetO2OEcomManufacturer. The result lists the IDs of stores
' whose product fetch failed.
Imports System.Data.SqlClient

Imports Atp.FileSystem
Imports Atp.Ftp
Imports MailBee.Mime

Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Imports GalsaRoSmartAccLibrary
Imports ComponentPro.Compression
Imports System.Data.SqlTypes
Imports DevExpress.XtraSpreadsheet.Commands
Imports DevExpress.XtraPrinting.Export
Imports MailBee.Pdf
Imports System.Security.Cryptography
Imports Stimulsoft.Report.Export.MsReportBuilderDOCX
Imports GalsaRoSmartEInvoiceRestClient

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Returns one store ID per line for each store where GetProductsByPage returned False, or an
    ''' empty string when all succeeded. The connection must already be open, because
    ''' ExecuteNonQuery does not open it. There is no Try block, so an exception from any procedure,
    ''' conversion or missing collection ends the whole run, and stores not yet reached are skipped.
    ''' </summary>
    Public Function DoProcess_Download_O2OEcom_Products(paramConnection As SqlConnection) As String
        Dim thisConnection As SqlConnection = paramConnection
        Dim thisSb As New Text.StringBuilder
        Dim thisDataTable As New DataTable
        Dim thisRow As DataRow

        ' Only stores that are active, have an ID and are flagged for auto download are loaded.
        ' SELECT * is used because the loop also reads AcCompanyID, IsMatchWithStockID and
        ' IsMatchWithBarcode from each row, and the whole row is handed to SmartO2OEcomStore.
        Using thisAdapter As New SqlDataAdapter("SELECT * FROM AcO2OEcomStore WHERE IsActive = 'Y' AND AcO2OEcomStoreID IS NOT NULL AND IsAutoDownloadProducts = 'Y'", thisConnection)
            thisAdapter.Fill(thisDataTable)
            ' Lets pending window messages be processed after the possibly slow query, so the
            ' calling form keeps responding.
            Application.DoEvents()
        End Using

        Dim i As Integer = 0
        Dim thisStrError As New Text.StringBuilder
        Dim thisO2OEcomStore As SmartO2OEcomStore
        Dim thisO2OEcomManager As SmartO2OEcomManager

        ' The index i is advanced partway through the loop body. The matching and download steps
        ' after the increment still use thisRow, so moving the increment does not change which
        ' store they act on.
        While i < thisDataTable.Rows.Count

            thisRow = thisDataTable.Rows(i)
            ' The store object is built from the whole row, and the manager is built from the
            ' store, so every API call below targets this row's store.
            thisO2OEcomStore = New SmartO2OEcomStore(thisRow)
            thisO2OEcomManager = New SmartO2OEcomManager(thisO2OEcomStore)

            Dim thisProductList As New List(Of SmartO2OEcom_ProductsAPI_GetProducts)
            ' The next-page key and the error text are only handed to GetProductsByPage. Neither
            ' is read again here, and the error text is not added to the returned string.
            Dim thisNextKey As String = String.Empty
            Dim thisStrErrorJSON As String = String.Empty
            ' When this returns False, nothing is saved for the store, but the SKU matching and
            ' the option and manufacturer downloads after the If block still run for it.
            If thisO2OEcomManager.GetProductsByPage(thisProductList, thisNextKey, thisStrErrorJSON) = True Then

                ' Each element of the list is one fetched response, and its data member holds that
                ' response's products. Two nested loops therefore visit every product on every
                ' page.
                For Each thisProduct As SmartO2OEcom_ProductsAPI_GetProducts In thisProductList
                    For Each thisProductProduct As SmartO2OEcom_ProductsAPI_GetProducts_Products In thisProduct.data
                        Dim thisAcO2OEcomProductM As New AcO2OEcomProductM
                        With thisAcO2OEcomProductM
                            ' A new GUID is created for each download, so the same product gets a
                            ' different ID on each run. The child procedures key on O2OEcom_ID
                            ' instead.
                            .AcO2OEcomProductMID = Guid.NewGuid.ToString
                            .AcO2OEcomStoreID = thisO2OEcomStore.AcO2OEcomStoreID
                            ' The company ID comes from the store row rather than from the store
                            ' object, which supplies the store ID.
                            .AcCompanyID = thisRow("AcCompanyID").ToString

                            ' Stock links start empty. The matching procedures that run later for
                            ' the store receive only the company and store IDs.
                            .AcStockID = String.Empty
                            .AcStockUOMID = String.Empty

                            .O2OEcom_ID = thisProductProduct.id
                            ' Optional text fields are assigned only when present, so a missing
                            ' value leaves the property at its default instead of setting it to
                            ' Nothing.
                            If Not thisProductProduct.manufacturer Is Nothing Then .O2OEcom_Manufacturer = thisProductProduct.manufacturer
                            If Not thisProductProduct.sku Is Nothing Then .O2OEcom_SKU = thisProductProduct.sku
                            If Not thisProductProduct.model Is Nothing Then .O2OEcom_Model = thisProductProduct.model
                            If Not thisProductProduct.image Is Nothing Then .O2OEcom_Image = thisProductProduct.image
                            ' Convert.ToDecimal turns Nothing into 0 and throws on non-numeric
                            ' text. Text such as "12.50" is parsed with the current culture,
                            ' giving 12.5 where '.' is the decimal separator.
                            .O2OEcom_Price = Convert.ToDecimal(thisProductProduct.price)
                            ' The pre-formatted price text is stored exactly as received, next to
                            ' the numeric value.
                            .O2OEcom_Price_Formatted = thisProductProduct.price_formated

                            ' Same conversion as the price: Nothing becomes 0, and non-numeric
                            ' text throws.
                            .O2OEcom_Tax_Value = Convert.ToDecimal(thisProductProduct.tax_value)
                            .O2OEcom_Rating = thisProductProduct.rating

                            'Product Description
                            Dim thisProductDescriptionList As New List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Description)
                            ' The keys of the description dictionary are discarded. The list is
                            ' re-sorted after every add, so once the loop ends it is fully ordered
                            ' by the description type's own comparison. product_description must
                            ' not be Nothing, or the loop throws.
                            For Each thisKeyValueProductDescription As KeyValuePair(Of String, SmartO2OEcom_ProductsAPI_GetProducts_Products_Description) In thisProductProduct.product_description
                                thisProductDescriptionList.Add(thisKeyValueProductDescription.Value)
                                thisProductDescriptionList.Sort()
                            Next
                            ' Only the first description after sorting is kept. A product with no
                            ' descriptions leaves its name, description, meta and tag fields
                            ' unset.
                            If thisProductDescriptionList.Count > 0 Then
                                Dim thisProductDescription As SmartO2OEcom_ProductsAPI_GetProducts_Products_Description = thisProductDescriptionList(0)
                                .O2OEcom_Language_ID = thisProductDescription.language_id
                                .O2OEcom_Name = thisProductDescription.name
                                .O2OEcom_Description = thisProductDescription.description
                                .O2OEcom_Meta_Description = thisProductDescription.meta_description
                                .O2OEcom_Meta_Keyword = thisProductDescription.meta_keyword
                                .O2OEcom_Tag = thisProductDescription.tag
                            End If

                            'Attributes
                            Dim thisProductAttributeList As New List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Attributes)
                            ' Attributes arrive as three levels of nested dictionaries. All keys
                            ' are ignored, and every leaf attribute is flattened into one list.
                            If Not thisProductProduct.product_attributes Is Nothing Then
                                For Each thisKeyValueAttribute As KeyValuePair(Of String, Dictionary(Of String, Dictionary(Of String, SmartO2OEcom_ProductsAPI_GetProducts_Products_Attributes))) In thisProductProduct.product_attributes
                                    For Each thisKeyValueAttributeValue As KeyValuePair(Of String, Dictionary(Of String, SmartO2OEcom_ProductsAPI_GetProducts_Products_Attributes)) In thisKeyValueAttribute.Value
                                        For Each thisKeyValueAttributesAttribute As KeyValuePair(Of String, SmartO2OEcom_ProductsAPI_GetProducts_Products_Attributes) In thisKeyValueAttributeValue.Value
                                            thisProductAttributeList.Add(thisKeyValueAttributesAttribute.Value)
                                        Next
                                    Next
                                Next
                            End If
                            'Saving
                            For Each thisProductAttribute As SmartO2OEcom_ProductsAPI_GetProducts_Products_Attributes In thisProductAttributeList
                                ' One stored procedure call is made per attribute. Each call is
                                ' tied to its product by store, company and product ID.
                                Dim thisAcO2OEcomProductAttributeAddNewUpdateExists As New SqlCommand("pfims51310AcO2OEcomProductAttributeAddNewUpdateExists", thisConnection)
                                thisAcO2OEcomProductAttributeAddNewUpdateExists.CommandType = CommandType.StoredProcedure
                                thisAcO2OEcomProductAttributeAddNewUpdateExists.CommandTimeout = 600

                                With thisAcO2OEcomProductAttributeAddNewUpdateExists.Parameters
                                    ' A fresh GUID is passed on every call. Whether it is kept
                                    ' when the row already exists is decided inside the procedure.
                                    .AddWithValue("AcO2OEcomProductAttributeID", Guid.NewGuid.ToString)
                                    .AddWithValue("AcO2OEcomStoreID", thisAcO2OEcomProductM.AcO2OEcomStoreID)
                                    .AddWithValue("AcCompanyID", thisAcO2OEcomProductM.AcCompanyID)
                                    ' The product's store-side ID is sent as text and is what
                                    ' links this attribute to the product master.
                                    .AddWithValue("O2OEcom_Product_ID", thisAcO2OEcomProductM.O2OEcom_ID.ToString)
                                    .AddWithValue("O2OEcom_Attribute_ID", thisProductAttribute.attribute_id.ToString)
                                    .AddWithValue("O2OEcom_Attribute_Name", thisProductAttribute.name)
                                    .AddWithValue("O2OEcom_Attribute_Text", thisProductAttribute.text)
                                    .AddWithValue("O2OEcom_Attribute_Group_ID", thisProductAttribute.attribute_group_id.ToString)
                                    .AddWithValue("O2OEcom_Attribute_Language_ID", thisProductAttribute.language_id.ToString)
                                    ' The same fixed user name is used for every procedure call
                                    ' and for CreateBy below.
                                    .AddWithValue("UserID", "SMART")
                                End With

                                thisAcO2OEcomProductAttributeAddNewUpdateExists.ExecuteNonQuery()

                            Next

                            For Each thisProductSpecial As SmartO2OEcom_ProductsAPI_GetProducts_Products_Special In thisProductProduct.special
                            Next

                            For Each thisProductDiscount As SmartO2OEcom_ProductsAPI_GetProducts_Products_Discounts In thisProductProduct.discounts
                            Next

                            'Options
                            If thisProductProduct.options.Count > 0 Then
                                ' The flag is set from the option count alone, so it is "Y" even
                                ' when an option has no values to save.
                                thisAcO2OEcomProductM.O2OEcom_Has_Options = "Y"

                                For Each thisProductOptions As SmartO2OEcom_ProductsAPI_GetProducts_Products_Options In thisProductProduct.options
                                    ' One option object is created per option and reused for each
                                    ' of its values. Option-level fields are set once, and
                                    ' value-level fields are overwritten on every pass.
                                    Dim thisAcO2OEcomProductOption As New AcO2OEcomProductOption
                                    With thisAcO2OEcomProductOption
                                        .O2OEcom_Option_Name = thisProductOptions.name
                                        .O2OEcom_Option_Type = thisProductOptions.type
                                        .O2OEcom_Option_Required = thisProductOptions.required
                                        .O2OEcom_Option_Product_Option_ID = thisProductOptions.product_option_id
                                        .O2OEcom_Option_ID = thisProductOptions.option_id

                                        ' One procedure call is made per option value, and none is
                                        ' made for the option itself. An option with an empty
                                        ' value list therefore writes nothing.
                                        For Each thisProductOptionValue As SmartO2OEcom_ProductsAPI_GetProducts_Products_Options_Value In thisProductOptions.option_value
                                            ' This ID is set on the object, but the command below
                                            ' generates its own GUID for the same parameter.
                                            .AcO2OEcomProductOptionID = Guid.NewGuid.ToString
                                            .AcO2OEcomStoreID = thisAcO2OEcomProductM.AcO2OEcomStoreID
                                            .AcCompanyID = thisAcO2OEcomProductM.AcCompanyID

                                            .AcStockID = String.Empty
                                            .AcStockUOMID = String.Empty
                                            .O2OEcom_Product_ID = thisAcO2OEcomProductM.O2OEcom_ID

                                            ' A missing image becomes an empty string, because a
                                            ' parameter whose value is Nothing is treated by
                                            ' SqlClient as not supplied.
                                            If Not thisProductOptionValue.image Is Nothing Then
                                                .O2OEcom_OptionValue_Image = thisProductOptionValue.image
                                            Else
                                                .O2OEcom_OptionValue_Image = String.Empty
                                            End If
                                            .O2OEcom_OptionValue_Price = thisProductOptionValue.price
                                            .O2OEcom_OptionValue_Price_Formatted = thisProductOptionValue.price_formated
                                            .O2OEcom_OptionValue_Price_Prefix = thisProductOptionValue.price_prefix
                                            .O2OEcom_OptionValue_Product_Option_Value_ID = thisProductOptionValue.product_option_value_id
                                            .O2OEcom_OptionValue_ID = thisProductOptionValue.option_value_id
                                            .O2OEcom_OptionValue_Name = thisProductOptionValue.name
                                            .O2OEcom_OptionValue_Quantity = thisProductOptionValue.quantity
                                            .O2OEcom_OptionValue_SKU = thisProductOptionValue.sku


                                            ' The procedure receives both the option-level fields
                                            ' and the current value's fields, so each row stores
                                            ' one option/value pair.
                                            Dim thisAcO2OEcomProductOptionAddNewUpdateExists As New SqlCommand("pfims51310AcO2OEcomProductOptionAddNewUpdateExists", thisConnection)
                                            thisAcO2OEcomProductOptionAddNewUpdateExists.CommandType = CommandType.StoredProcedure
                                            thisAcO2OEcomProductOptionAddNewUpdateExists.CommandTimeout = 600

                                            With thisAcO2OEcomProductOptionAddNewUpdateExists.Parameters
                                                .AddWithValue("AcO2OEcomProductOptionID", Guid.NewGuid.ToString)
                                                .AddWithValue("AcO2OEcomStoreID", thisAcO2OEcomProductM.AcO2OEcomStoreID)
                                                .AddWithValue("AcCompanyID", thisAcO2OEcomProductM.AcCompanyID)
                                                .AddWithValue("O2OEcom_Product_ID", thisAcO2OEcomProductM.O2OEcom_ID.ToString)
                                                .AddWithValue("O2OEcom_Option_Name", thisAcO2OEcomProductOption.O2OEcom_Option_Name)
                                                .AddWithValue("O2OEcom_Option_Type", thisAcO2OEcomProductOption.O2OEcom_Option_Type)
                                                .AddWithValue("O2OEcom_Option_Required", thisAcO2OEcomProductOption.O2OEcom_Option_Required)
                                                ' The numeric IDs are sent as text, in the same way
                                                ' as the product ID.
                                                .AddWithValue("O2OEcom_Option_Product_Option_ID", thisAcO2OEcomProductOption.O2OEcom_Option_Product_Option_ID.ToString)
                                                .AddWithValue("O2OEcom_Option_ID", thisAcO2OEcomProductOption.O2OEcom_Option_ID.ToString)
                                                .AddWithValue("O2OEcom_OptionValue_Image", thisAcO2OEcomProductOption.O2OEcom_OptionValue_Image)
                                                .AddWithValue("O2OEcom_OptionValue_Price", thisAcO2OEcomProductOption.O2OEcom_OptionValue_Price)
                                                .AddWithValue("O2OEcom_OptionValue_Price_Formatted", thisAcO2OEcomProductOption.O2OEcom_OptionValue_Price_Formatted)
                                                .AddWithValue("O2OEcom_OptionValue_Price_Prefix", thisAcO2OEcomProductOption.O2OEcom_OptionValue_Price_Prefix)
                                                .AddWithValue("O2OEcom_OptionValue_Product_Option_Value_ID", thisAcO2OEcomProductOption.O2OEcom_OptionValue_Product_Option_Value_ID.ToString)
                                                .AddWithValue("O2OEcom_OptionValue_ID", thisAcO2OEcomProductOption.O2OEcom_OptionValue_ID.ToString)
                                                .AddWithValue("O2OEcom_OptionValue_Name", thisAcO2OEcomProductOption.O2OEcom_OptionValue_Name)
                                                .AddWithValue("O2OEcom_OptionValue_Quantity", thisAcO2OEcomProductOption.O2OEcom_OptionValue_Quantity)
                                                .AddWithValue("O2OEcom_OptionValue_SKU", thisAcO2OEcomProductOption.O2OEcom_OptionValue_SKU)
                                                .AddWithValue("UserID", "SMART")
                                            End With

                                            thisAcO2OEcomProductOptionAddNewUpdateExists.ExecuteNonQuery()

                                        Next

                                    End With
                                Next

                            Else
                                ' Products without options are flagged "N", so the saved master
                                ' always carries one of the two flags.
                                thisAcO2OEcomProductM.O2OEcom_Has_Options = "N"
                            End If


                            ' These fields are copied as received, and they are only set after the
                            ' child rows above have already been written.
                            .O2OEcom_Minimum = thisProductProduct.minimum
                            .O2OEcom_UPC = thisProductProduct.upc
                            .O2OEcom_EAN = thisProductProduct.ean
                            .O2OEcom_JAN = thisProductProduct.jan
                            .O2OEcom_ISBN = thisProductProduct.isbn
                            .O2OEcom_MPN = thisProductProduct.mpn
                            .O2OEcom_Location = thisProductProduct.location
                            .O2OEcom_Stock_Status = thisProductProduct.stock_status
                            If Not thisProductProduct.manufacturer_id Is Nothing Then .O2OEcom_Manufacturer_ID = thisProductProduct.manufacturer_id
                            .O2OEcom_Tax_Class_ID = thisProductProduct.tax_class_id
                            ' IsDate guards the conversion, so missing or invalid dates leave the
                            ' property at its default instead of throwing. For example,
                            ' "0000-00-00" fails IsDate because month 0 does not exist.
                            If IsDate(thisProductProduct.date_available) = True Then
                                .O2OEcom_Date_Available = Convert.ToDateTime(thisProductProduct.date_available)
                            End If
                            .O2OEcom_Weight = thisProductProduct.weight
                            .O2OEcom_Weight_Class_ID = thisProductProduct.weight_class_id
                            .O2OEcom_Length = thisProductProduct.length
                            .O2OEcom_Width = thisProductProduct.width
                            .O2OEcom_Height = thisProductProduct.height
                            .O2OEcom_Length_Class_ID = thisProductProduct.length_class_id
                            .O2OEcom_Subtract = thisProductProduct.subtract
                            ' Text such as "3" becomes 3, and Nothing becomes 0. Non-numeric text
                            ' throws.
                            .O2OEcom_Sort_Order = Convert.ToInt32(thisProductProduct.sort_order)
                            .O2OEcom_Status = thisProductProduct.status
                            If IsDate(thisProductProduct.date_added) = True Then .O2OEcom_Date_Added = Convert.ToDateTime(thisProductProduct.date_added)
                            If IsDate(thisProductProduct.date_modified) = True Then .O2OEcom_Date_Modified = Convert.ToDateTime(thisProductProduct.date_modified)
                            .O2OEcom_Viewed = thisProductProduct.viewed
                            .O2OEcom_Weight_Class = thisProductProduct.weight_class
                            .O2OEcom_Length_Class = thisProductProduct.length_class
                            ' In Visual Basic, Nothing compares equal to String.Empty, so both an
                            ' empty and a missing reward leave the property unset. The same
                            ' applies to points on the next line.
                            If thisProductProduct.reward <> String.Empty Then .O2OEcom_Reward = thisProductProduct.reward
                            If thisProductProduct.points <> String.Empty Then .O2OEcom_Points = thisProductProduct.points
                            .O2OEcom_Keyword = thisProductProduct.keyword
                            .O2OEcom_Shipping = thisProductProduct.shipping

                            'Category
                            Dim thisCategoryList As New List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Category)
                            ' Categories arrive as a dictionary of lists. The keys are ignored,
                            ' and all categories are flattened into one list before saving.
                            If Not thisProductProduct.category Is Nothing Then
                                For Each thisKeyValueCategory As KeyValuePair(Of String, List(Of SmartO2OEcom_ProductsAPI_GetProducts_Products_Category)) In thisProductProduct.category
                                    For Each thisCategory As SmartO2OEcom_ProductsAPI_GetProducts_Products_Category In thisKeyValueCategory.Value
                                        thisCategoryList.Add(thisCategory)
                                    Next
                                Next

                                For Each thisCategory As SmartO2OEcom_ProductsAPI_GetProducts_Products_Category In thisCategoryList
                                    ' One procedure call is made per category, linked to the
                                    ' product through the store, company and product IDs.
                                    Dim thisAcO2OEcomProductCategoryAddNewUpdateExists As New SqlCommand("pfims51310AcO2OEcomProductCategoryAddNewUpdateExists", thisConnection)
                                    thisAcO2OEcomProductCategoryAddNewUpdateExists.CommandType = CommandType.StoredProcedure
                                    thisAcO2OEcomProductCategoryAddNewUpdateExists.CommandTimeout = 600

                                    With thisAcO2OEcomProductCategoryAddNewUpdateExists.Parameters
                                        .AddWithValue("AcO2OEcomProductCategoryID", Guid.NewGuid.ToString)
                                        .AddWithValue("AcO2OEcomStoreID", thisAcO2OEcomProductM.AcO2OEcomStoreID)
                                        .AddWithValue("AcCompanyID", thisAcO2OEcomProductM.AcCompanyID)
                                        .AddWithValue("O2OEcom_Product_ID", thisAcO2OEcomProductM.O2OEcom_ID.ToString)
                                        ' The category ID is sent as text, while sort order and
                                        ' language ID below are passed with their original types.
                                        .AddWithValue("O2OEcom_Category_ID", thisCategory.category_id.ToString)
                                        .AddWithValue("O2OEcom_Category_Name", thisCategory.name)
                                        .AddWithValue("O2OEcom_Category_Description", thisCategory.description)
                                        .AddWithValue("O2OEcom_Category_Sort_Order", thisCategory.sort_order)
                                        .AddWithValue("O2OEcom_Category_Meta_Description", thisCategory.meta_description)
                                        .AddWithValue("O2OEcom_Category_Meta_Keyword", thisCategory.meta_keyword)
                                        .AddWithValue("O2OEcom_Category_Language_ID", thisCategory.language_id)
                                        .AddWithValue("UserID", "SMART")
                                    End With

                                    thisAcO2OEcomProductCategoryAddNewUpdateExists.ExecuteNonQuery()
                                Next

                            End If

                            ' Quantity and currency fields are copied as received, with no
                            ' conversion.
                            .O2OEcom_Quantity = thisProductProduct.quantity
                            .O2OEcom_Currency_ID = thisProductProduct.currency_id
                            .O2OEcom_Currency_Code = thisProductProduct.currency_code
                            .O2OEcom_Currency_Value = thisProductProduct.currency_value

                            ' Create and edit audit fields get the same user and timestamp, so a
                            ' new record shows no edit after its creation.
                            .CreateBy = "SMART"
                            .CreateDate = Now()
                            .EditBy = .CreateBy
                            .EditDate = .CreateDate

                            ' The stamp starts at 0 on every download.
                            .Stamp = 0
                            ' The product master is saved last, after its attributes, option
                            ' values and categories have already been written.
                            DoO2OProductSaveToDatabase(thisAcO2OEcomProductM, thisConnection)

                        End With

                    Next

                Next

            Else
                ' Only the store's ID is recorded, one per line. The API error text is not
                ' included.
                thisStrError.AppendLine(thisRow("AcO2OEcomStoreID").ToString)
            End If


            i += 1

            ' The flag must be exactly "Y", and the comparison is case-sensitive. This step runs
            ' after all of the store's products are saved, and it also runs when the fetch failed.
            If thisRow("IsMatchWithStockID").ToString = "Y" Then

                ' The procedure receives only the company and store IDs, so any matching it does
                ' covers the store's rows as a whole.
                Dim thisAcO2OEcomProductSKUMatchStock As New SqlCommand("pfO2OEcomProductSKUMatchStock", thisConnection)
                thisAcO2OEcomProductSKUMatchStock.CommandType = CommandType.StoredProcedure
                thisAcO2OEcomProductSKUMatchStock.CommandTimeout = 600

                With thisAcO2OEcomProductSKUMatchStock.Parameters
                    .AddWithValue("AcCompanyID", thisRow("AcCompanyID").ToString)
                    .AddWithValue("AcO2OEcomStoreID", thisO2OEcomStore.AcO2OEcomStoreID)
                End With

                thisAcO2OEcomProductSKUMatchStock.ExecuteNonQuery()

            End If

            ' Checked independently of the stock flag. When both flags are "Y", stock matching
            ' always runs before barcode matching.
            If thisRow("IsMatchWithBarcode").ToString = "Y" Then
                Dim thisAcO2OEcomProductSKUMatchBarcode As New SqlCommand("pfO2OEcomProductSKUMatchBarcode", thisConnection)
                thisAcO2OEcomProductSKUMatchBarcode.CommandType = CommandType.StoredProcedure
                thisAcO2OEcomProductSKUMatchBarcode.CommandTimeout = 600

                With thisAcO2OEcomProductSKUMatchBarcode.Parameters
                    .AddWithValue("AcCompanyID", thisRow("AcCompanyID").ToString)
                    .AddWithValue("AcO2OEcomStoreID", thisO2OEcomStore.AcO2OEcomStoreID)
                End With

                thisAcO2OEcomProductSKUMatchBarcode.ExecuteNonQuery()
            End If

            ' These two downloads run for every loaded store, after its products and matching,
            ' regardless of whether the product fetch succeeded.
            DoGetO2OEcomProductOptions(thisO2OEcomStore, thisRow("AcCompanyID").ToString, thisConnection)
            DoGetO2OEcomManufacturer(thisO2OEcomStore, thisRow("AcCompanyID").ToString, thisConnection)

        End While

        ' AppendLine adds a line break after each failed store ID, so a non-empty result ends with
        ' a line break.
        Return thisStrError.ToString
    End Function

End Class
