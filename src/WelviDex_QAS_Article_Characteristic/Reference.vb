' Defines a SOAP client proxy for the article-characteristics service and the request type it
' sends. The proxy inherits SoapHttpClientProtocol and sets a default endpoint in its constructor.
' It offers the single operation as a blocking call, a Begin/End pair and an event-based Async
' call, which all pass the same operation name to the base Invoke, BeginInvoke or InvokeAsync.
' Responses deserialize into an array of DT_Article_Characteristics_ResponseArticle. The request
' type wraps one Inputs element.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_QAS_Article_Characteristic

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_Article_Characteristics_Sync_OutBinding", [Namespace]:="http://retailer.example/SAP_I067/MDT/Article_Char_Web_Service/IB")>  _
    Public Class SI_Article_Characteristics_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Completion callback, created on the first Async call and reused by later ones.
        ''' </summary>
        Private SI_Article_Characteristics_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback

        Public Sub New()
            MyBase.New
            ' Default endpoint set at construction; callers may replace Url before invoking, but
            ' the task classes leave it unchanged.
            Me.Url = "http://sap-qas.example:52000/XISOAPAdapter/MessageServlet?s"& _
                "enderParty=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface"& _
                "=SI_Article_Characteristics_Sync_Out&interfaceNamespace=http%3A%2F%2Fretailer"& _
                ".example%2FSAP_I067%2FMDT%2FArticle_Char_Web_Service%2FIB"
        End Sub

        ''' <summary>
        ''' Raised only on completion of the Async overloads, and only if a handler is attached.
        ''' </summary>
        Public Event SI_Article_Characteristics_Sync_OutCompleted As SI_Article_Characteristics_Sync_OutCompletedEventHandler

        ''' <summary>
        ''' With Literal use and Bare style, the request object itself is the SOAP body element,
        ''' with no operation wrapper; the reply is read as MT_Article_Characteristics_Response
        ''' holding unqualified Article items.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_Article_Characteristics_Sync_Out(<System.Xml.Serialization.XmlElementAttribute([Namespace]:="http://retailer.example/SAP_I067/MDT/Article_Char_Web_Service/IB")> ByVal MT_Article_Characteristics_Request As DT_Article_Characteristics_Request) As <System.Xml.Serialization.XmlArrayItemAttribute("Article", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false),  _
            System.Xml.Serialization.XmlArrayAttribute("MT_Article_Characteristics_Response", [Namespace]:="http://retailer.example/SAP_I067/MDT/Article_Char_Web_Service/IB")>  _
            DT_Article_Characteristics_ResponseArticle()
            ' Invoke finds this method's serialization attributes through the operation name
            ' passed here, so that string must match the method name; results(0) holds the
            ' deserialized return value.
            Dim results() As Object = Me.Invoke("SI_Article_Characteristics_Sync_Out", New Object() {MT_Article_Characteristics_Request})
            Return CType(results(0),DT_Article_Characteristics_ResponseArticle())
        End Function

        ''' <summary>
        ''' Starts the call without blocking; the result is obtained only by passing the returned
        ''' IAsyncResult to the End method.
        ''' </summary>
        Public Function BeginSI_Article_Characteristics_Sync_Out(ByVal MT_Article_Characteristics_Request As DT_Article_Characteristics_Request, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SI_Article_Characteristics_Sync_Out", New Object() {MT_Article_Characteristics_Request}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Blocks until the Begin call finishes, then returns the article array or rethrows its
        ''' error.
        ''' </summary>
        Public Function EndSI_Article_Characteristics_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_Article_Characteristics_ResponseArticle()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DT_Article_Characteristics_ResponseArticle())
        End Function

        Public Overloads Sub SI_Article_Characteristics_Sync_OutAsync(ByVal MT_Article_Characteristics_Request As DT_Article_Characteristics_Request)
            ' Passes Nothing as userState, so the completed event carries no caller state.
            Me.SI_Article_Characteristics_Sync_OutAsync(MT_Article_Characteristics_Request, Nothing)
        End Sub

        ''' <summary>
        ''' userState comes back in the completed event args, which lets a caller tell concurrent
        ''' calls apart.
        ''' </summary>
        Public Overloads Sub SI_Article_Characteristics_Sync_OutAsync(ByVal MT_Article_Characteristics_Request As DT_Article_Characteristics_Request, ByVal userState As Object)
            If (Me.SI_Article_Characteristics_Sync_OutOperationCompleted Is Nothing) Then
                Me.SI_Article_Characteristics_Sync_OutOperationCompleted = AddressOf Me.OnSI_Article_Characteristics_Sync_OutOperationCompleted
            End If
            Me.InvokeAsync("SI_Article_Characteristics_Sync_Out", New Object() {MT_Article_Characteristics_Request}, Me.SI_Article_Characteristics_Sync_OutOperationCompleted, userState)
        End Sub

        Private Sub OnSI_Article_Characteristics_Sync_OutOperationCompleted(ByVal arg As Object)
            ' Checks the event's hidden backing field; with no handler attached, the result is
            ' dropped.
            If (Not (Me.SI_Article_Characteristics_Sync_OutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies the base results, error, cancellation flag and user state into the typed
                ' event args.
                RaiseEvent SI_Article_Characteristics_Sync_OutCompleted(Me, New SI_Article_Characteristics_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending Async call that was started with the same userState.
            MyBase.CancelAsync(userState)
        End Sub
    End Class

    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://retailer.example/SAP_I067/MDT/Article_Char_Web_Service/IB")>  _
    Public Class DT_Article_Characteristics_Request

        Private inputsField As DT_Article_Characteristics_RequestInputs

        ''' <summary>
        ''' Serializes Inputs as an element without a namespace prefix.
        ''' </summary>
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

End Namespace
