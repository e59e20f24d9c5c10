''' <summary>
''' Holds one order record for the SG_ fields, with header data (customer, payment and shipping
''' addresses, currency, totals, audit fields) and the data of a single line item in the same flat
''' object. Nothing is computed here: the constructor only fills in defaults, and callers read and
''' write the properties directly. An order with several items would need one instance per item,
''' each repeating the header values.
''' </summary>
Public Class AcCalteVanOrder

    Public Property AcCalteVanOrderMID As String
    Public Property AcCalteVanStoreID As String
    Public Property AcCompanyID As String
    Public Property SG_Order_ID As String
    Public Property SG_Invoice_No As String
    Public Property SG_Customer_ID As String
    Public Property SG_FirstName As String
    Public Property SG_Lastname As String
    Public Property SG_Telephone As String
    Public Property SG_Fax As String
    Public Property SG_Email As String
    Public Property SG_Order_Status As String
    Public Property SG_Remark_Status As String
    Public Property SG_Remark_Status_ID As String
    Public Property SG_Payment_Firstname As String
    Public Property SG_Payment_Lastname As String
    Public Property SG_Payment_Company As String
    Public Property SG_Payment_Company_Id As String
    Public Property SG_Payment_Address_1 As String
    Public Property SG_Payment_Address_2 As String
    Public Property SG_Payment_Postcode As String
    Public Property SG_Payment_City As String
    Public Property SG_Payment_Zone_Id As String
    Public Property SG_Payment_Zone As String
    Public Property SG_Payment_Country_Id As String
    Public Property SG_Payment_Country As String
    Public Property SG_Payment_Address_Format As String
    Public Property SG_Payment_Method As String
    Public Property SG_Shipping_FirstName As String
    Public Property SG_Shipping_LastName As String
    Public Property SG_Shipping_Company As String
    Public Property SG_Shipping_Telephone As String
    Public Property SG_Shipping_Address_1 As String
    Public Property SG_Shipping_Address_2 As String
    Public Property SG_Shipping_Postcode As String
    Public Property SG_Shipping_City As String
    Public Property SG_Shipping_Zone As String
    Public Property SG_Shipping_Country As String
    Public Property SG_Shipping_Method As String
    Public Property SG_Shipping_Code As String
    Public Property SG_Comment As String
    ''' <summary>
    ''' SG_Total, SG_Sub_Total and SG_Currency_Value are Decimal, but SG_Shipping_Total and
    ''' SG_Order_Weight are strings, so callers have to parse those two before any arithmetic and
    ''' cope with empty or non-numeric text.
    ''' </summary>
    Public Property SG_Total As Decimal
    Public Property SG_Currency_Id As String
    Public Property SG_Currency_Code As String
    Public Property SG_Currency_Value As Decimal
    ''' <summary>
    ''' Each DateTime property starts at 1 January 1899 rather than DateTime.MinValue, so code that
    ''' checks whether a date was ever set must compare against that constructor value.
    ''' </summary>
    Public Property SG_Date_Added As DateTime
    Public Property SG_Order_Weight As String
    Public Property SG_Marketplace_Order_Id As String
    Public Property SG_Channel_Name As String
    Public Property SG_Shipping_Total As String
    Public Property SG_Tax_Enable As String
    Public Property SG_Tax_Type As String
    Public Property SG_Sub_Total As Decimal
    Public Property OrderDate As DateTime
    Public Property CreateBy As String
    Public Property CreateDate As DateTime
    Public Property EditBy As String
    Public Property EditDate As DateTime
    ''' <summary>
    ''' Stamp is a plain Integer that starts at 0; nothing in this class changes it after
    ''' construction.
    ''' </summary>
    Public Property Stamp As Integer
    ''' <summary>
    ''' From AcCalteVanOrderDID through SG_Option_Value_ID the properties describe one line item,
    ''' while the properties above describe the order header.
    ''' </summary>
    Public Property AcCalteVanOrderDID As String
    Public Property ItemNo As Integer
    Public Property AcStockID As String
    Public Property AcStockUOMID As String
    Public Property SG_Product_Id As String
    Public Property SG_Name As String
    Public Property SG_Additional_Info As String
    ''' <summary>
    ''' SG_Quantity is a string, unlike the Decimal unit and total prices below it, so a quantity
    ''' times unit price check needs a parse that can fail on an empty default.
    ''' </summary>
    Public Property SG_Quantity As String
    Public Property SG_Unit_Price As Decimal
    Public Property SG_Total_Price As Decimal
    Public Property SG_GST As Decimal
    Public Property SG_Variant_SKU As String
    Public Property SG_Option_Value_ID As String

    ''' <summary>
    ''' Sets each property to a non-Nothing default, so string properties can be used without null
    ''' checks until a caller assigns Nothing.
    ''' </summary>
    Public Sub New()
        ' Strings default to String.Empty, which cannot be told apart from a real empty value
        ' coming from the source data.
        AcCalteVanOrderMID = String.Empty
        AcCalteVanStoreID = String.Empty
        AcCompanyID = String.Empty
        SG_Order_ID = String.Empty
        SG_Invoice_No = String.Empty
        SG_Customer_ID = String.Empty
        SG_FirstName = String.Empty
        SG_Lastname = String.Empty
        SG_Telephone = String.Empty
        SG_Fax = String.Empty
        SG_Email = String.Empty
        SG_Order_Status = String.Empty
        SG_Remark_Status = String.Empty
        SG_Remark_Status_ID = String.Empty
        SG_Payment_Firstname = String.Empty
        SG_Payment_Lastname = String.Empty
        SG_Payment_Company = String.Empty
        SG_Payment_Company_Id = String.Empty
        SG_Payment_Address_1 = String.Empty
        SG_Payment_Address_2 = String.Empty
        SG_Payment_Postcode = String.Empty
        SG_Payment_City = String.Empty
        SG_Payment_Zone_Id = String.Empty
        SG_Payment_Zone = String.Empty
        SG_Payment_Country_Id = String.Empty
        SG_Payment_Country = String.Empty
        SG_Payment_Address_Format = String.Empty
        SG_Payment_Method = String.Empty
        SG_Shipping_FirstName = String.Empty
        SG_Shipping_LastName = String.Empty
        SG_Shipping_Company = String.Empty
        SG_Shipping_Telephone = String.Empty
        SG_Shipping_Address_1 = String.Empty
        SG_Shipping_Address_2 = String.Empty
        SG_Shipping_Postcode = String.Empty
        SG_Shipping_City = String.Empty
        SG_Shipping_Zone = String.Empty
        SG_Shipping_Country = String.Empty
        SG_Shipping_Method = String.Empty
        SG_Shipping_Code = String.Empty
        SG_Comment = String.Empty
        ' Decimal amounts start at zero, so an untouched instance reports a zero order total and a
        ' zero sub-total.
        SG_Total = Decimal.Zero
        SG_Currency_Id = String.Empty
        SG_Currency_Code = String.Empty
        SG_Currency_Value = Decimal.Zero
        ' The same 1899-01-01 value is used for SG_Date_Added, OrderDate, CreateDate and EditDate,
        ' so any unset-date check has to match it exactly.
        SG_Date_Added = New DateTime(1899, 1, 1)
        SG_Order_Weight = String.Empty
        SG_Marketplace_Order_Id = String.Empty
        SG_Channel_Name = String.Empty
        SG_Shipping_Total = String.Empty
        SG_Tax_Enable = String.Empty
        SG_Tax_Type = String.Empty
        SG_Sub_Total = Decimal.Zero
        OrderDate = New DateTime(1899, 1, 1)
        CreateBy = String.Empty
        CreateDate = New DateTime(1899, 1, 1)
        EditBy = String.Empty
        EditDate = New DateTime(1899, 1, 1)
        Stamp = 0
        AcCalteVanOrderDID = String.Empty
        ' ItemNo starts at 0, so a caller numbering line items has to assign it explicitly.
        ItemNo = 0
        AcStockID = String.Empty
        AcStockUOMID = String.Empty
        SG_Product_Id = String.Empty
        SG_Name = String.Empty
        SG_Additional_Info = String.Empty
        SG_Quantity = String.Empty
        SG_Unit_Price = Decimal.Zero
        SG_Total_Price = Decimal.Zero
        SG_GST = Decimal.Zero
        SG_Variant_SKU = String.Empty
        ' The last default matches the last property declared, so a new property needs its own
        ' line here or it will start as Nothing or zero.
        SG_Option_Value_ID = String.Empty
    End Sub

End Class
