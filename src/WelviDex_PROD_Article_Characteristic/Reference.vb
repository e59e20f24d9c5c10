' Client proxy and XML-serializable message types for the article characteristics web service. The
' caller fills DT_Article_Characteristics_Request, whose Inputs list article numbers and
' optionally characteristic filters and a time window, and passes it to the service class. The
' service class serializes the request as a document/literal SOAP body, posts it to Url and
' deserializes the reply into an array of DT_Article_Characteristics_ResponseArticle, each holding
' its characteristic key, value and description entries. Besides the blocking call, the proxy
' offers a Begin/End pair and an event-based Async method whose completion raises
' SI_Article_Characteristics_Sync_OutCompleted. That event carries an args object exposing the
' typed result.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_PROD_Article_Characteristic
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_Article_Characteristics_Sync_OutBinding", [Namespace]:="http://jalreto.com.my/SAP_I067/MDT/Article_Char_Web_Service/IB")>  _
    Partial Public Class SI_Article_Characteristics_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback for the event-based call; it is created on first use and then
        ''' reused, so each Async call does not allocate a new delegate.
        ''' </summary>
        Private SI_Article_Characteristics_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Sets the default endpoint; a caller may assign Url and Credentials on the instance
            ' before calling, to reach a different server.
            Me.Url = "http://sappo.example:50000/XISOAPAdapter/MessageServlet?" &
                "senderParty=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface=SI" &
                "_Article_Characteristics_Sync_Out&interfaceNamespace=http%3A%2F%2Fjalreto.c" &
                "om.my%2FSAP_I067%2FMDT%2FArticle_Char_Web_Service%2FIB"
        End Sub
        
        '''<remarks/>
        Public Event SI_Article_Characteristics_Sync_OutCompleted As SI_Article_Characteristics_Sync_OutCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_Article_Characteristics_Sync_Out(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://jalreto.com.my/SAP_I067/MDT/Article_Char_Web_Service/IB")> ByVal MT_Article_Characteristics_Request As DT_Article_Characteristics_Request) As <System.Xml.Serialization.XmlArrayItemAttribute("Article", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false), System.Xml.Serialization.XmlArrayAttribute("MT_Article_Characteristics_Response", [Namespace]:="http://jalreto.com.my/SAP_I067/MDT/Article_Char_Web_Service/IB")> DT_Article_Characteristics_ResponseArticle()
            ' Invoke finds this method's SOAP attributes by the given name and serializes with the
            ' Bare style, so the request object itself becomes the body element. It sends
            ' synchronously and returns the deserialized outputs, where index 0 is the return
            ' value; faults and transport errors are thrown to the caller.
            Dim results() As Object = Me.Invoke("SI_Article_Characteristics_Sync_Out", New Object() {MT_Article_Characteristics_Request})
            Return CType(results(0),DT_Article_Characteristics_ResponseArticle())
        End Function
        
        '''<remarks/>
        Public Function BeginSI_Article_Characteristics_Sync_Out(ByVal MT_Article_Characteristics_Request As DT_Article_Characteristics_Request, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same call without blocking; the returned IAsyncResult must be passed to
            ' EndSI_Article_Characteristics_Sync_Out to get the result or the error.
            Return Me.BeginInvoke("SI_Article_Characteristics_Sync_Out", New Object() {MT_Article_Characteristics_Request}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSI_Article_Characteristics_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_Article_Characteristics_ResponseArticle()
            ' EndInvoke waits for the call if it is still running, and throws here if the call
            ' failed.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DT_Article_Characteristics_ResponseArticle())
        End Function
        
        '''<remarks/>
        Public Overloads Sub SI_Article_Characteristics_Sync_OutAsync(ByVal MT_Article_Characteristics_Request As DT_Article_Characteristics_Request)
            ' Forwards with Nothing as the user state, so the completion event's UserState is
            ' Nothing for these calls.
            Me.SI_Article_Characteristics_Sync_OutAsync(MT_Article_Characteristics_Request, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SI_Article_Characteristics_Sync_OutAsync(ByVal MT_Article_Characteristics_Request As DT_Article_Characteristics_Request, ByVal userState As Object)
            ' Creates the completion delegate once; later calls reuse the cached instance.
            If (Me.SI_Article_Characteristics_Sync_OutOperationCompleted Is Nothing) Then
                Me.SI_Article_Characteristics_Sync_OutOperationCompleted = AddressOf Me.OnSI_Article_Characteristics_Sync_OutOperationCompleted
            End If
            ' InvokeAsync returns at once; when the call finishes, the cached delegate is posted
            ' to the synchronization context captured at the call, such as the UI thread of a
            ' Windows Forms application.
            Me.InvokeAsync("SI_Article_Characteristics_Sync_Out", New Object() {MT_Article_Characteristics_Request}, Me.SI_Article_Characteristics_Sync_OutOperationCompleted, userState)
        End Sub
        
        Private Sub OnSI_Article_Characteristics_Sync_OutOperationCompleted(ByVal arg As Object)
            ' SI_Article_Characteristics_Sync_OutCompletedEvent is the hidden field VB creates for
            ' the event; it is Nothing while no handler is attached, and in that case the result
            ' is dropped.
            If (Not (Me.SI_Article_Characteristics_Sync_OutCompletedEvent) Is Nothing) Then
                ' The argument is the InvokeCompletedEventArgs passed by InvokeAsync, carrying the
                ' outputs, error, cancellation flag and user state.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Outputs, error and cancellation are wrapped so that handlers read a typed
                ' Result, which throws if the call failed.
                RaiseEvent SI_Article_Characteristics_Sync_OutCompleted(Me, New SI_Article_Characteristics_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Shadows hides the base method but only forwards to it; the userState must be the
            ' same object given to the Async call that is to be cancelled.
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://jalreto.com.my/SAP_I067/MDT/Article_Char_Web_Service/IB")>  _
    Partial Public Class DT_Article_Characteristics_Request
        
        ''' <summary>
        ''' Holds the single Inputs element; when left Nothing, the element is left out of the
        ''' serialized request.
        ''' </summary>
        Private inputsField As DT_Article_Characteristics_RequestInputs
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Inputs() As DT_Article_Characteristics_RequestInputs
            Get
                Return Me.inputsField
            End Get
            Set
                Me.inputsField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/SAP_I067/MDT/Article_Char_Web_Service/IB")>  _
    Partial Public Class DT_Article_Characteristics_RequestInputs
        
        ''' <summary>
        ''' Serialized as an Articles wrapper with one ArticleNo element per entry; with IsNullable
        ''' false, Nothing entries produce no element, and a Nothing array leaves out the wrapper.
        ''' </summary>
        Private articlesField() As String
        
        ''' <summary>
        ''' Optional key/value filters, serialized as Characteristic items; the import task never
        ''' sets them, so they are absent from its requests.
        ''' </summary>
        Private characteristicsField() As DT_Article_Characteristics_RequestInputsCharacteristic
        
        ''' <summary>
        ''' The time window bounds are plain strings, so no date formatting is applied here and the
        ''' caller must supply text the service accepts; when left Nothing, each element is omitted.
        ''' </summary>
        Private dateTimeFromField As String
        
        Private dateTimeToField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("ArticleNo", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Articles() As String()
            Get
                ' Returns the stored array itself, so changes a caller makes to it appear in the
                ' next serialization.
                Return Me.articlesField
            End Get
            Set
                ' Replaces the array reference; the import task assigns a new one-element array
                ' for every article.
                Me.articlesField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Characteristic", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Characteristics() As DT_Article_Characteristics_RequestInputsCharacteristic()
            Get
                Return Me.characteristicsField
            End Get
            Set
                Me.characteristicsField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DateTimeFrom() As String
            Get
                Return Me.dateTimeFromField
            End Get
            Set
                Me.dateTimeFromField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DateTimeTo() As String
            Get
                Return Me.dateTimeToField
            End Get
            Set
                Me.dateTimeToField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/SAP_I067/MDT/Article_Char_Web_Service/IB")>  _
    Partial Public Class DT_Article_Characteristics_RequestInputsCharacteristic
        
        ''' <summary>
        ''' Key/value pair sent as one filter entry inside the request's Characteristics.
        ''' </summary>
        Private keyField As String
        
        Private valueField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Key() As String
            Get
                Return Me.keyField
            End Get
            Set
                Me.keyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/SAP_I067/MDT/Article_Char_Web_Service/IB")>  _
    Partial Public Class DT_Article_Characteristics_ResponseArticle
        
        ''' <summary>
        ''' Article number as returned by the service; the import task stores it as AcStockID.
        ''' </summary>
        Private articleNoField As String
        
        ''' <summary>
        ''' Nothing when the reply has no Characteristics element for the article, so callers must
        ''' check it before looping.
        ''' </summary>
        Private characteristicsField() As DT_Article_Characteristics_ResponseArticleCharacteristic
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ArticleNo() As String
            Get
                Return Me.articleNoField
            End Get
            Set
                Me.articleNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Characteristic", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Characteristics() As DT_Article_Characteristics_ResponseArticleCharacteristic()
            Get
                Return Me.characteristicsField
            End Get
            Set
                Me.characteristicsField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/SAP_I067/MDT/Article_Char_Web_Service/IB")>  _
    Partial Public Class DT_Article_Characteristics_ResponseArticleCharacteristic
        
        ''' <summary>
        ''' Characteristic code; the import task skips entries whose Key is empty or Nothing.
        ''' </summary>
        Private keyField As String
        
        Private valueField As String
        
        ''' <summary>
        ''' Readable texts for the key and the value, stored beside them as KeyDescription and
        ''' ValueDescription.
        ''' </summary>
        Private keyDescriptionField As String
        
        Private valueDescriptionField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Key() As String
            Get
                Return Me.keyField
            End Get
            Set
                Me.keyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property KeyDescription() As String
            Get
                Return Me.keyDescriptionField
            End Get
            Set
                Me.keyDescriptionField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ValueDescription() As String
            Get
                Return Me.valueDescriptionField
            End Get
            Set
                Me.valueDescriptionField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SI_Article_Characteristics_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw outputs from InvokeAsync; element 0 is the response array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, such as the proxy's completion handler, creates
        ''' these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DT_Article_Characteristics_ResponseArticle()
            Get
                ' RaiseExceptionIfNecessary throws when the call failed or was cancelled, so a
                ' handler must check Error and Cancelled before reading Result, or catch the
                ' exception.
                Me.RaiseExceptionIfNecessary
                ' Casts the first output to the typed response array, the same value the blocking
                ' call returns.
                Return CType(Me.results(0),DT_Article_Characteristics_ResponseArticle())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0")>  _
    Public Delegate Sub SI_Article_Characteristics_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_Article_Characteristics_Sync_OutCompletedEventArgs)
    
End Namespace
