' Defines the XML shapes for a sales transaction and its reply. The transaction record holds
' header text fields and three repeating groups: retail line items, tenders and loyalty entries.
' Each retail line item in turn carries its own discount and tax groups. XmlSerializer writes
' every property as an unqualified child element, in the order the properties are declared, and
' reads replies back into the response wrapper. The completed-event-args class hands that reply to
' handlers of an asynchronous call. Every value is kept as a string, so callers must format
' numbers, dates and times themselves before setting them.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_DEV_POS_Sales_Upload
    
    ''' <summary>
    ''' Top-level transaction record. AnonymousType:=true makes the serializer treat it as an
    ''' unnamed type declared inside its containing element rather than a named schema type. Its
    ''' Namespace is the one this record's elements are matched under. The header fields come first
    ''' and the three array groups last, which is the order XmlSerializer emits them in. Moving a
    ''' property therefore moves its element in the output.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransaction
        
        ''' <summary>
        ''' The backing fields hold exactly what was set or read. No property validates, trims or
        ''' converts, so Nothing stays Nothing, and on write the serializer leaves that element out.
        ''' </summary>
        Private transactionTypeField As String
        
        Private businessDateField As String
        
        Private storeField As String
        
        Private pOSIDField As String
        
        Private receiptNoField As String
        
        Private beginTimeField As String
        
        Private endTimeField As String
        
        Private cashierIDField As String
        
        Private originalReceiptField As String
        
        Private deposit_CustNameField As String
        
        Private deposit_CustEmailField As String
        
        Private deposit_CustPhoneField As String
        
        ''' <summary>
        ''' The three arrays start as Nothing. An array left Nothing produces no wrapper element at
        ''' all, while an empty array produces an empty wrapper, so the two cases differ in the
        ''' message.
        ''' </summary>
        Private retailLineItemField() As DT_SalesInbound_GPOSTransactionItem
        
        Private tenderField() As DT_SalesInbound_GPOSTransactionItem3
        
        Private loyaltyField() As DT_SalesInbound_GPOSTransactionItem4
        
        ''' <summary>
        ''' Form:=Unqualified writes the element with no namespace prefix. The element name is taken
        ''' from the property name, so renaming a property also renames the element the receiver
        ''' sees.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property TransactionType() As String
            Get
                Return Me.transactionTypeField
            End Get
            Set
                Me.transactionTypeField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Held as text, not as Date. Whatever format the caller supplies is sent unchanged, and on
        ''' read the text is not checked, so a malformed date is only noticed by whoever parses it
        ''' later.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BusinessDate() As String
            Get
                Return Me.businessDateField
            End Get
            Set
                Me.businessDateField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Store() As String
            Get
                Return Me.storeField
            End Get
            Set
                Me.storeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property POSID() As String
            Get
                Return Me.pOSIDField
            End Get
            Set
                Me.pOSIDField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ReceiptNo() As String
            Get
                Return Me.receiptNoField
            End Get
            Set
                Me.receiptNoField = value
            End Set
        End Property
        
        ''' <summary>
        ''' BeginTime and EndTime are independent strings. Nothing here compares them or requires
        ''' EndTime to come after BeginTime.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property BeginTime() As String
            Get
                Return Me.beginTimeField
            End Get
            Set
                Me.beginTimeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property EndTime() As String
            Get
                Return Me.endTimeField
            End Get
            Set
                Me.endTimeField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CashierID() As String
            Get
                Return Me.cashierIDField
            End Get
            Set
                Me.cashierIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' When this is left Nothing, the element is omitted entirely. An empty string is instead
        ''' written as an empty element, so the receiver can tell the two apart.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property OriginalReceipt() As String
            Get
                Return Me.originalReceiptField
            End Get
            Set
                Me.originalReceiptField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The three Deposit_Cust values are contact text stored as given. No format check is
        ''' applied to the email or phone strings.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Deposit_CustName() As String
            Get
                Return Me.deposit_CustNameField
            End Get
            Set
                Me.deposit_CustNameField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Deposit_CustEmail() As String
            Get
                Return Me.deposit_CustEmailField
            End Get
            Set
                Me.deposit_CustEmailField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Deposit_CustPhone() As String
            Get
                Return Me.deposit_CustPhoneField
            End Get
            Set
                Me.deposit_CustPhoneField = value
            End Set
        End Property
        
        ''' <summary>
        ''' XmlArray together with XmlArrayItem("Item") writes a RetailLineItem wrapper with one
        ''' Item child per array entry. The children are named Item, not after their element type.
        ''' IsNullable:=false means a Nothing entry inside the array is skipped rather than written
        ''' with xsi:nil. As a result, five array slots with one Nothing yield four Item elements.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property RetailLineItem() As DT_SalesInbound_GPOSTransactionItem()
            Get
                Return Me.retailLineItemField
            End Get
            Set
                Me.retailLineItemField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Uses the same wrapper-and-Item layout as RetailLineItem. Because the child name Item is
        ''' shared, the type each child is read as depends on which wrapper it sits in, not on the
        ''' child's own name.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Tender() As DT_SalesInbound_GPOSTransactionItem3()
            Get
                Return Me.tenderField
            End Get
            Set
                Me.tenderField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Loyalty entries follow the same pattern: a Loyalty wrapper with Item children, and
        ''' Nothing entries dropped on write.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Item", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Loyalty() As DT_SalesInbound_GPOSTransactionItem4()
            Get
                Return Me.loyaltyField
            End Get
            Set
                Me.loyaltyField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One sold line inside the RetailLineItem wrapper. Its ItemNo is a free string, and nothing
    ''' links it to the line's position in the array or checks that it is unique across lines.
    ''' Quantity and both amounts are strings, so no arithmetic happens here. SalesAmountGross and
    ''' SalesAmountNet are never reconciled with the Discount or Tax entries.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItem
        
        Private itemNoField As String
        
        Private salesItemTypeField As String
        
        Private articleField As String
        
        Private uoMField As String
        
        Private quantityField As String
        
        Private salesAmountGrossField As String
        
        Private salesAmountNetField As String
        
        Private entryMethodField As String
        
        Private scanTimeField As String
        
        Private barcodeField As String
        
        ''' <summary>
        ''' Each line can carry its own Discount and Tax arrays, serialized with the same
        ''' wrapper-plus-Item pattern. This gives two levels of Item elements: Item under
        ''' RetailLineItem, and Item again under Discount or Tax.
        ''' </summary>
        Private discountField() As DT_SalesInbound_GPOSTransactionItemItem
        
        Private taxField() As DT_SalesInbound_GPOSTransactionItemItem1
        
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
        
        ''' <summary>
        ''' A value such as 2 or 1.5 is passed through as the literal characters supplied. The
        ''' decimal separator and sign convention are whatever the caller used.
        ''' </summary>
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
        
        ''' <summary>
        ''' Barcode and Article are stored independently. Nothing here checks that they describe the
        ''' same product.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Barcode() As String
            Get
                Return Me.barcodeField
            End Get
            Set
                Me.barcodeField = value
            End Set
        End Property
        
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
    ''' Discount entry under a line item's Discount wrapper. Nothing in this type interprets
    ''' DiscountValue according to DiscountType; both pass through as given, and DiscountType is not
    ''' checked against any list of codes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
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
    ''' Reply envelope. Unlike the other types it has no AnonymousType flag, so the serializer
    ''' treats it as a named type in the namespace. A reply without a Response element leaves that
    ''' property Nothing, so readers must check it before using MessageID or Status.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://jalreto.com.my/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOS_Response
        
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
    ''' Inner reply values. Status is a plain string, and no code here maps it to success or
    ''' failure; callers compare it themselves.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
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
    ''' Tax entry under a line item's Tax wrapper. TaxAmount is text and is not summed or compared
    ''' against the line amounts here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItemItem1
        
        Private itemNoField As String
        
        Private taxTypeField As String
        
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
    ''' Payment entry under the transaction's Tender wrapper. Tender amounts are not totalled
    ''' against the line items in this code, so a transaction whose tenders do not add up still
    ''' serializes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItem3
        
        ''' <summary>
        ''' This ItemNo belongs to the tender entry itself. Nothing ties it to any retail line's
        ''' ItemNo.
        ''' </summary>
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
    ''' Loyalty entry under the transaction's Loyalty wrapper, with sixteen text fields covering
    ''' points, eligible amounts and quantities, card details and promotion identifiers. Points
    ''' awarded, redeemed and total are independent strings; nothing recomputes LoyPntsTotal from
    ''' the other two.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://jalreto.com.my/CAR_I001/SOP/Sales_Payment_Inbound/IB")>  _
    Public Class DT_SalesInbound_GPOSTransactionItem4
        
        ''' <summary>
        ''' LoyNumber and CustCardNumber are separate values. Either can be set without the other,
        ''' and an unset one is simply omitted on write.
        ''' </summary>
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
        
        ''' <summary>
        ''' The validity window is two unrelated strings. No ordering or date format is enforced
        ''' between CustCardValidFr and CustCardValidTo.
        ''' </summary>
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
    ''' Carries the outcome of an asynchronous transaction-create call to event handlers. The Friend
    ''' constructor means only code in this assembly builds it. That code passes in the raw results
    ''' array along with the error, cancellation flag and user state that AsyncCompletedEventArgs
    ''' keeps.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_PointOfSaleTransactionCreateRequest_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw reply values in the order the call returned them. Only index 0 is read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class stores the error, cancellation flag and state, so that
            ' RaiseExceptionIfNecessary can act on them when Result is read.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As DT_SalesInbound_GPOS_Response
            Get
                ' Throws before any cast if the call failed or was cancelled. A failure raises the
                ' stored error wrapped in a TargetInvocationException, and a cancellation raises
                ' InvalidOperationException. A handler should therefore check Error and Cancelled
                ' first, or be ready to catch.
                Me.RaiseExceptionIfNecessary
                ' The first results entry is the reply object. If that entry is of another type,
                ' the cast throws InvalidCastException.
                Return CType(Me.results(0),DT_SalesInbound_GPOS_Response)
            End Get
        End Property
    End Class
End Namespace
