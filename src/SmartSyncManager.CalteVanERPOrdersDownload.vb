' Downloads orders for each active store flagged for automatic download and saves them to the
' database through generated stored-procedure scripts. For each store, the code first walks the
' date range in 30-day windows to collect order IDs. It then fetches the full order details for
' those IDs asynchronously. Each order becomes a header statement plus statements for its
' products, serial numbers, promotions and vouchers, grouped into batches that run on the caller's
' connection. Progress bar and label updates are interleaved with Application.DoEvents so the form
' keeps repainting, and per-store failures are gathered into the returned error text.
Imports DevExpress.XtraSpreadsheet.Commands
Imports CsvHelper
Imports CsvHelper.Configuration
Imports System.Linq.Expressions
Imports DevExpress.XtraRichEdit.Model
Imports ValbeRo.CalteVanERP
Imports ValbeRo.CalteVanERP.POCO

Partial Public Class SmartSyncManager
	''' <summary>
	''' Returns an empty string when every store succeeds; otherwise it returns one line per failed
	''' store. A failure stops only the current store, and the loop moves on to the next row.
	''' </summary>
	Public Async Function DoProcess_Download_CalteVanERP_Orders(paramConnection As SqlClient.SqlConnection) As Task(Of String)
		' Captured once, so every store and every date window share the same upper bound, and the
		' saved range is the same for all stores in one run.
		Dim dtNow As DateTime = DateTime.Now
		Dim dtCalteVanERPStore As New DataTable
		' Only active stores with an ID and the auto-download flag set to 'Y' are processed; with
		' no matching rows the loop is skipped and only the completion status is shown.
		Using adtCalteVanERPStore As New SqlClient.SqlDataAdapter("SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND IsAutoDownloadOrders = 'Y'", paramConnection)
			adtCalteVanERPStore.Fill(dtCalteVanERPStore)
			Application.DoEvents()
		End Using

		Dim iCounter As Integer = 0
		Dim strError As New Text.StringBuilder
		' Declared outside the Try so the Catch can name the store. It is reset to Nothing, shown
		' as "Unknown", before each store object is built.
		Dim objCalteVanERPStore As SmartCalteVanERPStore = Nothing

		' Each store row is handled inside its own Try, so an exception in one store is logged and
		' the counter still advances at the bottom of the loop.
		Do While iCounter < dtCalteVanERPStore.Rows.Count
			Try
				Dim objRow As DataRow = dtCalteVanERPStore.Rows(iCounter)
				objCalteVanERPStore = Nothing
				objCalteVanERPStore = New SmartCalteVanERPStore(objRow)

				Dim dtToday As Date = Now.Date
				' The start is midnight today minus the store's day count; for example, 45 days on
				' the 15th of a month gives midnight 45 days earlier. A negative day count puts
				' the start after dtNow, so no window runs and no orders are fetched.
				Dim dtFromDateRange As Date = dtToday.AddDays(CInt(objRow.Item("SGE_OrderDownloadFromDays") * -1))
				' Keeps the original start for the progress label, because dtFromDateRange is
				' advanced window by window below.
				Dim dtFromDate As Date = dtFromDateRange

				Dim listCalteVanERP_GetOrderList_Param As New List(Of CalteVanERP.POCO.GetOrderList_ResponseParam)

				Dim objCalteVanERPManager As New CalteVanERP.SmartCalteVanERPManager(objCalteVanERPStore, paramConnection)
				Dim objCalteVanERPHelper As New SmartCalteVanERPHelper(objCalteVanERPManager, lblProgress, pbarMaster)

				Dim listOrderID As New List(Of String)

				Dim iCountOrder As Integer = 0

				' Splits the range into windows of 30 days minus one second. A start of 1 Jan
				' 00:00:00 gives an end of 30 Jan 23:59:59, and the next start is 31 Jan 00:00:00,
				' so windows neither overlap nor leave gaps. The last window is clipped to dtNow,
				' and the loop stops once the next start passes dtNow.
				Do While dtFromDateRange <= dtNow
					dtToday = dtFromDateRange.AddDays(30).AddSeconds(-1)

					If dtToday > dtNow Then dtToday = dtNow
					' dtToday is reused here as the window end. Each call replaces the list, so
					' its IDs must be harvested before the next window.
					listCalteVanERP_GetOrderList_Param = objCalteVanERPHelper.DownloadOrderbyDate(dtFromDateRange, dtToday, objCalteVanERPStore)
					dtFromDateRange = dtToday.AddSeconds(1)

					For Each objCalteVanERP_GetOrderList_Param In listCalteVanERP_GetOrderList_Param
						' The null-conditional chain skips results that lack a response or an
						' order list instead of throwing.
						If objCalteVanERP_GetOrderList_Param?.response?.order_list IsNot Nothing Then
							For Each objOrderList In objCalteVanERP_GetOrderList_Param.response.order_list
								iCountOrder += 1
								' Order IDs are gathered across all windows without removing
								' duplicates, and iCountOrder sets the size of the detail-download
								' progress bar.
								listOrderID.Add(CStr(objOrderList.order_id))
							Next
						End If
					Next
				Loop

				pbarMaster.Position = 0
				pbarMaster.Properties.Maximum = iCountOrder
				Application.DoEvents()
				' Progress(Of T) posts reports to the context it was created on, so when this runs
				' on the UI thread, pbarMaster can be updated from the async download.
				Dim onProgressStatus As IProgress(Of Integer) = New Progress(Of Integer)(Sub(param)
																							pbarMaster.EditValue = param
																							Application.DoEvents()
																						End Sub)

				Dim listCalteVanERP_GetOrderByID_Param As New List(Of CalteVanERP.POCO.GetOrderByID_ResponseParam)
				' Fetches details for every collected ID, with the store's async limit passed in
				' as the concurrency setting. Nothing is written to the database until this whole
				' list has been turned into scripts.
				listCalteVanERP_GetOrderByID_Param = Await objCalteVanERPManager.GetOrderByIDAsync(listOrderID, onProgressStatus, objCalteVanERPStore.OrderDownloadAsyncLimit)

				Dim strScript As New Text.StringBuilder
				Dim iCount As Integer = 0

				Dim listSQL As New List(Of String)
				' Batch threshold in statements. It is checked only after a whole order is
				' appended, so one order's statements are never split across batches, and a batch
				' can grow past 50.
				Dim iMaxCount As Integer = 50

				For Each objCalteVanERP_GetOrderByID_Param In listCalteVanERP_GetOrderByID_Param
					' Results without a response produce no statements.
					If objCalteVanERP_GetOrderByID_Param?.response IsNot Nothing Then
						Dim objSGEOrderH As New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderMAddNewUpdateExists @AcCalteVanERPOrderMID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s,@SGE_Order_ID#n, @SGE_Marketplace_Order_ID#s, @SGE_Currency#s, @SGE_Default_Currency#s, @SGE_Currency_Value#n, @SGE_Total_Amount#n, @SGE_Order_Status#s, @SGE_Channel_ID#s, @SGE_Channel_Type#s,@SGE_Channel_Name#s,@SGE_Channel_Country#s, @SGE_Shipping_Carrier#s, @SGE_Shipping_Tracking#s, @SGE_Payment_Method#s, @SGE_Shipping_Fee#n, @SGE_Comment#s, @SGE_Order_Time#t, @SGE_Buyer_Name#s, @SGE_RecipientAddress_Name#s, @SGE_RecipientAddress_Telephone#s, @SGE_RecipientAddress_Address1#s, @SGE_RecipientAddress_Address2#s, @SGE_RecipientAddress_City#s, @SGE_RecipientAddress_Postal_Code#s, @SGE_RecipientAddress_State#s, @SGE_RecipientAddress_Country#s, @SGE_RecipientAddress_Country_Code#s, @SGE_Invoice_No#s, @SGE_Tax#s, @IsFulfilledByShopee#s, @OrderDate#d, @JSONResult#s, @UserID#s")
						' A new GUID per order links the header, its product lines and their
						' serial-number rows through AcCalteVanERPOrderMID.
						Dim strAcCalteVanERPOrderMID As String = Guid.NewGuid.ToString
						objSGEOrderH.SetParameter("AcCalteVanERPOrderMID", strAcCalteVanERPOrderMID, True)
						objSGEOrderH.SetParameter("AcCalteVanERPStoreID", objCalteVanERPStore.AcCalteVanERPStoreID, True)
						objSGEOrderH.SetParameter("AcCompanyID", objCalteVanERPStore.AcCompanyID, True)
						' CDec throws if order_id is not numeric. The Catch then abandons the
						' whole store before any of its batches have run, because execution
						' happens only after all scripts are built.
						objSGEOrderH.SetParameter("SGE_Order_ID", CDec(objCalteVanERP_GetOrderByID_Param.response.order_id))
						objSGEOrderH.SetParameter("SGE_Marketplace_Order_ID", objCalteVanERP_GetOrderByID_Param.response.marketplace_order_id, True)
						objSGEOrderH.SetParameter("SGE_Currency", objCalteVanERP_GetOrderByID_Param.response.currency, True)
						objSGEOrderH.SetParameter("SGE_Default_Currency", objCalteVanERP_GetOrderByID_Param.response.default_currency, True)
						objSGEOrderH.SetParameter("SGE_Currency_Value", ConvertToLocalExchangeRate(objCalteVanERP_GetOrderByID_Param.response.currency_value))
						objSGEOrderH.SetParameter("SGE_Total_Amount", objCalteVanERP_GetOrderByID_Param.response.total_amount, True)
						objSGEOrderH.SetParameter("SGE_Order_Status", objCalteVanERP_GetOrderByID_Param.response.order_status, True)
						' When channel is missing, all four channel parameters are sent as empty
						' strings, so the header statement always carries every placeholder.
						If objCalteVanERP_GetOrderByID_Param.response.channel IsNot Nothing Then
							objSGEOrderH.SetParameter("SGE_Channel_ID", objCalteVanERP_GetOrderByID_Param.response.channel.channel_id)
							objSGEOrderH.SetParameter("SGE_Channel_Type", objCalteVanERP_GetOrderByID_Param.response.channel.channel_type, True)
							objSGEOrderH.SetParameter("SGE_Channel_Name", objCalteVanERP_GetOrderByID_Param.response.channel.channel_name, True)
							objSGEOrderH.SetParameter("SGE_Channel_Country", objCalteVanERP_GetOrderByID_Param.response.channel.channel_country, True)
						Else
							objSGEOrderH.SetParameter("SGE_Channel_ID", String.Empty, True)
							objSGEOrderH.SetParameter("SGE_Channel_Type", String.Empty, True)
							objSGEOrderH.SetParameter("SGE_Channel_Name", String.Empty, True)
							objSGEOrderH.SetParameter("SGE_Channel_Country", String.Empty, True)
						End If
						objSGEOrderH.SetParameter("SGE_Shipping_Carrier", objCalteVanERP_GetOrderByID_Param.response.shipping_carrier, True)
						objSGEOrderH.SetParameter("SGE_Shipping_Tracking", objCalteVanERP_GetOrderByID_Param.response.shipping_tracking, True)
						objSGEOrderH.SetParameter("SGE_Payment_Method", objCalteVanERP_GetOrderByID_Param.response.payment_method, True)
						objSGEOrderH.SetParameter("SGE_Shipping_Fee", objCalteVanERP_GetOrderByID_Param.response.shipping_fee, True)
						objSGEOrderH.SetParameter("SGE_Comment", objCalteVanERP_GetOrderByID_Param.response.comment, True)
						' Falls back to 1 Jan 1970 when order_time is missing or IsDate rejects it
						' under the current culture; OrderDate below takes the date part of the
						' same value.
						Dim dtOrderTime As New Date(1970, 1, 1)
						If objCalteVanERP_GetOrderByID_Param.response.order_time IsNot Nothing Then
							If IsDate(objCalteVanERP_GetOrderByID_Param.response.order_time) Then
								dtOrderTime = CDate(objCalteVanERP_GetOrderByID_Param.response.order_time)
							End If
						End If
						objSGEOrderH.SetParameter("SGE_Order_Time", dtOrderTime)
						objSGEOrderH.SetParameter("SGE_Buyer_Name", objCalteVanERP_GetOrderByID_Param.response.buyer_name, True)
						' As with channel, a missing recipient address sends every address field
						' as an empty string.
						If objCalteVanERP_GetOrderByID_Param.response.recipient_address IsNot Nothing Then
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Name", objCalteVanERP_GetOrderByID_Param.response.recipient_address.name, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Telephone", objCalteVanERP_GetOrderByID_Param.response.recipient_address.telephone, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Address1", objCalteVanERP_GetOrderByID_Param.response.recipient_address.address1, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Address2", objCalteVanERP_GetOrderByID_Param.response.recipient_address.address2, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_City", objCalteVanERP_GetOrderByID_Param.response.recipient_address.city, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Postal_Code", objCalteVanERP_GetOrderByID_Param.response.recipient_address.postal_code, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_State", objCalteVanERP_GetOrderByID_Param.response.recipient_address.state, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Country", objCalteVanERP_GetOrderByID_Param.response.recipient_address.country, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Country_Code", objCalteVanERP_GetOrderByID_Param.response.recipient_address.country_code, True)
						Else
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Name", String.Empty, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Telephone", String.Empty, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Address1", String.Empty, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Address2", String.Empty, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_City", String.Empty, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Postal_Code", String.Empty, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_State", String.Empty, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Country", String.Empty, True)
							objSGEOrderH.SetParameter("SGE_RecipientAddress_Country_Code", String.Empty, True)
						End If
						objSGEOrderH.SetParameter("SGE_Invoice_No", objCalteVanERP_GetOrderByID_Param.response.invoice_no, True)
						objSGEOrderH.SetParameter("SGE_Tax", objCalteVanERP_GetOrderByID_Param.response.tax)
						' Maps the nullable flag to three states: no value becomes an empty
						' string, False becomes "N" and True becomes "Y".
						objSGEOrderH.SetParameter("IsFulfilledByShopee", If(Not objCalteVanERP_GetOrderByID_Param.response.fulfilled_by_shopee.HasValue, String.Empty, If(Not objCalteVanERP_GetOrderByID_Param.response.fulfilled_by_shopee.Value, "N", "Y")), True)

						objSGEOrderH.SetParameter("OrderDate", dtOrderTime.Date)
						objSGEOrderH.SetParameter("JSONResult", objCalteVanERP_GetOrderByID_Param.JSONResult, True)
						objSGEOrderH.SetParameter("UserID", "SMART", True)
						' The header statement is appended but not counted in iCount; only
						' product, serial, promotion and voucher statements move the batch toward
						' iMaxCount.
						strScript.AppendLine(objSGEOrderH.GenerateScript(False))
						' Product lines are numbered from 1 within each order, and every serial
						' number of a product carries that product's ItemNo.
						Dim iItemCounter As Integer = 1
						For Each objSGEProduct In objCalteVanERP_GetOrderByID_Param.response.products
							Dim objSGEOrderD As New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderDAddNewUpdateExists @AcCalteVanERPOrderMID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s, @SGE_Order_ID#n, @ItemNo#n, @SGE_Product_Name#s, @SGE_Product_SKU#s, @SGE_Quantity_Purchased#n, @SGE_Price#n, @SGE_Total#n, @SGE_Item_ID#n, @SGE_iSKU#s, @SGE_Warehouse_ID#n, @SGE_Warehouse_Name#s, @SGE_Is_Kit#s, @UserID#s")
							objSGEOrderD.SetParameter("AcCalteVanERPOrderMID", strAcCalteVanERPOrderMID, True)
							objSGEOrderD.SetParameter("AcCalteVanERPStoreID", objCalteVanERPStore.AcCalteVanERPStoreID, True)
							objSGEOrderD.SetParameter("AcCompanyID", objCalteVanERPStore.AcCompanyID, True)
							objSGEOrderD.SetParameter("SGE_Order_ID", CDec(objCalteVanERP_GetOrderByID_Param.response.order_id))
							objSGEOrderD.SetParameter("ItemNo", iItemCounter)
							objSGEOrderD.SetParameter("SGE_Product_Name", objSGEProduct.product_name, True)
							objSGEOrderD.SetParameter("SGE_Product_SKU", objSGEProduct.product_sku, True)
							objSGEOrderD.SetParameter("SGE_Quantity_Purchased", objSGEProduct.quantity_purchased)
							objSGEOrderD.SetParameter("SGE_Price", objSGEProduct.price, True)
							objSGEOrderD.SetParameter("SGE_Total", objSGEProduct.total, True)
							objSGEOrderD.SetParameter("SGE_Item_ID", CDec(objSGEProduct.item_id))
							objSGEOrderD.SetParameter("SGE_iSKU", objSGEProduct.isku, True)
							' A product without a warehouse is stored with warehouse ID 0 and an
							' empty name.
							If objSGEProduct.warehouse IsNot Nothing Then
								objSGEOrderD.SetParameter("SGE_Warehouse_ID", objSGEProduct.warehouse.warehouse_id)
								objSGEOrderD.SetParameter("SGE_Warehouse_Name", objSGEProduct.warehouse.warehouse_name, True)
							Else
								objSGEOrderD.SetParameter("SGE_Warehouse_ID", 0)
								objSGEOrderD.SetParameter("SGE_Warehouse_Name", String.Empty, True)
							End If
							' Any casing of "YES" maps to "Y"; null or any other text maps to "N".
							If objSGEProduct.is_kit IsNot Nothing AndAlso objSGEProduct.is_kit.ToUpper = "YES" Then
								objSGEOrderD.SetParameter("SGE_Is_Kit", "Y", True)
							Else
								objSGEOrderD.SetParameter("SGE_Is_Kit", "N", True)
							End If
							objSGEOrderD.SetParameter("UserID", "SMART", True)
							strScript.AppendLine(objSGEOrderD.GenerateScript(False))
							iCount += 1
							' Serial numbers are optional per product; each one gets its own GUID
							' key and the order's header ID.
							If objSGEProduct.product_serial_number IsNot Nothing Then
								For Each objProdSNo In objSGEProduct.product_serial_number
									Dim objSGEOrderSNo As New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderProductSerialNumberAddNewUpdateExists @AcCalteVanERPOrderSerialNoID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s, @AcCalteVanERPOrderMID#s, @SGE_Order_ID#n, @SGE_Item_ID#n, @SGE_Item_Parent_ID#n, @SGE_Serial_Number#s, @ItemNo#n, @UserID#s")
									objSGEOrderSNo.SetParameter("AcCalteVanERPOrderSerialNoID", Guid.NewGuid.ToString, True)
									objSGEOrderSNo.SetParameter("AcCalteVanERPStoreID", objCalteVanERPStore.AcCalteVanERPStoreID, True)
									objSGEOrderSNo.SetParameter("AcCompanyID", objCalteVanERPStore.AcCompanyID, True)
									objSGEOrderSNo.SetParameter("AcCalteVanERPOrderMID", strAcCalteVanERPOrderMID, True)
									objSGEOrderSNo.SetParameter("SGE_Order_ID", CDec(objCalteVanERP_GetOrderByID_Param.response.order_id))
									objSGEOrderSNo.SetParameter("SGE_Item_ID", CDec(objProdSNo.item_id))
									objSGEOrderSNo.SetParameter("SGE_Item_Parent_ID", CDec(objProdSNo.item_parent_id))
									objSGEOrderSNo.SetParameter("SGE_Serial_Number", objProdSNo.serial_number, True)
									objSGEOrderSNo.SetParameter("ItemNo", iItemCounter)
									objSGEOrderSNo.SetParameter("UserID", "SMART", True)
									strScript.AppendLine(objSGEOrderSNo.GenerateScript(False))
									iCount += 1
								Next
							End If
							iItemCounter += 1
						Next
						If objCalteVanERP_GetOrderByID_Param.response.promotion_info IsNot Nothing Then
							' Promotions restart numbering at 1, separate from the product line
							' numbers.
							iItemCounter = 1
							For Each objPromotion In objCalteVanERP_GetOrderByID_Param.response.promotion_info
								Dim objSGEOrderPromotion = New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderPromotionAddNewUpdateExists @AcCalteVanERPOrderPromotionID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s, @SGE_Order_ID#n, @SGE_Code#s, @SGE_Title#s, @SGE_Total#n, @UserID#s, @ItemNo#n")
								objSGEOrderPromotion.SetParameter("AcCalteVanERPOrderPromotionID", Guid.NewGuid.ToString, True)
								objSGEOrderPromotion.SetParameter("AcCalteVanERPStoreID", objCalteVanERPStore.AcCalteVanERPStoreID, True)
								objSGEOrderPromotion.SetParameter("AcCompanyID", objCalteVanERPStore.AcCompanyID, True)
								objSGEOrderPromotion.SetParameter("SGE_Order_ID", CDec(objCalteVanERP_GetOrderByID_Param.response.order_id))
								objSGEOrderPromotion.SetParameter("SGE_Code", objPromotion.code, True)
								objSGEOrderPromotion.SetParameter("SGE_Title", objPromotion.title, True)
								objSGEOrderPromotion.SetParameter("SGE_Total", objPromotion.total)
								objSGEOrderPromotion.SetParameter("UserID", "SMART", True)
								objSGEOrderPromotion.SetParameter("ItemNo", iItemCounter)
								iItemCounter += 1
								strScript.AppendLine(objSGEOrderPromotion.GenerateScript(False))
								iCount += 1
							Next
						End If
						' Vouchers carry no ItemNo; each row gets a new GUID and the order ID.
						If objCalteVanERP_GetOrderByID_Param.response.voucher_orders IsNot Nothing Then
							For Each objVoucher In objCalteVanERP_GetOrderByID_Param.response.voucher_orders
								Dim objSGEOrderVoucher = New SymeTra("EXEC dbo.pfims51360AcCalteVanERPOrderVoucherAddNewUpdateExists @AcCalteVanERPOrderVoucherID#s, @AcCalteVanERPStoreID#s, @AcCompanyID#s, @SGE_Order_ID#n, @SGE_Discount_Amount#n, @SGE_Voucher_Code#s, @UserID#s")
								objSGEOrderVoucher.SetParameter("AcCalteVanERPOrderVoucherID", Guid.NewGuid.ToString, True)
								objSGEOrderVoucher.SetParameter("AcCalteVanERPStoreID", objCalteVanERPStore.AcCalteVanERPStoreID, True)
								objSGEOrderVoucher.SetParameter("AcCompanyID", objCalteVanERPStore.AcCompanyID, True)
								objSGEOrderVoucher.SetParameter("SGE_Order_ID", CDec(objCalteVanERP_GetOrderByID_Param.response.order_id))
								objSGEOrderVoucher.SetParameter("SGE_Discount_Amount", objVoucher.discount_amount)
								objSGEOrderVoucher.SetParameter("SGE_Voucher_Code", objVoucher.voucher_code, True)
								objSGEOrderVoucher.SetParameter("UserID", "SMART", True)
								strScript.AppendLine(objSGEOrderVoucher.GenerateScript(False))
								iCount += 1
							Next
						End If
						' Example: if an order brings iCount from 48 to 55, all 55 counted
						' statements plus the headers appended since the last flush form one
						' batch, and counting restarts at 0.
						If iCount >= iMaxCount Then
							listSQL.Add(strScript.ToString)
							strScript.Clear()
							iCount = 0
						End If
					End If
				Next

				' Flushes the final partial batch so orders after the last threshold crossing are
				' still saved.
				If strScript.Length > 0 Then
					listSQL.Add(strScript.ToString)
					strScript.Clear()
					iCount = 0
				End If

				Dim iExecuteCounter As Integer = 0

				' Sizes the bar as batches times 50, which approximates the statement count. With
				' 3 batches, the maximum is 150 and the position moves 0, 50, 100 as each batch
				' starts.
				pbarMaster.Properties.Maximum = listSQL.Count * iMaxCount

				For Each strSQL As String In listSQL
					pbarMaster.Position = iExecuteCounter
					' The label shows the original start date and the shared end time, not the
					' last window processed.
					lblProgress.Text = $"Saving {objCalteVanERPStore.AcCalteVanERPStoreDesc} orders details for {dtFromDate.ToString("dd/MM/yyyy")} to {dtNow.ToString("dd/MM/yyyy")} [{iExecuteCounter}/{listSQL.Count * iMaxCount}]..."
					Application.DoEvents()
					' Batches run in order on the caller's connection. If one fails, the batches
					' already executed are not rolled back here, and the remaining ones are
					' skipped by the Catch.
					Using objCmd As New SqlClient.SqlCommand(strSQL, paramConnection)
						objCmd.CommandType = CommandType.Text
						' Allows each batch up to 600 seconds, since one batch can hold many
						' stored-procedure calls.
						objCmd.CommandTimeout = 600
						objCmd.ExecuteNonQuery()
					End Using
					iExecuteCounter += iMaxCount
				Next
				listSQL.Clear()
			Catch ex As Exception
				' Prefixes the message with the store description, or "Unknown" if the exception
				' came before the store object was built.
				strError.AppendLine($"[Store {If(objCalteVanERPStore Is Nothing, "Unknown", objCalteVanERPStore.AcCalteVanERPStoreDesc)}] {ex.Message}")
			End Try
			iCounter += 1
		Loop

		' Forces the bar to full and sets the final status after all stores, whether or not any of
		' them failed.
		pbarMaster.Properties.Maximum = 100
		pbarMaster.Position = 100
		lblProgress.Text = "Process Completed"
		Application.DoEvents()
		Return strError.ToString
	End Function
End Class
