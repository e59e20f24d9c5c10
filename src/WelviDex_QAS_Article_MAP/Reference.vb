' Sends one transaction through a synchronous SOAP operation and returns an array of response
' rows. The transaction holds an operation code, a from/to time window as text and a list of store
' codes; each response row carries store, article, ArticleInt, UOM, MAP and message text.
' SI_MAP_Changes_Sync_OutService inherits the framework SOAP client, so each call path hands the
' request object to the base class. The base class serializes it by the XML attributes on the data
' classes, posts it to the URL set in the constructor, and deserializes the reply into
' DT_MAP_Changes_ResponseResponse items. There are three call styles: a blocking call, a Begin/End
' pair, and an event-based Async method whose completion arrives through
' SI_MAP_Changes_Sync_OutCompletedEventArgs.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_QAS_Article_MAP

    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these members, so to trace a request, break
    ''' inside the base class's Invoke instead.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_MAP_Changes_Sync_OutBinding", [Namespace]:="http://retailer.example/SAP_I061/SOP/MAP_Change/OB")>  _
    Public Class SI_MAP_Changes_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Completion delegate created on the first SI_MAP_Changes_Sync_OutAsync call and reused
        ''' for every later one, so all async calls post back to the same handler.
        ''' </summary>
        Private SI_MAP_Changes_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback

        Public Sub New()
            MyBase.New
            ' Only the endpoint is set at construction; to reach another system, reassign Url
            ' before calling. The interfaceNamespace query parameter is the binding namespace in
            ' URL-encoded form, so change the two together.
            Me.Url = "http://sappo-qas.retailer.example:52000/XISOAPAdapter/MessageServlet?sen"& _
                "derParty=&senderService=BC_DYNAMOD&receiverParty=&receiverService=&interface"& _
                "=SI_MAP_Changes_Sync_Out&interfaceNamespace=http%3A%2F%2Fretailer.example%2F"& _
                "SAP_I061%2FSOP%2FMAP_Change%2FOB"
        End Sub

        Public Event SI_MAP_Changes_Sync_OutCompleted As SI_MAP_Changes_Sync_OutCompletedEventHandler

        ''' <summary>
        ''' Document/literal with Bare parameters means the MT_MAP_Changes argument itself becomes
        ''' the body element. The reply's MT_MAP_Changes_Response element is read as unqualified
        ''' Response children that fill the returned array. The first attribute argument is sent as
        ''' the SOAPAction header.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_MAP_Changes_Sync_Out(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://retailer.example/SAP_I061/SOP/MAP_Change/OB")> ByVal MT_MAP_Changes As DT_MAP_Changes) As <System.Xml.Serialization.XmlArrayAttribute("MT_MAP_Changes_Response", [Namespace]:="http://retailer.example/SAP_I061/SOP/MAP_Change/OB"), System.Xml.Serialization.XmlArrayItemAttribute("Response", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> DT_MAP_Changes_ResponseResponse()
            ' Blocks for the whole round trip. A SOAP fault is thrown as SoapException and an HTTP
            ' or network failure as WebException, so callers must catch around this call.
            Dim results() As Object = Me.Invoke("SI_MAP_Changes_Sync_Out", New Object() {MT_MAP_Changes})
            ' There are no out parameters, so index 0 is the only entry and holds the deserialized
            ' return array.
            Return CType(results(0),DT_MAP_Changes_ResponseResponse())
        End Function

        ''' <summary>
        ''' Starts the same request without blocking; keep the returned IAsyncResult, because
        ''' EndSI_MAP_Changes_Sync_Out needs it to collect the rows.
        ''' </summary>
        Public Function BeginSI_MAP_Changes_Sync_Out(ByVal MT_MAP_Changes As DT_MAP_Changes, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SI_MAP_Changes_Sync_Out", New Object() {MT_MAP_Changes}, callback, asyncState)
        End Function

        Public Function EndSI_MAP_Changes_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_MAP_Changes_ResponseResponse()
            ' EndInvoke waits if the call is still running, and any failure of the request is
            ' thrown here rather than from Begin.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DT_MAP_Changes_ResponseResponse())
        End Function

        Public Overloads Sub SI_MAP_Changes_Sync_OutAsync(ByVal MT_MAP_Changes As DT_MAP_Changes)
            Me.SI_MAP_Changes_Sync_OutAsync(MT_MAP_Changes, Nothing)
        End Sub

        Public Overloads Sub SI_MAP_Changes_Sync_OutAsync(ByVal MT_MAP_Changes As DT_MAP_Changes, ByVal userState As Object)
            ' Lazy one-time creation of the delegate; both overloads end up here.
            If (Me.SI_MAP_Changes_Sync_OutOperationCompleted Is Nothing) Then
                Me.SI_MAP_Changes_Sync_OutOperationCompleted = AddressOf Me.OnSI_MAP_Changes_Sync_OutOperationCompleted
            End If
            ' Returns at once. When the reply or an error arrives, the base class posts the cached
            ' delegate to the synchronization context that was current at this call, so a call
            ' started on a UI thread raises the event on that thread.
            Me.InvokeAsync("SI_MAP_Changes_Sync_Out", New Object() {MT_MAP_Changes}, Me.SI_MAP_Changes_Sync_OutOperationCompleted, userState)
        End Sub

        Private Sub OnSI_MAP_Changes_Sync_OutOperationCompleted(ByVal arg As Object)
            ' SI_MAP_Changes_Sync_OutCompletedEvent is the hidden backing field VB declares for
            ' the event. With no subscriber the completion is dropped and no event args are built.
            If (Not (Me.SI_MAP_Changes_Sync_OutCompletedEvent) Is Nothing) Then
                ' Results, Error, Cancelled and UserState are carried over from the base class's
                ' completion args unchanged.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SI_MAP_Changes_Sync_OutCompleted(Me, New SI_MAP_Changes_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Forwards to the base class; only an operation started with this same userState object is
        ''' cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class

    ''' <summary>
    ''' Request root: it carries a single Transaction, and if that is Nothing no Transaction element
    ''' is written.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://retailer.example/SAP_I061/SOP/MAP_Change/OB")>  _
    Public Class DT_MAP_Changes

        Private transactionField As DT_MAP_ChangesTransaction

        ''' <summary>
        ''' Unqualified form writes Transaction and all its children without a namespace; only the
        ''' root element carries the binding namespace.
        ''' </summary>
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
    ''' AnonymousType makes this an inline schema type, so it is matched only by its element
    ''' position, never by a type name.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/SAP_I061/SOP/MAP_Change/OB")>  _
    Public Class DT_MAP_ChangesTransaction

        ''' <summary>
        ''' Every field is text written exactly as set, so times and codes must already be in the
        ''' form the receiver expects; a field left Nothing omits its element.
        ''' </summary>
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

        ''' <summary>
        ''' There is no check that DeltaTimeFrom precedes DeltaTimeTo; both pass through as plain
        ''' strings.
        ''' </summary>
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
        ''' Writes a StoreList wrapper holding one Store child per entry; for example {"S1","S2"}
        ''' gives a StoreList element containing Store S1 then Store S2. IsNullable false means
        ''' Nothing entries are left out rather than sent as nil, and a Nothing array omits the
        ''' wrapper.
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
    ''' The reply array holds one of these per Response element, in document order.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/SAP_I061/SOP/MAP_Change/OB")>  _
    Public Class DT_MAP_Changes_ResponseResponse

        ''' <summary>
        ''' All response values arrive as text and are not parsed here; a missing element leaves its
        ''' property Nothing.
        ''' </summary>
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
    ''' Wraps the base class's raw Results array together with the error, cancel flag and user state
    ''' for the completion event.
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
                ' RaiseExceptionIfNecessary throws InvalidOperationException if the call was
                ' cancelled, or TargetInvocationException wrapping Error if it failed. Check
                ' Cancelled and Error before reading Result.
                Me.RaiseExceptionIfNecessary
                ' Index 0 is the deserialized return array, the same value the synchronous call
                ' returns.
                Return CType(Me.results(0),DT_MAP_Changes_ResponseResponse())
            End Get
        End Property
    End Class

End Namespace
