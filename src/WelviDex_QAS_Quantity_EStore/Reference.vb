' Implements a SOAP 1.1 client for an inventory-status query, plus the XML types it sends and
' receives. A caller fills a DT_Inventory_Status with one transaction (operation, time window,
' store and article lists) and passes it to the synchronous call, the Begin/End pair, or the
' event-based Async overloads. All three paths hand the same one-element argument array to the
' base protocol class. The reply is an array of per-store, per-article rows whose quantities,
' status and message are text. In the event-based path, a private callback wraps the results in
' SI_Inventory_Status_Sync_OutCompletedEventArgs and raises the Completed event.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_QAS_Quantity_EStore
    
    ''' <summary>
    ''' WebServiceBinding names the binding and its namespace, and SoapHttpClientProtocol supplies
    ''' the Invoke, BeginInvoke, EndInvoke, InvokeAsync and CancelAsync calls used below.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_Inventory_Status_Sync_OutBinding", [Namespace]:="http://jalreto.com.my/CAR_I005/SOP/Inventory_Status_Outbound/OB")>  _
    Public Class SI_Inventory_Status_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first Async call and reused for every later one, so each completion goes
        ''' through the same handler.
        ''' </summary>
        Private SI_Inventory_Status_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Sets the default endpoint: a message servlet whose query string names the sender
            ' service, the interface and its percent-encoded namespace. Assign Url after
            ' construction to target another host; parameters left empty in the string are sent
            ' empty.
            Me.Url = "http://sappo-qas.example:52000/XISOAPAdapter/MessageServlet?"& _ 
                "senderParty=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface="& _ 
                "SI_Inventory_Status_Sync_Out&interfaceNamespace=http%3A%2F%2Fjalreto.com.m"& _ 
                "y%2FCAR_I005%2FSOP%2FInventory_Status_Outbound%2FOB"
        End Sub
        
        '''<remarks/>
        Public Event SI_Inventory_Status_Sync_OutCompleted As SI_Inventory_Status_Sync_OutCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_Inventory_Status_Sync_Out(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://jalreto.com.my/CAR_I005/SOP/Inventory_Status_Outbound/OB")> ByVal MT_Inventory_Status As DT_Inventory_Status) As <System.Xml.Serialization.XmlArrayAttribute("MT_Inventory_Status_Response", [Namespace]:="http://jalreto.com.my/CAR_I005/SOP/Inventory_Status_Outbound/OB"), System.Xml.Serialization.XmlArrayItemAttribute("Response", IsNullable:=false, Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> DT_Inventory_Status_ResponseResponse()
            ' With the Bare parameter style, the argument object itself becomes the SOAP body
            ' element MT_Inventory_Status. Invoke returns an object array whose slot 0 is the
            ' deserialized return value, and SOAP faults surface as exceptions from Invoke.
            Dim results() As Object = Me.Invoke("SI_Inventory_Status_Sync_Out", New Object() {MT_Inventory_Status})
            ' The reply is read from an MT_Inventory_Status_Response wrapper of Response items. A
            ' missing wrapper leaves the result Nothing, while an empty one gives a zero-length
            ' array.
            Return CType(results(0),DT_Inventory_Status_ResponseResponse())
        End Function
        
        '''<remarks/>
        Public Function BeginSI_Inventory_Status_Sync_Out(ByVal MT_Inventory_Status As DT_Inventory_Status, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the call without blocking. The callback runs when the call finishes, and
            ' asyncState is returned on the IAsyncResult for the caller's use.
            Return Me.BeginInvoke("SI_Inventory_Status_Sync_Out", New Object() {MT_Inventory_Status}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSI_Inventory_Status_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_Inventory_Status_ResponseResponse()
            ' Must receive the IAsyncResult from the matching Begin call. It blocks until
            ' completion and rethrows any failure from the call.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DT_Inventory_Status_ResponseResponse())
        End Function
        
        '''<remarks/>
        Public Overloads Sub SI_Inventory_Status_Sync_OutAsync(ByVal MT_Inventory_Status As DT_Inventory_Status)
            ' Without a user state, handlers cannot tell completions of overlapping calls apart by
            ' UserState.
            Me.SI_Inventory_Status_Sync_OutAsync(MT_Inventory_Status, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SI_Inventory_Status_Sync_OutAsync(ByVal MT_Inventory_Status As DT_Inventory_Status, ByVal userState As Object)
            ' The check binds the delegate once instead of creating a new one on every call.
            If (Me.SI_Inventory_Status_Sync_OutOperationCompleted Is Nothing) Then
                Me.SI_Inventory_Status_Sync_OutOperationCompleted = AddressOf Me.OnSI_Inventory_Status_Sync_OutOperationCompleted
            End If
            ' InvokeAsync returns at once. When the call ends, the base class passes an
            ' InvokeCompletedEventArgs to the stored callback, posted through the synchronization
            ' context captured at this point, such as a UI thread.
            Me.InvokeAsync("SI_Inventory_Status_Sync_Out", New Object() {MT_Inventory_Status}, Me.SI_Inventory_Status_Sync_OutOperationCompleted, userState)
        End Sub
        
        Private Sub OnSI_Inventory_Status_Sync_OutOperationCompleted(ByVal arg As Object)
            ' The event arguments are built only when at least one handler is attached; with none,
            ' the result is discarded.
            If (Not (Me.SI_Inventory_Status_Sync_OutCompletedEvent) Is Nothing) Then
                ' The base class hands over InvokeCompletedEventArgs, which carries the results,
                ' error, cancel flag and user state.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Errors are not thrown here. They travel in the event arguments and are raised
                ' only when a handler reads Result.
                RaiseEvent SI_Inventory_Status_Sync_OutCompleted(Me, New SI_Inventory_Status_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Shadows re-exposes the base method publicly, and userState picks which pending Async
            ' call to cancel. A cancelled call still raises the Completed event with Cancelled set
            ' to True.
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://jalreto.com.my/CAR_I005/SOP/Inventory_Status_Outbound/OB")>  _
    Public Class DT_Inventory_Status
        
        ''' <summary>
        ''' The request holds exactly one transaction; leaving it Nothing sends a request with no
        ''' Transaction element.
        ''' </summary>
        Private transactionField As DT_Inventory_StatusTransaction
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/CAR_I005/SOP/Inventory_Status_Outbound/OB")>  _
    Public Class DT_Inventory_StatusTransaction
        
        Private operationField As String
        
        ''' <summary>
        ''' DeltaTimeFrom, DeltaTimeTo and Operation are plain strings, so their format is entirely
        ''' up to the caller; nothing here parses or checks them.
        ''' </summary>
        Private deltaTimeFromField As String
        
        Private deltaTimeToField As String
        
        ''' <summary>
        ''' Each list is written as a wrapper element with one child per entry, such as StoreList
        ''' containing Store items. An array of two stores produces two Store elements, a
        ''' zero-length array gives an empty StoreList, and Nothing omits StoreList entirely.
        ''' </summary>
        Private storeListField() As String
        
        ''' <summary>
        ''' Has the same shape as StoreList, with ArticleCode as the item element name. IsNullable
        ''' false means a Nothing entry inside the array is skipped rather than sent as nil.
        ''' </summary>
        Private articleListField() As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Operation() As String
            Get
                Return Me.operationField
            End Get
            Set
                Me.operationField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DeltaTimeFrom() As String
            Get
                Return Me.deltaTimeFromField
            End Get
            Set
                Me.deltaTimeFromField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DeltaTimeTo() As String
            Get
                Return Me.deltaTimeToField
            End Get
            Set
                Me.deltaTimeToField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), _
         System.Xml.Serialization.XmlArrayItemAttribute("Store", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property StoreList() As String()
            Get
                Return Me.storeListField
            End Get
            Set
                Me.storeListField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), _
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/CAR_I005/SOP/Inventory_Status_Outbound/OB")>  _
    Public Class DT_Inventory_Status_ResponseResponse
        
        ''' <summary>
        ''' One reply row per store and article. Every quantity arrives as a String, so callers must
        ''' parse it, and parsing can fail on empty or non-numeric text.
        ''' </summary>
        Private storeField As String
        
        Private articleCodeField As String
        
        Private articleIntField As String
        
        Private unresUseQtyField As String
        
        Private unprocSalesQtyField As String
        
        Private openSOQtyField As String
        
        Private avaiStockQtyField As String
        
        ''' <summary>
        ''' Status and Message are carried on each row rather than once for the whole reply.
        ''' </summary>
        Private statusField As String
        
        Private messageField As String
        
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
        Public Property ArticleCode() As String
            Get
                Return Me.articleCodeField
            End Get
            Set
                Me.articleCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ArticleInt() As String
            Get
                Return Me.articleIntField
            End Get
            Set
                Me.articleIntField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property UnresUseQty() As String
            Get
                Return Me.unresUseQtyField
            End Get
            Set
                Me.unresUseQtyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property UnprocSalesQty() As String
            Get
                Return Me.unprocSalesQtyField
            End Get
            Set
                Me.unprocSalesQtyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property OpenSOQty() As String
            Get
                Return Me.openSOQtyField
            End Get
            Set
                Me.openSOQtyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property AvaiStockQty() As String
            Get
                Return Me.avaiStockQtyField
            End Get
            Set
                Me.avaiStockQtyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_Inventory_Status_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw results from InvokeAsync; slot 0 holds the response row array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend keeps construction inside this assembly, and the completion callback above is the
        ''' caller in this file.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DT_Inventory_Status_ResponseResponse()
            Get
                ' Throws if the call failed or was cancelled, so check Error and Cancelled first
                ' to avoid an exception from this getter.
                Me.RaiseExceptionIfNecessary
                ' Reached only when the call succeeded, so slot 0 is the deserialized row array.
                ' It may be Nothing if the reply had no wrapper element.
                Return CType(Me.results(0),DT_Inventory_Status_ResponseResponse())
            End Get
        End Property
    End Class
    
End Namespace
