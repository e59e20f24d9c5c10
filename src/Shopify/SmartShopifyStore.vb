Imports System.Globalization

Namespace Shopify
    ''' <summary>
    ''' Settings of one Shopify store (a row of AcShopifyStore). The shop domain, the API version
    ''' and the app's Client ID / Client secret make the Admin API endpoint and the token request;
    ''' the SHP_ columns hold the download, invoice and sync settings and the sync anchors.
    ''' </summary>
    Public Class SmartShopifyStore

        ''' <summary>
        ''' Every field is set only by the constructor and is exposed through read-only properties.
        ''' Text-backed fields hold trimmed strings, and a missing or DBNull column leaves them
        ''' empty.
        ''' </summary>
        Private FAcShopifyStoreID As String = String.Empty
        Private FAcCompanyID As String = String.Empty
        Private FAcLocationID As String = String.Empty
        Private FShopDomain As String = String.Empty
        Private FClientID As String = String.Empty
        Private FClientSecret As String = String.Empty
        Private FAccessToken As String = String.Empty
        Private FAPIVersion As String = String.Empty
        Private FLastServedAPIVersion As String = String.Empty
        Private FLocationGID As String = String.Empty
        ''' <summary>
        ''' This default stays in force unless the row has a non-blank ShopifyInventoryQuantityName
        ''' value.
        ''' </summary>
        Private FInventoryQuantityName As String = "available"
        Private FAutoSyncQuantitySelection As String = String.Empty
        ''' <summary>
        ''' The property returns this same list instance, so a caller that adds to or clears it
        ''' changes this object's list.
        ''' </summary>
        Private FAcceptedSourceNames As New List(Of String)
        Private FIsAutoDownloadOrders As Boolean
        Private FOrderDownloadFromDays As Integer
        Private FInvoiceGeneratedFromDays As Integer
        Private FCusInvoicePrefixSetting As String = String.Empty
        Private FCusInvoiceDocumentPrefix As String = String.Empty
        Private FEInvoiceIndividualThreshold As Decimal
        ''' <summary>
        ''' Nothing here means the row had no anchor, either because the column is missing or
        ''' because it is DBNull. Nothing is distinct from any real timestamp.
        ''' </summary>
        Private FLastOrderSyncUpdatedAtUTC As Date?
        Private FLastProductSyncUpdatedAtUTC As Date?

        Public ReadOnly Property AcShopifyStoreID As String
            Get
                Return FAcShopifyStoreID
            End Get
        End Property

        Public ReadOnly Property AcCompanyID As String
            Get
                Return FAcCompanyID
            End Get
        End Property

        Public ReadOnly Property AcLocationID As String
            Get
                Return FAcLocationID
            End Get
        End Property

        Public ReadOnly Property ClientID As String
            Get
                Return FClientID
            End Get
        End Property

        Public ReadOnly Property ClientSecret As String
            Get
                Return FClientSecret
            End Get
        End Property

        ''' <summary>The access token last stored for the store (empty when none was stored yet).</summary>
        Public ReadOnly Property AccessToken As String
            Get
                Return FAccessToken
            End Get
        End Property

        ''' <summary>The pinned Admin API version, for example 2025-07.</summary>
        Public ReadOnly Property APIVersion As String
            Get
                Return FAPIVersion
            End Get
        End Property

        Public ReadOnly Property LastServedAPIVersion As String
            Get
                Return FLastServedAPIVersion
            End Get
        End Property

        Public ReadOnly Property LocationGID As String
            Get
                Return FLocationGID
            End Get
        End Property

        ''' <summary>The quantity the push sets: "available" or "on_hand".</summary>
        Public ReadOnly Property InventoryQuantityName As String
            Get
                Return FInventoryQuantityName
            End Get
        End Property

        Public ReadOnly Property AutoSyncQuantitySelection As String
            Get
                Return FAutoSyncQuantitySelection
            End Get
        End Property

        ''' <summary>
        ''' This is not a copy: the read-only modifier only stops the reference being replaced,
        ''' while the list contents can still be changed.
        ''' </summary>
        Public ReadOnly Property AcceptedSourceNames As List(Of String)
            Get
                Return FAcceptedSourceNames
            End Get
        End Property

        Public ReadOnly Property IsAutoDownloadOrders As Boolean
            Get
                Return FIsAutoDownloadOrders
            End Get
        End Property

        Public ReadOnly Property OrderDownloadFromDays As Integer
            Get
                Return FOrderDownloadFromDays
            End Get
        End Property

        Public ReadOnly Property InvoiceGeneratedFromDays As Integer
            Get
                Return FInvoiceGeneratedFromDays
            End Get
        End Property

        Public ReadOnly Property CusInvoicePrefixSetting As String
            Get
                Return FCusInvoicePrefixSetting
            End Get
        End Property

        Public ReadOnly Property CusInvoiceDocumentPrefix As String
            Get
                Return FCusInvoiceDocumentPrefix
            End Get
        End Property

        Public ReadOnly Property EInvoiceIndividualThreshold As Decimal
            Get
                Return FEInvoiceIndividualThreshold
            End Get
        End Property

        Public ReadOnly Property LastOrderSyncUpdatedAtUTC As Date?
            Get
                Return FLastOrderSyncUpdatedAtUTC
            End Get
        End Property

        Public ReadOnly Property LastProductSyncUpdatedAtUTC As Date?
            Get
                Return FLastProductSyncUpdatedAtUTC
            End Get
        End Property

        ''' <summary>True when both the Client ID and the Client secret are set.</summary>
        Public ReadOnly Property HasCredentials As Boolean
            Get
                ' Text trims every value, so a whitespace-only Client ID or secret counts as empty
                ' and makes this False.
                Return FClientID <> String.Empty AndAlso FClientSecret <> String.Empty
            End Get
        End Property

        ''' <summary>https://{shop domain}, without a trailing slash.</summary>
        Public ReadOnly Property ShopBaseUrl As String
            Get
                Dim strDomain As String = FShopDomain.Trim().TrimEnd("/"c)
                If strDomain.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
                   strDomain.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then Return strDomain
                Return "https://" & strDomain
            End Get
        End Property

        ''' <summary>The store's Admin GraphQL endpoint for the pinned API version.</summary>
        Public ReadOnly Property GraphQLEndpoint As String
            Get
                ' The version is inserted exactly as stored, with no validation. A stored version
                ' V gives {ShopBaseUrl}/admin/api/V/graphql.json.
                Return $"{ShopBaseUrl}/admin/api/{FAPIVersion}/graphql.json"
            End Get
        End Property

        ''' <summary>The client-credentials token endpoint of the shop.</summary>
        Public ReadOnly Property AccessTokenUrl As String
            Get
                Return ShopBaseUrl & "/admin/oauth/access_token"
            End Get
        End Property

        ''' <summary>
        ''' Columns are read only through Text, Number and DateOrNothing, which test for each column
        ''' first. A row whose table lacks some columns therefore still builds, with empty, zero or
        ''' Nothing values instead of an exception.
        ''' </summary>
        Public Sub New(ByVal oRow As DataRow)
            FAcShopifyStoreID = Text(oRow, "AcShopifyStoreID")
            FAcCompanyID = Text(oRow, "AcCompanyID")
            FAcLocationID = Text(oRow, "AcLocationID")
            FShopDomain = Text(oRow, "ShopifyShopDomain")
            FClientID = Text(oRow, "ShopifyClientID")
            FClientSecret = Text(oRow, "ShopifyClientSecret")
            FAccessToken = Text(oRow, "ShopifyAccessToken")
            FAPIVersion = Text(oRow, "ShopifyAPIVersion")
            FLastServedAPIVersion = Text(oRow, "ShopifyLastServedAPIVersion")
            FLocationGID = Text(oRow, "ShopifyLocationGID")
            ' A blank or absent column keeps the "available" default rather than overwriting it
            ' with an empty string.
            If Text(oRow, "ShopifyInventoryQuantityName") <> String.Empty Then FInventoryQuantityName = Text(oRow, "ShopifyInventoryQuantityName")
            ' The value is stored upper-cased, so any comparison against it must use upper-case
            ' constants; an absent column stays empty.
            FAutoSyncQuantitySelection = Text(oRow, "AutoSyncQuantitySelection").ToUpper()
            ' The accepted source names are kept as one comma-separated column (e.g. "web, pos").
            For Each strName As String In Text(oRow, "SHP_AcceptedSourceNames").Split(","c)
                If strName.Trim() <> String.Empty Then FAcceptedSourceNames.Add(strName.Trim())
            Next
            ' Only "y" or "Y" (after trimming) gives True. "Yes", "1" and an empty value all give
            ' False.
            FIsAutoDownloadOrders = Text(oRow, "IsAutoDownloadOrders").ToUpper() = "Y"
            ' CInt rounds half to even, so 2.5 becomes 2 and 3.5 becomes 4. A value outside the
            ' Integer range throws OverflowException, and a missing or DBNull column gives 0.
            FOrderDownloadFromDays = CInt(Number(oRow, "SHP_OrderDownloadFromDays"))
            FInvoiceGeneratedFromDays = CInt(Number(oRow, "SHP_InvoiceGeneratedFromDays"))
            FCusInvoicePrefixSetting = Text(oRow, "SHP_CusInvoicePrefixSetting")
            FCusInvoiceDocumentPrefix = Text(oRow, "SHP_CusInvoiceDocumentPrefix")
            ' A missing or DBNull column gives 0 here, which is indistinguishable from a stored
            ' zero.
            FEInvoiceIndividualThreshold = Number(oRow, "SHP_EInvoiceIndividualThreshold")
            FLastOrderSyncUpdatedAtUTC = DateOrNothing(oRow, "SHP_LastOrderSyncUpdatedAtUTC")
            FLastProductSyncUpdatedAtUTC = DateOrNothing(oRow, "SHP_LastProductSyncUpdatedAtUTC")
        End Sub

        ''' <summary>The column's text; a missing column or DBNull gives an empty string.</summary>
        Private Shared Function Text(ByVal oRow As DataRow, ByVal paramColumn As String) As String
            ' The column is checked before indexing because indexing a DataRow by an unknown
            ' column name throws. DBNull needs no separate test because its ToString gives an
            ' empty string.
            If Not oRow.Table.Columns.Contains(paramColumn) Then Return String.Empty
            Return oRow(paramColumn).ToString().Trim()
        End Function

        Private Shared Function Number(ByVal oRow As DataRow, ByVal paramColumn As String) As Decimal
            ' Missing and DBNull are both mapped to 0 before conversion, because Convert.ToDecimal
            ' would throw on DBNull.
            If Not oRow.Table.Columns.Contains(paramColumn) OrElse IsDBNull(oRow(paramColumn)) Then Return 0
            ' Numeric column values convert directly. A text value is parsed with the invariant
            ' culture, so "1.5" means one and a half on any machine, while non-numeric or empty
            ' text throws FormatException.
            Return Convert.ToDecimal(oRow(paramColumn), CultureInfo.InvariantCulture)
        End Function

        ''' <summary>The sync anchors are stored in UTC, so they come back with Kind Utc.</summary>
        Private Shared Function DateOrNothing(ByVal oRow As DataRow, ByVal paramColumn As String) As Date?
            If Not oRow.Table.Columns.Contains(paramColumn) OrElse IsDBNull(oRow(paramColumn)) Then Return Nothing
            ' SpecifyKind only relabels the value as Utc without shifting its clock time, so the
            ' stored value must already be UTC. A text value would be parsed by Convert.ToDateTime
            ' using the current culture.
            Return DateTime.SpecifyKind(Convert.ToDateTime(oRow(paramColumn)), DateTimeKind.Utc)
        End Function

    End Class
End Namespace
