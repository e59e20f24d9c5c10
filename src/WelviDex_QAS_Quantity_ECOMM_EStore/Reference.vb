' Declares the XML-serializable data types for a stock-on-hand query and the argument type for its
' completion event. The types are a message record (type, code, text, log numbers and four message
' variables), a per-article stock row (code, external code, unit, quantity and MMSTA), and event
' arguments that unpack both arrays from one results array. The event arguments read message
' records from slot 0 and stock rows from slot 1, so whatever builds the results array must keep
' that order. Option Strict Off permits implicit narrowing and late binding throughout the file.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_QAS_Quantity_ECOMM_EStore
    
    ''' <summary>
    ''' Serializable and XmlType together let both binary serialization and the XML serializer
    ''' handle this message record. Each field is a plain String with no default.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:rfc:functions")>  _
    Public Class BAPIRETURN
        
        ''' <summary>
        ''' Each private field backs exactly one public property, and no setter validates its value.
        ''' </summary>
        Private tYPEField As String
        
        Private cODEField As String
        
        Private mESSAGEField As String
        
        Private lOG_NOField As String
        
        Private lOG_MSG_NOField As String
        
        Private mESSAGE_V1Field As String
        
        Private mESSAGE_V2Field As String
        
        Private mESSAGE_V3Field As String
        
        Private mESSAGE_V4Field As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property [TYPE]() As String
            Get
                ' The property name is bracketed because Type is a reserved word in Visual Basic;
                ' the serialized element is still named TYPE.
                Return Me.tYPEField
            End Get
            Set
                Me.tYPEField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property CODE() As String
            Get
                ' Unqualified form means each element is written without a namespace prefix, so
                ' CODE appears as a bare CODE element inside its parent.
                Return Me.cODEField
            End Get
            Set
                Me.cODEField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MESSAGE() As String
            Get
                Return Me.mESSAGEField
            End Get
            Set
                Me.mESSAGEField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LOG_NO() As String
            Get
                Return Me.lOG_NOField
            End Get
            Set
                Me.lOG_NOField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property LOG_MSG_NO() As String
            Get
                Return Me.lOG_MSG_NOField
            End Get
            Set
                Me.lOG_MSG_NOField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MESSAGE_V1() As String
            Get
                ' MESSAGE_V1 through MESSAGE_V4 are four independent strings, and nothing here
                ' combines them into MESSAGE.
                Return Me.mESSAGE_V1Field
            End Get
            Set
                Me.mESSAGE_V1Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MESSAGE_V2() As String
            Get
                Return Me.mESSAGE_V2Field
            End Get
            Set
                Me.mESSAGE_V2Field = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property MESSAGE_V3() As String
            Get
                Return Me.mESSAGE_V3Field
            End Get
            Set
                Me.mESSAGE_V3Field = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:rfc:functions")>  _
    Public Class ZOMS_S_STOCKONHAND_ECOMM
        
        ''' <summary>
        ''' A stock row: article codes and unit as strings, a Decimal quantity with its presence
        ''' flag, and MMSTA as a string.
        ''' </summary>
        Private aRTICLECODE_EXTField As String
        
        Private aRTICLECODEField As String
        
        Private uOMField As String
        
        ''' <summary>
        ''' Decimal is a value type, so an absent QUANTITY element reads as 0. The flag below is the
        ''' only way to tell 0 from missing.
        ''' </summary>
        Private qUANTITYField As Decimal
        
        Private qUANTITYFieldSpecified As Boolean
        
        Private mMSTAField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ARTICLECODE_EXT() As String
            Get
                Return Me.aRTICLECODE_EXTField
            End Get
            Set
                Me.aRTICLECODE_EXTField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ARTICLECODE() As String
            Get
                Return Me.aRTICLECODEField
            End Get
            Set
                Me.aRTICLECODEField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property UOM() As String
            Get
                Return Me.uOMField
            End Get
            Set
                Me.uOMField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property QUANTITY() As Decimal
            Get
                Return Me.qUANTITYField
            End Get
            Set
                Me.qUANTITYField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property QUANTITYSpecified() As Boolean
            Get
                ' Under the XmlSerializer convention, this flag is set True when QUANTITY was
                ' present in the XML. It must also be set True before serializing, or QUANTITY is
                ' left out, and XmlIgnore keeps the flag itself out of the XML. Example: a row
                ' built with QUANTITY = 5 but the flag left False is sent without a quantity.
                Return Me.qUANTITYFieldSpecified
            End Get
            Set
                Me.qUANTITYFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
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
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_SOH_ECOMM_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw results of the asynchronous call: slot 0 is the message array and slot 1
        ''' the stock array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits construction to this assembly. The exception, cancelled and userState
        ''' arguments go to the base class, which reports them through Error, Cancelled and
        ''' UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property LOG_MESSAGE() As BAPIRETURN()
            Get
                ' Throws before any cast if the call failed or was cancelled: a
                ' TargetInvocationException wrapping Error on failure, or an
                ' InvalidOperationException on cancel.
                Me.RaiseExceptionIfNecessary
                ' The CType cast fails with InvalidCastException if slot 0 holds anything other
                ' than a BAPIRETURN array; Nothing passes through as Nothing.
                Return CType(Me.results(0),BAPIRETURN())
            End Get
        End Property
        
        '''<remarks/>
        Public ReadOnly Property STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM()
            Get
                Me.RaiseExceptionIfNecessary
                ' Uses the same guard as above, then reads slot 1. A results array shorter than
                ' two elements throws IndexOutOfRangeException.
                Return CType(Me.results(1),ZOMS_S_STOCKONHAND_ECOMM())
            End Get
        End Property
    End Class
    
End Namespace
