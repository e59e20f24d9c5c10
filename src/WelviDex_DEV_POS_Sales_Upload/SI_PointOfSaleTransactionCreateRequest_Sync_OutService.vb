Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_DEV_POS_Sales_Upload
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_PointOfSaleTransactionCreateRequest_Sync_OutBinding", [Namespace]:="http://retailer.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Partial Public Class SI_PointOfSaleTransactionCreateRequest_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Shared by every asynchronous call on this instance; InvokeAsync calls it when a request
        ''' finishes, and it forwards to
        ''' OnSI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted.
        ''' </summary>
        Private SI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        '''<remarks/>
        Public Sub New()
            ' The base constructor runs first, so the Url set next replaces its default and holds
            ' until a caller changes it.
            MyBase.New
            ' Default endpoint, which can be set again before calling. interfaceNamespace is the
            ' percent-encoded binding namespace, so the two must change together.
            Me.Url = "http://sappodev.retailer.example:50000/XISOAPAdapter/MessageServlet?sen"& _
                "derParty=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface=SI_Poi"& _
                "ntOfSaleTransactionCreateRequest_Sync_Out&interfaceNamespace=http%3A%2F%2Fretail"& _
                "er.example%2FCAR_I001%2FSOP%2FSales_Payment_Inbound%2FIB"
        End Sub
        
        '''<remarks/>
        Public Event SI_PointOfSaleTransactionCreateRequest_Sync_OutCompleted As SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function SI_PointOfSaleTransactionCreateRequest_Sync_Out(<System.Xml.Serialization.XmlArrayAttribute([Namespace]:="http://retailer.example/CAR_I001/SOP/Sales_Payment_Inbound/IB"),  _
                    System.Xml.Serialization.XmlArrayItemAttribute("Transaction", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByVal MT_SalesInbound_GPOS() As DT_SalesInbound_GPOSTransaction) As <System.Xml.Serialization.XmlElementAttribute("MT_SalesInbound_GPOS_Response", [Namespace]:="http://retailer.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")> DT_SalesInbound_GPOS_Response
            ' Blocks until the reply arrives or Timeout expires. The array becomes the message
            ' root, with Nothing entries skipped, and a SOAP fault is thrown here.
            Dim results() As Object = Me.Invoke("SI_PointOfSaleTransactionCreateRequest_Sync_Out", New Object() {MT_SalesInbound_GPOS})
            ' Element 0 is the deserialized MT_SalesInbound_GPOS_Response element.
            Return CType(results(0),DT_SalesInbound_GPOS_Response)
        End Function
        
        '''<remarks/>
        Public Function BeginSI_PointOfSaleTransactionCreateRequest_Sync_Out(ByVal MT_SalesInbound_GPOS() As DT_SalesInbound_GPOSTransaction, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Returns at once; the caller must pass the returned IAsyncResult to
            ' EndSI_PointOfSaleTransactionCreateRequest_Sync_Out to get the reply or the error.
            ' The method name string must match the synchronous method, whose attributes define
            ' the SOAP message.
            Return Me.BeginInvoke("SI_PointOfSaleTransactionCreateRequest_Sync_Out", New Object() {MT_SalesInbound_GPOS}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSI_PointOfSaleTransactionCreateRequest_Sync_Out(ByVal asyncResult As System.IAsyncResult) As DT_SalesInbound_GPOS_Response
            ' Needs the IAsyncResult from the matching Begin call and rethrows any error from it.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The same cast as the synchronous path: element 0 is the response element.
            Return CType(results(0),DT_SalesInbound_GPOS_Response)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SI_PointOfSaleTransactionCreateRequest_Sync_OutAsync(ByVal MT_SalesInbound_GPOS() As DT_SalesInbound_GPOSTransaction)
            ' Passes no user state, so the completed event's UserState is Nothing and this call
            ' cannot be singled out by state when cancelling.
            Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutAsync(MT_SalesInbound_GPOS, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SI_PointOfSaleTransactionCreateRequest_Sync_OutAsync(ByVal MT_SalesInbound_GPOS() As DT_SalesInbound_GPOSTransaction, ByVal userState As Object)
            If (Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted Is Nothing) Then
                ' Created once per instance on the first asynchronous call and reused afterwards.
                Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted = AddressOf Me.OnSI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted
            End If
            ' Completion is raised on the synchronization context captured here.
            Me.InvokeAsync("SI_PointOfSaleTransactionCreateRequest_Sync_Out", New Object() {MT_SalesInbound_GPOS}, Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs on the captured context; arg is the InvokeCompletedEventArgs the base class builds
        ''' when the request ends.
        ''' </summary>
        Private Sub OnSI_PointOfSaleTransactionCreateRequest_Sync_OutOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the result and any error are dropped.
            If (Not (Me.SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEvent) Is Nothing) Then
                ' The cast is needed because SendOrPostCallback hands over the argument as Object.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results are passed on unchanged along with Error, Cancelled and UserState, so
                ' handlers can tell a failed or cancelled call from a successful one.
                RaiseEvent SI_PointOfSaleTransactionCreateRequest_Sync_OutCompleted(Me, New SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Shadows hides the base method but only forwards to it; the userState must be the
            ' same object given to the two-argument Async overload for that call to be cancelled.
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
End Namespace
