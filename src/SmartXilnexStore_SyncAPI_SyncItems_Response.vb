''' <summary>
''' Response of the items sync endpoint. ok and status are strings, so compare them against the
''' listed text values. data is created with the instance.
''' </summary>
Public Class SmartXilnexStore_SyncAPI_SyncItems_Response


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
    Public Property data As New SmartXilnexStore_SyncAPI_SyncItems_Data

End Class

#Region " Child Class "

#End Region
