' Calls the SI_SOH_ECOMM_Sync_Out SOAP operation and defines the records it returns. The client
' exposes the one operation three ways: a blocking call, a Begin/End pair, and an event-based
' Async method. The Async method's completion is routed through a callback created once into the
' SI_SOH_ECOMM_Sync_OutCompleted event. Every form sends the same six values in the same order,
' and the returned LOG_MESSAGE and STOCKONHAND_ECOMM arrays are unpacked from fixed result slots.
' Returned rows pair a decimal QUANTITY with a flag recording whether that element was present.
Namespace WelviDex_PROD_Quantity_ECOMM_EStore
    
    ''' <summary>
    ''' The SOAP action and the request and response element names come from the SoapDocumentMethod
    ''' attribute on the blocking method. The Begin and Async forms reuse it because they pass the
    ''' same method name to the base protocol.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SI_SOH_ECOMM_Sync_OutBinding", [Namespace]:="http://retailer.example/SAP_I021/OMS/SOH_ECOMM/IB")>  _
    Public Class SI_SOH_ECOMM_Sync_OutService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first Async call and reused afterwards; it points at
        ''' OnSI_SOH_ECOMM_Sync_OutOperationCompleted.
        ''' </summary>
        Private SI_SOH_ECOMM_Sync_OutOperationCompleted As System.Threading.SendOrPostCallback
        
        Public Sub New()
            MyBase.New
            ' Sets the default endpoint. Assign Url after construction to target another host; the
            ' query string names the sender service, the interface and its URL-encoded namespace.
            Me.Url = "http://sappo.retailer.example:50000/XISOAPAdapter/MessageServlet?senderParty="& _ 
                "&senderService=BC_CPRMS&receiverParty=&receiverService=&interface=SI_SOH_ECOMM_Sy"& _ 
                "nc_Out&interfaceNamespace=http%3A%2F%2Fretailer.example%2FSAP_I021%2FOMS%2FSO"& _ 
                "H_ECOMM%2FIB"
        End Sub
        
        ''' <summary>
        ''' Raised once per SI_SOH_ECOMM_Sync_OutAsync call, on the synchronization context captured
        ''' when that call started.
        ''' </summary>
        Public Event SI_SOH_ECOMM_Sync_OutCompleted As SI_SOH_ECOMM_Sync_OutCompletedEventHandler
        
        ''' <summary>
        ''' Wrapped, literal document style: the four strings and two arrays are written as children
        ''' of a ZOMS_STOCKONHAND_ECOMM request element, and the reply is read from
        ''' ZOMS_STOCKONHAND_ECOMM.Response.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://sap.com/xi/WebService/soap1.1", RequestElementName:="ZOMS_STOCKONHAND_ECOMM", RequestNamespace:="urn:sap-com:document:sap:rfc:functions", ResponseElementName:="ZOMS_STOCKONHAND_ECOMM.Response", ResponseNamespace:="urn:sap-com:document:sap:rfc:functions", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub SI_SOH_ECOMM_Sync_Out(<System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal DELTATIMEFROM As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal DELTATIMETO As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal OPERATION As String, <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)> ByVal SITE As String, <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByRef LOG_MESSAGE() As BAPIRETURN, <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified), System.Xml.Serialization.XmlArrayItemAttribute("item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)> ByRef STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM)
            ' Invoke blocks until the reply arrives and throws on a SOAP fault or transport error.
            ' The two arrays passed in are serialized into the request too, so Nothing omits them.
            Dim results() As Object = Me.Invoke("SI_SOH_ECOMM_Sync_Out", New Object() {DELTATIMEFROM, DELTATIMETO, OPERATION, SITE, LOG_MESSAGE, STOCKONHAND_ECOMM})
            ' Results hold only the ByRef values, in declaration order, so index 0 is LOG_MESSAGE
            ' and index 1 is STOCKONHAND_ECOMM. The caller's variables are overwritten, and either
            ' one becomes Nothing if the reply omits that element.
            LOG_MESSAGE = CType(results(0),BAPIRETURN())
            STOCKONHAND_ECOMM = CType(results(1),ZOMS_S_STOCKONHAND_ECOMM())
        End Sub
        
        ''' <summary>
        ''' Starts the call without blocking. The arrays are ByVal here because their returned
        ''' values only become available from EndSI_SOH_ECOMM_Sync_Out.
        ''' </summary>
        Public Function BeginSI_SOH_ECOMM_Sync_Out(ByVal DELTATIMEFROM As String, ByVal DELTATIMETO As String, ByVal OPERATION As String, ByVal SITE As String, ByVal LOG_MESSAGE() As BAPIRETURN, ByVal STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("SI_SOH_ECOMM_Sync_Out", New Object() {DELTATIMEFROM, DELTATIMETO, OPERATION, SITE, LOG_MESSAGE, STOCKONHAND_ECOMM}, callback, asyncState)
        End Function
        
        Public Sub EndSI_SOH_ECOMM_Sync_Out(ByVal asyncResult As System.IAsyncResult, ByRef LOG_MESSAGE() As BAPIRETURN, ByRef STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM)
            ' EndInvoke waits for completion if needed and rethrows any failure from the call,
            ' then unpacks the same two slots as the blocking form.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            LOG_MESSAGE = CType(results(0),BAPIRETURN())
            STOCKONHAND_ECOMM = CType(results(1),ZOMS_S_STOCKONHAND_ECOMM())
        End Sub
        
        Public Overloads Sub SI_SOH_ECOMM_Sync_OutAsync(ByVal DELTATIMEFROM As String, ByVal DELTATIMETO As String, ByVal OPERATION As String, ByVal SITE As String, ByVal LOG_MESSAGE() As BAPIRETURN, ByVal STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM)
            ' Passes Nothing as user state, so completions of calls started this way cannot be
            ' told apart by UserState.
            Me.SI_SOH_ECOMM_Sync_OutAsync(DELTATIMEFROM, DELTATIMETO, OPERATION, SITE, LOG_MESSAGE, STOCKONHAND_ECOMM, Nothing)
        End Sub
        
        Public Overloads Sub SI_SOH_ECOMM_Sync_OutAsync(ByVal DELTATIMEFROM As String, ByVal DELTATIMETO As String, ByVal OPERATION As String, ByVal SITE As String, ByVal LOG_MESSAGE() As BAPIRETURN, ByVal STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM, ByVal userState As Object)
            If (Me.SI_SOH_ECOMM_Sync_OutOperationCompleted Is Nothing) Then
                Me.SI_SOH_ECOMM_Sync_OutOperationCompleted = AddressOf Me.OnSI_SOH_ECOMM_Sync_OutOperationCompleted
            End If
            ' userState identifies this call to CancelAsync and comes back as UserState in the
            ' event arguments.
            Me.InvokeAsync("SI_SOH_ECOMM_Sync_Out", New Object() {DELTATIMEFROM, DELTATIMETO, OPERATION, SITE, LOG_MESSAGE, STOCKONHAND_ECOMM}, Me.SI_SOH_ECOMM_Sync_OutOperationCompleted, userState)
        End Sub
        
        Private Sub OnSI_SOH_ECOMM_Sync_OutOperationCompleted(ByVal arg As Object)
            ' If no handler is attached, the completion is discarded, including any error it
            ' carries.
            If (Not (Me.SI_SOH_ECOMM_Sync_OutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event arguments wrap Results, Error, Cancelled and UserState from the base
                ' protocol's completion record.
                RaiseEvent SI_SOH_ECOMM_Sync_OutCompleted(Me, New SI_SOH_ECOMM_Sync_OutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows re-exposes the base CancelAsync. Pass the same userState object that was given
        ''' to the Async call in order to cancel that call.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
    End Class
    
    ''' <summary>
    ''' A record in the returned LOG_MESSAGE array. Its nine fields are strings passed through
    ''' unchanged, and none is required by this class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:rfc:functions")>  _
    Public Class BAPIRETURN
        
        Private tYPEField As String
        
        Private cODEField As String
        
        Private mESSAGEField As String
        
        Private lOG_NOField As String
        
        Private lOG_MSG_NOField As String
        
        Private mESSAGE_V1Field As String
        
        Private mESSAGE_V2Field As String
        
        Private mESSAGE_V3Field As String
        
        Private mESSAGE_V4Field As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TYPE() As String
            Get
                Return Me.tYPEField
            End Get
            Set
                Me.tYPEField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CODE() As String
            Get
                Return Me.cODEField
            End Get
            Set
                Me.cODEField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MESSAGE() As String
            Get
                Return Me.mESSAGEField
            End Get
            Set
                Me.mESSAGEField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LOG_NO() As String
            Get
                Return Me.lOG_NOField
            End Get
            Set
                Me.lOG_NOField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LOG_MSG_NO() As String
            Get
                Return Me.lOG_MSG_NOField
            End Get
            Set
                Me.lOG_MSG_NOField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MESSAGE_V1() As String
            Get
                Return Me.mESSAGE_V1Field
            End Get
            Set
                Me.mESSAGE_V1Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MESSAGE_V2() As String
            Get
                Return Me.mESSAGE_V2Field
            End Get
            Set
                Me.mESSAGE_V2Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MESSAGE_V3() As String
            Get
                Return Me.mESSAGE_V3Field
            End Get
            Set
                Me.mESSAGE_V3Field = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MESSAGE_V4() As String
            Get
                Return Me.mESSAGE_V4Field
            End Get
            Set
                Me.mESSAGE_V4Field = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One row of the STOCKONHAND_ECOMM array. QUANTITY is a Decimal, which cannot be Nothing, so
    ''' its presence in the XML is tracked separately by QUANTITYSpecified.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:rfc:functions")>  _
    Public Class ZOMS_S_STOCKONHAND_ECOMM
        
        Private aRTICLECODE_EXTField As String
        
        Private aRTICLECODEField As String
        
        Private uOMField As String
        
        ''' <summary>
        ''' Reads as 0 when the element is absent, so 0 alone does not show what the reply held. A
        ''' row with no QUANTITY element reads as 0 with QUANTITYSpecified False, while a row
        ''' containing 0 reads as 0 with QUANTITYSpecified True.
        ''' </summary>
        Private qUANTITYField As Decimal
        
        Private qUANTITYFieldSpecified As Boolean
        
        Private mMSTAField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ARTICLECODE_EXT() As String
            Get
                Return Me.aRTICLECODE_EXTField
            End Get
            Set
                Me.aRTICLECODE_EXTField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ARTICLECODE() As String
            Get
                Return Me.aRTICLECODEField
            End Get
            Set
                Me.aRTICLECODEField = value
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
        Public Property QUANTITY() As Decimal
            Get
                Return Me.qUANTITYField
            End Get
            Set
                Me.qUANTITYField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Follows XmlSerializer's Specified convention, and XmlIgnore keeps the flag itself out of
        ''' the XML. On reading, it is set True when a QUANTITY element is present; on writing,
        ''' QUANTITY is emitted only while the flag is True, so a caller building a row must set it.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property QUANTITYSpecified() As Boolean
            Get
                Return Me.qUANTITYFieldSpecified
            End Get
            Set
                Me.qUANTITYFieldSpecified = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MMSTA() As String
            Get
                Return Me.mMSTAField
            End Get
            Set
                Me.mMSTAField = value
            End Set
        End Property
    End Class
    
End Namespace
