' Collects optional filters for listing orders. Dates enter only through the Set methods, which
' format a Date as text, store it behind a private setter and return the same string. The public
' getters expose that stored text. The status is written by its enum name through
' StringEnumConverter.
Namespace CalteVanERP.POCO
Public Class GetOrderList_OptionalParam
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Public Property order_status As [Enum].OrderStatusEnum
    Public Property channel_id As String

    Private _date_from As String
    Public Property date_from As String
        Get
            Return _date_from
        End Get
        Private Set(value As String)
            _date_from = value
        End Set
    End Property
    Public Function SetDateFrom(dateFromParam As Date) As String
        ' Only the date part is kept, so a value at 23:59 and one at 00:00 on the same day give
        ' the same string.
        Dim dateFrom As String = dateFromParam.ToString("yyyy-MM-dd")
        date_from = dateFrom
        Return dateFrom
    End Function

    Private _date_to As String
    Public Property date_to As String
        Get
            Return _date_to
        End Get
        Private Set(value As String)
            _date_to = value
        End Set
    End Property
    ''' <summary>
    ''' This formats the same way as SetDateFrom, so the end date has no time part either.
    ''' </summary>
    Public Function SetDateTo(dateFromParam As Date) As String
        Dim dateFrom As String = dateFromParam.ToString("yyyy-MM-dd")
        date_to = dateFrom
        Return dateFrom
    End Function

    Private _update_date_from As String
    ''' <summary>
    ''' Start of the last-update window, with the time of day (yyyy-MM-dd HH:mm:ss).
    ''' </summary>
    Public Property update_date_from As String
        Get
            Return _update_date_from
        End Get
        Private Set(value As String)
            _update_date_from = value
        End Set
    End Property
    Public Function SetUpdateDateFrom(dateFromParam As Date) As String
        ' Formatting with the invariant culture keeps the separators fixed, and HH is the 24-hour
        ' clock, so 2:05:00 PM becomes 14:05:00.
        update_date_from = dateFromParam.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Return update_date_from
    End Function

    Private _update_date_to As String
    Public Property update_date_to As String
        Get
            Return _update_date_to
        End Get
        Private Set(value As String)
            _update_date_to = value
        End Set
    End Property
    Public Function SetUpdateDateTo(dateToParam As Date) As String
        update_date_to = dateToParam.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        Return update_date_to
    End Function
End Class
End Namespace
