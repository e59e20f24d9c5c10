' Pushes stock levels from the local database to Shopee for every active store set to auto-sync
' quantity, and returns any failures as text. DoProcess_Sync_Shopee_Quantity loops over those
' stores and reads each store's products through a company-scoped or location-scoped stored
' procedure. It subtracts the pending quantity from GetShopeePendingQuantity and calls the Shopee
' stock update only when the result differs from the stored Shopee stock. Each confirmed model is
' written back locally, and the store's LastSyncDate advances only when no product of that store
' failed. The pbarMaster and lblProgress properties must be assigned before the call, since
' progress is reported through them on the calling thread.
Imports System.IO.Ports
Imports CsvHelper
Imports Newtonsoft.Json
Imports ValbeRo.POSIntegrationService
Imports ValbeRo.SmartPaymentGateway
Imports ValbeRo.SalesChannel

Partial Public Class SmartSyncManager
    ''' <summary>
    ''' Progress bar assigned by the caller; its maximum is reset to each store's product count, and
    ''' it is left at 100 of 100 when all stores are done.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Status label assigned by the caller; it shows the current step and SKU with an item counter
    ''' for the current store.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

    ''' <summary>
    ''' Returns one line per failed product or model across all stores, or an empty string when
    ''' every update went through. The same connection serves every query, and it must already be
    ''' open for the ExecuteNonQuery calls.
    ''' </summary>
    Public Function DoProcess_Sync_Shopee_Quantity(paramConnection As SqlClient.SqlConnection) As String
        Dim connMain As SqlClient.SqlConnection = paramConnection

        Dim intItemNo As Integer = 0
        Dim intRowCount As Integer = 0

        Dim dtShopee As New DataTable

        ' Only active stores that have an ID and have auto-sync quantity flagged 'Y' are read;
        ' with no rows the loop is skipped and an empty string is returned.
        Using adapShopee As New SqlClient.SqlDataAdapter("SELECT * FROM AcShopeeStore WHERE IsActive = 'Y' AND AcShopeeStoreID IS NOT NULL AND IsAutoSyncQuantity = 'Y'", connMain)
            adapShopee.Fill(dtShopee)
            Application.DoEvents()
        End Using

        Dim intStoreCounter As Integer = 0
        Dim strErrorMessage As New System.Text.StringBuilder
        While intStoreCounter < dtShopee.Rows.Count
            ' Cleared by any caught error for the current store only, so a failure in one store
            ' does not stop the stores after it.
            Dim blnSuccess As Boolean = True
            ' Taken before the product query and backdated ten minutes, so the next run's
            ' LastSyncDate filter reaches back over the time this run spent reading; a run
            ' starting at minute 30 saves minute 20.
            Dim dtUpdateTime As DateTime = DateTime.Now.AddMinutes(-10)
            'Get the current store

            Dim drwCurrent As DataRow = dtShopee.Rows(intStoreCounter)
            ' Built from the store row; it supplies the store ID and the API URL and credentials
            ' used for every product of this store.
            Dim smartShopeeOp As New SmartShopeeOPStoreV2(drwCurrent)

            intItemNo = 0

            lblProgress.Text = "Retrieving Shopee Products..."

            Dim dtProducts As New DataTable

            ' The comparison ignores case; any other value, including an empty one, takes the
            ' location branch, which also passes AcLocationID.
            If drwCurrent("AutoSyncQuantitySelection").ToString.ToUpper = "COMPANY" Then
                ' Get Product Listing via company
                Using productAdapter As New SqlClient.SqlDataAdapter("pfMarketplaceShopeeSyncQuantityGetProductsByCompany", connMain)
                    productAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    productAdapter.SelectCommand.CommandTimeout = 3000
                    With productAdapter.SelectCommand.Parameters
                        .AddWithValue("AcCompanyID", drwCurrent("AcCompanyID").ToString)
                        .AddWithValue("AcShopeeStoreID", smartShopeeOp.AcShopeeStoreID)
                        .AddWithValue("LastSyncDate", drwCurrent("LastSyncDate"))
                    End With
                    productAdapter.Fill(dtProducts)
                End Using
            Else
                ' Get Product Listing via location
                Using productAdapter As New SqlClient.SqlDataAdapter("pfMarketplaceShopeeSyncQuantityGetProductsByLocation", connMain)
                    productAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                    productAdapter.SelectCommand.CommandTimeout = 3000
                    With productAdapter.SelectCommand.Parameters
                        .AddWithValue("AcCompanyID", drwCurrent("AcCompanyID").ToString)
                        .AddWithValue("AcShopeeStoreID", smartShopeeOp.AcShopeeStoreID)
                        .AddWithValue("LastSyncDate", drwCurrent("LastSyncDate"))
                        .AddWithValue("AcLocationID", drwCurrent("AcLocationID").ToString)
                    End With
                    productAdapter.Fill(dtProducts)
                End Using
            End If

            ' The progress bar restarts for each store and counts that store's products only.
            intRowCount = dtProducts.Rows.Count
            pbarMaster.Properties.Maximum = intRowCount
            pbarMaster.Position = 0

            For Each drwProduct As DataRow In dtProducts.Rows
                intItemNo += 1
                lblProgress.Text = $"Synchronizing Shopee Quantity | Product SKU: {drwProduct("ShopeeItemSKU").ToString} [{intItemNo.ToString} / {intRowCount.ToString}]..."
                pbarMaster.Position += 1
                Application.DoEvents()

                Dim strItemID As String = drwProduct("ShopeeItemID").ToString
                Dim strVariantID As String = drwProduct("ShopeeItemVariationID").ToString
                Dim strItemSKU As String = drwProduct("ShopeeItemSKU").ToString

                ' Both stock columns are converted implicitly to Integer.
                Dim intCurrentStock As Integer = drwProduct("StockQuantity")
                Dim intShopeeStock As Integer = drwProduct("ShopeeStock")


                lblProgress.Text = $"Calculating pending quantity | Product SKU: {drwProduct("ShopeeItemSKU").ToString()} [{intItemNo.ToString} / {intRowCount.ToString}]..."
                Application.DoEvents()

                ' Example: stock 12 with 2 pending against a ShopeeStock of 10 gives 10, which is
                ' equal, so no API call is made. A negative result such as -3 never equals a
                ' ShopeeStock of 0, so 0 is sent on every run.
                Dim intAvailableStock As Integer = intCurrentStock - GetShopeePendingQuantity(strItemID, smartShopeeOp.AcShopeeStoreID, drwCurrent("AcCompanyID").ToString(), strVariantID, connMain)
                If intAvailableStock = intShopeeStock Then
                    Continue For
                End If

                Try
                    lblProgress.Text = $"Updating quantity | Product SKU: {drwProduct("ShopeeItemSKU").ToString} [{intItemNo.ToString} / {intRowCount.ToString}]..."
                    Application.DoEvents()

                    Dim apibody As New SmartShopee.V2.POCO.Product_UpdateStock_RequestBody

                    Dim intStock As Integer = 0
                    ' Stock minus pending is sent, and zero or less is sent as 0. Example: stock 12
                    ' with 2 pending sends 10, and -3 sends 0.
                    If intAvailableStock > 0 Then
                        intStock = intAvailableStock
                    End If

                    ' Holds a single stock entry for this model with a single seller stock value;
                    ' Product_UpdateStock receives this array, while apibody is only read later
                    ' for its item_id.
                    Dim lst As New List(Of SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.StockList)
                    apibody.item_id = strItemID
                    With apibody
                        Dim stocklist As New SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.StockList
                        stocklist.model_id = strVariantID
                        Dim sellerstock As New List(Of SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.SellerStock)
                        Dim seller As New SmartShopee.V2.POCO.Product_UpdateStock_RequestBody.SellerStock

                        seller.stock = intStock

                        sellerstock.Add(seller)
                        stocklist.seller_stock = sellerstock.ToArray
                        lst.Add(stocklist)

                        .stock_list = lst.ToArray

                    End With
                    Try
                        ' A manager with a new access token is requested for each product, using
                        ' this store's partner and shop credentials.
                        Dim apiResult As SmartShopee.V2.POCO.Product_UpdateStock_Response = SmartShopeeOPManagerV2Factory.GetInstance.GetManagerWithNewAccessToken(connMain, smartShopeeOp.ShopeeAPIURL, smartShopeeOp.ShopeePartnerID, smartShopeeOp.ShopeePartnerKey, smartShopeeOp.ShopeeShopID).Product_UpdateStock(strItemID, lst.ToArray)
                        ' Each failed model adds its own error line and marks the store
                        ' unsuccessful, so LastSyncDate is not advanced.
                        If apiResult.response.failure_list.Length > 0 Then
                            blnSuccess = False
                            For Each failure In apiResult.response.failure_list
                                Dim strJsonString As String = SmartShopee.V2.Shopee_WebRequestInfo_Container.GetInstance.ResponseBody
                                strErrorMessage.AppendLine($"Store: {smartShopeeOp.AcShopeeStoreID}, SKU: {strItemSKU}, Reason: {failure.failed_reason}")
                            Next
                        End If
                        ' Models reported as successful are saved even when others in the same
                        ' response failed.
                        If apiResult.response.success_list.Length > 0 Then
                            For Each successItem In apiResult.response.success_list
                                Dim strJsonString As String = SmartShopee.V2.Shopee_WebRequestInfo_Container.GetInstance.ResponseBody
                                lblProgress.Text = $"Saving product | Product SKU: {strItemSKU} [{intItemNo.ToString} / {intRowCount.ToString}]..."
                                Application.DoEvents()

                                ' The script text from GenerateScript runs as a plain text
                                ' command; the stock saved is the value Shopee returned in the
                                ' success entry, not intStock.
                                Dim updatecmd As New SymeTra("EXEC pfMarketplaceShopeeProductUpdateStock @AcShopeeStoreID#s, @AcCompanyID#s, @SHP_Item_ID#n, @SHP_Variation_ID#n, @Stock#n, @UserID#s")
                                updatecmd.SetParameter("AcShopeeStoreID", smartShopeeOp.AcShopeeStoreID, True)
                                updatecmd.SetParameter("AcCompanyID", drwCurrent("AcCompanyID").ToString, True)
                                updatecmd.SetParameter("SHP_Item_ID", apibody.item_id)
                                updatecmd.SetParameter("SHP_Variation_ID", successItem.model_id)
                                updatecmd.SetParameter("Stock", successItem.stock)
                                updatecmd.SetParameter("UserID", "SMART", True)

                                Dim cmdupdate As New SqlClient.SqlCommand(updatecmd.GenerateScript(False), connMain)

                                With cmdupdate
                                    .CommandType = CommandType.Text
                                    .CommandTimeout = 600
                                End With

                                cmdupdate.ExecuteNonQuery()
                            Next
                        End If

                    Catch webex As SmartShopee.V2.ShopeeV2OPAPI_WebException
                        ' A caught exception, like a failed model, keeps this store's
                        ' LastSyncDate unchanged, so the product is read again on the next run.
                        blnSuccess = False
                        strErrorMessage.AppendLine($"Store: {smartShopeeOp.AcShopeeStoreID}, SKU: {strItemSKU}, Error: {webex.Message}")
                    End Try
                Catch ex As Exception
                    blnSuccess = False
                    strErrorMessage.AppendLine($"Store: {smartShopeeOp.AcShopeeStoreID}, Product ID: {strItemID.ToString}, Variation ID: {strVariantID.ToString}, Error: {ex.Message}")
                End Try
            Next

            If blnSuccess Then
                ' The row is matched on both store and company ID, and Stamp is incremented along
                ' with the edit fields.
                Using cmd As New SqlClient.SqlCommand("UPDATE AcShopeeStore SET LastSyncDate = @LastSyncDate, EditBy = @EditBy, EditDate = @EditDate, Stamp = Stamp + 1 WHERE AcShopeeStoreID = @AcShopeeStoreID AND AcCompanyID = @AcCompanyID", connMain)
                    cmd.CommandTimeout = 3000
                    cmd.CommandType = CommandType.Text
                    With cmd.Parameters
                        .AddWithValue("LastSyncDate", dtUpdateTime)
                        .AddWithValue("EditBy", "SMART")
                        .AddWithValue("EditDate", DateTime.Now)
                        .AddWithValue("AcShopeeStoreID", smartShopeeOp.AcShopeeStoreID)
                        .AddWithValue("AcCompanyID", drwCurrent("AcCompanyID").ToString)
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            End If

            intStoreCounter += 1
        End While

        ' Marks the bar complete after all stores, including when there were none.
        pbarMaster.Properties.Maximum = 100
        pbarMaster.Position = 100

        lblProgress.Text = "Process Completed"
        Application.DoEvents()

        Return strErrorMessage.ToString()
    End Function

    ''' <summary>
    ''' Returns the PendingQuantity of the last row the stored procedure produces, or 0 when it
    ''' produces no rows.
    ''' </summary>
    Private Function GetShopeePendingQuantity(paramProductID As String, paramStoreID As String, paramCompanyID As String, paramVariantID As String, paramConnection As SqlClient.SqlConnection) As Integer
        Dim intResult As Integer = 0

        Dim tblResult As New DataTable

        Using adapShopee As New SqlClient.SqlDataAdapter("pfMarketplaceShopeeSyncQuantityGetPendingQuantity", paramConnection)
            With adapShopee
                .SelectCommand.CommandType = CommandType.StoredProcedure
                .SelectCommand.CommandTimeout = 600
                With .SelectCommand.Parameters
                    .AddWithValue("AcCompanyID", paramCompanyID)
                    .AddWithValue("AcShopeeStoreID", paramStoreID)
                    .AddWithValue("ShopeeItemID", paramProductID)
                    .AddWithValue("ShopeeVariantID", paramVariantID)
                End With
            End With
            adapShopee.Fill(tblResult)
        End Using

        ' Each row overwrites intResult, so only the last row counts.
        For Each rowQuantity As DataRow In tblResult.Rows
            intResult = rowQuantity("PendingQuantity")
        Next

        Return intResult
    End Function

End Class
