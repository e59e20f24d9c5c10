''' <summary>
''' Request of the company (outlet) information list, read by limit and offset.
''' </summary>
Public Class SmartXilnexStore_CompanyInfoAPI_GetAllCompanyInfo_Params

    ''' <summary>
    ''' API EndPoint (Get)
    ''' </summary>
    Public ReadOnly Property APIEndPoint() As String
        Get
            ' A fixed relative path with no query string; the paging values are held in Limit and
            ' Offset, not in this path.
            Return "/apps/v2/companyinfo"
        End Get
    End Property

    Public Property Limit As Integer
    Public Property Offset As Integer

    ''' <summary>
    ''' New gives Limit 100 and Offset 0; nothing here rejects zero or negative values, so callers
    ''' must set valid paging themselves.
    ''' </summary>
    Public Sub New()
        Me.Limit = 100
        Me.Offset = 0
    End Sub

End Class

''' <summary>
''' Unlike the client-list response, this one has no status property; ok is a string, so it is
''' compared as text, not as a Boolean.
''' </summary>
Public Class SmartXilnexStore_CompanyInfoAPI_GetAllCompanyInfo_Response
    ''' <summary>
    ''' String ENUM: true | false
    ''' </summary>
    Public Property ok As String
    ''' <summary>
    ''' Created with the instance, so a new response always has a data object to read.
    ''' </summary>
    Public Property data As New SmartXilnexStore_CompanyInfoAPI_GetAllCompanyInfo_Data
End Class

Public Class SmartXilnexStore_CompanyInfoAPI_GetAllCompanyInfo_Data
    ''' <summary>
    ''' Starts as an empty list, so a new data object can be iterated without a null check.
    ''' </summary>
    Public Property companyInfoList As New List(Of SmartXilnexStore_CompanyInfoAPI_GetAllCompanyInfo_Data_CompanyInfo)
End Class

''' <summary>
''' One outlet (location) of the company; property names match the incoming field names.
''' </summary>
Public Class SmartXilnexStore_CompanyInfoAPI_GetAllCompanyInfo_Data_CompanyInfo
    ''' <summary>
    ''' Every field is a String, including coordinates, dates and flag-like fields such as
    ''' isOutletOperate, so any numeric, date or Boolean parsing is left to the caller.
    ''' </summary>
    Public Property locationId As String
    Public Property locationName As String
    Public Property locationEntity As String
    Public Property locationLatitude As String
    Public Property branchCode As String
    Public Property branchGroup As String
    Public Property branchSize As String
    Public Property branchRental As String
    Public Property branchOpeningDate As String
    Public Property branchCompletionDate As String
    Public Property branchCreatedBy As String
    Public Property branchCreatedDate As String
    Public Property outletLocation As String
    Public Property outletOwnership As String
    Public Property outletType As String
    Public Property ownershipStatus As String
    Public Property printedName As String
    Public Property printedAddress As String
    Public Property registrationNumber As String
    Public Property gstRegistrationNumber As String
    Public Property financialDimension As String
    Public Property mainContact As String
    Public Property mainContactEmail As String
    Public Property mainContactTel As String
    Public Property fax As String
    Public Property country As String
    Public Property locationLongitude As String
    Public Property weatherLocation As String
    ''' <summary>
    ''' Keep projetCode as spelled; changing any property name here changes which incoming field it
    ''' receives.
    ''' </summary>
    Public Property projetCode As String
    Public Property areaCode As String
    Public Property deliveryAddress As String
    Public Property deliveryCity As String
    Public Property deliveryState As String
    Public Property deliveryPostcode As String
    Public Property deliveryCountry As String
    Public Property businessHour As String
    Public Property businessOffday As String
    Public Property byodProfile As String
    Public Property companyDisplayName As String
    Public Property companyLogo As String
    Public Property timeZone As String
    Public Property kitchenPreparationTime As String
    Public Property isOutletOperate As String
    Public Property enableSignalRServiceBus As String
End Class
