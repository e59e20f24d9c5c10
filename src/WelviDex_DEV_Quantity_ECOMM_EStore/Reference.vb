' Defines the XML data shapes returned by an asynchronous stock-on-hand call and the event
' argument type that delivers them. BAPIRETURN rows carry return and message text.
' ZOMS_S_STOCKONHAND_ECOMM rows carry one article's code, unit, quantity and MMSTA value. Each
' property maps to an unqualified child element under the class's XML type namespace. When the
' call completes, SI_SOH_ECOMM_Sync_OutCompletedEventArgs keeps the raw result array and casts
' slot 0 to BAPIRETURN rows and slot 1 to stock rows, after throwing if the call failed or was
' cancelled.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_DEV_Quantity_ECOMM_EStore
    
    ''' <summary>
    ''' Plain property bag read and written by XmlSerializer. Every field is a String, so codes and
    ''' numbers such as LOG_NO arrive as text and any parsing is left to the caller.
    ''' DebuggerStepThrough makes the debugger step over these accessors.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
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
        
        ''' <summary>
        ''' Form Unqualified writes TYPE, and each element after it, without a namespace prefix.
        ''' Element names must therefore match the message exactly, including case.
        ''' </summary>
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
    
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="urn:sap-com:document:sap:rfc:functions")>  _
    Public Class ZOMS_S_STOCKONHAND_ECOMM
        
        Private aRTICLECODEField As String
        
        Private uOMField As String
        
        ''' <summary>
        ''' Decimal cannot be Nothing, so an absent QUANTITY element leaves this at 0. Only
        ''' qUANTITYFieldSpecified tells a real zero apart from a missing value.
        ''' </summary>
        Private qUANTITYField As Decimal
        
        Private qUANTITYFieldSpecified As Boolean
        
        Private mMSTAField As String
        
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
        ''' XmlSerializer pairs a public Boolean named QUANTITYSpecified with QUANTITY. On write,
        ''' QUANTITY is emitted only when this is True; on read, it is set True when the element is
        ''' present. XmlIgnore keeps the flag itself out of the XML. Example: setting QUANTITY = 5
        ''' but leaving this False sends no QUANTITY element at all.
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
    
    ''' <summary>
    ''' Handed to completion handlers of the stock-on-hand asynchronous call. It stores the untyped
    ''' result array and exposes typed views of its slots.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_SOH_ECOMM_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly builds it. The exception, cancelled and userState
        ''' arguments go to the base class, which backs Error, Cancelled and UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property LOG_MESSAGE() As BAPIRETURN()
            Get
                ' RaiseExceptionIfNecessary throws before the cast when the call failed or was
                ' cancelled. Reading LOG_MESSAGE in that case raises an exception rather than
                ' returning Nothing, so handlers should check Error and Cancelled first.
                Me.RaiseExceptionIfNecessary
                ' Slot 0 of the result array holds the message rows. The cast depends on that
                ' order and fails at runtime if the array is shaped differently.
                Return CType(Me.results(0),BAPIRETURN())
            End Get
        End Property
        
        Public ReadOnly Property STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM()
            Get
                Me.RaiseExceptionIfNecessary
                ' Slot 1 holds the stock rows, so this property needs a result array with at least
                ' two entries.
                Return CType(Me.results(1),ZOMS_S_STOCKONHAND_ECOMM())
            End Get
        End Property
    End Class
    
End Namespace
