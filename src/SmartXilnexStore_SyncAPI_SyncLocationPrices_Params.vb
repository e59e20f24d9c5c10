Public Class SmartXilnexStore_SyncAPI_SyncLocationPrices_Params

    '{
    '"token": "your_access_token",
    '"locationId": 0002,
    '"startTimeStamp": "0x0000000000000000",
    '"limit": 400
    '}

    ''' <summary>
    ''' API EndPoint (Get) 
    ''' </summary>
    ''' <returns></returns>
    Public ReadOnly Property APIEndPoint() As String
        Get
            Return "/apps/v2/sync/locationprices"
        End Get
    End Property


    Public Property Limit As Integer

    ''' <summary>
    ''' Set this to lastTimestamp from the previous page to fetch the records that follow it.
    ''' </summary>
    Public Property StartTimeStamp As String = "0x0000000000000000"

    Public Sub New()
        Me.Limit = 400
    End Sub

End Class
