' Sends a batch of financial transactions to a remote SOAP endpoint as one request and returns a
' reply carrying a message ID and status. Each transaction has header fields and a list of
' movement items. The service class holds the endpoint address and offers three ways to make the
' same call: blocking, a Begin/End pair, and an event-based Async method. The Async method's
' completion passes through a private callback into the Completed event and its typed event-args
' class. The DT_ classes are plain property bags that XmlSerializer maps to and from the message
' body; they do no validation, so every value, amounts and dates included, travels as whatever
' string the caller set. A Completed handler must be attached before an Async call finishes, or
' its outcome is lost.
Option Strict Off
Option Explicit On

Namespace WelviDex_QAS_POS_CashBankIn_Upload
    
    ''' <summary>
    ''' Transport, XML serialization and the Url, Timeout and Credentials settings all come from
    ''' SoapHttpClientProtocol. This class only supplies the operation's name, its message shapes
    ''' and a default address.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_FinancialTransactionCreateRequest_Sync_OutBinding", [Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Public Class SI_FinancialTransactionCreateRequest_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Cached completion delegate. It stays Nothing until the first event-based call creates
        ''' it, and that same instance is then reused by every later call on this client.
        ''' </summary>
        Private SI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Default endpoint set on each new instance; to target another gateway or environment,
            ' overwrite Url after construction. The query string names the sender service and the
            ' interface with its URL-encoded namespace, so it has to stay in step with the
            ' operation this class sends.
            Me.Url = "http://sapgateway.example:52000/XISOAPAdapter/MessageServlet?senderPa"& _
                "rty=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface=SI_Financia"& _
                "lTransactionCreateRequest_Sync_Out&interfaceNamespace=http%3A%2F%2Fretailer.e"& _
                "xample%2FCAR_I004%2FSOP%2FFinancial_Transaction_Inbound%2FIB"
        End Sub
        
        '''<remarks/>
        Public Event SI_FinancialTransactionCreateRequest_Sync_OutCompleted As SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_FinancialTransactionCreateRequest_Sync_Out(<System.Xml.Serialization.XmlArrayAttribute([Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB"),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Transaction", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByVal MT_FinancialTransaction_GPOS() As DT_FinancialTransaction_GPOSTransaction) As <System.Xml.Serialization.XmlElementAttribute("MT_FinancialTransaction_GPOS_Response", [Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")> DT_FinancialTransaction_GPOS_Response
            ' Invoke serializes the array as the bare body element MT_FinancialTransaction_GPOS,
            ' with one unqualified Transaction child per entry. It then posts the request to Url
            ' and blocks until the reply is parsed. Because IsNullable is false, Nothing entries
            ' are left out rather than written as nil elements. A SOAP fault surfaces as
            ' SoapException and a transport failure as WebException, so no value is returned in
            ' either case.
            Dim results() As Object = Me.Invoke("SI_FinancialTransactionCreateRequest_Sync_Out", New Object() {MT_FinancialTransaction_GPOS})
            ' With a bare return the response element is the only output, so index 0 holds the
            ' deserialized MT_FinancialTransaction_GPOS_Response.
            Return CType(results(0),DT_FinancialTransaction_GPOS_Response)
        End Function
        
        '''<remarks/>
        Public Function BeginSI_FinancialTransactionCreateRequest_Sync_Out(ByVal MT_FinancialTransaction_GPOS() As DT_FinancialTransaction_GPOSTransaction, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same request without blocking. The callback runs when the reply arrives,
            ' and asyncState comes back on the IAsyncResult. Failures are not thrown here but held
            ' until the matching End call.
            Return Me.BeginInvoke("SI_FinancialTransactionCreateRequest_Sync_Out", New Object() {MT_FinancialTransaction_GPOS}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSI_FinancialTransactionCreateRequest_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_FinancialTransaction_GPOS_Response
            ' EndInvoke waits if the call is still running and rethrows any fault or transport
            ' error from it. asyncResult must be the value that Begin returned on this same
            ' instance.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DT_FinancialTransaction_GPOS_Response)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SI_FinancialTransactionCreateRequest_Sync_OutAsync(ByVal MT_FinancialTransaction_GPOS() As DT_FinancialTransaction_GPOSTransaction)
            ' Leaves userState as Nothing, so the completed event args carry no caller token for
            ' telling overlapping calls apart.
            Me.SI_FinancialTransactionCreateRequest_Sync_OutAsync(MT_FinancialTransaction_GPOS, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SI_FinancialTransactionCreateRequest_Sync_OutAsync(ByVal MT_FinancialTransaction_GPOS() As DT_FinancialTransaction_GPOSTransaction, ByVal userState As Object)
            ' Binds the completion handler only once, so every call on this instance shares one
            ' delegate.
            If (Me.SI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted Is Nothing) Then
                Me.SI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted = AddressOf Me.OnSI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted
            End If
            ' InvokeAsync returns at once. When the request ends, successfully or not, the base
            ' class invokes the cached delegate through the synchronization context captured here,
            ' so in a UI application the handler runs back on the calling thread. userState is the
            ' token that CancelAsync matches.
            Me.InvokeAsync("SI_FinancialTransactionCreateRequest_Sync_Out", New Object() {MT_FinancialTransaction_GPOS}, Me.SI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Turns the base class's untyped completion object into the typed Completed event.
        ''' </summary>
        Private Sub OnSI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted(ByVal arg As Object)
            ' SI_FinancialTransactionCreateRequest_Sync_OutCompletedEvent is the hidden backing
            ' field VB creates for the event. With no handler attached, the outcome, including any
            ' error, is discarded without notice.
            If (Not (Me.SI_FinancialTransactionCreateRequest_Sync_OutCompletedEvent) Is Nothing) Then
                ' The base class passes an InvokeCompletedEventArgs. Its Results, Error, Cancelled
                ' and UserState go into the typed args, so handlers read Result instead of
                ' indexing an object array.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SI_FinancialTransactionCreateRequest_Sync_OutCompleted(Me, New SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class, which cancels the pending event-based call started with
            ' the same userState. The Completed event then reports Cancelled.
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Public Class DT_FinancialTransaction_GPOSTransaction

        ''' <summary>
        ''' Every header value is a String, so business date, times and identifiers are sent exactly
        ''' as set, with no format checks. A property left as Nothing produces no element in the
        ''' request.
        ''' </summary>
        Private transactionTypeField As String

        Private businessDateField As String

        Private storeField As String

        Private pOSIDField As String

        Private receiptNoField As String

        Private beginTimeField As String

        Private endTimeField As String

        Private cashierIDField As String

        ''' <summary>
        ''' Movement lines of the transaction are written inside a FinancialMovement wrapper with
        ''' one Item element per entry. Nothing entries are skipped, and a Nothing array leaves out
        ''' the wrapper altogether.
        ''' </summary>
        Private financialMovementField() As DT_FinancialTransaction_GPOSTransactionItem

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TransactionType() As String
            Get
                Return Me.transactionTypeField
            End Get
            Set(ByVal value As String)
                Me.transactionTypeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BusinessDate() As String
            Get
                Return Me.businessDateField
            End Get
            Set(ByVal value As String)
                Me.businessDateField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Store() As String
            Get
                Return Me.storeField
            End Get
            Set(ByVal value As String)
                Me.storeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property POSID() As String
            Get
                Return Me.pOSIDField
            End Get
            Set(ByVal value As String)
                Me.pOSIDField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ReceiptNo() As String
            Get
                Return Me.receiptNoField
            End Get
            Set(ByVal value As String)
                Me.receiptNoField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BeginTime() As String
            Get
                Return Me.beginTimeField
            End Get
            Set(ByVal value As String)
                Me.beginTimeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EndTime() As String
            Get
                Return Me.endTimeField
            End Get
            Set(ByVal value As String)
                Me.endTimeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CashierID() As String
            Get
                Return Me.cashierIDField
            End Get
            Set(ByVal value As String)
                Me.cashierIDField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property FinancialMovement() As DT_FinancialTransaction_GPOSTransactionItem()
            Get
                Return Me.financialMovementField
            End Get
            Set(ByVal value() As DT_FinancialTransaction_GPOSTransactionItem)
                Me.financialMovementField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Public Class DT_FinancialTransaction_GPOSTransactionItem

        ''' <summary>
        ''' One movement line. As with the header, every value is text, so Amount must already be
        ''' formatted as the receiver expects; nothing here converts decimals, checks the separator
        ''' or ties Currency to Amount.
        ''' </summary>
        Private itemNoField As String

        Private financialTypeField As String

        Private amountField As String

        Private currencyField As String

        Private referenceField As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ItemNo() As String
            Get
                Return Me.itemNoField
            End Get
            Set(ByVal value As String)
                Me.itemNoField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property FinancialType() As String
            Get
                Return Me.financialTypeField
            End Get
            Set(ByVal value As String)
                Me.financialTypeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Amount() As String
            Get
                Return Me.amountField
            End Get
            Set(ByVal value As String)
                Me.amountField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Currency() As String
            Get
                Return Me.currencyField
            End Get
            Set(ByVal value As String)
                Me.currencyField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Reference() As String
            Get
                Return Me.referenceField
            End Get
            Set(ByVal value As String)
                Me.referenceField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Public Class DT_FinancialTransaction_GPOS_Response

        ''' <summary>
        ''' Single child of the returned body element. It is Nothing when the reply has no Response
        ''' element, so check it before reading MessageID or Status.
        ''' </summary>
        Private responseField As DT_FinancialTransaction_GPOS_ResponseResponse

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Response() As DT_FinancialTransaction_GPOS_ResponseResponse
            Get
                Return Me.responseField
            End Get
            Set(ByVal value As DT_FinancialTransaction_GPOS_ResponseResponse)
                Me.responseField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Public Class DT_FinancialTransaction_GPOS_ResponseResponse

        ''' <summary>
        ''' Both values come back as raw text. Status is not interpreted here, so deciding whether
        ''' the upload succeeded is left to the caller.
        ''' </summary>
        Private messageIDField As String

        Private statusField As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageID() As String
            Get
                Return Me.messageIDField
            End Get
            Set(ByVal value As String)
                Me.messageIDField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Status() As String
            Get
                Return Me.statusField
            End Get
            Set(ByVal value As String)
                Me.statusField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Raw output array of the completed call. Result reads only index 0, the response.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the error, the cancellation flag and the caller token;
            ' RaiseExceptionIfNecessary checks them when Result is read.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As DT_FinancialTransaction_GPOS_Response
            Get
                ' Throws InvalidOperationException if the call was cancelled, or a
                ' TargetInvocationException wrapping the stored error if it failed. To avoid the
                ' throw, check Error and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' Index 0 holds the deserialized response, the same position the synchronous and
                ' End methods read.
                Return CType(Me.results(0),DT_FinancialTransaction_GPOS_Response)
            End Get
        End Property
    End Class
    
End Namespace
