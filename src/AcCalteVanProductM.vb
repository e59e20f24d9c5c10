''' <summary>
''' One CalteVan store product, or one variant of it, as saved to AcCalteVanProductM. The SG_
''' fields are copied from the store API; a product with variants is saved once per variant value.
''' </summary>
Public Class AcCalteVanProductM

    ''' <summary>
    ''' Key of the saved row; since each variant value is saved as its own row, a product with
    ''' several variants has several of these IDs.
    ''' </summary>
    Public Property AcCalteVanProductMID As String
    Public Property AcCalteVanStoreID As String
    Public Property AcCompanyID As String
    ''' <summary>
    ''' AcStockID and AcStockUOMID carry no SG_ prefix, so they are not among the values copied from
    ''' the store API; they sit beside the store values on the same row.
    ''' </summary>
    Public Property AcStockID As String
    Public Property AcStockUOMID As String
    ''' <summary>
    ''' Decimal and Integer fields default to zero and Date fields to Date.MinValue, so a field that
    ''' is never filled reaches the save as that default rather than as Nothing.
    ''' </summary>
    Public Property SG_Product_Price As Decimal
    Public Property SG_Date_Added As Date
    Public Property SG_JsonResult As String
    Public Property SG_Quantity As Integer
    ''' <summary>
    ''' The SG_Variant_ fields hold the one variant value a row stands for, while the product-level
    ''' fields beside them repeat on each row of that product.
    ''' </summary>
    Public Property SG_Variant_Price_Prefix As String
    Public Property SG_Variant_Quantity As Integer
    Public Property SG_Date_Modified As Date
    Public Property SG_Subtract As Integer
    Public Property SG_Variant_Product_Option_Value_ID As String
    ''' <summary>
    ''' Held as text while SG_Subtract is an Integer, so copying one into the other needs a
    ''' conversion.
    ''' </summary>
    Public Property SG_Variant_Subtract As String
    Public Property SG_Category_ID As String
    Public Property SG_Category_Name As String
    Public Property SG_Cost As Decimal
    Public Property SG_Free_Shipping As Integer
    Public Property SG_GST_Status As String
    Public Property SG_Height As Decimal
    Public Property SG_ID As String
    ''' <summary>
    ''' Eight fixed image slots besides SG_Main_Image; this object has room for no more images than
    ''' these.
    ''' </summary>
    Public Property SG_Image_1 As String
    Public Property SG_Image_2 As String
    Public Property SG_Image_3 As String
    Public Property SG_Image_4 As String
    Public Property SG_Image_5 As String
    Public Property SG_Image_6 As String
    Public Property SG_Image_7 As String
    Public Property SG_Image_8 As String
    Public Property SG_Length As Decimal
    Public Property SG_Length_Class As String
    Public Property SG_Main_Image As String
    Public Property SG_Manufacturer As String
    Public Property SG_Maximum As Integer
    Public Property SG_Minimum As Integer
    ''' <summary>
    ''' The SG_Option_ fields describe the option that the row's variant value belongs to, and, like
    ''' the product fields, they repeat on each variant row.
    ''' </summary>
    Public Property SG_Option_ID As String
    Public Property SG_Option_Name As String
    Public Property SG_Option_Product_Option_ID As String
    Public Property SG_Option_Required As String
    Public Property SG_Option_Type As String
    Public Property SG_Original_Product_Price As Decimal
    Public Property SG_PreOrder As Integer
    Public Property SG_Product_Description As String
    Public Property SG_Product_Highlight As String
    Public Property SG_Product_Language_Id As Integer
    Public Property SG_Product_Meta_Description As String
    Public Property SG_Product_Meta_Keyword As String
    Public Property SG_Product_Name As String
    Public Property SG_Product_Page_Title As String
    Public Property SG_Product_Tag As String
    Public Property SG_Product_WhatBox As String
    Public Property SG_Required_Shipping As Integer
    Public Property SG_Selling_Price As Decimal
    Public Property SG_SEO_Keyword As String
    Public Property SG_SKU_Model As String
    Public Property SG_Status As Integer
    Public Property SG_Stock_Status As String
    Public Property SG_Tax_Class_Id As String
    Public Property SG_Tax_Class_Name As String
    Public Property SG_Variant_Option_Value_ID As String
    Public Property SG_Variant_Price As Decimal
    Public Property SG_Variant_Radio As String
    Public Property SG_Variant_SKU As String
    Public Property SG_Variant_Weight As Decimal
    Public Property SG_Weight As Decimal
    Public Property SG_Weight_Class As String
    Public Property SG_Width As Decimal
    ''' <summary>
    ''' CreateBy through Stamp carry no SG_ prefix, so they are not among the values copied from the
    ''' store API.
    ''' </summary>
    Public Property CreateBy As String
    Public Property CreateDate As Date
    Public Property EditBy As String
    Public Property EditDate As Date
    Public Property Stamp As Integer

End Class
