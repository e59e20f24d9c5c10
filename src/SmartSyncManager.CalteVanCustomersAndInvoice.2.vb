' Downloads data from an online store service and an ERP service, writing the results into SQL
' Server through stored procedures on the caller's connection. Each public routine reads the store
' rows enabled for one kind of download and processes them one store at a time. It returns the
' text it gathered about stores that failed, which is empty when none did. The customer routine
' saves one master row per customer and then its detail rows. The two ERP routines drive the
' shared progress bar and label, so both must be assigned first, and every save needs the passed
' connection to be open.
Imports System.Net.Http
Imports DevExpress.XtraEditors
Imports Newtonsoft.Json

Partial Public Class SmartSyncManager

    ''' <summary>
    ''' Progress bar used by both ERP routines; its Maximum is set to that store's total count and
    ''' its Position follows the running count.
    ''' </summary>
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    ''' <summary>
    ''' Label that shows the store description and a running count, such as "[Main] [3/120]" for the
    ''' third of 120 records.
    ''' </summary>
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl

    ''' <summary>
    ''' Returns one line per store whose GetCustomers call returned False, holding that store's ID.
    ''' Exceptions from the lookups or saves are not caught here, so one failure ends the whole run.
    ''' </summary>
    Public Function DoProcess_Download_CalteVan_Customers(paramConnection As System.Data.SqlClient.SqlConnection) As String

        Dim SQL2 As String
        Dim Connection As System.Data.SqlClient.SqlConnection = paramConnection
        Dim Ds As New DataTable

        ' Only active stores with automatic customer download switched on are read; rows with a
        ' null store ID are skipped.
        SQL2 = "SELECT * FROM AcCalteVanStore WHERE IsActive = 'Y' AND AcCalteVanStoreID IS NOT NULL AND IsAutoDownloadCustomers = 'Y'"
        Using Da As New SqlClient.SqlDataAdapter(SQL2, Connection)
            Da.Fill(Ds)
            ' Lets the window repaint after a fill that may be slow.
            System.Windows.Forms.Application.DoEvents()
        End Using

        Dim iCount As Integer
        iCount = 0

        Dim strMessage As Text.StringBuilder
        strMessage = New Text.StringBuilder

        ' Index loop over the fetched rows; with zero rows the body never runs and an empty string
        ' is returned.
        Do While iCount <= Ds.Rows.Count - 1

            Dim dr As DataRow = Ds.Rows(iCount)
            Dim STR = New SmartCalteVanStore(dr)

            Dim [lib] As SmartCalteVanManager

            ' The manager is built from the store wrapper, so each store's API calls use that
            ' store's own settings.
            [lib] = New SmartCalteVanManager(STR)

            Dim SGC As List(Of SmartCalteVan_CustomerAPI_GetCustomers)

            Dim strError As String = String.Empty, strSuccess As String = String.Empty
            Dim iTotalRecord As Long = 0

            SGC = New List(Of SmartCalteVan_CustomerAPI_GetCustomers)

            ' Only the Boolean result decides success; on True, SGC holds one or more response
            ' objects, each with its own Data collection of customers.
            If [lib].GetCustomers(SGC, strError, strSuccess, iTotalRecord) = True Then

                For Each data In SGC

                    For Each dataC In data.Data
                        Dim mItem As AcCalteVanCustomerM = New AcCalteVanCustomerM
                        With mItem

                            ' The master ID comes from a lookup keyed on company, store and remote
                            ' customer ID, and every detail row below reuses it.
                            .AcCalteVanCustomerMID = SmartLib.GetCalteVanNewCustomerTransactionID(dr("AcCompanyID").ToString, STR.AcCalteVanStoreID, dataC.customer_id, Connection)
                            .AcCalteVanStoreID = STR.AcCalteVanStoreID
                            .AcCompanyID = dr("AcCompanyID").ToString

                            ' The comparison ignores case; any status other than DISABLED, including
                            ' a missing one, marks the customer active.
                            If dataC.status IsNot Nothing AndAlso dataC.status.ToUpper = "DISABLED" Then
                                .IsActive = "N"
                            Else
                                .IsActive = "Y"
                            End If

                            ' A null customer ID, group ID or gender leaves that property at its
                            ' default instead of overwriting it.
                            If dataC.customer_id IsNot Nothing Then .SG_CustomerID = dataC.customer_id
                            If dataC.customer_group_id IsNot Nothing Then .SG_CustomerGroupID = dataC.customer_group_id
                            .SG_Name = dataC.name
                            .SG_Email = dataC.email
                            .SG_CustomerGroup = dataC.customer_group
                            .SG_Status = dataC.status
                            If dataC.gender IsNot Nothing Then .SG_Gender = dataC.gender
                            ' A birthday is kept only if it parses and falls after 1/1/1899;
                            ' "1880-05-01" parses but fails the check, and an empty value fails
                            ' IsDate, so both are stored as 1/1/1899.
                            If IsDate(dataC.birthday_date) AndAlso Convert.ToDateTime(dataC.birthday_date) > #1/1/1899# Then
                                .SG_BirthdayDate = Convert.ToDateTime(dataC.birthday_date)
                            Else
                                .SG_BirthdayDate = #1/1/1899#
                            End If
                            ' A null phone number becomes an empty string before Trim, which would
                            ' otherwise throw.
                            .SG_Telephone = If(dataC.telephone, String.Empty).Trim
                            .SG_RewardPoints = dataC.reward_points
                            .SG_TransactionTotals = dataC.transaction_total
                            ' Unlike the birthday, a missing or unusable date added falls back to
                            ' the current time rather than 1/1/1899.
                            If IsDate(dataC.date_added) AndAlso Convert.ToDateTime(dataC.date_added) > #1/1/1899# Then
                                .SG_DateAdded = Convert.ToDateTime(dataC.date_added)
                            Else
                                .SG_DateAdded = Date.Now
                            End If
                            ' This user ID is copied onto every detail row saved for the customer.
                            .UserID = "SMART"

                            ' The master is saved before its details, so the master ID the detail
                            ' rows carry is already stored.
                            DoCustomerSaveToDatabase(mItem, Connection)

                            ' A customer with no addresses still gets one detail row carrying only
                            ' the key fields.
                            If dataC.addresses.Count = 0 Then

                                Dim dItem As AcCalteVanCustomerD = New AcCalteVanCustomerD

                                With dItem

                                    ' A fresh GUID is made for each detail row on every run, so
                                    ' detail IDs are never reused between runs.
                                    .AcCalteVanCustomerDID = Guid.NewGuid.ToString
                                    .AcCalteVanCustomerMID = mItem.AcCalteVanCustomerMID
                                    .AcCalteVanStoreID = mItem.AcCalteVanStoreID
                                    .AcCompanyID = mItem.AcCompanyID
                                    .SG_CustomerID = mItem.SG_CustomerID
                                    .UserID = mItem.UserID

                                    DoCustomerSaveToDatabase(dItem, Connection)

                                End With

                            Else

                                For Each dataB In dataC.addresses

                                    Dim dItem As AcCalteVanCustomerD = New AcCalteVanCustomerD

                                    With dItem

                                        .AcCalteVanCustomerDID = Guid.NewGuid.ToString
                                        .AcCalteVanCustomerMID = mItem.AcCalteVanCustomerMID
                                        .AcCalteVanStoreID = mItem.AcCalteVanStoreID
                                        .AcCompanyID = mItem.AcCompanyID
                                        .SG_CustomerID = mItem.SG_CustomerID

                                        .SG_AddressID = dataB.address_id
                                        .SG_FirstName = dataB.firstname
                                        .SG_LastName = dataB.lastname
                                        .SG_Company = dataB.company
                                        .SG_CompanyID = dataB.company_id
                                        .SG_Telephone_2 = If(dataB.telephone_2, String.Empty).Trim

                                        ' Only the &amp; entity is turned back into "&"; any other
                                        ' HTML entity is stored unchanged.
                                        Dim strAddress1 As String = Replace(If(dataB.address_1, String.Empty).Trim, "&amp;", "&")
                                        Dim strAddress2 As String = Replace(If(dataB.address_2, String.Empty).Trim, "&amp;", "&")
                                        ' The Visual Basic Replace function returns Nothing for an
                                        ' empty input, so a blank address would come back as
                                        ' Nothing; this resets it to an empty string.
                                        If strAddress1 IsNot Nothing Then .SG_Address_1 = strAddress1 Else .SG_Address_1 = String.Empty
                                        If strAddress2 IsNot Nothing Then .SG_Address_2 = strAddress2 Else .SG_Address_2 = String.Empty
                                        .SG_Postcode = dataB.postcode
                                        .SG_City = dataB.city
                                        .SG_Zone_ID = dataB.zone_id
                                        .SG_Zone = dataB.zone
                                        .SG_Zone_Code = dataB.zone_code
                                        .SG_Country_ID = dataB.country_id
                                        .SG_Country = dataB.country

                                        .UserID = mItem.UserID

                                    End With

                                    DoCustomerSaveToDatabase(dItem, Connection)

                                Next

                            End If

                        End With

                    Next

                Next

            Else
                ' The store ID, not the error text, is what gets reported for a failed store.
                strMessage.AppendLine(STR.AcCalteVanStoreID.ToString)
            End If

            iCount += 1

        Loop

        Return strMessage.ToString

    End Function
    ''' <summary>
    ''' Saves one customer master through a stored procedure, passing each property under its own
    ''' name. The command allows up to 600 seconds and runs on the caller's connection.
    ''' </summary>
    Private Sub DoCustomerSaveToDatabase(paramProduct As AcCalteVanCustomerM, paramConnection As SqlClient.SqlConnection)

        Dim com As New SqlClient.SqlCommand("pfMarketplaceCalteVanCustomerMAddNewUpdateExists", paramConnection)
        com.CommandType = CommandType.StoredProcedure
        com.CommandTimeout = 600

        With com.Parameters

            .AddWithValue("AcCalteVanCustomerMID", paramProduct.AcCalteVanCustomerMID)
            .AddWithValue("AcCalteVanStoreID", paramProduct.AcCalteVanStoreID)
            .AddWithValue("AcCompanyID", paramProduct.AcCompanyID)
            ' AcCustomerID is not assigned by the download routine, so it sends whatever the
            ' object holds by default.
            .AddWithValue("AcCustomerID", paramProduct.AcCustomerID)
            .AddWithValue("IsActive", paramProduct.IsActive)

            .AddWithValue("SG_CustomerID", paramProduct.SG_CustomerID)
            .AddWithValue("SG_CustomerGroupID", paramProduct.SG_CustomerGroupID)
            .AddWithValue("SG_Name", paramProduct.SG_Name)
            .AddWithValue("SG_Email", paramProduct.SG_Email)
            .AddWithValue("SG_CustomerGroup", paramProduct.SG_CustomerGroup)
            .AddWithValue("SG_Status", paramProduct.SG_Status)
            .AddWithValue("SG_Gender", paramProduct.SG_Gender)
            .AddWithValue("SG_BirthdayDate", paramProduct.SG_BirthdayDate)
            .AddWithValue("SG_Telephone", paramProduct.SG_Telephone)
            .AddWithValue("SG_RewardPoints", paramProduct.SG_RewardPoints)
            .AddWithValue("SG_TransactionTotals", paramProduct.SG_TransactionTotals)
            .AddWithValue("SG_DateAdded", paramProduct.SG_DateAdded)

            .AddWithValue("UserID", paramProduct.UserID)

        End With

        com.ExecuteNonQuery()

    End Sub
    ''' <summary>
    ''' Saves one customer detail (address) row through a stored procedure, passing each property by
    ''' name. It runs on the caller's connection with a 600-second timeout.
    ''' </summary>
    Private Sub DoCustomerSaveToDatabase(paramProduct As AcCalteVanCustomerD, paramConnection As SqlClient.SqlConnection)

        Dim com As New SqlClient.SqlCommand("pfMarketplaceCalteVanCustomerDAddNewUpdateExists", paramConnection)
        com.CommandType = CommandType.StoredProcedure
        com.CommandTimeout = 600

        With com.Parameters

            .AddWithValue("AcCalteVanCustomerDID", paramProduct.AcCalteVanCustomerDID)
            .AddWithValue("AcCalteVanCustomerMID", paramProduct.AcCalteVanCustomerMID)
            .AddWithValue("AcCalteVanStoreID", paramProduct.AcCalteVanStoreID)
            .AddWithValue("AcCompanyID", paramProduct.AcCompanyID)
            .AddWithValue("SG_CustomerID", paramProduct.SG_CustomerID)

            .AddWithValue("SG_AddressID", paramProduct.SG_AddressID)
            .AddWithValue("SG_FirstName", paramProduct.SG_FirstName)
            .AddWithValue("SG_LastName", paramProduct.SG_LastName)
            .AddWithValue("SG_Company", paramProduct.SG_Company)
            .AddWithValue("SG_CompanyID", paramProduct.SG_CompanyID)
            ' SG_TaxID is not filled by the download routine, so the object's default value is
            ' passed.
            .AddWithValue("SG_TaxID", paramProduct.SG_TaxID)
            .AddWithValue("SG_Telephone_2", paramProduct.SG_Telephone_2)

            .AddWithValue("SG_Address_1", paramProduct.SG_Address_1)
            .AddWithValue("SG_Address_2", paramProduct.SG_Address_2)
            .AddWithValue("SG_Postcode", paramProduct.SG_Postcode)
            .AddWithValue("SG_City", paramProduct.SG_City)
            .AddWithValue("SG_Zone_ID", paramProduct.SG_Zone_ID)
            .AddWithValue("SG_Zone", paramProduct.SG_Zone)
            .AddWithValue("SG_Zone_Code", paramProduct.SG_Zone_Code)
            .AddWithValue("SG_Country_ID", paramProduct.SG_Country_ID)
            .AddWithValue("SG_Country", paramProduct.SG_Country)

            .AddWithValue("UserID", paramProduct.UserID)

        End With

        com.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Downloads items for each ERP store with item download enabled, then runs the optional
    ''' stock-ID and barcode matching procedures. An exception inside a store's Try adds its message
    ''' to the result and processing goes on with the next store.
    ''' </summary>
    Public Function DoProcess_Download_CalteVanERP_Items(paramConnection As System.Data.SqlClient.SqlConnection) As String

        Dim SQL2 As String
        Dim Connection As System.Data.SqlClient.SqlConnection = paramConnection
        Dim Ds As New DataTable

        SQL2 = "SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND IsAutoDownloadItems = 'Y'"
        Using Da As New SqlClient.SqlDataAdapter(SQL2, Connection)
            Da.Fill(Ds)
            System.Windows.Forms.Application.DoEvents()
        End Using

        Dim iCount As Integer
        iCount = 0

        Dim strMessage As Text.StringBuilder
        strMessage = New Text.StringBuilder

        Do While iCount <= Ds.Rows.Count - 1

            Dim dr As DataRow = Ds.Rows(iCount)
            Dim STR = New SmartCalteVanERPStore(dr)

            ' The ERP manager gets both the store and the connection, and the helper does the list
            ' and per-item calls through it.
            Dim [lib] As New CalteVanERP.SmartCalteVanERPManager(STR, paramConnection)

            Dim helper = New SmartCalteVanERPHelper([lib])

            Try

                Dim lst As List(Of CalteVanERP.POCO.GetItemList_ResponseParam) = New List(Of CalteVanERP.POCO.GetItemList_ResponseParam)

                ' The helper returns a list of response pages, each holding its own item_list
                ' array.
                lst = helper.GetCalteVanERPItemList

                Dim iTotalItem As Integer = 0
                Dim iCountItem As Integer = 0

                For Each item In lst

                    If item IsNot Nothing Then
                        If item.response IsNot Nothing Then

                            ' Null pages and pages with no response are skipped both here and in
                            ' the download loop, so the total matches the number of items
                            ' downloaded.
                            iTotalItem = iTotalItem + item.response.item_list.Length

                        End If
                    End If

                Next

                ' Position is not reset here; it is set directly from the running count below, so
                ' it starts over from 1 for each store.
                pbarMaster.Properties.Maximum = iTotalItem

                For Each item In lst
                    If item IsNot Nothing AndAlso item.response IsNot Nothing Then

                        For Each itm In item.response.item_list
                            iCountItem += 1
                            lblProgress.Text = $"Downloading from CalteVan ERP [{STR.AcCalteVanERPStoreDesc}] [{iCountItem.ToString}/{iTotalItem.ToString}]..."
                            pbarMaster.Position = iCountItem
                            ' Lets the window repaint and handle input between per-item downloads.
                            System.Windows.Forms.Application.DoEvents()
                            ' Each item is fetched and saved one by one using the ID from the list
                            ' page.
                            helper.DownloadAndSaveItemByID(STR.AcCalteVanERPStoreID, STR.AcCompanyID, itm.item_id, Connection)

                        Next

                    End If
                Next

                ' Matching runs only after every item for the store is saved and only if nothing
                ' threw earlier for this store; when both flags are "Y", stock-ID matching runs
                ' before barcode matching.
                If dr("IsMatchWithStockID").ToString = "Y" Then

                    Dim com As New SqlClient.SqlCommand("pfMarketplaceCalteVanERPItemMatchStock", Connection)

                    com.CommandType = CommandType.StoredProcedure
                    com.CommandTimeout = 600

                    With com.Parameters

                        .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                        .AddWithValue("AcCalteVanERPStoreID", STR.AcCalteVanERPStoreID)

                    End With

                    com.ExecuteNonQuery()

                End If

                ' Barcode matching uses the same company and store parameters as stock-ID
                ' matching.
                If dr("IsMatchWithBarcode").ToString = "Y" Then

                    Dim com As New SqlClient.SqlCommand("pfMarketplaceCalteVanERPItemMatchBarcode", Connection)

                    com.CommandType = CommandType.StoredProcedure
                    com.CommandTimeout = 600

                    With com.Parameters

                        .AddWithValue("AcCompanyID", dr("AcCompanyID").ToString)
                        .AddWithValue("AcCalteVanERPStoreID", STR.AcCalteVanERPStoreID)

                    End With

                    com.ExecuteNonQuery()

                End If

            Catch ex As Exception
                ' Only the exception message is kept, with no store ID, so the returned text does
                ' not say which store failed.
                strMessage.AppendLine(ex.Message)
            End Try

            iCount += 1

        Loop

        Return strMessage.ToString

    End Function
    ''' <summary>
    ''' Downloads products for each ERP store with product download enabled, saving each product by
    ''' ID. It works like the item routine but has no matching step and moves the progress bar by
    ''' increments.
    ''' </summary>
    Public Function DoProcess_Download_CalteVanERP_Products(paramConnection As System.Data.SqlClient.SqlConnection) As String

        Dim SQL2 As String
        Dim Connection As System.Data.SqlClient.SqlConnection = paramConnection
        Dim Ds As New DataTable

        ' Uses the same store table as the item download but checks the products flag instead.
        SQL2 = "SELECT * FROM AcCalteVanERPStore WHERE IsActive = 'Y' AND AcCalteVanERPStoreID IS NOT NULL AND IsAutoDownloadProducts = 'Y'"
        Using Da As New SqlClient.SqlDataAdapter(SQL2, Connection)
            Da.Fill(Ds)
            System.Windows.Forms.Application.DoEvents()
        End Using

        Dim iCount As Integer
        iCount = 0

        Dim strMessage As Text.StringBuilder
        strMessage = New Text.StringBuilder

        Do While iCount <= Ds.Rows.Count - 1

            Dim dr As DataRow = Ds.Rows(iCount)
            Dim STR = New SmartCalteVanERPStore(dr)
            Dim [lib] As New CalteVanERP.SmartCalteVanERPManager(STR, paramConnection)
            Dim helper As New SmartCalteVanERPHelper([lib])

            Try

                Dim lst As List(Of CalteVanERP.POCO.GetProductList_ResponseParam) = New List(Of CalteVanERP.POCO.GetProductList_ResponseParam)

                lst = helper.GetCalteVanERPProductList

                Dim iTotalProduct As Integer = 0
                Dim iCountProduct As Integer = 0

                For Each item In lst
                    iTotalProduct = iTotalProduct + item.response.product_list.Length
                Next

                ' Position must start at 0 because the loop below adds 1 per product; with 50
                ' products it ends at 50, equal to Maximum.
                pbarMaster.Position = 0
                pbarMaster.Properties.Maximum = iTotalProduct

                For Each item In lst
                    For Each itm In item.response.product_list
                        iCountProduct += 1
                        ' Moves the bar one step per product; it stays in step with iCountProduct
                        ' because both start from zero for each store.
                        pbarMaster.Position += 1
                        lblProgress.Text = $"Downloading from CalteVan ERP [{STR.AcCalteVanERPStoreDesc}] [{iCountProduct.ToString}/{iTotalProduct.ToString}]..."
                        System.Windows.Forms.Application.DoEvents()
                        ' Each product is fetched and saved on its own using the ID from the list
                        ' page.
                        helper.DownloadAndSaveProductByID(STR.AcCalteVanERPStoreID, STR.AcCompanyID, itm.product_id, Connection)

                    Next
                Next

            Catch ex As Exception
                ' The exception message is added and the loop moves on to the next store; products
                ' already saved for this store remain saved.
                strMessage.AppendLine(ex.Message)
            End Try

            iCount += 1

        Loop

        ' The text is empty when no store threw an exception.
        Return strMessage.ToString

    End Function

End Class
