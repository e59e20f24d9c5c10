' Holds one page of Magento orders with the total count reported.
Imports System.ComponentModel.DataAnnotations.Schema

Public Class SmartMagento_OrderAPI_GetOrders

    Public Property items As List(Of SmartMagento_OrderAPI_GetOrders_Order)
    Public Property total_count As Integer

End Class
