Public Class SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Response
    ''' <summary>
    ''' Text, not Boolean, so compare it as a string.
    ''' </summary>
    Public Property ok As String
    Public Property status As String
    Public Property warning As String
    ''' <summary>
    ''' Brackets are needed because Error is a Visual Basic keyword.
    ''' </summary>
    Public Property [error] As String
    Public Property data As New SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Data
End Class
