Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WelviDex_PROD_Quantity_ECOMM_EStore
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "4.8.3928.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SI_SOH_ECOMM_Sync_OutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property LOG_MESSAGE() As BAPIRETURN()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),BAPIRETURN())
            End Get
        End Property
        
        Public ReadOnly Property STOCKONHAND_ECOMM() As ZOMS_S_STOCKONHAND_ECOMM()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),ZOMS_S_STOCKONHAND_ECOMM())
            End Get
        End Property
    End Class
    
End Namespace
