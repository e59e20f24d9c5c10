' Downloads orders from every active store set to auto-download and stores each order in the
' database. Stores are read once, then handled one at a time. For each store, the auto-download
' flag is read again, a date window is worked out, and the store's API manager is asked for the
' orders. Each order that falls inside the window is written through four stored procedures, in
' this order: the order header, each product line, each option of that product, and the order
' totals. Every call uses the caller's SqlConnection. The result is a newline-separated list of
' store IDs whose API request failed, or an empty string if none failed.
Imports System.Text

Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit.Layout
Imports DevExpress.XtraRichEdit.Export
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.Export

Imports CsvHelper
Imports FlexCel
Imports FlexCel.Core
Imports FlexCel.XlsAdapter

Imports SmartAccLibrary
Imports System.Data.SqlClient
Imports DevExpress.Utils

Partial Public Class SmartSyncManager

#Region "SmartO2OEcom"

    ''' <summary>
    ''' The same connection serves both the adapters and the commands. An adapter opens a closed
    ''' connection for itself, but ExecuteNonQuery does not, so the commands below need the caller
    ''' to pass the connection already open.
    ''' </summary>
    Public Function DoProcess_Download_O2OEcom_Orders(paramConnection As SqlConnection) As String
        Dim cn As SqlConnection = paramConnection
        ' Captured once, before the store loop, so every store uses the same upper end for its
        ' date window, both in the API request and in the local filter.
        Dim DownloadDateAt As DateTime = Date.Now
        ' One table is shared by all stores. It is cleared at the end of each pass, so Rows(0)
        ' always holds the current store's flag row and never a row left over from the previous
        ' store.
        Dim _dtMaster As New DataTable
        Dim dtStore As New DataTable
        ' Only stores that are active, have an ID and are flagged for auto-download are selected.
        ' DoEvents lets the UI keep handling messages while the long download runs.
        Using adapter As New SqlDataAdapter("SELECT * FROM AcO2OEcomStore WHERE IsActive = 'Y' AND AcO2OEcomStoreID IS NOT NULL AND IsAutoDownloadOrders = 'Y'", cn)
            adapter.Fill(dtStore)
            Application.DoEvents()
        End Using
        Dim index As Integer = 0
        Dim error_text As New Text.StringBuilder
        ' Stores are handled strictly one after another. If one store's API request fails, its ID
        ' is recorded and the loop moves on to the next store.
        While index < dtStore.Rows.Count
            Dim dr As DataRow = dtStore.Rows(index)
            Dim objStore As New SmartO2OEcomStore(dr)
            ' The API manager is built from the store row, so each store's requests use that
            ' store's own settings.
            Dim apiO2OEcom As New SmartO2OEcomManager(objStore)

            Dim ht As New SmartO2OEcom_OrdersAPI_GetOrders
            Dim error_code_is As String = String.Empty
            Dim error_message_is As String = String.Empty

            ' The auto-download flag is read again from the database at the moment this store is
            ' processed. A change made to the flag while earlier stores were downloading is
            ' therefore respected.
            Dim myScriptIsAutoDownloadOrders As New SymeTra("SELECT IsAutoDownloadOrders, O2OEcom_OrderDownloadFromDays FROM AcO2OEcomStore WHERE AcO2OEcomStoreID = @AcO2OEcomStoreID#s")
            myScriptIsAutoDownloadOrders.SetParameter("AcO2OEcomStoreID", dr("AcO2OEcomStoreID").ToString, True)
            Dim sScriptIsAutoDownloadOrders As String = myScriptIsAutoDownloadOrders.GenerateScript(False)
            Using adapterIsAuto As New SqlDataAdapter(sScriptIsAutoDownloadOrders, cn)
                adapterIsAuto.Fill(_dtMaster)
                Application.DoEvents()
            End Using
            ' The row returned by the query above is taken as the current store's settings. Only
            ' its IsAutoDownloadOrders column is used.
            Dim drIsAuto As DataRow = _dtMaster.Rows(0)
            ' The number of days comes from the first store query, not from the second one. It is
            ' made negative so that AddDays moves back in time. For example, a setting of 7
            ' becomes -7.
            Dim _O2OEcom_OrderDownloadFromDays As Integer = Convert.ToInt32(dr("O2OEcom_OrderDownloadFromDays") * -1)

            ' The time of day is dropped, so the window starts at midnight. Run at 15:20 with a
            ' setting of 7, the window starts at midnight seven days earlier and ends at 15:20
            ' today.
            Dim _DateNow As DateTime = Now : _DateNow = _DateNow.Date
            Dim _dtFromDate As DateTime = _DateNow.AddDays(_O2OEcom_OrderDownloadFromDays)

            If drIsAuto("IsAutoDownloadOrders").ToString = "Y" Then
                ' Returns True when the request succeeds and fills ht with the orders. On False,
                ' the store's ID is added to the error text, and the error code and message are
                ' not used here.
                If apiO2OEcom.GetOrdersByDateRange(_dtFromDate, DownloadDateAt, ht, error_code_is, error_message_is) Then
                    With ht
                        ' Each returned order is checked again locally. date_added must be a valid
                        ' date, no earlier than the start of the window and no later than
                        ' DownloadDateAt. For example, an order added at 15:25 during a run that
                        ' started at 15:20 is skipped without any message.
                        For Each ord As SmartO2OEcom_OrdersAPI_GetOrders_Orders In .data
                            ' Kena check dulu tarikh transaksi Date_Added dia bila...
                            If (IsDate(ord.date_added) AndAlso Not ord.date_added < _dtFromDate) AndAlso ord.date_added <= DownloadDateAt Then
                                ' One master ID is obtained for each order, from the company,
                                ' store and order ID. The header and all of that order's product
                                ' lines are linked through this ID.
                                Dim newMasterID As String = SmartLib.GetO2OEcomNewTransactionID(dr("AcCompanyID").ToString, objStore.AcO2OEcomStoreID, ord.order_id, cn)
                                ' A timeout of 600 seconds, or ten minutes, is set for each call
                                ' to the header procedure.
                                Dim _myCommand As New SqlClient.SqlCommand("pfims51310AcO2OEcomOrderMAddNewUpdateExists",
                                                                           cn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
                                With _myCommand.Parameters

                                    .AddWithValue("AcO2OEcomOrderMID", newMasterID)
                                    .AddWithValue("AcO2OEcomStoreID", objStore.AcO2OEcomStoreID)
                                    .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)

                                    ' The numeric IDs from the API are sent as strings, so the
                                    ' stored procedure is given text values for these columns.
                                    .AddWithValue("O2OEcom_Order_ID", ord.order_id.ToString)
                                    .AddWithValue("O2OEcom_Invoice_No", ord.invoice_no)
                                    .AddWithValue("O2OEcom_Invoice_Prefix", ord.invoice_prefix)

                                    .AddWithValue("O2OEcom_Store_ID", ord.store_id.ToString)
                                    .AddWithValue("O2OEcom_Store_Name", ord.store_name)
                                    .AddWithValue("O2OEcom_Store_URL", ord.store_url)

                                    .AddWithValue("O2OEcom_Customer_ID", ord.customer_id.ToString)
                                    .AddWithValue("O2OEcom_FirstName", ord.firstname)
                                    .AddWithValue("O2OEcom_LastName", ord.lastname)
                                    .AddWithValue("O2OEcom_Telephone", ord.telephone)
                                    .AddWithValue("O2OEcom_Fax", ord.fax)
                                    .AddWithValue("O2OEcom_Email", ord.email)

                                    .AddWithValue("O2OEcom_Payment_FirstName", ord.payment_firstname)
                                    .AddWithValue("O2OEcom_Payment_LastName", ord.payment_lastname)
                                    .AddWithValue("O2OEcom_Payment_Company", ord.payment_company)
                                    .AddWithValue("O2OEcom_Payment_Company_ID", ord.payment_company_id)
                                    .AddWithValue("O2OEcom_Payment_Tax_ID", ord.payment_tax_id)

                                    .AddWithValue("O2OEcom_Payment_Address_1", ord.payment_address_1)
                                    .AddWithValue("O2OEcom_Payment_Address_2", ord.payment_address_2)
                                    .AddWithValue("O2OEcom_Payment_Postcode", ord.payment_postcode)
                                    .AddWithValue("O2OEcom_Payment_City", ord.payment_city)
                                    .AddWithValue("O2OEcom_Payment_Zone_ID", ord.payment_zone_id.ToString)
                                    .AddWithValue("O2OEcom_Payment_Zone", ord.payment_zone)
                                    .AddWithValue("O2OEcom_Payment_Zone_Code", ord.payment_zone_code)
                                    .AddWithValue("O2OEcom_Payment_Country_ID", ord.payment_country_id.ToString)
                                    .AddWithValue("O2OEcom_Payment_Country", ord.payment_country)
                                    .AddWithValue("O2OEcom_Payment_ISO_Code_2", ord.payment_iso_code_2)
                                    .AddWithValue("O2OEcom_Payment_ISO_Code_3", ord.payment_iso_code_3)
                                    .AddWithValue("O2OEcom_Payment_Address_Format", ord.payment_address_format)

                                    .AddWithValue("O2OEcom_Payment_Method", ord.payment_method)
                                    .AddWithValue("O2OEcom_Payment_Code", ord.payment_code)

                                    .AddWithValue("O2OEcom_Shipping_Firstname", ord.shipping_firstname)
                                    .AddWithValue("O2OEcom_Shipping_Lastname", ord.shipping_lastname)
                                    .AddWithValue("O2OEcom_Shipping_Company", ord.shipping_company)

                                    .AddWithValue("O2OEcom_Shipping_Address_1", ord.shipping_address_1)
                                    .AddWithValue("O2OEcom_Shipping_Address_2", ord.shipping_address_2)
                                    .AddWithValue("O2OEcom_Shipping_Postcode", ord.shipping_postcode)
                                    .AddWithValue("O2OEcom_Shipping_City", ord.shipping_city)
                                    ' The shipping zone and country IDs are passed as they come
                                    ' from the API, without the ToString used for the payment zone
                                    ' and country IDs above.
                                    .AddWithValue("O2OEcom_Shipping_Zone_ID", ord.shipping_zone_id)
                                    .AddWithValue("O2OEcom_Shipping_Zone", ord.shipping_zone)
                                    .AddWithValue("O2OEcom_Shipping_Zone_Code", ord.shipping_zone_code)
                                    .AddWithValue("O2OEcom_Shipping_Country_ID", ord.shipping_country_id)
                                    .AddWithValue("O2OEcom_Shipping_Country", ord.shipping_country)
                                    .AddWithValue("O2OEcom_Shipping_ISO_Code_2", ord.shipping_iso_code_2)
                                    .AddWithValue("O2OEcom_Shipping_ISO_Code_3", ord.shipping_iso_code_3)
                                    .AddWithValue("O2OEcom_Shipping_Address_Format", ord.shipping_address_format)

                                    .AddWithValue("O2OEcom_Shipping_Method", ord.shipping_method)
                                    .AddWithValue("O2OEcom_Shipping_Code", ord.shipping_code)

                                    .AddWithValue("O2OEcom_Comment", ord.comment)

                                    ' Money amounts are converted to Decimal before they are sent.
                                    ' If a value cannot be converted, an exception is thrown and
                                    ' the loop over this store's orders stops.
                                    .AddWithValue("O2OEcom_Total", Convert.ToDecimal(ord.total))

                                    .AddWithValue("O2OEcom_Order_Status_ID", ord.order_status_id.ToString)

                                    .AddWithValue("O2OEcom_Currency_ID", ord.currency_id.ToString)
                                    .AddWithValue("O2OEcom_Currency_Code", ord.currency_code)
                                    .AddWithValue("O2OEcom_Currency_Value", Convert.ToDecimal(ord.currency_value))

                                    ' The date strings from the API are parsed with
                                    ' Convert.ToDateTime, which uses the current culture.
                                    .AddWithValue("O2OEcom_Date_Modified", Convert.ToDateTime(ord.date_modified))
                                    .AddWithValue("O2OEcom_Date_Added", Convert.ToDateTime(ord.date_added))

                                    .AddWithValue("O2OEcom_Shipping_Exclude_Tax", Convert.ToDecimal(ord.shipping_exclude_tax))
                                    .AddWithValue("O2OEcom_Shipping_Tax", Convert.ToDecimal(ord.shipping_tax))
                                    .AddWithValue("O2OEcom_Shipping_Total", Convert.ToDecimal(ord.shipping_total))

                                    ' The two item tax totals are passed without conversion,
                                    ' unlike the other amounts around them.
                                    .AddWithValue("O2OEcom_Item_Total_Tax", ord.item_total_tax)
                                    .AddWithValue("O2OEcom_Item_Total_Exclude_Tax", ord.item_total_exclude_tax)
                                    .AddWithValue("O2OEcom_Subtotal", Convert.ToDecimal(ord.subtotal))

                                    ' Only the date part of date_added is kept. An order added at
                                    ' 14:35 gets an OrderDate at midnight of the same day.
                                    .AddWithValue("OrderDate", Convert.ToDateTime(ord.date_added).Date)
                                    ' Every row written by this download is tagged with the same
                                    ' fixed user ID.
                                    .AddWithValue("UserID", "SMART")

                                End With
                                ' The header is written before any lines, so the master ID already
                                ' exists when the product lines that point to it are written.
                                _myCommand.ExecuteNonQuery()
                                ' Line numbers start at 1 and go up by one for each product in the
                                ' order. The option rows copy this number into
                                ' O2OEcom_Order_ItemNo to show which product line they belong to.
                                Dim itemNo As Integer = 1
                                For Each prd As SmartO2OEcom_OrdersAPI_GetOrders_Orders_Products In ord.products

                                    _myCommand = New SqlClient.SqlCommand("pfims51310AcO2OEcomOrderDAddNewUpdateExists",
                                                                              cn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
                                    With _myCommand.Parameters

                                        ' A new GUID is made on every run. The detail row's
                                        ' identity therefore changes each time, and repeated
                                        ' downloads rely on the procedure's own matching.
                                        .AddWithValue("AcO2OEcomOrderDID", Guid.NewGuid.ToString)
                                        .AddWithValue("AcO2OEcomOrderMID", newMasterID)
                                        .AddWithValue("AcO2OEcomStoreID", objStore.AcO2OEcomStoreID)
                                        .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                                        ' The stock and unit-of-measure links are left empty.
                                        ' Nothing here matches the API product to local stock.
                                        .AddWithValue("AcStockID", String.Empty)
                                        .AddWithValue("AcStockUOMID", String.Empty)

                                        .AddWithValue("O2OEcom_Order_ID", ord.order_id.ToString)
                                        .AddWithValue("ItemNo", itemNo)

                                        .AddWithValue("O2OEcom_Order_Product_ID", prd.order_product_id.ToString)
                                        .AddWithValue("O2OEcom_Product_ID", prd.product_id.ToString)

                                        .AddWithValue("O2OEcom_Name", prd.name)
                                        .AddWithValue("O2OEcom_Model", prd.model)
                                        .AddWithValue("O2OEcom_SKU", prd.sku)
                                        .AddWithValue("O2OEcom_Quantity", Convert.ToInt32(prd.quantity))
                                        .AddWithValue("O2OEcom_Currency_Code", prd.currency_code)
                                        .AddWithValue("O2OEcom_Currency_Value", Convert.ToDecimal(prd.currency_value))
                                        .AddWithValue("O2OEcom_Price_Formatted", prd.price_formated)
                                        .AddWithValue("O2OEcom_Price", Convert.ToDecimal(prd.price))
                                        .AddWithValue("O2OEcom_Price_Excluded_Tax", Convert.ToDecimal(prd.price_exclude_tax))
                                        .AddWithValue("O2OEcom_Tax", Convert.ToDecimal(prd.tax))
                                        .AddWithValue("O2OEcom_Total_Formatted", prd.total_formated)
                                        .AddWithValue("O2OEcom_Total", Convert.ToDecimal(prd.total))
                                        .AddWithValue("O2OEcom_Total_Excluded_Tax", Convert.ToDecimal(prd.total_exclude_tax))
                                        .AddWithValue("O2OEcom_Total_Tax", Convert.ToDecimal(prd.total_tax))

                                        .AddWithValue("UserID", "SMART")

                                    End With
                                    _myCommand.ExecuteNonQuery()

                                    ' Option numbering starts again at 1 for each product. An
                                    ' option is identified by the order ID, the product line
                                    ' number and its own number.
                                    Dim itemNoOption As Integer = 1
                                    For Each opt As SmartO2OEcom_OrdersAPI_GetOrders_Orders_Products_Options In prd.option

                                        _myCommand = New SqlClient.SqlCommand("pfims51310AcO2OEcomOrderOptionAddNewUpdateExists",
                                                                              cn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
                                        With _myCommand.Parameters

                                            .AddWithValue("AcO2OEcomOrderOptionID", Guid.NewGuid.ToString)
                                            .AddWithValue("AcO2OEcomStoreID", objStore.AcO2OEcomStoreID)
                                            .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                                            ' ItemNo is the option's position within its product.
                                            ' O2OEcom_Order_ItemNo, further below, is the product
                                            ' line it belongs to.
                                            .AddWithValue("ItemNo", itemNoOption)

                                            .AddWithValue("O2OEcom_Order_ID", ord.order_id.ToString)
                                            .AddWithValue("O2OEcom_Order_ItemNo", itemNo)
                                            .AddWithValue("O2OEcom_Order_Product_ID", prd.order_product_id.ToString)
                                            .AddWithValue("O2OEcom_Product_ID", prd.product_id.ToString)

                                            .AddWithValue("O2OEcom_Option_Name", opt.name)
                                            .AddWithValue("O2OEcom_Option_Value", opt.value)
                                            .AddWithValue("O2OEcom_Option_Type", opt.type)

                                            ' If an option ID is empty, 0 is sent instead of an
                                            ' empty string. AddWithValue takes the parameter type
                                            ' from the value, so this one parameter gets an
                                            ' integer type on that branch and a string type on the
                                            ' other.
                                            If opt.product_option_id.ToString = String.Empty Then
                                                .AddWithValue("O2OEcom_Product_Option_ID", 0)
                                            Else
                                                .AddWithValue("O2OEcom_Product_Option_ID", opt.product_option_id.ToString)
                                            End If
                                            ' The same rule is used for the option value ID. For
                                            ' example, an empty product_option_value_id is sent as
                                            ' 0.
                                            If opt.product_option_value_id.ToString = String.Empty Then
                                                .AddWithValue("O2OEcom_Product_Option_Value_ID", 0)
                                            Else
                                                .AddWithValue("O2OEcom_Product_Option_Value_ID", opt.product_option_value_id.ToString)
                                            End If
                                            ' The same rule is used for the option ID.
                                            If opt.option_id.ToString = String.Empty Then
                                                .AddWithValue("O2OEcom_Option_ID", 0)
                                            Else
                                                .AddWithValue("O2OEcom_Option_ID", opt.option_id.ToString)
                                            End If
                                            ' The same rule is used for the option value ID.
                                            If opt.option_value_id.ToString = String.Empty Then
                                                .AddWithValue("O2OEcom_Option_Value_ID", 0)
                                            Else
                                                .AddWithValue("O2OEcom_Option_Value_ID", opt.option_value_id.ToString)
                                            End If

                                            .AddWithValue("O2OEcom_Option_SKU", opt.sku)

                                            .AddWithValue("UserID", "SMART")
                                        End With
                                        _myCommand.ExecuteNonQuery()

                                        ' Only goes up after the option row is written, so the
                                        ' numbers run 1, 2, 3 in the order the API returns the
                                        ' options.
                                        itemNoOption = itemNoOption + 1
                                    Next


                                    ' Goes up once for each product, after all of that product's
                                    ' options have been written.
                                    itemNo = itemNo + 1
                                Next


                                ' The totals rows are linked to the order only by the store,
                                ' company and API order ID. Unlike the product lines, they do not
                                ' carry the master ID.
                                For Each ordtotal As SmartO2OEcom_OrdersAPI_GetOrders_Orders_Totals In ord.totals
                                    _myCommand = New SqlClient.SqlCommand("pfims51310AcO2OEcomOrderTotalsAddNewUpdateExists",
                                                                          cn) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
                                    With _myCommand.Parameters

                                        .AddWithValue("AcO2OEcomOrderTotalsID", Guid.NewGuid.ToString)
                                        .AddWithValue("AcO2OEcomStoreID", objStore.AcO2OEcomStoreID)
                                        .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)

                                        .AddWithValue("O2OEcom_Order_ID", ord.order_id.ToString)

                                        .AddWithValue("O2OEcom_Title", ordtotal.title)
                                        .AddWithValue("O2OEcom_Text", ordtotal.text)
                                        ' The value is passed exactly as the API returned it, with
                                        ' no conversion to Decimal.
                                        .AddWithValue("O2OEcom_Value", ordtotal.value)
                                        .AddWithValue("O2OEcom_Code", ordtotal.code)

                                        .AddWithValue("UserID", "SMART")
                                    End With
                                    _myCommand.ExecuteNonQuery()
                                Next

                            End If
                        Next
                    End With
                Else
                    ' Only the store ID is recorded, one per line. The reason for the failure is
                    ' not included.
                    error_text.AppendLine(dr("AcO2OEcomStoreID").ToString)
                End If
            End If
            ' The manager is released before the next store, and the next pass builds a new one.
            apiO2OEcom = Nothing
            index = index + 1
            ' Clearing the table here keeps the next store's flag row at index 0.
            _dtMaster.Clear()
        End While
        ' An empty string means every store that had auto-download turned on was downloaded
        ' successfully.
        Return error_text.ToString
    End Function


#End Region

End Class
