' Pushes stock quantities from the local database to Lazada for every active store set to
' auto-sync quantity, and returns a text report of the SKUs that failed.
' DoProcess_Sync_Lazada_Quantity loads each store and picks its listings through one of three
' stored procedures. It builds update records whose quantity is stock minus pending quantity and
' sends them in batches of up to 20 rows. Each batch is first looked up on Lazada through
' GetProducts_BySellerSKU, so only pairs that Lazada returns are updated, and each updated SKU is
' then passed to DoDownloadLazadaProductByID. FindSellerSku maps API error details back to a
' seller SKU for the report, and a store's LastSyncDate advances only when no lookup or update for
' that store failed.
Imports System.Data.SqlClient
Imports System.Text
Imports CsvHelper
Imports DevExpress.XtraEditors.FilterEditor
Imports Lazop.Api.Util
Imports Newtonsoft.Json

Partial Public Class SmartSyncManager


    ''' <summary>
    ''' Runs on the form's thread, updating lblProgress and pbarMaster and calling
    ''' Application.DoEvents so they repaint during the long run. The StringBuilder sb and
    ''' totalFailed collect failures across all stores; every other list and dictionary is rebuilt
    ''' for each store. The accumulated report is returned, and it is empty when no failure or API
    ''' error was recorded.
    ''' </summary>
    Public Function DoProcess_Sync_Lazada_Quantity(paramConnection As SqlClient.SqlConnection) As String
        Dim cn As SqlClient.SqlConnection = paramConnection
        Dim intProcess As Integer = 0
        Dim intTotalProcess As Integer = 0
        Dim dtSource As New DataTable
        ' Only stores that are active, have a store ID and are flagged for automatic quantity sync
        ' are processed.
        Using sqlDA As New SqlClient.SqlDataAdapter("SELECT * FROM AcLazadaStore WHERE IsActive = 'Y' " +
                                                    "AND AcLazadaStoreID IS NOT NULL " +
                                                    "AND IsAutoSyncQuantity = 'Y'",
                                                    cn)
            sqlDA.Fill(dtSource)
            Application.DoEvents()
        End Using

        Dim intRow As Integer = 0
        Dim sb As New StringBuilder
        Dim totalFailed As Integer = 0
        While intRow < dtSource.Rows.Count
            Dim isSuccess As Boolean = True
            ' Captured before any API call and set ten minutes back from the start. It becomes the
            ' store's LastSyncDate only when the store finishes without a failure, so a failed
            ' store keeps its old date for the next run's product query.
            Dim dateSyncUpTo As Date = Date.Now.AddMinutes(-10)

            Dim row As DataRow = dtSource.Rows(intRow)
            Dim oStore As New SmartLazadaOPStore(row)

            Dim isMultiWarehouse As Boolean = False
            ' Decides which update path every listing of this store takes: per-warehouse inventory
            ' records when 'Y', single quantity records otherwise.
            If row("IsUpdateToMultiWarehouse").ToString().ToUpper() = "Y" Then
                isMultiWarehouse = True
            End If

            intProcess = 0
            lblProgress.Text = "Retrieving Lazada Products..."

            Dim dtListingToPost As New DataTable()
            ' COMPANY selection is checked first, so a store set to COMPANY loads products by
            ' company even when it is multi-warehouse, while the update path below still follows
            ' isMultiWarehouse. Every procedure receives the store's stored LastSyncDate with a
            ' 600-second timeout, and only the location variant also gets AcLocationID.
            If row("AutoSyncQuantitySelection").ToString.ToUpper = "COMPANY" Then
                Using sqlDA As New SqlClient.SqlDataAdapter("pfMarketplaceLazadaSyncQuantityGetProductsByCompany", cn)
                    sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                    sqlDA.SelectCommand.CommandTimeout = 600
                    With sqlDA.SelectCommand.Parameters
                        .AddWithValue("AcCompanyID", row("AcCompanyID").ToString)
                        .AddWithValue("AcLazadaStoreID", oStore.AcLazadaStoreID)
                        .AddWithValue("LastSyncDate", row("LastSyncDate"))
                    End With
                    sqlDA.Fill(dtListingToPost)
                End Using
            Else
                If Not isMultiWarehouse Then
                    Using sqlDA As New SqlClient.SqlDataAdapter("pfMarketplaceLazadaSyncQuantityGetProductsByLocation", cn)
                        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                        sqlDA.SelectCommand.CommandTimeout = 600
                        With sqlDA.SelectCommand.Parameters
                            .AddWithValue("AcCompanyID", row("AcCompanyID").ToString)
                            .AddWithValue("AcLazadaStoreID", oStore.AcLazadaStoreID)
                            .AddWithValue("LastSyncDate", row("LastSyncDate"))
                            .AddWithValue("AcLocationID", row("AcLocationID").ToString)
                        End With
                        sqlDA.Fill(dtListingToPost)
                    End Using
                Else
                    Using sqlDA As New SqlClient.SqlDataAdapter("pfMarketplaceLazadaSyncQuantityGetProductsByMultiWarehouse", cn)
                        sqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                        sqlDA.SelectCommand.CommandTimeout = 600
                        With sqlDA.SelectCommand.Parameters
                            .AddWithValue("AcCompanyID", row("AcCompanyID").ToString)
                            .AddWithValue("AcLazadaStoreID", oStore.AcLazadaStoreID)
                            .AddWithValue("LastSyncDate", row("LastSyncDate"))
                        End With
                        sqlDA.Fill(dtListingToPost)
                    End Using
                End If
            End If

            intTotalProcess = dtListingToPost.Rows.Count
            pbarMaster.Properties.Maximum = intTotalProcess : pbarMaster.Position = 0

            Dim oManager As New SmartLazadaOPManager(oStore)
                ' A batch is sent when intCounter, which counts listing rows, reaches
                ' intUpdateCount, and intUpdateCount shrinks to the rows that remain. With 45
                ' rows, batches flush at rows 20 and 40, leaving 5. intUpdateCount then becomes 5
                ' and the last batch flushes at row 45, so no tail is left unsent. With 7 rows the
                ' first row sets intUpdateCount to 7.
                Dim intMaxBatchUpdate As Integer = intTotalProcess
                Dim intUpdateCount As Integer = 20
                Dim intCounter As Integer = 1

                '//START DO PROCESS UPDATE QUANTITY
                Dim listOfMultiWarehouseProductToBeUpdated As New List(Of SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity)
                Dim listOfProductToBeUpdated As New List(Of SmartLazadaOP_ProductAPI_UpdatePriceQuantity)
                Dim listOfProductToSync As New List(Of SmartLazadaOP_ProductAPI_UpdatePriceQuantity)
                ' Per-store error grouping: each API error message maps to the seller SKUs it was
                ' reported for, filled from listOfExceptionResponse after all batches are done.
                Dim listOfException As New Dictionary(Of String, List(Of String))
                Dim listOfExceptionResponse As New List(Of SmartLazadaOP_ErrorResponse)
                ' These dictionaries are not cleared between batches, so they hold every record
                ' built for this store, keyed by ItemID_SKUID.
                Dim dictionaryOfMultiWarehouseProductInfo As New Dictionary(Of String, SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity)
                Dim dictionaryOfProductInfo As New Dictionary(Of String, SmartLazadaOP_ProductAPI_UpdatePriceQuantity)
                Dim productInfo As New SmartLazadaOP_ProductAPI_GetProducts
                Dim errorResponse As SmartLazadaOP_ErrorResponse = Nothing
                Dim strError As String = String.Empty
                Dim strData As String = String.Empty
                Dim listOfSellerSku As New List(Of String)
                Dim strSellerSkuList As String = String.Empty
                For Each row1 As DataRow In dtListingToPost.Rows
                    If intMaxBatchUpdate < intUpdateCount Then intUpdateCount = intMaxBatchUpdate
                    intProcess += 1
                    lblProgress.Text = $"Synchronizing Lazada Quantity | Product SKU: {row1("LazadaItemSKU").ToString()} [{intProcess.ToString} / {intTotalProcess.ToString}]..."
                    Me.pbarMaster.Position += 1
                    Application.DoEvents()

                    ' The active warehouse list is queried again for every listing row, and a
                    ' store with no active warehouses builds no record for the row.
                    If isMultiWarehouse Then
                        Dim dtSellerWarehouse As New DataTable
                        Dim sqlScript As New SymeTra("SELECT * FROM AcLazadaWarehouse " +
                                                          "WHERE AcLazadaStoreID = @AcLazadaStoreID#s " +
                                                          "AND IsActive = 'Y'")
                        sqlScript.SetParameter("AcLazadaStoreID", oStore.AcLazadaStoreID, True)

                        Using sqlDA As New SqlClient.SqlDataAdapter(sqlScript.GenerateScript(False), cn)
                            sqlDA.Fill(dtSellerWarehouse)
                            Application.DoEvents()
                        End Using
                        If dtSellerWarehouse.Rows.Count > 0 Then
                            Dim infoToUpdate As New SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity
                            With infoToUpdate
                                ' The IDs are parsed with CLng from the row's text, so a
                                ' non-numeric ID throws InvalidCastException.
                                .ItemID = CLng(row1("LazadaItemID").ToString)
                                .SKUID = CLng(row1("LazadaSKUID").ToString)
                                .SellerSku = row1("LazadaItemSKU").ToString()
                                Dim listOfMultiq As New List(Of SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity_MultiWarehouseInventory)
                                ' One inventory entry per active warehouse. A warehouse with no
                                ' matching listing row for this SKU is sent with quantity 0.
                                For Each wRow As DataRow In dtSellerWarehouse.Rows
                                    Dim info As New SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity_MultiWarehouseInventory
                                    With info
                                        ' Single quotes are doubled because both values are
                                        ' embedded as DataTable.Select string literals; a SKU AB'1
                                        ' becomes 'AB''1'.
                                        Dim drr() As DataRow = dtListingToPost.Select($"LazadaItemSKU = '{row1("LazadaItemSKU").ToString().Replace("'", "''")}' AND LZD_WarehouseCode = '{wRow("LZD_WarehouseCode").ToString.Replace("'", "''")}'")
                                        If drr.Length > 0 Then
                                            ' If several rows match the same SKU and warehouse,
                                            ' each one overwrites the entry, so the last row's
                                            ' quantity is sent.
                                            For Each dRow As DataRow In drr
                                                .WarehouseCode = dRow("LZD_WarehouseCode").ToString
                                                Dim qty As Integer = dRow("StockQuantity")
                                                ' The available quantity is stock minus the result
                                                ' of GetLazadaPendingQuantity, floored at 0. Stock 5
                                                ' with 8 pending gives -3 and sends 0, while stock
                                                ' 10 with 3 pending sends 7.
                                                qty = qty - GetLazadaPendingQuantity(dRow("LazadaItemSKU").ToString(), oStore.AcLazadaStoreID, row("AcCompanyID").ToString, cn)
                                                If qty < 0 Then
                                                    .Quantity = 0
                                                Else
                                                    .Quantity = qty.ToString()
                                                End If
                                            Next
                                        Else
                                            .WarehouseCode = wRow("LZD_WarehouseCode")
                                            .Quantity = 0
                                        End If
                                    End With
                                    listOfMultiq.Add(info)
                                Next
                                .MultiWarehouseInventory = listOfMultiq
                                .Price = String.Empty
                                .SalePrice = String.Empty
                            End With

                            ' This key format must match the lookup built from the API response.
                            ' ItemID 123 with SKUID 456 gives "123_456". A SKU already built from
                            ' the row of another warehouse is not added again.
                            If Not dictionaryOfMultiWarehouseProductInfo.ContainsKey($"{infoToUpdate.ItemID.ToString()}_{infoToUpdate.SKUID.ToString()}") Then
                                dictionaryOfMultiWarehouseProductInfo.Add($"{infoToUpdate.ItemID.ToString()}_{infoToUpdate.SKUID.ToString()}", infoToUpdate)
                                listOfSellerSku.Add(infoToUpdate.SellerSku)
                            End If

                            ' Flush of a multi-warehouse batch. Repeated SKUs are skipped by the
                            ' key check above but still count as rows, so a batch can carry fewer
                            ' than intUpdateCount distinct SKUs.
                            If intCounter = intUpdateCount Then
                                Dim lastupdate As String = String.Empty
                                Dim data As String = String.Empty
                                Dim errorData As SmartLazadaOP_ErrorResponse = Nothing
                                Dim dummyMultiWarehouseProductInfo As SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity
                                Dim infoToBeUpdate As SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity = Nothing
                                Me.lblProgress.Text = $"Updating quantity | Product SKU: {row1("LazadaItemSKU").ToString()} [{intProcess.ToString} / {intTotalProcess.ToString}]..."
                                Application.DoEvents()

                                ' The batch's seller SKUs are sent as a JSON array to look them up
                                ' on Lazada. Only ItemID_SKUID pairs that come back in the
                                ' response and exist in the dictionary are queued, each as a fresh
                                ' copy of the stored record.
                                strSellerSkuList = JsonConvert.SerializeObject(listOfSellerSku)
                                If oManager.GetProducts_BySellerSKU(productInfo, strSellerSkuList, errorResponse, strError, strData) Then
                                    If productInfo.Data.Products IsNot Nothing Then
                                        For Each Products In productInfo.Data.Products
                                            For Each sk In Products.SKUs
                                                If dictionaryOfMultiWarehouseProductInfo.TryGetValue($"{Products.Item_ID.ToString()}_{sk.SkuId.ToString()}", infoToBeUpdate) Then
                                                    dummyMultiWarehouseProductInfo = New SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity With {
                                                        .ItemID = infoToBeUpdate.ItemID,
                                                        .MultiWarehouseInventory = infoToBeUpdate.MultiWarehouseInventory,
                                                        .Price = infoToBeUpdate.Price,
                                                        .SaleEndDate = infoToBeUpdate.SaleEndDate,
                                                        .SalePrice = infoToBeUpdate.SalePrice,
                                                        .SaleStartDate = infoToBeUpdate.SaleStartDate,
                                                        .SellerSku = infoToBeUpdate.SellerSku,
                                                        .SKUID = infoToBeUpdate.SKUID
                                                    }
                                                    listOfMultiWarehouseProductToBeUpdated.Add(dummyMultiWarehouseProductInfo)
                                                End If
                                            Next
                                        Next
                                    End If
                                Else
                                    ' If the lookup fails, every SKU of the batch is reported and
                                    ' counted as failed, and the store will not get a new
                                    ' LastSyncDate. Nothing is queued, so the update call below is
                                    ' skipped.
                                    isSuccess = False
                                    For Each failedSku As String In listOfSellerSku
                                        sb.AppendLine($"Store ID: {oStore.AcLazadaStoreID}, Product SKU: {failedSku}")
                                        totalFailed += 1
                                    Next
                                End If

                                ' An empty queue short-circuits to the success branch without
                                ' calling the API, and that branch then loops over nothing. On
                                ' success each updated SKU is passed to
                                ' DoDownloadLazadaProductByID by its seller SKU.
                                If listOfMultiWarehouseProductToBeUpdated.Count = 0 OrElse oManager.UpdateMultiWarehousePriceQuantity(listOfMultiWarehouseProductToBeUpdated, errorData, lastupdate, data) Then
                                    For Each item As SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity In listOfMultiWarehouseProductToBeUpdated
                                        Me.lblProgress.Text = $"Saving product | Product SKU: {item.SellerSku.ToString()} [{intProcess.ToString} / {intTotalProcess.ToString}]..."
                                        Application.DoEvents()
                                        DoDownloadLazadaProductByID(oStore, item.SellerSku, row("AcCompanyID").ToString, paramConnection)
                                    Next
                                Else
                                    ' A failed multi-warehouse update reports each queued SKU
                                    ' directly in sb. Its error response is not added to
                                    ' listOfExceptionResponse, so these failures get no grouping
                                    ' by message.
                                    isSuccess = False
                                    For Each item As SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity In listOfMultiWarehouseProductToBeUpdated
                                        sb.AppendLine($"Store ID: {oStore.AcLazadaStoreID}, Product SKU: {item.SellerSku}")
                                        totalFailed += 1
                                    Next
                                End If
                                ' Reset for the next batch. The counter goes to 0 and is raised to
                                ' 1 at the end of the loop, the remaining budget drops by this
                                ' batch size, and the queue and SKU list start empty.
                                intCounter = 0
                                intMaxBatchUpdate -= intUpdateCount
                                listOfMultiWarehouseProductToBeUpdated = New List(Of SmartLazadaOP_ProductAPI_UpdateMultiWarehousePriceQuantity)
                                listOfSellerSku.Clear()
                            End If
                        End If
                    Else
                        ' Single-quantity path: one record per listing row, with stock minus
                        ' pending floored at 0 as in the multi-warehouse path, and Price and
                        ' SalePrice left empty.
                        Dim infoToUpdate As New SmartLazadaOP_ProductAPI_UpdatePriceQuantity
                        With infoToUpdate
                            Dim qty As Integer = row1("StockQuantity")
                            qty = qty - GetLazadaPendingQuantity(row1("LazadaItemSKU").ToString(), oStore.AcLazadaStoreID, row("AcCompanyID").ToString, cn)
                            .ItemID = CLng(row1("LazadaItemID").ToString)
                            .SKUID = CLng(row1("LazadaSKUID").ToString)
                            .SellerSku = row1("LazadaItemSKU").ToString()
                            If qty < 0 Then
                                .Quantity = 0
                            Else
                                .Quantity = qty.ToString()
                            End If
                            .Price = String.Empty
                            .SalePrice = String.Empty
                        End With

                        ' listOfProductToSync keeps every record of this store across batches so
                        ' that FindSellerSku can map error details back to a seller SKU later.
                        listOfProductToSync.Add(infoToUpdate)
                        ' This path has no ContainsKey check, so the listing rows must have
                        ' distinct ItemID_SKUID pairs, because Dictionary.Add throws on a repeated
                        ' key.
                        dictionaryOfProductInfo.Add($"{infoToUpdate.ItemID.ToString()}_{infoToUpdate.SKUID.ToString()}", infoToUpdate)
                        listOfSellerSku.Add(infoToUpdate.SellerSku)

                        If intCounter = intUpdateCount Then
                            Dim lastupdate As String = String.Empty
                            Dim data As String = String.Empty
                            Dim errorData As SmartLazadaOP_ErrorResponse = Nothing
                            Dim dummyProductInfo As SmartLazadaOP_ProductAPI_UpdatePriceQuantity
                            Dim infoToBeUpdate As SmartLazadaOP_ProductAPI_UpdatePriceQuantity = Nothing
                            Me.lblProgress.Text = $"Updating quantity | Product SKU: {row1("LazadaItemSKU").ToString()} [{intProcess.ToString} / {intTotalProcess.ToString}]..."
                            Application.DoEvents()

                            strSellerSkuList = JsonConvert.SerializeObject(listOfSellerSku)
                            ' Same lookup as the multi-warehouse flush. A failed lookup reports
                            ' and counts every SKU of the batch, and a successful one queues
                            ' copies of the records Lazada returned.
                            If oManager.GetProducts_BySellerSKU(productInfo, strSellerSkuList, errorResponse, strError, strData) Then
                                If productInfo.Data.Products IsNot Nothing Then
                                    For Each Products In productInfo.Data.Products
                                        For Each sk In Products.SKUs
                                            If dictionaryOfProductInfo.TryGetValue($"{Products.Item_ID.ToString()}_{sk.SkuId.ToString()}", infoToBeUpdate) Then
                                                dummyProductInfo = New SmartLazadaOP_ProductAPI_UpdatePriceQuantity With {
                                                    .ItemID = infoToBeUpdate.ItemID,
                                                    .Price = infoToBeUpdate.Price,
                                                    .Quantity = infoToBeUpdate.Quantity,
                                                    .SaleEndDate = infoToBeUpdate.SaleEndDate,
                                                    .SalePrice = infoToBeUpdate.SalePrice,
                                                    .SaleStartDate = infoToBeUpdate.SaleStartDate,
                                                    .SellerSku = infoToBeUpdate.SellerSku,
                                                    .SKUID = infoToBeUpdate.SKUID
                                                }
                                                listOfProductToBeUpdated.Add(dummyProductInfo)
                                            End If
                                        Next
                                    Next
                                End If
                            Else
                                isSuccess = False
                                For Each failedSku As String In listOfSellerSku
                                    sb.AppendLine($"Store ID: {oStore.AcLazadaStoreID}, Product SKU: {failedSku}")
                                    totalFailed += 1
                                Next
                            End If

                            ' Here the update call is made even when nothing was queued. A failure
                            ' stores the error response for grouping after all batches instead of
                            ' reporting SKUs directly, and it does not add to totalFailed.
                            If oManager.UpdatePriceQuantity(listOfProductToBeUpdated, errorData, lastupdate, data) Then
                                For Each item As SmartLazadaOP_ProductAPI_UpdatePriceQuantity In listOfProductToBeUpdated
                                    Me.lblProgress.Text = $"Saving product | Product SKU: {item.SellerSku.ToString()} [{intProcess.ToString} / {intTotalProcess.ToString}]..."
                                    Application.DoEvents()
                                    DoDownloadLazadaProductByID(oStore, item.SellerSku, row("AcCompanyID").ToString, paramConnection)
                                Next
                            Else
                                isSuccess = False
                                listOfExceptionResponse.Add(errorData)
                            End If
                            intCounter = 0
                            intMaxBatchUpdate -= intUpdateCount
                            listOfProductToBeUpdated = New List(Of SmartLazadaOP_ProductAPI_UpdatePriceQuantity)
                            listOfSellerSku.Clear()
                        End If
                    End If

                    ' Runs for every listing row after any flush, so the first row of each batch
                    ' sees intCounter = 1.
                    intCounter += 1
                Next

                '//PROCESS EXCEPTION
                For Each errorInfo As SmartLazadaOP_ErrorResponse In listOfExceptionResponse
                    ' Null responses are skipped. A response without details is grouped under its
                    ' own message with the placeholder "Detail Not Available", added once per
                    ' message.
                    If errorInfo IsNot Nothing Then
                        If errorInfo.Detail Is Nothing OrElse errorInfo.Detail.Count = 0 Then
                            Dim errorMessage As String = errorInfo.Message
                            If Not listOfException.ContainsKey(errorMessage) Then
                                listOfException.Add(errorMessage, New List(Of String)({"Detail Not Available"}))
                            End If
                            Continue For
                        End If
                        ' Each detail is mapped to a seller SKU through FindSellerSku over all
                        ' records of this store, and details whose ID matches none of them are
                        ' left out of the report. SKUs are appended per message, so one message
                        ' can list many SKUs, with repeats if several responses name the same one.
                        For Each detail As ErrorDetail In errorInfo.Detail
                            If detail IsNot Nothing Then
                                Dim errorMessage As String = detail.Message
                                Dim sellerSku As String = FindSellerSku(detail, listOfProductToSync)
                                If Not String.IsNullOrEmpty(sellerSku) AndAlso sellerSku <> "SKU/Item Not Found" Then
                                    If listOfException.ContainsKey(errorMessage) Then
                                        listOfException(errorMessage).Add(sellerSku)
                                    Else
                                        listOfException.Add(errorMessage, New List(Of String)({sellerSku}))
                                    End If
                                End If

                            End If
                        Next
                    End If
                Next

                ' Grouped errors are written once per store, after its store ID, as each message
                ' followed by a comma-separated SKU list.
                If listOfException.Count > 0 Then
                    sb.AppendLine($"Store ID: {oStore.AcLazadaStoreID}")

                    For Each exception As KeyValuePair(Of String, List(Of String)) In listOfException
                        Dim errorMessage As String = exception.Key
                        Dim skuList As List(Of String) = exception.Value

                        sb.AppendLine($"{Environment.NewLine}Error Message: {errorMessage} {Environment.NewLine}Seller_SKU:")
                        sb.AppendLine($"{String.Join(", ", skuList)}")
                    Next
                End If

                oManager = Nothing

                ' LastSyncDate moves to dateSyncUpTo only when no lookup or update for this store
                ' failed. EditBy is set to 'SMART' and Stamp is incremented, and the row is
                ' matched on both store ID and company ID.
                If isSuccess Then
                    Using sqlcmd As New SqlClient.SqlCommand("UPDATE AcLazadaStore SET " +
                                                                "LastSyncDate = @LastSyncDate, " +
                                                                "EditBy = @EditBy, " +
                                                                "EditDate = @EditDate, " +
                                                                "Stamp = Stamp + 1 " +
                                                                "WHERE AcLazadaStoreID = @AcLazadaStoreID AND AcCompanyID = @AcCompanyID", cn)
                        sqlcmd.CommandTimeout = 600
                        sqlcmd.CommandType = CommandType.Text
                        With sqlcmd.Parameters
                            .AddWithValue("LastSyncDate", dateSyncUpTo)
                            .AddWithValue("EditBy", "SMART")
                            .AddWithValue("EditDate", Date.Now)
                            .AddWithValue("AcLazadaStoreID", oStore.AcLazadaStoreID)
                            .AddWithValue("AcCompanyID", row("AcCompanyID").ToString)
                        End With
                        sqlcmd.ExecuteNonQuery()
                    End Using
                End If

            intRow += 1
        End While

        ' After the last store the bar is forced to full, however many rows were processed.
        Me.pbarMaster.Properties.Maximum = 100 : Me.pbarMaster.Position = 100
        Me.lblProgress.Text = $"Process Completed"

        Application.DoEvents()

        ' totalFailed counts SKUs from failed lookups and failed multi-warehouse updates across
        ' all stores. Failed single-quantity updates appear only in the grouped error section.
        If totalFailed > 0 Then
            sb.AppendLine($"Total failed products: {totalFailed.ToString()}")
        End If
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Maps an API error detail to a seller SKU. A detail whose Field is exactly "ItemId" is
    ''' matched on ItemID and any other field on SKUID, by comparing the ID's ToString with
    ''' detail.Value. The first matching record wins, so for an item with several SKUs an ItemId
    ''' error yields the first SKU stored for that item. When nothing matches it returns the text
    ''' "SKU/Item Not Found", which the caller filters out.
    ''' </summary>
    Private Function FindSellerSku(detail As ErrorDetail, products As List(Of SmartLazadaOP_ProductAPI_UpdatePriceQuantity)) As String
        Dim foundProduct As SmartLazadaOP_ProductAPI_UpdatePriceQuantity
        If detail.Field = "ItemId" Then
            foundProduct = products.FirstOrDefault(Function(p) p.ItemID.ToString() = detail.Value)
        Else
            foundProduct = products.FirstOrDefault(Function(p) p.SKUID.ToString() = detail.Value)
        End If


        If foundProduct IsNot Nothing Then
            Return foundProduct.SellerSku
        Else
            Return "SKU/Item Not Found"
        End If
    End Function

End Class
