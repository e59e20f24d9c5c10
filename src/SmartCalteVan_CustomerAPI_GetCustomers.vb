#Region "CalteVan"
''' <summary>
''' Reply of getcustomers: the success flag and the customers of the page.
''' </summary>
Public Class SmartCalteVan_CustomerAPI_GetCustomers
    ''' <summary>
    ''' Success stays as the text received, and callers compare it themselves.
    ''' </summary>
    Public Property Success As String
    ''' <summary>
    ''' Unlike addresses below, Data gets no initial list and is Nothing until something sets it.
    ''' </summary>
    Public Property Data As List(Of SmartCalteVan_CustomerAPI_GetCustomers_Customer)
    Public Sub New()
    End Sub
End Class
''' <summary>
''' Every field is held as text, including IDs, dates, status, reward_points and transaction_total,
''' so any sum or comparison needs a parse first and must cope with an empty value.
''' </summary>
Public Class SmartCalteVan_CustomerAPI_GetCustomers_Customer
    Public Property customer_id As String
    Public Property customer_group_id As String
    Public Property customer_group As String
    Public Property name As String
    Public Property email As String
    Public Property telephone As String
    Public Property gender As String
    Public Property birthday_date As String
    Public Property date_added As String
    Public Property status As String
    Public Property reward_points As String
    Public Property transaction_total As String
    ''' <summary>
    ''' Starts as an empty list, so a customer whose addresses are never set still gives a list to
    ''' loop over.
    ''' </summary>
    Public Property addresses As New List(Of SmartCalteVan_CustomerAPI_GetCustomers_Customer_Address)
    Public Sub New()
    End Sub
End Class
Public Class SmartCalteVan_CustomerAPI_GetCustomers_Customer_Address
    Public Property address_id As String
    Public Property firstname As String
    Public Property lastname As String
    Public Property company As String
    Public Property company_id As String
    Public Property address_1 As String
    Public Property address_2 As String
    Public Property city As String
    Public Property postcode As String
    Public Property country As String
    Public Property country_id As String
    Public Property zone As String
    Public Property zone_id As String
    Public Property zone_code As String
    Public Property telephone_2 As String
    Public Sub New()
    End Sub
End Class
''' <summary>
''' Body of getcustomers: page, page size and sort.
''' </summary>
Public Class SmartCalteVan_CustomerAPI_GetCustomers_Params
    ''' <summary>
    ''' page and limit are Integers, so an unset one is 0 rather than missing; sort and order stay
    ''' free text.
    ''' </summary>
    Public Property page As Integer
    Public Property limit As Integer
    Public Property sort As String
    Public Property order As String
    Public Sub New()
    End Sub
End Class
#End Region
