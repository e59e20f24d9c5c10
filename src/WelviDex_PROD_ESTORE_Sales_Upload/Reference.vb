' Acts as a SOAP client for a single operation that sends one e-commerce order and gets back an
' array of response message records. The service class inherits SoapHttpClientProtocol, which
' turns a DT_ECOMM_ORDER object graph into document/literal XML, posts it to the Url set in the
' constructor, and reads the reply into DT_ECOMM_ORDER_RESPONSERecord objects. The order graph has
' one record holding a header and line items, and the header may carry loyalty entries and
' price-condition lines. The operation can be called three ways: blocking, as a Begin/End pair, or
' through an Async method whose lazily created callback raises the Completed event with a
' SI_ECOMM_ORDER_SYNC_OUTCompletedEventArgs. Every payload value is a String, so the caller must
' format each number and date as the receiver expects.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_PROD_ESTORE_Sales_Upload
    
    ''' <summary>
    ''' The binding name and namespace here must match the service description, because the SOAP
    ''' action and the namespace of the outer request element are resolved against them on every
    ''' call.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_ECOMM_ORDER_SYNC_OUTBinding", [Namespace]:="http://jalreto.com.my/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class SI_ECOMM_ORDER_SYNC_OUTService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the completion delegate for the event-based call. It starts as Nothing and is
        ''' created on the first Async call, then reused, so every later InvokeAsync receives the
        ''' same delegate instance.
        ''' </summary>
        Private SI_ECOMM_ORDER_SYNC_OUTOperationCompleted As System.Threading.SendOrPostCallback
        
        '''<remarks/>
        Public Sub New()
            ' The base constructor prepares the HTTP/SOAP plumbing, and the default endpoint is
            ' set right after it.
            MyBase.New
            ' Sets the default endpoint; assign Url on the instance before calling to send
            ' elsewhere. The query parameters select the sender service, the interface name and
            ' the interface namespace. The namespace is percent-encoded so its colon and slashes
            ' survive inside the query string.
            Me.Url = "http://sap-po.example:50000/XISOAPAdapter/MessageServlet?s"& _ 
                "enderParty=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface=SI"& _ 
                "_ECOMM_ORDER_SYNC_OUT&interfaceNamespace=http%3A%2F%2Fjalreto.com.my%2FSAP_"& _ 
                "I019%2FOMS%2FECOMM_ORDER%2FIB"
        End Sub
        
        '''<remarks/>
        Public Event SI_ECOMM_ORDER_SYNC_OUTCompleted As SI_ECOMM_ORDER_SYNC_OUTCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_ECOMM_ORDER_SYNC_OUT(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://jalreto.com.my/SAP_I019/OMS/ECOMM_ORDER/IB")> ByVal MT_ECOMM_ORDER As DT_ECOMM_ORDER) As <System.Xml.Serialization.XmlArrayAttribute("MT_ECOMM_ORDER_RESPONSE", [Namespace]:="http://jalreto.com.my/SAP_I019/OMS/ECOMM_ORDER/IB"), System.Xml.Serialization.XmlArrayItemAttribute("Record", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> DT_ECOMM_ORDER_RESPONSERecord()
            ' Invoke finds this method by the name passed in and reads its SOAP attributes to
            ' build the request, so the string must stay equal to the method name. With the Bare
            ' style, the argument is written directly as the MT_ECOMM_ORDER body element. SOAP
            ' faults surface as exceptions from this call.
            Dim results() As Object = Me.Invoke("SI_ECOMM_ORDER_SYNC_OUT", New Object() {MT_ECOMM_ORDER})
            ' Invoke returns the method's return value as element 0. The reply's
            ' MT_ECOMM_ORDER_RESPONSE wrapper supplies the array, with one entry per Record child
            ' in document order, so a reply with three Record elements yields an array of length
            ' 3.
            Return CType(results(0),DT_ECOMM_ORDER_RESPONSERecord())
        End Function
        
        '''<remarks/>
        Public Function BeginSI_ECOMM_ORDER_SYNC_OUT(ByVal MT_ECOMM_ORDER As DT_ECOMM_ORDER, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same request without blocking and returns at once. The callback runs when
            ' the call finishes, and the caller must then pass the returned IAsyncResult to
            ' EndSI_ECOMM_ORDER_SYNC_OUT to get the data or the error.
            Return Me.BeginInvoke("SI_ECOMM_ORDER_SYNC_OUT", New Object() {MT_ECOMM_ORDER}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSI_ECOMM_ORDER_SYNC_OUT(ByVal asyncResult As System.IAsyncResult) As DT_ECOMM_ORDER_RESPONSERecord()
            ' EndInvoke waits if the call is still running and rethrows any failure from it, so
            ' exceptions from a Begin call appear here rather than in the callback.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Unpacks element 0 the same way as the synchronous call, so both paths give the same
            ' array shape.
            Return CType(results(0),DT_ECOMM_ORDER_RESPONSERecord())
        End Function
        
        '''<remarks/>
        Public Overloads Sub SI_ECOMM_ORDER_SYNC_OUTAsync(ByVal MT_ECOMM_ORDER As DT_ECOMM_ORDER)
            ' Uses Nothing as userState, so this call has no token for a Completed handler to tell
            ' it apart or for CancelAsync to target.
            Me.SI_ECOMM_ORDER_SYNC_OUTAsync(MT_ECOMM_ORDER, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SI_ECOMM_ORDER_SYNC_OUTAsync(ByVal MT_ECOMM_ORDER As DT_ECOMM_ORDER, ByVal userState As Object)
            ' Creates the delegate only once, so repeated Async calls don't each allocate a new
            ' one.
            If (Me.SI_ECOMM_ORDER_SYNC_OUTOperationCompleted Is Nothing) Then
                Me.SI_ECOMM_ORDER_SYNC_OUTOperationCompleted = AddressOf Me.OnSI_ECOMM_ORDER_SYNC_OUTOperationCompleted
            End If
            ' InvokeAsync captures the current synchronization context, so the completion handler
            ' runs on the thread that started the call, for example the UI thread in a forms
            ' application. userState travels with the call and comes back in the event args.
            Me.InvokeAsync("SI_ECOMM_ORDER_SYNC_OUT", New Object() {MT_ECOMM_ORDER}, Me.SI_ECOMM_ORDER_SYNC_OUTOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the raw completion from InvokeAsync and turns it into the typed Completed
        ''' event.
        ''' </summary>
        Private Sub OnSI_ECOMM_ORDER_SYNC_OUTOperationCompleted(ByVal arg As Object)
            ' SI_ECOMM_ORDER_SYNC_OUTCompletedEvent is the hidden delegate field Visual Basic
            ' creates for the event. If nobody has subscribed, the result, including any error, is
            ' dropped without notice.
            If (Not (Me.SI_ECOMM_ORDER_SYNC_OUTCompletedEvent) Is Nothing) Then
                ' The base class always passes InvokeCompletedEventArgs here, which carries the
                ' results array, the error, the cancelled flag and the user state together.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Hands the untyped results and any error to the typed args. The error is not
                ' thrown here; it is rethrown only when a handler reads Result.
                RaiseEvent SI_ECOMM_ORDER_SYNC_OUTCompleted(Me, New SI_ECOMM_ORDER_SYNC_OUTCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://jalreto.com.my/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDER
        
        ''' <summary>
        ''' Each message carries exactly one RECORD element. If this is Nothing, the element is left
        ''' out of the request.
        ''' </summary>
        Private rECORDField As DT_ECOMM_ORDERRECORD
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDERRECORD
        
        ''' <summary>
        ''' Header fields for the order; one Header element per record.
        ''' </summary>
        Private headerField As DT_ECOMM_ORDERRECORDHeader
        
        ''' <summary>
        ''' Line items of the order. Because the property uses XmlElement rather than XmlArray, each
        ''' entry is written as a sibling Item element with no wrapper. A Nothing or empty array
        ''' writes no Item elements at all.
        ''' </summary>
        Private itemField() As DT_ECOMM_ORDERRECORDItem
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Header() As DT_ECOMM_ORDERRECORDHeader
            Get
                Return Me.headerField
            End Get
            Set
                Me.headerField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDERRECORDHeader
        
        ''' <summary>
        ''' Each header value is written as an unqualified child element named after its property,
        ''' and the XML is case-sensitive. Renaming a property therefore renames the element the
        ''' receiver sees. The serializer writes elements in the order the properties are declared,
        ''' so reordering them changes the sequence sent.
        ''' </summary>
        Private operationField As String
        
        Private customerField As String
        
        Private referenceField As String
        
        ''' <summary>
        ''' Kept as a String, so the serializer does no date conversion; whatever text the caller
        ''' puts here is sent unchanged.
        ''' </summary>
        Private orderDateTimeField As String
        
        ''' <summary>
        ''' Amounts such as the discount, shipping fee and commission are plain text. Nothing here
        ''' parses them, checks them or totals them against the items.
        ''' </summary>
        Private headerDiscountField As String
        
        Private shippingFeeField As String
        
        Private commissionAmountField As String
        
        Private courierField As String
        
        Private courierTrackingField As String

        Private keyIdentifierField As String
        
        ''' <summary>
        ''' Like the other header strings, a Nothing value drops the element from the request
        ''' instead of sending an empty one.
        ''' </summary>
        Private w2SLocationField As String
        
        ''' <summary>
        ''' Loyalty entries are written as repeated sibling Loyalty elements with no wrapper, the
        ''' same way as Item. Two entries give two adjacent Loyalty elements directly under Header.
        ''' </summary>
        Private loyaltyField() As DT_ECOMM_ORDERRECORDHeaderLoyalty
        
        ''' <summary>
        ''' Unlike Loyalty, this array uses XmlArray and XmlArrayItem, so a wrapping PriceCondition
        ''' element encloses ConditionLine children. Two lines give one PriceCondition element
        ''' containing two ConditionLine elements.
        ''' </summary>
        Private priceConditionField() As DT_ECOMM_ORDERRECORDHeaderConditionLine
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Operation() As String
            Get
                Return Me.operationField
            End Get
            Set
                Me.operationField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Customer() As String
            Get
                Return Me.customerField
            End Get
            Set
                Me.customerField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Reference() As String
            Get
                Return Me.referenceField
            End Get
            Set
                Me.referenceField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property OrderDateTime() As String
            Get
                Return Me.orderDateTimeField
            End Get
            Set
                Me.orderDateTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property HeaderDiscount() As String
            Get
                Return Me.headerDiscountField
            End Get
            Set
                Me.headerDiscountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ShippingFee() As String
            Get
                Return Me.shippingFeeField
            End Get
            Set
                Me.shippingFeeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CommissionAmount() As String
            Get
                Return Me.commissionAmountField
            End Get
            Set
                Me.commissionAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Courier() As String
            Get
                Return Me.courierField
            End Get
            Set
                Me.courierField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CourierTracking() As String
            Get
                Return Me.courierTrackingField
            End Get
            Set
                Me.courierTrackingField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property KeyIdentifier() As String
            Get
                Return Me.keyIdentifierField
            End Get
            Set
                Me.keyIdentifierField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property W2SLocation() As String
            Get
                Return Me.w2SLocationField
            End Get
            Set
                Me.w2SLocationField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute("Loyalty", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Loyalty() As DT_ECOMM_ORDERRECORDHeaderLoyalty()
            Get
                Return Me.loyaltyField
            End Get
            Set
                Me.loyaltyField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDERRECORDHeaderLoyalty
        
        ''' <summary>
        ''' Each loyalty entry is a flat set of strings. Points, amounts, quantities and card
        ''' validity dates are all text, so each must be formatted for the receiver before it is
        ''' assigned.
        ''' </summary>
        Private loyNumberField As String
        
        Private custCardNumberField As String
        
        Private loyProgramIDField As String
        
        ''' <summary>
        ''' Awarded, redeemed and total points are independent strings. No arithmetic links them
        ''' here, so keeping them consistent is the caller's job.
        ''' </summary>
        Private loyPntsAwardedField As String
        
        Private eligibleAmountField As String
        
        ''' <summary>
        ''' The quantity and its unit of measure are separate elements, so a quantity is meaningful
        ''' only together with the UOM sent beside it.
        ''' </summary>
        Private eligibleQuantityField As String
        
        Private eligibleQuanUOMField As String
        
        Private loyPntsRedeemedField As String
        
        Private loyPntsTotalField As String
        
        Private custCardHoldNameField As String
        
        Private custCardTypeField As String
        
        ''' <summary>
        ''' The valid-from and valid-to values are strings with no date parsing or range check
        ''' between them.
        ''' </summary>
        Private custCardValidFrField As String
        
        Private custCardValidToField As String
        
        Private rebateMethodField As String
        
        ''' <summary>
        ''' The external and internal promotion identifiers are sent side by side. Either may be
        ''' left as Nothing, which omits that element.
        ''' </summary>
        Private externalPromoIDField As String
        
        Private internalPromoIDField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyNumber() As String
            Get
                Return Me.loyNumberField
            End Get
            Set
                Me.loyNumberField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardNumber() As String
            Get
                Return Me.custCardNumberField
            End Get
            Set
                Me.custCardNumberField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyProgramID() As String
            Get
                Return Me.loyProgramIDField
            End Get
            Set
                Me.loyProgramIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyPntsAwarded() As String
            Get
                Return Me.loyPntsAwardedField
            End Get
            Set
                Me.loyPntsAwardedField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EligibleAmount() As String
            Get
                Return Me.eligibleAmountField
            End Get
            Set
                Me.eligibleAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EligibleQuantity() As String
            Get
                Return Me.eligibleQuantityField
            End Get
            Set
                Me.eligibleQuantityField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EligibleQuanUOM() As String
            Get
                Return Me.eligibleQuanUOMField
            End Get
            Set
                Me.eligibleQuanUOMField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyPntsRedeemed() As String
            Get
                Return Me.loyPntsRedeemedField
            End Get
            Set
                Me.loyPntsRedeemedField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyPntsTotal() As String
            Get
                Return Me.loyPntsTotalField
            End Get
            Set
                Me.loyPntsTotalField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardHoldName() As String
            Get
                Return Me.custCardHoldNameField
            End Get
            Set
                Me.custCardHoldNameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardType() As String
            Get
                Return Me.custCardTypeField
            End Get
            Set
                Me.custCardTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardValidFr() As String
            Get
                Return Me.custCardValidFrField
            End Get
            Set
                Me.custCardValidFrField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardValidTo() As String
            Get
                Return Me.custCardValidToField
            End Get
            Set
                Me.custCardValidToField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property RebateMethod() As String
            Get
                Return Me.rebateMethodField
            End Get
            Set
                Me.rebateMethodField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ExternalPromoID() As String
            Get
                Return Me.externalPromoIDField
            End Get
            Set
                Me.externalPromoIDField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDERRECORDHeaderConditionLine
        
        ''' <summary>
        ''' One price-condition line pairs a payment type with an amount. Both are strings, written
        ''' in declaration order inside each ConditionLine.
        ''' </summary>
        Private paymentTypeField As String
        
        Private amountField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property PaymentType() As String
            Get
                Return Me.paymentTypeField
            End Get
            Set
                Me.paymentTypeField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDERRECORDItem
        
        ''' <summary>
        ''' Fields of one order line, each written as an unqualified child of Item in declaration
        ''' order. The item number is text, so the caller chooses its numbering and padding.
        ''' </summary>
        Private itemNoField As String
        
        Private articleCodeField As String
        
        Private uOMField As String
        
        ''' <summary>
        ''' The quantity is a string, so the serializer keeps any decimal or sign formatting exactly
        ''' as given.
        ''' </summary>
        Private quantityField As String
        
        Private siteField As String
        
        ''' <summary>
        ''' The before-discount and after-discount totals are sent as separate strings. Nothing here
        ''' derives one from the other or checks that they agree with TaxAmount.
        ''' </summary>
        Private totalBeforeDiscountField As String
        
        Private totalAfterDiscountField As String
        
        Private taxAmountField As String
        
        Private taxCodeField As String
        
        ''' <summary>
        ''' Sent only when the caller sets it; Nothing leaves the element out of the line.
        ''' </summary>
        Private cancelReasonField As String
        
        Private voucherAmountField As String

        ''' <summary>
        ''' These values are sent as given, and Nothing omits each element just like the other item
        ''' fields.
        ''' </summary>
        Private bbyIdField As String

        Private bbyAmountField As String

        ''' <summary>
        ''' The Sloc value is sent at line level, separate from the header's W2SLocation value.
        ''' </summary>
        Private slocField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ItemNo() As String
            Get
                Return Me.itemNoField
            End Get
            Set
                Me.itemNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ArticleCode() As String
            Get
                Return Me.articleCodeField
            End Get
            Set
                Me.articleCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property UOM() As String
            Get
                Return Me.uOMField
            End Get
            Set
                Me.uOMField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Quantity() As String
            Get
                Return Me.quantityField
            End Get
            Set
                Me.quantityField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Site() As String
            Get
                Return Me.siteField
            End Get
            Set
                Me.siteField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TotalBeforeDiscount() As String
            Get
                Return Me.totalBeforeDiscountField
            End Get
            Set
                Me.totalBeforeDiscountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TotalAfterDiscount() As String
            Get
                Return Me.totalAfterDiscountField
            End Get
            Set
                Me.totalAfterDiscountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TaxAmount() As String
            Get
                Return Me.taxAmountField
            End Get
            Set
                Me.taxAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TaxCode() As String
            Get
                Return Me.taxCodeField
            End Get
            Set
                Me.taxCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CancelReason() As String
            Get
                Return Me.cancelReasonField
            End Get
            Set
                Me.cancelReasonField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property VoucherAmount() As String
            Get
                Return Me.voucherAmountField
            End Get
            Set
                Me.voucherAmountField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BbyId() As String
            Get
                Return Me.bbyIdField
            End Get
            Set
                Me.bbyIdField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BbyAmount() As String
            Get
                Return Me.bbyAmountField
            End Get
            Set
                Me.bbyAmountField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Sloc() As String
            Get
                Return Me.slocField
            End Get
            Set
                Me.slocField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDER_RESPONSERecord
        
        ''' <summary>
        ''' One returned message. Element names here start with lowercase letters to match the reply
        ''' exactly; XML name matching is case-sensitive, so changing the case would leave these
        ''' fields unfilled after reading.
        ''' </summary>
        Private msgNoField As String
        
        ''' <summary>
        ''' The message type is returned as text. Interpreting it, for example to decide success or
        ''' failure, is up to the caller reading the array.
        ''' </summary>
        Private msgTyField As String
        
        Private msgIdField As String
        
        Private messageField As String
        
        ''' <summary>
        ''' Four message variables come back as separate elements. Any that are missing from the
        ''' reply stay Nothing.
        ''' </summary>
        Private messageV1Field As String
        
        Private messageV2Field As String
        
        Private messageV3Field As String
        
        Private messageV4Field As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property msgNo() As String
            Get
                Return Me.msgNoField
            End Get
            Set
                Me.msgNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property msgTy() As String
            Get
                Return Me.msgTyField
            End Get
            Set
                Me.msgTyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property msgId() As String
            Get
                Return Me.msgIdField
            End Get
            Set
                Me.msgIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property messageV1() As String
            Get
                Return Me.messageV1Field
            End Get
            Set
                Me.messageV1Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property messageV2() As String
            Get
                Return Me.messageV2Field
            End Get
            Set
                Me.messageV2Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property messageV3() As String
            Get
                Return Me.messageV3Field
            End Get
            Set
                Me.messageV3Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property messageV4() As String
            Get
                Return Me.messageV4Field
            End Get
            Set
                Me.messageV4Field = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_ECOMM_ORDER_SYNC_OUTCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw results array from InvokeAsync until a handler reads Result.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, here the service's completion handler, builds
        ''' these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the error, the cancelled flag and the user state, and uses them
            ' when RaiseExceptionIfNecessary runs.
            MyBase.New(exception, cancelled, userState)
            ' Stores the array without unpacking it, so the typed cast happens only when Result is
            ' read.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DT_ECOMM_ORDER_RESPONSERecord()
            Get
                ' Throws if the call was cancelled or failed, wrapping the stored error. A handler
                ' must check Error or Cancelled, or catch the exception, before it reads Result.
                Me.RaiseExceptionIfNecessary
                ' Same unpacking as the synchronous path: element 0 holds the response array.
                Return CType(Me.results(0),DT_ECOMM_ORDER_RESPONSERecord())
            End Get
        End Property
    End Class
End Namespace
