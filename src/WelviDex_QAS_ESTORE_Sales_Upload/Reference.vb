' Sends one order record to a fixed SOAP endpoint and returns an array of response records. The
' record is a header with optional loyalty and price-condition entries, plus repeated item lines.
' SI_ECOMM_ORDER_SYNC_OUTService inherits the framework SOAP client: each call path passes the
' DT_ECOMM_ORDER object to the base class, which turns it into XML by the attributes on the data
' classes, posts it to the constructor's URL and deserializes the reply. The blocking call, the
' Begin/End pair and the event-based Async method all pass the operation name
' SI_ECOMM_ORDER_SYNC_OUT, so the base class applies the same SOAP method settings to each. All
' leaf values of the header, loyalty and condition classes are strings, so any number, date and
' amount formatting is left to the caller.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_QAS_ESTORE_Sales_Upload

    ''' <summary>
    ''' The same namespace appears in the parameter and return attributes below and, URL-encoded, in
    ''' the constructor URL; change them together.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_ECOMM_ORDER_SYNC_OUTBinding", [Namespace]:="http://retailer.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class SI_ECOMM_ORDER_SYNC_OUTService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Created once on the first SI_ECOMM_ORDER_SYNC_OUTAsync call and reused afterwards; it is
        ''' the only route from the base class back to the completion event.
        ''' </summary>
        Private SI_ECOMM_ORDER_SYNC_OUTOperationCompleted As System.Threading.SendOrPostCallback

        Public Sub New()
            MyBase.New
            ' Only the endpoint is set here; Timeout, Credentials and Proxy keep their base-class
            ' defaults unless the caller sets them before calling. The query string fixes the
            ' sender service and interface, so a different target needs Url reassigned.
            Me.Url = "http://sappo-qas.retailer.example:52000/XISOAPAdapter/MessageServlet?sen"& _
                "derParty=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface=SI_EC"& _
                "OMM_ORDER_SYNC_OUT&interfaceNamespace=http%3A%2F%2Fretailer.example%2FSAP_I019"& _
                "%2FOMS%2FECOMM_ORDER%2FIB"
        End Sub

        Public Event SI_ECOMM_ORDER_SYNC_OUTCompleted As SI_ECOMM_ORDER_SYNC_OUTCompletedEventHandler

        ''' <summary>
        ''' Bare document/literal means MT_ECOMM_ORDER is written directly as the body element. The
        ''' reply's MT_ECOMM_ORDER_RESPONSE element is read as a list of unqualified Record
        ''' children, one DT_ECOMM_ORDER_RESPONSERecord each.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_ECOMM_ORDER_SYNC_OUT(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://retailer.example/SAP_I019/OMS/ECOMM_ORDER/IB")> ByVal MT_ECOMM_ORDER As DT_ECOMM_ORDER) As <System.Xml.Serialization.XmlArrayAttribute("MT_ECOMM_ORDER_RESPONSE", [Namespace]:="http://retailer.example/SAP_I019/OMS/ECOMM_ORDER/IB"), System.Xml.Serialization.XmlArrayItemAttribute("Record", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> DT_ECOMM_ORDER_RESPONSERecord()
            ' Blocks the calling thread for the whole round trip. A SOAP fault is thrown as
            ' SoapException and an HTTP or network failure as WebException.
            Dim results() As Object = Me.Invoke("SI_ECOMM_ORDER_SYNC_OUT", New Object() {MT_ECOMM_ORDER})
            ' There are no out parameters, so results(0) is the only entry and holds the return
            ' array.
            Return CType(results(0),DT_ECOMM_ORDER_RESPONSERecord())
        End Function

        ''' <summary>
        ''' Non-blocking start of the same request; keep the IAsyncResult, because
        ''' EndSI_ECOMM_ORDER_SYNC_OUT needs it to collect the records.
        ''' </summary>
        Public Function BeginSI_ECOMM_ORDER_SYNC_OUT(ByVal MT_ECOMM_ORDER As DT_ECOMM_ORDER, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SI_ECOMM_ORDER_SYNC_OUT", New Object() {MT_ECOMM_ORDER}, callback, asyncState)
        End Function

        Public Function EndSI_ECOMM_ORDER_SYNC_OUT(ByVal asyncResult As System.IAsyncResult) As DT_ECOMM_ORDER_RESPONSERecord()
            ' Waits for completion if needed, and any fault from the request is thrown here rather
            ' than from Begin.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DT_ECOMM_ORDER_RESPONSERecord())
        End Function

        Public Overloads Sub SI_ECOMM_ORDER_SYNC_OUTAsync(ByVal MT_ECOMM_ORDER As DT_ECOMM_ORDER)
            Me.SI_ECOMM_ORDER_SYNC_OUTAsync(MT_ECOMM_ORDER, Nothing)
        End Sub

        Public Overloads Sub SI_ECOMM_ORDER_SYNC_OUTAsync(ByVal MT_ECOMM_ORDER As DT_ECOMM_ORDER, ByVal userState As Object)
            ' Lazy one-time creation of the completion delegate; both overloads end up here.
            If (Me.SI_ECOMM_ORDER_SYNC_OUTOperationCompleted Is Nothing) Then
                Me.SI_ECOMM_ORDER_SYNC_OUTOperationCompleted = AddressOf Me.OnSI_ECOMM_ORDER_SYNC_OUTOperationCompleted
            End If
            ' Returns immediately. When the reply or an error arrives, the base class posts the
            ' cached delegate to the synchronization context that was current at this call, so
            ' event handlers run there.
            Me.InvokeAsync("SI_ECOMM_ORDER_SYNC_OUT", New Object() {MT_ECOMM_ORDER}, Me.SI_ECOMM_ORDER_SYNC_OUTOperationCompleted, userState)
        End Sub

        Private Sub OnSI_ECOMM_ORDER_SYNC_OUTOperationCompleted(ByVal arg As Object)
            ' Tests the hidden backing field VB declares for SI_ECOMM_ORDER_SYNC_OUTCompleted.
            ' With no handler attached, no args object is built and the completion is dropped
            ' silently.
            If (Not (Me.SI_ECOMM_ORDER_SYNC_OUTCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState pass through unchanged from the base
                ' class's InvokeCompletedEventArgs.
                RaiseEvent SI_ECOMM_ORDER_SYNC_OUTCompleted(Me, New SI_ECOMM_ORDER_SYNC_OUTCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Forwards to the base class; only an operation started with this same userState object is
        ''' cancelled. Calls made through the one-argument overload carry Nothing as their state.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class

    ''' <summary>
    ''' Request root holding a single RECORD, so one call carries one record; a Nothing RECORD sends
    ''' an empty root element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://retailer.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDER

        Private rECORDField As DT_ECOMM_ORDERRECORD

        ''' <summary>
        ''' Unqualified: RECORD and everything beneath it is written without a namespace, and only
        ''' the root element is namespace-qualified.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property RECORD() As DT_ECOMM_ORDERRECORD
            Get
                Return Me.rECORDField
            End Get
            Set
                Me.rECORDField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Pairs one Header with any number of Item lines. AnonymousType means this class has no named
    ''' schema type and is matched only by its position under RECORD.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDERRECORD

        Private headerField As DT_ECOMM_ORDERRECORDHeader

        Private itemField() As DT_ECOMM_ORDERRECORDItem

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Header() As DT_ECOMM_ORDERRECORDHeader
            Get
                Return Me.headerField
            End Get
            Set
                Me.headerField = value
            End Set
        End Property

        ''' <summary>
        ''' XmlElement on an array gives flat repeated Item elements directly under RECORD with no
        ''' wrapper, unlike PriceCondition in the header. An empty or Nothing array writes no Item
        ''' at all.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Item() As DT_ECOMM_ORDERRECORDItem()
            Get
                Return Me.itemField
            End Get
            Set
                Me.itemField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Order-level fields plus two collections. Scalar values pass through unchanged, and any left
    ''' Nothing are omitted from the XML.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDERRECORDHeader

        Private operationField As String

        Private customerField As String

        Private referenceField As String

        ''' <summary>
        ''' Kept as text, so the serializer neither formats nor validates the date and time; the
        ''' caller must supply the exact form wanted on the wire.
        ''' </summary>
        Private orderDateTimeField As String

        ''' <summary>
        ''' Discount, fee and commission amounts are strings too, so decimal separator and precision
        ''' come from whoever sets them. For example, a value formatted under a culture that uses
        ''' comma decimals is sent with the comma.
        ''' </summary>
        Private headerDiscountField As String

        Private shippingFeeField As String

        Private commissionAmountField As String

        Private courierField As String

        Private courierTrackingField As String

        Private keyIdentifierField As String

        Private w2SLocationField As String

        Private loyaltyField() As DT_ECOMM_ORDERRECORDHeaderLoyalty

        Private priceConditionField() As DT_ECOMM_ORDERRECORDHeaderConditionLine

        ''' <summary>
        ''' No Order is set, so element order comes from property order as reflection returns it, in
        ''' practice the declaration order. Moving these properties can change the XML sequence.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Operation() As String
            Get
                Return Me.operationField
            End Get
            Set
                Me.operationField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Customer() As String
            Get
                Return Me.customerField
            End Get
            Set
                Me.customerField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Reference() As String
            Get
                Return Me.referenceField
            End Get
            Set
                Me.referenceField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property OrderDateTime() As String
            Get
                Return Me.orderDateTimeField
            End Get
            Set
                Me.orderDateTimeField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property HeaderDiscount() As String
            Get
                Return Me.headerDiscountField
            End Get
            Set
                Me.headerDiscountField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ShippingFee() As String
            Get
                Return Me.shippingFeeField
            End Get
            Set
                Me.shippingFeeField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CommissionAmount() As String
            Get
                Return Me.commissionAmountField
            End Get
            Set
                Me.commissionAmountField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Courier() As String
            Get
                Return Me.courierField
            End Get
            Set
                Me.courierField = value
            End Set
        End Property

        ''' <summary>
        ''' Courier and CourierTracking are independent strings; nothing here requires one when the
        ''' other is set.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CourierTracking() As String
            Get
                Return Me.courierTrackingField
            End Get
            Set
                Me.courierTrackingField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property KeyIdentifier() As String
            Get
                Return Me.keyIdentifierField
            End Get
            Set
                Me.keyIdentifierField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property W2SLocation() As String
            Get
                Return Me.w2SLocationField
            End Get
            Set
                Me.w2SLocationField = value
            End Set
        End Property

        ''' <summary>
        ''' Flat repeated Loyalty elements with no wrapper, one per array entry, so two entries give
        ''' two sibling Loyalty elements after W2SLocation.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("Loyalty", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Loyalty() As DT_ECOMM_ORDERRECORDHeaderLoyalty()
            Get
                Return Me.loyaltyField
            End Get
            Set
                Me.loyaltyField = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike Loyalty, this array gets a PriceCondition wrapper holding one ConditionLine per
        ''' entry. A Nothing array omits the wrapper, while an empty array still writes an empty
        ''' PriceCondition element. Nothing entries are skipped because IsNullable is false.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("ConditionLine", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property PriceCondition() As DT_ECOMM_ORDERRECORDHeaderConditionLine()
            Get
                Return Me.priceConditionField
            End Get
            Set
                Me.priceConditionField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One loyalty entry whose members are all optional strings, so points, amounts, quantities and
    ''' card validity dates are neither parsed nor range-checked before sending.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDERRECORDHeaderLoyalty

        Private loyNumberField As String

        Private custCardNumberField As String

        Private loyProgramIDField As String

        Private loyPntsAwardedField As String

        Private eligibleAmountField As String

        Private eligibleQuantityField As String

        Private eligibleQuanUOMField As String

        Private loyPntsRedeemedField As String

        Private loyPntsTotalField As String

        Private custCardHoldNameField As String

        Private custCardTypeField As String

        Private custCardValidFrField As String

        Private custCardValidToField As String

        Private rebateMethodField As String

        Private externalPromoIDField As String

        Private internalPromoIDField As String

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyNumber() As String
            Get
                Return Me.loyNumberField
            End Get
            Set
                Me.loyNumberField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardNumber() As String
            Get
                Return Me.custCardNumberField
            End Get
            Set
                Me.custCardNumberField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyProgramID() As String
            Get
                Return Me.loyProgramIDField
            End Get
            Set
                Me.loyProgramIDField = value
            End Set
        End Property

        ''' <summary>
        ''' Awarded, redeemed and total points are separate strings and no sum is computed or
        ''' checked here; a total of 10 with 4 awarded and 3 redeemed is sent exactly as given.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyPntsAwarded() As String
            Get
                Return Me.loyPntsAwardedField
            End Get
            Set
                Me.loyPntsAwardedField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EligibleAmount() As String
            Get
                Return Me.eligibleAmountField
            End Get
            Set
                Me.eligibleAmountField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EligibleQuantity() As String
            Get
                Return Me.eligibleQuantityField
            End Get
            Set
                Me.eligibleQuantityField = value
            End Set
        End Property

        ''' <summary>
        ''' EligibleQuanUOM is independent of EligibleQuantity; the unit is not taken from the
        ''' quantity text.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EligibleQuanUOM() As String
            Get
                Return Me.eligibleQuanUOMField
            End Get
            Set
                Me.eligibleQuanUOMField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyPntsRedeemed() As String
            Get
                Return Me.loyPntsRedeemedField
            End Get
            Set
                Me.loyPntsRedeemedField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyPntsTotal() As String
            Get
                Return Me.loyPntsTotalField
            End Get
            Set
                Me.loyPntsTotalField = value
            End Set
        End Property

        ''' <summary>
        ''' The holder name goes out as plain element text; the serializer escapes XML special
        ''' characters such as an ampersand but changes nothing else.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardHoldName() As String
            Get
                Return Me.custCardHoldNameField
            End Get
            Set
                Me.custCardHoldNameField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardType() As String
            Get
                Return Me.custCardTypeField
            End Get
            Set
                Me.custCardTypeField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardValidFr() As String
            Get
                Return Me.custCardValidFrField
            End Get
            Set
                Me.custCardValidFrField = value
            End Set
        End Property

        ''' <summary>
        ''' Validity dates are free text, and there is no check that CustCardValidFr is before
        ''' CustCardValidTo.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardValidTo() As String
            Get
                Return Me.custCardValidToField
            End Get
            Set
                Me.custCardValidToField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property RebateMethod() As String
            Get
                Return Me.rebateMethodField
            End Get
            Set
                Me.rebateMethodField = value
            End Set
        End Property

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ExternalPromoID() As String
            Get
                Return Me.externalPromoIDField
            End Get
            Set
                Me.externalPromoIDField = value
            End Set
        End Property

        ''' <summary>
        ''' External and internal promotion IDs are sent side by side with no mapping between them.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property InternalPromoID() As String
            Get
                Return Me.internalPromoIDField
            End Get
            Set
                Me.internalPromoIDField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' One price-condition line, serialized as a ConditionLine element inside the header's
    ''' PriceCondition wrapper.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDERRECORDHeaderConditionLine

        Private paymentTypeField As String

        Private amountField As String

        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property PaymentType() As String
            Get
                Return Me.paymentTypeField
            End Get
            Set
                Me.paymentTypeField = value
            End Set
        End Property

        ''' <summary>
        ''' Amount is text, so 12.50 and 12.5 are sent as different strings; any rounding must
        ''' happen before assignment.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Amount() As String
            Get
                Return Me.amountField
            End Get
            Set
                Me.amountField = value
            End Set
        End Property
    End Class

End Namespace
