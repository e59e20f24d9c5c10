' Extends AcCSM with lists of order items and order payments, each initialised empty rather than
' Nothing.
Imports ValbeRo.EldeNix.DynaMod.Models

Namespace Xilnex
Public Class AcCSM_v2
    Inherits AcCSM

    Public Property OrderItem As List(Of AcCSD) = New List(Of AcCSD)
    Public Property OrderPayment As List(Of AcCSMPayment) = New List(Of AcCSMPayment)
End Class
End Namespace
