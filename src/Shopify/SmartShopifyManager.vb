Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Shopify
    ''' <summary>
    ''' The high-level Shopify API of one store: it keeps the store's access token (renewing it
    ''' through the client-credentials grant and handing a new token to the persist handler), runs
    ''' the queries of SmartShopifyQueries through SmartShopifyGraphQLClient and maps the replies
    ''' into the Shopify models.
    ''' </summary>
    Public Class SmartShopifyManager

        ''' <summary>
        ''' Supplies the token URL, Client ID, Client secret and HasCredentials to the token code,
        ''' and is passed to the persist handler with each new token.
        ''' </summary>
        Private ReadOnly FStore As SmartShopifyStore
        Private ReadOnly FTokenPersist As ShopifyTokenPersistHandler
        Private ReadOnly FClient As SmartShopifyGraphQLClient
        ''' <summary>
        ''' The token in use. It starts as the store's stored token and is replaced by
        ''' EnsureAccessToken, which also pushes it into FClient so both hold the same value.
        ''' </summary>
        Private FAccessToken As String
        ''' <summary>
        ''' Set to True by EnsureAccessToken once a token has been obtained. Execute checks it so a
        ''' rejected token is renewed at most once per manager. When the constructor already had to
        ''' fetch a token, it is True from the start and Execute does not renew again.
        ''' </summary>
        Private FTokenRenewed As Boolean
        ''' <summary>
        ''' Written only by the ApiVersionMismatch handler attached in the constructor, which stores
        ''' the version Shopify served.
        ''' </summary>
        Private FServedApiVersionMismatch As String = String.Empty

        ''' <summary>True once this manager has obtained a new access token.</summary>
        Public ReadOnly Property TokenRenewed As Boolean
            Get
                Return FTokenRenewed
            End Get
        End Property

        ''' <summary>The API version Shopify served instead of the pinned one; empty when they agree.</summary>
        Public ReadOnly Property ServedApiVersionMismatch As String
            Get
                Return FServedApiVersionMismatch
            End Get
        End Property

        Public ReadOnly Property RequestDebugInfo As Shopify_RequestDebugInfo
            Get
                ' The debug object belongs to the client, and RequestAccessToken writes its URL,
                ' request text, response and status into it as well. Right after a token request,
                ' it describes that request.
                Return FClient.RequestDebugInfo
            End Get
        End Property

        ''' <summary>
        ''' Binds the manager to a store. A store without a stored access token gets one at once.
        ''' </summary>
        Public Sub New(ByVal paramStore As SmartShopifyStore, ByVal paramTokenPersist As ShopifyTokenPersistHandler)
            FStore = paramStore
            FTokenPersist = paramTokenPersist
            ' The stored token is copied before the client is built, so the client starts with it.
            FAccessToken = paramStore.AccessToken
            FClient = New SmartShopifyGraphQLClient(paramStore, FAccessToken)
            ' The lambda ignores the requested version and keeps the version Shopify served.
            AddHandler FClient.ApiVersionMismatch, Sub(requestedVersion As String, servedVersion As String) FServedApiVersionMismatch = servedVersion
            ' Runs last, once the client and the mismatch handler exist. A failing token request
            ' here throws ShopifyApiException out of the constructor.
            EnsureAccessToken(False)
        End Sub

