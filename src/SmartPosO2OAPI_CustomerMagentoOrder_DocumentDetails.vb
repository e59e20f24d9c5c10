''' <summary>
''' Plain data holder for one order line. It has no validation and no logic: every property can be
''' read and written freely. Until assigned, String properties are Nothing, numeric ones are 0, and
''' Date ones are 1/1/0001 12:00:00 AM. The flag-like fields are Strings, so this class does not
''' restrict what values they hold.
''' </summary>
Public Class SmartPosO2OAPI_CustomerMagentoOrder_DocumentDetails


    ''' <summary>
    ''' O2O Order Detail ID
    ''' </summary>
    Public Property AcMagentoOrderDID As String

    ''' <summary>
    ''' O2O Order Master ID
    ''' </summary>
    Public Property AcMagentoOrderMID As String

    ''' <summary>
    ''' O2O Store
    ''' </summary>
    Public Property AcMagentoStoreID As String

    ''' <summary>
    ''' O2O ComppanyID
    ''' </summary>
    Public Property AcCompanyID As String

    ''' <summary>
    ''' O2O Stock Item ID
    ''' </summary>
    Public Property AcStockID As String

    ''' <summary>
    ''' O2O Stock UOM ID
    ''' </summary>
    Public Property AcStockUOMID As String

    ''' <summary>
    ''' Numeric order ID, held as Long, while the Ac… keys above are Strings. Comparing this value
    ''' with those keys needs an explicit conversion.
    ''' </summary>
    Public Property MG_Order_ID As Long

    ' *******************************
    '  ItemNo
    ' 
    Public Property ItemNo As Integer

    ' *******************************
    '  Amount Refunded
    ' 
    Public Property MG_Amount_Refunded As Decimal

    ' *******************************
    '  Applied Rule IDs
    ' 
    Public Property MG_Applied_Rule_IDs As String

    ' *******************************
    '  Base Amount Refunded
    ' 
    Public Property MG_Base_Amount_Refunded As Decimal

    ' *******************************
    '  Base Discount Amount
    ' 
    Public Property MG_Base_Discount_Amount As Decimal

    ' *******************************
    '  Base Discount Invoiced
    ' 
    Public Property MG_Base_Discount_Invoiced As Decimal

    ' *******************************
    '  Base Discount Tax Compensation Amount
    ' 
    Public Property MG_Base_Discount_Tax_Compensation_Amount As Decimal

    ' *******************************
    '  Base Original Price
    ' 
    Public Property MG_Base_Original_Price As Decimal

    ' *******************************
    '  Base Price
    ' 
    Public Property MG_Base_Price As Decimal

    ' *******************************
    '  Base Price Incl. Tax
    ' 
    Public Property MG_Base_Price_Incl_Tax As Decimal

    ' *******************************
    '  Base Row Invoiced
    ' 
    Public Property MG_Base_Row_Invoiced As Decimal

    ' *******************************
    '  Base Row Total
    ' 
    Public Property MG_Base_Row_Total As Decimal

    ' *******************************
    '  Base Row Total Incl. Tax
    ' 
    Public Property MG_Base_Row_Total_Incl_Tax As Decimal

    ' *******************************
    '  Base Tax Amount
    ' 
    Public Property MG_Base_Tax_Amount As Decimal

    ' *******************************
    '  Base Tax Invoiced
    ' 
    Public Property MG_Base_Tax_Invoiced As Decimal

    ' *******************************
    '  Created At
    ' 
    Public Property MG_Created_At As Date

    ' *******************************
    '  Discount Amount
    ' 
    Public Property MG_Discount_Amount As Decimal

    ' *******************************
    '  Discount Invoiced
    ' 
    Public Property MG_Discount_Invoiced As Decimal

    ' *******************************
    '  Discount Percent
    ' 
    Public Property MG_Discount_Percent As Decimal

    ' *******************************
    '  Free Shipping
    ' 
    Public Property MG_Free_Shipping As String

    ' *******************************
    '  Discount Tax Compensation Amount
    ' 
    Public Property MG_Discount_Tax_Compensation_Amount As Decimal

    ' *******************************
    '  Discount Tax Compensation Canceled
    ' 
    Public Property MG_Discount_Tax_Compensation_Canceled As String

    ' *******************************
    '  Is Qty Decimal
    ' 
    Public Property MG_Is_Qty_Decimal As String

    ' *******************************
    '  Is Virtual
    ' 
    Public Property MG_Is_Virtual As String

    ' *******************************
    '  Item ID
    ' 
    Public Property MG_Item_ID As Long

    ' *******************************
    '  Name
    ' 
    Public Property MG_Name As String

    ' *******************************
    '  No Discount
    ' 
    Public Property MG_No_Discount As String

    ' *******************************
    '  Original Price
    ' 
    Public Property MG_Original_Price As Decimal

    ' *******************************
    '  Price
    ' 
    Public Property MG_Price As Decimal

    ' *******************************
    '  Price Incl. Tax
    ' 
    Public Property MG_Price_Incl_Tax As Decimal

    ' *******************************
    '  Product ID
    ' 
    Public Property MG_Product_ID As Long

    ' *******************************
    '  Product Type
    ' 
    Public Property MG_Product_Type As String

    ' *******************************
    '  Qty Canceled
    ' 
    Public Property MG_Qty_Canceled As Integer

    ' *******************************
    '  Qty Invoiced
    ' 
    Public Property MG_Qty_Invoiced As Integer

    ' *******************************
    '  Qty Ordered
    ' 
    Public Property MG_Qty_Ordered As Integer

    ' *******************************
    '  Qty Refunded
    ' 
    Public Property MG_Qty_Refunded As Integer

    ' *******************************
    '  Qty Shipped
    ' 
    Public Property MG_Qty_Shipped As Integer

    ' *******************************
    '  Quote Item ID
    ' 
    Public Property MG_Quote_Item_ID As Long

    ' *******************************
    '  Row Invoiced
    ' 
    Public Property MG_Row_Invoiced As Decimal

    ' *******************************
    '  Row Total
    ' 
    Public Property MG_Row_Total As Decimal

    ' *******************************
    '  Row Total Incl. Tax
    ' 
    Public Property MG_Row_Total_Incl_Tax As Decimal

    ' *******************************
    '  Row Weight
    ' 
    Public Property MG_Row_Weight As Decimal

    ' *******************************
    '  SKU
    ' 
    Public Property MG_SKU As String

    ' *******************************
    '  Store ID
    ' 
    Public Property MG_Store_ID As Integer

    ' *******************************
    '  Tax Amount
    ' 
    Public Property MG_Tax_Amount As Decimal

    ' *******************************
    '  Tax Canceled
    ' 
    Public Property MG_Tax_Canceled As String

    ' *******************************
    '  Tax Invoiced
    ' 
    Public Property MG_Tax_Invoiced As Decimal

    ' *******************************
    '  Tax Percent
    ' 
    Public Property MG_Tax_Percent As Decimal

    ' *******************************
    '  Updated At
    ' 
    Public Property MG_Updated_At As Date

    ' *******************************
    '  Weight
    ' 
    Public Property MG_Weight As Decimal


    ''' <summary>
    ''' Audit fields. Nothing in this class fills them, so whoever creates or edits the line must
    ''' set them.
    ''' </summary>
    Public Property CreateBy As String

    ''' <summary>
    ''' If this is never assigned it stays 1/1/0001, so that value means "not set" rather than a
    ''' real creation time.
    ''' </summary>
    Public Property CreateDate As Date

    Public Property EditBy As String

    ''' <summary>
    ''' Same default as CreateDate: 1/1/0001 means the line has no recorded edit.
    ''' </summary>
    Public Property EditDate As Date

    ''' <summary>
    ''' Revision stamp, starting at 0. Nothing here increments it, so the caller must update it on
    ''' each edit.
    ''' </summary>
    Public Property Stamp As Integer

End Class
