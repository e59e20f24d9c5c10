' Client for one synchronous SOAP operation that sends a store and article transaction and
' receives per-store, per-article rows, plus the request and response shapes it serializes. A
' caller fills DT_Inventory_Status with one Transaction holding an operation, a delta time window,
' stores and article codes. It then sends it through SI_Inventory_Status_Sync_OutService by the
' blocking call, the Begin/End pair, or the Async method that later raises
' SI_Inventory_Status_Sync_OutCompleted. Every path yields an array of
' DT_Inventory_Status_ResponseResponse rows whose quantities, status and message are all text.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_DEV_Quantity_EStore
    
    ''' <summary>
    ''' Inherits SoapHttpClientProtocol, which handles HTTP transport, the SOAP envelope and XML
    ''' serialization. The binding attribute names the binding and namespace that the operation
    ''' below is matched against.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_Inventory_Status_Sync_OutBinding", [Namespace]:="http://retailgroup.example/CAR_I005/SOP/Inventory_Status_Outbound/OB")>  _
    Public Class SI_Inventory_Status_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback for InvokeAsync. It is created on the first asynchronous call and
        ''' reused afterwards, so repeated calls share one delegate instance.
        ''' </summary>
        Private SI_Inventory_Status_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Raised once per SI_Inventory_Status_Sync_OutAsync call with the typed results or the
        ''' error. Nothing is raised if no handler is attached when the call finishes.
        ''' </summary>
        Public Event SI_Inventory_Status_Sync_OutCompleted As SI_Inventory_Status_Sync_OutCompletedEventHandler
        
        Public Sub New()
            MyBase.New
            ' Sets a fixed default endpoint. Callers that target another host must assign Url
            ' after construction and before any call, because every invocation reads it.
            Me.Url = "http://sappo-dev.retailgroup.example:50000/XISOAPAdapter/MessageServlet?sen"& _ 
                "derParty=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface=SI_In"& _ 
                "ventory_Status_Sync_Out&interfaceNamespace=http%3A%2F%2Fretailgroup.example%2FCAR"& _ 
                "_I005%2FSOP%2FInventory_Status_Outbound%2FOB"
        End Sub
        
        ''' <summary>
        ''' Document/literal with Bare parameters. The request object is serialized directly as the
        ''' MT_Inventory_Status body element. The reply is read as an MT_Inventory_Status_Response
        ''' element whose Response children become the returned array. Changing these attribute
        ''' values changes the wire format the endpoint must accept.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_Inventory_Status_Sync_Out(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://retailgroup.example/CAR_I005/SOP/Inventory_Status_Outbound/OB")> ByVal MT_Inventory_Status As DT_Inventory_Status) As <System.Xml.Serialization.XmlArrayAttribute("MT_Inventory_Status_Response", [Namespace]:="http://retailgroup.example/CAR_I005/SOP/Inventory_Status_Outbound/OB"), System.Xml.Serialization.XmlArrayItemAttribute("Response", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> DT_Inventory_Status_ResponseResponse()
            ' Invoke finds the SOAP metadata by this method name, so the string must stay equal to
            ' the method's own name. The call blocks until the reply arrives and throws on a SOAP
            ' fault or transport error.
            Dim results() As Object = Me.Invoke("SI_Inventory_Status_Sync_Out", New Object() {MT_Inventory_Status})
            ' In a Bare-style reply the return value is the only element of results, hence slot 0.
            Return CType(results(0),DT_Inventory_Status_ResponseResponse())
        End Function
        
        ''' <summary>
        ''' Starts the request without blocking and calls callback when it completes. asyncState
        ''' travels back through the returned IAsyncResult.
        ''' </summary>
        Public Function BeginSI_Inventory_Status_Sync_Out(ByVal MT_Inventory_Status As DT_Inventory_Status, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SI_Inventory_Status_Sync_Out", New Object() {MT_Inventory_Status}, callback, asyncState)
        End Function
        
        Public Function EndSI_Inventory_Status_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_Inventory_Status_ResponseResponse()
            ' Must receive the IAsyncResult from BeginSI_Inventory_Status_Sync_Out. It waits if
            ' the call is still running, and any fault from the request is rethrown here.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DT_Inventory_Status_ResponseResponse())
        End Function
        
        Public Overloads Sub SI_Inventory_Status_Sync_OutAsync(ByVal MT_Inventory_Status As DT_Inventory_Status)
            ' Forwards with userState Nothing, so the completed event's UserState will be Nothing.
            Me.SI_Inventory_Status_Sync_OutAsync(MT_Inventory_Status, Nothing)
        End Sub
        
        Public Overloads Sub SI_Inventory_Status_Sync_OutAsync(ByVal MT_Inventory_Status As DT_Inventory_Status, ByVal userState As Object)
            If (Me.SI_Inventory_Status_Sync_OutOperationCompleted Is Nothing) Then
                Me.SI_Inventory_Status_Sync_OutOperationCompleted = AddressOf Me.OnSI_Inventory_Status_Sync_OutOperationCompleted
            End If
            ' InvokeAsync queues the request and returns at once. userState comes back as
            ' UserState in the completed event and is the value CancelAsync uses to target this
            ' call.
            Me.InvokeAsync("SI_Inventory_Status_Sync_Out", New Object() {MT_Inventory_Status}, Me.SI_Inventory_Status_Sync_OutOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the InvokeCompletedEventArgs built by the base class and re-raises it as the
        ''' typed event, wrapping the untyped Results array.
        ''' </summary>
        Private Sub OnSI_Inventory_Status_Sync_OutOperationCompleted(ByVal arg As Object)
            ' SI_Inventory_Status_Sync_OutCompletedEvent is the hidden delegate field Visual Basic
            ' creates for the event. Testing it skips building event arguments when no one is
            ' listening.
            If (Not (Me.SI_Inventory_Status_Sync_OutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SI_Inventory_Status_Sync_OutCompleted(Me, New SI_Inventory_Status_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows redeclares the base CancelAsync on this class; it only forwards userState.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' Request root. The single Transaction property is serialized as one unqualified Transaction
    ''' child, and leaving it Nothing sends an empty request element.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://retailgroup.example/CAR_I005/SOP/Inventory_Status_Outbound/OB")>  _
    Public Class DT_Inventory_Status
        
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
    ''' AnonymousType makes this type's content appear inline under Transaction rather than as a
    ''' separately named schema type. The time window is carried as strings, so their format is
    ''' whatever the caller writes; nothing here parses or checks them.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailgroup.example/CAR_I005/SOP/Inventory_Status_Outbound/OB")>  _
    Public Class DT_Inventory_StatusTransaction
        
        Private operationField As String
        
        Private deltaTimeFromField As String
        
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
        ''' XmlArray wraps the values in a StoreList element with one Store child per entry. With
        ''' IsNullable False, Nothing entries are skipped rather than written as nil, and a Nothing
        ''' array omits StoreList entirely. Example: {"A", Nothing, "B"} is sent as two Store
        ''' elements.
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
        ''' Same layout as StoreList, with ArticleCode as the name of each item element.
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
    ''' One reply row per store and article. Every quantity, including AvaiStockQty, is a String, so
    ''' numbers, blanks and any formatting arrive unchanged and the caller must parse them.
    ''' ArticleCode and ArticleInt are not checked against each other here.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailgroup.example/CAR_I005/SOP/Inventory_Status_Outbound/OB")>  _
    Public Class DT_Inventory_Status_ResponseResponse
        
        Private storeField As String
        
        Private articleCodeField As String
        
        Private articleIntField As String
        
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
    ''' Passed to SI_Inventory_Status_Sync_OutCompleted handlers. It keeps the untyped results array
    ''' and exposes the reply through Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_Inventory_Status_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As DT_Inventory_Status_ResponseResponse()
            Get
                ' Throws when the call failed or was cancelled, so handlers should test Error and
                ' Cancelled before reading Result. Otherwise slot 0 holds the response array.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),DT_Inventory_Status_ResponseResponse())
            End Get
        End Property
    End Class
    
End Namespace
