' Posts an array of financial transaction records to a SOAP endpoint and returns a reply carrying
' a message ID and a status string; each record is a header with a list of movement items. The
' service class is the client. The DT_ classes are plain XML-serializable shapes that
' XmlSerializer maps to and from the message body, so their attributes, not their code, decide the
' wire format. One operation is offered three ways: a blocking call, a Begin/End pair, and
' event-based Async overloads that report through the Completed event and its typed event args.
' Every data value is a string, so the caller must format dates, times and amounts before sending.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_PROD_POS_CashBankIn_Upload
    
    ''' <summary>
    ''' The binding name and namespace identify the service contract. The same namespace is repeated
    ''' on the parameter and return attributes of the operation below, so a change to one must be
    ''' made in all three places to keep the body elements consistent.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_FinancialTransactionCreateRequest_Sync_OutBinding", [Namespace]:="http://retail.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Public Class SI_FinancialTransactionCreateRequest_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Cached delegate to the private completion handler. It is built on the first Async call
        ''' and reused afterwards, so every asynchronous call of this instance routes back through
        ''' that one method.
        ''' </summary>
        Private SI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Sets the default endpoint. The query string names the sender service and the interface,
        ''' with the interface namespace percent-encoded. Callers can assign Url after construction
        ''' to reach another host without changing anything else.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = "http://sap-po.example:50000/XISOAPAdapter/MessageServlet?"& _ 
                "senderParty=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface=S"& _ 
                "I_FinancialTransactionCreateRequest_Sync_Out&interfaceNamespace=http%3A%2F%2F"& _ 
                "retail.example%2FCAR_I004%2FSOP%2FFinancial_Transaction_Inbound%2FIB"
        End Sub
        
        ''' <summary>
        ''' Raised once for each Async call, whether it succeeded, failed or was cancelled. With no
        ''' handler attached, that call's response, error and cancel flag are dropped.
        ''' </summary>
        Public Event SI_FinancialTransactionCreateRequest_Sync_OutCompleted As SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventHandler
        
        ''' <summary>
        ''' Blocking call: Invoke serializes the array with XmlSerializer, sends it with the
        ''' SOAPAction named here and waits for the reply. Bare style puts the parameter directly
        ''' under the SOAP body, so XmlArray makes the body root an element named after the
        ''' parameter, holding one unqualified Transaction element per array entry. A SOAP fault
        ''' comes back as a SoapException and a transport failure as a WebException, both thrown to
        ''' the caller.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_FinancialTransactionCreateRequest_Sync_Out(<System.Xml.Serialization.XmlArrayAttribute([Namespace]:="http://retail.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB"), System.Xml.Serialization.XmlArrayItemAttribute("Transaction", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByVal MT_FinancialTransaction_GPOS() As DT_FinancialTransaction_GPOSTransaction) As <System.Xml.Serialization.XmlElementAttribute("MT_FinancialTransaction_GPOS_Response", [Namespace]:="http://retail.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")> DT_FinancialTransaction_GPOS_Response
            ' Invoke returns the deserialized return parts in order; this operation has exactly
            ' one, the MT_FinancialTransaction_GPOS_Response element.
            Dim results() As Object = Me.Invoke("SI_FinancialTransactionCreateRequest_Sync_Out", New Object() {MT_FinancialTransaction_GPOS})
            Return CType(results(0),DT_FinancialTransaction_GPOS_Response)
        End Function
        
        ''' <summary>
        ''' Starts the same call for the older Begin/End pattern. The callback runs when the reply
        ''' arrives and must pass this IAsyncResult to the End method to get the response or the
        ''' exception.
        ''' </summary>
        Public Function BeginSI_FinancialTransactionCreateRequest_Sync_Out(ByVal MT_FinancialTransaction_GPOS() As DT_FinancialTransaction_GPOSTransaction, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SI_FinancialTransactionCreateRequest_Sync_Out", New Object() {MT_FinancialTransaction_GPOS}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Waits for the call started by Begin to finish and rethrows any fault or transport error.
        ''' Otherwise it returns the single response element, exactly as the blocking method does.
        ''' </summary>
        Public Function EndSI_FinancialTransactionCreateRequest_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_FinancialTransaction_GPOS_Response
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DT_FinancialTransaction_GPOS_Response)
        End Function
        
        ''' <summary>
        ''' Convenience overload that passes Nothing as the user state; the outcome arrives only
        ''' through the Completed event.
        ''' </summary>
        Public Overloads Sub SI_FinancialTransactionCreateRequest_Sync_OutAsync(ByVal MT_FinancialTransaction_GPOS() As DT_FinancialTransaction_GPOSTransaction)
            Me.SI_FinancialTransactionCreateRequest_Sync_OutAsync(MT_FinancialTransaction_GPOS, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based call. InvokeAsync captures the caller's synchronization context, so a call
        ''' started on a UI thread raises Completed back on that thread. userState travels with the
        ''' call, comes back in the event args and is the key CancelAsync uses to find this call.
        ''' </summary>
        Public Overloads Sub SI_FinancialTransactionCreateRequest_Sync_OutAsync(ByVal MT_FinancialTransaction_GPOS() As DT_FinancialTransaction_GPOSTransaction, ByVal userState As Object)
            ' Lazy creation of the shared callback; the check keeps one delegate per instance
            ' instead of building a new one per call.
            If (Me.SI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted Is Nothing) Then
                Me.SI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted = AddressOf Me.OnSI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted
            End If
            Me.InvokeAsync("SI_FinancialTransactionCreateRequest_Sync_Out", New Object() {MT_FinancialTransaction_GPOS}, Me.SI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs in the captured context once InvokeAsync finishes. arg is the
        ''' InvokeCompletedEventArgs built by the base class, copied into the typed args so handlers
        ''' can read Result without casting.
        ''' </summary>
        Private Sub OnSI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted(ByVal arg As Object)
            ' Reads the implicit backing field that VB creates for the event; it stays Nothing
            ' until a handler is added.
            If (Not (Me.SI_FinancialTransactionCreateRequest_Sync_OutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SI_FinancialTransactionCreateRequest_Sync_OutCompleted(Me, New SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Gives callers a way to cancel a pending Async call through the base implementation. Pass
        ''' the same userState object given to the Async overload; that call's Completed event then
        ''' reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' One Transaction element of the request: header fields followed by the movement list.
    ''' Anonymous type means the schema declares this type inline under the array element.
    ''' XmlSerializer writes the properties as unqualified child elements in declaration order. A
    ''' property left Nothing is omitted from the XML, while an empty string is sent as an empty
    ''' element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retail.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Public Class DT_FinancialTransaction_GPOSTransaction
        
        Private transactionTypeField As String
        
        ''' <summary>
        ''' Dates and times are held as text and sent exactly as set; no format is applied or
        ''' checked here.
        ''' </summary>
        Private businessDateField As String
        
        Private storeField As String
        
        Private pOSIDField As String
        
        Private receiptNoField As String
        
        Private beginTimeField As String
        
        Private endTimeField As String
        
        Private cashierIDField As String
        
        Private financialMovementField() As DT_FinancialTransaction_GPOSTransactionItem
        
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
        
        ''' <summary>
        ''' XmlArray writes a FinancialMovement wrapper element, and XmlArrayItem names each child
        ''' Item, so the item class name never appears on the wire. Nothing leaves out the wrapper
        ''' entirely, while an empty array writes the wrapper with no children.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property FinancialMovement() As DT_FinancialTransaction_GPOSTransactionItem()
            Get
                Return Me.financialMovementField
            End Get
            Set
                Me.financialMovementField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One movement row inside FinancialMovement. All five values, the amount included, are
    ''' strings, so the caller chooses the number format: an amount set to "12.50" is sent as
    ''' exactly that text.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retail.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Public Class DT_FinancialTransaction_GPOSTransactionItem
        
        Private itemNoField As String
        
        Private financialTypeField As String
        
        Private amountField As String
        
        Private currencyField As String
        
        Private referenceField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ItemNo() As String
            Get
                Return Me.itemNoField
            End Get
            Set
                Me.itemNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property FinancialType() As String
            Get
                Return Me.financialTypeField
            End Get
            Set
                Me.financialTypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Amount() As String
            Get
                Return Me.amountField
            End Get
            Set
                Me.amountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Currency() As String
            Get
                Return Me.currencyField
            End Get
            Set
                Me.currencyField = value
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
    End Class
    
    ''' <summary>
    ''' Body element of the reply. It is not anonymous, so its type has its own name in the
    ''' namespace. It only wraps the inner Response element, which comes back as Nothing if the
    ''' reply omits it, so callers check it before reading MessageID or Status.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://retail.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Public Class DT_FinancialTransaction_GPOS_Response
        
        Private responseField As DT_FinancialTransaction_GPOS_ResponseResponse
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Response() As DT_FinancialTransaction_GPOS_ResponseResponse
            Get
                Return Me.responseField
            End Get
            Set
                Me.responseField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Inner status record. Both values are kept as the text received, and no Status value is given
    ''' any special meaning here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retail.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Public Class DT_FinancialTransaction_GPOS_ResponseResponse
        
        Private messageIDField As String
        
        Private statusField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageID() As String
            Get
                Return Me.messageIDField
            End Get
            Set
                Me.messageIDField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the outcome of one Async call to Completed handlers. The base class holds Error,
    ''' Cancelled and UserState; this class adds the raw result array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only this assembly builds it. When the call failed or was cancelled, results
        ''' may hold nothing usable, which is why Result checks first.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws instead of returning when the call failed or was cancelled.
        ''' RaiseExceptionIfNecessary throws InvalidOperationException for a cancel and a
        ''' TargetInvocationException wrapping Error for a failure, so handlers should test Error
        ''' and Cancelled before reading Result.
        ''' </summary>
        Public ReadOnly Property Result() As DT_FinancialTransaction_GPOS_Response
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),DT_FinancialTransaction_GPOS_Response)
            End Get
        End Property
    End Class
    
End Namespace
