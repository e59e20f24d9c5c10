' Downloads customers for each active store flagged for automatic customer download, using
' SmartCalteVanManager, and upserts them through stored procedures. Each customer gets one master
' row, plus one detail row per address, or a single key-only detail row when it has no addresses.
' A second routine generates customer invoices for unmatched orders of flagged stores, skipping
' stores whose lock flag is set and holding that lock around each store's pass. A third routine
' runs one stock minimum-level procedure. All methods share the caller's connection and never open
' or close it, so it must already be open for the ExecuteNonQuery calls.
Imports CsvHelper
Imports DevExpress.Office.History
Imports DevExpress.Utils.CodedUISupport
Imports DevExpress.XtraEditors.Filtering
Imports Newtonsoft.Json.Linq
Imports SmartAccLibrary
Imports Stimulsoft.Base
Imports Stimulsoft.Report.Styles
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Web

Partial Public Class SmartSyncManager
#Region "CALTEVAN COMPANY"

    ''' <summary>
    ''' Returns the IDs of stores whose GetCustomers call returned False, one per line, or an empty
    ''' string when every store succeeded or none qualified. A failed fetch does not stop the loop,
    ''' but any exception thrown while saving ends the whole run.
    ''' </summary>
    Public Function DoProcess_Download_CalteVan_Customers(ByVal paramConnection As SqlClient.SqlConnection) As String

        Dim Connection As SqlClient.SqlConnection
        Connection = paramConnection

        Dim tblList As New DataTable
        ' Only stores that are active, have an ID and have automatic customer download switched on
        ' are read.
        Using da As New SqlClient.SqlDataAdapter("SELECT * FROM AcCalteVanStore WHERE IsActive = 'Y' AND AcCalteVanStoreID IS NOT NULL AND IsAutoDownloadCustomers = 'Y'", Connection)
            da.Fill(tblList)
            ' DoEvents lets the UI process pending messages between the long database steps.
            Application.DoEvents()
        End Using

        Dim DRIndex As Integer = 0
        Dim strStringBuilder As New StringBuilder
        While DRIndex < tblList.Rows.Count
            Dim DRCrr As DataRow = tblList.Rows(DRIndex)

            ' A new store wrapper and API manager are built for every row, so no API state carries
            ' over between stores.
            Dim sgStoreM As New SmartCalteVanStore(DRCrr)
            Dim CalteVanManager As New SmartCalteVanManager(sgStoreM)

            Dim lstOrderResponds As New List(Of SmartCalteVan_CustomerAPI_GetCustomers)

            Dim strErrMsg As String = String.Empty
            Dim strOrderId As String = String.Empty
            ' These values are reset for each store and are not read again after the call.
            Dim iCurrentPage As Long = 0

            ' Each response in lstOrderResponds carries its own Data collection, and all of them
            ' feed the same save loop.
            If CalteVanManager.GetCustomers(lstOrderResponds, strErrMsg, strOrderId, iCurrentPage) Then
                For Each vRespond As SmartCalteVan_CustomerAPI_GetCustomers In lstOrderResponds
                    For Each vCustomer As SmartCalteVan_CustomerAPI_GetCustomers_Customer In vRespond.Data
                        Dim newAcCalteVanCustomerM As New AcCalteVanCustomerM
                        With newAcCalteVanCustomerM
                            ' The master ID comes from SmartLib for the company, store and
                            ' customer triple. Detail rows, by contrast, get a new GUID each time.
                            .AcCalteVanCustomerMID = SmartLib.GetCalteVanNewCustomerTransactionID(DRCrr("AcCompanyID").ToString, sgStoreM.AcCalteVanStoreID, vCustomer.customer_id, Connection)
                            .AcCalteVanStoreID = sgStoreM.AcCalteVanStoreID
                            .AcCompanyID = DRCrr("AcCompanyID").ToString

                            ' The status check ignores case, so "disabled" and "DISABLED" both
                            ' give "N". A null or any other status gives "Y".
                            If vCustomer.status IsNot Nothing AndAlso vCustomer.status.ToUpper = "DISABLED" Then
                                .IsActive = "N"
                            Else
                                .IsActive = "Y"
                            End If

                            ' CInt throws on a non-numeric ID, which ends the whole run. A null ID
                            ' leaves the property at its default.
                            If vCustomer.customer_id IsNot Nothing Then
                                .SG_CustomerID = CInt(vCustomer.customer_id)
                            End If

                            If vCustomer.customer_group_id IsNot Nothing Then
                                .SG_CustomerGroupID = CInt(vCustomer.customer_group_id)
                            End If

                            .SG_Name = vCustomer.name
                            .SG_Email = vCustomer.email
                            .SG_CustomerGroup = vCustomer.customer_group
                            .SG_Status = vCustomer.status

                            If vCustomer.gender IsNot Nothing Then
                                .SG_Gender = vCustomer.gender
                            End If

                            ' A missing, unparseable or too-early birthday is stored as the
                            ' 1899-01-01 floor. For example, "1850-05-03" becomes 1899-01-01,
                            ' while "1990-02-10" is kept. IsDate and Convert.ToDateTime both parse
                            ' with the current culture.
                            If IsDate(vCustomer.birthday_date) Then
                                If Convert.ToDateTime(vCustomer.birthday_date) > #1899-01-01# Then
                                    .SG_BirthdayDate = Convert.ToDateTime(vCustomer.birthday_date)
                                Else
                                    .SG_BirthdayDate = #1899-01-01#
                                End If
                            Else
                                .SG_BirthdayDate = #1899-01-01#
                            End If

                            ' A null telephone becomes an empty string before Trim, so a missing
                            ' number is stored as "".
                            .SG_Telephone = If(vCustomer.telephone, String.Empty).Trim
                            .SG_RewardPoints = vCustomer.reward_points
                            .SG_TransactionTotals = vCustomer.transaction_total

                            ' Unlike the birthday, a missing or too-early date_added falls back to
                            ' the current local time rather than the floor date.
                            If IsDate(vCustomer.date_added) Then
                                If Convert.ToDateTime(vCustomer.date_added) > #1899-01-01# Then
                                    .SG_DateAdded = Convert.ToDateTime(vCustomer.date_added)
                                Else
                                    .SG_DateAdded = Now()
                                End If
                            Else
                                .SG_DateAdded = Now()
                            End If

                            ' The fixed user ID is copied to every detail row written for this
                            ' customer.
                            .UserID = "SMART"
                        End With
                        ' The master row is saved before its details, and each detail reuses its
                        ' AcCalteVanCustomerMID.
                        DoCustomerSaveToDatabase(newAcCalteVanCustomerM, Connection)

                        'insert detail
                        If vCustomer.addresses.Count = 0 Then
                            ' With no addresses, one detail row holding only the keys and user is
                            ' saved, so every customer still gets a detail row.
                            Dim newAcCalteVanCustomerD As New AcCalteVanCustomerD
                            With newAcCalteVanCustomerD
                                ' A new GUID is made on every run, so the same address gets a
                                ' different detail ID each time it is downloaded.
                                .AcCalteVanCustomerDID = System.Guid.NewGuid.ToString
                                .AcCalteVanCustomerMID = newAcCalteVanCustomerM.AcCalteVanCustomerMID
                                .AcCalteVanStoreID = newAcCalteVanCustomerM.AcCalteVanStoreID
                                .AcCompanyID = newAcCalteVanCustomerM.AcCompanyID
                                .SG_CustomerID = newAcCalteVanCustomerM.SG_CustomerID
                                .UserID = newAcCalteVanCustomerM.UserID
                            End With
                            DoCustomerSaveToDatabase(newAcCalteVanCustomerD, Connection)
                        Else
                            For Each cD As SmartCalteVan_CustomerAPI_GetCustomers_Customer_Address In vCustomer.addresses
                                Dim newAcCalteVanCustomerD As New AcCalteVanCustomerD
                                With newAcCalteVanCustomerD
                                    .AcCalteVanCustomerDID = System.Guid.NewGuid.ToString
                                    .AcCalteVanCustomerMID = newAcCalteVanCustomerM.AcCalteVanCustomerMID
                                    .AcCalteVanStoreID = newAcCalteVanCustomerM.AcCalteVanStoreID
                                    .AcCompanyID = newAcCalteVanCustomerM.AcCompanyID
                                    .SG_CustomerID = newAcCalteVanCustomerM.SG_CustomerID
                                    ' As with the customer ID, a non-numeric address ID makes CInt
                                    ' throw and ends the run.
                                    .SG_AddressID = CInt(cD.address_id)
                                    .SG_FirstName = cD.firstname
                                    .SG_LastName = cD.lastname
                                    .SG_Company = cD.company
                                    .SG_CompanyID = cD.company_id
                                    .SG_Telephone_2 = If(cD.telephone_2, String.Empty).Trim

                                    ' Only the "&amp;" entity is decoded. For example, "A &amp; B"
                                    ' becomes "A & B", while other entities stay as they are.
                                    Dim ad1 As String = Replace(If(cD.address_1, String.Empty).Trim, "&amp;", "&")
                                    ' The second address line gets the same trimming and "&amp;"
                                    ' decoding as the first.
                                    Dim ad2 As String = Replace(If(cD.address_2, String.Empty).Trim, "&amp;", "&")

                                    ' Microsoft.VisualBasic Replace returns Nothing for a
                                    ' zero-length input, so a blank or missing address would
                                    ' become Nothing. These branches turn it back into
                                    ' String.Empty.
                                    If ad1 IsNot Nothing Then
                                        .SG_Address_1 = ad1
                                    Else
                                        .SG_Address_1 = String.Empty
                                    End If

                                    If ad2 IsNot Nothing Then
                                        .SG_Address_2 = ad2
                                    Else
                                        .SG_Address_2 = String.Empty
                                    End If

                                    .SG_Postcode = cD.postcode
                                    .SG_City = cD.city
                                    .SG_Zone_ID = cD.zone_id
                                    .SG_Zone = cD.zone
                                    .SG_Zone_Code = cD.zone_code
                                    .SG_Country_ID = cD.country_id
                                    .SG_Country = cD.country
                                    .UserID = newAcCalteVanCustomerM.UserID
                                End With
                                DoCustomerSaveToDatabase(newAcCalteVanCustomerD, Connection)
                            Next
                        End If

                    Next
                Next
            Else
                'ERROR 
                strStringBuilder.AppendLine(sgStoreM.AcCalteVanStoreID.ToString)
            End If
            ' The index advances whether or not this store's fetch succeeded.
            DRIndex += 1
        End While

        Return strStringBuilder.ToString
    End Function
    ''' <summary>
    ''' Runs pfStockCompanyMinimumLevelUpdate with no parameters and the command's default timeout,
    ''' not the 600 seconds used elsewhere.
    ''' </summary>
    Function DoProcess_Update_Stock_Company_Quantity_Minimum_Level(ByVal paramConnection As SqlClient.SqlConnection) As String

        Dim Connection As SqlClient.SqlConnection
        Connection = paramConnection

        Dim sqlExecuteQuery As New SqlClient.SqlCommand("EXEC pfStockCompanyMinimumLevelUpdate", Connection)
        sqlExecuteQuery.ExecuteNonQuery()

    End Function
    ''' <summary>
    ''' Upserts one master row through a stored procedure. AcCustomerID is sent, but the download
    ''' routine never sets it, so it carries the object's own value.
    ''' </summary>
    Private Sub DoCustomerSaveToDatabase(ByVal paramProduct As AcCalteVanCustomerM, ByVal paramConnection As SqlClient.SqlConnection)
        Dim sqlCmd As New SqlClient.SqlCommand("pfMarketplaceCalteVanCustomerMAddNewUpdateExists", paramConnection)
        With sqlCmd
            .CommandType = CommandType.StoredProcedure
            ' The 600-second timeout lets long procedure runs finish; the same limit is used on
            ' the other stored-procedure calls here.
            .CommandTimeout = 600

            Dim sqlParam As SqlClient.SqlParameterCollection
            sqlParam = .Parameters
            sqlParam.AddWithValue("AcCalteVanCustomerMID", paramProduct.AcCalteVanCustomerMID)
            sqlParam.AddWithValue("AcCalteVanStoreID", paramProduct.AcCalteVanStoreID)
            sqlParam.AddWithValue("AcCompanyID", paramProduct.AcCompanyID)
            sqlParam.AddWithValue("AcCustomerID", paramProduct.AcCustomerID)
            sqlParam.AddWithValue("IsActive", paramProduct.IsActive)
            sqlParam.AddWithValue("SG_CustomerID", paramProduct.SG_CustomerID)
            sqlParam.AddWithValue("SG_CustomerGroupID", paramProduct.SG_CustomerGroupID)
            sqlParam.AddWithValue("SG_Name", paramProduct.SG_Name)
            sqlParam.AddWithValue("SG_Email", paramProduct.SG_Email)
            sqlParam.AddWithValue("SG_CustomerGroup", paramProduct.SG_CustomerGroup)
            sqlParam.AddWithValue("SG_Status", paramProduct.SG_Status)
            sqlParam.AddWithValue("SG_Gender", paramProduct.SG_Gender)
            sqlParam.AddWithValue("SG_BirthdayDate", paramProduct.SG_BirthdayDate)
            sqlParam.AddWithValue("SG_Telephone", paramProduct.SG_Telephone)
            sqlParam.AddWithValue("SG_RewardPoints", paramProduct.SG_RewardPoints)
            sqlParam.AddWithValue("SG_TransactionTotals", paramProduct.SG_TransactionTotals)
            sqlParam.AddWithValue("SG_DateAdded", paramProduct.SG_DateAdded)
            sqlParam.AddWithValue("UserID", paramProduct.UserID)
            .ExecuteNonQuery()
        End With
    End Sub
    ''' <summary>
    ''' Upserts one detail row. SG_TaxID is sent, but the download routine never assigns it.
    ''' </summary>
    Private Sub DoCustomerSaveToDatabase(ByVal paramProduct As AcCalteVanCustomerD, ByVal paramConnection As SqlClient.SqlConnection)
        Dim sqlCmd As New SqlClient.SqlCommand("pfMarketplaceCalteVanCustomerDAddNewUpdateExists", paramConnection)
        With sqlCmd
            .CommandType = CommandType.StoredProcedure
            .CommandTimeout = 600

            Dim sqlParam As SqlClient.SqlParameterCollection
            sqlParam = .Parameters
            sqlParam.AddWithValue("AcCalteVanCustomerDID", paramProduct.AcCalteVanCustomerDID)
            sqlParam.AddWithValue("AcCalteVanCustomerMID", paramProduct.AcCalteVanCustomerMID)
            sqlParam.AddWithValue("AcCalteVanStoreID", paramProduct.AcCalteVanStoreID)
            sqlParam.AddWithValue("AcCompanyID", paramProduct.AcCompanyID)
            sqlParam.AddWithValue("SG_CustomerID", paramProduct.SG_CustomerID)
            sqlParam.AddWithValue("SG_AddressID", paramProduct.SG_AddressID)
            sqlParam.AddWithValue("SG_FirstName", paramProduct.SG_FirstName)
            sqlParam.AddWithValue("SG_LastName", paramProduct.SG_LastName)
            sqlParam.AddWithValue("SG_Company", paramProduct.SG_Company)
            sqlParam.AddWithValue("SG_CompanyID", paramProduct.SG_CompanyID)
            sqlParam.AddWithValue("SG_TaxID", paramProduct.SG_TaxID)
            sqlParam.AddWithValue("SG_Telephone_2", paramProduct.SG_Telephone_2)
            sqlParam.AddWithValue("SG_Address_1", paramProduct.SG_Address_1)
            sqlParam.AddWithValue("SG_Address_2", paramProduct.SG_Address_2)
            sqlParam.AddWithValue("SG_Postcode", paramProduct.SG_Postcode)
            sqlParam.AddWithValue("SG_City", paramProduct.SG_City)
            sqlParam.AddWithValue("SG_Zone_ID", paramProduct.SG_Zone_ID)
            sqlParam.AddWithValue("SG_Zone", paramProduct.SG_Zone)
            sqlParam.AddWithValue("SG_Zone_Code", paramProduct.SG_Zone_Code)
            sqlParam.AddWithValue("SG_Country_ID", paramProduct.SG_Country_ID)
            sqlParam.AddWithValue("SG_Country", paramProduct.SG_Country)
            sqlParam.AddWithValue("UserID", paramProduct.UserID)
            .ExecuteNonQuery()
        End With
    End Sub
    ''' <summary>
    ''' Generates customer invoices for each flagged store's unmatched orders within its day window.
    ''' The builder it returns has nothing appended here.
    ''' </summary>
    Function DoProcess_Generate_CalteVan_CusInvoice(ByVal paramConnection As SqlClient.SqlConnection) As String

        Dim Connection As SqlClient.SqlConnection
        Dim strCustomerID As String = String.Empty
        Dim strOrderID As String = String.Empty
        Dim strPrefix As String = String.Empty
        Connection = paramConnection

        Dim tblList As New DataTable
        ' Only active stores with invoice generation for completed orders switched on are read.
        Using da As New SqlClient.SqlDataAdapter("SELECT * FROM AcCalteVanStore WHERE IsActive = 'Y' AND AcCalteVanStoreID IS NOT NULL AND (IsGenerateCusInvoiceforCompleted = 'Y')", Connection)
            da.Fill(tblList)
            Application.DoEvents()
        End Using

        Dim DRIndex As Integer = 0
        Dim strStringBuilder As New StringBuilder
        Dim iNo As Integer = 0

        Dim dtGenerateInvoiceCheck As New DataTable
        ' The count spans every store. When no order status is marked for invoicing, no store is
        ' processed at all.
        Using da As New SqlClient.SqlDataAdapter("SELECT ISNULL(COUNT(*),0) AS Result FROM AcCalteVanOrderStatus WHERE IsSelectedForInvoice = 'Y'", Connection)
            da.Fill(dtGenerateInvoiceCheck)
            Application.DoEvents()
        End Using

        Dim iCheckCount As Integer = 0

        ' The query yields one row, so the loop just copies its count.
        For Each dr As DataRow In dtGenerateInvoiceCheck.Rows
            iCheckCount = dr("Result")
        Next

        If iCheckCount > 0 Then
            While DRIndex < tblList.Rows.Count
                Dim DRCrr As DataRow = tblList.Rows(DRIndex)
                Dim sgStoreM As New SmartCalteVanStore(DRCrr)

                ' The day setting is negated to look back. For example, 7 gives -7, so the window
                ' starts at midnight seven days ago; 0 starts it at today's midnight. The window
                ' ends today at 23:59:59.
                Dim iSG_IFD As Integer = Convert.ToInt32((DRCrr("SG_InvoiceGeneratedFromDays") * -1))
                Dim dtFromDoDate As DateTime = Now.Date.AddDays(iSG_IFD)

                Dim dtCheck As New DataTable
                ' Reads this store and company's lock flag. Any returned row means the store is
                ' skipped for this run.
                Using cmd As New SqlClient.SqlCommand("SELECT 1 AS Result FROM AcCalteVanStore WHERE IsLockGenerateCusInvoice = 'Y' AND AcCalteVanStoreID = @AcCalteVanStoreID AND AcCompanyID = @AcCompanyID", Connection)
                    cmd.CommandType = CommandType.Text
                    cmd.CommandTimeout = 600
                    cmd.Parameters.AddWithValue("@AcCalteVanStoreID", sgStoreM.AcCalteVanStoreID)
                    cmd.Parameters.AddWithValue("@AcCompanyID", DRCrr("AcCompanyID").ToString)
                    cmd.ExecuteNonQuery()
                    Dim daa As New SqlClient.SqlDataAdapter(cmd)
                    daa.Fill(dtCheck)
                    Application.DoEvents()
                End Using

                ' A locked store is passed over without being unlocked, so the flag stays as it
                ' is.
                If dtCheck.Rows.Count > 0 Then
                    DRIndex += 1
                Else
                    ' The lock is taken before unmatched orders are read and released after every
                    ' order has been sent, or when an error ends the pass, so the whole
                    ' read-and-generate pass runs under it.
                    DoLockGenerateInvoice("CALTEVAN", "Y", sgStoreM.AcCalteVanStoreID, DRCrr("AcCompanyID").ToString, Connection)
                    Try

                    ' The prefix is reset for each store, so one store's prefix never leaks into
                    ' the next.
                    strPrefix = String.Empty
                    ' A setting of "ORDER_ID" or a blank setting gives an empty prefix. Any other
                    ' setting uses SG_CusInvoiceDocumentPrefix; for example, a setting of "CUSTOM"
                    ' with prefix "INV" gives "INV".
                    If Not IsDBNull(DRCrr("SG_CusInvoicePrefixSetting").ToString) Then
                        If Not DRCrr("SG_CusInvoicePrefixSetting").ToString = String.Empty Then
                            If DRCrr("SG_CusInvoicePrefixSetting").ToString <> "ORDER_ID" Then
                                If Not IsDBNull(DRCrr("SG_CusInvoiceDocumentPrefix").ToString) Then
                                    If Not DRCrr("SG_CusInvoiceDocumentPrefix").ToString = String.Empty Then
                                        strPrefix = DRCrr("SG_CusInvoiceDocumentPrefix").ToString
                                    End If
                                End If
                            Else
                                strPrefix = String.Empty
                            End If
                        End If
                    End If

                    Dim dtExecuteQuery As New DataTable
                    ' Fetches this store's unmatched orders whose dates fall within the computed
                    ' window.
                    Using cmd As New SqlClient.SqlCommand("pfMarketplaceCalteVanGetUnmatchedOrders", Connection)
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = 600
                        cmd.Parameters.AddWithValue("@AcCompanyID", DRCrr("AcCompanyID").ToString)
                        cmd.Parameters.AddWithValue("@AcCalteVanStoreID", sgStoreM.AcCalteVanStoreID)
                        cmd.Parameters.AddWithValue("@OrderDateFrom", dtFromDoDate)
                        cmd.Parameters.AddWithValue("@OrderDateTo", New Date(Now.Year, Now.Month, Now.Day, 23, 59, 59))
                        cmd.ExecuteNonQuery()
                        Dim daa As New SqlClient.SqlDataAdapter(cmd)
                        daa.Fill(dtExecuteQuery)
                        Application.DoEvents()
                    End Using

                    For Each drResult As DataRow In dtExecuteQuery.Rows
                        ' Rows with a blank order ID or customer ID are skipped without any
                        ' record.
                        If (Not drResult("SG_Order_ID").ToString = String.Empty) And (Not drResult("CustomerID").ToString = String.Empty) Then
                            strCustomerID = drResult("CustomerID").ToString
                            strOrderID = drResult("SG_Order_ID").ToString

                            ' Each order gets its own procedure call, so one order's invoice does
                            ' not depend on the others.
                            Using cmd As New SqlClient.SqlCommand("pfMarketplaceCalteVanOrderGenerateCustomerInvoice", Connection)
                                cmd.CommandType = CommandType.StoredProcedure
                                cmd.CommandTimeout = 600
                                With cmd.Parameters
                                    .AddWithValue("@OrderID", strOrderID)
                                    .AddWithValue("@AcCompanyID", DRCrr("AcCompanyID").ToString)
                                    .AddWithValue("@StoreID", sgStoreM.AcCalteVanStoreID)
                                    .AddWithValue("@CustomerID", strCustomerID)
                                    ' The same fixed AcDocumentDID value is passed for every
                                    ' order.
                                    .AddWithValue("@AcDocumentDID", "2060")
                                    .AddWithValue("@Prefix", strPrefix)
                                End With
                                ' An exception here stops the remaining orders for this store. The
                                ' Finally block still releases the lock before the exception
                                ' leaves the method.
                                cmd.ExecuteNonQuery()
                            End Using
                        End If
                    Next

                    Finally
                    ' The lock is always set back to "N", whether the pass finishes or an
                    ' exception is thrown. An exception still ends the loop over stores.
                    DoLockGenerateInvoice("CALTEVAN", "N", sgStoreM.AcCalteVanStoreID, DRCrr("AcCompanyID").ToString, Connection)
                    End Try
                    ' The index moves on only after the lock has been released for this store.
                    DRIndex += 1
                End If

            End While
        End If

        Return strStringBuilder.ToString
    End Function
#End Region
End Class
