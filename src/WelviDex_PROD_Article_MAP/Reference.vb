' Client for one synchronous SOAP operation that sends a store-list transaction and receives
' per-store article rows, plus the request and response shapes it serializes. The caller builds
' DT_MAP_Changes with one Transaction holding an operation, a delta time window and a list of
' stores. It then sends it through SI_MAP_Changes_Sync_OutService by blocking, by the Begin/End
' pair, or by the Async method that later raises SI_MAP_Changes_Sync_OutCompleted. Each path
' yields an array of DT_MAP_Changes_ResponseResponse rows giving store, article, UOM, MAP and
' message as text. The event path wraps that array in SI_MAP_Changes_Sync_OutCompletedEventArgs,
' which throws on failure or cancellation before returning it.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_PROD_Article_MAP
    
    ''' <summary>
    ''' SoapHttpClientProtocol supplies transport and XML serialization. The binding name and
    ''' namespace here must match the service description for the operation below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_MAP_Changes_Sync_OutBinding", [Namespace]:="http://retailgroup.example/SAP_I061/SOP/MAP_Change/OB")>  _
    Public Class SI_MAP_Changes_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Cached completion delegate, filled on the first SI_MAP_Changes_Sync_OutAsync call so
        ''' later calls reuse the same instance.
        ''' </summary>
        Private SI_MAP_Changes_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Raised after each asynchronous call finishes, but only if a handler is attached at that
        ''' moment.
        ''' </summary>
        Public Event SI_MAP_Changes_Sync_OutCompleted As SI_MAP_Changes_Sync_OutCompletedEventHandler
        
        Public Sub New()
            MyBase.New
            ' Fixed default endpoint. Assign Url after construction to reach a different host,
            ' since every call reads it.
            Me.Url = "http://sappo-prd.retailgroup.example:50000/XISOAPAdapter/MessageServlet?sen"& _ 
                "derParty=&senderService=BC_GALSARO&receiverParty=&receiverService=&interface=SI"& _ 
                "_MAP_Changes_Sync_Out&interfaceNamespace=http%3A%2F%2Fretailgroup.example%2FSAP_"& _ 
                "I061%2FSOP%2FMAP_Change%2FOB"
        End Sub
        
        ''' <summary>
        ''' Bare document/literal style. DT_MAP_Changes is written directly as the MT_MAP_Changes
        ''' body element, and each Response child of MT_MAP_Changes_Response becomes one array
        ''' entry. The SOAPAction string and namespaces must match what the endpoint expects.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_MAP_Changes_Sync_Out(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://retailgroup.example/SAP_I061/SOP/MAP_Change/OB")> ByVal MT_MAP_Changes As DT_MAP_Changes) As <System.Xml.Serialization.XmlArrayAttribute("MT_MAP_Changes_Response", [Namespace]:="http://retailgroup.example/SAP_I061/SOP/MAP_Change/OB"), System.Xml.Serialization.XmlArrayItemAttribute("Response", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> DT_MAP_Changes_ResponseResponse()
            ' The operation name passed to Invoke must equal this method's name, because the base
            ' class looks up the SOAP metadata by it. The call blocks and throws on faults or
            ' transport errors.
            Dim results() As Object = Me.Invoke("SI_MAP_Changes_Sync_Out", New Object() {MT_MAP_Changes})
            Return CType(results(0),DT_MAP_Changes_ResponseResponse())
        End Function
        
        ''' <summary>
        ''' Non-blocking start of the same request. callback fires on completion, and asyncState is
        ''' returned through the IAsyncResult.
        ''' </summary>
        Public Function BeginSI_MAP_Changes_Sync_Out(ByVal MT_MAP_Changes As DT_MAP_Changes, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SI_MAP_Changes_Sync_Out", New Object() {MT_MAP_Changes}, callback, asyncState)
        End Function
        
        Public Function EndSI_MAP_Changes_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_MAP_Changes_ResponseResponse()
            ' Takes the IAsyncResult from BeginSI_MAP_Changes_Sync_Out, waits if needed, and
            ' rethrows any request failure; slot 0 is the reply array.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DT_MAP_Changes_ResponseResponse())
        End Function
        
        Public Overloads Sub SI_MAP_Changes_Sync_OutAsync(ByVal MT_MAP_Changes As DT_MAP_Changes)
            ' Uses Nothing as userState, so the completed event reports UserState as Nothing.
            Me.SI_MAP_Changes_Sync_OutAsync(MT_MAP_Changes, Nothing)
        End Sub
        
        Public Overloads Sub SI_MAP_Changes_Sync_OutAsync(ByVal MT_MAP_Changes As DT_MAP_Changes, ByVal userState As Object)
            If (Me.SI_MAP_Changes_Sync_OutOperationCompleted Is Nothing) Then
                Me.SI_MAP_Changes_Sync_OutOperationCompleted = AddressOf Me.OnSI_MAP_Changes_Sync_OutOperationCompleted
            End If
            ' Returns immediately. userState is handed back in the completed event and identifies
            ' the call to CancelAsync.
            Me.InvokeAsync("SI_MAP_Changes_Sync_Out", New Object() {MT_MAP_Changes}, Me.SI_MAP_Changes_Sync_OutOperationCompleted, userState)
        End Sub
        
        Private Sub OnSI_MAP_Changes_Sync_OutOperationCompleted(ByVal arg As Object)
            ' Visual Basic's hidden backing field for the event is tested so that event arguments
            ' are built only when a handler exists.
            If (Not (Me.SI_MAP_Changes_Sync_OutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SI_MAP_Changes_Sync_OutCompleted(Me, New SI_MAP_Changes_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class unchanged.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' Request root holding one Transaction child; a Nothing Transaction is left out of the XML.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://retailgroup.example/SAP_I061/SOP/MAP_Change/OB")>  _
    Public Class DT_MAP_Changes
        
        Private transactionField As DT_MAP_ChangesTransaction
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Transaction() As DT_MAP_ChangesTransaction
            Get
                Return Me.transactionField
            End Get
            Set
                Me.transactionField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Serialized inline under Transaction. DeltaTimeFrom and DeltaTimeTo are plain strings, so any
    ''' date format is the caller's responsibility; only stores, not articles, can be listed in this
    ''' request.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailgroup.example/SAP_I061/SOP/MAP_Change/OB")>  _
    Public Class DT_MAP_ChangesTransaction
        
        Private operationField As String
        
        Private deltaTimeFromField As String
        
        Private deltaTimeToField As String
        
        Private storeListField() As String
        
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
        ''' Written as a StoreList element with one Store child per entry. Nothing entries are
        ''' skipped because IsNullable is False, and a Nothing array drops StoreList altogether.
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
    End Class
    
    ''' <summary>
    ''' One reply row per store and article. MAP and every other field are strings, so numeric
    ''' values must be parsed by the caller, and an empty or missing element arrives as an empty
    ''' string or Nothing without any error.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailgroup.example/SAP_I061/SOP/MAP_Change/OB")>  _
    Public Class DT_MAP_Changes_ResponseResponse
        
        Private storeField As String
        
        Private articleField As String
        
        Private articleIntField As String
        
        Private uOMField As String
        
        Private mAPField As String
        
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
        Public Property Article() As String
            Get
                Return Me.articleField
            End Get
            Set
                Me.articleField = value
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
        Public Property UOM() As String
            Get
                Return Me.uOMField
            End Get
            Set
                Me.uOMField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MAP() As String
            Get
                Return Me.mAPField
            End Get
            Set
                Me.mAPField = value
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
    ''' Given to SI_MAP_Changes_Sync_OutCompleted handlers. It holds the untyped results array and
    ''' exposes the reply as Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_MAP_Changes_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As DT_MAP_Changes_ResponseResponse()
            Get
                ' Throws if the call failed or was cancelled. Handlers should check Error and
                ' Cancelled first, and otherwise read slot 0 as the response array.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),DT_MAP_Changes_ResponseResponse())
            End Get
        End Property
    End Class
    
End Namespace
