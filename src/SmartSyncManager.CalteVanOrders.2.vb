' Downloads recent orders for the active CalteVan stores that have automatic download switched on,
' and writes them into the database through three stored procedures.
' SmartSyncManager.DoProcess_Download_CalteVan_Orders reads the qualifying stores and builds a
' SmartCalteVanStore and a SmartCalteVanManager for each one. It then asks the manager for orders
' in a window that ends at the moment of the call. Each order inside that window is saved as a
' header, then one detail row per product, then one row per entry in its totals, all on the
' caller's connection. The IDs of stores whose download fails are collected and returned as
' newline-separated text.
Imports System.Data.SqlClient
Imports System.Text
Imports ComponentPro.Net
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet.Tabs
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports MailBee
Imports Newtonsoft.Json
Imports LazopSdk
Imports LazopSdk.Domain
Imports LazopSdk.Util
Imports System.Security.Cryptography
Imports System.Math
Imports System.Web
Partial Public Class SmartSyncManager
    ''' <summary>
    ''' paramConnection must already be open. SqlDataAdapter.Fill opens and closes a closed
    ''' connection on its own, but ExecuteNonQuery on the stored procedures needs an open one. The
    ''' result is an empty string when no store fails, and stores skipped by the per-row
    ''' IsAutoDownloadOrders check are not reported. No transaction wraps the writes, so an
    ''' exception from any call leaves the rows already written in place and ends the run for the
    ''' stores not yet processed.
    ''' </summary>
    Function DoProcess_Download_CalteVan_Orders(ByVal paramConnection As SqlConnection) As String
        Dim sqlConn As SqlConnection = paramConnection
        ' The window's end is taken once, before the loop, and every store uses the same value. An
        ' order added after this instant falls outside the date filter below, even for stores
        ' processed minutes later.
        Dim dtpEnd As DateTime = Date.Now
        Dim strSGOrderIDList As New System.Text.StringBuilder
        ' data_dt is shared by all iterations and is refilled for each store. It must be cleared
        ' at the end of each pass, because Fill appends rows rather than replacing them.
        Dim data_dt As New DataTable

        Dim dtTemp As DataTable
        Dim drTemp As DataRow
        Dim drStoreInfo As DataRow

        'Loop for company
        dtTemp = New DataTable
        Dim iCounter As Integer = 0

        Dim _strSQL As String

        ' The loop reads AcCompanyID, AcCalteVanStoreID and SG_OrderDownloadFromDays from these
        ' rows, and SmartCalteVanStore is built from the whole row. Any column rename has to keep
        ' those names.
        _strSQL = "SELECT * FROM AcCalteVanStore WHERE IsActive = 'Y' AND AcCalteVanStoreID IS NOT NULL AND IsAutoDownloadOrders = 'Y'"

        Using sdaTemp As New SqlDataAdapter(_strSQL, sqlConn)
            sdaTemp.Fill(dtTemp)
            ' DoEvents lets pending Windows Forms messages be processed between database calls, so
            ' UI events can run in the middle of this method.
            System.Windows.Forms.Application.DoEvents()
        End Using

        iCounter = 0

        ' _stringBuilder collects one line per store whose download call returns False, and its
        ' text is the method's return value.
        Dim _stringBuilder As New StringBuilder

        ' Stores are handled one at a time in the order the query returns them, and each gets its
        ' own store and manager objects.
        While iCounter < dtTemp.Rows.Count
            drTemp = dtTemp.Rows(iCounter)

            Dim store As New SmartCalteVanStore(drTemp)
            Dim manager As New SmartCalteVanManager(store)

            Dim ordersList As New List(Of SmartCalteVan_OrderAPI_GetOrders)
            Dim errorOutput1 As String = String.Empty
            Dim errorOutput2 As String = String.Empty
            Dim errorOutput As New SmartCalteVan_Error

            ordersList = New List(Of SmartCalteVan_OrderAPI_GetOrders)
            errorOutput1 = String.Empty
            errorOutput2 = String.Empty

            Dim sql As New StringBuilder
            sql.Append("SELECT IsAutoDownloadOrders, SG_OrderDownloadFromDays FROM AcCalteVanStore WHERE AcCalteVanStoreID =  ")
            sql.Append("@AcCalteVanStoreID")
            sql.Append(" AND AcCompanyID = ")
            sql.Append("@AcCompanyID")

            Using da As SqlDataAdapter = New SqlDataAdapter(sql.ToString, paramConnection)
                ' If() turns a Nothing store ID into an empty string. A parameter whose value is
                ' Nothing would otherwise be sent with no value at all.
                da.SelectCommand.Parameters.AddWithValue("@AcCalteVanStoreID", If(store.AcCalteVanStoreID, String.Empty))
                da.SelectCommand.Parameters.AddWithValue("@AcCompanyID", drTemp("AcCompanyID").ToString)
                da.Fill(data_dt)
                System.Windows.Forms.Application.DoEvents()
            End Using

            ' The lookup must return at least one row for this store and company. On an empty
            ' result, Rows(0) throws and the whole run stops.
            drStoreInfo = data_dt.Rows(0)

            ' Negating the configured day count gives the offset for AddDays. For example,
            ' SG_OrderDownloadFromDays = 7 gives -7, and the start becomes midnight seven days
            ' before today.
            Dim sg_ordercountfrom As Integer = Convert.ToInt32(drTemp("SG_OrderDownloadFromDays") * -1)
            Dim today1 As DateTime = Now
            today1 = today1.Date

            ' Because today1 was truncated to its date, the window always starts at 00:00. With a
            ' 7-day setting and a call at 15:00, the window runs from midnight seven days back up
            ' to 15:00 today.
            Dim dtpStart As DateTime = today1.AddDays(sg_ordercountfrom)

            ' The flag is read again from the fresh lookup rather than from the first query. A
            ' store switched off after the store list was read is therefore skipped, and it is not
            ' counted as a failure.
            If drStoreInfo("IsAutoDownloadOrders").ToString = "Y" Then
                ' ordersList is handed to the manager, and the nested loops afterwards read
                ' whatever entries it holds. A False return adds the store ID to the failure list,
                ' and nothing is written for that store.
                If manager.GetOrdersByDateRange(ordersList, dtpStart, dtpEnd, errorOutput1, errorOutput2, errorOutput) Then
                    For Each ordersItem In ordersList
                        For Each ordersItem_Data In ordersItem.Data
                            ' One AcCalteVanOrder object serves as the header and then, field by
                            ' field, as the holder for each product line. The header is written
                            ' before any of those line fields are set. An order is saved only when
                            ' Date_Added is a valid date between dtpStart and dtpEnd inclusive.
                            ' Otherwise no header, detail or totals rows are written for it.
                            Dim newUpdateHd As New AcCalteVanOrder

                            strSGOrderIDList.Append("'" & ordersItem_Data.Order_Id & "'")
                            strSGOrderIDList.Append(",")

                            'Condition
                            If IsDate(ordersItem_Data.Date_Added) _
                                AndAlso ordersItem_Data.Date_Added >= dtpStart _
                                AndAlso ordersItem_Data.Date_Added <= dtpEnd Then
                                With newUpdateHd
                                    ' The header ID comes from
                                    ' SmartLib.GetCalteVanNewTransactionID, keyed by company,
                                    ' store and order ID. The value is kept on newUpdateHd and
                                    ' reused as the parent key for every product line of this
                                    ' order.
                                    .AcCalteVanOrderMID = SmartLib.GetCalteVanNewTransactionID(drTemp("AcCompanyID").ToString, store.AcCalteVanStoreID, ordersItem_Data.Order_Id, paramConnection)
                                    .AcCalteVanStoreID = store.AcCalteVanStoreID
                                    .AcCompanyID = drTemp("AcCompanyID").ToString
                                    .SG_Order_ID = ordersItem_Data.Order_Id
                                    .SG_Invoice_No = ordersItem_Data.Invoice_No
                                    .SG_Customer_ID = ordersItem_Data.Customer_ID
                                    .SG_FirstName = ordersItem_Data.FirstName
                                    .SG_Lastname = ordersItem_Data.LastName
                                    .SG_Telephone = ordersItem_Data.Telephone
                                    .SG_Fax = ordersItem_Data.Fax
                                    .SG_Email = ordersItem_Data.Email
                                    .SG_Order_Status = ordersItem_Data.Order_Status
                                    .SG_Remark_Status = ordersItem_Data.Remark_Status
                                    .SG_Remark_Status_ID = ordersItem_Data.Remark_Status_Id
                                    .SG_Payment_Firstname = ordersItem_Data.Payment_FirstName
                                    .SG_Payment_Lastname = ordersItem_Data.Payment_LastName
                                    .SG_Payment_Company = ordersItem_Data.Payment_Company
                                    .SG_Payment_Company_Id = ordersItem_Data.Payment_Company_Id
                                    .SG_Payment_Address_1 = ordersItem_Data.Payment_Address_1
                                    .SG_Payment_Address_2 = ordersItem_Data.Payment_Address_2
                                    .SG_Payment_Postcode = ordersItem_Data.Payment_Postcode
                                    .SG_Payment_City = ordersItem_Data.Payment_City
                                    .SG_Payment_Zone_Id = ordersItem_Data.Payment_Zone_Id
                                    .SG_Payment_Zone = ordersItem_Data.Payment_Zone
                                    .SG_Payment_Country_Id = ordersItem_Data.Payment_Country_Id
                                    .SG_Payment_Country = ordersItem_Data.Payment_Country
                                    .SG_Payment_Address_Format = ordersItem_Data.Payment_Address_Format
                                    .SG_Payment_Method = ordersItem_Data.Payment_Method
                                    .SG_Shipping_FirstName = ordersItem_Data.Shipping_FirstName
                                    .SG_Shipping_LastName = ordersItem_Data.Shipping_LastName
                                    .SG_Shipping_Company = ordersItem_Data.Shipping_Company
                                    .SG_Shipping_Telephone = ordersItem_Data.Shipping_Telephone
                                    .SG_Shipping_Address_1 = ordersItem_Data.Shipping_Address_1
                                    .SG_Shipping_Address_2 = ordersItem_Data.Shipping_Address_2
                                    .SG_Shipping_Postcode = ordersItem_Data.Shipping_Postcode
                                    .SG_Shipping_City = ordersItem_Data.Shipping_City
                                    .SG_Shipping_Zone = ordersItem_Data.Shipping_Zone
                                    .SG_Shipping_Country = ordersItem_Data.Shipping_Country
                                    .SG_Shipping_Method = ordersItem_Data.Shipping_Method
                                    .SG_Shipping_Code = ordersItem_Data.Shipping_Code
                                    .SG_Comment = ordersItem_Data.Comment
                                    ' Convert.ToDecimal parses text with the current culture and
                                    ' throws on text that is not a number, which ends the run. A
                                    ' Nothing value becomes 0.
                                    .SG_Total = Convert.ToDecimal(ordersItem_Data.Total)
                                    .SG_Currency_Id = ordersItem_Data.Currency_Id
                                    .SG_Currency_Code = ordersItem_Data.Currency_Code
                                    .SG_Currency_Value = Convert.ToDecimal(ordersItem_Data.Currency_Value)
                                    ' SG_Date_Added keeps the full timestamp. OrderDate below
                                    ' keeps only its date part, so a 14:30 timestamp is stored
                                    ' there as midnight of the same day.
                                    .SG_Date_Added = Convert.ToDateTime(ordersItem_Data.Date_Added)
                                    .SG_Order_Weight = ordersItem_Data.Order_Weight
                                    ' Marketplace_Order_Id and Channel_Name are assigned only when
                                    ' present. Otherwise the properties keep whatever value a new
                                    ' AcCalteVanOrder starts with.
                                    If ordersItem_Data.Marketplace_Order_Id IsNot Nothing Then
                                        .SG_Marketplace_Order_Id = ordersItem_Data.Marketplace_Order_Id
                                    End If
                                    If ordersItem_Data.Channel_Name IsNot Nothing Then
                                        .SG_Channel_Name = ordersItem_Data.Channel_Name
                                    End If
                                    .SG_Shipping_Total = Convert.ToDecimal(ordersItem_Data.Shipping_Total)
                                    .SG_Tax_Enable = ordersItem_Data.Tax_Enable
                                    .SG_Tax_Type = ordersItem_Data.Tax_Type
                                    .SG_Sub_Total = Convert.ToDecimal(ordersItem_Data.Sub_Total)
                                    .OrderDate = Convert.ToDateTime(ordersItem_Data.Date_Added).Date
                                End With

                                ' Parameters are added with AddWithValue, so their SQL types are
                                ' inferred from the .NET values. A property still Nothing is sent
                                ' with no value, so the procedure's own default applies, or the
                                ' call fails if the procedure has none.
                                Using command As New SqlCommand("pfims51000AcCalteVanOrderMAddNewUpdateExists", paramConnection)
                                With command
                                    .CommandType = CommandType.StoredProcedure
                                    .CommandTimeout = 600  '10minutes (if necessary)
                                    .Parameters.AddWithValue("AcCalteVanOrderMID", newUpdateHd.AcCalteVanOrderMID)
                                    .Parameters.AddWithValue("AcCalteVanStoreID", newUpdateHd.AcCalteVanStoreID)
                                    .Parameters.AddWithValue("AcCompanyID", newUpdateHd.AcCompanyID)
                                    .Parameters.AddWithValue("SG_Order_ID", newUpdateHd.SG_Order_ID)
                                    .Parameters.AddWithValue("SG_Invoice_No", newUpdateHd.SG_Invoice_No)
                                    .Parameters.AddWithValue("SG_Customer_ID", newUpdateHd.SG_Customer_ID)
                                    .Parameters.AddWithValue("SG_FirstName", newUpdateHd.SG_FirstName)
                                    .Parameters.AddWithValue("SG_Lastname", newUpdateHd.SG_Lastname)
                                    .Parameters.AddWithValue("SG_Telephone", newUpdateHd.SG_Telephone)
                                    .Parameters.AddWithValue("SG_Fax", newUpdateHd.SG_Fax)
                                    .Parameters.AddWithValue("SG_Email", newUpdateHd.SG_Email)
                                    .Parameters.AddWithValue("SG_Order_Status", newUpdateHd.SG_Order_Status)
                                    .Parameters.AddWithValue("SG_Remark_Status", newUpdateHd.SG_Remark_Status)
                                    .Parameters.AddWithValue("SG_Remark_Status_ID", newUpdateHd.SG_Remark_Status_ID)
                                    .Parameters.AddWithValue("SG_Payment_Firstname", newUpdateHd.SG_Payment_Firstname)
                                    .Parameters.AddWithValue("SG_Payment_Lastname", newUpdateHd.SG_Payment_Lastname)
                                    .Parameters.AddWithValue("SG_Payment_Company", newUpdateHd.SG_Payment_Company)
                                    .Parameters.AddWithValue("SG_Payment_Company_Id", newUpdateHd.SG_Payment_Company_Id)
                                    .Parameters.AddWithValue("SG_Payment_Address_1", newUpdateHd.SG_Payment_Address_1)
                                    .Parameters.AddWithValue("SG_Payment_Address_2", newUpdateHd.SG_Payment_Address_2)
                                    .Parameters.AddWithValue("SG_Payment_Postcode", newUpdateHd.SG_Payment_Postcode)
                                    .Parameters.AddWithValue("SG_Payment_City", newUpdateHd.SG_Payment_City)
                                    .Parameters.AddWithValue("SG_Payment_Zone_Id", newUpdateHd.SG_Payment_Zone_Id)
                                    .Parameters.AddWithValue("SG_Payment_Zone", newUpdateHd.SG_Payment_Zone)
                                    .Parameters.AddWithValue("SG_Payment_Country_Id", newUpdateHd.SG_Payment_Country_Id)
                                    .Parameters.AddWithValue("SG_Payment_Country", newUpdateHd.SG_Payment_Country)
                                    .Parameters.AddWithValue("SG_Payment_Address_Format", newUpdateHd.SG_Payment_Address_Format)
                                    .Parameters.AddWithValue("SG_Payment_Method", newUpdateHd.SG_Payment_Method)
                                    .Parameters.AddWithValue("SG_Shipping_FirstName", newUpdateHd.SG_Shipping_FirstName)
                                    .Parameters.AddWithValue("SG_Shipping_LastName", newUpdateHd.SG_Shipping_LastName)
                                    .Parameters.AddWithValue("SG_Shipping_Company", newUpdateHd.SG_Shipping_Company)
                                    .Parameters.AddWithValue("SG_Shipping_Telephone", newUpdateHd.SG_Shipping_Telephone)
                                    .Parameters.AddWithValue("SG_Shipping_Address_1", newUpdateHd.SG_Shipping_Address_1)
                                    .Parameters.AddWithValue("SG_Shipping_Address_2", newUpdateHd.SG_Shipping_Address_2)
                                    .Parameters.AddWithValue("SG_Shipping_Postcode", newUpdateHd.SG_Shipping_Postcode)
                                    .Parameters.AddWithValue("SG_Shipping_City", newUpdateHd.SG_Shipping_City)
                                    .Parameters.AddWithValue("SG_Shipping_Zone", newUpdateHd.SG_Shipping_Zone)
                                    .Parameters.AddWithValue("SG_Shipping_Country", newUpdateHd.SG_Shipping_Country)
                                    .Parameters.AddWithValue("SG_Shipping_Method", newUpdateHd.SG_Shipping_Method)
                                    .Parameters.AddWithValue("SG_Shipping_Code", newUpdateHd.SG_Shipping_Code)
                                    .Parameters.AddWithValue("SG_Comment", newUpdateHd.SG_Comment)
                                    .Parameters.AddWithValue("SG_Total", Convert.ToDecimal(newUpdateHd.SG_Total))
                                    .Parameters.AddWithValue("SG_Currency_Id", newUpdateHd.SG_Currency_Id)
                                    .Parameters.AddWithValue("SG_Currency_Code", newUpdateHd.SG_Currency_Code)
                                    .Parameters.AddWithValue("SG_Currency_Value", Convert.ToDecimal(newUpdateHd.SG_Currency_Value))
                                    .Parameters.AddWithValue("SG_Date_Added", Convert.ToDateTime(newUpdateHd.SG_Date_Added))
                                    .Parameters.AddWithValue("SG_Order_Weight", newUpdateHd.SG_Order_Weight)
                                    .Parameters.AddWithValue("SG_Marketplace_Order_Id", newUpdateHd.SG_Marketplace_Order_Id)
                                    .Parameters.AddWithValue("SG_Channel_Name", newUpdateHd.SG_Channel_Name)
                                    .Parameters.AddWithValue("SG_Shipping_Total", Convert.ToDecimal(newUpdateHd.SG_Shipping_Total))
                                    .Parameters.AddWithValue("SG_Tax_Enable", newUpdateHd.SG_Tax_Enable)
                                    .Parameters.AddWithValue("SG_Tax_Type", newUpdateHd.SG_Tax_Type)
                                    .Parameters.AddWithValue("SG_Sub_Total", Convert.ToDecimal(newUpdateHd.SG_Sub_Total))
                                    .Parameters.AddWithValue("OrderDate", Convert.ToDateTime(newUpdateHd.OrderDate))
                                    ' Every row written by this method records the fixed user
                                    ' "SMART".
                                    .Parameters.AddWithValue("UserID", "SMART")
                                    .ExecuteNonQuery()
                                End With
                                End Using

                                'DT
                                Dim item_no As Integer = 1
                                ' item_no starts at 1 for each order and rises by one per product,
                                ' so the lines of an order with three products get ItemNo 1, 2 and
                                ' 3 in the order the API lists them.
                                For Each d_item In ordersItem_Data.Products
                                    With newUpdateHd
                                        ' Each product line gets a new GUID as its own row ID. The
                                        ' header ID, store, company and order ID set earlier on
                                        ' newUpdateHd are left untouched and travel with every
                                        ' line.
                                        .AcCalteVanOrderDID = Guid.NewGuid.ToString
                                        .ItemNo = item_no
                                        ' Stock and unit-of-measure IDs are sent as empty strings,
                                        ' because no mapping to stock is made here.
                                        .AcStockID = String.Empty
                                        .AcStockUOMID = String.Empty

                                        .SG_Product_Id = d_item.Product_Id
                                        .SG_Name = d_item.Name
                                        .SG_Additional_Info = d_item.Additional_Info
                                        .SG_Quantity = Convert.ToInt32(d_item.Quantity)
                                        ' These assignments overwrite the header's currency fields
                                        ' on the shared object. The header row has already been
                                        ' written, so the saved header is not affected.
                                        .SG_Currency_Code = d_item.Currency_Code
                                        .SG_Currency_Value = Convert.ToDecimal(d_item.Currency_Value)
                                        .SG_Unit_Price = Convert.ToDecimal(d_item.Unit_Price)
                                        .SG_Total_Price = Convert.ToDecimal(d_item.Total_Price)
                                        .SG_GST = Convert.ToDecimal(d_item.GST)
                                        ' Both variant fields are reset for every product. Without
                                        ' the reset, a product with no options would inherit the
                                        ' previous product's SKU and option ID from the shared
                                        ' object.
                                        .SG_Variant_SKU = String.Empty
                                        .SG_Option_Value_ID = String.Empty

                                        ' Each option overwrites the previous one, so only the
                                        ' last option survives. A product with three options is
                                        ' saved with the third option's SKU and Option_Value_Id,
                                        ' and one with none keeps the empty strings.
                                        For Each o In d_item.Option
                                            .SG_Variant_SKU = o.SKU
                                            .SG_Option_Value_ID = o.Option_Value_Id
                                        Next

                                    End With
                                    ' The counter advances before the line is written, but ItemNo
                                    ' was already copied into newUpdateHd above, so the row saved
                                    ' is the current product's number.
                                    item_no += 1

                                    ' Each product line is written as soon as it is built, so a
                                    ' failure on a later product leaves the earlier lines of the
                                    ' same order saved.
                                    Using osub_command As New SqlCommand("pfims51000AcCalteVanOrderDAddNewUpdateExists", paramConnection)
                                    With osub_command
                                        .CommandType = CommandType.StoredProcedure
                                        .CommandTimeout = 600  '10minutes (if necessary)
                                        .Parameters.AddWithValue("AcCalteVanOrderDID", newUpdateHd.AcCalteVanOrderDID)
                                        ' Every line item carries the header's
                                        ' AcCalteVanOrderMID, which links the detail rows to the
                                        ' header saved above.
                                        .Parameters.AddWithValue("AcCalteVanOrderMID", newUpdateHd.AcCalteVanOrderMID)
                                        .Parameters.AddWithValue("AcCalteVanStoreID", newUpdateHd.AcCalteVanStoreID)
                                        .Parameters.AddWithValue("ItemNo", newUpdateHd.ItemNo)
                                        .Parameters.AddWithValue("AcCompanyID", newUpdateHd.AcCompanyID)
                                        .Parameters.AddWithValue("AcStockID", newUpdateHd.AcStockID)
                                        .Parameters.AddWithValue("AcStockUOMID", newUpdateHd.AcStockUOMID)
                                        .Parameters.AddWithValue("SG_Order_ID", newUpdateHd.SG_Order_ID)
                                        .Parameters.AddWithValue("SG_Product_Id", newUpdateHd.SG_Product_Id)
                                        .Parameters.AddWithValue("SG_Name", newUpdateHd.SG_Name)
                                        .Parameters.AddWithValue("SG_Additional_Info", newUpdateHd.SG_Additional_Info)
                                        .Parameters.AddWithValue("SG_Quantity", Convert.ToInt32(newUpdateHd.SG_Quantity))
                                        .Parameters.AddWithValue("SG_Currency_Code", newUpdateHd.SG_Currency_Code)
                                        .Parameters.AddWithValue("SG_Currency_Value", Convert.ToDecimal(newUpdateHd.SG_Currency_Value))
                                        .Parameters.AddWithValue("SG_Unit_Price", Convert.ToDecimal(newUpdateHd.SG_Unit_Price))
                                        .Parameters.AddWithValue("SG_Total_Price", Convert.ToDecimal(newUpdateHd.SG_Total_Price))
                                        .Parameters.AddWithValue("SG_GST", Convert.ToDecimal(newUpdateHd.SG_GST))
                                        .Parameters.AddWithValue("UserID", "SMART")
                                        .Parameters.AddWithValue("SG_Variant_SKU", newUpdateHd.SG_Variant_SKU)
                                        .Parameters.AddWithValue("SG_Option_Value_ID", newUpdateHd.SG_Option_Value_ID)
                                        .ExecuteNonQuery()
                                    End With
                                    End Using

                                Next

                                'Insert the totals
                                For Each d_totalsz In ordersItem_Data.Totals
                                    ' Totals rows are tied to the order by SG_Order_ID rather than
                                    ' by AcCalteVanOrderMID, and each call supplies a fresh GUID
                                    ' as the row ID.
                                    Using osummary_command As New SqlCommand("pfims51000AcCalteVanOrderTotalsAddNewUpdateExists", paramConnection)
                                    With osummary_command
                                        .CommandType = CommandType.StoredProcedure
                                        .CommandTimeout = 600  '10minutes (if necessary)
                                        ' Each totals row for an order gets its own GUID.
                                        .Parameters.AddWithValue("AcCalteVanOrderTotalsID", Guid.NewGuid.ToString)
                                        .Parameters.AddWithValue("AcCalteVanStoreID", newUpdateHd.AcCalteVanStoreID)
                                        .Parameters.AddWithValue("AcCompanyID", newUpdateHd.AcCompanyID)
                                        .Parameters.AddWithValue("SG_Order_ID", newUpdateHd.SG_Order_ID)
                                        .Parameters.AddWithValue("SG_Title", d_totalsz.Title)
                                        .Parameters.AddWithValue("SG_Text", d_totalsz.Text)
                                        ' The value is passed through without conversion, so its
                                        ' SQL type follows whatever type Value holds on the API
                                        ' object.
                                        .Parameters.AddWithValue("SG_Value", d_totalsz.Value)
                                        .Parameters.AddWithValue("SG_Code", d_totalsz.Code)
                                        .Parameters.AddWithValue("UserID", "SMART")
                                        .ExecuteNonQuery()
                                    End With
                                    End Using
                                Next

                            End If

                        Next

                    Next

                Else
                    'Failed to download orders
                    _stringBuilder.AppendLine(drTemp("AcCalteVanStoreID").ToString)

                End If

            End If

            ' Releasing the manager here means the next iteration starts with a store and manager
            ' built only from the next row.
            manager = Nothing

            ' The counter advances whether the store was downloaded, skipped by the flag check, or
            ' reported as failed.
            iCounter += 1

            ' Clearing runs on every path through the iteration. Without it, the next store's Fill
            ' would append below this store's row, and Rows(0) would keep returning this store's
            ' settings.
            data_dt.Clear()

        End While

        ' Each failed store ID sits on its own line. Two failed stores give their two IDs, each
        ' followed by a line break, and when nothing failed the result is empty.
        Return _stringBuilder.ToString

    End Function

End Class
