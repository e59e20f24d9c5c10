' Pushes local stock levels to each CalteVan store flagged for automatic quantity sync and returns
' any failures as text. DoProcess_Sync_CalteVan_Quantity reads the eligible stores and fetches
' each store's products through a stored procedure chosen by company or by location. It subtracts
' pending quantity using GetPendingQuantity, and for each product whose adjusted stock differs
' from the marketplace quantity it sends a product update and then one inventory update covering
' all of the store's channels. CalculateMainQuantity supplies the parent quantity for variant
' products. Every query shares the one connection passed in, and pbarMaster and lblProgress must
' be assigned before the sync starts.
Imports System.Data.SqlClient
Imports System.Text
Imports DevExpress.Utils.Filtering.Internal
Imports DevExpress.XtraEditors
Imports DevExpress.XtraExport.Helpers
Imports Lazop.Api
Imports Newtonsoft.Json
Imports Stimulsoft.Base.Serializing
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Units

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Reset for every store: its maximum becomes that store's product count and it advances once
    ''' per product. At the end of the run it is set to a full 100 of 100.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Shows the current phase and the product SKU being synced. It is written on every iteration
    ''' without a null check, so it must be set before the sync runs.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

#Region "CalteVan Sync Quantity Process"
    ''' <summary>
    ''' Returns an empty string when every remote call succeeded. Otherwise each failed call adds
    ''' two lines, one with the store and product IDs and one with the failure message.
    ''' Application.DoEvents keeps the UI responsive while this runs on the UI thread. The
    ''' connection must already be open, because the final UPDATE uses ExecuteNonQuery, which does
    ''' not open it.
    ''' </summary>
    Public Function DoProcess_Sync_CalteVan_Quantity(paramConnection As SqlClient.SqlConnection) As String
        Dim _currConn As SqlClient.SqlConnection = paramConnection
        Dim _countProgress As Integer = 0
        Dim _countDataLoop As Integer = 0
        Dim _dtStore As New DataTable()

        ' Only active stores that have an ID and opt in to automatic quantity sync are processed.
        ' The rows are loaded once, before the loop, so LastSyncDate values written during this
        ' pass do not affect which stores are visited.
        Using _adapt As New SqlClient.SqlDataAdapter("SELECT * FROM AcCalteVanStore WHERE IsActive = 'Y' AND AcCalteVanStoreID IS NOT NULL AND IsAutoSyncQuantity = 'Y'", _currConn)
            _adapt.Fill(_dtStore)
            Application.DoEvents()
        End Using

        Dim i As Integer = 0
        Dim _faultMessage As New StringBuilder()

        While i < _dtStore.Rows.Count

            Dim _currRow As DataRow = _dtStore.Rows(i)
            Dim _smartCalteVanStore As New SmartCalteVanStore(_currRow)
            Dim _isSuccess As Boolean = True
            ' Taken before any product is fetched and set ten minutes back. When it becomes the
            ' next run's LastSyncDate, the next query window starts earlier than this store's
            ' processing did, so changes made meanwhile are picked up again.
            Dim _setLastSyncDate As Date = Date.Now.AddMinutes(-10)
            _countProgress = 0

            lblProgress.Text = "Retrieving CalteVan Products..."
            Dim _dtProduct As New DataTable()

            ' The selection is compared case-insensitively. Any other value, including an empty
            ' one, uses the location procedure, which adds AcLocationID as a filter on top of
            ' company, store and LastSyncDate.
            If _currRow("AutoSyncQuantitySelection").ToString().ToUpper() = "COMPANY" Then
                Using _adapt As New SqlClient.SqlDataAdapter("pfMarketplaceCalteVanSyncQuantityGetProductsByCompany", _currConn)
                    With _adapt
                        .SelectCommand.CommandType = CommandType.StoredProcedure
                        .SelectCommand.CommandTimeout = 600

                        With .SelectCommand.Parameters
                            .AddWithValue("AcCompanyID", _currRow("AcCompanyID").ToString())
                            .AddWithValue("AcCalteVanStoreID", _smartCalteVanStore.AcCalteVanStoreID)
                            .AddWithValue("LastSyncDate", _currRow("LastSyncDate"))
                        End With

                        .Fill(_dtProduct)
                    End With
                End Using
            Else
                Using _adapt As New SqlClient.SqlDataAdapter("pfMarketplaceCalteVanSyncQuantityGetProductsByLocation", _currConn)
                    With _adapt
                        .SelectCommand.CommandType = CommandType.StoredProcedure
                        .SelectCommand.CommandTimeout = 600

                        With .SelectCommand.Parameters
                            .AddWithValue("AcCompanyID", _currRow("AcCompanyID").ToString())
                            .AddWithValue("AcCalteVanStoreID", _smartCalteVanStore.AcCalteVanStoreID)
                            .AddWithValue("LastSyncDate", _currRow("LastSyncDate"))
                            .AddWithValue("AcLocationID", _currRow("AcLocationID").ToString())
                        End With

                        .Fill(_dtProduct)
                    End With
                End Using
            End If

            ' The progress count covers this store's products only and restarts at zero for the
            ' next store.
            _countDataLoop = _dtProduct.Rows.Count
            pbarMaster.Properties.Maximum = _countDataLoop
            pbarMaster.Position = 0

            For Each _currRowDetail As DataRow In _dtProduct.Rows
                _countProgress += 1
                lblProgress.Text = String.Format("Synchronizing CalteVan Quantity | Product SKU: {0} [{1} / {2}]...", _currRowDetail("CalteVan_ProductSKU").ToString(), _countProgress.ToString(), _countDataLoop.ToString())
                pbarMaster.Position += 1
                Application.DoEvents()
                Dim calteVan_ProductID As String = _currRowDetail("CalteVan_ProductID").ToString()
                Dim calteVan_VariantOptionValueID As String = _currRowDetail("CalteVan_VariantOptionValueID").ToString()
                Dim hasVariant As Boolean = False

                Dim calteVan_ProductSKU As String = _currRowDetail("CalteVan_ProductSKU").ToString()
                ' CInt throws on DBNull, so both procedures must return non-null StockQuantity and
                ' CalteVan_Quantity. An exception here ends the whole run, and later stores are
                ' not processed.
                Dim stockQuantity As Integer = CInt(_currRowDetail("StockQuantity"))
                Dim calteVan_Quantity As Integer = CInt(_currRowDetail("CalteVan_Quantity"))

                ' Subtract the pending quantity of the product
                stockQuantity -= GetPendingQuantity(calteVan_ProductID, _smartCalteVanStore.AcCalteVanStoreID, _currRow("AcCompanyID").ToString(), calteVan_VariantOptionValueID, _currConn)

                ' GetPendingQuantity has already been subtracted above. For example, stock 10 with
                ' 3 pending gives 7. If the marketplace already shows 7, nothing is sent for this
                ' product. If it shows 5, the product update and the channel update below both
                ' carry 7.
                If stockQuantity <> calteVan_Quantity Then
                    Dim _smartCalteVanManager As New SmartCalteVanManager(_smartCalteVanStore)
                    ' If Product has Variant
                    If calteVan_VariantOptionValueID = String.Empty Then
                        hasVariant = False
                    Else
                        hasVariant = True
                    End If

                    ' Carries model, price and quantity. For a variant it also carries exactly one
                    ' option holding exactly one option value, so the payload describes only the
                    ' variant row being synced, with its own adjusted stock.
                    Dim _productToUpdate As New SmartCalteVan_ProductAPI_UpdateProduct_Product

                    With _productToUpdate
                        .model = _currRowDetail("CalteVan_ProductSKU").ToString()
                        .price = _currRowDetail("CalteVan_ProductPrice").ToString()

                        If hasVariant Then
                            _productToUpdate.product_option = New List(Of SmartCalteVan_ProductAPI_UpdateProduct_Product_Option)

                            Dim _productOptionToUpdate As New SmartCalteVan_ProductAPI_UpdateProduct_Product_Option()
                            _productOptionToUpdate.option_id = _currRowDetail("CalteVan_OptionID").ToString()
                            _productOptionToUpdate.product_option_id = _currRowDetail("CalteVan_ProductOptionID").ToString()
                            _productOptionToUpdate.name = _currRowDetail("CalteVan_OptionName").ToString()
                            _productOptionToUpdate.type = _currRowDetail("CalteVan_OptionType").ToString()
                            _productOptionToUpdate.required = _currRowDetail("CalteVan_OptionRequired").ToString()
                            _productToUpdate.product_option.Add(_productOptionToUpdate)

                            _productOptionToUpdate.product_option_value = New List(Of SmartCalteVan_ProductAPI_UpdateProduct_Product_Option_Value)

                            Dim _productOptionValueToUpdate As New SmartCalteVan_ProductAPI_UpdateProduct_Product_Option_Value()
                            _productOptionValueToUpdate.option_value_id = _currRowDetail("CalteVan_VariantOptionValueID").ToString()
                            _productOptionValueToUpdate.product_option_value_id = _currRowDetail("CalteVan_VariantProductOptionValueID").ToString()
                            _productOptionValueToUpdate.price = _currRowDetail("CalteVan_VariantPrice").ToString()
                            _productOptionValueToUpdate.price_prefix = _currRowDetail("CalteVan_VariantPricePrefix").ToString()
                            _productOptionValueToUpdate.quantity = CStr(stockQuantity)
                            _productOptionValueToUpdate.subtract = _currRowDetail("CalteVan_Subtract").ToString()
                            _productOptionValueToUpdate.sku = _currRowDetail("CalteVan_VariantSKU").ToString()
                            _productOptionValueToUpdate.name = _currRowDetail("CalteVan_VariantName").ToString()
                            _productOptionToUpdate.product_option_value.Add(_productOptionValueToUpdate)

                        End If

                        If hasVariant Then
                            ' For a variant, the parent quantity is this variant's adjusted stock
                            ' plus the stored quantities of the product's other variants. Passing
                            ' stockQuantity into the ByRef String parameter converts it to text
                            ' and back.
                            .quantity = CStr(CalculateMainQuantity(calteVan_ProductID, _smartCalteVanStore.AcCalteVanStoreID, _currRow("AcCompanyID").ToString(), calteVan_VariantOptionValueID, stockQuantity, _currConn))
                        Else
                            .quantity = CStr(stockQuantity)
                        End If

                    End With

                    Dim _msgError_UpdateCalteVanProductByID_Price As String = String.Empty
                    Dim _msgFailed_UpdateCalteVanProductByID_Price As String = String.Empty

                    ' On success the product is downloaded again from the store with
                    ' DoDownloadCalteVanProductByID. On failure, the store and product IDs and the
                    ' failed message are added to the report, and _isSuccess is cleared. The
                    ' channel inventory update below runs in both cases.
                    If _smartCalteVanManager.UpdateProductByProductID(_productToUpdate, calteVan_ProductID, _msgError_UpdateCalteVanProductByID_Price, _msgFailed_UpdateCalteVanProductByID_Price) Then

                        DoDownloadCalteVanProductByID(_smartCalteVanStore, calteVan_ProductID, _currRow("AcCompanyID").ToString(), paramConnection)

                    Else
                        _isSuccess = False

                        _faultMessage.AppendLine(String.Format("Store ID: {0}, Product ID: {1}", _smartCalteVanStore.AcCalteVanStoreID, calteVan_ProductID))
                        _faultMessage.AppendLine(String.Format("Error: {0}", _msgFailed_UpdateCalteVanProductByID_Price))
                    End If


                    ' Built for every changed product, but it is only sent when the store has at
                    ' least one channel row.
                    Dim _newUpdateCalteVanQty As New SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory
                    Dim _variantProductQty As New SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory_Products

                    With _variantProductQty
                        If hasVariant Then
                            ' For a variant, the channel inventory is keyed by the variant SKU;
                            ' otherwise it is keyed by the product SKU.
                            .sku = _currRowDetail("CalteVan_VariantSKU").ToString()
                        Else
                            .sku = calteVan_ProductSKU
                        End If

                        ' A negative adjusted stock, where pending exceeds stock, is clamped to
                        ' zero only from this point on. The product update above was already sent
                        ' with the unclamped value.
                        If stockQuantity < 0 Then stockQuantity = 0
                        .quantity = stockQuantity
                    End With

                    Dim _varProdQtyList As New List(Of SmartCalteVan_MarketplaceAPI_UpdateMarketplaceInventory_Products)
                    _varProdQtyList.Add(_variantProductQty)

                    Dim _dtChannel As New DataTable()

                    ' Each channel of the store receives the same single-SKU quantity in one call.
                    ' Ordering by SG_Channel_ID keeps the channel list in a stable order.
                    Using _adapt As New SqlClient.SqlDataAdapter("SELECT * FROM AcCalteVanChannel WHERE AcCompanyID = @AcCompanyID AND AcCalteVanStoreID = @AcCalteVanStoreID ORDER BY SG_Channel_ID", _currConn)
                        With _adapt
                            .SelectCommand.CommandType = CommandType.Text
                            .SelectCommand.CommandTimeout = 600

                            With .SelectCommand.Parameters
                                .AddWithValue("AcCompanyID", _currRow("AcCompanyID").ToString())
                                .AddWithValue("AcCalteVanStoreID", _smartCalteVanStore.AcCalteVanStoreID)
                            End With

                            .Fill(_dtChannel)
                        End With
                    End Using

                    ' A store with no AcCalteVanChannel rows gets its product updated but no
                    ' channel inventory call.
                    If _dtChannel.Rows.Count > 0 Then
                        Dim _channelIDList As New List(Of String)

                        For Each _channelIDRow As DataRow In _dtChannel.Rows
                            _channelIDList.Add(_channelIDRow("SG_Channel_ID").ToString())
                        Next

                        _newUpdateCalteVanQty.channel_id = _channelIDList
                        _newUpdateCalteVanQty.products = _varProdQtyList

                        Dim _msgError_UpdateCalteVanQuantity As String = String.Empty
                        Dim _msgFailed_UpdateCalteVanQuantity As String = String.Empty
                        ' A failed channel update is reported and clears _isSuccess, so this
                        ' store's LastSyncDate does not advance.
                        If Not _smartCalteVanManager.UpdateMarketplaceInventory(_newUpdateCalteVanQty, _msgError_UpdateCalteVanQuantity, _msgFailed_UpdateCalteVanQuantity) Then
                            _isSuccess = False

                            _faultMessage.AppendLine(String.Format("Store ID: {0}, Product ID: {1}", _smartCalteVanStore.AcCalteVanStoreID, calteVan_ProductID))
                            _faultMessage.AppendLine(String.Format("Error: {0}", _msgFailed_UpdateCalteVanQuantity))
                        End If
                    End If

                End If
            Next

            ' One failed call for any product of this store leaves LastSyncDate unchanged, so the
            ' next run fetches the same changed products again. Stamp is incremented on each
            ' successful write. EditBy is fixed to SMART.
            If _isSuccess Then
                Using _cmd As New SqlClient.SqlCommand("UPDATE AcCalteVanStore SET LastSyncDate = @LastSyncDate, EditBy = @EditBy, EditDate = @EditDate, Stamp = Stamp + 1 WHERE AcCalteVanStoreID = @AcCalteVanStoreID AND AcCompanyID = @AcCompanyID", _currConn)
                    With _cmd
                        .CommandTimeout = 600
                        .CommandType = CommandType.Text
                        With .Parameters
                            .AddWithValue("LastSyncDate", _setLastSyncDate)
                            .AddWithValue("EditBy", "SMART")
                            .AddWithValue("EditDate", Date.Now)
                            .AddWithValue("AcCalteVanStoreID", _smartCalteVanStore.AcCalteVanStoreID)
                            .AddWithValue("AcCompanyID", _currRow("AcCompanyID").ToString())
                        End With

                        .ExecuteNonQuery()
                    End With
                End Using
            End If

            ' Moves to the next store. The fault report keeps accumulating across stores.
            i = i + 1
        End While

        ' Leaves the bar full regardless of how many products the last store had, including zero.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100
        lblProgress.Text = "Process Completed"

        Return _faultMessage.ToString()
    End Function

    ''' <summary>
    ''' Adds paramQuantity to the summed SG_Quantity of this product's AcCalteVanProductM rows in
    ''' the same store and company, excluding the row for paramVariantID. For example, other
    ''' variants holding 4 and 8 plus this variant's 7 give 19.
    ''' </summary>
    Private Function CalculateMainQuantity(paramProductID As String, paramStoreID As String, paramCompanyID As String, paramVariantID As String, ByRef paramQuantity As String, paramConnection As SqlClient.SqlConnection) As Integer
        Dim _currConn As SqlClient.SqlConnection = paramConnection
        Dim _dt As New DataTable()

        ' The aggregate without GROUP BY returns exactly one row. ISNULL makes the sum 0 when the
        ' product has no other variant rows, so the result is then just paramQuantity.
        Using _adapt As New SqlClient.SqlDataAdapter("SELECT ISNULL(SUM(SG_Quantity),0) AS SumQuantity FROM AcCalteVanProductM WHERE SG_ID = @SG_ID AND AcCalteVanStoreID = @AcCalteVanStoreID AND AcCompanyID = @AcCompanyID AND NOT SG_Variant_Option_Value_ID = @SG_Variant_Option_Value_ID", _currConn)
            With _adapt
                .SelectCommand.CommandType = CommandType.Text
                .SelectCommand.CommandTimeout = 600

                With .SelectCommand.Parameters
                    .AddWithValue("SG_ID", paramProductID)
                    .AddWithValue("AcCalteVanStoreID", paramStoreID)
                    .AddWithValue("AcCompanyID", paramCompanyID)
                    .AddWithValue("SG_Variant_Option_Value_ID", paramVariantID)
                End With

                .Fill(_dt)
            End With
        End Using
        Dim result As Integer

        If _dt.Rows.Count > 0 Then
            Dim _currRow As DataRow = _dt.Rows(0)

            Dim stockQty As Integer = 0

            ' Check param stock is integer or not
            If paramQuantity <> String.Empty And Not IsNumeric(paramQuantity) Then
                ' An empty quantity string leaves stockQty at 0, so only the other variants' sum
                ' is returned.
                stockQty = Convert.ToInt32(paramQuantity)
            ElseIf paramQuantity <> String.Empty And IsNumeric(paramQuantity) Then
                stockQty = CInt(paramQuantity)
            End If

            ' SumQuantity is converted through its string form. A sum beyond the Integer range
            ' would throw here.
            result = Convert.ToInt32(_currRow("SumQuantity").ToString()) + stockQty
        End If

        ' If the table were empty, result would keep its default of 0.
        Return result
    End Function

    ''' <summary>
    ''' Returns the PendingQuantity produced by the stored procedure for the given product and
    ''' variant within the store and company. The variant ID is an empty string for products without
    ''' variants. If no rows come back the result is 0.
    ''' </summary>
    Private Function GetPendingQuantity(paramProductID As String, paramStoreID As String, paramCompanyID As String, paramVariantID As String, paramConnection As SqlClient.SqlConnection) As Integer
        Dim result As Integer = 0
        Dim _dt As New DataTable()

        Using _adapt As New SqlClient.SqlDataAdapter("pfMarketplaceCalteVanSyncQuantityGetPendingQuantity", paramConnection)
            With _adapt
                .SelectCommand.CommandType = CommandType.StoredProcedure
                .SelectCommand.CommandTimeout = 600

                With .SelectCommand.Parameters
                    .AddWithValue("AcCompanyID", paramCompanyID)
                    .AddWithValue("AcCalteVanStoreID", paramStoreID)
                    .AddWithValue("CalteVanProductID", paramProductID)
                    .AddWithValue("CalteVanVariantID", paramVariantID)
                End With

                .Fill(_dt)
            End With
        End Using

        ' Each row overwrites result, so if several rows are returned the last one wins; the
        ' values are not added together. CInt throws if PendingQuantity is DBNull.
        For Each _currRow As DataRow In _dt.Rows
            result = CInt(_currRow("PendingQuantity"))
        Next

        Return result
    End Function

#End Region

End Class
