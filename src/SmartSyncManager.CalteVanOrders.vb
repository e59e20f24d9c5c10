' Downloads recent orders for each active store that has automatic download switched on, and
' writes them to the database through three stored procedures: one for the order header, one for
' each product line and one for each order total. The store list is read once. For each store, its
' settings row is read again, a window of days ending at the run's start time is worked out, and
' the orders fetched through SmartCalteVanManager are filtered to that window before they are
' written. All reads and writes share the caller's connection and no transaction wraps them, so an
' exception partway through leaves earlier rows in place and stops the remaining stores. The
' returned text lists, one per line, the store IDs whose order fetch reported failure.
Imports System.Data.SqlClient
Imports System.Text
Imports BoostApiSDK
Partial Public Class SmartSyncManager
    ''' <summary>
    ''' The connection must already be open, because SqlCommand.ExecuteNonQuery does not open a
    ''' closed connection the way SqlDataAdapter.Fill does. It is not closed or disposed here, so
    ''' the caller keeps ownership of it.
    ''' </summary>
    Public Function DoProcess_Download_CalteVan_Orders(paramConnection As SqlConnection) As String

        Dim strConnection As SqlConnection

        ' Every query and stored procedure call below goes through this one connection.
        strConnection = paramConnection

        ' Taken once, before any store is processed, so every store uses the same upper bound. An
        ' order added after this moment is left for a later run.
        Dim dateNow As Date = Date.Now

        Dim sb As New System.Text.StringBuilder
        ' Despite its name this is a DataTable. It holds only the current store's settings row
        ' because it is cleared at the end of each pass of the loop.
        Dim ds As New DataTable
        Dim dt As New DataTable

        ' Lists only active stores that have an ID and have automatic download set to 'Y'. SELECT
        ' * brings every column, including AcCompanyID and SG_OrderDownloadFromDays used later and
        ' whatever SmartCalteVanStore reads from the row.
        Using da As New SqlClient.SqlDataAdapter("SELECT * FROM AcCalteVanStore WHERE IsActive = 'Y' AND AcCalteVanStoreID IS NOT NULL AND IsAutoDownloadOrders = 'Y'", strConnection)
            da.Fill(dt)
            ' Processes pending window messages so the interface keeps responding during the
            ' blocking database work.
            Application.DoEvents()
        End Using

        Dim i As Integer = 0
        Dim output As New StringBuilder

        ' Index loop over the store list. With zero rows the body never runs and the method
        ' returns an empty string.
        While i < dt.Rows.Count
            Dim dr As DataRow = dt.Rows(i)
            ' The store object is built from the full row of the first query, and the manager is
            ' bound to that store for the order fetch.
            Dim myStore As New SmartCalteVanStore(dr)

            Dim myManager As New SmartCalteVanManager(myStore)
            Dim arrCalteVanOrders As New List(Of SmartCalteVan_OrderAPI_GetOrders)
            Dim responseCode As String = String.Empty
            Dim responseMesg As String = String.Empty
            Dim errors As New SmartCalteVan_Error

            arrCalteVanOrders = New List(Of SmartCalteVan_OrderAPI_GetOrders)
            responseCode = String.Empty
            responseMesg = String.Empty

            Dim strSQL As New StringBuilder
            ' Reads the download flag again for this store, matched by store ID and company, so a
            ' store switched off after the first query is skipped below.
            strSQL.Append("SELECT IsAutoDownloadOrders, SG_OrderDownloadFromDays FROM AcCalteVanStore WHERE AcCalteVanStoreID =  ")
            strSQL.Append("@AcCalteVanStoreID")
            strSQL.Append(" AND AcCompanyID = ")
            strSQL.Append("@AcCompanyID")
            Using da As New SqlClient.SqlDataAdapter(strSQL.ToString, strConnection)
                ' Appending String.Empty turns a Nothing ID into an empty string before it is sent
                ' as a parameter.
                da.SelectCommand.Parameters.AddWithValue("@AcCalteVanStoreID", myStore.AcCalteVanStoreID & String.Empty)
                da.SelectCommand.Parameters.AddWithValue("@AcCompanyID", dr.Item("AcCompanyID").ToString)
                da.Fill(ds)
                Application.DoEvents()
            End Using

            ' Throws if the settings query returned no row. Nothing here catches the exception, so
            ' the remaining stores are not processed.
            Dim di As DataRow = ds.Rows.Item(0)

            ' The day count comes from the first query's row and is negated so the window reaches
            ' backwards in time. A setting of 7 becomes -7.
            Dim ordersToDownload As Integer = Convert.ToInt32(dr.Item("SG_OrderDownloadFromDays") * -1)
            Dim dateFrom As Date = Now()
            ' Truncating to midnight makes the window start on a day boundary instead of at the
            ' current time of day.
            dateFrom = dateFrom.Date()

            ' Despite its name, dateTo is the earlier bound of the window. With 7 days it is
            ' midnight seven days before today, and the window runs from there up to dateNow: the
            ' previous seven whole days plus today so far.
            Dim dateTo As Date = dateFrom.AddDays(ordersToDownload)

            If di.Item("IsAutoDownloadOrders").ToString = "Y" Then
                ' Asks the manager for orders from dateTo up to dateNow. On success the list holds
                ' responses, and each response carries a Data collection of orders. On failure
                ' nothing is written for this store and its ID goes into the returned text.
                If myManager.GetOrdersByDateRange(arrCalteVanOrders, dateTo, dateNow, responseCode, responseMesg, errors) Then
                    For Each itm3 In arrCalteVanOrders
                        For Each itm2 In itm3.Data
                            Dim calteVanOrder As New AcCalteVanOrder

                            sb.Append("'" & itm2.Order_Id & "'")
                            sb.Append(",")

                            ' The date range is checked again here, inclusive at both ends, and
                            ' only orders that pass it are stored. IsDate runs first so that
                            ' AndAlso skips CDate for a value that cannot be read as a date. Such
                            ' orders are skipped without any record.
                            If (IsDate(itm2.Date_Added) = True AndAlso CDate(itm2.Date_Added) >= dateTo) AndAlso (CDate(itm2.Date_Added) <= dateNow) Then

                                ' This same ID is passed as AcCalteVanOrderMID with every product
                                ' line of the order, linking the lines to this header.
                                calteVanOrder.AcCalteVanOrderMID = SmartLib.GetCalteVanNewTransactionID(dr.Item("AcCompanyID").ToString, myStore.AcCalteVanStoreID, itm2.Order_Id, strConnection)


                                ' Header fields are copied one to one from the received order. Any
                                ' value that a Convert call below cannot convert throws, which
                                ' stops the run like every other exception in this method.
                                calteVanOrder.AcCalteVanStoreID = myStore.AcCalteVanStoreID
                                calteVanOrder.AcCompanyID = dr.Item("AcCompanyID").ToString
                                calteVanOrder.SG_Order_ID = itm2.Order_Id
                                calteVanOrder.SG_Invoice_No = itm2.Invoice_No
                                calteVanOrder.SG_Customer_ID = itm2.Customer_ID
                                calteVanOrder.SG_FirstName = itm2.FirstName
                                calteVanOrder.SG_Lastname = itm2.LastName
                                calteVanOrder.SG_Telephone = itm2.Telephone
                                calteVanOrder.SG_Fax = itm2.Fax
                                calteVanOrder.SG_Email = itm2.Email
                                calteVanOrder.SG_Order_Status = itm2.Order_Status
                                calteVanOrder.SG_Remark_Status = itm2.Remark_Status
                                calteVanOrder.SG_Remark_Status_ID = itm2.Remark_Status_Id
                                calteVanOrder.SG_Payment_Firstname = itm2.Payment_FirstName
                                calteVanOrder.SG_Payment_Lastname = itm2.Payment_LastName
                                calteVanOrder.SG_Payment_Company = itm2.Payment_Company
                                calteVanOrder.SG_Payment_Company_Id = itm2.Payment_Company_Id
                                calteVanOrder.SG_Payment_Address_1 = itm2.Payment_Address_1
                                calteVanOrder.SG_Payment_Address_2 = itm2.Payment_Address_2
                                calteVanOrder.SG_Payment_Postcode = itm2.Payment_Postcode
                                calteVanOrder.SG_Payment_City = itm2.Payment_City
                                calteVanOrder.SG_Payment_Zone_Id = itm2.Payment_Zone_Id
                                calteVanOrder.SG_Payment_Zone = itm2.Payment_Zone
                                calteVanOrder.SG_Payment_Country_Id = itm2.Payment_Country_Id
                                calteVanOrder.SG_Payment_Country = itm2.Payment_Country
                                calteVanOrder.SG_Payment_Address_Format = itm2.Payment_Address_Format
                                calteVanOrder.SG_Payment_Method = itm2.Payment_Method
                                calteVanOrder.SG_Shipping_FirstName = itm2.Shipping_FirstName
                                calteVanOrder.SG_Shipping_LastName = itm2.Shipping_LastName
                                calteVanOrder.SG_Shipping_Company = itm2.Shipping_Company
                                calteVanOrder.SG_Shipping_Telephone = itm2.Shipping_Telephone
                                calteVanOrder.SG_Shipping_Address_1 = itm2.Shipping_Address_1
                                calteVanOrder.SG_Shipping_Address_2 = itm2.Shipping_Address_2
                                calteVanOrder.SG_Shipping_Postcode = itm2.Shipping_Postcode
                                calteVanOrder.SG_Shipping_City = itm2.Shipping_City
                                calteVanOrder.SG_Shipping_Zone = itm2.Shipping_Zone
                                calteVanOrder.SG_Shipping_Country = itm2.Shipping_Country
                                calteVanOrder.SG_Shipping_Method = itm2.Shipping_Method
                                calteVanOrder.SG_Shipping_Code = itm2.Shipping_Code
                                calteVanOrder.SG_Comment = itm2.Comment
                                calteVanOrder.SG_Total = Convert.ToDecimal(itm2.Total)
                                calteVanOrder.SG_Currency_Id = itm2.Currency_Id
                                calteVanOrder.SG_Currency_Code = itm2.Currency_Code
                                calteVanOrder.SG_Currency_Value = Convert.ToDecimal(itm2.Currency_Value)
                                calteVanOrder.SG_Date_Added = Convert.ToDateTime(itm2.Date_Added)
                                calteVanOrder.SG_Order_Weight = itm2.Order_Weight

                                ' When either value is Nothing, the property keeps whatever the
                                ' new AcCalteVanOrder holds.
                                If itm2.Marketplace_Order_Id IsNot Nothing Then
                                    calteVanOrder.SG_Marketplace_Order_Id = itm2.Marketplace_Order_Id
                                End If
                                If itm2.Channel_Name IsNot Nothing Then
                                    calteVanOrder.SG_Channel_Name = itm2.Channel_Name
                                End If

                                calteVanOrder.SG_Shipping_Total = Convert.ToDecimal(itm2.Shipping_Total)
                                calteVanOrder.SG_Tax_Enable = itm2.Tax_Enable
                                calteVanOrder.SG_Tax_Type = itm2.Tax_Type
                                calteVanOrder.SG_Sub_Total = Convert.ToDecimal(itm2.Sub_Total)
                                ' SG_Date_Added keeps the full timestamp while OrderDate keeps
                                ' only the day. An order added at 14:30 gets OrderDate at midnight
                                ' of that same day.
                                calteVanOrder.OrderDate = Convert.ToDateTime(itm2.Date_Added).Date


                                ' The header is written before the lines because its
                                ' AcCalteVanOrderMID is passed with every product line below. No
                                ' transaction spans this write and the line and total writes, so a
                                ' failure further on leaves the header stored.
                                Using cmdNew As New SqlCommand("pfims51000AcCalteVanOrderMAddNewUpdateExists", strConnection)
                                cmdNew.CommandType = CommandType.StoredProcedure
                                ' Allows 600 seconds, that is ten minutes, for each call. The line
                                ' and total commands set the same limit.
                                cmdNew.CommandTimeout = 600
                                With cmdNew.Parameters
                                    .AddWithValue("AcCalteVanOrderMID", calteVanOrder.AcCalteVanOrderMID)
                                    .AddWithValue("AcCalteVanStoreID", calteVanOrder.AcCalteVanStoreID)
                                    .AddWithValue("AcCompanyID", calteVanOrder.AcCompanyID)
                                    .AddWithValue("SG_Order_ID", calteVanOrder.SG_Order_ID)
                                    .AddWithValue("SG_Invoice_No", calteVanOrder.SG_Invoice_No)
                                    .AddWithValue("SG_Customer_ID", calteVanOrder.SG_Customer_ID)
                                    .AddWithValue("SG_FirstName", calteVanOrder.SG_FirstName)
                                    .AddWithValue("SG_Lastname", calteVanOrder.SG_Lastname)
                                    .AddWithValue("SG_Telephone", calteVanOrder.SG_Telephone)
                                    .AddWithValue("SG_Fax", calteVanOrder.SG_Fax)
                                    .AddWithValue("SG_Email", calteVanOrder.SG_Email)
                                    .AddWithValue("SG_Order_Status", calteVanOrder.SG_Order_Status)
                                    .AddWithValue("SG_Remark_Status", calteVanOrder.SG_Remark_Status)
                                    .AddWithValue("SG_Remark_Status_ID", calteVanOrder.SG_Remark_Status_ID)
                                    .AddWithValue("SG_Payment_Firstname", calteVanOrder.SG_Payment_Firstname)
                                    .AddWithValue("SG_Payment_Lastname", calteVanOrder.SG_Payment_Lastname)
                                    .AddWithValue("SG_Payment_Company", calteVanOrder.SG_Payment_Company)
                                    .AddWithValue("SG_Payment_Company_Id", calteVanOrder.SG_Payment_Company_Id)
                                    .AddWithValue("SG_Payment_Address_1", calteVanOrder.SG_Payment_Address_1)
                                    .AddWithValue("SG_Payment_Address_2", calteVanOrder.SG_Payment_Address_2)
                                    .AddWithValue("SG_Payment_Postcode", calteVanOrder.SG_Payment_Postcode)
                                    .AddWithValue("SG_Payment_City", calteVanOrder.SG_Payment_City)
                                    .AddWithValue("SG_Payment_Zone_Id", calteVanOrder.SG_Payment_Zone_Id)
                                    .AddWithValue("SG_Payment_Zone", calteVanOrder.SG_Payment_Zone)
                                    .AddWithValue("SG_Payment_Country_Id", calteVanOrder.SG_Payment_Country_Id)
                                    .AddWithValue("SG_Payment_Country", calteVanOrder.SG_Payment_Country)
                                    .AddWithValue("SG_Payment_Address_Format", calteVanOrder.SG_Payment_Address_Format)
                                    .AddWithValue("SG_Payment_Method", calteVanOrder.SG_Payment_Method)
                                    .AddWithValue("SG_Shipping_FirstName", calteVanOrder.SG_Shipping_FirstName)
                                    .AddWithValue("SG_Shipping_LastName", calteVanOrder.SG_Shipping_LastName)
                                    .AddWithValue("SG_Shipping_Company", calteVanOrder.SG_Shipping_Company)
                                    .AddWithValue("SG_Shipping_Telephone", calteVanOrder.SG_Shipping_Telephone)
                                    .AddWithValue("SG_Shipping_Address_1", calteVanOrder.SG_Shipping_Address_1)
                                    .AddWithValue("SG_Shipping_Address_2", calteVanOrder.SG_Shipping_Address_2)
                                    .AddWithValue("SG_Shipping_Postcode", calteVanOrder.SG_Shipping_Postcode)
                                    .AddWithValue("SG_Shipping_City", calteVanOrder.SG_Shipping_City)
                                    .AddWithValue("SG_Shipping_Zone", calteVanOrder.SG_Shipping_Zone)
                                    .AddWithValue("SG_Shipping_Country", calteVanOrder.SG_Shipping_Country)
                                    .AddWithValue("SG_Shipping_Method", calteVanOrder.SG_Shipping_Method)
                                    .AddWithValue("SG_Shipping_Code", calteVanOrder.SG_Shipping_Code)
                                    .AddWithValue("SG_Comment", calteVanOrder.SG_Comment)
                                    .AddWithValue("SG_Total", Convert.ToDecimal(calteVanOrder.SG_Total))
                                    .AddWithValue("SG_Currency_Id", calteVanOrder.SG_Currency_Id)
                                    .AddWithValue("SG_Currency_Code", calteVanOrder.SG_Currency_Code)
                                    .AddWithValue("SG_Currency_Value", Convert.ToDecimal(calteVanOrder.SG_Currency_Value))
                                    .AddWithValue("SG_Date_Added", Convert.ToDateTime(calteVanOrder.SG_Date_Added))
                                    .AddWithValue("SG_Order_Weight", calteVanOrder.SG_Order_Weight)
                                    .AddWithValue("SG_Marketplace_Order_Id", calteVanOrder.SG_Marketplace_Order_Id)
                                    .AddWithValue("SG_Channel_Name", calteVanOrder.SG_Channel_Name)
                                    .AddWithValue("SG_Shipping_Total", Convert.ToDecimal(calteVanOrder.SG_Shipping_Total))
                                    .AddWithValue("SG_Tax_Enable", calteVanOrder.SG_Tax_Enable)
                                    .AddWithValue("SG_Tax_Type", calteVanOrder.SG_Tax_Type)
                                    .AddWithValue("SG_Sub_Total", Convert.ToDecimal(calteVanOrder.SG_Sub_Total))
                                    .AddWithValue("OrderDate", Convert.ToDateTime(calteVanOrder.OrderDate))
                                    ' All three procedures receive the fixed user ID SMART for the
                                    ' rows this method writes.
                                    .AddWithValue("UserID", "SMART")

                                End With
                                cmdNew.ExecuteNonQuery()
                                End Using

                                'ADD ORDER D
                                Dim nItemNo As Integer = 1
                                ' Product lines are numbered from 1 in the order they are
                                ' received: the first product gets ItemNo 1, the second gets 2,
                                ' and numbering restarts for each order.
                                For Each itm2D In itm2.Products
                                    ' The same calteVanOrder object is reused for every line. A
                                    ' new line ID is created per product on each run, so an order
                                    ' downloaded again sends different AcCalteVanOrderDID values
                                    ' each time.
                                    calteVanOrder.AcCalteVanOrderDID = Guid.NewGuid.ToString()

                                    calteVanOrder.ItemNo = nItemNo
                                    ' Stock and unit IDs are always sent empty from here. Nothing
                                    ' in this method fills them.
                                    calteVanOrder.AcStockID = String.Empty
                                    calteVanOrder.AcStockUOMID = String.Empty
                                    calteVanOrder.SG_Product_Id = itm2D.Product_Id
                                    calteVanOrder.SG_Name = itm2D.Name
                                    calteVanOrder.SG_Additional_Info = itm2D.Additional_Info
                                    calteVanOrder.SG_Quantity = Convert.ToInt32(itm2D.Quantity)
                                    ' These overwrite the order-level currency fields on the
                                    ' shared object with the product's own values. The header has
                                    ' already been sent, so it keeps the order-level values.
                                    calteVanOrder.SG_Currency_Code = itm2D.Currency_Code
                                    calteVanOrder.SG_Currency_Value = Convert.ToDecimal(itm2D.Currency_Value)
                                    calteVanOrder.SG_Unit_Price = Convert.ToDecimal(itm2D.Unit_Price)
                                    calteVanOrder.SG_Total_Price = Convert.ToDecimal(itm2D.Total_Price)
                                    calteVanOrder.SG_GST = Convert.ToDecimal(itm2D.GST)

                                    ' Reset before each product so one product's option values
                                    ' don't carry over into the next. A product with no options
                                    ' sends both fields empty.
                                    calteVanOrder.SG_Variant_SKU = String.Empty
                                    calteVanOrder.SG_Option_Value_ID = String.Empty
                                    ' Each option overwrites the previous one, so when a product
                                    ' has several options only the last option's SKU and value ID
                                    ' are stored.
                                    For Each objItem In itm2D.Option
                                        calteVanOrder.SG_Variant_SKU = objItem.SKU
                                        calteVanOrder.SG_Option_Value_ID = objItem.Option_Value_Id
                                    Next

                                    ' ItemNo was already assigned above, so the row written below
                                    ' carries the number from before this increment.
                                    nItemNo = nItemNo + 1

                                    ' Each product line is written in its own call. It is linked
                                    ' to the header by AcCalteVanOrderMID and also carries the
                                    ' store, company and SG_Order_ID.
                                    Using cmdNew2 As New SqlCommand("pfims51000AcCalteVanOrderDAddNewUpdateExists", strConnection)
                                    cmdNew2.CommandType = CommandType.StoredProcedure
                                    cmdNew2.CommandTimeout = 600
                                    With cmdNew2.Parameters
                                        .AddWithValue("AcCalteVanOrderDID", calteVanOrder.AcCalteVanOrderDID)
                                        .AddWithValue("AcCalteVanOrderMID", calteVanOrder.AcCalteVanOrderMID)
                                        .AddWithValue("AcCalteVanStoreID", calteVanOrder.AcCalteVanStoreID)
                                        .AddWithValue("ItemNo", calteVanOrder.ItemNo)
                                        .AddWithValue("AcCompanyID", calteVanOrder.AcCompanyID)
                                        .AddWithValue("AcStockID", calteVanOrder.AcStockID)
                                        .AddWithValue("AcStockUOMID", calteVanOrder.AcStockUOMID)
                                        .AddWithValue("SG_Order_ID", calteVanOrder.SG_Order_ID)
                                        .AddWithValue("SG_Product_Id", calteVanOrder.SG_Product_Id)
                                        .AddWithValue("SG_Name", calteVanOrder.SG_Name)
                                        .AddWithValue("SG_Additional_Info", calteVanOrder.SG_Additional_Info)
                                        .AddWithValue("SG_Quantity", Convert.ToInt32(calteVanOrder.SG_Quantity))
                                        .AddWithValue("SG_Currency_Code", calteVanOrder.SG_Currency_Code)
                                        .AddWithValue("SG_Currency_Value", Convert.ToDecimal(calteVanOrder.SG_Currency_Value))
                                        .AddWithValue("SG_Unit_Price", Convert.ToDecimal(calteVanOrder.SG_Unit_Price))
                                        .AddWithValue("SG_Total_Price", Convert.ToDecimal(calteVanOrder.SG_Total_Price))
                                        .AddWithValue("SG_GST", Convert.ToDecimal(calteVanOrder.SG_GST))
                                        .AddWithValue("UserID", "SMART")
                                        .AddWithValue("SG_Variant_SKU", calteVanOrder.SG_Variant_SKU)
                                        .AddWithValue("SG_Option_Value_ID", calteVanOrder.SG_Option_Value_ID)
                                    End With
                                    cmdNew2.ExecuteNonQuery()
                                    End Using

                                Next
                                ' Totals are tied to the order by store, company and SG_Order_ID;
                                ' no AcCalteVanOrderMID is passed. SG_Value goes through as
                                ' received, without conversion. Each total also gets a fresh GUID
                                ' per run.
                                For Each itm2T In itm2.Totals
                                    Using cmdNew4 As New SqlCommand("pfims51000AcCalteVanOrderTotalsAddNewUpdateExists", strConnection)
                                    cmdNew4.CommandType = CommandType.StoredProcedure
                                    cmdNew4.CommandTimeout = 600
                                    With cmdNew4.Parameters
                                        .AddWithValue("AcCalteVanOrderTotalsID", Guid.NewGuid.ToString)
                                        .AddWithValue("AcCalteVanStoreID", calteVanOrder.AcCalteVanStoreID)
                                        .AddWithValue("AcCompanyID", calteVanOrder.AcCompanyID)
                                        .AddWithValue("SG_Order_ID", calteVanOrder.SG_Order_ID)
                                        .AddWithValue("SG_Title", itm2T.Title)
                                        .AddWithValue("SG_Text", itm2T.Text)
                                        .AddWithValue("SG_Value", itm2T.Value)
                                        .AddWithValue("SG_Code", itm2T.Code)
                                        .AddWithValue("UserID", "SMART")
                                    End With
                                    cmdNew4.ExecuteNonQuery()
                                    End Using
                                Next
                            End If
                        Next
                    Next
                Else
                    ' Reached only when GetOrdersByDateRange returns False. The caller learns only
                    ' which store failed, as one store ID per line.
                    output.AppendLine(dr.Item("AcCalteVanStoreID").ToString)
                End If
            End If

            myManager = Nothing

            i = i + 1

            ' Empties the settings table so the next store's Fill puts its row at index 0. Without
            ' this, Fill would append, and ds.Rows(0) would keep returning the first store's
            ' settings.
            ds.Clear()
        End While

        ' Store IDs from the failure branch, separated by line breaks. The string is empty when
        ' every fetch succeeded or no store qualified.
        Return output.ToString
    End Function


End Class
