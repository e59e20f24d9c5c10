' Downloads Shopify orders, creates SmartAccount AR invoices from them, and pushes stock
' quantities back to Shopify, one store at a time. Orders are fetched page by page from the
' manager, and each order's header, lines and exception flags are upserted through stored
' procedures. The order-download watermark and the quantity-sync date are saved through
' ShopifyUpdateSyncState. Invoice generation sets a per-store lock before it starts and clears it
' afterwards, and skips any store whose lock is already set. The quantity push can download orders
' first, so the pending quantities include the newest orders. Failures are collected as text lines
' and returned to the caller instead of being thrown.
Imports DevExpress
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraSpreadsheet
Imports System.Data.SqlClient
Imports SmartAccLibrary
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports MailBee.SmtpMail
Imports MailBee.Pop3Mail
Imports MailBee.Security
Imports MailBee
Imports Stimulsoft.Report
Imports SmartEInvoiceRestClient
Imports LazopSdk
Imports LazopSdk.Request
Imports LazopSdk.Response
Imports LazopSdk.Domain
Imports Newtonsoft.Json
Imports BoostApiSDK
Imports System.Data
Imports System.Net.Http
Imports SmartGrabMartIntegration
Imports SmartGrabFoodIntegration

Partial Public Class SmartSyncManager

