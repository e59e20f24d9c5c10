Public Class SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Params
    'Online api doc
    'https://online.swaggerhub.com/apis/xilnex2019/xilnexonline/2.6#/Sync/SyncController.getbarcodelookups
    Public ReadOnly Property APIEndPoint As String
        Get
            ' Path only, with no host part.
            Return "/apps/v2/sync/barcodelookups"
        End Get
    End Property
    Public Property Limit As Integer
    ''' <summary>
    ''' Starting timestamp used when the caller sets none.
    ''' </summary>
    Public Property StartTimeStamp As String = "0x0000000000000000"

    Public Sub New()
        ' Limit is 400 unless the caller changes it.
        Limit = 400
    End Sub
End Class
