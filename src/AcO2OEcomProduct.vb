''' <summary>
''' One O2O e-commerce store product as saved to AcO2OEcomProductM. The O2OEcom_ fields are copied
''' from the store API.
''' </summary>
Public Class AcO2OEcomProductM

    Public Property AcO2OEcomProductMID As String
    Public Property AcCompanyID As String
    Public Property AcO2OEcomStoreID As String
    ''' <summary>
    ''' The same pair of AcStockID and AcStockUOMID appears on AcO2OEcomProductOption, so an option
    ''' row can name the same stock and unit as its product row.
    ''' </summary>
    Public Property AcStockID As String
    Public Property AcStockUOMID As String
    Public Property O2OEcom_ID As String
    Public Property O2OEcom_Has_Options As String
    Public Property O2OEcom_Currency_Code As String
    ''' <summary>
    ''' O2OEcom_Currency_ID is an Integer while O2OEcom_Currency_Value is kept as text, so the value
    ''' needs a parse before any arithmetic.
    ''' </summary>
    Public Property O2OEcom_Currency_ID As Integer
    Public Property O2OEcom_Currency_Value As String
    ''' <summary>
    ''' The three Date fields are value types: one that is left unset holds Date.MinValue, not
    ''' Nothing.
    ''' </summary>
    Public Property O2OEcom_Date_Added As Date
    Public Property O2OEcom_Date_Available As Date
    Public Property O2OEcom_Date_Modified As Date
    Public Property O2OEcom_Description As String
    Public Property O2OEcom_EAN As String
    ''' <summary>
    ''' Height, Length, Weight and Width are text here, while O2OEcom_Price and O2OEcom_Tax_Value
    ''' are Decimal. Arithmetic on the sizes needs a parse first. An unset size is Nothing, while an
    ''' unset price is 0.
    ''' </summary>
    Public Property O2OEcom_Height As String
    Public Property O2OEcom_Image As String
    Public Property O2OEcom_ISBN As String
    Public Property O2OEcom_JAN As String
    Public Property O2OEcom_Keyword As String
    Public Property O2OEcom_Language_ID As String
    Public Property O2OEcom_Length As String
    Public Property O2OEcom_Length_Class As String
    Public Property O2OEcom_Length_Class_ID As Integer
    Public Property O2OEcom_Location As String
    Public Property O2OEcom_Manufacturer As String
    Public Property O2OEcom_Manufacturer_ID As String
    Public Property O2OEcom_Meta_Description As String
    Public Property O2OEcom_Meta_Keyword As String
    Public Property O2OEcom_Minimum As Integer
    Public Property O2OEcom_Model As String
    Public Property O2OEcom_MPN As String
    Public Property O2OEcom_Name As String
    Public Property O2OEcom_Points As Integer
    ''' <summary>
    ''' O2OEcom_Price holds the number and O2OEcom_Price_Formatted holds display text. The two are
    ''' separate properties and nothing in this class keeps them in step.
    ''' </summary>
    Public Property O2OEcom_Price As Decimal
    Public Property O2OEcom_Price_Formatted As String
    Public Property O2OEcom_Quantity As Integer
    Public Property O2OEcom_Rating As Integer
    Public Property O2OEcom_Reward As Integer
    Public Property O2OEcom_Shipping As Integer
    Public Property O2OEcom_SKU As String
    Public Property O2OEcom_Sort_Order As Integer
    Public Property O2OEcom_Status As Integer
    Public Property O2OEcom_Stock_Status As String
    Public Property O2OEcom_Subtract As Integer
    Public Property O2OEcom_Tag As String
    Public Property O2OEcom_Tax_Class_ID As Integer
    Public Property O2OEcom_Tax_Value As Decimal
    Public Property O2OEcom_UPC As String
    Public Property O2OEcom_Viewed As Integer
    Public Property O2OEcom_Weight As String
    Public Property O2OEcom_Weight_Class As String
    Public Property O2OEcom_Weight_Class_ID As Integer
    Public Property O2OEcom_Width As String
    ''' <summary>
    ''' Nothing here sets it; it starts empty so the save procedure receives a value.
    ''' </summary>
    Public Property O2OEcom_SEO_H1 As String = String.Empty
    ''' <summary>
    ''' CreateBy through Stamp carry no O2OEcom_ prefix, so they are not among the values copied
    ''' from the store API.
    ''' </summary>
    Public Property CreateBy As String
    Public Property CreateDate As Date
    Public Property EditBy As String
    Public Property EditDate As Date
    Public Property Stamp As Integer

