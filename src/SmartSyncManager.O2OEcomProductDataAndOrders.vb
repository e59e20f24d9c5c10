' Pulls catalogue data and orders from each O2OEcom store through SmartO2OEcomManager and writes
' them into SQL Server through stored procedures on one caller-supplied SqlConnection. The two
' catalogue routines load product options and manufacturers for a single store. The order routine
' walks every active auto-download store, asks the API for orders in a day window, and writes each
' order as a header row, product lines, product options and totals, in that order. Every write
' runs in its own command with no transaction, so rows already written stay if a later step
' throws.
Imports System.Data.SqlClient
Imports System.Text
Imports Atp.FileSystem
Imports BoostApiSDK
Imports ValbeRo.DevExpDataUtil
Imports FlexCel.Core
Imports SmartAccLibrary
Imports SmartEInvoiceRestClient
Imports SmartGrabFoodIntegration.Model
Imports Newtonsoft.Json
Imports SmartGrabMartIntegration.Model

Partial Public Class SmartSyncManager

#Region "Download O2OEcom Data"
    ''' <summary>
    ''' Flattens the store's product options into one row per option value. The fields shared by the
    ''' option and the fields of each value are merged into one AcO2OEcomProductOptionsMaster, which
    ''' then feeds one stored-procedure call. An option whose option_values list is empty produces
    ''' no row.
    ''' </summary>
    Private Sub DoGetO2OEcomProductOptions(paramO2OEcomStore As SmartO2OEcomStore, paramCompanyID As String, paramConnection As SqlConnection)
        Dim objO2OEcomStore As SmartO2OEcomStore = paramO2OEcomStore

        ' A manager is built from the store passed in, so every API call below runs against that
        ' one store.
        Dim objO2OEcomManager As New SmartO2OEcomManager(objO2OEcomStore)
        Dim lstO2OEcom_ProductOptionsAPI_GetProductOptions As New List(Of SmartO2OEcom_ProductOptionsAPI_GetProductOptions)
        Dim strRequestParam As String = String.Empty
        Dim strResponseParam As String = String.Empty

        ' One master object is created once and refilled for every option and value. Fields not
        ' reset on a pass keep the previous pass's value.
        Dim objAcO2OEcomProductOptionsMaster As AcO2OEcomProductOptionsMaster

        Dim objO2OEcom_ProductOptionsAPI_GetProductOptions As SmartO2OEcom_ProductOptionsAPI_GetProductOptions

        Dim objO2OEcom_ProductOptionsAPI_GetProductOptions_Products As SmartO2OEcom_ProductOptionsAPI_GetProductOptions_Products

        Dim objO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues As SmartO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues

        ' Only a True result leads to writes. On False nothing is stored, and the request and
        ' response strings are not read afterwards.
        If objO2OEcomManager.GetProductOptionsByPage(lstO2OEcom_ProductOptionsAPI_GetProductOptions, strRequestParam, strResponseParam) Then
            objAcO2OEcomProductOptionsMaster = New AcO2OEcomProductOptionsMaster

            For Each objO2OEcom_ProductOptionsAPI_GetProductOptions In lstO2OEcom_ProductOptionsAPI_GetProductOptions
                For Each objO2OEcom_ProductOptionsAPI_GetProductOptions_Products In objO2OEcom_ProductOptionsAPI_GetProductOptions.data
                    ' The option-level fields (ID, name, sort order) are set once per option. The
                    ' inner loop then overwrites only the value-level fields, so every row for one
                    ' option repeats the same option data.
                    With objAcO2OEcomProductOptionsMaster
                        .AcO2OEcomStoreID = objO2OEcomStore.AcO2OEcomStoreID
                        .AcCompanyID = paramCompanyID
                        .O2OEcom_Option_ID = objO2OEcom_ProductOptionsAPI_GetProductOptions_Products.option_id
                        .O2OEcom_Option_Name = objO2OEcom_ProductOptionsAPI_GetProductOptions_Products.name
                        .O2OEcom_Option_Sort_Order = objO2OEcom_ProductOptionsAPI_GetProductOptions_Products.sort_order

                        'Child option values, but might be "type: datetime/text" which users enter data
                        For Each objO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues In objO2OEcom_ProductOptionsAPI_GetProductOptions_Products.option_values
                            ' Each option value becomes its own database row. For an option with
                            ' three values, three procedure calls are made, and all three carry
                            ' the same O2OEcom_Option_ID.
                            .O2OEcom_OptionValue_ID = objO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues.option_value_id
                            ' Name and language are cleared first, so a value with no description
                            ' entries is written with empty text instead of the previous value's
                            ' text. When there are several description entries, each one
                            ' overwrites the last, and only the final entry enumerated is stored.
                            .O2OEcom_OptionValue_Name = String.Empty
                            .O2OEcom_OptionValue_Language_ID = String.Empty
                            For Each keyValue As KeyValuePair(Of String, SmartO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues_Description) In objO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues.option_value_description
                                .O2OEcom_OptionValue_Name = keyValue.Value.name
                                .O2OEcom_OptionValue_Language_ID = keyValue.Value.language_id
                            Next
                            ' A missing image or thumb is sent as an empty string rather than
                            ' Nothing, because a parameter whose value is Nothing is treated by
                            ' SqlClient as not supplied.
                            If objO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues.image IsNot Nothing Then
                                .O2OEcom_OptionValue_Image = objO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues.image
                            Else
                                .O2OEcom_OptionValue_Image = String.Empty
                            End If
                            If objO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues.thumb IsNot Nothing Then
                                .O2OEcom_OptionValue_Thumb = objO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues.thumb
                            Else
                                .O2OEcom_OptionValue_Thumb = String.Empty
                            End If
                            .O2OEcom_OptionValue_Sort_Order = objO2OEcom_ProductOptionsAPI_GetProductOptions_Products_OptionValues.sort_order

                            ' A new command is built for each value, with a 600-second timeout.
                            ' Every call passes a freshly generated GUID as the row ID, so the key
                            ' is never reused between calls.
                            Dim objCmd As New SqlCommand("pfims51310AcO2OEcomProductOptionsMasterAddNewUpdateExists", paramConnection) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
                            With objCmd.Parameters
                                .AddWithValue("AcO2OEcomProductOptionsMasterID", Guid.NewGuid.ToString)
                                .AddWithValue("AcO2OEcomStoreID", objO2OEcomStore.AcO2OEcomStoreID)
                                .AddWithValue("AcCompanyID", objAcO2OEcomProductOptionsMaster.AcCompanyID)
                                .AddWithValue("O2OEcom_Option_ID", objAcO2OEcomProductOptionsMaster.O2OEcom_Option_ID.ToString)
                                .AddWithValue("O2OEcom_Option_Name", objAcO2OEcomProductOptionsMaster.O2OEcom_Option_Name)
                                .AddWithValue("O2OEcom_Option_Sort_Order", objAcO2OEcomProductOptionsMaster.O2OEcom_Option_Sort_Order)
                                .AddWithValue("O2OEcom_OptionValue_ID", objAcO2OEcomProductOptionsMaster.O2OEcom_OptionValue_ID.ToString)
                                .AddWithValue("O2OEcom_OptionValue_Name", objAcO2OEcomProductOptionsMaster.O2OEcom_OptionValue_Name)
                                ' Language_ID is converted with ToString, like the numeric IDs
                                ' above. A value left as String.Empty by the reset is sent as an
                                ' empty string.
                                .AddWithValue("O2OEcom_OptionValue_Language_ID", objAcO2OEcomProductOptionsMaster.O2OEcom_OptionValue_Language_ID.ToString)
                                .AddWithValue("O2OEcom_OptionValue_Image", objAcO2OEcomProductOptionsMaster.O2OEcom_OptionValue_Image)
                                .AddWithValue("O2OEcom_OptionValue_Thumb", objAcO2OEcomProductOptionsMaster.O2OEcom_OptionValue_Thumb)
                                .AddWithValue("O2OEcom_OptionValue_Sort_Order", objAcO2OEcomProductOptionsMaster.O2OEcom_OptionValue_Sort_Order)
                                ' Every write in this file records the literal "SMART" as the
                                ' acting user.
                                .AddWithValue("UserID", "SMART")
                            End With
                            ' ExecuteNonQuery needs paramConnection to be open already. Any SQL
                            ' error escapes the method and ends the loop, but rows written before
                            ' the error stay.
                            objCmd.ExecuteNonQuery()
                        Next

                    End With
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes each manufacturer the API returns for the store as one stored-procedure call. The
    ''' results are handled as a list of pages, and each page's data holds the manufacturers.
    ''' </summary>
    Private Sub DoGetO2OEcomManufacturer(paramO2OEcomStore As SmartO2OEcomStore, paramCompanyID As String, paramConnection As SqlConnection)
        Dim objO2OEcomStore As SmartO2OEcomStore = paramO2OEcomStore

        Dim objO2OEcomManager As New SmartO2OEcomManager(objO2OEcomStore)
        Dim lstO2OEcom_ManufacturersAPI_GetManufacturers As New List(Of SmartO2OEcom_ManufacturersAPI_GetManufacturers)
        Dim strRequestParam As String = String.Empty
        Dim strResponseParam As String = String.Empty

        Dim objO2OEcom_ManufacturersAPI_GetManufacturers As SmartO2OEcom_ManufacturersAPI_GetManufacturers

        ' If the paged fetch returns False, the method returns without writing anything.
        If objO2OEcomManager.GetManufacturersByPage(lstO2OEcom_ManufacturersAPI_GetManufacturers, strRequestParam, strResponseParam) Then

            For Each objO2OEcom_ManufacturersAPI_GetManufacturers In lstO2OEcom_ManufacturersAPI_GetManufacturers
                For Each objO2OEcom_ManufacturersAPI_GetManufacturers_Manufacturers As SmartO2OEcom_ManufacturersAPI_GetManufacturers_Manufacturers In objO2OEcom_ManufacturersAPI_GetManufacturers.data

                    ' Unlike the option rows, no GUID is passed here. The procedure receives only
                    ' the store, company and manufacturer fields.
                    Dim objCmd As New SqlCommand("pfims51310AcO2OEcomManufacturerMasterAddNewUpdateExists", paramConnection) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
                    With objCmd.Parameters
                        .AddWithValue("AcO2OEcomStoreID", objO2OEcomStore.AcO2OEcomStoreID)
                        .AddWithValue("AcCompanyID", paramCompanyID)
                        .AddWithValue("O2OEcom_Manufacturer_ID", objO2OEcom_ManufacturersAPI_GetManufacturers_Manufacturers.manufacturer_id.ToString)
                        .AddWithValue("O2OEcom_Manufacturer_Name", objO2OEcom_ManufacturersAPI_GetManufacturers_Manufacturers.name)
                        .AddWithValue("O2OEcom_Manufacturer_Sort_Order", objO2OEcom_ManufacturersAPI_GetManufacturers_Manufacturers.sort_order)
                        ' A missing image is replaced with String.Empty so that the image
                        ' parameter always carries a value.
                        If objO2OEcom_ManufacturersAPI_GetManufacturers_Manufacturers.image IsNot Nothing Then
                            .AddWithValue("O2OEcom_Manufacturer_Image", objO2OEcom_ManufacturersAPI_GetManufacturers_Manufacturers.image)
                        Else
                            .AddWithValue("O2OEcom_Manufacturer_Image", String.Empty)
                        End If
                        .AddWithValue("UserID", "SMART")
                    End With
                    objCmd.ExecuteNonQuery()
                Next
            Next
        End If

    End Sub
