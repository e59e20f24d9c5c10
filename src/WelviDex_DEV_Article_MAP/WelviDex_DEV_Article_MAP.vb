' Calls a remote SOAP operation that takes a transaction (an operation code, a from and to time,
' and a list of stores) and returns an array of response rows, each holding store, article, unit
' of measure, MAP and message text. The proxy class inherits SoapHttpClientProtocol, so each call
' serializes the request object graph with XmlSerializer, posts it to Url and deserializes the
' reply into typed rows. Three calling styles share one operation name: a blocking call, a
' Begin/End pair, and an event-based Async call. The Async call reports completion through the
' completed event, and its event-args class rethrows any failure when Result is read. The data
' classes are field-backed properties whose attributes fix element names, namespaces and array
' layout on the wire.
#Disable Warning
Option Strict Off

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_DEV_Article_MAP
''' <summary>
''' Proxy for the change operation. Url, Timeout and Credentials are inherited instance settings
''' that persist between calls, so one instance can send several requests.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="SI_MAP_Changes_Sync_OutBinding", [Namespace]:="http://retail-erp.example/SAP_I061/SOP/MAP_Change/OB")>  _
Public Class SI_MAP_Changes_Sync_OutService
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Completion delegate for the event-based call. It is created on the first Async call and
    ''' reused by every later one on this instance.
    ''' </summary>
    Private SI_MAP_Changes_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
    
    Public Sub New()
        MyBase.New
        ' Fixed default endpoint. Every calling style reads Url when the request is sent, so
        ' assigning Url after construction redirects all later calls.
        Me.Url = "http://pi-dev.example:50000/XISOAPAdapter/MessageServlet?senderParty=&s" &
            "enderService=BC_DYNAMOD&receiverParty=&receiverService=&interface=SI_MAP_Changes" &
            "_Sync_Out&interfaceNamespace=http%3A%2F%2Fretail-erp.example%2FSAP_I061%2FSOP%2F" &
            "MAP_Change%2FOB"
    End Sub
    
    Public Event SI_MAP_Changes_Sync_OutCompleted As SI_MAP_Changes_Sync_OutCompletedEventHandler
    
    ''' <summary>
    ''' Document/literal with Bare parameters: the argument itself becomes the single body element
    ''' MT_MAP_Changes. The reply is read from an MT_MAP_Changes_Response wrapper that holds
    ''' repeated Response elements, and each of those becomes one array entry. The first attribute
    ''' argument is the SOAPAction header value.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
    Public Function SI_MAP_Changes_Sync_Out(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://retail-erp.example/SAP_I061/SOP/MAP_Change/OB")> ByVal MT_MAP_Changes As DT_MAP_Changes) As <System.Xml.Serialization.XmlArrayAttribute("MT_MAP_Changes_Response", [Namespace]:="http://retail-erp.example/SAP_I061/SOP/MAP_Change/OB"), System.Xml.Serialization.XmlArrayItemAttribute("Response", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> DT_MAP_Changes_ResponseResponse()
        ' Invoke blocks until the reply is parsed. It throws SoapException on a SOAP fault and
        ' WebException on a transport failure, and index 0 of its array holds the return value.
        Dim results() As Object = Me.Invoke("SI_MAP_Changes_Sync_Out", New Object() {MT_MAP_Changes})
        Return CType(results(0),DT_MAP_Changes_ResponseResponse())
    End Function
    
    ''' <summary>
    ''' Returns at once. The IAsyncResult must be passed to EndSI_MAP_Changes_Sync_Out to collect
    ''' the rows, and a fault surfaces from that End call rather than from Begin.
    ''' </summary>
    Public Function BeginSI_MAP_Changes_Sync_Out(ByVal MT_MAP_Changes As DT_MAP_Changes, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
        Return Me.BeginInvoke("SI_MAP_Changes_Sync_Out", New Object() {MT_MAP_Changes}, callback, asyncState)
    End Function
    
    Public Function EndSI_MAP_Changes_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_MAP_Changes_ResponseResponse()
        ' EndInvoke waits if the call is still running, then returns the same results layout as
        ' Invoke.
        Dim results() As Object = Me.EndInvoke(asyncResult)
        Return CType(results(0),DT_MAP_Changes_ResponseResponse())
    End Function
    
    ''' <summary>
    ''' Overload with no user state; the completed handler then sees UserState as Nothing.
    ''' </summary>
    Public Overloads Sub SI_MAP_Changes_Sync_OutAsync(ByVal MT_MAP_Changes As DT_MAP_Changes)
        Me.SI_MAP_Changes_Sync_OutAsync(MT_MAP_Changes, Nothing)
    End Sub
    
    ''' <summary>
    ''' Starts the call without blocking. userState comes back in the completed event args and is
    ''' the key CancelAsync matches on.
    ''' </summary>
    Public Overloads Sub SI_MAP_Changes_Sync_OutAsync(ByVal MT_MAP_Changes As DT_MAP_Changes, ByVal userState As Object)
        If (Me.SI_MAP_Changes_Sync_OutOperationCompleted Is Nothing) Then
            Me.SI_MAP_Changes_Sync_OutOperationCompleted = AddressOf Me.OnSI_MAP_Changes_Sync_OutOperationCompleted
        End If
        Me.InvokeAsync("SI_MAP_Changes_Sync_Out", New Object() {MT_MAP_Changes}, Me.SI_MAP_Changes_Sync_OutOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Completion callback handed to InvokeAsync. It tests the event's backing field so the args
    ''' object is built only when a handler is attached, then copies results, error, cancelled flag
    ''' and user state across unchanged.
    ''' </summary>
    Private Sub OnSI_MAP_Changes_Sync_OutOperationCompleted(ByVal arg As Object)
        If (Not (Me.SI_MAP_Changes_Sync_OutCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent SI_MAP_Changes_Sync_OutCompleted(Me, New SI_MAP_Changes_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Cancels the pending Async call started with the same userState. Shadows only republishes the
    ''' base method on this type.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
End Class

''' <summary>
''' Request root. It carries a single Transaction element, so each call sends exactly one
''' transaction.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://retail-erp.example/SAP_I061/SOP/MAP_Change/OB")>  _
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
''' Transaction payload. The times are plain strings and no format is checked here, so the caller
''' supplies the exact text the service expects. A property left as Nothing is omitted from the XML
''' rather than sent empty.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retail-erp.example/SAP_I061/SOP/MAP_Change/OB")>  _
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
    ''' Written as a StoreList wrapper holding one Store element per entry. Because IsNullable is
    ''' false, Nothing entries are not written, and a Nothing array drops the wrapper. For example,
    ''' {"A","B"} becomes StoreList containing two Store elements.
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
''' One row of the reply, filled by the serializer from a Response element. Every value, MAP
''' included, arrives as text, so numeric parsing is left to the caller. An element missing from a
''' row leaves its property Nothing.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retail-erp.example/SAP_I061/SOP/MAP_Change/OB")>  _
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
''' Typed args for the completed event. It keeps the raw results array and exposes entry 0 as
''' Result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class SI_MAP_Changes_Sync_OutCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    ''' <summary>
    ''' Friend, so only code in this assembly (here the completion callback) creates it. exception
    ''' is Nothing when the call succeeded.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As DT_MAP_Changes_ResponseResponse()
        Get
            ' RaiseExceptionIfNecessary throws InvalidOperationException if the call was
            ' cancelled, or TargetInvocationException wrapping Error if it failed. Handlers should
            ' therefore test Cancelled and Error before reading Result.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),DT_MAP_Changes_ResponseResponse())
        End Get
    End Property
End Class
End Namespace
