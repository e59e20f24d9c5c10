' Pushes stock levels from the database to each TikTok store and generates customer invoices for
' TikTok orders, reporting progress through a DevExpress progress bar and label. The quantity sync
' reads the active stores, loads each store's items through a stored procedure, groups them per
' product and subtracts pending quantities. It then sends one request per product through
' SmartTikTokManager and records each accepted SKU back in the database. The invoice pass runs
' only when some order is flagged for invoicing, and it sets a per-store lock flag before
' generating and clears it in a Finally block.
Imports System.Data.SqlClient
Imports ValbeRo.TikTok
Imports ValbeRo.TikTok.POCO

Partial Public Class SmartSyncManager

  ''' <summary>
  ''' Must be assigned before DoProcess_Sync_TikTok_Quantity runs; its Maximum is reset for each
  ''' store to that store's product count.
  ''' </summary>
  Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
  ''' <summary>
  ''' Written directly by the quantity sync, so it must be non-Nothing before that method runs.
  ''' </summary>
  Public Property lblProgress As DevExpress.XtraEditors.LabelControl

  ''' <summary>
  ''' Returns a newline-separated log of per-product errors and per-store failure totals; an empty
  ''' string means every product of every store was accepted. A store's LastSyncDate is updated only
  ''' when none of its products failed. Every query runs on the caller's connection, and the
  ''' ExecuteNonQuery calls need it to be already open.
  ''' </summary>
  Public Function DoProcess_Sync_TikTok_Quantity(paramConnection As SqlConnection) As String
    Dim Connection As SqlConnection = paramConnection
    Dim Count As Integer = 0
    Dim ItemCount As Integer = 0

    Dim dt As New DataTable
    Using da As New SqlDataAdapter("SELECT * FROM AcTikTokStore WHERE IsActive = 'Y' AND AcTikTokStoreID IS NOT NULL AND IsAutoSyncQuantity = 'Y'", Connection)
      da.Fill(dt)
      Application.DoEvents()
    End Using

    Dim rowIndex As Integer = 0
    Dim Message As New Text.StringBuilder

    While rowIndex < dt.Rows.Count
      Dim FailedProductCount = 0
      Dim row As DataRow = dt.Rows(rowIndex)
      Dim tiktokStore As New SmartTikTokStore(row)

      ' Count restarts at 1 for each store, so the label shows the position within the current
      ' store only.
      Count = 1
      lblProgress.Text = "Retrieving TikTok Products..."
      Dim dt1 As New DataTable
      Dim prod As String = ""
      ' ToUpper makes the test case-insensitive; any other value, including an empty one, uses the
      ' location-based procedure.
      If row("AutoSyncQuantitySelection").ToString.ToUpper = "COMPANY" Then
        prod = "pfMarketplaceTikTokSyncQuantityGetItemsByCompany"
      Else
        prod = "pfMarketplaceTikTokSyncQuantityGetItemsByLocation"
      End If
      Using da As New SqlDataAdapter(prod, Connection)
        da.SelectCommand.CommandType = CommandType.StoredProcedure
        da.SelectCommand.CommandTimeout = 600
        With da.SelectCommand.Parameters
          .AddWithValue("AcCompanyID", tiktokStore.AcCompanyID)
          .AddWithValue("AcTikTokStoreID", tiktokStore.AcTikTokStoreID)
          .AddWithValue("AcLocationID", tiktokStore.AcLocationID)
        End With
        da.Fill(dt1)

        ' Adds the column when the procedure does not return it, so the computed quantity can be
        ' kept on each row and written back after a successful call.
        If dt1.Columns.Contains("New_TT_Quantity") = False Then
          dt1.Columns.Add("New_TT_Quantity", GetType(Integer))
        End If
      End Using

      Dim tiktokManager = New SmartTikTokManager(tiktokStore, Connection)

      ' Groups rows by trimmed, lower-cased TT_ProductID so one API request carries all SKUs of a
      ' product; for example, rows with "ABC " and "abc" land in the same list.
      Dim products = New Dictionary(Of String, List(Of DataRow))()

      For Each r As DataRow In dt1.Rows

        Dim TT_ProductID = r("TT_ProductID").ToString().Trim().ToLower()

        If Not products.ContainsKey(TT_ProductID) Then
          products.Add(TT_ProductID, New List(Of DataRow)())
        End If

        products(TT_ProductID).Add(r)

      Next

      ItemCount = products.Count
      pbarMaster.Properties.Maximum = ItemCount
      pbarMaster.Position = 0

      Dim pendingTikTokQuantityTable As DataTable = GetTikTokPendingQuantity(tiktokStore.AcCompanyID, tiktokStore.AcTikTokStoreID, Connection)
      Dim pendingTikTokQty As New Dictionary(Of String, Integer)

      ' A later row with the same product|SKU key overwrites the earlier value rather than adding
      ' to it.
      For Each r As DataRow In pendingTikTokQuantityTable.Rows
        Dim TT_ProductID As String = r("TT_ProductID").ToString.Trim
        Dim TT_SKUID As String = r("TT_SKUID").ToString.Trim
        Dim Pending_Quantity As Integer = Convert.ToInt32(r("Pending_Quantity"))
        Dim key = $"{TT_ProductID}|{TT_SKUID}"
        pendingTikTokQty(key) = Pending_Quantity
      Next

      For Each product In products
        Dim TT_ProductID = product.Key.Split("|"c)(0) 'first part

        'TT Object
        Dim newTikTokStore = New SmartTikTokStore(row)
        Dim skus As New List(Of Product_SyncQuantity_RequestBody.skusList)
        ' Loop through the parent-level rows in dt1
        For Each item As DataRow In product.Value
          ' ULong.Parse throws on an empty or non-numeric value, and that exception is not caught
          ' by the WebException handler below, so it ends the whole method.
          Dim TT_SKU_ID As ULong = ULong.Parse(item("TT_SKU_ID").ToString())
          Dim pendingKey = $"{TT_ProductID}|{TT_SKU_ID}"

          Dim Pending_Quantity As Integer = 0
          If pendingTikTokQty.ContainsKey(pendingKey) Then
            Pending_Quantity = pendingTikTokQty(pendingKey)
          End If

          Dim BalanceQuantity = Convert.ToInt32(item("BalanceQuantity"))

          ' Balance 10 with 3 pending sends 7; balance 2 with 5 pending gives -3, which is clamped
          ' to 0 so a negative stock is never sent.
          Dim New_TT_Quantity = BalanceQuantity - Pending_Quantity
          If New_TT_Quantity < 0 Then
            New_TT_Quantity = 0
          End If
          ' Stored on the row so the database record written later matches the value sent to
          ' TikTok.
          item("New_TT_Quantity") = New_TT_Quantity

          Dim skuInfos As New List(Of Product_SyncQuantity_RequestBody.stock_infos)
          ' Each SKU carries exactly one stock entry, for the warehouse stored on its row.
          Dim skuInfo As New Product_SyncQuantity_RequestBody.stock_infos() With {
            .warehouse_id = item("TT_SKU_StockInfo_WarehouseID").ToString(), 'Get Warehouse ID from API or Record Instead of Location ID in created tikTokStore by user
            .available_stock = New_TT_Quantity}
          skuInfos.Add(skuInfo)

          Dim sku As New Product_SyncQuantity_RequestBody.skusList() With {
          .id = TT_SKU_ID,
          .stock_infos = skuInfos.ToArray()
          }

          skus.Add(sku)
        Next
        lblProgress.Text = $"Synchronizing TikTok Quantity | Product SKU: {TT_ProductID} [{Count.ToString}/{ItemCount.ToString}]..."
        ' Advances once per product, matching the Maximum set from products.Count.
        pbarMaster.Position += 1
        Application.DoEvents()
        'TikTok
        Try
          Dim tiktokapi = tiktokManager
          ' One request per product, carrying all of that product's SKUs.
          Dim response = tiktokapi.Product_SyncQuantity(TT_ProductID, skus.ToArray())
          ' SKU IDs as text; failed SKUs are removed from this list so that only accepted SKUs are
          ' recorded in the database.
          Dim skuIdList As List(Of String) = skus.Select(Function(sku) sku.id.ToString()).ToList()

          Dim responseJson = If(tiktokapi.RequestDebugInfo Is Nothing, String.Empty, tiktokapi.RequestDebugInfo.LastResponseJson)

          ' When data is present, the product counts once as failed however many of its SKUs
          ' failed, and its remaining SKUs are still recorded.
          If response.data IsNot Nothing Then
            If response.data.failed_skus IsNot Nothing AndAlso response.data.failed_skus.Count > 0 Then
              FailedProductCount += 1
              For Each pro In response.data.failed_skus
                Dim failedrow = product.Value.FirstOrDefault(Function(r) r.Item("TT_SKUID").ToString() = pro.id)
                skuIdList.Remove(pro.id)
              Next
            End If

            For Each skuID In skuIdList
              ' Matches each remaining SKU back to its row by the TT_SKU_ID text, to take the
              ' quantity that was sent.
              Dim FindRow = product.Value.FirstOrDefault(Function(r) r.Item("TT_SKU_ID").ToString() = skuID)
              If FindRow IsNot Nothing Then
                Using cmd As New SqlClient.SqlCommand("pfMarketplaceTikTokProductSyncQuantity", Connection)
                  cmd.CommandType = CommandType.StoredProcedure
                  cmd.CommandTimeout = 600

                  With cmd.Parameters
                    .AddWithValue("AcTikTokStoreID", newTikTokStore.AcTikTokStoreID)
                    .AddWithValue("AcCompanyID", newTikTokStore.AcCompanyID)
                    .AddWithValue("TT_ProductID", TT_ProductID)
                    .AddWithValue("TT_SKU_ID", skuID)
                    .AddWithValue("Quantity", FindRow("New_TT_Quantity"))
                    .AddWithValue("UserID", "SMART")
                  End With
                  cmd.ExecuteNonQuery()
                End Using
              End If
            Next
          Else
            ' With no data, the whole product counts as failed, and an error line is logged only
            ' when the response carries a message.
            FailedProductCount += 1

            If response.message IsNot Nothing Then
              Dim skuIDs = skus.Select(Function(sku) sku.id).ToList()
              Message.AppendLine($"Store ID: {newTikTokStore.AcTikTokStoreID}, Product ID: {TT_ProductID}, SKU ID: {String.Join(", ", skuIDs)}, Error: {response.message.ToString}")
            End If

          End If

        Catch ex As System.Net.WebException
          ' Only WebException is caught here; any other exception propagates and stops the
          ' remaining products and stores.
          FailedProductCount += 1

          Dim skuIDs = skus.Select(Function(sku) sku.id).ToList()
          Message.AppendLine($"Store ID: {newTikTokStore.AcTikTokStoreID}, Product ID: {TT_ProductID}, SKU ID: {String.Join(", ", skuIDs)}, Error: {ex.Message}")

        End Try
        Count += 1
      Next
      ' Advanced before the result check; tiktokStore still refers to the store just processed.
      rowIndex += 1
      If FailedProductCount > 0 Then
        Message.AppendLine($"Store ID: {tiktokStore.AcTikTokStoreID}, Total failed products: {FailedProductCount.ToString}")
      Else
        'Update Last Sync Date in Store
        Using cmd As New SqlClient.SqlCommand("UPDATE AcTikTokStore SET LastSyncDate = @LastSyncDate, EditBy = @EditBy, EditDate = @EditDate, Stamp = Stamp + 1 " &
                                              "WHERE AcTikTokStoreID = @AcTikTokStoreID AND AcCompanyID = @AcCompanyID", Connection)
          cmd.CommandTimeout = 600
          cmd.CommandType = CommandType.Text
          With cmd.Parameters
            ' Local time from DateTime.Now.
            .AddWithValue("LastSyncDate", DateTime.Now)
            .AddWithValue("EditBy", "SMART")
            .AddWithValue("EditDate", DateTime.Now)
            .AddWithValue("AcTikTokStoreID", tiktokStore.AcTikTokStoreID)
            .AddWithValue("AcCompanyID", tiktokStore.AcCompanyID)
          End With
          cmd.ExecuteNonQuery()
        End Using
      End If
    End While

    ' Fills the bar to signal completion, whatever the per-store results were.
    pbarMaster.Properties.Maximum = 100
    pbarMaster.Position = 100
    lblProgress.Text = "Process Completed"
    Application.DoEvents()

    Return Message.ToString
  End Function

  ''' <summary>
  ''' Returns the text of Message; no step in this method appends to it, so the result is an empty
  ''' string.
  ''' </summary>
  Public Function DoProcess_Generate_TikTok_CusInvoice(paramConnection As SqlConnection) As String
    Dim Connection As SqlConnection = paramConnection
    'For Customer Invoice Generation
    Dim CustomerID As String = String.Empty
    Dim DebugProductID As String = String.Empty
    Dim DocumentPrefix As String = String.Empty

    Dim dt As New DataTable
    Using da As New SqlDataAdapter("SELECT * FROM AcTikTokStore WHERE IsActive = 'Y' AND AcTikTokStoreID IS NOT NULL AND (IsGenerateCusInvoice = 'Y')", Connection)
      da.Fill(dt)
      Application.DoEvents()
    End Using

    Dim rowIndex As Integer = 0
    Dim Message As New Text.StringBuilder

    'Check if any order is selected for invoice, otherwise the process will not proceed
    Dim RecordCount As Integer = 0
    Dim dtCheck As New DataTable
    ' This gate counts flagged orders across all stores; when it is zero, no store is processed at
    ' all.
    Using da As New SqlDataAdapter("SELECT ISNULL(COUNT(*),0) AS Result FROM AcTikTokOrderStatus WHERE IsSelectedForInvoice = 'Y'", Connection)
      da.Fill(dtCheck)
      Application.DoEvents()
    End Using
    For Each row As DataRow In dtCheck.Rows
      ' The count query yields one row, so RecordCount takes that single value.
      RecordCount = row.Item("Result")
    Next
    If RecordCount > 0 Then
      While rowIndex < dt.Rows.Count
        Dim row As DataRow = dt.Rows(rowIndex)
        Dim tiktokStore As New SmartTikTokStore(row)

        'TT_InvoiceGeneratedFromDays
        Dim IntervalDays As Integer = Convert.ToInt32(row.Item("TT_InvoiceGeneratedFromDays") * -1)

        Dim OrderDateFrom As DateTime = Now.Date.AddDays(IntervalDays)

        'Check if already add lock on this record, if no then add lock
        'if  yes then skip and next to next record
        '    if no then lock the record from UI to prevent user change the flag during the process of generate
        'then generate customer invoice
        Dim dt1 As New DataTable
        Using cmd As New SqlCommand("SELECT 1 AS Result FROM AcTikTokStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcTikTokStoreID = @AcTikTokStoreID AND AcCompanyID = @AcCompanyID", Connection)
          cmd.CommandType = CommandType.Text
          cmd.CommandTimeout = 600
          cmd.Parameters.AddWithValue("@AcTikTokStoreID", tiktokStore.AcTikTokStoreID)
          cmd.Parameters.AddWithValue("@AcCompanyID", row.Item("AcCompanyID").ToString)
          cmd.ExecuteNonQuery()
          Dim da1 As New SqlDataAdapter(cmd)
          da1.Fill(dt1)
          Application.DoEvents()
        End Using

        ' A store already flagged as locked is skipped and its lock is left as it is.
        If dt1.Rows.Count > 0 Then
          rowIndex += 1
          Continue While
        Else
          ' The lock is set before any generation, and the Finally block below resets it to N.
          Call DoLockGenerateInvoice("TIKTOK", "Y", tiktokStore.AcTikTokStoreID, row.Item("AcCompanyID").ToString, Connection)
        End If

        Try
        DocumentPrefix = String.Empty
        'Generate Invoice By setting
        If IsDBNull(row.Item("TT_CusInvoicePrefixSetting").ToString) = False AndAlso row.Item("TT_CusInvoicePrefixSetting").ToString <> String.Empty Then
          If row.Item("TT_CusInvoicePrefixSetting").ToString <> "ORDER_ID" Then
            If IsDBNull(row.Item("TT_CusInvoiceDocumentPrefix").ToString) = False AndAlso row.Item("TT_CusInvoiceDocumentPrefix").ToString <> String.Empty Then
              DocumentPrefix = row.Item("TT_CusInvoiceDocumentPrefix").ToString
            End If
          Else
            DocumentPrefix = String.Empty
          End If
        End If

        Dim dt2 As New DataTable
        Using cmd As New SqlCommand("pfMarketplaceTikTokGetUnmatchedOrders", Connection)
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandTimeout = 600
          cmd.Parameters.AddWithValue("@AcCompanyID", row.Item("AcCompanyID").ToString)
          cmd.Parameters.AddWithValue("@AcTikTokStoreID", tiktokStore.AcTikTokStoreID)
          cmd.Parameters.AddWithValue("@OrderDateFrom", OrderDateFrom)
          ' The order window runs up to 23:59:59 today.
          cmd.Parameters.AddWithValue("@OrderDateTo", New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59))
          cmd.ExecuteNonQuery()
          Dim da1 As New SqlDataAdapter(cmd)
          da1.Fill(dt2)
          Application.DoEvents()
        End Using

        For Each r As DataRow In dt2.Rows
          ' A row is used only when both the order ID and the customer ID are non-empty; other
          ' rows are skipped.
          If r.Item("TT_OrderID").ToString() <> String.Empty And r.Item("CustomerID").ToString <> String.Empty Then
            'For Customer Invoice Generation
            CustomerID = r.Item("CustomerID").ToString
            DebugProductID = r.Item("TT_OrderID").ToString

            Using cmd As New SqlClient.SqlCommand("pfMarketplaceTikTokOrderGenerateCustomerInvoice", Connection)
              cmd.CommandType = CommandType.StoredProcedure
              cmd.CommandTimeout = 600
              'pfMarketplaceTikTokOrderGenerateCustomerInvoice @OrderID , @AcCompanyID , @StoreID , @CustomerID , @AcDocumentDID , @Prefix
              With cmd.Parameters
                .AddWithValue("@OrderID", DebugProductID)
                .AddWithValue("@AcCompanyID", row.Item("AcCompanyID").ToString)
                .AddWithValue("@StoreID", tiktokStore.AcTikTokStoreID)
                .AddWithValue("@CustomerID", CustomerID)
                .AddWithValue("@AcDocumentDID", "2060") 'Sales Receipt
                .AddWithValue("@Prefix", DocumentPrefix)
              End With
              cmd.ExecuteNonQuery()

            End Using
          End If
        Next

        Finally
        ' The lock is released whether or not a step above throws.
        Call DoLockGenerateInvoice("TIKTOK", "N", tiktokStore.AcTikTokStoreID, row.Item("AcCompanyID").ToString, Connection)
        End Try

        rowIndex += 1

      End While
    End If
    Return Message.ToString
  End Function

  ''' <summary>
  ''' Returns rows with TT_ProductID, TT_SKUID and Pending_Quantity, which the quantity sync turns
  ''' into a product|SKU lookup subtracted from the balance before sending.
  ''' </summary>
  Private Function GetTikTokPendingQuantity(paramCompanyID As String, paramStoreID As String, paramConnection As SqlConnection) As DataTable
    Dim dt As New DataTable
    Using da As New SqlDataAdapter("pfMarketplaceTikTokSyncQuantityGetPendingQuantity", paramConnection)
      da.SelectCommand.CommandType = CommandType.StoredProcedure
      da.SelectCommand.CommandTimeout = 600
      With da.SelectCommand.Parameters
        .AddWithValue("AcCompanyID", paramCompanyID)
        .AddWithValue("AcTikTokStoreID", paramStoreID)
      End With
      da.Fill(dt)

    End Using
    Return dt
  End Function

End Class
