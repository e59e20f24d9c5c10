Imports System.Globalization

Namespace Shopify
    ''' <summary>
    ''' Pure-data GraphQL query templates and filter builders for the
    ''' Shopify Admin GraphQL API. Kept separate from transport so the
    ''' exact wire shapes are reviewable in one place.
    ''' </summary>
    ''' <remarks>
    '''   * Paged queries select <c>pageInfo { hasNextPage endCursor }</c>.
    '''   * Money fields are selected as <c>shopMoney { amount currencyCode }</c>.
    ''' </remarks>
    Public Module SmartShopifyQueries
        ''' <summary>
        ''' Default page size for order pulls.
        ''' </summary>
        Public Const DefaultOrdersPageSize As Integer = 50

        ''' <summary>
        ''' Default number of line items requested per order.
        ''' </summary>
        Public Const DefaultOrderLinesPageSize As Integer = 100

        ''' <summary>
        ''' Default page size for product pulls.
        ''' </summary>
        Public Const DefaultProductsPageSize As Integer = 50

        ''' <summary>
        ''' Number of variants inlined per product; products with more
        ''' variants are paged separately via <see cref="ProductVariantsPage"/>.
        ''' </summary>
        Public Const DefaultVariantsPerProduct As Integer = 20

        ''' <summary>
        ''' Largest page size Shopify accepts for `first`.
        ''' </summary>
        Public Const MaxPageSize As Integer = 250

        ''' <summary>
        ''' Returns basic shop info: name, domain, currency, tax mode and plan.
        ''' </summary>
        Public Const ShopInfo As String =
            "query GalsaRoShop { shop " &
            "{ name myshopifyDomain currencyCode taxesIncluded " &
            "plan { publicDisplayName } } }"

        ''' <summary>
        ''' Lists the access scopes granted to the current app installation.
        ''' </summary>
        Public Const GrantedScopes As String =
            "query GalsaRoScopes { currentAppInstallation " &
            "{ accessScopes { handle } } }"

        ''' <summary>
        ''' Enumerates active locations (first 50).
        ''' </summary>
        Public Const Locations As String =
            "query GalsaRoLocations { locations(first: 50, includeInactive: false) " &
            "{ nodes { id name isActive fulfillsOnlineOrders isFulfillmentService } } }"

        ''' <summary>
        ''' Variant field selection shared between the inlined-variant shape
        ''' under <see cref="ProductsPage"/> and the standalone paged-variant
        ''' query so the two stay in lock-step.
        ''' </summary>
        Private Const VariantFields As String =
            " id legacyResourceId title sku barcode price compareAtPrice position " &
            "inventoryPolicy createdAt updatedAt " &
            "selectedOptions { name value } " &
            "inventoryItem { id tracked duplicateSkuCount } "

        ''' <summary>
        ''' Products page query, sorted by update time, with up to
        ''' <c>$variantsFirst</c> variants inlined per product and the
        ''' product's total variant count.
        ''' </summary>
        Public Const ProductsPage As String =
            "query GalsaRoProducts($q: String, $after: String, $first: Int!, $variantsFirst: Int!) { " &
            "products(first: $first, after: $after, query: $q, sortKey: UPDATED_AT) { " &
            " pageInfo { hasNextPage endCursor } " &
            " nodes { id legacyResourceId title handle status hasOnlyDefaultVariant " &
            "createdAt updatedAt  " &
            " variantsCount { count precision }  " &
            " variants(first: $variantsFirst) { pageInfo { hasNextPage endCursor } nodes {" &
            VariantFields & "} } " &
            " } } }"

        ''' <summary>
        ''' Standalone paging query used when a product's variant count
        ''' exceeds <see cref="DefaultVariantsPerProduct"/>.
        ''' </summary>
        Public Const ProductVariantsPage As String =
            "query GalsaRoProductVariants($id: ID!, $after: String) { " &
            "product(id: $id) { variants(first: 250, after: $after) { pageInfo { hasNextPage endCursor } nodes {" &
            VariantFields &
            "} } } }"

        ''' <summary>
        ''' Selection appended to every money field.
        ''' </summary>
        Private Const MoneyBag As String =
            " { shopMoney { amount currencyCode } } "

        ''' <summary>
        ''' Orders page query, sorted by update time, including totals,
        ''' transactions, shipping address and line, line items and refunds.
        ''' </summary>
        Public Const OrdersPage As String =
            "query GalsaRoOrders($q: String!, $after: String, $first: Int!, $linesFirst: Int!) { " &
            "orders(first: $first, after: $after, query: $q, sortKey: UPDATED_AT) { " &
            " pageInfo { hasNextPage endCursor } " &
            " nodes { " &
            "  id legacyResourceId name number createdAt processedAt updatedAt cancelledAt cancelReason closedAt test " &
            "  sourceName app { name } " &
            "  displayFinancialStatus displayFulfillmentStatus fullyPaid taxesIncluded dutiesIncluded edited " &
            "  currencyCode presentmentCurrencyCode " &
            "  subtotalPriceSet" & MoneyBag &
            "   totalDiscountsSet" & MoneyBag &
            "   totalShippingPriceSet" & MoneyBag &
            "   totalTaxSet" & MoneyBag &
            "   totalTipReceivedSet" & MoneyBag &
            "   originalTotalDutiesSet" & MoneyBag &
            "   originalTotalAdditionalFeesSet" & MoneyBag &
            "   totalPriceSet" & MoneyBag &
            "   totalRefundedSet" & MoneyBag &
            "   transactions { gateway kind status amountSet" & MoneyBag & "} " &
            "  email phone note customAttributes { key value } " &
            "  localizedFields(first: 5) { nodes { key purpose value } } " &
            "  shippingAddress { name company address1 address2 city province provinceCode zip countryCodeV2 phone } " &
            "  shippingLine { title code discountedPriceSet" & MoneyBag &
            "     discountAllocations { allocatedAmountSet" & MoneyBag & "} " &
            "    taxLines { title rate priceSet" & MoneyBag & "} } " &
            "  lineItems(first: $linesFirst) { pageInfo { hasNextPage } nodes { " &
            "    id name sku quantity currentQuantity requiresShipping taxable variantTitle isGiftCard " &
            "    variant { id sku } product { id } " &
            "    originalUnitPriceSet" & MoneyBag &
            "     originalTotalSet" & MoneyBag &
            "     discountAllocations { allocatedAmountSet" & MoneyBag & "} " &
            "    taxLines { title rate priceSet" & MoneyBag & "} } } " &
            "  refunds { id createdAt totalRefundedSet" & MoneyBag & "} " &
            " } } }"

        ''' <summary>
        ''' Cheap probe returning the oldest order that matches the query.
        ''' </summary>
        Public Const OrderHistoryProbe As String =
            "query GalsaRoHistoryProbe($q: String!) { orders(first: 1, query: $q, sortKey: CREATED_AT) { nodes { id createdAt } } }"

        ''' <summary>
        ''' Returns the source and app names of up to 250 most recent orders
        ''' matching the query.
        ''' </summary>
        Public Const OrderSourceNamesProbe As String =
            "query GalsaRoSourceProbe($q: String!) { orders(first: 250, query: $q, sortKey: CREATED_AT, reverse: true) { " &
            "nodes { sourceName app { name } } } }"

        ''' <summary>
        ''' Reads the available and on-hand quantities of an inventory item
        ''' at a location.
        ''' </summary>
        Public Const InventoryLevelRead As String =
            "query GalsaRoInventoryLevel($itemId: ID!, $locationId: ID!) { " &
            "inventoryItem(id: $itemId) { id tracked sku " &
            " inventoryLevel(locationId: $locationId) { id isActive " &
            "quantities(names: [""available"", ""on_hand""]) { name quantity } } } }"

        ''' <summary>
        ''' Builds the idempotent <c>inventoryActivate</c> mutation document,
        ''' which activates an inventory item at a location.
        ''' </summary>
        Public Function InventoryActivate(idempotencyKey As String) As String
            ' The key is inserted verbatim inside a quoted GraphQL string, so it must not contain
            ' a double quote or a backslash. A retry only counts as a repeat if it passes the same
            ' key.
            Return "mutation GalsaRoActivate($itemId: ID!, $locationId: ID!) { " &
                "inventoryActivate(inventoryItemId: $itemId, locationId: $locationId) " &
                "@idempotent(key: """ & idempotencyKey & """) { " &
                " inventoryLevel { id isActive } userErrors { field message } } }"
        End Function

        ''' <summary>
        ''' Builds the idempotent <c>inventorySetQuantities</c> mutation
        ''' document, which sets stock quantities.
        ''' </summary>
        ''' <remarks>
        ''' The <c>@idempotent</c> directive lets Shopify recognise a retried
        ''' request so a transient failure doesn't apply the mutation twice.
        ''' </remarks>
        Public Function InventorySetQuantities(idempotencyKey As String) As String
            ' Same rules as the activate mutation: the key is inserted verbatim between double
            ' quotes, and a retry must reuse the key to be recognised.
            Return "mutation GalsaRoSetQuantities($input: InventorySetQuantitiesInput!) { " &
                "inventorySetQuantities(input: $input) " &
                "@idempotent(key: """ & idempotencyKey & """) { " &
                " inventoryAdjustmentGroup { id changes { name delta } } " &
                " userErrors { field message code } } }"
        End Function

        ''' <summary>
        ''' Formats a timestamp in UTC the way Shopify's search-query syntax
        ''' expects (<c>yyyy-MM-ddTHH:mm:ssZ</c>). Local times are converted
        ''' to UTC first.
        ''' </summary>
        Public Function SearchTimestamp(utc As Date) As String
            ' Only Local values are converted. Utc and Unspecified values are formatted as they
            ' stand, so an Unspecified time is taken to be UTC already. For example, a Local time
            ' in a zone two hours ahead of UTC moves back two hours before formatting.
            If utc.Kind = DateTimeKind.Local Then utc = utc.ToUniversalTime()
            ' InvariantCulture keeps the digits and separators fixed whatever the thread culture
            ' is. The escaped T and Z are written literally. The format has no fractional part, so
            ' anything below a second is dropped.
            Return utc.ToString("yyyy-MM-dd\THH:mm:ss\Z", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Composes the <c>query:</c> string for an orders pull from whatever
        ''' filters were supplied. Returns an empty string when no filter is set.
        ''' </summary>
        Public Function BuildOrdersFilter(
                updatedAtFromUtc As Date?,
                acceptedSourceNames As IList(Of String)) As String

            ' Each supplied filter adds one clause; the clauses are combined at the end.
            Dim clauses As New List(Of String)
            If updatedAtFromUtc.HasValue Then
                ' The >= makes the bound inclusive, so an order updated exactly at the bound is
                ' pulled again on the next run.
                clauses.Add("updated_at:>='" & SearchTimestamp(updatedAtFromUtc.Value) & "'")
            End If

            ' A Nothing or empty list adds no source clause, so orders from every source match.
            If acceptedSourceNames IsNot Nothing AndAlso acceptedSourceNames.Count > 0 Then
                Dim sourceClauses As New List(Of String)
                For Each sourceName As String In acceptedSourceNames
                    ' Blank and whitespace-only entries are skipped. An entry of Nothing makes
                    ' Trim throw.
                    If sourceName.Trim() <> String.Empty Then
                        ' Names are trimmed but not quoted. Duplicates are kept, and list order is
                        ' preserved.
                        sourceClauses.Add("source_name:" & sourceName.Trim())
                    End If
                Next
                ' A single name goes in without parentheses. If every entry was blank, no source
                ' clause is added.
                If sourceClauses.Count = 1 Then
                    clauses.Add(sourceClauses(0))
                ElseIf sourceClauses.Count > 1 Then
                    ' The parentheses keep the OR group as a single operand of the outer AND.
                    ' Without them the time bound would bind only to the first source name.
                    clauses.Add("(" & String.Join(" OR ", sourceClauses) & ")")
                End If
            End If

            ' Clauses are joined with AND, for example "updated_at:>='…' AND (source_name:web OR
            ' source_name:pos)". With no filters the result is an empty string. That empty string
            ' still satisfies the non-null $q that OrdersPage declares.
            Return String.Join(" AND ", clauses)
        End Function

        ''' <summary>
        ''' Composes the <c>query:</c> string for a products pull.
        ''' </summary>
        Public Function BuildProductsFilter(updatedAtFromUtc As Date?) As String
            ' With no date the filter is empty, so the products pull returns every product.
            If Not updatedAtFromUtc.HasValue Then Return String.Empty
            ' Uses the same inclusive updated_at clause and timestamp format as the orders filter.
            Return "updated_at:>='" & SearchTimestamp(updatedAtFromUtc.Value) & "'"
        End Function

    End Module
End Namespace