#End Region

#Region "Process Download O2OEcom Orders"
    ''' <summary>
    ''' Downloads orders for every store that is active, has an ID and has auto-download set. For
    ''' each order inside that store's day window, it writes the header, its products, each
    ''' product's options and its totals. The return value is a newline-separated list of store IDs
    ''' whose order request returned False. An empty string means every store's request succeeded.
    ''' </summary>
    Public Function DoProcess_Download_O2OEcom_Orders(paramConnection As SqlConnection) As String
        Dim objConnection As SqlConnection = paramConnection

        ' The upper bound is taken once before the loop, so every store is queried up to the same
        ' moment, even when earlier stores take a long time.
        Dim dDownloadToDatetime As DateTime = DateTime.Now

        Dim objDataTableForStoreMaster As New DataTable
        Dim strScriptForStoreMaster As String
        Dim objDataTableForStoreMaster2 As New DataTable

        ' Select those are active stores and having value in [AcO2OEcomStoreID]
        Using objDataAdapter As SqlDataAdapter = New SqlDataAdapter("SELECT * FROM AcO2OEcomStore WHERE IsActive = 'Y' AND AcO2OEcomStoreID IS NOT NULL AND IsAutoDownloadOrders = 'Y'", objConnection)
            ' The store list is read once. Stores whose flags change while the loop runs keep the
            ' state they had here.
            objDataAdapter.Fill(objDataTableForStoreMaster2)
            ' DoEvents lets the host window process pending messages between the long database
            ' reads.
            Application.DoEvents()
        End Using

        Dim intCount As Integer = 0
        ' Collects the IDs of stores whose GetOrdersByDateRange call returned False. Each ID is
        ' added with AppendLine.
        Dim sbStoreIDonNotAutoDwnld As New StringBuilder
        ' A manual index loop over the stores read above. intCount advances at the bottom whatever
        ' the outcome for the store.
        Do While intCount < objDataTableForStoreMaster2.Rows.Count
            Dim objDataRow As DataRow = objDataTableForStoreMaster2.Rows(intCount)
            ' Store settings and the manager are rebuilt from each row, so no API state carries
            ' from one store to the next.
            Dim objO2OEcomStore As New SmartO2OEcomStore(objDataRow)
            Dim objO2OEcomManager As New SmartO2OEcomManager(objO2OEcomStore)

            Dim objO2OEcom_OrdersAPI_GetOrders As New SmartO2OEcom_OrdersAPI_GetOrders
            Dim objO2OEcom_OrdersAPI_GetOrders_RequestMsg As String = String.Empty
            Dim objO2OEcom_OrdersAPI_GetOrders_ResponseMsg As String = String.Empty

            Dim strNewTransactionID As String
            Dim strScript As String

            ' Re-reads the auto-download flag and day count for the current store. The script is
            ' built through SymeTra with the store ID set as a parameter.
            strScript = "SELECT IsAutoDownloadOrders, O2OEcom_OrderDownloadFromDays FROM AcO2OEcomStore WHERE AcO2OEcomStoreID = @AcO2OEcomStoreID#s"
            Dim objCommand As New SymeTra(strScript)
            objCommand.SetParameter("AcO2OEcomStoreID", objDataRow("AcO2OEcomStoreID").ToString, True)
            ' GenerateScript(False) produces the text that is handed to the adapter below.
            strScriptForStoreMaster = objCommand.GenerateScript(False)

            Using objDataAdapter As SqlDataAdapter = New SqlDataAdapter(strScriptForStoreMaster, paramConnection)
                ' Fill appends to objDataTableForStoreMaster, which is why the table is cleared at
                ' the end of each pass. Without that, Rows(0) would keep returning the first
                ' store's row.
                objDataAdapter.Fill(objDataTableForStoreMaster)
                Application.DoEvents()
            End Using

            ' Rows(0) expects the lookup to find the store that was just read from the same table.
            Dim objDataRowForStockIDOrder As DataRow = objDataTableForStoreMaster.Rows(0)

            '' Check based on O2OEcom_OrderDownloadFromDays
            Dim intDwnlFromDays As Integer = Convert.ToInt32(objDataRow("O2OEcom_OrderDownloadFromDays") * -1) 'find past days before today, so the number need change to negative
            ' The window runs from midnight N days before today up to dDownloadToDatetime,
            ' where N is O2OEcom_OrderDownloadFromDays taken from the first query's row. With
            ' N = 7 and a run at 14:00, orders added from today's date minus 7 days at 00:00
            ' up to 14:00 today are requested.
            Dim dDwnlFromDate As DateTime
            dDwnlFromDate = Now().Date.AddDays(intDwnlFromDays)

            ' This tests the freshly read flag, so a store switched off after the first query is
            ' skipped, and it is not listed in the return value either.
            If objDataRowForStockIDOrder("IsAutoDownloadOrders").ToString = "Y" Then ' Might use in Future
                ' The window is sent to the API, but each returned order is still checked against
                ' it below.
                If objO2OEcomManager.GetOrdersByDateRange(dDwnlFromDate, dDownloadToDatetime, objO2OEcom_OrdersAPI_GetOrders, objO2OEcom_OrdersAPI_GetOrders_RequestMsg, objO2OEcom_OrdersAPI_GetOrders_ResponseMsg) Then

                    For Each objO2OEcom_OrdersAPI_GetOrders_Orders In objO2OEcom_OrdersAPI_GetOrders.data
                        ' The two range comparisons only run after IsDate has passed. Orders
                        ' whose date_added cannot be read as a date, or that fall outside the
                        ' requested window, are skipped without being written, even if the API
                        ' returned them.
                        If IsDate(objO2OEcom_OrdersAPI_GetOrders_Orders.date_added) AndAlso objO2OEcom_OrdersAPI_GetOrders_Orders.date_added >= dDwnlFromDate AndAlso objO2OEcom_OrdersAPI_GetOrders_Orders.date_added <= dDownloadToDatetime Then

                            ' The same transaction ID serves as the order header key here and as
                            ' the parent key on every product row of this order.
                            strNewTransactionID = SmartLib.GetO2OEcomNewTransactionID(objDataRow("AcCompanyID").ToString, objO2OEcomStore.AcO2OEcomStoreID, objO2OEcom_OrdersAPI_GetOrders_Orders.order_id, objConnection)

                            ' The header is written before its products, so product rows can refer
                            ' to strNewTransactionID.
                            Dim objCmd As New SqlCommand("pfims51310AcO2OEcomOrderMAddNewUpdateExists", objConnection) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
                            With objCmd.Parameters
                                .AddWithValue("AcO2OEcomOrderMID", strNewTransactionID)
                                .AddWithValue("AcO2OEcomStoreID", objO2OEcomStore.AcO2OEcomStoreID)
                                .AddWithValue("AcCompanyID", objDataRow("AcCompanyID").ToString)
                                .AddWithValue("O2OEcom_Order_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.order_id.ToString)
                                .AddWithValue("O2OEcom_Invoice_No", objO2OEcom_OrdersAPI_GetOrders_Orders.invoice_no)
                                .AddWithValue("O2OEcom_Invoice_Prefix", objO2OEcom_OrdersAPI_GetOrders_Orders.invoice_prefix)
                                .AddWithValue("O2OEcom_Store_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.store_id.ToString)
                                .AddWithValue("O2OEcom_Store_Name", objO2OEcom_OrdersAPI_GetOrders_Orders.store_name)
                                .AddWithValue("O2OEcom_Store_URL", objO2OEcom_OrdersAPI_GetOrders_Orders.store_url)
                                .AddWithValue("O2OEcom_Customer_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.customer_id.ToString)
                                .AddWithValue("O2OEcom_FirstName", objO2OEcom_OrdersAPI_GetOrders_Orders.firstname)
                                .AddWithValue("O2OEcom_LastName", objO2OEcom_OrdersAPI_GetOrders_Orders.lastname)
                                .AddWithValue("O2OEcom_Telephone", objO2OEcom_OrdersAPI_GetOrders_Orders.telephone)
                                .AddWithValue("O2OEcom_Fax", objO2OEcom_OrdersAPI_GetOrders_Orders.fax)
                                .AddWithValue("O2OEcom_Email", objO2OEcom_OrdersAPI_GetOrders_Orders.email)
                                .AddWithValue("O2OEcom_Payment_FirstName", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_firstname)
                                .AddWithValue("O2OEcom_Payment_LastName", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_lastname)
                                .AddWithValue("O2OEcom_Payment_Company", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_company)
                                .AddWithValue("O2OEcom_Payment_Company_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_company_id)
                                .AddWithValue("O2OEcom_Payment_Tax_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_tax_id)
                                .AddWithValue("O2OEcom_Payment_Address_1", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_address_1)
                                .AddWithValue("O2OEcom_Payment_Address_2", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_address_2)
                                .AddWithValue("O2OEcom_Payment_Postcode", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_postcode)
                                .AddWithValue("O2OEcom_Payment_City", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_city)
                                .AddWithValue("O2OEcom_Payment_Zone_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_zone_id.ToString)
                                .AddWithValue("O2OEcom_Payment_Zone", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_zone)
                                .AddWithValue("O2OEcom_Payment_Zone_Code", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_zone_code)
                                .AddWithValue("O2OEcom_Payment_Country_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_country_id.ToString)
                                .AddWithValue("O2OEcom_Payment_Country", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_country)
                                .AddWithValue("O2OEcom_Payment_ISO_Code_2", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_iso_code_2)
                                .AddWithValue("O2OEcom_Payment_ISO_Code_3", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_iso_code_3)
                                .AddWithValue("O2OEcom_Payment_Address_Format", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_address_format)
                                .AddWithValue("O2OEcom_Payment_Method", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_method)
                                .AddWithValue("O2OEcom_Payment_Code", objO2OEcom_OrdersAPI_GetOrders_Orders.payment_code)
                                .AddWithValue("O2OEcom_Shipping_Firstname", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_firstname)
                                .AddWithValue("O2OEcom_Shipping_Lastname", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_lastname)
                                .AddWithValue("O2OEcom_Shipping_Company", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_company)
                                .AddWithValue("O2OEcom_Shipping_Address_1", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_address_1)
                                .AddWithValue("O2OEcom_Shipping_Address_2", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_address_2)
                                .AddWithValue("O2OEcom_Shipping_Postcode", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_postcode)
                                .AddWithValue("O2OEcom_Shipping_City", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_city)
                                .AddWithValue("O2OEcom_Shipping_Zone_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_zone_id)
                                .AddWithValue("O2OEcom_Shipping_Zone", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_zone)
                                .AddWithValue("O2OEcom_Shipping_Zone_Code", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_zone_code)
                                .AddWithValue("O2OEcom_Shipping_Country_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_country_id)
                                .AddWithValue("O2OEcom_Shipping_Country", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_country)
                                .AddWithValue("O2OEcom_Shipping_ISO_Code_2", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_iso_code_2)
                                .AddWithValue("O2OEcom_Shipping_ISO_Code_3", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_iso_code_3)
                                .AddWithValue("O2OEcom_Shipping_Address_Format", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_address_format)
                                .AddWithValue("O2OEcom_Shipping_Method", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_method)
                                .AddWithValue("O2OEcom_Shipping_Code", objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_code)
                                .AddWithValue("O2OEcom_Comment", objO2OEcom_OrdersAPI_GetOrders_Orders.comment)
                                ' Amount strings go through Convert.ToDecimal, which uses the
                                ' current culture. A value that will not parse throws and stops
                                ' the whole run, including the stores that remain.
                                .AddWithValue("O2OEcom_Total", Convert.ToDecimal(objO2OEcom_OrdersAPI_GetOrders_Orders.total))
                                .AddWithValue("O2OEcom_Order_Status_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.order_status_id.ToString)
                                .AddWithValue("O2OEcom_Currency_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.currency_id.ToString)
                                .AddWithValue("O2OEcom_Currency_Code", objO2OEcom_OrdersAPI_GetOrders_Orders.currency_code)
                                .AddWithValue("O2OEcom_Currency_Value", Convert.ToDecimal(objO2OEcom_OrdersAPI_GetOrders_Orders.currency_value))
                                ' date_modified is converted without the IsDate check that
                                ' date_added passes above, so an unreadable modified date throws
                                ' here.
                                .AddWithValue("O2OEcom_Date_Modified", Convert.ToDateTime(objO2OEcom_OrdersAPI_GetOrders_Orders.date_modified))
                                .AddWithValue("O2OEcom_Date_Added", Convert.ToDateTime(objO2OEcom_OrdersAPI_GetOrders_Orders.date_added))
                                .AddWithValue("O2OEcom_Shipping_Exclude_Tax", Convert.ToDecimal(objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_exclude_tax))
                                .AddWithValue("O2OEcom_Shipping_Tax", Convert.ToDecimal(objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_tax))
                                .AddWithValue("O2OEcom_Shipping_Total", Convert.ToDecimal(objO2OEcom_OrdersAPI_GetOrders_Orders.shipping_total))
                                ' The item tax totals are passed in their deserialized form, while
                                ' the other amounts are converted to Decimal first.
                                .AddWithValue("O2OEcom_Item_Total_Tax", objO2OEcom_OrdersAPI_GetOrders_Orders.item_total_tax)
                                .AddWithValue("O2OEcom_Item_Total_Exclude_Tax", objO2OEcom_OrdersAPI_GetOrders_Orders.item_total_exclude_tax)
                                .AddWithValue("O2OEcom_Subtotal", Convert.ToDecimal(objO2OEcom_OrdersAPI_GetOrders_Orders.subtotal))
                                ' OrderDate keeps only the date part of date_added. An order added
                                ' at 18:45 is stored with that day at 00:00.
                                .AddWithValue("OrderDate", Convert.ToDateTime(objO2OEcom_OrdersAPI_GetOrders_Orders.date_added).Date)
                                .AddWithValue("UserID", "SMART")
                            End With
                            ' Once this returns, the header row exists even if a later product or
                            ' option write fails.
                            objCmd.ExecuteNonQuery()

                            'Product of Transaction
                            Dim intCounter As Integer = 1
                            ' intCounter numbers the product lines from 1 within each order and
                            ' restarts for the next order.
                            For Each objO2OEcom_OrdersAPI_GetOrders_Orders_Product In objO2OEcom_OrdersAPI_GetOrders_Orders.products
                                Dim objCmdProduct As New SqlCommand("pfims51310AcO2OEcomOrderDAddNewUpdateExists", objConnection) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
                                With objCmdProduct.Parameters
                                    ' Each product row gets a new GUID. The line is tied to its
                                    ' order by AcO2OEcomOrderMID and O2OEcom_Order_ID.
                                    .AddWithValue("AcO2OEcomOrderDID", Guid.NewGuid.ToString)
                                    .AddWithValue("AcO2OEcomOrderMID", strNewTransactionID)
                                    .AddWithValue("AcO2OEcomStoreID", objO2OEcomStore.AcO2OEcomStoreID)
                                    .AddWithValue("AcCompanyID", objDataRow("AcCompanyID").ToString)
                                    ' The stock and UOM IDs are written empty; nothing in this
                                    ' method fills them.
                                    .AddWithValue("AcStockID", String.Empty)
                                    .AddWithValue("AcStockUOMID", String.Empty)
                                    .AddWithValue("O2OEcom_Order_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.order_id.ToString)
                                    .AddWithValue("ItemNo", intCounter)
                                    .AddWithValue("O2OEcom_Order_Product_ID", objO2OEcom_OrdersAPI_GetOrders_Orders_Product.order_product_id.ToString)
                                    .AddWithValue("O2OEcom_Product_ID", objO2OEcom_OrdersAPI_GetOrders_Orders_Product.product_id.ToString)
                                    .AddWithValue("O2OEcom_Name", objO2OEcom_OrdersAPI_GetOrders_Orders_Product.name)
                                    .AddWithValue("O2OEcom_Model", objO2OEcom_OrdersAPI_GetOrders_Orders_Product.model)
                                    .AddWithValue("O2OEcom_SKU", objO2OEcom_OrdersAPI_GetOrders_Orders_Product.sku)
                                    ' quantity goes through Convert.ToInt32, so a fractional or
                                    ' non-numeric value raises an error here instead of being
                                    ' stored.
                                    .AddWithValue("O2OEcom_Quantity", Convert.ToInt32(objO2OEcom_OrdersAPI_GetOrders_Orders_Product.quantity))
                                    .AddWithValue("O2OEcom_Currency_Code", objO2OEcom_OrdersAPI_GetOrders_Orders_Product.currency_code)
                                    .AddWithValue("O2OEcom_Currency_Value", Convert.ToDecimal(objO2OEcom_OrdersAPI_GetOrders_Orders_Product.currency_value))
                                    .AddWithValue("O2OEcom_Price_Formatted", objO2OEcom_OrdersAPI_GetOrders_Orders_Product.price_formated)
                                    .AddWithValue("O2OEcom_Price", Convert.ToDecimal(objO2OEcom_OrdersAPI_GetOrders_Orders_Product.price))
                                    .AddWithValue("O2OEcom_Price_Excluded_Tax", Convert.ToDecimal(objO2OEcom_OrdersAPI_GetOrders_Orders_Product.price_exclude_tax))
                                    .AddWithValue("O2OEcom_Tax", Convert.ToDecimal(objO2OEcom_OrdersAPI_GetOrders_Orders_Product.tax))
                                    .AddWithValue("O2OEcom_Total_Formatted", objO2OEcom_OrdersAPI_GetOrders_Orders_Product.total_formated)
                                    .AddWithValue("O2OEcom_Total", Convert.ToDecimal(objO2OEcom_OrdersAPI_GetOrders_Orders_Product.total))
                                    .AddWithValue("O2OEcom_Total_Excluded_Tax", Convert.ToDecimal(objO2OEcom_OrdersAPI_GetOrders_Orders_Product.total_exclude_tax))
                                    .AddWithValue("O2OEcom_Total_Tax", Convert.ToDecimal(objO2OEcom_OrdersAPI_GetOrders_Orders_Product.total_tax))
                                    .AddWithValue("UserID", "SMART")
                                End With
                                objCmdProduct.ExecuteNonQuery()

                                'Product Option of Transaction
                                Dim intOptionCounter As Integer = 1
                                ' Options are written right after their product. intOptionCounter
                                ' restarts at 1 for each product.
                                For Each objO2OEcom_OrdersAPI_GetOrders_Orders_Product_Option In objO2OEcom_OrdersAPI_GetOrders_Orders_Product.option
                                    Dim objCmdOption As New SqlCommand("pfims51310AcO2OEcomOrderOptionAddNewUpdateExists", objConnection) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
                                    With objCmdOption.Parameters
                                        .AddWithValue("AcO2OEcomOrderOptionID", Guid.NewGuid.ToString)
                                        .AddWithValue("AcO2OEcomStoreID", objO2OEcomStore.AcO2OEcomStoreID)
                                        .AddWithValue("AcCompanyID", objDataRow("AcCompanyID").ToString)
                                        .AddWithValue("ItemNo", intOptionCounter)
                                        .AddWithValue("O2OEcom_Order_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.order_id.ToString)
                                        ' O2OEcom_Order_ItemNo ties an option to its product line.
                                        ' Example: if the second product of an order has three
                                        ' options, they get ItemNo 1, 2 and 3, each with
                                        ' O2OEcom_Order_ItemNo 2.
                                        .AddWithValue("O2OEcom_Order_ItemNo", intCounter)
                                        .AddWithValue("O2OEcom_Order_Product_ID", objO2OEcom_OrdersAPI_GetOrders_Orders_Product.order_product_id.ToString)
                                        .AddWithValue("O2OEcom_Product_ID", objO2OEcom_OrdersAPI_GetOrders_Orders_Product.product_id.ToString)
                                        .AddWithValue("O2OEcom_Option_Name", objO2OEcom_OrdersAPI_GetOrders_Orders_Product_Option.name)
                                        .AddWithValue("O2OEcom_Option_Value", objO2OEcom_OrdersAPI_GetOrders_Orders_Product_Option.value)
                                        .AddWithValue("O2OEcom_Option_Type", objO2OEcom_OrdersAPI_GetOrders_Orders_Product_Option.type)
                                        ' Each of the four option IDs whose text form is empty is
                                        ' sent as the integer 0. Otherwise its text form is sent,
                                        ' so the procedure receives a value in both cases.
                                        If objO2OEcom_OrdersAPI_GetOrders_Orders_Product_Option.product_option_id.ToString = String.Empty Then
                                            .AddWithValue("O2OEcom_Product_Option_ID", 0)
                                        Else
                                            .AddWithValue("O2OEcom_Product_Option_ID", objO2OEcom_OrdersAPI_GetOrders_Orders_Product_Option.product_option_id.ToString)
                                        End If
                                        If objO2OEcom_OrdersAPI_GetOrders_Orders_Product_Option.product_option_value_id.ToString = String.Empty Then
                                            .AddWithValue("O2OEcom_Product_Option_Value_ID", 0)
                                        Else
                                            .AddWithValue("O2OEcom_Product_Option_Value_ID", objO2OEcom_OrdersAPI_GetOrders_Orders_Product_Option.product_option_value_id.ToString)
                                        End If
                                        If objO2OEcom_OrdersAPI_GetOrders_Orders_Product_Option.option_id.ToString = String.Empty Then
                                            .AddWithValue("O2OEcom_Option_ID", 0)
                                        Else
                                            .AddWithValue("O2OEcom_Option_ID", objO2OEcom_OrdersAPI_GetOrders_Orders_Product_Option.option_id.ToString)
                                        End If
                                        If objO2OEcom_OrdersAPI_GetOrders_Orders_Product_Option.option_value_id.ToString = String.Empty Then
                                            .AddWithValue("O2OEcom_Option_Value_ID", 0)
                                        Else
                                            .AddWithValue("O2OEcom_Option_Value_ID", objO2OEcom_OrdersAPI_GetOrders_Orders_Product_Option.option_value_id.ToString)
                                        End If
                                        .AddWithValue("O2OEcom_Option_SKU", objO2OEcom_OrdersAPI_GetOrders_Orders_Product_Option.sku)
                                        .AddWithValue("UserID", "SMART")
                                    End With
                                    objCmdOption.ExecuteNonQuery()

                                    ' Incremented only after a successful write, so option numbers
                                    ' have no gaps within one product.
                                    intOptionCounter += 1
                                Next

                                ' Moves to the next line number after the product and all its
                                ' options have been written.
                                intCounter += 1
                            Next

                            ' Totals rows are linked to the order by store, company and
                            ' O2OEcom_Order_ID only, not by strNewTransactionID. Each row gets its
                            ' own new GUID.
                            For Each objO2OEcom_OrdersAPI_GetOrders_Orders_Total As SmartO2OEcom_OrdersAPI_GetOrders_Orders_Totals In objO2OEcom_OrdersAPI_GetOrders_Orders.totals
                                Dim objCmdTotals As New SqlCommand("pfims51310AcO2OEcomOrderTotalsAddNewUpdateExists", objConnection) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600}
                                With objCmdTotals.Parameters
                                    .AddWithValue("AcO2OEcomOrderTotalsID", Guid.NewGuid.ToString)
                                    .AddWithValue("AcO2OEcomStoreID", objO2OEcomStore.AcO2OEcomStoreID)
                                    .AddWithValue("AcCompanyID", objDataRow("AcCompanyID").ToString)
                                    .AddWithValue("O2OEcom_Order_ID", objO2OEcom_OrdersAPI_GetOrders_Orders.order_id.ToString)
                                    .AddWithValue("O2OEcom_Title", objO2OEcom_OrdersAPI_GetOrders_Orders_Total.title)
                                    .AddWithValue("O2OEcom_Text", objO2OEcom_OrdersAPI_GetOrders_Orders_Total.text)
                                    ' The total's value is passed without conversion, unlike the
                                    ' header amounts.
                                    .AddWithValue("O2OEcom_Value", objO2OEcom_OrdersAPI_GetOrders_Orders_Total.value)
                                    .AddWithValue("O2OEcom_Code", objO2OEcom_OrdersAPI_GetOrders_Orders_Total.code)
                                    .AddWithValue("UserID", "SMART")
                                End With
                                objCmdTotals.ExecuteNonQuery()
                            Next
                        End If

                    Next
                Else
                    ' Reached only when the API call for this store returned False. Orders for
                    ' other stores are still processed.
                    sbStoreIDonNotAutoDwnld.AppendLine(objDataRow("AcO2OEcomStoreID").ToString)
                End If
            End If
            ' Drops the reference before moving on. A new manager is built on the next pass.
            objO2OEcomManager = Nothing
            intCount += 1
            ' Clearing the table keeps Rows(0) pointing at the next store's lookup row instead of
            ' the first one filled.
            objDataTableForStoreMaster.Clear()
        Loop

        ' Store IDs are returned one per line, each followed by a line break. The string is empty
        ' when every store's request succeeded or was skipped by the flag check.
        Return sbStoreIDonNotAutoDwnld.ToString

    End Function


#End Region

End Class
