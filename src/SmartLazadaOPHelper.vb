' Downloads Lazada orders for one store and company over a date range and stores them in SQL
' Server through stored procedures, showing progress on the DevExpress bar and label given to the
' constructor. For each order, DownloadLazadaOrders first resolves a header ID with
' GetNewLazadaTransactionID, then saves the header and calls DoGetLazadaOrderItems_ByOrderID to
' fetch and save its line items under that ID. Last, it runs the receivables posting for the
' order. Every command runs on the caller's connection, which must already be open for
' ExecuteNonQuery to succeed. Both UI controls must be set before a download because each order
' updates them.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports SmartAccLibrary

Public Class SmartLazadaOPHelper

    ''' <summary>
    ''' Maximum is set from the total order count, but Position is never reset here, so it keeps
    ''' counting up from whatever value it had on entry.
    ''' </summary>
    Public Property pbarMaster As ProgressBarControl
    ''' <summary>
    ''' Rewritten once per order, and also passed to the manager's order fetch.
    ''' </summary>
    Public Property lblProgress As LabelControl

    ''' <summary>
    ''' Neither control may be Nothing, because DownloadLazadaOrders uses both of them for every
    ''' order without checking.
    ''' </summary>
    Public Sub New(ByRef paramProgressBar As ProgressBarControl, ByRef paramLabel As LabelControl)
        pbarMaster = paramProgressBar
        lblProgress = paramLabel
    End Sub

#Region "Orders"

    ''' <summary>
    ''' Fetches orders created from paramOrderDateFrom to paramOrderDateTo and saves each one in three steps: the order
    ''' header, its line items, then the receivables posting. When the fetch returns False, no rows
    ''' are written.
    ''' </summary>
    Public Function DownloadLazadaOrders(ByVal paramStore As SmartLazadaOPStore, ByVal paramCompanyID As String, ByVal paramOrderDateFrom As Date, ByVal paramOrderDateTo As Date, ByVal paramConnection As SqlClient.SqlConnection) As Boolean
        ' Starts as True and becomes False only when the fetch fails; exceptions from SQL or from
        ' the item fetch propagate to the caller rather than returning False.
        DownloadLazadaOrders = True

        Dim myConnection As SqlClient.SqlConnection = paramConnection
        Dim myStore As SmartLazadaOPStore = paramStore

        ' Running count across all response pages and never reset, so the label reads like [5 /
        ' 12] over the whole download.
        Dim iCounter As Integer = 0

        Dim sLazadaOPManager As New SmartLazadaOPManager(myStore)
        Dim myOrders As New List(Of SmartLazadaOP_OrderAPI_GetOrders)
        Dim myErrorResponse As SmartLazadaOP_ErrorResponse = Nothing
        Dim sModule As String = String.Empty
        Dim sLogMessage As String = String.Empty
        Dim iMaximumData As Integer = 0

        ' The fetch can fill myOrders with several response pages; the error response, module and
        ' log message it returns are not used here.
        If sLazadaOPManager.GetOrders_CreatedByDate(myOrders, paramOrderDateFrom, paramOrderDateTo, myErrorResponse, sModule, sLogMessage, New System.Text.StringBuilder, lblProgress) Then
            For Each myOrderResponse In myOrders
                ' Recomputed for each page, but the sum always covers every page, so it stays the
                ' same; pages with 7 and 5 orders give 12.
                iMaximumData = 0
                For Each myData In myOrders
                    iMaximumData += myData.Data.Orders.Count
                Next
                pbarMaster.Properties.Maximum = iMaximumData

                For Each myData In myOrderResponse.Data.Orders
                    iCounter += 1

                    ' Only the start date appears in the label, even when the range spans several
                    ' days.
                    lblProgress.Text = String.Format("Downloading Lazada Orders for {0} [{1} / {2}]...", paramOrderDateFrom.Date.ToString("dd/MM/yyyy"), iCounter.ToString, iMaximumData.ToString)
                    pbarMaster.Position += 1
                    ' Pumps pending window messages so the label and bar repaint during a long
                    ' download.
                    System.Windows.Forms.Application.DoEvents()

                    ' Header row command, with a 600-second timeout; the same command type is used
                    ' whether the order is new or already stored.
                    Dim sCmd As New SqlCommand("pfims50860AcLazadaOrderMAddNewUpdateExists", myConnection)
                    sCmd.CommandType = CommandType.StoredProcedure
                    sCmd.CommandTimeout = 600
                    ' CLng needs a numeric Order_ID, or an InvalidCastException is thrown. An
                    ' order that is already stored gets its existing ID back, so downloading it
                    ' again targets the same header row.
                    Dim sAcLazadaOrderMID As String = GetNewLazadaTransactionID(paramCompanyID, myStore.AcLazadaStoreID, CLng(myData.Order_ID), myConnection)
                    With sCmd.Parameters
                        .AddWithValue("AcLazadaOrderMID", sAcLazadaOrderMID)
                        .AddWithValue("AcLazadaStoreID", myStore.AcLazadaStoreID)
                        .AddWithValue("AcCompanyID", paramCompanyID)
                        .AddWithValue("LZD_OrderId", myData.Order_ID)
                        .AddWithValue("LZD_CustomerFirstName", myData.Customer_First_Name)
                        .AddWithValue("LZD_CustomerLastName", myData.Customer_Last_Name)
                        .AddWithValue("LZD_OrderNumber", myData.Order_Number)
                        .AddWithValue("LZD_PaymentMethod", myData.Payment_Method)
                        .AddWithValue("LZD_Remarks", myData.Remarks)
                        .AddWithValue("LZD_DeliveryInfo", myData.Delivery_Info)
                        ' When the price's string form is null or empty, 0 is sent in its place.
                        If String.IsNullOrEmpty(CStr(myData.Price)) Then
                            .AddWithValue("LZD_Price", 0)
                        Else
                            .AddWithValue("LZD_Price", myData.Price)
                        End If
                        ' Only "true", in any letter case, maps to "Y"; every other value, such as
                        ' "1" or "false", maps to "N".
                        If myData.Gift_Option.ToLower = "true" Then
                            .AddWithValue("LZD_GiftOption", "Y")
                        Else
                            .AddWithValue("LZD_GiftOption", "N")
                        End If
                        .AddWithValue("LZD_GiftMessage", myData.Gift_Message)
                        .AddWithValue("LZD_VoucherCode", myData.Voucher_Code)

                        ' The fallback is assigned again inside the If because TryParse sets the
                        ' output to Date.MinValue when it fails, which overwrites the initial
                        ' value. Parsing follows the current culture's date format.
                        Dim dCreatedDate As Date = SmartLib.SmartMinDate()
                        If Not Date.TryParse(myData.Created_At, dCreatedDate) Then
                            dCreatedDate = SmartLib.SmartMinDate()
                        End If
                        Dim dModifiedDate As Date = SmartLib.SmartMinDate()
                        If Not Date.TryParse(myData.Update_At, dModifiedDate) Then
                            dModifiedDate = SmartLib.SmartMinDate()
                        End If
                        .AddWithValue("LZD_CreatedAt", dCreatedDate)
                        .AddWithValue("LZD_UpdatedAt", dModifiedDate)

                        ' Address_Billing and Address_Shipping must both be present, because their
                        ' fields are read without a null check.
                        .AddWithValue("LZD_AddressBilling_FirstName", myData.Address_Billing.First_Name)
                        .AddWithValue("LZD_AddressBilling_LastName", myData.Address_Billing.Last_Name)
                        .AddWithValue("LZD_AddressBilling_Phone", myData.Address_Billing.Phone)
                        .AddWithValue("LZD_AddressBilling_Phone2", myData.Address_Billing.Phone2)
                        .AddWithValue("LZD_AddressBilling_Address1", myData.Address_Billing.Address1)
                        .AddWithValue("LZD_AddressBilling_Address2", myData.Address_Billing.Address2)
                        .AddWithValue("LZD_AddressBilling_Address3", myData.Address_Billing.Address3)
                        .AddWithValue("LZD_AddressBilling_Address4", myData.Address_Billing.Address4)
                        .AddWithValue("LZD_AddressBilling_Address5", myData.Address_Billing.Address5)
                        .AddWithValue("LZD_AddressBilling_CustomerEmail", myData.Address_Billing.Customer_Email)
                        .AddWithValue("LZD_AddressBilling_City", myData.Address_Billing.City)
                        .AddWithValue("LZD_AddressBilling_PostCode", myData.Address_Billing.Post_Code)
                        .AddWithValue("LZD_AddressBilling_Country", myData.Address_Billing.Country)

                        .AddWithValue("LZD_AddressShipping_FirstName", myData.Address_Shipping.First_Name)
                        .AddWithValue("LZD_AddressShipping_LastName", myData.Address_Shipping.Last_Name)
                        .AddWithValue("LZD_AddressShipping_Phone", myData.Address_Shipping.Phone)
                        .AddWithValue("LZD_AddressShipping_Phone2", myData.Address_Shipping.Phone2)
                        .AddWithValue("LZD_AddressShipping_Address1", myData.Address_Shipping.Address1)
                        .AddWithValue("LZD_AddressShipping_Address2", myData.Address_Shipping.Address2)
                        .AddWithValue("LZD_AddressShipping_Address3", myData.Address_Shipping.Address3)
                        .AddWithValue("LZD_AddressShipping_Address4", myData.Address_Shipping.Address4)
                        .AddWithValue("LZD_AddressShipping_Address5", myData.Address_Shipping.Address5)
                        .AddWithValue("LZD_AddressShipping_CustomerEmail", myData.Address_Shipping.Customer_Email)
                        .AddWithValue("LZD_AddressShipping_City", myData.Address_Shipping.City)
                        .AddWithValue("LZD_AddressShipping_PostCode", myData.Address_Shipping.Post_Code)
                        .AddWithValue("LZD_AddressShipping_Country", myData.Address_Shipping.Country)

                        .AddWithValue("LZD_NationalRegistrationNumber", myData.National_Registration_Number)
                        .AddWithValue("LZD_ItemsCount", myData.Items_Count)

                        Dim dPromisedShippingTimes As Date = SmartLib.SmartMinDate()
                        If Not Date.TryParse(myData.Promised_Shipping_Times, dPromisedShippingTimes) Then
                            dPromisedShippingTimes = SmartLib.SmartMinDate()
                        End If
                        .AddWithValue("LZD_PromisedShippingTimes", dPromisedShippingTimes)
                        .AddWithValue("LZD_ExtraAttributes", myData.Extra_Attributes)

                        ' Statuses are joined with a trailing pipe that the Substring then
                        ' removes: {"pending","ready"} becomes "pending|ready|" and then
                        ' "pending|ready". An empty list gives a length of 0, so Substring(0, -1)
                        ' throws ArgumentOutOfRangeException.
                        Dim sbData As New System.Text.StringBuilder
                        For Each myStatus As String In myData.Statuses
                            sbData.AppendFormat("{0}|", myStatus)
                        Next
                        .AddWithValue("LZD_Statuses", sbData.ToString.Substring(0, sbData.Length - 1))

                        ' An empty voucher string is sent as 0, matching the other numeric fields.
                        If String.IsNullOrEmpty(myData.Voucher) Then
                            .AddWithValue("LZD_Voucher", 0)
                        Else
                            .AddWithValue("LZD_Voucher", myData.Voucher)
                        End If

                        If String.IsNullOrEmpty(CStr(myData.Shipping_Fee)) Then
                            .AddWithValue("LZD_ShippingFee", 0)
                        Else
                            .AddWithValue("LZD_ShippingFee", myData.Shipping_Fee)
                        End If

                        ' Every row is saved with the fixed user "SMART" and a stamp of 0.
                        .AddWithValue("UserID", "SMART")
                        .AddWithValue("Stamp", 0)
                    End With

                    ' The header is saved before the items are fetched. If the item fetch throws,
                    ' this header row stays saved, the posting below is skipped, and the exception
                    ' ends the whole download.
                    sCmd.ExecuteNonQuery()


                    ' Lets now get the Order Items
                    Dim bIsContinue As Boolean = True
                    ' Saves the items under sAcLazadaOrderMID, the same ID just given to the
                    ' header.
                    DoGetLazadaOrderItems_ByOrderID(myStore, myData.Order_ID, sAcLazadaOrderMID, paramCompanyID, bIsContinue, myConnection)

                    ' CAR Posting
                    Dim sCmdCAR As New SymeTra("EXEC pfPostCARLazadaSales @LZD_OrderId#n")
                    sCmdCAR.SetParameter("LZD_OrderId", myData.Order_ID.ToString, True)
                    Dim sqlCmd As New SqlCommand(sCmdCAR.GenerateScript(False), myConnection) With {.CommandType = CommandType.Text, .CommandTimeout = 600}
                    sqlCmd.ExecuteNonQuery()

                Next

            Next
        Else
            DownloadLazadaOrders = False
        End If

    End Function

    ''' <summary>
    ''' Saves every line item of one order under the given header ID. When the item fetch returns
    ''' False, nothing is written for that order and the error is thrown, so it is not posted.
    ''' </summary>
    Private Sub DoGetLazadaOrderItems_ByOrderID(ByVal myStore As SmartLazadaOPStore, ByVal sOrderID As String, ByVal sAcLazadaOrderMID As String, ByVal sAcCompanyID As String, ByRef bIsContinue As Boolean, ByVal sConnection As SqlClient.SqlConnection)
        ' Shares the caller's connection, so it must be open, just as in DownloadLazadaOrders.
        Dim myConnection As SqlClient.SqlConnection = sConnection

        Dim sLazadaOPManager As New SmartLazadaOPManager(myStore)
        Dim myOrderItems As SmartLazadaOP_OrderAPI_GetOrderItems = Nothing
        Dim myErrorResponse As SmartLazadaOP_ErrorResponse = Nothing
        Dim sModule As String = String.Empty
        Dim sLogMessage As String = String.Empty

        ' Fills myOrderItems for one order; on failure, the log message is thrown with the order
        ' ID as a prefix, for example "12345: <message>".
        If sLazadaOPManager.GetOrdersItems(myOrderItems, sOrderID, myErrorResponse, sModule, sLogMessage) Then
            For Each myData As SmartLazadaOP_OrderAPI_OrderItem In myOrderItems.Data
                Dim sCmd As New SqlCommand("pfims50860AcLazadaOrderDAddNewUpdateExists", myConnection) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
                With sCmd.Parameters
                    ' Each item row gets a new GUID on every download, unlike the header, whose
                    ' existing ID is reused. Stock and UOM IDs are left blank here.
                    .AddWithValue("AcLazadaOrderDID", Guid.NewGuid.ToString)
                    .AddWithValue("AcLazadaOrderMID", sAcLazadaOrderMID)
                    .AddWithValue("AcLazadaStoreID", myStore.AcLazadaStoreID)
                    .AddWithValue("AcCompanyID", sAcCompanyID)
                    .AddWithValue("AcStockID", String.Empty)
                    .AddWithValue("AcStockUOMID", String.Empty)
                    .AddWithValue("LZD_OrderItemId", myData.Order_Item_ID)
                    .AddWithValue("LZD_OrderId", myData.Order_ID)
                    .AddWithValue("LZD_ShopId", myData.Shop_ID)
                    .AddWithValue("LZD_Name", myData.Name)
                    .AddWithValue("LZD_SKU", myData.SKU)
                    .AddWithValue("LZD_ShopSKU", myData.Shop_SKU)
                    .AddWithValue("LZD_ShippingType", myData.Shipping_Type)
                    .AddWithValue("LZD_ItemPrice", myData.Item_Price)
                    .AddWithValue("LZD_PaidPrice", myData.Paid_Price)
                    .AddWithValue("LZD_Currency", myData.Currency)
                    ' Empty credit, tax and shipping strings are sent as 0, so the procedure never
                    ' gets an empty numeric value.
                    If String.IsNullOrEmpty(myData.Waller_Credits) Then
                        .AddWithValue("LZD_WalletCredits", 0)
                    Else
                        .AddWithValue("LZD_WalletCredits", myData.Waller_Credits)
                    End If
                    If String.IsNullOrEmpty(myData.Tax_Amount) Then
                        .AddWithValue("LZD_TaxAmount", 0)
                    Else
                        .AddWithValue("LZD_TaxAmount", myData.Tax_Amount)
                    End If
                    If String.IsNullOrEmpty(myData.Shipping_Amount) Then
                        .AddWithValue("LZD_ShippingAmount", 0)
                    Else
                        .AddWithValue("LZD_ShippingAmount", myData.Shipping_Amount)
                    End If
                    ' CStr lets the same empty check be applied to values that may not be strings.
                    If String.IsNullOrEmpty(CStr(myData.Shipping_Service_Cost)) Then
                        .AddWithValue("LZD_ShippingServiceCost", 0)
                    Else
                        .AddWithValue("LZD_ShippingServiceCost", myData.Shipping_Service_Cost)
                    End If
                    If String.IsNullOrEmpty(CStr(myData.Voucher_Amount)) Then
                        .AddWithValue("LZD_VoucherAmount", 0)
                    Else
                        .AddWithValue("LZD_VoucherAmount", myData.Voucher_Amount)
                    End If
                    .AddWithValue("LZD_VoucherCode", myData.Voucher_Code)
                    .AddWithValue("LZD_Status", myData.Status)
                    .AddWithValue("LZD_ShipmentProvider", myData.Shipment_Provider)
                    .AddWithValue("LZD_IsDigital", myData.Is_Digital)
                    .AddWithValue("LZD_DigitalDeliveryInfo", myData.Digital_Delivery_Info)
                    .AddWithValue("LZD_TrackingCode", myData.Tracking_Code)
                    .AddWithValue("LZD_TrackingCodePre", myData.Tracking_Code_Pre)
                    .AddWithValue("LZD_Reason", myData.Reason)
                    .AddWithValue("LZD_ReasonDetail", myData.Reason_Detail)
                    .AddWithValue("LZD_PurchaseOrderId", myData.Purchase_Order_ID)
                    .AddWithValue("LZD_PurchaseOrderNumber", myData.Purchase_Order_Number)
                    .AddWithValue("LZD_PackageId", myData.Package_ID)

                    ' Same parse-or-fallback rule as the header dates: any unparseable text
                    ' becomes SmartLib.SmartMinDate().
                    Dim dPromisedShippingTime As Date = SmartLib.SmartMinDate()
                    If Not Date.TryParse(myData.Promised_Shipping_Time, dPromisedShippingTime) Then
                        dPromisedShippingTime = SmartLib.SmartMinDate()
                    End If
                    .AddWithValue("LZD_PromisedShippingTime", dPromisedShippingTime)
                    .AddWithValue("LZD_ExtraAttributes", myData.Extra_Attributes)
                    .AddWithValue("LZD_ShippingProviderType", myData.Shipping_Provider_Type)

                    Dim dCreatedDate As Date = SmartLib.SmartMinDate()
                    If Not Date.TryParse(myData.Created_At, dCreatedDate) Then
                        dCreatedDate = SmartLib.SmartMinDate()
                    End If
                    Dim dModifiedDate As Date = SmartLib.SmartMinDate()
                    If Not Date.TryParse(myData.Updated_At, dModifiedDate) Then
                        dModifiedDate = SmartLib.SmartMinDate()
                    End If
                    .AddWithValue("LZD_CreatedAt", dCreatedDate)
                    .AddWithValue("LZD_UpdatedAt", dModifiedDate)

                    .AddWithValue("LZD_ReturnStatus", myData.Return_Status)
                    .AddWithValue("LZD_ProductMainImage", myData.Product_Main_Image)
                    .AddWithValue("LZD_Variation", myData.Variation)
                    .AddWithValue("LZD_ProductDetailUrl", myData.Product_Detail_URL)
                    .AddWithValue("LZD_InvoiceNumber", myData.Invoice_Number)
                    .AddWithValue("UserID", "SMART")
                    .AddWithValue("Stamp", 0)

                    ' Platform and seller voucher fields are passed as they come, with no default
                    ' for empty values.
                    .AddWithValue("LZD_VoucherPlatform", myData.Voucher_Platform)
                    .AddWithValue("LZD_VoucherPlatformCode", myData.Voucher_Code_Platform)
                    .AddWithValue("LZD_VoucherPlatformLPI", myData.Voucher_Platform_LPI)
                    .AddWithValue("LZD_VoucherSeller", myData.Voucher_Seller)
                    .AddWithValue("LZD_VoucherSellerCode", myData.Voucher_Code_Seller)
                    .AddWithValue("LZD_VoucherSellerLPI", myData.Voucher_Seller_LPI)
                End With
                sCmd.ExecuteNonQuery()
            Next

        Else
            Throw New Exception(sOrderID & ": " & sLogMessage)
        End If

    End Sub

    ' ======================================== ' Master
    Public Shared Function GetNewLazadaTransactionID(ByVal paramAcCompanyID As String, ByVal paramAcLazadaStoreID As String, ByVal paramLZD_OrderId As Int64, ByVal paramConnection As SqlClient.SqlConnection) As String
        ' A new GUID is the result unless a stored header is found for this company, store and
        ' order.
        GetNewLazadaTransactionID = Guid.NewGuid.ToString

        Dim myConnection As SqlClient.SqlConnection = paramConnection
        Dim dt As New DataTable
        ' A parameterized lookup on the three keys. Fill opens and then closes the connection
        ' itself if it was closed, so this method can work even without an open connection.
        Using da As New SqlClient.SqlDataAdapter("SELECT AcLazadaOrdermID FROM AcLazadaOrderM WHERE AcCompanyID = @AcCompanyID AND AcLazadaStoreID = @AcLazadaStoreID AND LZD_OrderId = @LZD_OrderId", myConnection)
            da.SelectCommand.Parameters.AddWithValue("AcCompanyID", paramAcCompanyID)
            da.SelectCommand.Parameters.AddWithValue("AcLazadaStoreID", paramAcLazadaStoreID)
            da.SelectCommand.Parameters.AddWithValue("LZD_OrderId", paramLZD_OrderId)
            da.Fill(dt)
            System.Windows.Forms.Application.DoEvents()
        End Using

        ' Any error while reading the row is swallowed, which leaves the new GUID as the result.
        Try

            ' If several rows match, only the first one's ID is used.
            If dt.Rows.Count > 0 Then
                GetNewLazadaTransactionID = dt.Rows(0)("AcLazadaOrdermID").ToString
            End If

        Catch ex As Exception

        End Try

    End Function
#End Region


End Class
