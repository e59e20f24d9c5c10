' Plain auto-properties holding one client record; Newtonsoft.Json matches JSON fields to them by
' name, ignoring case, and fields that are absent or null leave 0 or Nothing.
Imports System.ComponentModel.DataAnnotations

Partial Public Class SmartXilnexStore_ClientsAPI_GetAllClients_Data

    Public Property recid As Integer

    Public Property ClassName As String

    Public Property ClientCode As String

    Public Property ClientName As String

    Public Property Telephone As String

    Public Property Mobile As String

    Public Property Email As String

    Public Property Ref As String

    Public Property ClientDiv As String

    Public Property TaxNo As String

    Public Property PaymentCode As String

    Public Property Uld As String


End Class