End Class

''' <summary>
''' One option value of an O2O e-commerce store product; the option fields repeat for each value.
''' </summary>
Public Class AcO2OEcomProductOption

    ''' <summary>
    ''' Key of one option-value row. The product it belongs to is named by O2OEcom_Product_ID, since
    ''' this class has no field for AcO2OEcomProductMID.
    ''' </summary>
    Public Property AcO2OEcomProductOptionID As String
    Public Property AcCompanyID As String
    Public Property AcO2OEcomStoreID As String
    Public Property AcStockID As String
    Public Property AcStockUOMID As String
    ''' <summary>
    ''' The O2OEcom_OptionValue_ fields are the ones that differ from row to row of the same option.
    ''' </summary>
    Public Property O2OEcom_OptionValue_Image As String
    Public Property O2OEcom_Option_ID As String
    Public Property O2OEcom_Option_Name As String
    Public Property O2OEcom_Option_Product_Option_ID As String
    Public Property O2OEcom_Option_Required As String
    Public Property O2OEcom_Option_Type As String
    Public Property O2OEcom_OptionValue_ID As String
    Public Property O2OEcom_OptionValue_Name As String
    ''' <summary>
    ''' The value's price is text here, unlike the Decimal O2OEcom_Price of the product, and
    ''' O2OEcom_OptionValue_Price_Prefix is held apart from it, so any use that combines them has to
    ''' read both.
    ''' </summary>
    Public Property O2OEcom_OptionValue_Price As String
    Public Property O2OEcom_OptionValue_Price_Formatted As String
    Public Property O2OEcom_OptionValue_Price_Prefix As String
    Public Property O2OEcom_OptionValue_Product_Option_Value_ID As String
    ''' <summary>
    ''' O2OEcom_OptionValue_Quantity is the one Integer field in this class; every other field is
    ''' text.
    ''' </summary>
    Public Property O2OEcom_OptionValue_Quantity As Integer
    Public Property O2OEcom_OptionValue_SKU As String
    Public Property O2OEcom_Product_ID As String

End Class

''' <summary>
''' One value of a store-wide O2O e-commerce product option, as saved to the option master.
''' </summary>
Public Class AcO2OEcomProductOptionsMaster

    ''' <summary>
    ''' It holds no AcStockID or product ID, so a row is tied to a store, an option and a value
    ''' rather than to one product.
    ''' </summary>
    Public Property AcCompanyID As String
    Public Property AcO2OEcomStoreID As String
    Public Property O2OEcom_Option_ID As String
    Public Property O2OEcom_Option_Name As String
    ''' <summary>
    ''' Sort orders are text, so ordering by them compares characters: "10" sorts before "9" unless
    ''' the values are parsed first.
    ''' </summary>
    Public Property O2OEcom_Option_Sort_Order As String
    Public Property O2OEcom_OptionValue_ID As String
    Public Property O2OEcom_OptionValue_Image As String
    ''' <summary>
    ''' Only the option value carries a language ID; the option fields here have none.
    ''' </summary>
    Public Property O2OEcom_OptionValue_Language_ID As String
    Public Property O2OEcom_OptionValue_Name As String
    Public Property O2OEcom_OptionValue_Sort_Order As String
    Public Property O2OEcom_OptionValue_Thumb As String

End Class
