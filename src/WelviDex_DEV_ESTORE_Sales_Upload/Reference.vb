Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_DEV_ESTORE_Sales_Upload
    
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Partial Public Class DT_ECOMM_ORDERRECORDItem
        
        ''' <summary>
        ''' Every field of an order line is a string, amounts and quantities included. The caller
        ''' chooses the number and decimal format, and nothing here checks or converts the values.
        ''' </summary>
        Private itemNoField As String
        
        ''' <summary>
        ''' Like every field here, this holds only what the matching property was last given; the
        ''' serializer reads and writes the public properties, so these fields carry no XML
        ''' attributes of their own.
        ''' </summary>
        Private articleCodeField As String
        
        Private uOMField As String
        
        ''' <summary>
        ''' The value is kept as text, so "2", "2.000" and "2,0" all go out exactly as supplied.
        ''' </summary>
        Private quantityField As String
        
        Private siteField As String
        
        ''' <summary>
        ''' This total and the after-discount total are stored separately; nothing here derives one
        ''' from the other or checks that they agree.
        ''' </summary>
        Private totalBeforeDiscountField As String
        
        Private totalAfterDiscountField As String
        
        ''' <summary>
        ''' The tax amount is independent of both totals; no code here computes it from them or from
        ''' the tax code.
        ''' </summary>
        Private taxAmountField As String
        
        Private taxCodeField As String
        
        ''' <summary>
        ''' Stays Nothing until set, and a Nothing value means the element is left out of the
        ''' request.
        ''' </summary>
        Private cancelReasonField As String
        
        ''' <summary>
        ''' Like the totals, the voucher amount is free text and is not checked against any other
        ''' line value.
        ''' </summary>
        Private voucherAmountField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ItemNo() As String
            Get
                ' No element name is given, so the property name becomes the XML element name.
                ' Renaming ItemNo or any sibling property changes the wire format the server sees.
                Return Me.itemNoField
            End Get
            Set
                ' A value of Nothing leaves the element out of the XML entirely, which is not the
                ' same as sending it empty.
                Me.itemNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ArticleCode() As String
            Get
                ' Form Unqualified means the child element carries no namespace, even though the
                ' enclosing type is in the order namespace; the receiver must expect unqualified
                ' names.
                Return Me.articleCodeField
            End Get
            Set
                ' The value is stored as given, with no trimming, padding or length check before
                ' it is serialized.
                Me.articleCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property UOM() As String
            Get
                ' The element goes out as "UOM" with this exact case.
                Return Me.uOMField
            End Get
            Set
                ' Any string is accepted; nothing here checks it against a list of units.
                Me.uOMField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Quantity() As String
            Get
                ' On the way out the getter returns the stored text, so the serializer writes
                ' whatever format the caller chose.
                Return Me.quantityField
            End Get
            Set
                ' An empty string still produces an empty element, unlike Nothing.
                Me.quantityField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Site() As String
            Get
                ' Same pattern as the other properties: the property name is the element name and
                ' the stored string is returned unchanged.
                Return Me.siteField
            End Get
            Set
                Me.siteField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TotalBeforeDiscount() As String
            Get
                ' Returned unchanged, so any rounding must be done by the caller before
                ' assignment.
                Return Me.totalBeforeDiscountField
            End Get
            Set
                Me.totalBeforeDiscountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TotalAfterDiscount() As String
            Get
                ' Nothing recomputes this when TotalBeforeDiscount or VoucherAmount change; each
                ' is set on its own.
                Return Me.totalAfterDiscountField
            End Get
            Set
                Me.totalAfterDiscountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TaxAmount() As String
            Get
                ' The serializer writes this text verbatim into the TaxAmount element.
                Return Me.taxAmountField
            End Get
            Set
                Me.taxAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TaxCode() As String
            Get
                ' Any string is accepted; nothing here checks it against a list of codes.
                Return Me.taxCodeField
            End Get
            Set
                Me.taxCodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CancelReason() As String
            Get
                ' This and VoucherAmount are ordinary optional elements; a line with neither set
                ' carries neither element.
                Return Me.cancelReasonField
            End Get
            Set
                Me.cancelReasonField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property VoucherAmount() As String
            Get
                ' The stored text is returned as set; Nothing leaves the element out.
                Return Me.voucherAmountField
            End Get
            Set
                Me.voucherAmountField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Partial Public Class DT_ECOMM_ORDER_RESPONSERecord
        
        ''' <summary>
        ''' Reply record, read exactly as the server sends it. The lowercase property names are the
        ''' XML element names, and XML names are case-sensitive, so keep their spelling and case.
        ''' </summary>
        Private msgNoField As String
        
        ''' <summary>
        ''' When the reply omits an element, its field stays Nothing after deserialization; callers
        ''' must check for Nothing before using any of these values.
        ''' </summary>
        Private msgTyField As String
        
        Private msgIdField As String
        
        ''' <summary>
        ''' The message text and the four messageV values are stored separately; nothing here
        ''' inserts the V values into the message.
        ''' </summary>
        Private messageField As String
        
        Private messageV1Field As String
        
        Private messageV2Field As String
        
        Private messageV3Field As String
        
        Private messageV4Field As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property msgNo() As String
            Get
                ' The value is text, whatever it looks like in the reply; nothing converts it to a
                ' number.
                Return Me.msgNoField
            End Get
            Set
                Me.msgNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property msgTy() As String
            Get
                ' Returned as received; nothing here interprets or groups the values.
                Return Me.msgTyField
            End Get
            Set
                Me.msgTyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property msgId() As String
            Get
                ' Returns Nothing when the reply had no msgId element.
                Return Me.msgIdField
            End Get
            Set
                Me.msgIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property message() As String
            Get
                ' The text is returned exactly as deserialized, with no trimming or formatting.
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property messageV1() As String
            Get
                ' messageV1 through messageV4 are independent elements; any of them may be Nothing
                ' while the others are set.
                Return Me.messageV1Field
            End Get
            Set
                Me.messageV1Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property messageV2() As String
            Get
                ' Read-only in practice: the serializer fills it from the reply, and callers only
                ' read it.
                Return Me.messageV2Field
            End Get
            Set
                Me.messageV2Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property messageV3() As String
            Get
                ' Same as the other messageV properties: the text as received, or Nothing when
                ' absent.
                Return Me.messageV3Field
            End Get
            Set
                Me.messageV3Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property messageV4() As String
            Get
                ' The last of the four message variables; a reply may hold fewer than four.
                Return Me.messageV4Field
            End Get
            Set
                Me.messageV4Field = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class SI_ECOMM_ORDER_SYNC_OUTCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw results from the finished call. Element 0 holds the return value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly creates these arguments when an asynchronous call
        ''' completes.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the exception, cancel flag and user state; its Error, Cancelled
            ' and UserState properties expose them, and RaiseExceptionIfNecessary reads them in
            ' Result.
            MyBase.New(exception, cancelled, userState)
            ' The array reference is stored as given, and Result reads element 0 again on every
            ' access.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DT_ECOMM_ORDER_RESPONSERecord()
            Get
                ' Throws instead of returning when the call failed or was cancelled. Check Error
                ' and Cancelled first if a failure should not throw.
                Me.RaiseExceptionIfNecessary
                ' The cast fails at run time unless element 0 is an array of reply records.
                Return CType(Me.results(0),DT_ECOMM_ORDER_RESPONSERecord())
            End Get
        End Property
    End Class
    
End Namespace
