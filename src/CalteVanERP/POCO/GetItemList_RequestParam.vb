Namespace CalteVanERP.POCO
Public Class GetItemList_RequestParam
    ''' <summary>
    ''' Unset page and limit stay 0 and are sent as 0.
    ''' </summary>
    Public Property page As Integer
    Public Property limit As Integer
    Public Property item_name As String
    Public Property isku As String
    Public Property is_kit As String
    ''' <summary>
    ''' Last-update window (yyyy-MM-dd HH:mm:ss); an empty value sends no bound.
    ''' </summary>
    Public Property update_date_from As String
    Public Property update_date_to As String
End Class
End Namespace