#Region "Access token"

        ''' <summary>
        ''' Requests a new access token with the store's Client ID and Client secret when there is
        ''' none yet or when paramForceRenew is set, and hands it to the persist handler.
        ''' </summary>
        Public Sub EnsureAccessToken(ByVal paramForceRenew As Boolean)
            ' Visual Basic's <> treats Nothing as equal to an empty string, so a store whose
            ' AccessToken is Nothing also gets a new token.
            If Not paramForceRenew AndAlso FAccessToken <> String.Empty Then Return

            Dim myToken As ShopifyTokenResult = RequestAccessToken()
            ' The client is updated and FTokenRenewed set before the persist handler runs, so the
            ' manager already uses the new token even if the handler throws.
            FAccessToken = myToken.AccessToken
            FClient.UpdateAccessToken(FAccessToken)
            FTokenRenewed = True
            ' The handler receives the store together with the whole ShopifyTokenResult.
            If FTokenPersist IsNot Nothing Then FTokenPersist(FStore, myToken)
        End Sub

        ''' <summary>
        ''' POSTs the client-credentials grant to the shop's token endpoint and reads
        ''' access_token, scope and expires_in from the reply.
        ''' </summary>
        Private Function RequestAccessToken() As ShopifyTokenResult
            Dim strUrl As String = FStore.AccessTokenUrl
            ' The grant is sent form-encoded, not as JSON.
            Dim myForm As New FormUrlEncodedContent(New Dictionary(Of String, String) From {
                {"grant_type", "client_credentials"},
                {"client_id", FStore.ClientID},
                {"client_secret", FStore.ClientSecret}})
            Dim strBody As String
            Dim intStatus As Integer
            RequestDebugInfo.RequestUrl = strUrl
            ' The recorded request text leaves out client_secret.
            RequestDebugInfo.LastRequestJson = "grant_type=client_credentials&client_id=" & FStore.ClientID
            Try
                ' Each token request uses a fresh HttpClient with the GraphQL client's timeout,
                ' and the async calls are waited on synchronously.
                Using myHttp As New HttpClient()
                    myHttp.Timeout = TimeSpan.FromMilliseconds(FClient.TimeoutMilliseconds)
                    myHttp.DefaultRequestHeaders.Accept.ParseAdd("application/json")
                    Using myResponse As HttpResponseMessage = myHttp.PostAsync(strUrl, myForm).GetAwaiter().GetResult()
                        intStatus = CInt(myResponse.StatusCode)
                        strBody = myResponse.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    End Using
                End Using
            Catch ex As HttpRequestException
                ' Network failures become a Transport error with status 0. Other exception types
                ' pass through unwrapped.
                Throw New ShopifyApiException(ShopifyErrorKind.Transport, "TOKEN_TRANSPORT", 0, $"Shopify token request failed: {ex.Message}", String.Empty)
            Catch ex As TaskCanceledException
                ' HttpClient reports a timeout as TaskCanceledException, which is mapped here to
                ' TOKEN_TIMEOUT.
                Throw New ShopifyApiException(ShopifyErrorKind.Transport, "TOKEN_TIMEOUT", 0, "Shopify token request timed out.", String.Empty)
            End Try
            ' The body and status are recorded before any check, so they stay visible in the debug
            ' info when the checks below throw.
            RequestDebugInfo.LastResponseJson = strBody
            RequestDebugInfo.LastHttpStatus = intStatus

            Dim myRoot As JObject = Nothing
            ' A body that is not JSON is not an error by itself. myRoot stays Nothing, and the
            ' check below reports the raw body.
            Try
                myRoot = SmartShopifyGraphQLClient.ParseJson(strBody)
            Catch ex As Exception
                myRoot = Nothing
            End Try

            ' A token counts only with a 2xx status, a parsed body and a non-empty access_token. A
            ' 200 reply that carries only an error field also fails here.
            If intStatus < 200 OrElse intStatus >= 300 OrElse myRoot Is Nothing OrElse
               SmartShopifyGraphQLClient.Str(myRoot("access_token")) = String.Empty Then
                ' The message takes error_description first, then error, then the compact errors
                ' JSON, then the raw body.
                Dim strMessage As String = String.Empty
                If myRoot IsNot Nothing Then
                    strMessage = SmartShopifyGraphQLClient.Str(myRoot("error_description"))
                    If strMessage = String.Empty Then strMessage = SmartShopifyGraphQLClient.Str(myRoot("error"))
                    If strMessage = String.Empty AndAlso myRoot("errors") IsNot Nothing Then strMessage = myRoot("errors").ToString(Formatting.None)
                End If
                If strMessage = String.Empty Then strMessage = strBody
                ' Only 400, 401 and 403 count as Unauthorized. Every other status, including a 200
                ' without a token, is ServerError, with a code such as TOKEN_HTTP_401 or
                ' TOKEN_HTTP_200.
                Dim myKind As ShopifyErrorKind = If(intStatus = 400 OrElse intStatus = 401 OrElse intStatus = 403, ShopifyErrorKind.Unauthorized, ShopifyErrorKind.ServerError)
                Throw New ShopifyApiException(myKind, "TOKEN_HTTP_" & intStatus, intStatus,
                                              $"Shopify did not issue an access token (check Client ID / Client secret): {strMessage}", strBody)
            End If

            Return New ShopifyTokenResult With {
                .AccessToken = SmartShopifyGraphQLClient.Str(myRoot("access_token")),
                .Scope = SmartShopifyGraphQLClient.Str(myRoot("scope")),
                .ExpiresIn = SmartShopifyGraphQLClient.Int32Of(myRoot("expires_in"))}
        End Function

        ''' <summary>
        ''' Runs a GraphQL document. A stored token that Shopify no longer accepts is renewed once
        ''' and the document sent again.
        ''' </summary>
        Private Function Execute(ByVal paramQuery As String, ByVal paramVariables As JObject) As JObject
            Try
                Return FClient.Execute(paramQuery, paramVariables)
            Catch ex As ShopifyApiException When ex.Kind = ShopifyErrorKind.Unauthorized AndAlso Not FTokenRenewed AndAlso FStore.HasCredentials
                EnsureAccessToken(True)
                Return FClient.Execute(paramQuery, paramVariables)
            End Try
        End Function

#End Region

