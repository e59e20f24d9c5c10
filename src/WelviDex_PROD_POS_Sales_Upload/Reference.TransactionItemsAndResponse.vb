' Defines the XML shapes for a sales transaction upload and its reply, which XmlSerializer maps to
' and from SOAP message bodies through the attributes on each class. A sales line carries its own
' lists of discount and tax entries, while the tender and loyalty records are separate shapes.
' Every business value, including amounts, quantities and times, is held as a string, so parsing
' and formatting belong to the code that fills or reads these objects. The reply nests a message
' ID and status inside an outer wrapper. The completed-event arguments hand that reply to
' asynchronous callers only after surfacing any error or cancellation.
Namespace WelviDex_PROD_POS_Sales_Upload
    
    ''' <summary>
    ''' One line of a sales transaction. AnonymousType=true means the schema defines this shape
    ''' inline inside its parent element rather than as a named type, so the class name never
    ''' appears in the XML; only the element names from its properties do. Serializable allows
    ''' runtime serialization, and DebuggerStepThrough makes the debugger step over these plain
    ''' accessors.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItem
        
        ''' <summary>
        ''' Backing fields carry no XML mapping of their own; XmlSerializer reads and writes them
        ''' only through the matching public properties.
        ''' </summary>
        Private itemNoField As String
        
        Private salesItemTypeField As String
        
        Private articleField As String
        
        Private uoMField As String
        
        ''' <summary>
        ''' Quantity and both sales amounts are strings, so no sign, precision or decimal separator
        ''' is checked here; text such as "1.500" or "1,5" is written exactly as assigned.
        ''' </summary>
        Private quantityField As String
        
        Private salesAmountGrossField As String
        
        ''' <summary>
        ''' Gross and net are independent strings, and nothing in this class derives one from the
        ''' other.
        ''' </summary>
        Private salesAmountNetField As String
        
        Private entryMethodField As String
        
        ''' <summary>
        ''' Held as text, so the time format is whatever the caller assigns; the serializer does no
        ''' date conversion.
        ''' </summary>
        Private scanTimeField As String
        
        Private barcodeField As String
        
        ''' <summary>
        ''' Nothing and an empty array serialize differently: Nothing omits the Discount element
        ''' entirely, while a zero-length array writes an empty Discount wrapper.
        ''' </summary>
        Private discountField() As DT_SalesInbound_GPOSTransactionItemItem
        
        ''' <summary>
        ''' Follows the same Nothing-versus-empty rule as the discount array.
        ''' </summary>
        Private taxField() As DT_SalesInbound_GPOSTransactionItemItem1
        
        ''' <summary>
        ''' Form Unqualified writes the child element without the type's target namespace. A
        ''' property left Nothing is omitted from the output, while an empty string produces an
        ''' empty element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ItemNo() As String
            Get
                Return Me.itemNoField
            End Get
            Set
                Me.itemNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SalesItemType() As String
            Get
                Return Me.salesItemTypeField
            End Get
            Set
                Me.salesItemTypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Article() As String
            Get
                Return Me.articleField
            End Get
            Set
                Me.articleField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property UoM() As String
            Get
                Return Me.uoMField
            End Get
            Set
                Me.uoMField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Quantity() As String
            Get
                Return Me.quantityField
            End Get
            Set
                Me.quantityField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SalesAmountGross() As String
            Get
                Return Me.salesAmountGrossField
            End Get
            Set
                Me.salesAmountGrossField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SalesAmountNet() As String
            Get
                Return Me.salesAmountNetField
            End Get
            Set
                Me.salesAmountNetField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EntryMethod() As String
            Get
                Return Me.entryMethodField
            End Get
            Set
                Me.entryMethodField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ScanTime() As String
            Get
                Return Me.scanTimeField
            End Get
            Set
                Me.scanTimeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Barcode() As String
            Get
                Return Me.barcodeField
            End Get
            Set
                Me.barcodeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Written as a Discount wrapper holding one Item element per array entry, in array order.
        ''' With IsNullable false, Nothing entries inside the array are skipped rather than written
        ''' as nil elements.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Discount() As DT_SalesInbound_GPOSTransactionItemItem()
            Get
                Return Me.discountField
            End Get
            Set
                Me.discountField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Uses the same wrapper-and-Item layout as Discount. The shared item name Item does not
        ''' cause a conflict, because the enclosing Tax element decides that each Item is read into
        ''' the tax shape.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Tax() As DT_SalesInbound_GPOSTransactionItemItem1()
            Get
                Return Me.taxField
            End Get
            Set
                Me.taxField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A single discount entry, written as an Item under a line's Discount element. Its ItemNo is a
    ''' separate value from the enclosing line's ItemNo, and nothing here ties the two together.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItemItem
        
        Private itemNoField As String
        
        Private discountTypeField As String
        
        Private discountValueField As String
        
        Private bonusBuyIDField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ItemNo() As String
            Get
                Return Me.itemNoField
            End Get
            Set
                Me.itemNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DiscountType() As String
            Get
                Return Me.discountTypeField
            End Get
            Set
                Me.discountTypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DiscountValue() As String
            Get
                Return Me.discountValueField
            End Get
            Set
                Me.discountValueField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BonusBuyID() As String
            Get
                Return Me.bonusBuyIDField
            End Get
            Set
                Me.bonusBuyIDField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The reply body. Unlike the other shapes in this namespace, it is a named schema type rather
    ''' than an inline one. Its only content is a Response child that holds the actual fields.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://retailer.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOS_Response
        
        ''' <summary>
        ''' Stays Nothing when the reply has no Response element, so callers must check it before
        ''' reading Status or MessageID.
        ''' </summary>
        Private responseField As DT_SalesInbound_GPOS_ResponseResponse
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Response() As DT_SalesInbound_GPOS_ResponseResponse
            Get
                Return Me.responseField
            End Get
            Set
                Me.responseField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The inner reply record. MessageID and Status arrive as the text received, with no
    ''' interpretation here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOS_ResponseResponse
        
        Private messageIDField As String
        
        Private statusField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageID() As String
            Get
                Return Me.messageIDField
            End Get
            Set
                Me.messageIDField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Status() As String
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A single tax entry, written as an Item under a line's Tax element. Like a discount entry, it
    ''' carries its own ItemNo.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItemItem1
        
        Private itemNoField As String
        
        Private taxTypeField As String
        
        ''' <summary>
        ''' TaxAmount is a string, so totals across entries must be parsed by the caller; for
        ''' example, entries "1.20" and "0.80" only sum to 2.00 after conversion to a number.
        ''' </summary>
        Private taxAmountField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ItemNo() As String
            Get
                Return Me.itemNoField
            End Get
            Set
                Me.itemNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TaxType() As String
            Get
                Return Me.taxTypeField
            End Get
            Set
                Me.taxTypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TaxAmount() As String
            Get
                Return Me.taxAmountField
            End Get
            Set
                Me.taxAmountField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A tender record with its own ItemNo, type, amount, currency and reference, all kept as text.
    ''' Amount and currency are separate elements, and nothing here checks that both are set.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItem3
        
        Private itemNoField As String
        
        Private tenderTypeField As String
        
        Private tenderAmountField As String
        
        Private tenderCurrencyField As String
        
        Private referenceIDField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ItemNo() As String
            Get
                Return Me.itemNoField
            End Get
            Set
                Me.itemNoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TenderType() As String
            Get
                Return Me.tenderTypeField
            End Get
            Set
                Me.tenderTypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TenderAmount() As String
            Get
                Return Me.tenderAmountField
            End Get
            Set
                Me.tenderAmountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TenderCurrency() As String
            Get
                Return Me.tenderCurrencyField
            End Get
            Set
                Me.tenderCurrencyField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ReferenceID() As String
            Get
                Return Me.referenceIDField
            End Get
            Set
                Me.referenceIDField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' A loyalty and customer-card record made of sixteen string fields. No relation between
    ''' LoyPntsAwarded, LoyPntsRedeemed and LoyPntsTotal is computed or enforced here, since all
    ''' three are plain text.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailer.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItem4
        
        Private loyNumberField As String
        
        Private custCardNumberField As String
        
        Private loyProgramIDField As String
        
        Private loyPntsAwardedField As String
        
        Private eligibleAmountField As String
        
        Private eligibleQuantityField As String
        
        Private eligibleQuanUOMField As String
        
        Private loyPntsRedeemedField As String
        
        Private loyPntsTotalField As String
        
        Private custCardHoldNameField As String
        
        Private custCardTypeField As String
        
        ''' <summary>
        ''' Validity start and end are plain strings, so nothing here checks that the start precedes
        ''' the end, and the date format is whatever the caller supplies.
        ''' </summary>
        Private custCardValidFrField As String
        
        Private custCardValidToField As String
        
        Private rebateMethodField As String
        
        Private externalPromoIDField As String
        
        Private internalPromoIDField As String
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyNumber() As String
            Get
                Return Me.loyNumberField
            End Get
            Set
                Me.loyNumberField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardNumber() As String
            Get
                Return Me.custCardNumberField
            End Get
            Set
                Me.custCardNumberField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyProgramID() As String
            Get
                Return Me.loyProgramIDField
            End Get
            Set
                Me.loyProgramIDField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyPntsAwarded() As String
            Get
                Return Me.loyPntsAwardedField
            End Get
            Set
                Me.loyPntsAwardedField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EligibleAmount() As String
            Get
                Return Me.eligibleAmountField
            End Get
            Set
                Me.eligibleAmountField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EligibleQuantity() As String
            Get
                Return Me.eligibleQuantityField
            End Get
            Set
                Me.eligibleQuantityField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EligibleQuanUOM() As String
            Get
                Return Me.eligibleQuanUOMField
            End Get
            Set
                Me.eligibleQuanUOMField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyPntsRedeemed() As String
            Get
                Return Me.loyPntsRedeemedField
            End Get
            Set
                Me.loyPntsRedeemedField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyPntsTotal() As String
            Get
                Return Me.loyPntsTotalField
            End Get
            Set
                Me.loyPntsTotalField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardHoldName() As String
            Get
                Return Me.custCardHoldNameField
            End Get
            Set
                Me.custCardHoldNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardType() As String
            Get
                Return Me.custCardTypeField
            End Get
            Set
                Me.custCardTypeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardValidFr() As String
            Get
                Return Me.custCardValidFrField
            End Get
            Set
                Me.custCardValidFrField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardValidTo() As String
            Get
                Return Me.custCardValidToField
            End Get
            Set
                Me.custCardValidToField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property RebateMethod() As String
            Get
                Return Me.rebateMethodField
            End Get
            Set
                Me.rebateMethodField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ExternalPromoID() As String
            Get
                Return Me.externalPromoIDField
            End Get
            Set
                Me.externalPromoIDField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property InternalPromoID() As String
            Get
                Return Me.internalPromoIDField
            End Get
            Set
                Me.internalPromoIDField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the outcome of the asynchronous sales-transaction call to completion handlers. It
    ''' inherits Error, Cancelled and UserState from AsyncCompletedEventArgs and adds a typed Result
    ''' over the raw results array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw return values from the asynchronous invocation; Result reads only element 0.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in the same assembly constructs these. The base constructor stores
        ''' the error, cancel flag and user state that RaiseExceptionIfNecessary later checks.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As DT_SalesInbound_GPOS_Response
            Get
                ' Must run before indexing the array. If the call failed, it throws a
                ' TargetInvocationException wrapping Error; if the call was cancelled, it throws
                ' InvalidOperationException. Either way, a failed or cancelled call never reaches
                ' the results array.
                Me.RaiseExceptionIfNecessary
                ' Element 0 holds the deserialized reply. The cast throws InvalidCastException if
                ' that slot holds another type, and yields Nothing if the slot is Nothing.
                Return CType(Me.results(0),DT_SalesInbound_GPOS_Response)
            End Get
        End Property
    End Class
    
End Namespace
