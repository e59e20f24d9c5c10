' Holds one payment line of a document as a plain data object: each public property reads and
' writes its own private field with no validation, no derived values and no links between
' properties, so whatever a caller assigns is returned unchanged.
Imports ValbeRo.EldeNix.DynaMod.Models

Namespace EldeNix.DynaMod.Models

    Public Class AcCSMPayment
        Private _DocumentNo As String
        ''' <summary>
        ''' ItemNo starts at 1, so an instance whose item number is never set still reads as the
        ''' first item; the setter accepts any integer, including zero or negatives.
        ''' </summary>
        Private _ItemNo As Integer = 1
        Private _AcPaymentCode As String
        Private _PaymentType As String
        ''' <summary>
        ''' Amount and BankCharges start at zero and are Decimal, which stores base-10 values
        ''' exactly; nothing here adds, subtracts or checks charges against the amount.
        ''' </summary>
        Private _Amount As Decimal = 0
        ''' <summary>
        ''' The string fields without an initializer stay Nothing until assigned, so code reading
        ''' CardNo, ApprovalCode, BankName and the others must handle Nothing as well as empty text.
        ''' </summary>
        Private _CardNo As String
        Private _ApprovalCode As String
        Private _BankCharges As Decimal = 0
        Private _BankName As String
        Private _CardName As String

        Private _EwalletPaymentType As String
        ''' <summary>
        ''' The ID is kept as a String rather than a number, and it stays Nothing until a caller
        ''' assigns one.
        ''' </summary>
        Private _AcCSMPaymentID As String

        ''' <summary>
        ''' This flag is a String rather than a Boolean and starts as "N", so a fresh instance reads
        ''' as not excluded.
        ''' </summary>
        Private _IsExcludeEInvoiceAmount As String = "N"

        Public Property DocumentNo() As String
            Get
                Return _DocumentNo
            End Get
            Set(ByVal value As String)
                _DocumentNo = value
            End Set
        End Property
        Public Property ItemNo() As Integer
            Get
                Return _ItemNo
            End Get
            Set(ByVal value As Integer)
                _ItemNo = value
            End Set
        End Property
        Public Property AcPaymentCode() As String
            Get
                Return _AcPaymentCode
            End Get
            Set(ByVal value As String)
                _AcPaymentCode = value
            End Set
        End Property
        Public Property PaymentType() As String
            Get
                Return _PaymentType
            End Get
            Set(ByVal value As String)
                _PaymentType = value
            End Set
        End Property
        Public Property Amount() As Decimal
            Get
                Return _Amount
            End Get
            Set(ByVal value As Decimal)
                _Amount = value
            End Set
        End Property
        Public Property CardNo() As String
            Get
                Return _CardNo
            End Get
            Set(ByVal value As String)
                _CardNo = value
            End Set
        End Property
        Public Property ApprovalCode() As String
            Get
                Return _ApprovalCode
            End Get
            Set(ByVal value As String)
                _ApprovalCode = value
            End Set
        End Property
        Public Property BankCharges() As Decimal
            Get
                Return _BankCharges
            End Get
            Set(ByVal value As Decimal)
                _BankCharges = value
            End Set
        End Property
        Public Property BankName() As String
            Get
                Return _BankName
            End Get
            Set(ByVal value As String)
                _BankName = value
            End Set
        End Property
        Public Property CardName() As String
            Get
                Return _CardName
            End Get
            Set(ByVal value As String)
                _CardName = value
            End Set
        End Property

        Public Property EwalletPaymentType() As String
            Get
                Return _EwalletPaymentType
            End Get
            Set(ByVal value As String)
                _EwalletPaymentType = value
            End Set
        End Property

        Public Property AcCSMPaymentID() As String
            Get
                Return _AcCSMPaymentID
            End Get
            Set(ByVal value As String)
                _AcCSMPaymentID = value
            End Set
        End Property

        Public Property IsExcludeEInvoiceAmount() As String
            Get
                Return _IsExcludeEInvoiceAmount
            End Get
            Set(ByVal value As String)
                ' The value is stored exactly as given, with no trimming or case change, so "n"
                ' and "N" stay distinct values to any code that compares them.
                _IsExcludeEInvoiceAmount = value
            End Set
        End Property

    End Class
End Namespace
