' Defines the XML request and response shapes for an article-characteristics lookup, along with
' the event arguments that carry its asynchronous result. A request lists article numbers and
' key/value characteristic pairs, plus a from/to date-time pair kept as plain strings. A response
' gives each article's number with its characteristics, each holding a key, a value and their
' descriptions. The XmlSerializer attributes fix element names and leave child elements
' unqualified, so renaming a property or array item changes what goes over the wire. The
' completed-event arguments hold the raw results array and return its first entry as the response
' articles.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_QAS_Article_Characteristic
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://erp.example/SAP_I067/MDT/Article_Char_Web_Service/IB")>  _
    Public Class DT_Article_Characteristics_RequestInputs
        
        ''' <summary>
        ''' Serialized as an Articles wrapper holding one unqualified ArticleNo element per entry;
        ''' because IsNullable is false on the items, a Nothing entry is left out rather than
        ''' written as a nil element.
        ''' </summary>
        Private articlesField() As String
        
        ''' <summary>
        ''' Key/value pairs sent with the articles; each is written as a Characteristic element
        ''' inside a Characteristics wrapper.
        ''' </summary>
        Private characteristicsField() As DT_Article_Characteristics_RequestInputsCharacteristic
        
        ''' <summary>
        ''' Start of the date-time window, kept as a string, so the text goes out exactly as the
        ''' caller formatted it; nothing here parses it or checks its range.
        ''' </summary>
        Private dateTimeFromField As String
        
        ''' <summary>
        ''' End of the window; nothing checks that it falls after DateTimeFrom, so keeping the two
        ''' in order is up to the caller.
        ''' </summary>
        Private dateTimeToField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("ArticleNo", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Articles() As String()
            Get
                ' Returns the stored array itself, so any change the caller makes to its elements
                ' shows up in the next serialization.
                Return Me.articlesField
            End Get
            Set
                ' Nothing is accepted here; the serializer then omits the Articles wrapper
                ' entirely instead of writing an empty one.
                Me.articlesField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Characteristic", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Characteristics() As DT_Article_Characteristics_RequestInputsCharacteristic()
            Get
                Return Me.characteristicsField
            End Get
            Set
                Me.characteristicsField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DateTimeFrom() As String
            Get
                Return Me.dateTimeFromField
            End Get
            Set
                Me.dateTimeFromField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property DateTimeTo() As String
            Get
                Return Me.dateTimeToField
            End Get
            Set
                Me.dateTimeToField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://erp.example/SAP_I067/MDT/Article_Char_Web_Service/IB")>  _
    Public Class DT_Article_Characteristics_RequestInputsCharacteristic
        
        ''' <summary>
        ''' Key half of one request pair; Key and Value together form a single Characteristic
        ''' element.
        ''' </summary>
        Private keyField As String
        
        ''' <summary>
        ''' Plain string with no validation; a Nothing value is left out of the XML instead of being
        ''' sent as empty.
        ''' </summary>
        Private valueField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Key() As String
            Get
                Return Me.keyField
            End Get
            Set
                Me.keyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://erp.example/SAP_I067/MDT/Article_Char_Web_Service/IB")>  _
    Public Class DT_Article_Characteristics_ResponseArticle
        
        ''' <summary>
        ''' Identifies the article that the characteristics below belong to.
        ''' </summary>
        Private articleNoField As String
        
        ''' <summary>
        ''' Filled from a Characteristics wrapper of Characteristic items; when the wrapper is
        ''' absent from the reply, this stays Nothing, so callers need a null check before looping
        ''' over it.
        ''' </summary>
        Private characteristicsField() As DT_Article_Characteristics_ResponseArticleCharacteristic
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ArticleNo() As String
            Get
                Return Me.articleNoField
            End Get
            Set
                Me.articleNoField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Characteristic", Form:=System.Xml.Schema.XmlSchemaForm.Unqualified, IsNullable:=false)>  _
        Public Property Characteristics() As DT_Article_Characteristics_ResponseArticleCharacteristic()
            Get
                Return Me.characteristicsField
            End Get
            Set
                ' Assigning a new array replaces the old one by reference.
                Me.characteristicsField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://erp.example/SAP_I067/MDT/Article_Char_Web_Service/IB")>  _
    Public Class DT_Article_Characteristics_ResponseArticleCharacteristic
        
        ''' <summary>
        ''' Same Key and Value pair as in the request, extended with the two description fields
        ''' below.
        ''' </summary>
        Private keyField As String
        
        Private valueField As String
        
        ''' <summary>
        ''' Descriptive text for the key, read from the KeyDescription element; it stays Nothing
        ''' when the element is absent.
        ''' </summary>
        Private keyDescriptionField As String
        
        ''' <summary>
        ''' Descriptive text for the value; it is independent of KeyDescription, so either one can
        ''' be present without the other.
        ''' </summary>
        Private valueDescriptionField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Key() As String
            Get
                Return Me.keyField
            End Get
            Set
                Me.keyField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property Value() As String
            Get
                Return Me.valueField
            End Get
            Set
                Me.valueField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property KeyDescription() As String
            Get
                Return Me.keyDescriptionField
            End Get
            Set
                Me.keyDescriptionField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(Form:=System.Xml.Schema.XmlSchemaForm.Unqualified)>  _
        Public Property ValueDescription() As String
            Get
                Return Me.valueDescriptionField
            End Get
            Set
                Me.valueDescriptionField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0")>  _
    Public Delegate Sub SI_Article_Characteristics_Sync_OutCompletedEventHandler(ByVal sender As Object, ByVal e As SI_Article_Characteristics_Sync_OutCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_Article_Characteristics_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw outcome of the completed call, as handed to the constructor; Result reads only index
        ''' 0.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in the same assembly can create these arguments. The base class
        ''' keeps the exception, the cancelled flag and the user state that
        ''' RaiseExceptionIfNecessary later checks.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As DT_Article_Characteristics_ResponseArticle()
            Get
                ' Runs before the cast: a cancelled call raises InvalidOperationException, and a
                ' failed one raises the stored error wrapped in TargetInvocationException. Reading
                ' Result after an unsuccessful call therefore throws instead of returning a value.
                Me.RaiseExceptionIfNecessary
                ' Casts the first element to the article array. A results array that is Nothing or
                ' empty, or whose first entry has another type, makes this line throw.
                Return CType(Me.results(0),DT_Article_Characteristics_ResponseArticle())
            End Get
        End Property
    End Class
End Namespace
