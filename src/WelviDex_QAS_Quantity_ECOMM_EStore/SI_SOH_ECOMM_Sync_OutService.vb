' Client for a remote SOAP operation over HTTP. Each call sends two delta-time values, an
' operation string and a site string, and receives an array of log messages and an array of result
' rows. The same operation is offered in three forms: a blocking method, a Begin/End pair, and
' event-based Async methods that raise SI_SOH_ECOMM_Sync_OutCompleted. Every form sends the same
' six-value parameter array in the same order, and both reply arrays are read back by position,
' with log messages first.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


Namespace WelviDex_QAS_Quantity_ECOMM_EStore
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_SOH_ECOMM_Sync_OutBinding", [Namespace]:="http://retailgroup.example/SAP_I021/OMS/SOH_ECOMM/IB")>  _
    Public Class SI_SOH_ECOMM_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback delegate for the event-based call. It is created on first use and then reused
        ''' for every later call.
        ''' </summary>
        Private SI_SOH_ECOMM_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The default endpoint is fixed here. Url is a public property of the base class, so
            ' callers can point the same client at another host before making a call.
            Me.Url = "http://poqas.retailgroup.example:52000/XISOAPAdapter/MessageServlet?s"& _
                "enderParty=&senderService=BC_CPRMS&receiverParty=&receiverService=&interface=SI_"& _
                "SOH_ECOMM_Sync_Out&interfaceNamespace=http%3A%2F%2Fretailgroup.example%2FSAP_I02"& _
                "1%2FOMS%2FSOH_ECOMM%2FIB"
        End Sub
        
        '''<remarks/>
        Public Event SI_SOH_ECOMM_Sync_OutCompleted As SI_SOH_ECOMM_Sync_OutCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", RequestElementName:="ZOMS_STOCKONHAND_ECOMM", RequestNamespace:="urn:sap-com:document:sap:rfc:functions", ResponseElementName:="ZOMS_STOCKONHAND_ECOMM.Response", ResponseNamespace:="urn:sap-com:document:sap:rfc:functions", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub SI_SOH_ECOMM_Sync_Out(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal DELTATIMEFROM As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal DELTATIMETO As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal OPERATION As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal SITE As String, <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByRef LOG_MESSAGE() As BAPIRETURN, <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByRef STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM)
            ' Invoke finds this method by its name string and reads its SOAP attributes, so the
            ' string must match the method name. Both ByRef arrays are sent in the request as
            ' well.
            Dim results() As Object = Me.Invoke("SI_SOH_ECOMM_Sync_Out", New Object() {DELTATIMEFROM, DELTATIMETO, OPERATION, SITE, LOG_MESSAGE, STOCKONHAND_ECOMM})
            ' Results come back in the order of the ByRef parameters: index 0 holds the log
            ' messages and index 1 holds the result rows.
            LOG_MESSAGE = CType(results(0),BAPIRETURN())
            STOCKONHAND_ECOMM = CType(results(1),ZOMS_S_STOCKONHAND_ECOMM())
        End Sub
        
        '''<remarks/>
        Public Function BeginSI_SOH_ECOMM_Sync_Out(ByVal DELTATIMEFROM As String, ByVal DELTATIMETO As String, ByVal OPERATION As String, ByVal SITE As String, ByVal LOG_MESSAGE() As BAPIRETURN, ByVal STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the call without blocking. The returned IAsyncResult must be passed to
            ' EndSI_SOH_ECOMM_Sync_Out to get the reply arrays or the error.
            Return Me.BeginInvoke("SI_SOH_ECOMM_Sync_Out", New Object() {DELTATIMEFROM, DELTATIMETO, OPERATION, SITE, LOG_MESSAGE, STOCKONHAND_ECOMM}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Sub EndSI_SOH_ECOMM_Sync_Out(ByVal asyncResult As System.IAsyncResult, ByRef LOG_MESSAGE() As BAPIRETURN, ByRef STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM)
            ' EndInvoke waits for the call to finish and rethrows any SOAP or transport error, so
            ' a failure surfaces here rather than in the Begin method.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            LOG_MESSAGE = CType(results(0),BAPIRETURN())
            STOCKONHAND_ECOMM = CType(results(1),ZOMS_S_STOCKONHAND_ECOMM())
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SI_SOH_ECOMM_Sync_OutAsync(ByVal DELTATIMEFROM As String, ByVal DELTATIMETO As String, ByVal OPERATION As String, ByVal SITE As String, ByVal LOG_MESSAGE() As BAPIRETURN, ByVal STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM)
            Me.SI_SOH_ECOMM_Sync_OutAsync(DELTATIMEFROM, DELTATIMETO, OPERATION, SITE, LOG_MESSAGE, STOCKONHAND_ECOMM, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SI_SOH_ECOMM_Sync_OutAsync(ByVal DELTATIMEFROM As String, ByVal DELTATIMETO As String, ByVal OPERATION As String, ByVal SITE As String, ByVal LOG_MESSAGE() As BAPIRETURN, ByVal STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM, ByVal userState As Object)
            If (Me.SI_SOH_ECOMM_Sync_OutOperationCompleted Is Nothing) Then
                ' The delegate is created lazily, only once per client instance.
                Me.SI_SOH_ECOMM_Sync_OutOperationCompleted = AddressOf Me.OnSI_SOH_ECOMM_Sync_OutOperationCompleted
            End If
            ' The base class runs the call and posts completion through the delegate on the
            ' synchronization context captured when the call started.
            Me.InvokeAsync("SI_SOH_ECOMM_Sync_Out", New Object() {DELTATIMEFROM, DELTATIMETO, OPERATION, SITE, LOG_MESSAGE, STOCKONHAND_ECOMM}, Me.SI_SOH_ECOMM_Sync_OutOperationCompleted, userState)
        End Sub
        
        Private Sub OnSI_SOH_ECOMM_Sync_OutOperationCompleted(ByVal arg As Object)
            ' When no handler is attached, the results are dropped, so a handler must be
            ' subscribed before the call finishes.
            If (Not (Me.SI_SOH_ECOMM_Sync_OutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the raw results, error, cancelled flag and user state on unchanged to the
                ' event arguments.
                RaiseEvent SI_SOH_ECOMM_Sync_OutCompleted(Me, New SI_SOH_ECOMM_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Only forwards to the base class, which cancels the pending call registered under
            ' this userState.
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
End Namespace
