Option Strict Off
Option Explicit On

Namespace WelviDex_QAS_ESTORE_Sales_Upload
    
    ''' <summary>
    ''' One line of an online-store order record. Every value is a string, so quantities and amounts
    ''' go out exactly as set, with no number formatting or range check. Callers must format them as
    ''' the gateway expects.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDERRECORDItem

        ''' <summary>
        ''' A property left as Nothing is left out of the XML entirely rather than sent as an empty
        ''' element.
        ''' </summary>
        Private itemNoField As String

        ''' <summary>
        ''' ArticleCode, like every property in this type, is written as an element without a
        ''' namespace prefix because its form is Unqualified, even though the type itself sits in
        ''' the retailer namespace.
        ''' </summary>
        Private articleCodeField As String

        ''' <summary>
        ''' UOM keeps the text exactly as stored; no lookup, trimming or case change happens here,
        ''' so the receiving side sees whatever the caller assigned.
        ''' </summary>
        Private uOMField As String

        ''' <summary>
        ''' Quantity is held as text, so zero, negative or non-numeric values pass through
        ''' unchanged.
        ''' </summary>
        Private quantityField As String

        ''' <summary>
        ''' Site and Sloc are independent strings; nothing in this class ties a storage location to
        ''' the site it belongs to, so a mismatched pair is serialized as given.
        ''' </summary>
        Private siteField As String

        ''' <summary>
        ''' No relation between the before-discount, after-discount, tax and voucher totals is
        ''' checked here. Keeping them consistent is the caller's job.
        ''' </summary>
        Private totalBeforeDiscountField As String

        Private totalAfterDiscountField As String

        ''' <summary>
        ''' TaxAmount and TaxCode travel as separate elements; an amount set without a code, or the
        ''' reverse, is sent as is, with the unset one simply absent.
        ''' </summary>
        Private taxAmountField As String

        Private taxCodeField As String

        ''' <summary>
        ''' Nothing here links CancelReason to Quantity or the totals; a cancelled line is marked
        ''' only by whatever the caller puts in this element.
        ''' </summary>
        Private cancelReasonField As String

        ''' <summary>
        ''' VoucherAmount is plain text like the totals, so the decimal separator and the number of
        ''' decimals come entirely from the caller; "12.50" and "12.5" go out as two different
        ''' strings.
        ''' </summary>
        Private voucherAmountField As String

        ''' <summary>
        ''' BbyId and BbyAmount are stored separately; setting one neither requires nor changes the
        ''' other.
        ''' </summary>
        Private bbyIdField As String

        Private bbyAmountField As String

        ''' <summary>
        ''' Sloc is the last field and its property is declared last; XmlSerializer normally writes
        ''' elements in member declaration order, so moving properties around can change the element
        ''' order the receiver sees.
        ''' </summary>
        Private slocField As String

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ItemNo() As String
            Get
                ' No ElementName is given, so the element takes the property's own name; ItemNo
                ' must keep this exact spelling and case, or a different element name would be
                ' emitted.
                Return Me.itemNoField
            End Get
            Set(ByVal value As String)
                ' The setter accepts any string, including Nothing, and performs no validation or
                ' change notification; the same holds for every setter in this type.
                Me.itemNoField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ArticleCode() As String
            Get
                Return Me.articleCodeField
            End Get
            Set(ByVal value As String)
                Me.articleCodeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property UOM() As String
            Get
                Return Me.uOMField
            End Get
            Set(ByVal value As String)
                Me.uOMField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Quantity() As String
            Get
                Return Me.quantityField
            End Get
            Set(ByVal value As String)
                ' The text is stored unchanged, so "2" and "2.000" reach the gateway exactly as
                ' written.
                Me.quantityField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Site() As String
            Get
                Return Me.siteField
            End Get
            Set(ByVal value As String)
                Me.siteField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TotalBeforeDiscount() As String
            Get
                Return Me.totalBeforeDiscountField
            End Get
            Set(ByVal value As String)
                ' The stored amount is not compared with TotalAfterDiscount, TaxAmount or
                ' VoucherAmount at any point.
                Me.totalBeforeDiscountField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TotalAfterDiscount() As String
            Get
                Return Me.totalAfterDiscountField
            End Get
            Set(ByVal value As String)
                Me.totalAfterDiscountField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TaxAmount() As String
            Get
                Return Me.taxAmountField
            End Get
            Set(ByVal value As String)
                Me.taxAmountField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TaxCode() As String
            Get
                Return Me.taxCodeField
            End Get
            Set(ByVal value As String)
                Me.taxCodeField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CancelReason() As String
            Get
                Return Me.cancelReasonField
            End Get
            Set(ByVal value As String)
                Me.cancelReasonField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property VoucherAmount() As String
            Get
                Return Me.voucherAmountField
            End Get
            Set(ByVal value As String)
                Me.voucherAmountField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BbyId() As String
            Get
                Return Me.bbyIdField
            End Get
            Set
                ' This setter has no parameter list and uses Visual Basic's implicit value
                ' parameter, which behaves the same as the explicit ByVal value As String form
                ' used above.
                Me.bbyIdField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BbyAmount() As String
            Get
                Return Me.bbyAmountField
            End Get
            Set
                Me.bbyAmountField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Sloc() As String
            Get
                Return Me.slocField
            End Get
            Set
                ' Like BbyId and BbyAmount, this setter relies on the implicit value parameter.
                Me.slocField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/SAP_I019/OMS/ECOMM_ORDER/IB")>  _
    Public Class DT_ECOMM_ORDER_RESPONSERecord

        ''' <summary>
        ''' One message entry returned for an order upload. Type, number, id, text and the four
        ''' variables stay strings, and this class reads none of them.
        ''' </summary>
        Private msgNoField As String

        ''' <summary>
        ''' msgTy holds whatever text the service returns; callers that decide between success and
        ''' error must compare it themselves, because no property here interprets it.
        ''' </summary>
        Private msgTyField As String

        Private msgIdField As String

        ''' <summary>
        ''' This class never combines message with messageV1 to messageV4; any substitution of the
        ''' variable parts into the text has to be done by the caller.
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
                ' The lowercase property names are the element names read during deserialization,
                ' because no ElementName is set; renaming a property would leave its value Nothing
                ' after reading a response.
                Return Me.msgNoField
            End Get
            Set(ByVal value As String)
                Me.msgNoField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property msgTy() As String
            Get
                Return Me.msgTyField
            End Get
            Set(ByVal value As String)
                ' An element missing from the response leaves the matching property at Nothing, so
                ' readers of msgTy and the other properties should allow for that.
                Me.msgTyField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property msgId() As String
            Get
                Return Me.msgIdField
            End Get
            Set(ByVal value As String)
                Me.msgIdField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property message() As String
            Get
                Return Me.messageField
            End Get
            Set(ByVal value As String)
                Me.messageField = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property messageV1() As String
            Get
                Return Me.messageV1Field
            End Get
            Set(ByVal value As String)
                Me.messageV1Field = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property messageV2() As String
            Get
                Return Me.messageV2Field
            End Get
            Set(ByVal value As String)
                Me.messageV2Field = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property messageV3() As String
            Get
                Return Me.messageV3Field
            End Get
            Set(ByVal value As String)
                Me.messageV3Field = value
            End Set
        End Property

        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property messageV4() As String
            Get
                Return Me.messageV4Field
            End Get
            Set(ByVal value As String)
                Me.messageV4Field = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_ECOMM_ORDER_SYNC_OUTCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' The array is supplied by whatever code completes the asynchronous call; Result reads
        ''' only its first entry and ignores any others.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Only code in this assembly can create these arguments, which happens when an
        ''' asynchronous call completes.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the exception, the cancelled flag and the user state, exposes
            ' them as Error, Cancelled and UserState, and uses them in RaiseExceptionIfNecessary,
            ' which throws InvalidOperationException when Cancelled is true or a
            ' TargetInvocationException wrapping Error when the call failed.
            MyBase.New(exception, cancelled, userState)
            ' The array is stored as passed, and Result casts its first entry with CType; a
            ' Nothing entry makes Result return Nothing rather than throw, while an entry of any
            ' other type raises InvalidCastException.
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As DT_ECOMM_ORDER_RESPONSERecord()
            Get
                ' This throws if the call failed or was cancelled. Check Error and Cancelled
                ' before reading Result.
                Me.RaiseExceptionIfNecessary
                ' The first and only entry in results is the deserialized response, which here is
                ' an array of records.
                Return CType(Me.results(0),DT_ECOMM_ORDER_RESPONSERecord())
            End Get
        End Property
    End Class
    
End Namespace
