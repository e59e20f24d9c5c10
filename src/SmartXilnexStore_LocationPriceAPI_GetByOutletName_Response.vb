' Holds the reply to a location price lookup by outlet name: four status text fields plus a data
' object.
Imports System.Net.Http
Imports Newtonsoft.Json

Public Class SmartXilnexStore_LocationPriceAPI_GetByOutletName_Response

    Public Property ok As String

    Public Property status As String

    Public Property warning As String

    Public Property [error] As String

    ''' <summary>
    ''' Created with the instance, so data is non-null until something assigns Nothing.
    ''' </summary>
    Public Property data As New SmartXilnexStore_LocationPriceAPI_GetByOutletName_Data

End Class
