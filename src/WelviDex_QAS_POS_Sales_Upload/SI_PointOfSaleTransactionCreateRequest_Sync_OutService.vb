' Sends an array of DT_SalesInbound_GPOSTransaction records as one SOAP request and returns a
' DT_SalesInbound_GPOS_Response. It offers three ways to make the same call: blocking, a Begin/End
' pair, and an event-based Async method. The Async method's completion runs through a lazily bound
' private callback into the Completed event. Nothing here checks or changes the records; they go
' out exactly as XmlSerializer renders them.
Option Strict Off
Option Explicit On

Namespace WelviDex_QAS_POS_Sales_Upload
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_PointOfSaleTransactionCreateRequest_Sync_OutBinding", [Namespace]:="http://retailer.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class SI_PointOfSaleTransactionCreateRequest_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private SI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Default endpoint whose query string names the sender service and this sales
            ' interface with its URL-encoded namespace. Overwrite Url after construction to reach
            ' another environment.
            Me.Url = "http://sapgateway.example:52000/XISOAPAdapter/MessageServlet?senderPa"& _
                "rty=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface=SI_PointOf"& _
                "SaleTransactionCreateRequest_Sync_Out&interfaceNamespace=http%3A%2F%2Fretailer"& _
                ".example%2FCAR_I001%2FSOP%2FSales_Payment_Inbound%2FIB"
        End Sub
        
        '''<remarks/>
        Public Event SI_PointOfSaleTransactionCreateRequest_Sync_OutCompleted As SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_PointOfSaleTransactionCreateRequest_Sync_Out(<System.Xml.Serialization.XmlArrayAttribute([Namespace]:="http://retailer.example/CAR_I001/SOP/Sales_Payment_Inbound/IB"),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Transaction", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByVal MT_SalesInbound_GPOS() As DT_SalesInbound_GPOSTransaction) As <System.Xml.Serialization.XmlElementAttribute("MT_SalesInbound_GPOS_Response", [Namespace]:="http://retailer.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")> DT_SalesInbound_GPOS_Response
            ' The array becomes the bare body element MT_SalesInbound_GPOS with one unqualified
            ' Transaction child per entry, and Nothing entries are omitted. The call blocks until
            ' the reply is parsed, and a SOAP fault is raised as SoapException instead of
            ' returning.
            Dim results() As Object = Me.Invoke("SI_PointOfSaleTransactionCreateRequest_Sync_Out", New Object() {MT_SalesInbound_GPOS})
            Return CType(results(0),DT_SalesInbound_GPOS_Response)
        End Function
        
        '''<remarks/>
        Public Function BeginSI_PointOfSaleTransactionCreateRequest_Sync_Out(ByVal MT_SalesInbound_GPOS() As DT_SalesInbound_GPOSTransaction, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Non-blocking start of the same request. Any failure is held back until the matching
            ' End call.
            Return Me.BeginInvoke("SI_PointOfSaleTransactionCreateRequest_Sync_Out", New Object() {MT_SalesInbound_GPOS}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSI_PointOfSaleTransactionCreateRequest_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_SalesInbound_GPOS_Response
            ' Needs the IAsyncResult from Begin on this same instance. It waits if the call is
            ' still running and rethrows any failure.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),DT_SalesInbound_GPOS_Response)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SI_PointOfSaleTransactionCreateRequest_Sync_OutAsync(ByVal MT_SalesInbound_GPOS() As DT_SalesInbound_GPOSTransaction)
            Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutAsync(MT_SalesInbound_GPOS, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SI_PointOfSaleTransactionCreateRequest_Sync_OutAsync(ByVal MT_SalesInbound_GPOS() As DT_SalesInbound_GPOSTransaction, ByVal userState As Object)
            If (Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted Is Nothing) Then
                ' Creates the completion delegate on first use and reuses it for every later call.
                Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted = AddressOf Me.OnSI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted
            End If
            ' Returns immediately. Completion is posted through the synchronization context
            ' captured here, and userState is the token CancelAsync uses to find this call.
            Me.InvokeAsync("SI_PointOfSaleTransactionCreateRequest_Sync_Out", New Object() {MT_SalesInbound_GPOS}, Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted, userState)
        End Sub
        
        Private Sub OnSI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted(ByVal arg As Object)
            ' Checks the event's hidden backing field. With no handler attached, the result and
            ' any error are silently dropped.
            If (Not (Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the base class's Results, Error, Cancelled and UserState into typed args
                ' for handlers.
                RaiseEvent SI_PointOfSaleTransactionCreateRequest_Sync_OutCompleted(Me, New SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class, which cancels the pending event-based call started with
            ' this userState.
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
End Namespace
