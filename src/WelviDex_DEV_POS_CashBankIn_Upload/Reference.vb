' Sends batches of point-of-sale financial transactions to a remote SOAP service over HTTP and
' returns that service's response, which carries a message ID and a status. The service class
' inherits SoapHttpClientProtocol and exposes one operation in three styles: a blocking call, a
' Begin/End pair built on IAsyncResult, and an Async method that reports completion through an
' event. Each style sends the same transaction array and reads element zero of the returned
' results as the typed response. The data classes are plain property bags that XmlSerializer maps
' to unqualified elements in the service namespace. Every value, amounts and times included,
' travels as a string, so the caller decides its formatting.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_DEV_POS_CashBankIn_Upload
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_FinancialTransactionCreateRequest_Sync_OutBinding", [Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Partial Public Class SI_FinancialTransactionCreateRequest_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Cached completion delegate. The first Async call creates it and every later Async call
        ''' on this instance reuses it. It points at the private handler that converts the base
        ''' class's InvokeCompletedEventArgs into the typed completed event.
        ''' </summary>
        Private SI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        '''<remarks/>
        Public Sub New()
            ' The base constructor must run before Url is assigned, because Url is a property of
            ' the base protocol class.
            MyBase.New
            ' Default endpoint set at construction. Callers can assign Url afterwards to target
            ' another host, since the invoke methods send to whatever Url holds when they are
            ' called.
            Me.Url = "http://sappodev.retailer.example:50000/XISOAPAdapter/MessageServlet?sen"& _
                "derParty=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface=SI_Fin"& _
                "ancialTransactionCreateRequest_Sync_Out&interfaceNamespace=http%3A%2F%2Fretailer"& _
                ".example%2FCAR_I004%2FSOP%2FFinancial_Transaction_Inbound%2FIB"
        End Sub
        
        '''<remarks/>
        Public Event SI_FinancialTransactionCreateRequest_Sync_OutCompleted As SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_FinancialTransactionCreateRequest_Sync_Out(<System.Xml.Serialization.XmlArrayAttribute([Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB"),  _
                    System.Xml.Serialization.XmlArrayItemAttribute("Transaction", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByVal MT_FinancialTransaction_GPOS() As DT_FinancialTransaction_GPOSTransaction) As <System.Xml.Serialization.XmlElementAttribute("MT_FinancialTransaction_GPOS_Response", [Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")> DT_FinancialTransaction_GPOS_Response
            ' Invoke serializes the array as the bare message body, with each entry written as a
            ' Transaction element, and blocks until the reply is parsed. A SOAP fault surfaces as
            ' a SoapException and a transport failure as a WebException, so callers must handle
            ' both.
            Dim results() As Object = Me.Invoke("SI_FinancialTransactionCreateRequest_Sync_Out", New Object() {MT_FinancialTransaction_GPOS})
            ' The operation has a single return part, so results holds exactly one entry. Its type
            ' is fixed by the XmlElement attribute on this function's return value.
            Return CType(results(0),DT_FinancialTransaction_GPOS_Response)
        End Function
        
        '''<remarks/>
        Public Function BeginSI_FinancialTransactionCreateRequest_Sync_Out(ByVal MT_FinancialTransaction_GPOS() As DT_FinancialTransaction_GPOSTransaction, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same request without blocking. The returned IAsyncResult must later be
            ' passed to EndSI_FinancialTransactionCreateRequest_Sync_Out to obtain the response or
            ' the exception.
            Return Me.BeginInvoke("SI_FinancialTransactionCreateRequest_Sync_Out", New Object() {MT_FinancialTransaction_GPOS}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSI_FinancialTransactionCreateRequest_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_FinancialTransaction_GPOS_Response
            ' EndInvoke waits if the call has not finished yet, and rethrows any error the request
            ' raised.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DT_FinancialTransaction_GPOS_Response)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SI_FinancialTransactionCreateRequest_Sync_OutAsync(ByVal MT_FinancialTransaction_GPOS() As DT_FinancialTransaction_GPOSTransaction)
            ' Convenience overload that calls the main Async method with no user state.
            Me.SI_FinancialTransactionCreateRequest_Sync_OutAsync(MT_FinancialTransaction_GPOS, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SI_FinancialTransactionCreateRequest_Sync_OutAsync(ByVal MT_FinancialTransaction_GPOS() As DT_FinancialTransaction_GPOSTransaction, ByVal userState As Object)
            ' The delegate is built lazily, so the first event-based call pays the small cost of
            ' creating it and later calls skip it.
            If (Me.SI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted Is Nothing) Then
                Me.SI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted = AddressOf Me.OnSI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted
            End If
            ' InvokeAsync captures the caller's synchronization context. The completion handler
            ' therefore runs on the calling thread in UI applications and on a pool thread
            ' otherwise.
            Me.InvokeAsync("SI_FinancialTransactionCreateRequest_Sync_Out", New Object() {MT_FinancialTransaction_GPOS}, Me.SI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The base class always passes an InvokeCompletedEventArgs here, which is why the cast
        ''' below has no type check.
        ''' </summary>
        Private Sub OnSI_FinancialTransactionCreateRequest_Sync_OutOperationCompleted(ByVal arg As Object)
            ' The event's backing delegate is Nothing while no handler is subscribed. In that case
            ' the result of the call is simply dropped.
            If (Not (Me.SI_FinancialTransactionCreateRequest_Sync_OutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error and Cancelled are copied unchanged into the typed args.
                ' Subscribers must check Error or Cancelled before reading Result, or the Result
                ' getter throws.
                RaiseEvent SI_FinancialTransactionCreateRequest_Sync_OutCompleted(Me, New SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Pass the same userState given to the Async call to cancel that specific call. Its
            ' completed event then fires with Cancelled set to True.
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Partial Public Class DT_FinancialTransaction_GPOSTransaction
        
        ''' <summary>
        ''' Header values for one transaction. None are validated or parsed here, so dates, times
        ''' and identifiers reach the service exactly as the caller sets them.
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
        ''' Serialized as a FinancialMovement wrapper element with one Item child per array entry.
        ''' Because IsNullable is false on the item mapping, no nil element is written for an entry
        ''' that is Nothing.
        ''' </summary>
        Private financialMovementField() As DT_FinancialTransaction_GPOSTransactionItem
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TransactionType() As String
            Get
                Return Me.transactionTypeField
            End Get
            Set
                ' Setters only store the value. Converting and validating values is left entirely
                ' to the caller and the service.
                Me.transactionTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BusinessDate() As String
            Get
                Return Me.businessDateField
            End Get
            Set
                Me.businessDateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Store() As String
            Get
                Return Me.storeField
            End Get
            Set
                Me.storeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property POSID() As String
            Get
                Return Me.pOSIDField
            End Get
            Set
                Me.pOSIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ReceiptNo() As String
            Get
                Return Me.receiptNoField
            End Get
            Set
                Me.receiptNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BeginTime() As String
            Get
                Return Me.beginTimeField
            End Get
            Set
                Me.beginTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EndTime() As String
            Get
                Return Me.endTimeField
            End Get
            Set
                Me.endTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CashierID() As String
            Get
                Return Me.cashierIDField
            End Get
            Set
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
            Set
                Me.financialMovementField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Partial Public Class DT_FinancialTransaction_GPOSTransactionItem
        
        ''' <summary>
        ''' Fields of one financial movement line. They appear in the XML in the order the
        ''' properties are declared.
        ''' </summary>
        Private itemNoField As String
        
        Private financialTypeField As String
        
        ''' <summary>
        ''' Amount is a string, so no number formatting happens here. The decimal separator and
        ''' precision the caller writes are what the service receives.
        ''' </summary>
        Private amountField As String
        
        Private currencyField As String
        
        Private referenceField As String
        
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
        Public Property FinancialType() As String
            Get
                Return Me.financialTypeField
            End Get
            Set
                Me.financialTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Amount() As String
            Get
                ' Returns the amount text exactly as it was set.
                Return Me.amountField
            End Get
            Set
                Me.amountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Currency() As String
            Get
                Return Me.currencyField
            End Get
            Set
                Me.currencyField = value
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
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Partial Public Class DT_FinancialTransaction_GPOS_Response
        
        ''' <summary>
        ''' The response body wraps a single Response element. If the service omits that element,
        ''' this field stays Nothing after deserialization.
        ''' </summary>
        Private responseField As DT_FinancialTransaction_GPOS_ResponseResponse
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Response() As DT_FinancialTransaction_GPOS_ResponseResponse
            Get
                ' Callers should test for Nothing before reading MessageID or Status.
                Return Me.responseField
            End Get
            Set
                Me.responseField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/CAR_I004/SOP/Financial_Transaction_Inbound/IB")>  _
    Partial Public Class DT_FinancialTransaction_GPOS_ResponseResponse
        
        ''' <summary>
        ''' MessageID and Status are returned verbatim from the service. This code does not
        ''' interpret Status, so any success check has to happen in the calling code.
        ''' </summary>
        Private messageIDField As String
        
        Private statusField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageID() As String
            Get
                Return Me.messageIDField
            End Get
            Set
                Me.messageIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Status() As String
            Get
                ' The raw status text, with no mapping to success or failure.
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SI_FinancialTransactionCreateRequest_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Results array taken from the base class's completion args. Index zero holds the
        ''' deserialized response when the call succeeded.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend so that only code in this assembly, such as the service class's
        ''' completion handler, can construct these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base AsyncCompletedEventArgs stores the error, the cancel flag and the user
            ' state that RaiseExceptionIfNecessary and UserState rely on.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DT_FinancialTransaction_GPOS_Response
            Get
                ' Throws a TargetInvocationException that wraps Error when the call failed, or an
                ' InvalidOperationException when it was cancelled. Reading Result is therefore
                ' only safe once both have been checked.
                Me.RaiseExceptionIfNecessary
                ' Same single-return-part cast as the blocking call. It yields the typed response
                ' from the first results entry.
                Return CType(Me.results(0),DT_FinancialTransaction_GPOS_Response)
            End Get
        End Property
    End Class
    
End Namespace
