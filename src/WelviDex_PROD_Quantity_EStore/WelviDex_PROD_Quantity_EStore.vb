' Calls a remote SOAP operation that reports inventory status and returns the rows the service
' sends back. The caller fills a DT_Inventory_Status request whose Transaction holds an operation
' string, a delta time window, and store and article code lists.
' SI_Inventory_Status_Sync_OutService serializes that request through SoapHttpClientProtocol and
' turns the reply into an array of DT_Inventory_Status_ResponseResponse rows. The service class
' offers three calling styles: a blocking call, a Begin/End pair, and an event-based Async call
' that raises SI_Inventory_Status_Sync_OutCompleted with
' SI_Inventory_Status_Sync_OutCompletedEventArgs. Every value, quantities included, travels as a
' string, and no parsing or validation happens here.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_PROD_Quantity_EStore
    
    ''' <summary>
    ''' The binding name and namespace tie this proxy to one SOAP binding, and DebuggerStepThrough
    ''' makes the debugger step over these members instead of into them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_Inventory_Status_Sync_OutBinding", [Namespace]:="http://pharmacy.example/PH_I005/SOP/Inventory_Status_Outbound/OB")>  _
    Public Class SI_Inventory_Status_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the completion callback for the event-based calls. It is created on the first
        ''' Async call and reused afterwards, so each call does not allocate a new delegate.
        ''' </summary>
        Private SI_Inventory_Status_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        Public Sub New()
            MyBase.New
            ' Sets the default endpoint from a fixed query string. To reach another server, assign
            ' Url after construction and before the first call.
            Me.Url = "http://erp.pharmacy.example:50000/XISOAPAdapter/MessageServlet?"& _ 
                "senderParty=&senderService=BC_RMS&receiverParty=&receiverService=&interface="& _ 
                "SI_Inventory_Status_Sync_Out&interfaceNamespace=http%3A%2F%2Fpharmacy.example"& _ 
                "%2FPH_I005%2FSOP%2FInventory_Status_Outbound%2FOB"
        End Sub
        
        ''' <summary>
        ''' Raised only at the end of the event-based SI_Inventory_Status_Sync_OutAsync calls. The
        ''' blocking call and the Begin/End pair never raise it.
        ''' </summary>
        Public Event SI_Inventory_Status_Sync_OutCompleted As SI_Inventory_Status_Sync_OutCompletedEventHandler
        
        ''' <summary>
        ''' Bare style makes the parameter itself the body element MT_Inventory_Status. The reply is
        ''' read as an MT_Inventory_Status_Response element with one Response child per row.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_Inventory_Status_Sync_Out(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://pharmacy.example/PH_I005/SOP/Inventory_Status_Outbound/OB")> ByVal MT_Inventory_Status As DT_Inventory_Status) As <System.Xml.Serialization.XmlArrayAttribute("MT_Inventory_Status_Response", [Namespace]:="http://pharmacy.example/PH_I005/SOP/Inventory_Status_Outbound/OB"), System.Xml.Serialization.XmlArrayItemAttribute("Response", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> DT_Inventory_Status_ResponseResponse()
            ' Invoke finds this method's SOAP metadata by the name string, so the string must
            ' match the method name exactly. Element 0 of the returned array is the deserialized
            ' reply, and a SOAP fault arrives as an exception.
            Dim results() As Object = Me.Invoke("SI_Inventory_Status_Sync_Out", New Object() {MT_Inventory_Status})
            Return CType(results(0),DT_Inventory_Status_ResponseResponse())
        End Function
        
        Public Function BeginSI_Inventory_Status_Sync_Out(ByVal MT_Inventory_Status As DT_Inventory_Status, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Returns at once without the reply. The caller must pass the IAsyncResult to
            ' EndSI_Inventory_Status_Sync_Out to get the rows or the error.
            Return Me.BeginInvoke("SI_Inventory_Status_Sync_Out", New Object() {MT_Inventory_Status}, callback, asyncState)
        End Function
        
        Public Function EndSI_Inventory_Status_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_Inventory_Status_ResponseResponse()
            ' EndInvoke waits until the call finishes. Any failure from the request surfaces here
            ' rather than in the Begin call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DT_Inventory_Status_ResponseResponse())
        End Function
        
        Public Overloads Sub SI_Inventory_Status_Sync_OutAsync(ByVal MT_Inventory_Status As DT_Inventory_Status)
            ' Forwards with a Nothing user state, so this call cannot be singled out later by
            ' CancelAsync.
            Me.SI_Inventory_Status_Sync_OutAsync(MT_Inventory_Status, Nothing)
        End Sub
        
        Public Overloads Sub SI_Inventory_Status_Sync_OutAsync(ByVal MT_Inventory_Status As DT_Inventory_Status, ByVal userState As Object)
            ' Builds the cached callback the first time it is needed.
            If (Me.SI_Inventory_Status_Sync_OutOperationCompleted Is Nothing) Then
                Me.SI_Inventory_Status_Sync_OutOperationCompleted = AddressOf Me.OnSI_Inventory_Status_Sync_OutOperationCompleted
            End If
            ' The user state travels with the call and comes back in the completion event
            ' arguments. It is also the key that CancelAsync uses to pick which pending call to
            ' stop.
            Me.InvokeAsync("SI_Inventory_Status_Sync_Out", New Object() {MT_Inventory_Status}, Me.SI_Inventory_Status_Sync_OutOperationCompleted, userState)
        End Sub
        
        Private Sub OnSI_Inventory_Status_Sync_OutOperationCompleted(ByVal arg As Object)
            ' Reads the event's backing field, which Visual Basic declares implicitly. With no
            ' handlers attached, the finished call's result and error are dropped without notice.
            If (Not (Me.SI_Inventory_Status_Sync_OutCompletedEvent) Is Nothing) Then
                ' InvokeAsync always passes InvokeCompletedEventArgs to this callback, so the cast
                ' holds for calls started here.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Hands the raw results array on unchanged. The Result property later takes
                ' element 0 of that array.
                RaiseEvent SI_Inventory_Status_Sync_OutCompleted(Me, New SI_Inventory_Status_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Stops the pending event-based call started with the same user state. Its completion
        ''' event then reports Cancelled as True.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' The request body sent as MT_Inventory_Status.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://pharmacy.example/PH_I005/SOP/Inventory_Status_Outbound/OB")>  _
    Public Class DT_Inventory_Status
        
        ''' <summary>
        ''' When left as Nothing, the serializer writes no Transaction element at all.
        ''' </summary>
        Private transactionField As DT_Inventory_StatusTransaction
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Transaction() As DT_Inventory_StatusTransaction
            Get
                Return Me.transactionField
            End Get
            Set
                Me.transactionField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Serialized inline inside DT_Inventory_Status as an anonymous type, not as a named schema
    ''' type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://pharmacy.example/PH_I005/SOP/Inventory_Status_Outbound/OB")>  _
    Public Class DT_Inventory_StatusTransaction
        
        ''' <summary>
        ''' Passed through verbatim; nothing here limits which operation values are allowed.
        ''' </summary>
        Private operationField As String
        
        ''' <summary>
        ''' The start of the delta window, sent exactly as the caller formats it; no date parsing or
        ''' range check is applied here.
        ''' </summary>
        Private deltaTimeFromField As String
        
        ''' <summary>
        ''' The end of the delta window, treated the same way as DeltaTimeFrom, so the caller must
        ''' keep the two consistent.
        ''' </summary>
        Private deltaTimeToField As String
        
        Private storeListField() As String
        
        Private articleListField() As String
        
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
        Public Property DeltaTimeFrom() As String
            Get
                Return Me.deltaTimeFromField
            End Get
            Set
                Me.deltaTimeFromField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DeltaTimeTo() As String
            Get
                Return Me.deltaTimeToField
            End Get
            Set
                Me.deltaTimeToField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written as a StoreList wrapper holding one Store child per entry. Because IsNullable is
        ''' False, Nothing entries are left out instead of being sent as nil.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Store", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property StoreList() As String()
            Get
                Return Me.storeListField
            End Get
            Set
                Me.storeListField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written as an ArticleList wrapper with one ArticleCode child per entry. An empty array
        ''' and a Nothing array may serialize differently, so choose deliberately.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("ArticleCode", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property ArticleList() As String()
            Get
                Return Me.articleListField
            End Get
            Set
                Me.articleListField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One row of the reply array. Each row pairs a store with an article and carries that pair's
    ''' quantities and outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://pharmacy.example/PH_I005/SOP/Inventory_Status_Outbound/OB")>  _
    Public Class DT_Inventory_Status_ResponseResponse
        
        Private storeField As String
        
        Private articleCodeField As String
        
        Private articleIntField As String
        
        ''' <summary>
        ''' Every quantity in this row is a string as received, so callers must parse it and handle
        ''' blank or non-numeric text themselves.
        ''' </summary>
        Private unresUseQtyField As String
        
        Private unprocSalesQtyField As String
        
        Private openSOQtyField As String
        
        Private avaiStockQtyField As String
        
        Private statusField As String
        
        Private messageField As String
        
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
        Public Property ArticleCode() As String
            Get
                Return Me.articleCodeField
            End Get
            Set
                Me.articleCodeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ArticleInt() As String
            Get
                Return Me.articleIntField
            End Get
            Set
                Me.articleIntField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property UnresUseQty() As String
            Get
                Return Me.unresUseQtyField
            End Get
            Set
                Me.unresUseQtyField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property UnprocSalesQty() As String
            Get
                Return Me.unprocSalesQtyField
            End Get
            Set
                Me.unprocSalesQtyField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property OpenSOQty() As String
            Get
                Return Me.openSOQtyField
            End Get
            Set
                Me.openSOQtyField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property AvaiStockQty() As String
            Get
                Return Me.avaiStockQtyField
            End Get
            Set
                Me.avaiStockQtyField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Status and Message carry the service's per-row outcome, so one row can fail while others
        ''' succeed in the same reply.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The payload of the completion event for the event-based call, combining the raw results with
    ''' the error, cancelled flag and user state.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_Inventory_Status_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The raw array from InvokeAsync, where element 0 is the reply.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits construction to this assembly; in practice only the completion handler
        ''' above creates these.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As DT_Inventory_Status_ResponseResponse()
            Get
                ' Throws when the call failed or was cancelled, so handlers should check Error and
                ' Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),DT_Inventory_Status_ResponseResponse())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' The handler signature for the completion event; sender is the service proxy that made the
    ''' call.
    ''' </summary>
    Public Delegate Sub SI_Inventory_Status_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_Inventory_Status_Sync_OutCompletedEventArgs)
End Namespace
