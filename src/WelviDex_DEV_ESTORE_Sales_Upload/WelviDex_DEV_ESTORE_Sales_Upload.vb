' Uploads one e-commerce order to a remote SOAP operation and returns an array of response
' records. The order is a header with loyalty entries and price-condition lines, plus item lines.
' The proxy class inherits SoapHttpClientProtocol: the request graph is serialized by
' XmlSerializer, posted to Url, and the reply's MT_ECOMM_ORDER_RESPONSE wrapper is read back as
' records. Callers build DT_ECOMM_ORDER, set its RECORD, fill Header and Item, then choose the
' blocking call, the Begin/End pair, or the event-based Async call whose completed event carries
' the result. Header, loyalty and condition values are all strings, so amounts, dates and flags
' are sent exactly as given, with no checking or formatting.
#Disable Warning
Option Strict Off

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_DEV_ESTORE_Sales_Upload
''' <summary>
''' Proxy for the order operation. Url, Timeout and Credentials persist on the instance across
''' calls, and the binding attributes name the contract it speaks.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="SI_ECOMM_ORDER_SYNC_OUTBinding", [Namespace]:="http://retail-erp.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
Public Class SI_ECOMM_ORDER_SYNC_OUTService
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Completion delegate shared by all Async calls on this instance. It is set lazily on the
    ''' first one and reused after that.
    ''' </summary>
    Private SI_ECOMM_ORDER_SYNC_OUTOperationCompleted As System.Threading.SendOrPostCallback
    
    Public Sub New()
        MyBase.New
        ' Default endpoint set at construction. Reassign Url before calling to send to a different
        ' host, since each call reads it at send time.
        Me.Url = "http://pi-dev.example:50000/XISOAPAdapter/MessageServlet?senderParty=&s" &
            "enderService=BC_CPRMS&receiverParty=&receiverService=&interface=SI_ECOMM_ORDER_S" &
            "YNC_OUT&interfaceNamespace=http%3A%2F%2Fretail-erp.example%2FSAP_I019%2FOMS%2FEC" &
            "OMM_ORDER%2FIB"
    End Sub
    
    Public Event SI_ECOMM_ORDER_SYNC_OUTCompleted As SI_ECOMM_ORDER_SYNC_OUTCompletedEventHandler
    
    ''' <summary>
    ''' Bare document/literal: MT_ECOMM_ORDER is written directly as the body element. The reply is
    ''' expected as MT_ECOMM_ORDER_RESPONSE containing repeated Record elements, and each Record
    ''' becomes one array entry.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
    Public Function SI_ECOMM_ORDER_SYNC_OUT(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://retail-erp.example/SAP_I019/OMS/ECOMM_ORDER/IB")> ByVal MT_ECOMM_ORDER As DT_ECOMM_ORDER) As <System.Xml.Serialization.XmlArrayAttribute("MT_ECOMM_ORDER_RESPONSE", [Namespace]:="http://retail-erp.example/SAP_I019/OMS/ECOMM_ORDER/IB"), System.Xml.Serialization.XmlArrayItemAttribute("Record", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> DT_ECOMM_ORDER_RESPONSERecord()
        ' Blocks until the reply is parsed. A SOAP fault is thrown as SoapException and a network
        ' failure as WebException, and index 0 of the results holds the return value.
        Dim results() As Object = Me.Invoke("SI_ECOMM_ORDER_SYNC_OUT", New Object() {MT_ECOMM_ORDER})
        Return CType(results(0),DT_ECOMM_ORDER_RESPONSERecord())
    End Function
    
    ''' <summary>
    ''' Returns at once. Pass the IAsyncResult to EndSI_ECOMM_ORDER_SYNC_OUT to collect the records;
    ''' any fault is rethrown there.
    ''' </summary>
    Public Function BeginSI_ECOMM_ORDER_SYNC_OUT(ByVal MT_ECOMM_ORDER As DT_ECOMM_ORDER, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("SI_ECOMM_ORDER_SYNC_OUT", New Object() {MT_ECOMM_ORDER}, callback, asyncState)
    End Function
    
    Public Function EndSI_ECOMM_ORDER_SYNC_OUT(ByVal asyncResult As System.IAsyncResult) As DT_ECOMM_ORDER_RESPONSERecord()
        ' EndInvoke waits if the request has not finished, then unpacks the reply the same way the
        ' blocking call does.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),DT_ECOMM_ORDER_RESPONSERecord())
    End Function
    
    ''' <summary>
    ''' Convenience overload; the completed handler then sees UserState as Nothing.
    ''' </summary>
    Public Overloads Sub SI_ECOMM_ORDER_SYNC_OUTAsync(ByVal MT_ECOMM_ORDER As DT_ECOMM_ORDER)
        Me.SI_ECOMM_ORDER_SYNC_OUTAsync(MT_ECOMM_ORDER, Nothing)
    End Sub
    
    ''' <summary>
    ''' Non-blocking call. userState identifies this call in the completed event and in CancelAsync.
    ''' The delegate is created on the first call only, so later calls reuse it.
    ''' </summary>
    Public Overloads Sub SI_ECOMM_ORDER_SYNC_OUTAsync(ByVal MT_ECOMM_ORDER As DT_ECOMM_ORDER, ByVal userState As Object)
        If (Me.SI_ECOMM_ORDER_SYNC_OUTOperationCompleted Is Nothing) Then
            Me.SI_ECOMM_ORDER_SYNC_OUTOperationCompleted = AddressOf Me.OnSI_ECOMM_ORDER_SYNC_OUTOperationCompleted
        End If
        Me.InvokeAsync("SI_ECOMM_ORDER_SYNC_OUT", New Object() {MT_ECOMM_ORDER}, Me.SI_ECOMM_ORDER_SYNC_OUTOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Runs when InvokeAsync finishes. It raises the typed event only when a handler is attached,
    ''' checked through the event's backing field. Results, error, cancelled flag and user state are
    ''' passed on unchanged.
    ''' </summary>
    Private Sub OnSI_ECOMM_ORDER_SYNC_OUTOperationCompleted(ByVal arg As Object)
        If (Not (Me.SI_ECOMM_ORDER_SYNC_OUTCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SI_ECOMM_ORDER_SYNC_OUTCompleted(Me, New SI_ECOMM_ORDER_SYNC_OUTCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Cancels the pending Async call whose userState matches; this member only forwards to the
    ''' base method.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
End Class

''' <summary>
''' Request root holding a single RECORD, so each call uploads one order. A Nothing RECORD is
''' omitted, leaving the body element empty.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://retail-erp.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
Public Class DT_ECOMM_ORDER
    
    Private rECORDField As DT_ECOMM_ORDERRECORD
    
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
''' One order: a Header element followed by its items.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retail-erp.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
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
    ''' Items use XmlElement rather than XmlArray, so each entry is written as its own Item element
    ''' directly inside RECORD, with no wrapper. A two-item array gives RECORD, Header, Item, Item.
    ''' A Nothing or empty array writes no Item elements.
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
''' Order header. Values are written as unqualified child elements in declaration order. A property
''' left as Nothing is omitted from the XML rather than sent as an empty element.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retail-erp.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
Public Class DT_ECOMM_ORDERRECORDHeader
    
    Private operationField As String
    
    Private customerField As String
    
    ''' <summary>
    ''' Customer, Reference and OrderDateTime are free text, and nothing here parses the timestamp
    ''' or checks that the reference is set.
    ''' </summary>
    Private referenceField As String
    
    Private orderDateTimeField As String
    
    ''' <summary>
    ''' Discount, shipping fee and commission travel as strings. No arithmetic or decimal formatting
    ''' happens here, so the caller's text is sent as is.
    ''' </summary>
    Private headerDiscountField As String
    
    Private shippingFeeField As String
    
    Private commissionAmountField As String
    
    Private courierField As String
    
    Private courierTrackingField As String
    
    Private w2SLocationField As String
    
    Private loyaltyField() As DT_ECOMM_ORDERRECORDHeaderLoyalty
    
    Private priceConditionField() As DT_ECOMM_ORDERRECORDHeaderConditionLine
    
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
    Public Property W2SLocation() As String
        Get
            Return Me.w2SLocationField
        End Get
        Set
            Me.w2SLocationField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Loyalty, like Item, is a flat repeated element. Each array entry becomes one Loyalty element
    ''' inside Header, with no wrapper, and a Nothing array writes none.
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
    ''' Unlike Loyalty, PriceCondition is written as one PriceCondition wrapper containing a
    ''' ConditionLine element per entry; Nothing entries are not written. Three lines give
    ''' PriceCondition holding three ConditionLine elements.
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
''' One loyalty entry for the order. Card, points, eligibility and promotion values are all text, so
''' counts and amounts must already be formatted by the caller. Unset values are left out of the
''' XML.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retail-erp.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
Public Class DT_ECOMM_ORDERRECORDHeaderLoyalty
    
    Private loyNumberField As String
    
    Private custCardNumberField As String
    
    Private loyProgramIDField As String
    
    ''' <summary>
    ''' Points awarded, redeemed and total are separate strings. Nothing here computes the total or
    ''' checks it against the other two.
    ''' </summary>
    Private loyPntsAwardedField As String
    
    Private eligibleAmountField As String
    
    Private eligibleQuantityField As String
    
    Private eligibleQuanUOMField As String
    
    Private loyPntsRedeemedField As String
    
    Private loyPntsTotalField As String
    
    Private custCardHoldNameField As String
    
    Private custCardTypeField As String
    
    ''' <summary>
    ''' Validity start and end are free text with no date parsing or range check, so they are sent
    ''' exactly as given.
    ''' </summary>
    Private custCardValidFrField As String
    
    Private custCardValidToField As String
    
    Private rebateMethodField As String
    
    ''' <summary>
    ''' The external and internal promotion IDs are independent values; neither is derived from the
    ''' other here.
    ''' </summary>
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
''' One price-condition line pairing a payment type with an amount, both as text.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retail-erp.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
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
    ''' Amount is not parsed: a value such as 12.50 is sent as the exact string given, so decimal
    ''' separator and precision are the caller's responsibility.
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
