''' <summary>
''' Response of the location prices endpoint. data and its list are created with the instance, so
''' they are set even before a response is applied.
''' </summary>
Public Class SmartXilnexStore_SyncAPI_SyncLocationPrices_Response


    ''' <summary>
    ''' String ENUM: 0 | 1
    ''' </summary>
    ''' <returns></returns>
    Public Property ok As String

    ''' <summary>
    ''' String ENUM: on | no-sync | error
    ''' </summary>
    ''' <returns></returns>
    Public Property status As String

    ''' <summary>
    ''' Optional
    ''' </summary>
    ''' <returns></returns>
    Public Property warning As String

    ''' <summary>
    ''' Optional
    ''' </summary>
    ''' <returns></returns>
    Public Property [error] As String

    ''' <summary>
    ''' Contains array of locationPrices
    ''' </summary>
    ''' <returns></returns>
    Public Property data As New SmartXilnexStore_SyncAPI_SyncLocationPrices_Data

End Class
