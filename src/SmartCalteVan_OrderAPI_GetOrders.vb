#Region "CalteVan"
''' <summary>
''' Reply of getorders / getorderdetails: the success flag as text, the error of a failed call and
''' the orders of the page.
''' </summary>
Public Class SmartCalteVan_OrderAPI_GetOrders
    ''' <summary>
    ''' Success is text, not Boolean, so it holds whatever string the reply carries and is compared
    ''' as such.
    ''' </summary>
    Public Property Success As String
    ''' <summary>
    ''' Bracketed because Error is a Visual Basic keyword; it holds the code and message of a failed
    ''' call and is Nothing when none was given.
    ''' </summary>
    Public Property [Error] As SmartCalteVan_Error
    ''' <summary>
    ''' Nothing until set; no empty list is created here, so code reading the orders must allow for
    ''' a reply that leaves it unset.
    ''' </summary>
    Public Property Data As List(Of SmartCalteVan_OrderAPI_GetOrders_Orders)
    Public Sub New()
    End Sub
End Class
''' <summary>
''' One order as the API reports it: buyer, payment and shipping details, money fields, status,
''' channel, and its product and totals lines.
''' </summary>
Public Class SmartCalteVan_OrderAPI_GetOrders_Orders
    Public Property Order_Id As String
    Public Property Invoice_No As String
    Public Property Customer_ID As String
    Public Property FirstName As String
    Public Property LastName As String
    Public Property Telephone As String
    Public Property Fax As String
    Public Property Email As String
    Public Property Order_Status As String
    Public Property Remark_Status As String
    Public Property Remark_Status_Id As String
    Public Property Payment_FirstName As String
    Public Property Payment_LastName As String
    Public Property Payment_Company As String
    Public Property Payment_Company_Id As String
    Public Property Payment_Address_1 As String
    Public Property Payment_Address_2 As String
    Public Property Payment_Postcode As String
    Public Property Payment_City As String
    Public Property Payment_Zone_Id As String
    Public Property Payment_Zone As String
    Public Property Payment_Country_Id As String
    Public Property Payment_Country As String
    Public Property Payment_Address_Format As String
    Public Property Payment_Method As String
    Public Property Shipping_FirstName As String
    Public Property Shipping_LastName As String
    Public Property Shipping_Company As String
    Public Property Shipping_Telephone As String
    Public Property Shipping_Address_1 As String
    Public Property Shipping_Address_2 As String
    Public Property Shipping_Postcode As String
    Public Property Shipping_City As String
    Public Property Shipping_Zone As String
    Public Property Shipping_Country As String
    Public Property Shipping_Method As String
    Public Property Shipping_Code As String
    Public Property Comment As String
    ''' <summary>
    ''' Total, Sub_Total, Shipping_Total and Currency_Value are all text, so any arithmetic needs a
    ''' parse first and an empty value has to be handled before it.
    ''' </summary>
    Public Property Total As String
    Public Property Currency_Id As String
    Public Property Currency_Code As String
    Public Property Currency_Value As String
    Public Property Date_Added As String
    Public Property Order_Weight As String
    Public Property Marketplace_Order_Id As String
    Public Property Channel_Name As String
    Public Property Shipping_Total As String
    Public Property Tax_Enable As String
    Public Property Tax_Type As String
    Public Property Sub_Total As String
    ''' <summary>
    ''' Products and Totals have no initial list and stay Nothing until set.
    ''' </summary>
    Public Property Products As List(Of SmartCalteVan_OrderAPI_GetOrders_Orders_Products)
    Public Property Totals As List(Of SmartCalteVan_OrderAPI_GetOrders_Orders_Totals)
    Public Sub New()
    End Sub
End Class
''' <summary>
''' One bought product of an order; quantity, unit and total price and GST are kept as text.
''' </summary>
Public Class SmartCalteVan_OrderAPI_GetOrders_Orders_Products
    Public Property Product_Id As String
    Public Property Name As String
    Public Property Additional_Info As String
    Public Property Quantity As String
    Public Property Currency_Code As String
    Public Property Currency_Value As String
    Public Property Unit_Price As String
    Public Property Total_Price As String
    Public Property GST As String
    ''' <summary>
    ''' Bracketed because Option is a Visual Basic keyword; each entry pairs an option value ID with
    ''' its SKU.
    ''' </summary>
    Public Property [Option] As List(Of SmartCalteVan_OrderAPI_GetOrders_Orders_Products_Option)
    Public Sub New()
    End Sub
End Class
Public Class SmartCalteVan_OrderAPI_GetOrders_Orders_Products_Option
    Public Property SKU As String
    Public Property Option_Value_Id As String
    Public Sub New()
    End Sub
End Class
''' <summary>
''' One totals line of an order; Code, Title, Text and Value are separate strings, and none is
''' parsed here.
''' </summary>
Public Class SmartCalteVan_OrderAPI_GetOrders_Orders_Totals
    Public Property Code As String
    Public Property Title As String
    Public Property Text As String
    Public Property Value As String
    Public Sub New()
    End Sub
End Class
''' <summary>
''' Body of the single-order lookup: the order IDs to read.
''' </summary>
Public Class SmartCalteVan_OrderAPI_GetOrders_Params
    ''' <summary>
    ''' Starts as an empty list; each order ID to read is added to it before the body is sent.
    ''' </summary>
    Public Property post_order_id As New List(Of String)
    Public Sub New()
    End Sub
End Class
''' <summary>
''' Body of the paged date lookups (dd-MM-yyyy dates; page and limit per page).
''' </summary>
Public Class SmartCalteVan_OrderAPI_GetOrders_Date
    ''' <summary>
    ''' The three date filters are strings, not Date values, so the text format is fixed by whoever
    ''' fills them.
    ''' </summary>
    Public Property filter_date_added_from As String
    Public Property filter_date_added_to As String
    Public Property filter_date_added_on As String
    ''' <summary>
    ''' page is held as text while limit is an Integer, so the two are filled differently.
    ''' </summary>
    Public Property page As String
    Public Property limit As Integer
    Public Sub New()
    End Sub
End Class
''' <summary>
''' Reply of getsuccessorders; only the success flag is read.
''' </summary>
Public Class SmartCalteVan_OrderAPI_GetSuccessOrders
    ''' <summary>
    ''' Only Success is kept; no other part of this reply is held.
    ''' </summary>
    Public Property Success As String
    Public Sub New()
    End Sub
End Class
#End Region
