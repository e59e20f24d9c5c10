' Defines the JSON request and response shapes that Newtonsoft.Json maps for listing items,
' updating an item and adding an order. Each response class inherits BaseResponsePOCO and routes
' its `response` payload through NullResponseDeserializerJsonConverter typed to its own nested
' class. AddOrder_RequestParam also validates itself: ValidateRequiredProperties resets a latched
' flag, builds a fresh message buffer and runs the private checks in turn, each of which can only
' lower the flag. errorValidationMessage reads that buffer, so ValidateRequiredProperties must run
' before the message is read.
Imports Newtonsoft.Json
Imports ValbeRo.CalteVanERP.[Enum]
Imports ValbeRo.CalteVanERP.ResponsePOCO

Namespace CalteVanERP.POCO
#Region "GetItemList"
    Public Class GetItemList_ResponseParam
        Inherits BaseResponsePOCO

        ''' <summary>
        ''' Deserialization of this property goes through the converter, closed over the nested
        ''' GetItemListResponse type.
        ''' </summary>
        <JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of GetItemListResponse)))>
        Public Property response As GetItemListResponse

        Class GetItemListResponse
            Public Property more As Boolean
            Public Property item_list As Item_List()
        End Class

        Class Item_List
            Public Property item_id As Integer
            Public Property item_name As String
            Public Property isku As String
            Public Property parent_isku As String
            Public Property image_url As String
            Public Property thumbnail_url As String
            Public Property price As Decimal
            ''' <summary>
            ''' Each item carries an array of stock breakdowns rather than a single record.
            ''' </summary>
            Public Property total_warehouse_quantity As Total_Warehouse_Quantity()
            Public Property status As String
        End Class

        Class Total_Warehouse_Quantity
            ''' <summary>
            ''' Stock figures are typed as strings, so any arithmetic on them needs parsing first.
            ''' </summary>
            Public Property available_stock As String
            Public Property sellable_stock As String
            Public Property non_sellable_stock As String
            Public Property allocated_stock As String
            Public Property non_sellable_allocated_stock As String
        End Class
    End Class
#End Region

#Region "UpdateItem"
    Public Class UpdateItem_RequestParam
        Public Property item_name As String
        Public Property item_sku As String
        ''' <summary>
        ''' price and cost_price are Integer here, while Item_List.price is Decimal, so whole
        ''' numbers are what this request can carry.
        ''' </summary>
        Public Property price As Integer
        Public Property cost_price As Integer
        Public Property width As Integer
        Public Property length As Integer
        Public Property height As Integer
        Public Property weight As Single
        Public Property weight_unit As String
        Public Property warehouses As Warehouse()
        Public Property image_url As String

        Class Warehouse
            Public Property warehouse_id As Integer
            Public Property racks As Integer()
        End Class
    End Class

    Public Class UpdateItem_ResponseParam
        Inherits BaseResponsePOCO

        <JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of RequestResponse)))>
        Public Property response As RequestResponse

        Class RequestResponse
            Public Property status As String
            Public Property item_id As Integer
            Public Property name As String
        End Class
    End Class

#End Region

