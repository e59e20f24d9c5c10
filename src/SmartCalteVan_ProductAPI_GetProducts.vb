#Region "CalteVan"
''' <summary>
''' Reply of getproductsbypage: the success flag as text and the products of the page.
''' </summary>
Public Class SmartCalteVan_ProductAPI_GetProducts
    ''' <summary>
    ''' Success is kept as text, and Data is Nothing until set.
    ''' </summary>
    Public Property Success As String
    Public Property Data As List(Of SmartCalteVan_ProductAPI_GetProducts_Product)
    Public Sub New()
    End Sub
End Class
''' <summary>
''' Reply of getproduct: one product.
''' </summary>
Public Class SmartCalteVan_ProductAPI_GetProductByProductID
    ''' <summary>
    ''' Same flag as the paged reply, but Data here holds a single product, not a list.
    ''' </summary>
    Public Property Success As String
    Public Property Data As SmartCalteVan_ProductAPI_GetProducts_Product
    Public Sub New()
    End Sub
End Class
''' <summary>
''' All values are text, including prices, cost, quantities, weights, sizes and dates, so callers
''' parse them before any arithmetic or comparison.
''' </summary>
Public Class SmartCalteVan_ProductAPI_GetProducts_Product
    Public Property Id As String
    Public Property SKUModel As String
    Public Property Manufacturer As String
    Public Property Quantity As String
    Public Property Product_Price As String
    Public Property Selling_Price As String
    Public Property Cost As String
    Public Property Status As String
    Public Property Stock_Status As String
    Public Property Subtract As String
    Public Property Minimum As String
    Public Property Maximum As String
    Public Property PreOrder As String
    Public Property Free_Shipping As String
    Public Property Required_Shipping As String
    Public Property GST_Status As String
    Public Property Tax_Class_Id As String
    Public Property Tax_Class_Name As String
    Public Property Main_Image As String
    ''' <summary>
    ''' Further images as plain strings, held apart from Main_Image; Nothing until set.
    ''' </summary>
    Public Property Product_Images As List(Of String)
    Public Property Weight As String
    Public Property Weight_Class As String
    Public Property Length As String
    Public Property Length_Class As String
    Public Property Width As String
    Public Property Height As String
    Public Property SEO_Keyword As String
    Public Property Date_Added As String
    Public Property Date_Modified As String
    ''' <summary>
    ''' Category, Product_Description and Options get no initial list, so each may be Nothing.
    ''' </summary>
    Public Property Category As List(Of SmartCalteVan_ProductAPI_GetProducts_Product_Category)
    ''' <summary>
    ''' One entry per language, told apart by Language_Id.
    ''' </summary>
    Public Property Product_Description As List(Of SmartCalteVan_ProductAPI_GetProducts_Product_Description)
    Public Property Options As List(Of SmartCalteVan_ProductAPI_GetProducts_Product_Options)
    Public Sub New()
    End Sub
End Class
Public Class SmartCalteVan_ProductAPI_GetProducts_Product_Category
    Public Property Category_Id As String
    Public Property Name As String
    Public Sub New()
    End Sub
End Class
Public Class SmartCalteVan_ProductAPI_GetProducts_Product_Description
    Public Property Language_Id As String
    Public Property Name As String
    Public Property Description As String
    Public Property Meta_Description As String
    Public Property Meta_Keyword As String
    Public Property Tag As String
    Public Property Page_Title As String
    Public Property Highlight As String
    Public Property WhatBox As String
    Public Sub New()
    End Sub
End Class
''' <summary>
''' One option of the product; Option_Value lists the choices under it.
''' </summary>
Public Class SmartCalteVan_ProductAPI_GetProducts_Product_Options
    Public Property Product_Option_Id As String
    Public Property Option_Id As String
    Public Property Name As String
    Public Property Type As String
    Public Property Required As String
    Public Property Option_Value As List(Of SmartCalteVan_ProductAPI_GetProducts_Product_Options_Value)
    Public Sub New()
    End Sub
End Class
''' <summary>
''' One choice of an option, with its own SKU, stock, price and weight; Price_Prefix is kept apart
''' from Price, both as text.
''' </summary>
Public Class SmartCalteVan_ProductAPI_GetProducts_Product_Options_Value
    Public Property Product_Option_Value_Id As String
    Public Property Option_value_Id As String
    Public Property Name As String
    Public Property Option_SKU As String
    Public Property Quantity As String
    Public Property Subtract As String
    Public Property Price As String
    Public Property Price_Prefix As String
    Public Property Weight As String
    Public Sub New()
    End Sub
End Class
#End Region