#Region "Products"

        ''' <summary>
        ''' One page of products updated since paramUpdatedSinceUtc (all products when Nothing),
        ''' each with up to paramVariantsFirst variants.
        ''' </summary>
        Public Function GetProductsPage(ByVal paramUpdatedSinceUtc As Date?, ByVal paramCursor As String,
                                        ByVal paramFirst As Integer, ByVal paramVariantsFirst As Integer) As ShopifyPage(Of ShopifyProduct)
            Dim myVariables As New JObject
            ' An empty filter string is sent as null rather than as an empty query.
            Dim strFilter As String = BuildProductsFilter(paramUpdatedSinceUtc)
            myVariables("q") = If(strFilter = String.Empty, Nothing, New JValue(strFilter))
            myVariables("after") = CursorValue(paramCursor)
            ' Page sizes above MaxPageSize are lowered to it; smaller ones pass unchanged.
            myVariables("first") = Math.Min(paramFirst, MaxPageSize)
            myVariables("variantsFirst") = Math.Min(paramVariantsFirst, MaxPageSize)

            ' Execute's result is read by top-level field name. A missing products field yields an
            ' empty page.
            Dim myData As JObject = Execute(ProductsPage, myVariables)
            Dim myConnection As JToken = myData("products")
            Dim myPage As New ShopifyPage(Of ShopifyProduct)
            ' Without a connection object, ReadPageInfo leaves HasNextPage False, which ends a
            ' caller's paging loop. Otherwise the caller passes EndCursor back as paramCursor for
            ' the next page.
            ReadPageInfo(myConnection, myPage)
            For Each myNode As JToken In Nodes(myConnection)
                myPage.Items.Add(MapProduct(myNode))
            Next
            Return myPage
        End Function

        ''' <summary>The next page (250) of a product's variants after paramCursor.</summary>
        Public Function GetProductVariantsPage(ByVal paramProductGID As String, ByVal paramCursor As String) As ShopifyPage(Of ShopifyVariant)
            Dim myVariables As New JObject
            ' The product is addressed by its GID, passed as the id variable.
            myVariables("id") = paramProductGID
            myVariables("after") = CursorValue(paramCursor)

            Dim myData As JObject = Execute(SmartShopifyQueries.ProductVariantsPage, myVariables)
            ' An unknown product (null or missing) gives a Nothing connection, and so an empty
            ' page with HasNextPage False. The page size is fixed by the query, not passed in.
            Dim myConnection As JToken = If(myData("product") IsNot Nothing AndAlso myData("product").Type = JTokenType.Object, myData("product")("variants"), Nothing)
            Dim myPage As New ShopifyPage(Of ShopifyVariant)
            ReadPageInfo(myConnection, myPage)
            For Each myNode As JToken In Nodes(myConnection)
                myPage.Items.Add(MapVariant(myNode))
            Next
            Return myPage
        End Function

        ''' <summary>
        ''' Shared and free of instance state. Variants come inline, and VariantsHasNextPage with
        ''' VariantsEndCursor tell the caller to fetch the rest through GetProductVariantsPage.
        ''' </summary>
        Friend Shared Function MapProduct(ByVal paramNode As JToken) As ShopifyProduct
            Dim myProduct As New ShopifyProduct With {
                .GID = SmartShopifyGraphQLClient.Str(paramNode("id")),
                .LegacyID = SmartShopifyGraphQLClient.Int64Of(paramNode("legacyResourceId")),
                .Title = SmartShopifyGraphQLClient.Str(paramNode("title")),
                .Handle = SmartShopifyGraphQLClient.Str(paramNode("handle")),
                .Status = SmartShopifyGraphQLClient.Str(paramNode("status")),
                .HasOnlyDefaultVariant = SmartShopifyGraphQLClient.Bool(paramNode("hasOnlyDefaultVariant")),
                .CreatedAt = SmartShopifyGraphQLClient.LocalDate(paramNode("createdAt")),
                .UpdatedAt = SmartShopifyGraphQLClient.LocalDate(paramNode("updatedAt")),
                .RawJson = paramNode.ToString(Formatting.None)}
            Dim myVariants As JToken = paramNode("variants")
            For Each myVariantNode As JToken In Nodes(myVariants)
                myProduct.Variants.Add(MapVariant(myVariantNode))
            Next
            ' pageInfo is read only from an object; otherwise both fields keep their defaults,
            ' False and empty.
            If myVariants IsNot Nothing AndAlso myVariants.Type = JTokenType.Object Then
                myProduct.VariantsHasNextPage = SmartShopifyGraphQLClient.Bool(myVariants.SelectToken("pageInfo.hasNextPage"))
                myProduct.VariantsEndCursor = SmartShopifyGraphQLClient.Str(myVariants.SelectToken("pageInfo.endCursor"))
            End If
            Return myProduct
        End Function

        ''' <summary>
        ''' Example: options Size M and Color Red become "Size: M / Color: Red". With no
        ''' selectedOptions array, Options is empty.
        ''' </summary>
        Friend Shared Function MapVariant(ByVal paramNode As JToken) As ShopifyVariant
            Dim lstOptions As New List(Of String)
            Dim myOptions As JArray = TryCast(paramNode("selectedOptions"), JArray)
            If myOptions IsNot Nothing Then
                For Each myOption As JToken In myOptions
                    lstOptions.Add(SmartShopifyGraphQLClient.Str(myOption("name")) & ": " & SmartShopifyGraphQLClient.Str(myOption("value")))
                Next
            End If
            ' A missing or null compareAtPrice stays Nothing, so having no compare-at price is
            ' kept apart from a price of 0.
            Dim myCompareAt As JToken = paramNode("compareAtPrice")
            Return New ShopifyVariant With {
                .GID = SmartShopifyGraphQLClient.Str(paramNode("id")),
                .LegacyID = SmartShopifyGraphQLClient.Int64Of(paramNode("legacyResourceId")),
                .Title = SmartShopifyGraphQLClient.Str(paramNode("title")),
                .SKU = SmartShopifyGraphQLClient.Str(paramNode("sku")),
                .Barcode = SmartShopifyGraphQLClient.Str(paramNode("barcode")),
                .Price = SmartShopifyGraphQLClient.Money(paramNode("price")),
                .CompareAtPrice = If(myCompareAt Is Nothing OrElse myCompareAt.Type = JTokenType.Null, CType(Nothing, Decimal?), SmartShopifyGraphQLClient.Money(myCompareAt)),
                .Position = SmartShopifyGraphQLClient.Int32Of(paramNode("position")),
                .InventoryPolicy = SmartShopifyGraphQLClient.Str(paramNode("inventoryPolicy")),
                .InventoryItemGID = SmartShopifyGraphQLClient.Str(paramNode.SelectToken("inventoryItem.id")),
                .Tracked = SmartShopifyGraphQLClient.Bool(paramNode.SelectToken("inventoryItem.tracked")),
                .DuplicateSkuCount = SmartShopifyGraphQLClient.Int32Of(paramNode.SelectToken("inventoryItem.duplicateSkuCount")),
                .Options = String.Join(" / ", lstOptions),
                .CreatedAt = SmartShopifyGraphQLClient.LocalDate(paramNode("createdAt")),
                .UpdatedAt = SmartShopifyGraphQLClient.LocalDate(paramNode("updatedAt")),
                .RawJson = paramNode.ToString(Formatting.None)}
        End Function

#End Region

#Region "Orders"

        ''' <summary>
        ''' One page of orders updated since paramUpdatedSinceUtc from the accepted sources, each
        ''' with up to paramLinesFirst line items.
        ''' </summary>
        Public Function GetOrdersPage(ByVal paramUpdatedSinceUtc As Date, ByVal paramAcceptedSourceNames As IList(Of String),
                                      ByVal paramCursor As String, ByVal paramFirst As Integer, ByVal paramLinesFirst As Integer) As ShopifyPage(Of ShopifyOrder)
            Dim myVariables As New JObject
            ' Unlike products, the filter is always sent, built from the date and the accepted
            ' source names.
            myVariables("q") = BuildOrdersFilter(paramUpdatedSinceUtc, paramAcceptedSourceNames)
            myVariables("after") = CursorValue(paramCursor)
            myVariables("first") = Math.Min(paramFirst, MaxPageSize)
            myVariables("linesFirst") = Math.Min(paramLinesFirst, MaxPageSize)

            Dim myData As JObject = Execute(OrdersPage, myVariables)
            Dim myConnection As JToken = myData("orders")
            Dim myPage As New ShopifyPage(Of ShopifyOrder)
            ReadPageInfo(myConnection, myPage)
            For Each myNode As JToken In Nodes(myConnection)
                myPage.Items.Add(MapOrder(myNode))
            Next
            Return myPage
        End Function

        ''' <summary>
        ''' Maps the order's scalar fields first, then fills the nested parts: refunds,
        ''' transactions, attributes, tax number, address, shipping and lines. An absent part leaves
        ''' its fields at their defaults. UpdatedAtUtc reads updatedAt the same way as UpdatedAt and
        ''' converts that local time to UTC with ToUniversalTime.
        ''' </summary>
        Friend Shared Function MapOrder(ByVal paramNode As JToken) As ShopifyOrder
            Dim myOrder As New ShopifyOrder With {
                .GID = SmartShopifyGraphQLClient.Str(paramNode("id")),
                .LegacyID = SmartShopifyGraphQLClient.Int64Of(paramNode("legacyResourceId")),
                .Name = SmartShopifyGraphQLClient.Str(paramNode("name")),
                .Number = SmartShopifyGraphQLClient.Int32Of(paramNode("number")),
                .CreatedAt = SmartShopifyGraphQLClient.LocalDate(paramNode("createdAt")),
                .ProcessedAt = SmartShopifyGraphQLClient.LocalDate(paramNode("processedAt")),
                .UpdatedAt = SmartShopifyGraphQLClient.LocalDate(paramNode("updatedAt")),
                .UpdatedAtUtc = SmartShopifyGraphQLClient.LocalDate(paramNode("updatedAt")).ToUniversalTime(),
                .CancelledAt = SmartShopifyGraphQLClient.LocalDateOrNothing(paramNode("cancelledAt")),
                .CancelReason = SmartShopifyGraphQLClient.Str(paramNode("cancelReason")),
                .ClosedAt = SmartShopifyGraphQLClient.LocalDateOrNothing(paramNode("closedAt")),
                .IsTest = SmartShopifyGraphQLClient.Bool(paramNode("test")),
                .SourceName = SmartShopifyGraphQLClient.Str(paramNode("sourceName")),
                .ChannelName = SmartShopifyGraphQLClient.Str(paramNode.SelectToken("app.name")),
                .FinancialStatus = SmartShopifyGraphQLClient.Str(paramNode("displayFinancialStatus")),
                .FulfillmentStatus = SmartShopifyGraphQLClient.Str(paramNode("displayFulfillmentStatus")),
                .FullyPaid = SmartShopifyGraphQLClient.Bool(paramNode("fullyPaid")),
                .TaxesIncluded = SmartShopifyGraphQLClient.Bool(paramNode("taxesIncluded")),
                .DutiesIncluded = SmartShopifyGraphQLClient.Bool(paramNode("dutiesIncluded")),
                .Edited = SmartShopifyGraphQLClient.Bool(paramNode("edited")),
                .CurrencyCode = SmartShopifyGraphQLClient.Str(paramNode("currencyCode")),
                .PresentmentCurrencyCode = SmartShopifyGraphQLClient.Str(paramNode("presentmentCurrencyCode")),
                .SubtotalPrice = SmartShopifyGraphQLClient.ShopMoney(paramNode("subtotalPriceSet")),
                .TotalDiscounts = SmartShopifyGraphQLClient.ShopMoney(paramNode("totalDiscountsSet")),
                .TotalShippingPrice = SmartShopifyGraphQLClient.ShopMoney(paramNode("totalShippingPriceSet")),
                .TotalTax = SmartShopifyGraphQLClient.ShopMoney(paramNode("totalTaxSet")),
                .TotalTip = SmartShopifyGraphQLClient.ShopMoney(paramNode("totalTipReceivedSet")),
                .TotalDuties = SmartShopifyGraphQLClient.ShopMoney(paramNode("originalTotalDutiesSet")),
                .TotalAdditionalFees = SmartShopifyGraphQLClient.ShopMoney(paramNode("originalTotalAdditionalFeesSet")),
                .TotalPrice = SmartShopifyGraphQLClient.ShopMoney(paramNode("totalPriceSet")),
                .TotalRefunded = SmartShopifyGraphQLClient.ShopMoney(paramNode("totalRefundedSet")),
                .Email = SmartShopifyGraphQLClient.Str(paramNode("email")),
                .Phone = SmartShopifyGraphQLClient.Str(paramNode("phone")),
                .Note = SmartShopifyGraphQLClient.Str(paramNode("note")),
                .RawJson = paramNode.ToString(Formatting.None)}

            Dim myRefunds As JArray = TryCast(paramNode("refunds"), JArray)
            ' Only the number of refunds is kept.
            If myRefunds IsNot Nothing Then myOrder.RefundCount = myRefunds.Count

            Dim myTransactions As JArray = TryCast(paramNode("transactions"), JArray)
            If myTransactions IsNot Nothing Then
                ' Transactions keep the array order; a missing array leaves the list empty.
                For Each myTransaction As JToken In myTransactions
                    myOrder.Transactions.Add(New ShopifyOrderTransaction With {
                        .Kind = SmartShopifyGraphQLClient.Str(myTransaction("kind")),
                        .Status = SmartShopifyGraphQLClient.Str(myTransaction("status")),
                        .Gateway = SmartShopifyGraphQLClient.Str(myTransaction("gateway")),
                        .Amount = SmartShopifyGraphQLClient.ShopMoney(myTransaction("amountSet"))})
                Next
            End If

            Dim myAttributes As JArray = TryCast(paramNode("customAttributes"), JArray)
            ' Stored as compact JSON only when there is at least one attribute; otherwise the
            ' property is not assigned.
            If myAttributes IsNot Nothing AndAlso myAttributes.Count > 0 Then myOrder.CustomAttributesJson = myAttributes.ToString(Formatting.None)

            ' The buyer's tax number comes in the localized fields whose purpose is TAX.
            For Each myField As JToken In Nodes(paramNode("localizedFields"))
                If SmartShopifyGraphQLClient.Str(myField("purpose")).Equals("TAX", StringComparison.OrdinalIgnoreCase) AndAlso
                   SmartShopifyGraphQLClient.Str(myField("value")) <> String.Empty Then
                    myOrder.BuyerTIN = SmartShopifyGraphQLClient.Str(myField("value"))
                    ' The first non-empty TAX value wins. Nodes reads localizedFields as a
                    ' connection, so only its nodes array is searched.
                    Exit For
                End If
            Next

            Dim myAddress As JToken = paramNode("shippingAddress")
            ' A null or missing address leaves HasShippingAddress False and every ShipTo field
            ' unassigned.
            If myAddress IsNot Nothing AndAlso myAddress.Type = JTokenType.Object Then
                myOrder.HasShippingAddress = True
                myOrder.ShipToName = SmartShopifyGraphQLClient.Str(myAddress("name"))
                myOrder.ShipToCompany = SmartShopifyGraphQLClient.Str(myAddress("company"))
                myOrder.ShipToAddress1 = SmartShopifyGraphQLClient.Str(myAddress("address1"))
                myOrder.ShipToAddress2 = SmartShopifyGraphQLClient.Str(myAddress("address2"))
                myOrder.ShipToCity = SmartShopifyGraphQLClient.Str(myAddress("city"))
                myOrder.ShipToProvince = SmartShopifyGraphQLClient.Str(myAddress("province"))
                myOrder.ShipToProvinceCode = SmartShopifyGraphQLClient.Str(myAddress("provinceCode"))
                myOrder.ShipToZip = SmartShopifyGraphQLClient.Str(myAddress("zip"))
                myOrder.ShipToCountryCode = SmartShopifyGraphQLClient.Str(myAddress("countryCodeV2"))
                myOrder.ShipToPhone = SmartShopifyGraphQLClient.Str(myAddress("phone"))
            End If

            Dim myShipping As JToken = paramNode("shippingLine")
            If myShipping IsNot Nothing AndAlso myShipping.Type = JTokenType.Object Then
                myOrder.ShippingTitle = SmartShopifyGraphQLClient.Str(myShipping("title"))
                myOrder.ShippingCode = SmartShopifyGraphQLClient.Str(myShipping("code"))
                ' The price is the discounted one. The discount allocations and the tax lines are
                ' summed separately into their own fields.
                myOrder.ShippingPrice = SmartShopifyGraphQLClient.ShopMoney(myShipping("discountedPriceSet"))
                myOrder.ShippingDiscount = SumMoney(myShipping("discountAllocations"), "allocatedAmountSet")
                myOrder.ShippingTax = SumMoney(myShipping("taxLines"), "priceSet")
            End If

            Dim myLines As JToken = paramNode("lineItems")
            If myLines IsNot Nothing AndAlso myLines.Type = JTokenType.Object Then
                ' Lines holds only the first page of line items, and LinesTruncated tells the
                ' caller the order has more.
                myOrder.LinesTruncated = SmartShopifyGraphQLClient.Bool(myLines.SelectToken("pageInfo.hasNextPage"))
            End If
            For Each myLineNode As JToken In Nodes(myLines)
                ' ItemNo follows node order: the first line gets 1, the second 2.
                myOrder.Lines.Add(MapOrderLine(myLineNode, myOrder.Lines.Count + 1))
            Next

            Return myOrder
        End Function

        ''' <summary>
        ''' Money amounts and quantities are mapped straight from the node. SKU, LineNet and TaxRate
        ''' are derived after construction.
        ''' </summary>
        Friend Shared Function MapOrderLine(ByVal paramNode As JToken, ByVal paramItemNo As Integer) As ShopifyOrderLine
            Dim myLine As New ShopifyOrderLine With {
                .GID = SmartShopifyGraphQLClient.Str(paramNode("id")),
                .ItemNo = paramItemNo,
                .Name = SmartShopifyGraphQLClient.Str(paramNode("name")),
                .SKU = SmartShopifyGraphQLClient.Str(paramNode("sku")),
                .VariantTitle = SmartShopifyGraphQLClient.Str(paramNode("variantTitle")),
                .VariantGID = SmartShopifyGraphQLClient.Str(paramNode.SelectToken("variant.id")),
                .ProductGID = SmartShopifyGraphQLClient.Str(paramNode.SelectToken("product.id")),
                .Quantity = SmartShopifyGraphQLClient.Int32Of(paramNode("quantity")),
                .CurrentQuantity = SmartShopifyGraphQLClient.Int32Of(paramNode("currentQuantity")),
                .OriginalUnitPrice = SmartShopifyGraphQLClient.ShopMoney(paramNode("originalUnitPriceSet")),
                .OriginalTotal = SmartShopifyGraphQLClient.ShopMoney(paramNode("originalTotalSet")),
                .DiscountAllocated = SumMoney(paramNode("discountAllocations"), "allocatedAmountSet"),
                .TaxTotal = SumMoney(paramNode("taxLines"), "priceSet"),
                .Taxable = SmartShopifyGraphQLClient.Bool(paramNode("taxable")),
                .IsGiftCard = SmartShopifyGraphQLClient.Bool(paramNode("isGiftCard")),
                .RequiresShipping = SmartShopifyGraphQLClient.Bool(paramNode("requiresShipping")),
                .RawJson = paramNode.ToString(Formatting.None)}
            ' A line without its own SKU falls back to the variant's.
            If myLine.SKU = String.Empty Then myLine.SKU = SmartShopifyGraphQLClient.Str(paramNode.SelectToken("variant.sku"))
            ' Example: 3 × 10.00 gives OriginalTotal 30.00, and with 5.00 of discount allocations
            ' LineNet is 25.00.
            myLine.LineNet = myLine.OriginalTotal - myLine.DiscountAllocated
            ' The rates of several tax lines (e.g. state and county) add up to the line's rate.
            Dim myTaxLines As JArray = TryCast(paramNode("taxLines"), JArray)
            If myTaxLines IsNot Nothing Then
                For Each myTaxLine As JToken In myTaxLines
                    ' Each rate is read through Money as a Decimal: tax lines of 0.06 and 0.02
                    ' give a TaxRate of 0.08.
                    myLine.TaxRate += SmartShopifyGraphQLClient.Money(myTaxLine("rate"))
                Next
            End If
            Return myLine
        End Function

#End Region

#Region "Inventory"

        ''' <summary>The item's tracked flag and its level (available, on hand) at the location.</summary>
        Public Function GetInventoryLevel(ByVal paramInventoryItemGID As String, ByVal paramLocationGID As String) As ShopifyInventoryLevel
            Dim myVariables As New JObject
            myVariables("itemId") = paramInventoryItemGID
            myVariables("locationId") = paramLocationGID
            ' The requested GID is passed on as a fallback for when the reply has no inventory
            ' item.
            Return MapInventoryLevel(Execute(InventoryLevelRead, myVariables), paramInventoryItemGID)
        End Function

        ''' <summary>
        ''' There are three outcomes. With no item object, only the requested GID is set and Exists
        ''' stays False. An item with no level at the location sets Tracked but keeps Exists False.
        ''' Only a level object sets Exists True and reads its quantities.
        ''' </summary>
        Friend Shared Function MapInventoryLevel(ByVal paramData As JObject, ByVal paramInventoryItemGID As String) As ShopifyInventoryLevel
            Dim myLevel As New ShopifyInventoryLevel With {.InventoryItemGID = paramInventoryItemGID}
            Dim myItem As JToken = paramData("inventoryItem")
            If myItem Is Nothing OrElse myItem.Type <> JTokenType.Object Then Return myLevel
            myLevel.InventoryItemGID = SmartShopifyGraphQLClient.Str(myItem("id"))
            myLevel.Tracked = SmartShopifyGraphQLClient.Bool(myItem("tracked"))
            Dim myInventoryLevel As JToken = myItem("inventoryLevel")
            If myInventoryLevel Is Nothing OrElse myInventoryLevel.Type <> JTokenType.Object Then Return myLevel
            myLevel.Exists = True
            myLevel.IsActive = SmartShopifyGraphQLClient.Bool(myInventoryLevel("isActive"))
            Dim myQuantities As JArray = TryCast(myInventoryLevel("quantities"), JArray)
            If myQuantities IsNot Nothing Then
                For Each myQuantity As JToken In myQuantities
                    ' Only the available and on_hand quantities are read. Other names are ignored,
                    ' and a missing name leaves its field at the default.
                    Select Case SmartShopifyGraphQLClient.Str(myQuantity("name"))
                        Case "available"
                            myLevel.Available = SmartShopifyGraphQLClient.Int32Of(myQuantity("quantity"))
                        Case "on_hand"
                            myLevel.OnHand = SmartShopifyGraphQLClient.Int32Of(myQuantity("quantity"))
                    End Select
                Next
            End If
            Return myLevel
        End Function

        ''' <summary>Activates (stocks) the inventory item at the location.</summary>
        Public Function ActivateInventory(ByVal paramInventoryItemGID As String, ByVal paramLocationGID As String, ByVal paramIdempotencyKey As String) As ShopifyInventorySetResult
            Dim myVariables As New JObject
            myVariables("itemId") = paramInventoryItemGID
            myVariables("locationId") = paramLocationGID
            ' The idempotency key goes into the document built by InventoryActivate, not into the
            ' variables.
            Dim myPayload As JToken = Execute(InventoryActivate(paramIdempotencyKey), myVariables)("inventoryActivate")
            Dim myResult As New ShopifyInventorySetResult
            myResult.UserErrors.AddRange(SmartShopifyGraphQLClient.ReadUserErrors(myPayload))
            ' Success needs no user errors and an inventoryLevel object in the payload. A missing
            ' payload gives False.
            myResult.Success = myResult.UserErrors.Count = 0 AndAlso myPayload IsNot Nothing AndAlso
                               myPayload.Type = JTokenType.Object AndAlso
                               myPayload("inventoryLevel") IsNot Nothing AndAlso myPayload("inventoryLevel").Type = JTokenType.Object
            Return myResult
        End Function

        ''' <summary>
        ''' Sets the named quantity of the item at the location to paramQuantity. Shopify refuses
        ''' the change (a *_STALE user error) when the current quantity is no longer
        ''' paramChangeFromQuantity; Nothing skips that comparison.
        ''' </summary>
        Public Function SetInventoryQuantity(ByVal paramInventoryItemGID As String, ByVal paramLocationGID As String, ByVal paramQuantityName As String,
                                             ByVal paramQuantity As Integer, ByVal paramChangeFromQuantity As Integer?, ByVal paramIdempotencyKey As String,
                                             ByVal paramReferenceDocumentUri As String, ByVal paramReason As String) As ShopifyInventorySetResult
            Dim myVariables As New JObject
            myVariables("input") = BuildSetQuantitiesInput(paramInventoryItemGID, paramLocationGID, paramQuantityName, paramQuantity,
                                                          paramChangeFromQuantity, paramReferenceDocumentUri, paramReason)
            ' The reply is mapped against the requested name and quantity, which pick the matching
            ' change and fill QuantityAfterChange.
            Return MapSetQuantitiesResult(Execute(InventorySetQuantities(paramIdempotencyKey), myVariables)("inventorySetQuantities"), paramQuantityName, paramQuantity)
        End Function

        Friend Shared Function BuildSetQuantitiesInput(ByVal paramInventoryItemGID As String, ByVal paramLocationGID As String, ByVal paramQuantityName As String,
                                                       ByVal paramQuantity As Integer, ByVal paramChangeFromQuantity As Integer?,
                                                       ByVal paramReferenceDocumentUri As String, ByVal paramReason As String) As JObject
            Dim myQuantity As New JObject
            myQuantity("inventoryItemId") = paramInventoryItemGID
            myQuantity("locationId") = paramLocationGID
            myQuantity("quantity") = paramQuantity
            ' The key is always sent, as an explicit JSON null when no expected quantity is given.
            myQuantity("changeFromQuantity") = If(paramChangeFromQuantity.HasValue, New JValue(paramChangeFromQuantity.Value), JValue.CreateNull())

            Dim myInput As New JObject
            myInput("name") = paramQuantityName
            myInput("reason") = paramReason
            myInput("referenceDocumentUri") = paramReferenceDocumentUri
            ' Each call covers one item at one location, as a single-element quantities array.
            myInput("quantities") = New JArray(myQuantity)
            Return myInput
        End Function

        ''' <summary>
        ''' QuantityAfterChange is the requested quantity, not a value read back. Example: setting
        ''' available to 12 from 10 returns a change named available with delta 2, so Delta is 2 and
        ''' QuantityAfterChange is 12. When several changes carry the name, the last one wins. With
        ''' user errors, Success is False and both numbers keep their defaults.
        ''' </summary>
        Friend Shared Function MapSetQuantitiesResult(ByVal paramPayload As JToken, ByVal paramQuantityName As String, ByVal paramQuantity As Integer) As ShopifyInventorySetResult
            Dim myResult As New ShopifyInventorySetResult
            myResult.UserErrors.AddRange(SmartShopifyGraphQLClient.ReadUserErrors(paramPayload))
            Dim myGroup As JToken = If(paramPayload IsNot Nothing AndAlso paramPayload.Type = JTokenType.Object, paramPayload("inventoryAdjustmentGroup"), Nothing)
            ' No adjustment group and no error means the quantity already had the target value.
            myResult.Success = myResult.UserErrors.Count = 0
            If myResult.Success Then
                myResult.QuantityAfterChange = paramQuantity
                myResult.Delta = 0
                If myGroup IsNot Nothing AndAlso myGroup.Type = JTokenType.Object Then
                    Dim myChanges As JArray = TryCast(myGroup("changes"), JArray)
                    If myChanges IsNot Nothing Then
                        For Each myChange As JToken In myChanges
                            If SmartShopifyGraphQLClient.Str(myChange("name")) = paramQuantityName Then
                                myResult.Delta = SmartShopifyGraphQLClient.Int32Of(myChange("delta"))
                            End If
                        Next
                    End If
                End If
            End If
            Return myResult
        End Function

#End Region

#Region "Helpers"

        Private Shared Function CursorValue(ByVal paramCursor As String) As JToken
            ' Null and empty cursors both become JSON null, the after value that starts from the
            ' first page.
            If String.IsNullOrEmpty(paramCursor) Then Return JValue.CreateNull()
            Return New JValue(paramCursor)
        End Function

        ''' <summary>
        ''' A missing, null or non-object connection, or a missing nodes array, yields an empty
        ''' list, so callers can loop without null checks.
        ''' </summary>
        Private Shared Function Nodes(ByVal paramConnection As JToken) As IEnumerable(Of JToken)
            If paramConnection Is Nothing OrElse paramConnection.Type <> JTokenType.Object Then Return New List(Of JToken)
            Dim myNodes As JArray = TryCast(paramConnection("nodes"), JArray)
            If myNodes Is Nothing Then Return New List(Of JToken)
            Return myNodes
        End Function

        ''' <summary>
        ''' Generic over the page's item type. Without a connection object, the page keeps
        ''' HasNextPage False and an empty EndCursor.
        ''' </summary>
        Private Shared Sub ReadPageInfo(Of T)(ByVal paramConnection As JToken, ByVal paramPage As ShopifyPage(Of T))
            If paramConnection Is Nothing OrElse paramConnection.Type <> JTokenType.Object Then Return
            paramPage.HasNextPage = SmartShopifyGraphQLClient.Bool(paramConnection.SelectToken("pageInfo.hasNextPage"))
            paramPage.EndCursor = SmartShopifyGraphQLClient.Str(paramConnection.SelectToken("pageInfo.endCursor"))
        End Sub

        ''' <summary>The sum of the shopMoney amounts of paramMoneyField over an array.</summary>
        Private Shared Function SumMoney(ByVal paramItems As JToken, ByVal paramMoneyField As String) As Decimal
            Dim decTotal As Decimal = 0
            Dim myArray As JArray = TryCast(paramItems, JArray)
            If myArray Is Nothing Then Return 0
            For Each myItem As JToken In myArray
                decTotal += SmartShopifyGraphQLClient.ShopMoney(myItem(paramMoneyField))
            Next
            Return decTotal
        End Function

#End Region

    End Class
End Namespace