#Region "OrderPOCO"

    Public Class AddOrder_RequestParam

        'note : Only one of [customer_id, billing_address_id] or [customer_id, billing_address]  , is applied.
        Public Property warehouse_id As Integer

        ''' <summary>
        ''' JsonIgnore keeps the validation text out of the serialized request body.
        ''' </summary>
        <JsonIgnore>
        Public ReadOnly Property errorValidationMessage As String
            Get
                Return _errorMessageSB.ToString
            End Get
        End Property

        ''' <summary>
        ''' Replaced with a new builder on every ValidateRequiredProperties call, so messages from
        ''' an earlier run do not carry over.
        ''' </summary>
        Dim _errorMessageSB As Text.StringBuilder

        ''' <summary>
        ''' Ref: ERD_Mapping.xlsx
        ''' </summary>
        Public Function ValidateRequiredProperties() As Boolean
            ' The flag is reset first because the IsValid setter can only move it from True to
            ' False.
            ResetValid()
            _errorMessageSB = New Text.StringBuilder
            If (Me.customer_id <> Nothing) OrElse (Me.customer_id <> 0) Then
                IsValid = ValidateCustomerIDMandatoryValues()
            End If

            If Me.customer_id = 0 Then ' Short form of Customer_id
                IsValid = ValidateNotUsingCustomerId_MandatoryValues()
            End If

            ' Plain assignment here does not undo earlier failures, because the setter ignores
            ' values once the flag is False.
            IsValid = ValidateShippingMethod()


            'payment_method validation
            If String.IsNullOrEmpty(Me.payment_method) Then
                IsValid = False
                _errorMessageSB.Append("payment_method is missing.")
            End If

            'order_status validation
            If Me.order_status = Nothing Then
                IsValid = False
                _errorMessageSB.Append("order_status is not set.")
            End If

            'products validation
            If Me.products Is Nothing OrElse Me.products.Length < 1 Then
                IsValid = False
                _errorMessageSB.Append("'products' must atleast have one product to add order.")
            End If

            Return IsValid
        End Function

        Private Function ValidateShippingMethod() As Boolean
            ' A nonzero shipping_method_id returns True without touching the flag, which leaves
            ' any earlier failure in place.
            If Me.shipping_method_id <> Nothing OrElse Me.shipping_method_id <> 0 Then Return True

            If String.IsNullOrEmpty(Me.shipping_method_name) Then
                IsValid = False
                _errorMessageSB.Append("shipping_method_id is not used, but missing shipping_method_name value.")
            End If

            If Me.shipping_price <= 0 Then
                IsValid = False
                _errorMessageSB.Append("shipping_method_id is not used, but shipping_price equal or less than zero.")
            End If

            ' Returns the overall flag, which may already be False from the customer checks.
            Return IsValid
        End Function

        Private Function ValidateCustomerIDMandatoryValues() As Boolean
            ' Both ids are evaluated before returning, so the messages for both missing ids are
            ' appended.
            Dim validBillingAddressVal As Boolean = Me.billing_address_id <> Nothing OrElse Me.billing_address_id <> 0
            Dim validShippingAddressVal As Boolean = Me.shipping_address_id <> Nothing OrElse Me.shipping_address_id <> 0

            If (validBillingAddressVal = False) Then
                _errorMessageSB.Append("CustomerID is used, but missing billing_address_id value.")
            End If
            If validShippingAddressVal = False Then
                _errorMessageSB.Append("CustomerID is used, but missing shipping_address_id value.")
            End If

            If (validBillingAddressVal = False) Then Return False
            Return validShippingAddressVal
        End Function

        Private Function ValidateNotUsingCustomerId_MandatoryValues() As Boolean
            ' Only presence is checked; the address fields themselves are not inspected.
            Dim validBillingAddressObj As Boolean = Me.billing_address IsNot Nothing
            Dim validShippingAddressObj As Boolean = Me.shipping_address IsNot Nothing

            If (validBillingAddressObj = False) Then
                _errorMessageSB.Append("CustomerID is not used, but missing billing_address")
            End If

            If validShippingAddressObj = False Then
                _errorMessageSB.Append("CustomerID is not used, but missing shipping_address")
            End If
            If (validBillingAddressObj = False) Then Return False
            Return validShippingAddressObj
        End Function


        ''' <summary>
        ''' Acts as a one-way latch. Starting from True, assigning False and then True leaves it
        ''' False until ResetValid runs.
        ''' </summary>
        Private Property IsValid As Boolean
            Get
                Return _IsValidValidation
            End Get
            Set(ByVal value As Boolean)
                If _IsValidValidation = True Then
                    _IsValidValidation = value
                End If
            End Set
        End Property

        Private Sub ResetValid()
            _IsValidValidation = True
        End Sub

        ''' <summary>
        ''' Starts as True, so the first validation run behaves the same as one that follows
        ''' ResetValid.
        ''' </summary>
        Dim _IsValidValidation As Boolean = True


        Public Property customer_id As Integer
        Public Property billing_address_id As Integer
        Public Property shipping_address_id As Integer
        Public Property billing_address As Billing_Address_Info
        Public Property shipping_address As Shipping_Address_Info
        Public Property comment As String
        Public Property products As Product()
        ''' <summary>
        ''' StringEnumConverter writes the status as its member name instead of its number.
        ''' </summary>
        <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
        Public Property order_status As OrderStatusEnum
        Public Property shipping_method_id As Integer
        Public Property shipping_method_name As String
        ''' <summary>
        ''' When shipping_method_id is 0, this must be at least 1 to pass ValidateShippingMethod.
        ''' </summary>
        Public Property shipping_price As Integer
        Public Property payment_method As String

#Region "ChildClass"
        ''' <summary>
        ''' Shipping and billing address types have identical fields but are separate classes, so a
        ''' value of one cannot be assigned to the other.
        ''' </summary>
        Class Shipping_Address_Info
            Public Property firstname As String
            Public Property email As String
            Public Property telephone As String
            Public Property address1 As String
            Public Property address2 As String
            Public Property city As String
            Public Property postal_code As String
            Public Property state As String
            Public Property country As String
        End Class

        Class Billing_Address_Info
            Public Property firstname As String
            Public Property email As String
            Public Property telephone As String
            Public Property address1 As String
            Public Property address2 As String
            Public Property city As String
            Public Property postal_code As String
            Public Property state As String
            Public Property country As String
        End Class

        ''' <summary>
        ''' Unlike the update request's Integer prices, product price here is Decimal.
        ''' </summary>
        Class Product
            Public Property product_id As Integer
            Public Property quantity As Integer
            Public Property name As String
            Public Property sku As String
            Public Property price As Decimal
        End Class
#End Region

    End Class

    Public Class AddOrder_ResponseParam
        Inherits BaseResponsePOCO

        ''' <summary>
        ''' Same converter pattern as the other responses, closed over this class's RequestResponse.
        ''' </summary>
        <JsonConverter(GetType(NullResponseDeserializerJsonConverter(Of RequestResponse)))>
        Public Property response As RequestResponse

        Class RequestResponse
            Public Property status As String

            Public Property order_id As Integer
        End Class
    End Class


#End Region

End Namespace
