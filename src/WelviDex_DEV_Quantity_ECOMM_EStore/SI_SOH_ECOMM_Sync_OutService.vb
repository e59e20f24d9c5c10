' Calls a remote stock-on-hand operation over SOAP through a SoapHttpClientProtocol subclass. It
' sends a time window, an operation and a site, and gets back a log-message array and a stock
' array. The call is exposed three ways: blocking, Begin/End, and event-based Async. All three
' pass the six values in the same order under the name of the method carrying the SOAP attribute.
' The event-based path keeps one callback delegate per instance and raises the completed event
' only when a handler is attached.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_DEV_Quantity_ECOMM_EStore
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_SOH_ECOMM_Sync_OutBinding", [Namespace]:="http://jalreto.com.my/SAP_I021/OMS/SOH_ECOMM/IB")>  _
    Public Class SI_SOH_ECOMM_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first Async call and reused for every later one. All event-based
        ''' completions on this instance therefore route through
        ''' OnSI_SOH_ECOMM_Sync_OutOperationCompleted.
        ''' </summary>
        Private SI_SOH_ECOMM_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        Public Sub New()
            MyBase.New
            ' Default endpoint, fixed at construction. To point elsewhere, assign Url on the
            ' instance before calling, since each call reads the current value.
            Me.Url = "http://sap-po.example:52000/XISOAPAdapter/MessageServlet?senderParty" & _
                "=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface=SI_SOH_ECOMM_Syn" & _
                "c_Out&interfaceNamespace=http%3A%2F%2Fjalreto.com.my%2FSAP_I021%2FOMS%2FSOH_"& _ 
                "ECOMM%2FIB"
        End Sub
        
        Public Event SI_SOH_ECOMM_Sync_OutCompleted As SI_SOH_ECOMM_Sync_OutCompletedEventHandler
        
        ''' <summary>
        ''' Wrapped, literal document style: the four inputs and the two arrays are written as
        ''' children of one request element, and the reply element carries both arrays back. Both
        ''' arrays are ByRef, so whatever the caller passes in is sent and then replaced by the
        ''' returned array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", RequestElementName:="ZOMS_STOCKONHAND_ECOMM", RequestNamespace:="urn:sap-com:document:sap:rfc:functions", ResponseElementName:="ZOMS_STOCKONHAND_ECOMM.Response", ResponseNamespace:="urn:sap-com:document:sap:rfc:functions", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub SI_SOH_ECOMM_Sync_Out(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal DELTATIMEFROM As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal DELTATIMETO As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal OPERATION As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal SITE As String, <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByRef LOG_MESSAGE() As BAPIRETURN, <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByRef STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM)
            ' The string must match this method's name so Invoke can find the SOAP attribute
            ' above. The object array must follow the parameter order exactly.
            Dim results() As Object = Me.Invoke("SI_SOH_ECOMM_Sync_Out", New Object() {DELTATIMEFROM, DELTATIMETO, OPERATION, SITE, LOG_MESSAGE, STOCKONHAND_ECOMM})
            ' Returned values come back in the order of the ByRef parameters: index 0 is
            ' LOG_MESSAGE and index 1 is STOCKONHAND_ECOMM.
            LOG_MESSAGE = CType(results(0),BAPIRETURN())
            STOCKONHAND_ECOMM = CType(results(1),ZOMS_S_STOCKONHAND_ECOMM())
        End Sub
        
        Public Function BeginSI_SOH_ECOMM_Sync_Out(ByVal DELTATIMEFROM As String, ByVal DELTATIMETO As String, ByVal OPERATION As String, ByVal SITE As String, ByVal LOG_MESSAGE() As BAPIRETURN, ByVal STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SI_SOH_ECOMM_Sync_Out", New Object() {DELTATIMEFROM, DELTATIMETO, OPERATION, SITE, LOG_MESSAGE, STOCKONHAND_ECOMM}, callback, asyncState)
        End Function
        
        Public Sub EndSI_SOH_ECOMM_Sync_Out(ByVal asyncResult As System.IAsyncResult, ByRef LOG_MESSAGE() As BAPIRETURN, ByRef STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM)
            ' Must receive the IAsyncResult returned by BeginSI_SOH_ECOMM_Sync_Out. A failed call
            ' surfaces here as an exception, not at Begin.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            LOG_MESSAGE = CType(results(0),BAPIRETURN())
            STOCKONHAND_ECOMM = CType(results(1),ZOMS_S_STOCKONHAND_ECOMM())
        End Sub
        
        Public Overloads Sub SI_SOH_ECOMM_Sync_OutAsync(ByVal DELTATIMEFROM As String, ByVal DELTATIMETO As String, ByVal OPERATION As String, ByVal SITE As String, ByVal LOG_MESSAGE() As BAPIRETURN, ByVal STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM)
            Me.SI_SOH_ECOMM_Sync_OutAsync(DELTATIMEFROM, DELTATIMETO, OPERATION, SITE, LOG_MESSAGE, STOCKONHAND_ECOMM, Nothing)
        End Sub
        
        Public Overloads Sub SI_SOH_ECOMM_Sync_OutAsync(ByVal DELTATIMEFROM As String, ByVal DELTATIMETO As String, ByVal OPERATION As String, ByVal SITE As String, ByVal LOG_MESSAGE() As BAPIRETURN, ByVal STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM, ByVal userState As Object)
            ' Lazily creates the shared completion delegate once. Later calls reuse it instead of
            ' allocating a new one.
            If (Me.SI_SOH_ECOMM_Sync_OutOperationCompleted Is Nothing) Then
                Me.SI_SOH_ECOMM_Sync_OutOperationCompleted = AddressOf Me.OnSI_SOH_ECOMM_Sync_OutOperationCompleted
            End If
            Me.InvokeAsync("SI_SOH_ECOMM_Sync_Out", New Object() {DELTATIMEFROM, DELTATIMETO, OPERATION, SITE, LOG_MESSAGE, STOCKONHAND_ECOMM}, Me.SI_SOH_ECOMM_Sync_OutOperationCompleted, userState)
        End Sub
        
        Private Sub OnSI_SOH_ECOMM_Sync_OutOperationCompleted(ByVal arg As Object)
            ' Checks the event's hidden backing field, so no args object is built when no handler
            ' is attached. The results array is handed over as returned, unparsed.
            If (Not (Me.SI_SOH_ECOMM_Sync_OutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SI_SOH_ECOMM_Sync_OutCompleted(Me, New SI_SOH_ECOMM_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class. Only a pending Async call started with the same userState is
        ''' cancelled, and its handler then sees Cancelled set.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
End Namespace
