' Posts an array of sales transactions to a SOAP endpoint and returns the reply element; each
' transaction is a header with line items, tenders and loyalty entries. The service class follows
' the same pattern as the financial-transaction client in this program. One operation is offered
' as a blocking call, a Begin/End pair and event-based Async overloads that report through a
' Completed event. The transaction class is an XML-serializable shape whose attributes set element
' names and nesting, and each of its three lists is written as a wrapper element of Item children.
' Header values are strings passed through unchanged.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_PROD_POS_Sales_Upload
    
    ''' <summary>
    ''' The binding namespace differs from the financial-transaction client. It is repeated on the
    ''' parameter and return attributes of the operation, so all three must be changed together.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_PointOfSaleTransactionCreateRequest_Sync_OutBinding", [Namespace]:="http://retail.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class SI_PointOfSaleTransactionCreateRequest_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' One cached completion delegate per instance, created on the first Async call and reused
        ''' for later calls.
        ''' </summary>
        Private SI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Default endpoint. It differs from the other client only in the interface name and its
        ''' percent-encoded namespace in the query string. Assign Url after construction to point
        ''' elsewhere.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = "http://sap-po.example:50000/XISOAPAdapter/MessageServlet?"& _ 
                "senderParty=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface=S"& _ 
                "I_PointOfSaleTransactionCreateRequest_Sync_Out&interfaceNamespace=http%3A%2F%2F"& _ 
                "retail.example%2FCAR_I001%2FSOP%2FSales_Payment_Inbound%2FIB"
        End Sub
        
        ''' <summary>
        ''' Raised for every finished Async call, whether it succeeded, failed or was cancelled;
        ''' nothing is delivered if no handler is attached.
        ''' </summary>
        Public Event SI_PointOfSaleTransactionCreateRequest_Sync_OutCompleted As SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventHandler
        
        ''' <summary>
        ''' Blocking send. With Bare style the body root is a wrapper named after the parameter,
        ''' MT_SalesInbound_GPOS, holding one unqualified Transaction element per array entry. The
        ''' reply's MT_SalesInbound_GPOS_Response element becomes the single return part read from
        ''' results(0). Faults and transport errors are thrown to the caller.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_PointOfSaleTransactionCreateRequest_Sync_Out(<System.Xml.Serialization.XmlArrayAttribute([Namespace]:="http://retail.example/CAR_I001/SOP/Sales_Payment_Inbound/IB"), System.Xml.Serialization.XmlArrayItemAttribute("Transaction", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByVal MT_SalesInbound_GPOS() As DT_SalesInbound_GPOSTransaction) As <System.Xml.Serialization.XmlElementAttribute("MT_SalesInbound_GPOS_Response", [Namespace]:="http://retail.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")> DT_SalesInbound_GPOS_Response
            Dim results() As Object = Me.Invoke("SI_PointOfSaleTransactionCreateRequest_Sync_Out", New Object() {MT_SalesInbound_GPOS})
            Return CType(results(0),DT_SalesInbound_GPOS_Response)
        End Function
        
        ''' <summary>
        ''' Starts the same call without blocking; End must be called with the returned IAsyncResult
        ''' to obtain the response or the exception.
        ''' </summary>
        Public Function BeginSI_PointOfSaleTransactionCreateRequest_Sync_Out(ByVal MT_SalesInbound_GPOS() As DT_SalesInbound_GPOSTransaction, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SI_PointOfSaleTransactionCreateRequest_Sync_Out", New Object() {MT_SalesInbound_GPOS}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Waits for the Begin call, rethrows any failure from it, and otherwise unwraps its single
        ''' return part.
        ''' </summary>
        Public Function EndSI_PointOfSaleTransactionCreateRequest_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_SalesInbound_GPOS_Response
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DT_SalesInbound_GPOS_Response)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as the user state; the outcome comes only through the Completed event.
        ''' </summary>
        Public Overloads Sub SI_PointOfSaleTransactionCreateRequest_Sync_OutAsync(ByVal MT_SalesInbound_GPOS() As DT_SalesInbound_GPOSTransaction)
            Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutAsync(MT_SalesInbound_GPOS, Nothing)
        End Sub
        
        ''' <summary>
        ''' InvokeAsync captures the caller's synchronization context, so Completed is raised back
        ''' on that thread, for example the UI thread of a form. userState comes back in the event
        ''' args and identifies the call to CancelAsync.
        ''' </summary>
        Public Overloads Sub SI_PointOfSaleTransactionCreateRequest_Sync_OutAsync(ByVal MT_SalesInbound_GPOS() As DT_SalesInbound_GPOSTransaction, ByVal userState As Object)
            If (Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted Is Nothing) Then
                ' Built only once per instance; later calls reuse this delegate.
                Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted = AddressOf Me.OnSI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted
            End If
            Me.InvokeAsync("SI_PointOfSaleTransactionCreateRequest_Sync_Out", New Object() {MT_SalesInbound_GPOS}, Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs after InvokeAsync finishes or is cancelled. It turns the untyped
        ''' InvokeCompletedEventArgs into the typed args so handlers can read Result directly.
        ''' </summary>
        Private Sub OnSI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted(ByVal arg As Object)
            ' The implicit backing field of the event is Nothing until a handler is added, so with
            ' no subscriber the outcome is dropped here.
            If (Not (Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SI_PointOfSaleTransactionCreateRequest_Sync_OutCompleted(Me, New SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending Async call started with the same userState object; its Completed
        ''' event then reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' One Transaction element of the sales request. Properties become unqualified child elements
    ''' in declaration order. A property left Nothing is left out of the XML, while an empty string
    ''' is sent as an empty element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retail.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransaction
        
        Private transactionTypeField As String
        
        ''' <summary>
        ''' Dates and times are text sent exactly as set, so the caller's format is what the
        ''' receiver gets.
        ''' </summary>
        Private businessDateField As String
        
        Private storeField As String
        
        Private pOSIDField As String
        
        Private receiptNoField As String
        
        Private beginTimeField As String
        
        Private endTimeField As String
        
        Private cashierIDField As String
        
        Private originalReceiptField As String
        
        ''' <summary>
        ''' Customer values are plain text; no format check is made on the email or phone values
        ''' here.
        ''' </summary>
        Private deposit_CustNameField As String
        
        Private deposit_CustEmailField As String
        
        Private deposit_CustPhoneField As String
        
        ''' <summary>
        ''' The three lists below have different element types but all use Item as the child element
        ''' name. Only the wrapper element tells them apart in the XML.
        ''' </summary>
        Private retailLineItemField() As DT_SalesInbound_GPOSTransactionItem
        
        Private tenderField() As DT_SalesInbound_GPOSTransactionItem3
        
        Private loyaltyField() As DT_SalesInbound_GPOSTransactionItem4
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TransactionType() As String
            Get
                Return Me.transactionTypeField
            End Get
            Set
                Me.transactionTypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BusinessDate() As String
            Get
                Return Me.businessDateField
            End Get
            Set
                Me.businessDateField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Store() As String
            Get
                Return Me.storeField
            End Get
            Set
                Me.storeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property POSID() As String
            Get
                Return Me.pOSIDField
            End Get
            Set
                Me.pOSIDField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ReceiptNo() As String
            Get
                Return Me.receiptNoField
            End Get
            Set
                Me.receiptNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BeginTime() As String
            Get
                Return Me.beginTimeField
            End Get
            Set
                Me.beginTimeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EndTime() As String
            Get
                Return Me.endTimeField
            End Get
            Set
                Me.endTimeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CashierID() As String
            Get
                Return Me.cashierIDField
            End Get
            Set
                Me.cashierIDField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property OriginalReceipt() As String
            Get
                Return Me.originalReceiptField
            End Get
            Set
                Me.originalReceiptField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Deposit_CustName() As String
            Get
                Return Me.deposit_CustNameField
            End Get
            Set
                Me.deposit_CustNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Deposit_CustEmail() As String
            Get
                Return Me.deposit_CustEmailField
            End Get
            Set
                Me.deposit_CustEmailField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Deposit_CustPhone() As String
            Get
                Return Me.deposit_CustPhoneField
            End Get
            Set
                Me.deposit_CustPhoneField = value
            End Set
        End Property
        
        ''' <summary>
        ''' RetailLineItem becomes a wrapper of Item children. Nothing omits the wrapper, while an
        ''' empty array writes it with no children.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property RetailLineItem() As DT_SalesInbound_GPOSTransactionItem()
            Get
                Return Me.retailLineItemField
            End Get
            Set
                Me.retailLineItemField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Tender uses the same Item child name under its own Tender wrapper, so a reader tells
        ''' tenders from line items only by that wrapper.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Tender() As DT_SalesInbound_GPOSTransactionItem3()
            Get
                Return Me.tenderField
            End Get
            Set
                Me.tenderField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Loyalty follows the same shape. Leaving it Nothing keeps its wrapper out of the message
        ''' when a sale has no loyalty entries.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Loyalty() As DT_SalesInbound_GPOSTransactionItem4()
            Get
                Return Me.loyaltyField
            End Get
            Set
                Me.loyaltyField = value
            End Set
        End Property
    End Class
    
End Namespace
