' Downloads the product catalogue of each active Shopee store that opts in to automatic download,
' writes it to local tables through stored procedures, and records partner key validation results.
' For each store row, a V2 manager is built with a fresh access token. The helper then returns the
' item-list pages, and each item's base info is fetched and upserted one item at a time. For items
' with models, the model list is also fetched and upserted. Between items the method updates
' pbarMaster and lblProgress directly and pumps the message loop. After each store, optional stock
' and barcode matching procedures run, and Shopee API errors are collected into the returned text
' instead of stopping the loop.
Imports System.Data.SqlClient
Imports System.Text
Imports ValbeRo.SmartShopee
Imports ValbeRo.SmartShopee.V2
Imports ValbeRo.SmartShopee.V2.POCO

Partial Public Class SmartSyncManager

#Region "Protected Function"

    ''' <summary>
    ''' Records the outcome of a partner (Smart) key validation against the AcSSOP
    ''' row of the company it validated. Failures here are logged by exception type only.
    ''' </summary>
    Private Sub DoRecord_Shopee_SSOPResult(ByVal paramAcCompanyID As String, ByVal paramResult As SmartShopeePartnerKeyResult, ByVal paramConnection As SqlConnection, ByVal paramErrors As StringBuilder)
        ' paramConnection must already be open. The Using block disposes the command even when
        ' ExecuteNonQuery throws, and the Catch then adds the line to paramErrors.
        Try
            Using _tranCommand As New SqlCommand("pfAcSSOPUpdateResult", paramConnection)
                _tranCommand.CommandType = Data.CommandType.StoredProcedure
                _tranCommand.CommandTimeout = 600

                _tranCommand.Parameters.AddWithValue("@AcCompanyID", paramAcCompanyID)
                _tranCommand.Parameters.AddWithValue("@LastStatus", paramResult.StatusText)
                _tranCommand.Parameters.AddWithValue("@LastEnvironment", paramResult.Environment)
                ' DurationMs is a Long, so it is capped before CInt to avoid an overflow. For
                ' example, 3,000,000,000 ms is stored as 2,147,483,647, while 1,250 stays 1,250.
                _tranCommand.Parameters.AddWithValue("@LastDurationMs", CInt(Math.Min(paramResult.DurationMs, CLng(Integer.MaxValue))))
                _tranCommand.Parameters.AddWithValue("@LastRevision", paramResult.Revision)
                _tranCommand.Parameters.AddWithValue("@RetryAfterSeconds", paramResult.RetryAfterSeconds)
                _tranCommand.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            ' Recording is best-effort.
            paramErrors.AppendLine(String.Format("[{0}] Smart partner key: the gateway result was not recorded in AcSSOP ({1}).", paramAcCompanyID, ex.GetType().Name))
        End Try
    End Sub

    ''' <summary>
    ''' Returns the error text collected across all stores. It is an empty string when no Shopee API
    ''' error was caught. The connection must be open for the ExecuteNonQuery calls further down.
    ''' </summary>
    Public Function DoProcess_Download_Shopee_Products(ByVal paramConnection As SqlConnection) As String
        Dim _connection As SqlConnection = paramConnection

        Dim _tableShopeeStore As New DataTable
        ' The whole store list is loaded up front. Its row count also supplies the total in the
        ' "[n/total]" part of the progress label.
        Using _da As New SqlDataAdapter("SELECT * FROM AcShopeeStore " &
                                     "WHERE IsActive = 'Y' " &
                                     "AND AcShopeeStoreID IS NOT NULL " &
                                     "AND IsAutoDownloadProducts = 'Y'", _connection)
            _da.Fill(_tableShopeeStore)
            Application.DoEvents()

        End Using

        ' _storeCtr is the zero-based store index. It is shown one-based in the label and advanced
        ' only at the end of each pass.
        Dim _storeCtr = 0
        Dim _errors As New StringBuilder
        Do While _storeCtr < _tableShopeeStore.Rows.Count
            Dim _rowStore As DataRow = _tableShopeeStore.Rows(_storeCtr)

            Dim _storeObject As New SmartShopeeOPStoreV2(_rowStore)

            Dim _managerShopeeV2 As SmartShopeeOPManagerV2 = Nothing
            ' A manager with a new access token is requested on every pass, using that store's own
            ' API URL, partner ID, key and shop ID. Credentials therefore follow the current row.
            _managerShopeeV2 = SmartShopeeOPManagerV2Factory.GetInstance().GetManagerWithNewAccessToken(_connection, _storeObject.ShopeeAPIURL, _storeObject.ShopeePartnerID, _storeObject.ShopeePartnerKey, _storeObject.ShopeeShopID)

            Dim _listResult As New List(Of Product_GetItemList_Response)
            Dim _success As String = String.Empty
            Dim _errorDetail As New StringBuilder

            Dim _helper As New SmartShopeeOPHelperV2
            Try

                ' Each returned page may carry a Nothing response.item. Both passes below skip
                ' such pages instead of failing.
                _listResult = _helper.GetAllShopeeProducts(_managerShopeeV2)

                Dim _maxItems As Integer = 0
                Dim _ctrItems As Integer = 0

                ' This first pass only counts items, so the progress bar gets a true maximum. For
                ' example, pages of 50 and 30 items give a maximum of 80.
                For Each item In _listResult
                    If Not item.response.item Is Nothing Then
                        _maxItems += item.response.item.Length
                    End If
                Next

                pbarMaster.Properties.Maximum = _maxItems
                pbarMaster.Position = 0

                For Each item In _listResult
                    If Not item.response.item Is Nothing Then
                        For Each thisItem In item.response.item
                            Dim _itemID As ULong = thisItem.item_id

                            _ctrItems += 1

                            pbarMaster.Position += 1
                            ' With store "A", the second of three stores, and item 5 of 80, the
                            ' label reads "Downloading from Shopee [A] [2/3], Items 5/80...".
                            lblProgress.Text = String.Format("Downloading from Shopee [{0}] [{1}/{2}], Items {3}/{4}...", _storeObject.ACShopeeStoreDesc, (_storeCtr + 1).ToString, _tableShopeeStore.Rows.Count.ToString, _ctrItems.ToString, _maxItems.ToString)
                            Application.DoEvents()

                            ' Get the Shopee product base info here
                            Dim _listID As New List(Of ULong)
                            _listID.Add(_itemID)
                            ' Each item is requested on its own with a one-element ID list, so
                            ' there is one base-info request per item.
                            Dim _resultBaseInfo As Product_GetItemBaseInfo_Response = _managerShopeeV2.Product_GetItemBaseInfo(_listID.ToArray, False, False)

                            For Each thisResult In _resultBaseInfo.response.item_list
                                ' The raw body is read from the shared container right after the
                                ' base-info call and later stored as SHP_JsonResult. The model
                                ' list call further down reads the same container for its own
                                ' body.
                                Dim _strOutput As String = Shopee_WebRequestInfo_Container.GetInstance.ResponseBody
                                Application.DoEvents()

                                Dim _sqlCommand As New SqlCommand("pfMarketplaceShopeeProductAddNewUpdateExists", _connection)
                                _sqlCommand.CommandType = Data.CommandType.StoredProcedure
                                _sqlCommand.CommandTimeout = 600

                                _sqlCommand.Parameters.AddWithValue("AcShopeeStoreID", _storeObject.AcShopeeStoreID)
                                _sqlCommand.Parameters.AddWithValue("AcCompanyID", _rowStore("AcCompanyID").ToString)
                                _sqlCommand.Parameters.AddWithValue("SHP_Item_ID", Convert.ToInt64(thisResult.item_id))
                                _sqlCommand.Parameters.AddWithValue("SHP_ShopID", _storeObject.ShopeeShopID)
                                _sqlCommand.Parameters.AddWithValue("SHP_Item_SKU", thisResult.item_sku)
                                _sqlCommand.Parameters.AddWithValue("SHP_Status", thisResult.item_status)
                                _sqlCommand.Parameters.AddWithValue("SHP_Name", thisResult.item_name)
                                Dim _strDescription As String = String.Empty
                                ' A "NORMAL" description is used as is. Otherwise the extended
                                ' description's TEXT fields are joined in order. With no
                                ' description_info, an empty string is stored.
                                If thisResult.description_type.ToUpper = "NORMAL" Then
                                    _strDescription = thisResult.description
                                Else
                                    If Not thisResult.description_info Is Nothing Then
                                        ' Only TEXT fields count, and they are joined with no
                                        ' separator. For example, TEXT "Red ", an IMAGE field,
                                        ' then TEXT "shirt" give "Red shirt".
                                        For Each thisDescribe As Product_GetItemBaseInfo_Response.Field_List In thisResult.description_info.extended_description.field_list
                                            If thisDescribe.field_type.ToUpper = "TEXT" Then
                                                _strDescription &= thisDescribe.text
                                            End If

                                        Next
                                    End If

                                End If
                                _sqlCommand.Parameters.AddWithValue("SHP_Description", _strDescription)

                                ' This pass counts the image URLs but stops at nine, so _maxImage
                                ' is the URL count capped at 9. For example, 12 URLs give 9 and 3
                                ' URLs give 3.
                                Dim _imageRunner As Integer = 1
                                Dim _imageArraySize As Integer = 1
                                Dim _imageValue As String = String.Empty
                                Dim _maxImage As Integer = 0
                                For Each thisImage As String In thisResult.image.image_url_list
                                    _maxImage += 1

                                    _imageArraySize += 1
                                    If _imageArraySize > 9 Then
                                        Exit For
                                    End If
                                Next
                                ' Exactly nine parameters, SHP_Image1 to SHP_Image9, are added for
                                ' every item. Slots past _maxImage get an empty string, so 3 URLs
                                ' fill Image1 to Image3 and leave Image4 to Image9 empty.
                                Do While _imageRunner <= 9


                                    _imageValue = String.Empty

                                    If _imageRunner <= _maxImage Then
                                        _imageValue = thisResult.image.image_url_list(_imageRunner - 1)

                                    End If

                                    _sqlCommand.Parameters.AddWithValue(String.Format("SHP_Image{0}", _imageRunner.ToString), _imageValue)
                                    _imageRunner += 1
                                    _imageArraySize += 1
                                Loop

                                ' The currency comes from the price_info entries. When price_info
                                ' is Nothing, an empty string is sent.
                                If Not thisResult.price_info Is Nothing Then
                                    For Each thisData In thisResult.price_info
                                        _sqlCommand.Parameters.AddWithValue("SHP_Currency", thisData.currency)

                                    Next
                                Else
                                    _sqlCommand.Parameters.AddWithValue("SHP_Currency", String.Empty)

                                End If

                                ' has_model becomes a Y/N flag here. The same test later decides
                                ' whether the model list is downloaded.
                                If thisResult.has_model = True Then
                                    _sqlCommand.Parameters.AddWithValue("SHP_HasVariation", "Y")
                                Else
                                    _sqlCommand.Parameters.AddWithValue("SHP_HasVariation", "N")

                                End If

                                If Not thisResult.price_info Is Nothing Then
                                    For Each thisData In thisResult.price_info
                                        _sqlCommand.Parameters.AddWithValue("SHP_Price", thisData.current_price)
                                    Next
                                Else
                                    _sqlCommand.Parameters.AddWithValue("SHP_Price", 0)

                                End If

                                ' Stock is the sum of all seller_stock entries; for example,
                                ' entries of 5 and 7 give 12. A missing stock_info_v2 or
                                ' seller_stock sends 0.
                                If Not thisResult.stock_info_v2 Is Nothing Then
                                    If Not thisResult.stock_info_v2.seller_stock Is Nothing Then
                                        Dim _totalStock As Long = 0
                                        For Each thisData In thisResult.stock_info_v2.seller_stock
                                            _totalStock += thisData.stock
                                        Next
                                        _sqlCommand.Parameters.AddWithValue("SHP_Stock", _totalStock)

                                    Else
                                        _sqlCommand.Parameters.AddWithValue("SHP_Stock", 0)
                                    End If

                                Else
                                    _sqlCommand.Parameters.AddWithValue("SHP_Stock", 0)
                                End If

                                ' Shopee times are Unix seconds added to 1 January 1970, with no
                                ' time zone conversion. For example, a create_time of 86400
                                ' becomes 2 January 1970 00:00.
                                Dim _datetime1970 As New DateTime(1970, 1, 1)
                                Dim _datetime2 As New DateTime(1970, 1, 1)
                                _sqlCommand.Parameters.AddWithValue("SHP_CreateTime", _datetime1970.AddSeconds(thisResult.create_time))
                                _sqlCommand.Parameters.AddWithValue("SHP_UpdateTime", _datetime2.AddSeconds(thisResult.update_time))
                                _sqlCommand.Parameters.AddWithValue("SHP_Weight", thisResult.weight)
                                ' Convert.ToInt64 raises OverflowException for an unsigned ID
                                ' above Int64.MaxValue. That exception is not the type caught
                                ' below, so it would leave the method.
                                _sqlCommand.Parameters.AddWithValue("SHP_Category_ID", Convert.ToInt64(thisResult.category_id))

                                If Not thisResult.price_info Is Nothing Then
                                    For Each thisData In thisResult.price_info
                                        _sqlCommand.Parameters.AddWithValue("SHP_Original_Price", thisData.original_price)
                                    Next

                                Else
                                    _sqlCommand.Parameters.AddWithValue("SHP_Original_Price", 0)
                                End If

                                ' Rating, comment count, sales, views and days to ship are always
                                ' sent as 0 rather than read from the response.
                                _sqlCommand.Parameters.AddWithValue("SHP_Rating_Star", 0)
                                _sqlCommand.Parameters.AddWithValue("SHP_Cmt_Count", 0)

                                _sqlCommand.Parameters.AddWithValue("SHP_Sales", 0)
                                _sqlCommand.Parameters.AddWithValue("SHP_Views", 0)

                                ' The package dimensions are passed through exactly as received in
                                ' the dimension object.
                                _sqlCommand.Parameters.AddWithValue("SHP_Package_Length", thisResult.dimension.package_length)
                                _sqlCommand.Parameters.AddWithValue("SHP_Package_Width", thisResult.dimension.package_width)
                                _sqlCommand.Parameters.AddWithValue("SHP_Package_Height", thisResult.dimension.package_height)

                                _sqlCommand.Parameters.AddWithValue("SHP_Days_To_Shop", 0)
                                ' The product row keeps the raw base-info response body next to
                                ' the parsed fields.
                                _sqlCommand.Parameters.AddWithValue("SHP_JsonResult", _strOutput)

                                _sqlCommand.Parameters.AddWithValue("CreateBy", "SMART")
                                _sqlCommand.Parameters.AddWithValue("EditBy", "SMART")

                                ' Variants are upserted inside this block, before the product
                                ' command runs. So for each item, the variant procedure executes
                                ' ahead of the product procedure.
                                If thisResult.has_model = True Then

                                    ' If the product has variants, download each of them

                                    Dim _resultModels As Product_GetModelList_Response = _managerShopeeV2.Product_GetModelList(_itemID)

                                    Dim _strOutputModel As String = Shopee_WebRequestInfo_Container.GetInstance.ResponseBody

                                    ' Each model gets its own upsert command. It carries the
                                    ' parent's store, company and item IDs, which link the variant
                                    ' rows to the product.
                                    For Each _thisModel As Product_GetModelList_Response.ResponseResult.Models In _resultModels.response.model


                                        Dim _sqlCommandModel As New SqlCommand("pfMarketplaceShopeeProductVarianceAddNewUpdateExists", _connection)
                                        _sqlCommandModel.CommandType = Data.CommandType.StoredProcedure
                                        _sqlCommandModel.CommandTimeout = 600

                                        _sqlCommandModel.Parameters.AddWithValue("AcShopeeStoreID", _storeObject.AcShopeeStoreID)
                                        _sqlCommandModel.Parameters.AddWithValue("AcCompanyID", _rowStore("AcCompanyID").ToString)
                                        _sqlCommandModel.Parameters.AddWithValue("SHP_Item_ID", Convert.ToInt64(thisResult.item_id))


                                        _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_ID", Convert.ToInt64(_thisModel.model_id))
                                        ' A Nothing SKU or name is sent as an empty string.
                                        If Not _thisModel.model_sku Is Nothing Then
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_SKU", _thisModel.model_sku)
                                        Else
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_SKU", String.Empty)
                                        End If
                                        If Not _thisModel.model_name Is Nothing Then
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Name", _thisModel.model_name)
                                        Else
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Name", String.Empty)
                                        End If


                                        If Not _thisModel.price_info Is Nothing Then
                                            For Each thisPrice In _thisModel.price_info
                                                _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Price", thisPrice.current_price)
                                            Next

                                        Else
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Price", 0)

                                        End If


                                        ' Variant stock follows the same summing rule as the
                                        ' product. For example, seller_stock entries of 2 and 3
                                        ' give 5, and a missing list gives 0.
                                        If Not _thisModel.stock_info_v2 Is Nothing AndAlso Not _thisModel.stock_info_v2.seller_stock Is Nothing Then
                                            Dim _totalVariationStock As Long = 0
                                            For Each thisData In _thisModel.stock_info_v2.seller_stock
                                                _totalVariationStock += thisData.stock
                                            Next
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Stock", _totalVariationStock)

                                        Else
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Stock", 0)
                                        End If

                                        ' Status is always empty. The create and update times are
                                        ' the local clock at download time, not Shopee timestamps.
                                        _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Status", String.Empty)
                                        _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_CreateTime", Now)
                                        _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_UpdateTime", Now)

                                        If Not _thisModel.price_info Is Nothing Then
                                            For Each thisData In _thisModel.price_info
                                                _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Original_Price", thisData.original_price)
                                            Next
                                        Else
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Original_Price", 0)

                                        End If

                                        ' promotion_id is narrowed to Int64 by Convert.ToInt64,
                                        ' with the same overflow rule as the item ID.
                                        _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Discount_ID", Convert.ToInt64(_thisModel.promotion_id))
                                        _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_JsonResult", _strOutputModel)

                                        ' The pre-order flag is stored as Y or N, and days_to_ship
                                        ' is passed through unchanged.
                                        If _thisModel.pre_order.is_pre_order = True Then
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Logistic_Is_Pre_Order", "Y")

                                        Else
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Logistic_Is_Pre_Order", "N")

                                        End If
                                        _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Logistic_Days_To_Ship", _thisModel.pre_order.days_to_ship)

                                        ' Whenever stock_info_v2 is present, the reserved and
                                        ' available totals come from its summary_info. Otherwise
                                        ' both are sent as 0.
                                        If Not _thisModel.stock_info_v2 Is Nothing Then
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Total_Reserved_Stock", _thisModel.stock_info_v2.summary_info.total_reserved_stock)
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Total_Available_Stock", _thisModel.stock_info_v2.summary_info.total_available_stock)
                                        Else
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Total_Reserved_Stock", 0)
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Total_Available_Stock", 0)
                                        End If


                                        If Not _thisModel.price_info Is Nothing Then
                                            For Each thisData In _thisModel.price_info
                                                _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Inflated_Price_Of_Current_Price", thisData.inflated_price_of_current_price)
                                                _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Inflated_Price_Of_Original_Price", thisData.inflated_price_of_original_price)
                                            Next

                                        Else
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Inflated_Price_Of_Current_Price", 0)
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Inflated_Price_Of_Original_Price", 0)
                                        End If


                                        If Not _thisModel.stock_info_v2 Is Nothing AndAlso Not _thisModel.stock_info_v2.seller_stock Is Nothing Then
                                            For Each thisData In _thisModel.stock_info_v2.seller_stock
                                                ' A missing location ID is sent as an empty string.
                                                ' Only the first location's ID is sent.
                                                If Not thisData.location_id Is Nothing Then
                                                    _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Location_Id", thisData.location_id)

                                                Else
                                                    _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Location_Id", String.Empty)
                                                End If
                                                Exit For

                                            Next

                                        Else
                                            _sqlCommandModel.Parameters.AddWithValue("SHP_Variation_Location_Id", String.Empty)
                                        End If


                                        _sqlCommandModel.Parameters.AddWithValue("CreateBy", "SMART")
                                        _sqlCommandModel.Parameters.AddWithValue("EditBy", "SMART")


                                        ' Runs once for each model, as soon as all of that model's
                                        ' parameters are set.
                                        _sqlCommandModel.ExecuteNonQuery()

                                    Next
                                End If


                                ' Each command commits on its own, and no transaction wraps them.
                                ' Rows written before an exception therefore stay in place.
                                _sqlCommand.ExecuteNonQuery()


                            Next


                        Next
                    End If

                Next

            Catch ex As ShopeeV2OPAPI_WebException
                ' Only ShopeeV2OPAPI_WebException is handled here. The store's remaining items are
                ' skipped and the API message is added to the error text. Execution then continues
                ' with matching and the next store.
                _errors.AppendLine(String.Format("Error downloading products from Shopee.{0}{0}{1}", vbCrLf, ex.GetShopeeErrorApiPOCO.message))

            End Try
            ' Stock matching runs whenever the store flag is Y, even after a caught API error. It
            ' then works on whatever product rows the store already has.
            If _rowStore("IsMatchWithStockID").ToString = "Y" Then
                Dim _commandStock As New SqlCommand("pfMarketplaceShopeeProductMatchStock", _connection)
                _commandStock.CommandType = Data.CommandType.StoredProcedure
                _commandStock.CommandTimeout = 600
                With _commandStock.Parameters
                    .AddWithValue("AcCompanyID", _rowStore("AcCompanyID").ToString)

                    .AddWithValue("AcShopeeStoreID", _storeObject.AcShopeeStoreID)
                End With
                _commandStock.ExecuteNonQuery()

            End If

            ' Barcode matching runs after stock matching, with the same company and store
            ' parameters, when its own flag is Y.
            If _rowStore("IsMatchWithBarcode").ToString = "Y" Then
                Dim _commandStock As New SqlCommand("pfMarketplaceShopeeProductMatchBarcode", _connection)
                _commandStock.CommandType = Data.CommandType.StoredProcedure
                _commandStock.CommandTimeout = 600
                With _commandStock.Parameters
                    .AddWithValue("AcCompanyID", _rowStore("AcCompanyID").ToString)

                    .AddWithValue("AcShopeeStoreID", _storeObject.AcShopeeStoreID)
                End With
                _commandStock.ExecuteNonQuery()

            End If
            ' The counter advances only here, so an exception that is not caught above ends the
            ' whole loop.
            _storeCtr += 1
        Loop

        ' After all stores, the bar is forced full and the label reads completed, whatever errors
        ' occurred. Callers learn of failures only from the returned text.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"
        Application.DoEvents()
        Return _errors.ToString
    End Function
    ''' <summary>
    ''' Negative values become their absolute value: -3.5 gives 3.5, and 2 stays 2. A missing value
    ''' returns Nothing, which a Decimal result turns into 0.
    ''' </summary>
    Private Function ConvertToPositiveOrZero(Optional ByVal value As Decimal? = Nothing) As Decimal
        If Not value Is Nothing Then
            If value.Value < 0 Then
                Return Math.Abs(value.Value)
            Else
                Return value.Value
            End If
        Else
            Return Nothing
        End If
    End Function

#End Region

End Class
