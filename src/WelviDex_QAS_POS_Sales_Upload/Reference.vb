' Defines the XML shapes of a point-of-sale sales message and its reply, for use with
' XmlSerializer. A transaction record carries header values and three optional repeated groups:
' retail line items, tenders and loyalty entries. Each line item in turn holds its own repeated
' discount and tax entries. Every value is held as text, so nothing here parses, converts or
' checks a number, date or time. The reply type wraps one response holding a message ID and a
' status, and the completed-event arguments class hands that reply to asynchronous callers after
' checking for errors.
Namespace WelviDex_QAS_POS_Sales_Upload
    
    ''' <summary>
    ''' AnonymousType makes this the inline type of its element rather than a named schema type, and
    ''' Namespace sets that element's namespace. Every member below is marked Unqualified, so the
    ''' child elements are written without a namespace. Serializable also lets the runtime
    ''' serializers copy instances.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailgroup.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransaction
        
        ''' <summary>
        ''' Every header field is a plain string. A value left as Nothing is omitted from the XML,
        ''' while an empty string is written as an empty element, so the receiver sees the two cases
        ''' differently.
        ''' </summary>
        Private transactionTypeField As String
        
        ''' <summary>
        ''' The business date is stored as text in whatever format the caller supplies; nothing here
        ''' converts it or checks that it is valid.
        ''' </summary>
        Private businessDateField As String
        
        Private storeField As String
        
        Private pOSIDField As String
        
        Private receiptNoField As String
        
        ''' <summary>
        ''' Begin and end times are also free text, and this class does not check that the begin
        ''' time comes before the end time.
        ''' </summary>
        Private beginTimeField As String
        
        Private endTimeField As String
        
        Private cashierIDField As String
        
        ''' <summary>
        ''' OriginalReceipt is another optional string; nothing in this class ties it to ReceiptNo
        ''' or TransactionType.
        ''' </summary>
        Private originalReceiptField As String
        
        ''' <summary>
        ''' The three Deposit_ values are optional like every other header field and are left out of
        ''' the message while they stay Nothing.
        ''' </summary>
        Private deposit_CustNameField As String
        
        Private deposit_CustEmailField As String
        
        Private deposit_CustPhoneField As String
        
        ''' <summary>
        ''' Backing array for the line-item group. While it is Nothing, the whole RetailLineItem
        ''' wrapper element is left out; an empty array still writes an empty wrapper element.
        ''' </summary>
        Private retailLineItemField() As DT_SalesInbound_GPOSTransactionItem
        
        ''' <summary>
        ''' Tender group, written as Item elements of type DT_SalesInbound_GPOSTransactionItem3
        ''' inside a Tender wrapper.
        ''' </summary>
        Private tenderField() As DT_SalesInbound_GPOSTransactionItem3
        
        ''' <summary>
        ''' Loyalty group, written as Item elements of type DT_SalesInbound_GPOSTransactionItem4
        ''' inside a Loyalty wrapper.
        ''' </summary>
        Private loyaltyField() As DT_SalesInbound_GPOSTransactionItem4
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TransactionType() As String
            Get
                Return Me.transactionTypeField
            End Get
            Set
                ' The setter does no check or trimming, so the value goes into the message exactly
                ' as given.
                Me.transactionTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BusinessDate() As String
            Get
                Return Me.businessDateField
            End Get
            Set
                Me.businessDateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Store() As String
            Get
                Return Me.storeField
            End Get
            Set
                Me.storeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property POSID() As String
            Get
                Return Me.pOSIDField
            End Get
            Set
                Me.pOSIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ReceiptNo() As String
            Get
                Return Me.receiptNoField
            End Get
            Set
                Me.receiptNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BeginTime() As String
            Get
                Return Me.beginTimeField
            End Get
            Set
                Me.beginTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EndTime() As String
            Get
                Return Me.endTimeField
            End Get
            Set
                Me.endTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CashierID() As String
            Get
                Return Me.cashierIDField
            End Get
            Set
                Me.cashierIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property OriginalReceipt() As String
            Get
                Return Me.originalReceiptField
            End Get
            Set
                Me.originalReceiptField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Deposit_CustName() As String
            Get
                Return Me.deposit_CustNameField
            End Get
            Set
                Me.deposit_CustNameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Deposit_CustEmail() As String
            Get
                Return Me.deposit_CustEmailField
            End Get
            Set
                Me.deposit_CustEmailField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Deposit_CustPhone() As String
            Get
                Return Me.deposit_CustPhoneField
            End Get
            Set
                Me.deposit_CustPhoneField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property RetailLineItem() As DT_SalesInbound_GPOSTransactionItem()
            Get
                ' The getter returns the stored array itself, not a copy. Changes made to its
                ' elements through this reference show up the next time the object is serialized.
                Return Me.retailLineItemField
            End Get
            Set
                ' The caller's array reference is stored directly. Later edits the caller makes to
                ' that same array still reach the serialized output.
                Me.retailLineItemField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Tender() As DT_SalesInbound_GPOSTransactionItem3()
            Get
                ' The tender array is shared by reference in the same way as the line items.
                Return Me.tenderField
            End Get
            Set
                Me.tenderField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Loyalty() As DT_SalesInbound_GPOSTransactionItem4()
            Get
                ' The loyalty array is also returned by reference. Because item nullability is
                ' false, a Nothing entry in it is not written as a nil element.
                Return Me.loyaltyField
            End Get
            Set
                Me.loyaltyField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailgroup.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItem
        
        ''' <summary>
        ''' One retail line item, written as an Item element inside RetailLineItem. It holds the
        ''' line's own values plus nested discount and tax groups, and those groups also use element
        ''' name Item, but with their own types.
        ''' </summary>
        Private itemNoField As String
        
        Private salesItemTypeField As String
        
        Private articleField As String
        
        Private uoMField As String
        
        ''' <summary>
        ''' Quantity is text, so the decimal separator, sign and precision are whatever the caller
        ''' writes. For example, 2.500 passes through unchanged and is never rounded.
        ''' </summary>
        Private quantityField As String
        
        ''' <summary>
        ''' No rule here links the gross amount, the net amount and the discount entries. A net
        ''' amount larger than the gross amount would still serialize without complaint.
        ''' </summary>
        Private salesAmountGrossField As String
        
        Private salesAmountNetField As String
        
        Private entryMethodField As String
        
        ''' <summary>
        ''' ScanTime and the other time values on the line are unparsed strings, in the same way as
        ''' the header times.
        ''' </summary>
        Private scanTimeField As String
        
        Private barcodeField As String
        
        ''' <summary>
        ''' Per-line discount entries, each written as an Item inside a Discount wrapper under this
        ''' line item. A Nothing array omits the wrapper entirely.
        ''' </summary>
        Private discountField() As DT_SalesInbound_GPOSTransactionItemItem
        
        ''' <summary>
        ''' Per-line tax entries, written as Item elements inside a Tax wrapper. As with Discount,
        ''' Nothing omits the wrapper, while an empty array writes an empty one.
        ''' </summary>
        Private taxField() As DT_SalesInbound_GPOSTransactionItemItem1
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ItemNo() As String
            Get
                Return Me.itemNoField
            End Get
            Set
                Me.itemNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SalesItemType() As String
            Get
                Return Me.salesItemTypeField
            End Get
            Set
                Me.salesItemTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Article() As String
            Get
                Return Me.articleField
            End Get
            Set
                Me.articleField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property UoM() As String
            Get
                Return Me.uoMField
            End Get
            Set
                Me.uoMField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Quantity() As String
            Get
                Return Me.quantityField
            End Get
            Set
                Me.quantityField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SalesAmountGross() As String
            Get
                Return Me.salesAmountGrossField
            End Get
            Set
                Me.salesAmountGrossField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property SalesAmountNet() As String
            Get
                Return Me.salesAmountNetField
            End Get
            Set
                Me.salesAmountNetField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EntryMethod() As String
            Get
                Return Me.entryMethodField
            End Get
            Set
                Me.entryMethodField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ScanTime() As String
            Get
                Return Me.scanTimeField
            End Get
            Set
                Me.scanTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Barcode() As String
            Get
                Return Me.barcodeField
            End Get
            Set
                Me.barcodeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Discount() As DT_SalesInbound_GPOSTransactionItemItem()
            Get
                ' Returns the same discount array instance the setter received.
                Return Me.discountField
            End Get
            Set
                Me.discountField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailgroup.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItemItem
        
        ''' <summary>
        ''' One discount entry of a line item. Its ItemNo is a separate string from the enclosing
        ''' line item's ItemNo, and nothing in this class keeps the two in step.
        ''' </summary>
        Private itemNoField As String
        
        Private discountTypeField As String
        
        ''' <summary>
        ''' DiscountValue is text, so this class gives it no meaning as an amount or a rate; any
        ''' such reading depends on what is sent alongside it in DiscountType.
        ''' </summary>
        Private discountValueField As String
        
        ''' <summary>
        ''' BonusBuyID is optional and is omitted from the XML while it is Nothing.
        ''' </summary>
        Private bonusBuyIDField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ItemNo() As String
            Get
                Return Me.itemNoField
            End Get
            Set
                Me.itemNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DiscountType() As String
            Get
                Return Me.discountTypeField
            End Get
            Set
                Me.discountTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DiscountValue() As String
            Get
                Return Me.discountValueField
            End Get
            Set
                Me.discountValueField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://retailgroup.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOS_Response
        
        ''' <summary>
        ''' The reply body. Unlike the other types here, it is a named schema type, because its
        ''' XmlType has no AnonymousType, and it holds a single Response element rather than an
        ''' array.
        ''' </summary>
        Private responseField As DT_SalesInbound_GPOS_ResponseResponse
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Response() As DT_SalesInbound_GPOS_ResponseResponse
            Get
                ' Returns Nothing if the reply carried no Response element.
                Return Me.responseField
            End Get
            Set
                Me.responseField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailgroup.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOS_ResponseResponse
        
        ''' <summary>
        ''' The message ID and status come back as text, and nothing here maps Status to success or
        ''' failure. Any reading of it happens outside this class.
        ''' </summary>
        Private messageIDField As String
        
        Private statusField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MessageID() As String
            Get
                Return Me.messageIDField
            End Get
            Set
                Me.messageIDField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailgroup.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItemItem1
        
        ''' <summary>
        ''' One tax entry of a line item, written as an Item element inside that line's Tax wrapper.
        ''' </summary>
        Private itemNoField As String
        
        Private taxTypeField As String
        
        ''' <summary>
        ''' TaxAmount is unparsed text. No sum of tax entries is compared with the line amounts
        ''' here.
        ''' </summary>
        Private taxAmountField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ItemNo() As String
            Get
                Return Me.itemNoField
            End Get
            Set
                Me.itemNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TaxType() As String
            Get
                Return Me.taxTypeField
            End Get
            Set
                Me.taxTypeField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailgroup.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItem3
        
        ''' <summary>
        ''' One tender entry of the transaction. Because Tender is an array, a transaction can list
        ''' several tenders, and nothing here checks that their amounts add up to the line totals.
        ''' </summary>
        Private itemNoField As String
        
        Private tenderTypeField As String
        
        ''' <summary>
        ''' TenderAmount is text; its format and any currency scaling are left to whatever the
        ''' caller writes.
        ''' </summary>
        Private tenderAmountField As String
        
        ''' <summary>
        ''' The currency is a free string paired with TenderAmount; this class does not check it
        ''' against any list.
        ''' </summary>
        Private tenderCurrencyField As String
        
        ''' <summary>
        ''' ReferenceID is optional and is left out of the message while it is Nothing.
        ''' </summary>
        Private referenceIDField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ItemNo() As String
            Get
                Return Me.itemNoField
            End Get
            Set
                Me.itemNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TenderType() As String
            Get
                Return Me.tenderTypeField
            End Get
            Set
                Me.tenderTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TenderAmount() As String
            Get
                Return Me.tenderAmountField
            End Get
            Set
                Me.tenderAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TenderCurrency() As String
            Get
                Return Me.tenderCurrencyField
            End Get
            Set
                Me.tenderCurrencyField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://retailgroup.example/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItem4
        
        ''' <summary>
        ''' One loyalty entry of the transaction, holding sixteen text values for the card, the
        ''' programme, points and promotions. Like every other type here, none of them is parsed.
        ''' </summary>
        Private loyNumberField As String
        
        Private custCardNumberField As String
        
        Private loyProgramIDField As String
        
        ''' <summary>
        ''' The point counts are strings, so no arithmetic links them. For example, awarded 10,
        ''' redeemed 4 and total 3 would still serialize unchanged.
        ''' </summary>
        Private loyPntsAwardedField As String
        
        Private eligibleAmountField As String
        
        Private eligibleQuantityField As String
        
        ''' <summary>
        ''' This unit of measure goes with EligibleQuantity only as text; nothing here checks it
        ''' against the line items' UoM.
        ''' </summary>
        Private eligibleQuanUOMField As String
        
        Private loyPntsRedeemedField As String
        
        Private loyPntsTotalField As String
        
        Private custCardHoldNameField As String
        
        Private custCardTypeField As String
        
        ''' <summary>
        ''' The validity start and end are strings and are never compared, so a start after the end
        ''' is written as given.
        ''' </summary>
        Private custCardValidFrField As String
        
        Private custCardValidToField As String
        
        Private rebateMethodField As String
        
        ''' <summary>
        ''' Both promotion IDs are independent optional strings, and either can be present without
        ''' the other.
        ''' </summary>
        Private externalPromoIDField As String
        
        Private internalPromoIDField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyNumber() As String
            Get
                Return Me.loyNumberField
            End Get
            Set
                Me.loyNumberField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardNumber() As String
            Get
                Return Me.custCardNumberField
            End Get
            Set
                Me.custCardNumberField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyProgramID() As String
            Get
                Return Me.loyProgramIDField
            End Get
            Set
                Me.loyProgramIDField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyPntsAwarded() As String
            Get
                Return Me.loyPntsAwardedField
            End Get
            Set
                Me.loyPntsAwardedField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EligibleAmount() As String
            Get
                Return Me.eligibleAmountField
            End Get
            Set
                Me.eligibleAmountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EligibleQuantity() As String
            Get
                Return Me.eligibleQuantityField
            End Get
            Set
                Me.eligibleQuantityField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EligibleQuanUOM() As String
            Get
                Return Me.eligibleQuanUOMField
            End Get
            Set
                Me.eligibleQuanUOMField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyPntsRedeemed() As String
            Get
                Return Me.loyPntsRedeemedField
            End Get
            Set
                Me.loyPntsRedeemedField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LoyPntsTotal() As String
            Get
                Return Me.loyPntsTotalField
            End Get
            Set
                Me.loyPntsTotalField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardHoldName() As String
            Get
                Return Me.custCardHoldNameField
            End Get
            Set
                Me.custCardHoldNameField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardType() As String
            Get
                Return Me.custCardTypeField
            End Get
            Set
                Me.custCardTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardValidFr() As String
            Get
                Return Me.custCardValidFrField
            End Get
            Set
                Me.custCardValidFrField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CustCardValidTo() As String
            Get
                Return Me.custCardValidToField
            End Get
            Set
                Me.custCardValidToField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property RebateMethod() As String
            Get
                Return Me.rebateMethodField
            End Get
            Set
                Me.rebateMethodField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ExternalPromoID() As String
            Get
                Return Me.externalPromoIDField
            End Get
            Set
                Me.externalPromoIDField = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw result array from the completed call. Index 0 is expected to hold the reply body,
        ''' and it is not read until Result is requested.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' The constructor is Friend, so only code in this assembly creates these arguments. The
        ''' exception, the cancelled flag and the user state go to the AsyncCompletedEventArgs base.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DT_SalesInbound_GPOS_Response
            Get
                ' RaiseExceptionIfNecessary throws when the call was cancelled or failed: a
                ' cancelled call gives an InvalidOperationException, and a stored error is
                ' rethrown wrapped in a TargetInvocationException. So Result never returns a value
                ' from a failed call.
                Me.RaiseExceptionIfNecessary
                ' Casts the first result. If there was no error or cancellation, the results array
                ' is expected to hold at least one element.
                Return CType(Me.results(0),DT_SalesInbound_GPOS_Response)
            End Get
        End Property
    End Class
End Namespace