#Region ".    Featured Function  . "

    ''' <summary>
    ''' Downloads new and changed Shopify orders for one store, upserts them into the staging tables
    ''' and runs exception detection. A watermark (LastOrderSyncUpdatedAtUTC - 10 minutes) makes the
    ''' download incremental; the first run goes back OrderDownloadFromDays.
    ''' </summary>
    Private Function ShopifyDownloadStoreOrders(ByVal myStore As Shopify.SmartShopifyStore, ByVal myManager As Shopify.SmartShopifyManager,
                                                ByVal paramConnection As SqlConnection) As String
        ' Gathers one line per order that failed to save; an empty result means every fetched
        ' order was saved.
        Dim sbResult As New System.Text.StringBuilder

        ' Example: with a watermark of 10:30 UTC the download starts at 10:20, so orders updated
        ' close to the last run are fetched again and upserted on their GID. With no watermark and
        ' OrderDownloadFromDays = 7, it starts at UTC midnight seven days back.
        Dim dFrom As DateTime = If(myStore.LastOrderSyncUpdatedAtUTC.HasValue,
                                   myStore.LastOrderSyncUpdatedAtUTC.Value.AddMinutes(-10),
                                   DateTime.UtcNow.Date.AddDays(-myStore.OrderDownloadFromDays))
        ' Starts from the stored watermark, so a run that saves nothing persists the same value
        ' again.
        Dim dLastWatermark As Nullable(Of Date) = myStore.LastOrderSyncUpdatedAtUTC
        ' The earliest update time among orders that could not be saved in this run.
        Dim dFirstFailed As Nullable(Of Date) = Nothing

        ' An empty cursor requests the first page; later pages use the EndCursor of the page
        ' before.
        Dim strCursor As String = String.Empty
        Dim iOrderCount As Integer = 0
        ' Do...Loop While always requests at least one page, even when the store has no matching
        ' orders.
        Dim myPage As Shopify.ShopifyPage(Of Shopify.ShopifyOrder)

        Do
            ' Shows the running order count, which only includes orders saved without error.
            ShopifyProgress(String.Format("Downloading Shopify orders [{0}] ({1} so far)...", myStore.AcShopifyStoreID, iOrderCount))

            ' Errors from the page request are not caught here, so they end the whole download and
            ' reach the caller.
            myPage = myManager.GetOrdersPage(dFrom, myStore.AcceptedSourceNames, strCursor, 50, 100)

            For Each myOrder As Shopify.ShopifyOrder In myPage.Items
                ' A failure on one order is logged and the loop moves on to the next order. The
                ' header may already be saved when a line or the exception step fails.
                Try
                    ' The MID from the header upsert links each line row to its header, so the
                    ' header must be saved before its lines.
                    Dim strOrderMID As String = ShopifySaveOrderHeader(myStore, myOrder, paramConnection)

                    For Each myLine As Shopify.ShopifyOrderLine In myOrder.Lines
                        ShopifySaveOrderLine(myStore, strOrderMID, myOrder, myLine, paramConnection)
                    Next

                    ' Runs after the lines are saved, so a failure here still records the order as
                    ' failed.
                    ShopifyEvaluateOrderExceptions(myStore, myOrder, paramConnection)

                    iOrderCount += 1

                    ' Tracks the latest UpdatedAtUtc among saved orders, so the order of results
                    ' within a page does not matter.
                    If dLastWatermark Is Nothing OrElse myOrder.UpdatedAtUtc > dLastWatermark.Value Then
                        dLastWatermark = myOrder.UpdatedAtUtc
                    End If
                Catch ex As Exception
                    sbResult.AppendLine(String.Format("Shopify Store {0}, Order {1}: {2}", myStore.AcShopifyStoreID, myOrder.Name, ex.Message))
                    ' Keeps the earliest update time among failed orders, which limits how far the
                    ' watermark can move.
                    If dFirstFailed Is Nothing OrElse myOrder.UpdatedAtUtc < dFirstFailed.Value Then
                        dFirstFailed = myOrder.UpdatedAtUtc
                    End If
                End Try

                ' Lets the Windows Forms message loop run between orders, so the UI stays
                ' responsive during long downloads.
                System.Windows.Forms.Application.DoEvents()
            Next

            ' Saves the cursor of this page for the next request; the loop stops once the page
            ' reports no next page.
            strCursor = myPage.EndCursor

        Loop While myPage.HasNextPage

        ' The watermark is kept at or before the earliest unsaved order, so the next run fetches
        ' that order again.
        If dFirstFailed.HasValue AndAlso dLastWatermark.HasValue AndAlso dLastWatermark.Value > dFirstFailed.Value Then
            ' Example: stored 10:00, saved orders reach 12:00, one failure at 11:00 gives 11:00,
            ' so the next run starts at 10:50 and fetches it again. If the failure falls inside
            ' the 10-minute overlap, for example at 09:55, the stored 10:00 is kept.
            dLastWatermark = If(myStore.LastOrderSyncUpdatedAtUTC.HasValue AndAlso myStore.LastOrderSyncUpdatedAtUTC.Value > dFirstFailed.Value,
                                myStore.LastOrderSyncUpdatedAtUTC, dFirstFailed)
        End If

        ' Persist the order-download watermark.
        ShopifyUpdateSyncState(myStore, paramConnection, dLastWatermark, Nothing, Nothing, Nothing)

        ' Express lane - record that this store has now been served under the installed Process Manager version.
        ShopifyRecordServedVersion(myStore, myManager, paramConnection)

        ' Per-order errors are returned as text; the quantity push appends them to its own error
        ' log.
        Return sbResult.ToString
    End Function

    ''' <summary>
    ''' Inserts or updates one Shopify order header row, keyed on the Shopify order GID. Returns the
    ''' SmartAccount MID of the order.
    ''' </summary>
    Private Function ShopifySaveOrderHeader(ByVal myStore As Shopify.SmartShopifyStore, ByVal o As Shopify.ShopifyOrder,
                                            ByVal paramConnection As SqlConnection) As String
        ' Stays empty when the procedure returns no row or NULL, and that empty MID is then passed
        ' to every line of the order.
        Dim strOrderMID As String = String.Empty

        ' The procedure inserts or updates the header and returns the order's MID as a scalar.
        Using sqlComm As New SqlClient.SqlCommand("pfMarketplaceShopifyOrderMAddNewUpdateExists", paramConnection)
            sqlComm.CommandType = CommandType.StoredProcedure
            sqlComm.CommandTimeout = 600

            With sqlComm.Parameters
                .AddWithValue("@AcShopifyStoreID", myStore.AcShopifyStoreID)
                .AddWithValue("@AcCompanyID", myStore.AcCompanyID)
                .AddWithValue("@ShopifyOrderGID", o.GID)
                .AddWithValue("@SHP_LegacyResourceID", o.LegacyID)
                .AddWithValue("@SHP_OrderName", o.Name)
                .AddWithValue("@SHP_OrderNumber", o.Number)
                .AddWithValue("@SHP_CreatedAt", o.CreatedAt)
                .AddWithValue("@SHP_ProcessedAt", o.ProcessedAt)
                .AddWithValue("@SHP_UpdatedAt", o.UpdatedAt)
                ' Nullable dates become DBNull when absent; the other values are passed exactly as
                ' they come.
                .AddWithValue("@SHP_CancelledAt", If(o.CancelledAt.HasValue, CObj(o.CancelledAt.Value), DBNull.Value))
                .AddWithValue("@SHP_CancelReason", o.CancelReason)
                .AddWithValue("@SHP_ClosedAt", If(o.ClosedAt.HasValue, CObj(o.ClosedAt.Value), DBNull.Value))
                ' Boolean fields are stored as "Y"/"N" flag strings, the same convention this
                ' class uses for store settings.
                .AddWithValue("@SHP_IsTest", If(o.IsTest, "Y", "N"))
                .AddWithValue("@SHP_SourceName", o.SourceName)
                .AddWithValue("@SHP_ChannelName", o.ChannelName)
                ' An empty financial status is stored as NULL rather than as an empty string.
                .AddWithValue("@SHP_FinancialStatus", If(o.FinancialStatus <> String.Empty, CObj(o.FinancialStatus), DBNull.Value))
                .AddWithValue("@SHP_FulfillmentStatus", o.FulfillmentStatus)
                .AddWithValue("@SHP_FullyPaid", If(o.FullyPaid, "Y", "N"))
                .AddWithValue("@SHP_TaxesIncluded", If(o.TaxesIncluded, "Y", "N"))
                .AddWithValue("@SHP_DutiesIncluded", If(o.DutiesIncluded, "Y", "N"))
                .AddWithValue("@SHP_Edited", If(o.Edited, "Y", "N"))
                .AddWithValue("@SHP_CurrencyCode", o.CurrencyCode)
                .AddWithValue("@SHP_PresentmentCurrencyCode", o.PresentmentCurrencyCode)
                .AddWithValue("@SHP_SubtotalPrice", o.SubtotalPrice)
                .AddWithValue("@SHP_TotalDiscounts", o.TotalDiscounts)
                .AddWithValue("@SHP_TotalShippingPrice", o.TotalShippingPrice)
                .AddWithValue("@SHP_TotalTax", o.TotalTax)
                .AddWithValue("@SHP_TotalTip", o.TotalTip)
                .AddWithValue("@SHP_TotalDuties", o.TotalDuties)
                .AddWithValue("@SHP_TotalAdditionalFees", o.TotalAdditionalFees)
                .AddWithValue("@SHP_TotalPrice", o.TotalPrice)
                .AddWithValue("@SHP_TotalRefunded", o.TotalRefunded)
                .AddWithValue("@SHP_RefundCount", o.RefundCount)
                .AddWithValue("@SHP_ShippingTitle", o.ShippingTitle)
                .AddWithValue("@SHP_ShippingCode", o.ShippingCode)
                .AddWithValue("@SHP_ShippingPrice", o.ShippingPrice)
                .AddWithValue("@SHP_ShippingDiscount", o.ShippingDiscount)
                .AddWithValue("@SHP_ShippingTax", o.ShippingTax)
                .AddWithValue("@SHP_Gateways", o.Gateways)
                .AddWithValue("@SHP_HasGiftCardLine", If(o.HasGiftCardLine, "Y", "N"))
                .AddWithValue("@SHP_HasNonCashTender", If(o.HasNonCashTender, "Y", "N"))
                .AddWithValue("@SHP_CustomerGID", o.CustomerGID)
                .AddWithValue("@SHP_CustomerName", o.CustomerName)
                .AddWithValue("@SHP_Email", o.Email)
                .AddWithValue("@SHP_Phone", o.Phone)
                .AddWithValue("@SHP_ShipTo_Name", o.ShipToName)
                .AddWithValue("@SHP_ShipTo_Company", o.ShipToCompany)
                .AddWithValue("@SHP_ShipTo_Address1", o.ShipToAddress1)
                .AddWithValue("@SHP_ShipTo_Address2", o.ShipToAddress2)
                .AddWithValue("@SHP_ShipTo_City", o.ShipToCity)
                .AddWithValue("@SHP_ShipTo_Province", o.ShipToProvince)
                .AddWithValue("@SHP_ShipTo_ProvinceCode", o.ShipToProvinceCode)
                .AddWithValue("@SHP_ShipTo_Zip", o.ShipToZip)
                .AddWithValue("@SHP_ShipTo_CountryCode", o.ShipToCountryCode)
                .AddWithValue("@SHP_ShipTo_Phone", o.ShipToPhone)
                .AddWithValue("@SHP_BuyerTIN", o.BuyerTIN)
                .AddWithValue("@SHP_Note", o.Note)
                .AddWithValue("@SHP_CustomAttributes", o.CustomAttributesJson)
                ' The order date used by later invoice date filtering is the processed time, not
                ' the creation time.
                .AddWithValue("@OrderDate", o.ProcessedAt)
                ' The raw JSON is kept next to the parsed fields.
                .AddWithValue("@JSONResult", o.RawJson)
                .AddWithValue("@UserID", "DPM")
            End With

            Dim oResult As Object = sqlComm.ExecuteScalar

            ' Converts a NULL or missing result to an empty string so callers only need to check
            ' for empty.
            strOrderMID = If(oResult Is Nothing OrElse IsDBNull(oResult), String.Empty, oResult.ToString)
        End Using

        Return strOrderMID
    End Function

    ''' <summary>
    ''' Inserts or updates one Shopify order line row, keyed on the Shopify line item GID.
    ''' </summary>
    Private Sub ShopifySaveOrderLine(ByVal myStore As Shopify.SmartShopifyStore, ByVal orderMID As String,
                                     ByVal o As Shopify.ShopifyOrder, ByVal l As Shopify.ShopifyOrderLine,
                                     ByVal paramConnection As SqlConnection)
        ' Upserts one line row. Exceptions are not caught, so the caller marks the whole order as
        ' failed.
        Using sqlComm As New SqlClient.SqlCommand("pfMarketplaceShopifyOrderDAddNewUpdateExists", paramConnection)
            sqlComm.CommandType = CommandType.StoredProcedure
            sqlComm.CommandTimeout = 600

            With sqlComm.Parameters
                ' Header MID from ShopifySaveOrderHeader; the order GID is also passed, so the
                ' line carries both keys.
                .AddWithValue("@AcShopifyOrderMID", orderMID)
                .AddWithValue("@AcShopifyStoreID", myStore.AcShopifyStoreID)
                .AddWithValue("@AcCompanyID", myStore.AcCompanyID)
                .AddWithValue("@ShopifyOrderGID", o.GID)
                .AddWithValue("@ItemNo", l.ItemNo)
                .AddWithValue("@ShopifyLineItemGID", l.GID)
                .AddWithValue("@ShopifyVariantGID", l.VariantGID)
                .AddWithValue("@ShopifyProductGID", l.ProductGID)
                .AddWithValue("@SHP_SKU", l.SKU)
                .AddWithValue("@SHP_Name", l.Name)
                .AddWithValue("@SHP_VariantTitle", l.VariantTitle)
                .AddWithValue("@SHP_Quantity", l.Quantity)
                .AddWithValue("@SHP_CurrentQuantity", l.CurrentQuantity)
                .AddWithValue("@SHP_OriginalUnitPrice", l.OriginalUnitPrice)
                .AddWithValue("@SHP_OriginalTotal", l.OriginalTotal)
                .AddWithValue("@SHP_DiscountAllocated", l.DiscountAllocated)
                .AddWithValue("@SHP_LineNet", l.LineNet)
                .AddWithValue("@SHP_TaxTotal", l.TaxTotal)
                .AddWithValue("@SHP_TaxRate", l.TaxRate)
                ' Same "Y"/"N" flag convention as the header.
                .AddWithValue("@SHP_IsGiftCard", If(l.IsGiftCard, "Y", "N"))
                .AddWithValue("@SHP_RequiresShipping", If(l.RequiresShipping, "Y", "N"))
                .AddWithValue("@SHP_Taxable", If(l.Taxable, "Y", "N"))
                .AddWithValue("@JSONResult", l.RawJson)
                .AddWithValue("@UserID", "DPM")
            End With

            sqlComm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Builds the order's exception list from detection flags computed at download (plus the
    ''' TIN_REQUIRED check, which needs the store's threshold setting) and calls the exception
    ''' upsert procedure.
    ''' </summary>
    Private Sub ShopifyEvaluateOrderExceptions(ByVal myStore As Shopify.SmartShopifyStore, ByVal o As Shopify.ShopifyOrder,
                                               ByVal paramConnection As SqlConnection)
        ' Each entry is a pair: index 0 is the exception code and index 1 is its message.
        Dim lstExceptions As New List(Of String())

        If o.Edited Then
            lstExceptions.Add(New String() {"EDITED", "Order was edited after checkout; discount applications exclude edits so the lines cannot be trusted."})
        End If
        If o.HasGiftCardLine Then
            lstExceptions.Add(New String() {"GIFT_CARD_LINE", "A gift card was sold on this order (liability, not revenue)."})
        End If
        If o.HasNonCashTender Then
            lstExceptions.Add(New String() {"NON_CASH_TENDER", "Paid wholly or partly with gift card / store credit: " & o.Gateways})
        End If
        ' Raised when either amount is non-zero; both at exactly zero add nothing.
        If o.TotalDuties <> 0 OrElse o.TotalAdditionalFees <> 0 Then
            lstExceptions.Add(New String() {"DUTIES_OR_FEES", String.Format("Duties {0:N2} / additional fees {1:N2} present.", o.TotalDuties, o.TotalAdditionalFees)})
        End If
        ' Set when the order has more lines than were fetched, so the saved lines are an
        ' incomplete list.
        If o.LinesTruncated Then
            lstExceptions.Add(New String() {"LINES_TRUNCATED", "Order has more line items than one page; it must not be invoiced from a partial list."})
        End If
        ' A non-zero tax adds exactly one of two codes: an informational one for tax-inclusive
        ' prices, or TAX_EXCLUSIVE when the tax sits on top of the prices.
        If o.TotalTax <> 0 Then
            If o.TaxesIncluded Then
                ' Tax-inclusive order carrying VAT - informational only.
                lstExceptions.Add(New String() {"TAX_LINES_PRESENT", String.Format("Tax-inclusive order carrying {0:N2} tax inside its prices (informational).", o.TotalTax)})
            Else
                ' Tax-exclusive order - the prices exclude a tax the buyer also paid, so it cannot be auto-posted.
                lstExceptions.Add(New String() {"TAX_EXCLUSIVE", String.Format("Prices exclude tax and the order carries {0:N2} tax; v1 cannot post tax-exclusive orders automatically.", o.TotalTax)})
            End If
        End If
        ' A threshold of 0 or less turns the check off. Example: threshold 5000, total 5200, no
        ' TIN means flagged; a total of exactly 5000 is not flagged, because the test is strictly
        ' greater than.
        If myStore.EInvoiceIndividualThreshold > 0 AndAlso o.TotalPrice > myStore.EInvoiceIndividualThreshold AndAlso o.BuyerTIN = String.Empty Then
            lstExceptions.Add(New String() {"TIN_REQUIRED", String.Format("Order total {0:N2} exceeds {1:N2}; an individual e-Invoice needs the buyer's TIN and details.", o.TotalPrice, myStore.EInvoiceIndividualThreshold)})
        End If
        ' Only raised when at least one line requires shipping, so orders that ship nothing never
        ' get this code.
        If Not o.HasShippingAddress AndAlso o.Lines.Exists(Function(x) x.RequiresShipping) Then
            lstExceptions.Add(New String() {"PII_REDACTED", "Shopify returned no shipping address for a shippable order - protected customer data is not available to this app / plan."})
        End If

        Using sqlComm As New SqlClient.SqlCommand("pfMarketplaceShopifyOrderEvaluateExceptions", paramConnection)
            sqlComm.CommandType = CommandType.StoredProcedure
            sqlComm.CommandTimeout = 600

            ' Codes and messages are built in the same order, so the nth code belongs to the nth
            ' message after the "|" join.
            Dim lstCodes As New List(Of String)
            Dim lstMessages As New List(Of String)
            For Each exc As String() In lstExceptions
                lstCodes.Add(exc(0))
                lstMessages.Add(exc(1))
            Next

            With sqlComm.Parameters
                .AddWithValue("@AcCompanyID", myStore.AcCompanyID)
                .AddWithValue("@AcShopifyStoreID", myStore.AcShopifyStoreID)
                .AddWithValue("@ShopifyOrderGID", o.GID)
                .AddWithValue("@SHP_OrderName", o.Name)
                ' With no exceptions both parameters are empty strings, and the procedure is still
                ' called for the order.
                .AddWithValue("@ExceptionCodes", String.Join("|", lstCodes))
                .AddWithValue("@ExceptionMessages", String.Join("|", lstMessages))
                .AddWithValue("@UserID", "DPM")
            End With

            sqlComm.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' After successful processing, generate SmartAccount sales invoices AR for all orders status selected for invoice
    ''' </summary>
    Public Function DoProcess_Generate_Shopify_CusInvoice(ByVal paramConnection As SqlConnection) As String
        ' Gathers per-order and per-store failures; an empty string means nothing failed or there
        ' was nothing to do.
        Dim strErrorLog As New System.Text.StringBuilder
        Dim iCount As Integer = 0

        ' Company-wide gate that does not filter by store: when no order anywhere is selected for
        ' invoicing, every store is skipped.
        Using sqlComm As New SqlClient.SqlCommand("SELECT ISNULL(COUNT(*),0) FROM AcShopifyOrderStatus WHERE IsSelectedForInvoice = 'Y'", paramConnection)
            iCount = Convert.ToInt32(sqlComm.ExecuteScalar)
        End Using

        If iCount = 0 Then
            Return String.Empty
        End If

        ' Only active stores that have invoice generation switched on are processed.
        For Each myStoreRow As DataRow In LoadShopifyStores("IsActive = 'Y' AND IsGenerateCusInvoice = 'Y'", paramConnection).Rows
            Dim storeObj As New Shopify.SmartShopifyStore(myStoreRow)

            ' A store can be active and due for generation while another process holds the in-flight lock.
            Dim bStoreLocked As Boolean = False
            ' Returns one row only when the lock flag is set, so ExecuteScalar gives Nothing for
            ' an unlocked store.
            Using sqlComm As New SqlClient.SqlCommand("SELECT 1 AS Result FROM AcShopifyStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcShopifyStoreID = @AcShopifyStoreID AND AcCompanyID = @AcCompanyID", paramConnection)
                sqlComm.CommandTimeout = 600
                sqlComm.Parameters.AddWithValue("@AcShopifyStoreID", storeObj.AcShopifyStoreID)
                sqlComm.Parameters.AddWithValue("@AcCompanyID", storeObj.AcCompanyID)
                bStoreLocked = (sqlComm.ExecuteScalar IsNot Nothing)
            End Using

            ' A locked store is reported and skipped, and its lock is left untouched.
            If bStoreLocked Then
                strErrorLog.AppendLine(String.Format("Shopify Store {0}: invoices not generated this run - the store is locked by another invoice run (Generate Customer Invoice button or another Process Manager). If nothing is running, untick the lock on the store setup.", storeObj.AcShopifyStoreID))
                Continue For
            End If

            ' Soft cut-off (Invoice Generated From Days)
            Dim dGenInvoiceFrom As Date = Now.Date.AddDays(-storeObj.InvoiceGeneratedFromDays)
            Dim dGenInvoiceTo As Date = New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59)

            Dim strCusInvoicePrefix As String = String.Empty
            ' A prefix is only passed when a setting exists and it is not "ORDER_ID"; otherwise
            ' the procedure receives an empty prefix.
            If storeObj.CusInvoicePrefixSetting <> String.Empty AndAlso storeObj.CusInvoicePrefixSetting <> "ORDER_ID" Then
                strCusInvoicePrefix = storeObj.CusInvoiceDocumentPrefix
            End If

            ' The lock is set before the Try, and the Finally clears it, even when the
            ' unmatched-order query throws.
            DoLockGenerateInvoice(ShopifyChannelID, "Y", storeObj.AcShopifyStoreID, storeObj.AcCompanyID, paramConnection)
            Try
                ' The store's orders in the date range not yet posted to an AR invoice, with the AcCustomerID assigned to each.
                Dim dtUnmatchedSalesOrder As New DataTable
                Using sqlComm As New SqlClient.SqlCommand("pfMarketplaceShopifyGetUnmatchedOrders", paramConnection)
                    sqlComm.CommandType = CommandType.StoredProcedure
                    sqlComm.CommandTimeout = 600
                    sqlComm.Parameters.AddWithValue("@AcCompanyID", storeObj.AcCompanyID)
                    sqlComm.Parameters.AddWithValue("@AcShopifyStoreID", storeObj.AcShopifyStoreID)
                    sqlComm.Parameters.AddWithValue("@OrderDateFrom", dGenInvoiceFrom)
                    sqlComm.Parameters.AddWithValue("@OrderDateTo", dGenInvoiceTo)

                    Using oApdapter As New SqlClient.SqlDataAdapter(sqlComm)
                        oApdapter.Fill(dtUnmatchedSalesOrder)
                    End Using
                End Using

                Dim iDone As Integer = 0
                For Each dr As DataRow In dtUnmatchedSalesOrder.Rows
                    Dim strOrderID As String = dr("ShopifyOrderGID").ToString()
                    Dim strCustID As String = dr("CustomerID").ToString()     ' AcCustomerID assigned on the unmatched-order list

                    ' Rows missing an order GID or a customer are skipped without a log entry and
                    ' are not counted in the progress.
                    If strOrderID <> String.Empty AndAlso strCustID <> String.Empty Then
                        iDone += 1
                        ' The total is the full row count, so progress can stop short of it when
                        ' rows are skipped.
                        ShopifyProgress(String.Format("Generating Shopify invoices [{0}] {1}/{2}...", storeObj.AcShopifyStoreID, iDone, dtUnmatchedSalesOrder.Rows.Count))

                        ' SmartAccount invoice (AR) generation - per order inside the SP, driven by ShopifyOrderGID
                        Try
                            Using sqlComm As New SqlClient.SqlCommand("pfMarketplaceShopifyOrderGenerateCustomerInvoice", paramConnection)

                                sqlComm.CommandType = CommandType.StoredProcedure
                                sqlComm.CommandTimeout = 600
                                With sqlComm.Parameters
                                    .AddWithValue("@ShopifyOrderGID", strOrderID)
                                    .AddWithValue("@AcCompanyID", storeObj.AcCompanyID)
                                    .AddWithValue("@StoreID", storeObj.AcShopifyStoreID)
                                    .AddWithValue("@CustomerID", strCustID)
                                    ' Fixed document ID sent as a string for every invoice created
                                    ' here.
                                    .AddWithValue("@AcDocumentDID", "2060")
                                    .AddWithValue("@Prefix", strCusInvoicePrefix)
                                End With

                                sqlComm.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            strErrorLog.AppendLine(String.Format("Store ID: {0},  Shopify Order: {1},  Error: {2}",
                                    storeObj.AcShopifyStoreID, dr("SHP_OrderName").ToString(), ex.Message))
                        End Try
                        System.Windows.Forms.Application.DoEvents()
                    End If
                Next

            Catch ex As Exception
                ' Catches failures outside the per-order loop, such as the unmatched-order query,
                ' for this store only.
                strErrorLog.AppendLine(String.Format("Shopify Store {0}: error generating invoices: {1}", storeObj.AcShopifyStoreID, ex.Message))
            Finally
                ' Clears the lock whatever happened, so the next run or the manual button can
                ' process the store.
                DoLockGenerateInvoice(ShopifyChannelID, "N", storeObj.AcShopifyStoreID, storeObj.AcCompanyID, paramConnection)
            End Try

        Next
        Return strErrorLog.ToString
    End Function

    ''' <summary>
    ''' Pushes pending quantities for each active store that has auto-sync switched on. Each store
    ''' runs inside its own Try, so one store's failure is logged and the loop moves on. Credentials
    ''' and a Shopify location are required; an optional order download runs first. The pending
    ''' items come from a company-wide or a location procedure, and each item is pushed under a
    ''' single run GUID. The sync date and served version are saved only when no exception escaped.
    ''' </summary>
    Public Function DoProcess_Sync_Shopify_Quantity(ByVal paramConnection As SqlConnection) As String

        Dim strError As New System.Text.StringBuilder
        For Each myStoreRow As DataRow In LoadShopifyStores("IsActive = 'Y' AND IsAutoSyncQuantity = 'Y'", paramConnection).Rows
            Dim myStore As New Shopify.SmartShopifyStore(myStoreRow)

            Try
                ' Continue For inside the Try skips to the next store without recording a sync
                ' date.
                If Not myStore.HasCredentials Then
                    strError.AppendLine(String.Format("Shopify Store {0}: no Client ID / Client secret configured.", myStore.AcShopifyStoreID))
                    Continue For
                End If
                ' The push needs a target Shopify location, so without one the store is skipped.
                If myStore.LocationGID = String.Empty Then
                    strError.AppendLine(String.Format("Shopify Store {0}: no Shopify location selected; quantity push skipped.", myStore.AcShopifyStoreID))
                    Continue For
                End If

                ' The manager is created once per store and shared by the download, every item
                ' push and the version record.
                Dim myManager As New Shopify.SmartShopifyManager(myStore, ShopifyTokenPersister(paramConnection))
                ' One shared GUID per (store, run), passed to every item pushed in this run.
                Dim strRunGUID As String = Guid.NewGuid().ToString

                ' Download the store's latest orders before computing the pending quantity, so the figure
                ' reflects the current orders rather than only those from the last download run.
                If myStore.IsAutoDownloadOrders Then
                    ' A failed download is logged and the push still goes ahead, using the orders
                    ' already in the tables.
                    Try
                        strError.Append(ShopifyDownloadStoreOrders(myStore, myManager, paramConnection))
                    Catch exDL As Exception
                        strError.AppendLine(String.Format("Shopify Store {0}: could not download the latest orders before the quantity push, so the pending quantity only counts the orders downloaded before: {1}", myStore.AcShopifyStoreID, exDL.Message))
                    End Try
                End If

                ' The pending item list comes from the selection-specific procedure - by company, or by store location.
                Dim strAggProcName As String = If(myStore.AutoSyncQuantitySelection = "COMPANY",
                                                  "pfMarketplaceShopifySyncQuantityGetItemsByCompany",
                                                  "pfMarketplaceShopifySyncQuantityGetItemsByLocation")
                Dim dtPendingItems As New DataTable
                Using sqlComm As New SqlClient.SqlCommand(strAggProcName, paramConnection)
                    sqlComm.CommandType = CommandType.StoredProcedure
                    sqlComm.CommandTimeout = 600
                    sqlComm.Parameters.AddWithValue("@AcCompanyID", myStore.AcCompanyID)
                    sqlComm.Parameters.AddWithValue("@AcShopifyStoreID", myStore.AcShopifyStoreID)
                    ' The location ID is only added for the location procedure, because the
                    ' company procedure is called without it.
                    If myStore.AutoSyncQuantitySelection <> "COMPANY" Then
                        sqlComm.Parameters.AddWithValue("@AcLocationID", myStore.AcLocationID)
                    End If

                    Using oApdapter As New SqlClient.SqlDataAdapter(sqlComm)
                        oApdapter.Fill(dtPendingItems)
                    End Using
                End Using

                Dim iDone As Integer = 0
                For Each drItem As DataRow In dtPendingItems.Rows
                    iDone += 1
                    ShopifyProgress(String.Format("Syncing Shopify quantity [{0}] {1}/{2}...", myStore.AcShopifyStoreID, iDone, dtPendingItems.Rows.Count))

                    ' Returns an error text for the item, or an empty string on success; item
                    ' errors never stop the loop.
                    Dim strItemError As String = ShopifyPushOneItem(myStore, myManager, strRunGUID, drItem, paramConnection)
                    If strItemError <> String.Empty Then
                        strError.AppendLine(String.Format("Shopify Store {0}, SKU {1}: {2}", myStore.AcShopifyStoreID, drItem("SHP_SKU").ToString, strItemError))
                    End If
                    System.Windows.Forms.Application.DoEvents()
                Next

                ' Persist the latest quantity-sync date.
                ShopifyUpdateSyncState(myStore, paramConnection, Nothing, Nothing, Now, Nothing)

                ' Express lane - record that this store has now been served under the installed Process Manager version.
                ShopifyRecordServedVersion(myStore, myManager, paramConnection)

            Catch ex As Exception
                ' Any unhandled store-level failure skips the sync-date and version updates for
                ' that store only.
                strError.AppendLine(String.Format("Shopify Store {0}: error syncing quantity: {1}", myStore.AcShopifyStoreID, ex.Message))
            End Try
        Next
        ' Returns every store and item message gathered; an empty string means every push
        ' succeeded.
        Return strError.ToString
    End Function

#End Region

End Class
