' Exposes calls that fetch Xilnex locations and sales for one store. Each call builds a fresh
' request object from the held SmartXilnexStore and returns that request's parsed response.
Imports System.Data.SqlClient
Imports ValbeRo.Xilnex.POCO
Imports ValbeRo.Xilnex.Request

Namespace Xilnex
Public Class SmartXilnexManager

    Dim _XilnexStoreInfo As SmartXilnexStore
    Dim _mySqlConnection As SqlConnection

    Sub New(paramXilnexStore As SmartXilnexStore, paramConnection As SqlConnection)
        _mySqlConnection = paramConnection
        _XilnexStoreInfo = paramXilnexStore
    End Sub

    Public Function GetAllLocation() As GetAllLocationApiResponse
        Dim oRequest As GetAllLocationRequest = New GetAllLocationRequest(_XilnexStoreInfo)
        Dim oResponse As GetAllLocationApiResponse = oRequest.DoRequest()
        Return oResponse
    End Function

    ''' <summary>
    ''' Outlet ID and timestamp pass unchanged to GetOrderRequest.DoRequest, which gets the store
    ''' settings through its constructor.
    ''' </summary>
    Public Function SyncSales(paramXilnexOutletId As String, paramXilnexTimestamp As String) As GetSalesApiResponse
        Dim oRequest As GetOrderRequest = New GetOrderRequest(_XilnexStoreInfo)
        Dim oResponse As GetSalesApiResponse = oRequest.DoRequest(paramXilnexOutletId, paramXilnexTimestamp)
        Return oResponse
    End Function

End Class
End Namespace
