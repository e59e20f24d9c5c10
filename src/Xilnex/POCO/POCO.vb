' Plain data classes for a sales API. They cover an invoice with its item lines, client and
' billing address, and a base response carrying ok, status, warning and error text. They also
' cover outlet listings, sale query parameters and a sales result. The classes hold no logic and
' are linked only by property types and one inheritance.
Namespace Xilnex.POCO

    Public Class BaseResponse
        Public Property ok As Boolean
        Public Property status As String
        Public Property warning As String
        ''' <summary>
        ''' The brackets are needed because Error is a reserved word in Visual Basic. The property
        ''' is still named error.
        ''' </summary>
        Public Property [error] As String
    End Class

    Public Class SalesInvoice
        Public Property dateTime As String
        Public Property salesPerson As String
        Public Property cashier As String
        Public Property externalReferenceId As String

        ''' <summary>
        ''' Each new invoice starts as CONFIRMED unless the caller sets another status.
        ''' </summary>
        Public Property status As String = "CONFIRMED"
        ''' <summary>
        ''' clientId is a Long, while client.id below is a String. Nothing here keeps the two in
        ''' step.
        ''' </summary>
        Public Property clientId As Long
        Public Property outlet As String
        Public Property confirmOutlet As String
        Public Property salesType As String
        Public Property currencyCode As String
        Public Property exchangeRate As Decimal
        Public Property discountIndicator As Integer
        Public Property recipientName As String
        Public Property recipientContact As String
        Public Property customerEmail As String

        Public Property eLhdnTin As String
        Public Property customerIdentificationType As String
        Public Property customerIc As String
        Public Property buyerSSTNumber As String
        Public Property remark As String
        Public Property billdiscountamount As Decimal

        ''' <summary>
        ''' items and client are created with each invoice, so they are not Nothing unless
        ''' reassigned. billingAddress starts as Nothing.
        ''' </summary>
        Public Property items As New List(Of SalesItem)
        Public Property client As New ClientInfo
        Public Property billingAddress As BillingAddress
    End Class

    Public Class SalesItem
        Public Property itemCode As String
        Public Property itemName As String
        Public Property quantity As Decimal
        Public Property taxCode As String
        Public Property enterPrice As Decimal
        ''' <summary>
        ''' Nullable, so an unset discount stays Nothing rather than reading as zero.
        ''' </summary>
        Public Property discountAmount As Decimal?
        Public Property discountRemark As String
        Public Property description As String
        Public Property remark As String

        Public Property eLhdnClassificationCode As String
        Public Property eLhdnTaxType As String
        Public Property eLhdnCountryCode As String
        Public Property scanCode As String
        ''' <summary>
        ''' Nullable, so the flag can be left unset instead of defaulting to False.
        ''' </summary>
        Public Property isServiceCharge As Boolean?
    End Class

    Public Class ClientInfo
        Public Property id As String
    End Class

    Public Class BillingAddress
        Public Property street As String
        Public Property city As String
        Public Property state As String
        Public Property zipcode As String
        Public Property country As String
    End Class
    ''' <summary>
    ''' Gets ok, status, warning and error from BaseResponse and adds the outlet list under Data.
    ''' </summary>
    Public Class GetAllLocationApiResponse
        Inherits BaseResponse
        Public Property Data As OutletList
    End Class
    Public Class OutletList
        Public Property Outlets As List(Of Outlet)
    End Class
    Public Class Outlet
        Public Property Id As String
        Public Property Name As String
    End Class

    Public Class GetSalesRequestParam
        ''' <summary>
        ''' Both timestamps and the outlet list are free strings, and no format is checked here.
        ''' </summary>
        Public Property endtimestamp As String
        Public Property outletList As String
        Public Property starttimestamp As String
    End Class
    ''' <summary>
    ''' Both a single sale and a list of sales can be carried. hasSales is set on its own, and
    ''' nothing ties it to whether sales is filled.
    ''' </summary>
    Public Class Data
        Public Property lastTimestamp As String
        Public Property sale As Sale
        Public Property sales As List(Of Sale)
        Public Property key As String
        Public Property status As String
        Public Property hasSales As Boolean

        Public Property journalId As Integer

    End Class
End Namespace
