' Holds one supplier's account, tax, credit-control and e-invoice registration details read from
' SQL Server, and answers credit-limit and billing-bank questions about that supplier. The
' constructor that takes a connection stores it and calls DoRetrieveSupplierInfo at once. That
' method clears every field through DoReinitiateData and then copies the first row returned by
' pfGetSupplierInfo into the properties. The parameterless constructor never sets myConnection, so
' the two query methods only work on an instance built with a connection. Yes/no columns arrive as
' text and become Booleans only when they equal "Y". IsSupplierExceedCreditLimit works from the
' limit and balance captured at load time.
Imports System.Data.SqlClient

Public Class AcSupplier
    'DeclareClassVariables
    Private FAcSupplierID As String
    Private FAcSupplierName As String

    Private FAcCurrencyID As String
    Private FAcTermID As String

    Private FAcTaxID As String
    Private FAcTaxIDSST As String
    ''' <summary>
    ''' Filled from a text column at load: only an exact "Y" makes this True; "N", "y", an empty
    ''' value or a database null all give False.
    ''' </summary>
    Private FPurchasePriceIsGSTInclusive As Boolean
    Private FIsSupplierSKUListExists As Boolean

    ''' <summary>
    ''' These credit-control fields start permissive (both allow-flags True, amounts zero) after
    ''' DoReinitiateData, and change only when a database row supplies them.
    ''' </summary>
    Private FIsAllowExceedCreditTerm As Boolean
    Private FIsAllowExceedCreditLimit As Boolean
    Private FLocalCreditLimit As Decimal
    Private FLocalBalanceAmount As Decimal
    Private FIsExceedCreditTerm As Boolean
    ''' <summary>
    ''' Set to 0 in DoReinitiateData and again at the end of every DoRetrieveSupplierInfo call;
    ''' nothing in this class reads it from the database or increments it.
    ''' </summary>
    Private FExceedCreditTermTransactionCount As Integer

    Private FEInvoiceRegName As String
    Private FEInvoiceRegTIN As String
    Private FEInvoiceRegNumber As String
    ''' <summary>
    ''' Kept as the raw column text with no Boolean conversion, unlike the purchase and credit
    ''' flags.
    ''' </summary>
    Private FEInvoiceIsMalaysian As String
    Private FEInvoiceRegType As String
    Private FEInvoiceRegNumber_NRIC As String
    Private FEInvoiceRegNumber_PASSPORT As String
    Private FEInvoiceRegNumber_BRN As String
    Private FEInvoiceRegNumber_ARMY As String

    Private FEInvoiceRegSSTNumber As String
    Private FEInvoiceRegTourismTaxRegNumber As String
    Private FEInvoiceRegEmail As String
    Private FAcEInvoiceSupplierMSICID As String
    Private FEInvoiceRegBusinessActivityDescription As String
    Private FEInvoiceRegContactNumber As String
    Private FEInvoiceAddressLine0 As String
    Private FEInvoiceAddressLine1 As String
    Private FEInvoiceAddressLine2 As String
    Private FEInvoiceAddressPostalZone As String
    Private FEInvoiceAddressCityName As String
    Private FAcEInvoiceAddressStateID As String
    Private FAcEInvoiceAddressStateDesc As String
    Private FAcEInvoiceAddressCountryID As String
    ''' <summary>
    ''' Raw column text; the read-only EInvoiceSelfBilledSupplier property turns it into a Boolean.
    ''' </summary>
    Private FEInvoiceIsSelfBilledSupplier As String

    'Class own MyConnection
    Private myConnection As SqlConnection



    'CreateClassPropertiesLibrary
    Public Property AcSupplierID() As String
        Get
            Return Me.FAcSupplierID
        End Get
        Set(ByVal Value As String)
            Me.FAcSupplierID = Value
        End Set
    End Property

    Public Property AcSupplierName() As String
        Get
            Return Me.FAcSupplierName
        End Get
        Set(ByVal Value As String)
            Me.FAcSupplierName = Value
        End Set
    End Property

    Public Property AcCurrencyID() As String
        Get
            Return Me.FAcCurrencyID
        End Get
        Set(ByVal Value As String)
            Me.FAcCurrencyID = Value
        End Set
    End Property

    Public Property AcTermID() As String
        Get
            Return Me.FAcTermID
        End Get
        Set(ByVal Value As String)
            Me.FAcTermID = Value
        End Set
    End Property

    Public Property IsAllowExceedCreditTerm() As Boolean
        Get
            Return Me.FIsAllowExceedCreditTerm
        End Get
        Set(ByVal Value As Boolean)
            Me.FIsAllowExceedCreditTerm = Value
        End Set
    End Property

    Public Property IsAllowExceedCreditLimit() As Boolean
        Get
            Return Me.FIsAllowExceedCreditLimit
        End Get
        Set(ByVal Value As Boolean)
            Me.FIsAllowExceedCreditLimit = Value
        End Set
    End Property

    Public Property LocalCreditLimit() As Decimal
        Get
            Return Me.FLocalCreditLimit
        End Get
        Set(ByVal Value As Decimal)
            Me.FLocalCreditLimit = Value
        End Set
    End Property

    Public Property LocalBalanceAmount() As Decimal
        Get
            Return Me.FLocalBalanceAmount
        End Get
        Set(ByVal Value As Decimal)
            Me.FLocalBalanceAmount = Value
        End Set
    End Property

    Public Property ExceedCreditTermTransactionCount() As Integer
        Get
            Return Me.FExceedCreditTermTransactionCount
        End Get
        Set(ByVal Value As Integer)
            Me.FExceedCreditTermTransactionCount = Value
        End Set
    End Property

    Public Property AcTaxID() As String
        Get
            Return Me.FAcTaxID
        End Get
        Set(ByVal Value As String)
            Me.FAcTaxID = Value
        End Set
    End Property
    Public Property AcTaxIDSST() As String
        Get
            Return Me.FAcTaxIDSST
        End Get
        Set(ByVal Value As String)
            Me.FAcTaxIDSST = Value
        End Set
    End Property

    Public Property PurchasePriceIsGSTInclusive() As Boolean
        Get
            Return Me.FPurchasePriceIsGSTInclusive
        End Get
        Set(ByVal Value As Boolean)
            Me.FPurchasePriceIsGSTInclusive = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the single-letter form of the flag, the reverse of the load conversion; any stored
    ''' value other than an exact "Y" has already become False, so it comes back as "N".
    ''' </summary>
    Public ReadOnly Property PurchasePriceIsGSTInclusiveYN() As String
        Get
            If Me.PurchasePriceIsGSTInclusive = True Then
                Return "Y"
            Else
                Return "N"
            End If
        End Get
    End Property
    Public ReadOnly Property HasTaxID() As Boolean
        Get
            ' VB string comparison treats Nothing as equal to String.Empty, so both an unset ID
            ' and a null column (DBNull.ToString gives an empty string) count as having no tax ID.
            If Me.AcTaxID <> String.Empty Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property HasTaxIDSST() As Boolean
        Get
            ' Same rule as HasTaxID, applied to the SST tax ID.
            If Me.AcTaxIDSST <> String.Empty Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property IsSupplierSKUListExists() As Boolean
        Get
            Return Me.FIsSupplierSKUListExists
        End Get
        Set(ByVal Value As Boolean)
            Me.FIsSupplierSKUListExists = Value
        End Set
    End Property

    Public Property EInvoiceRegName() As String
        Get
            Return Me.FEInvoiceRegName
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceRegName = Value
        End Set
    End Property

    Public Property EInvoiceRegTIN() As String
        Get
            Return Me.FEInvoiceRegTIN
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceRegTIN = Value
        End Set
    End Property

    Public Property EInvoiceRegNumber() As String
        Get
            Return Me.FEInvoiceRegNumber
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceRegNumber = Value
        End Set
    End Property

    Public Property EInvoiceIsMalaysian() As String
        Get
            Return Me.FEInvoiceIsMalaysian
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceIsMalaysian = Value
        End Set
    End Property

    Public Property EInvoiceRegType() As String
        Get
            Return Me.FEInvoiceRegType
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceRegType = Value
        End Set
    End Property
    Public Property EInvoiceRegNumber_NRIC() As String
        Get
            Return Me.FEInvoiceRegNumber_NRIC
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceRegNumber_NRIC = Value
        End Set
    End Property
    Public Property EInvoiceRegNumber_PASSPORT() As String
        Get
            Return Me.FEInvoiceRegNumber_PASSPORT
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceRegNumber_PASSPORT = Value
        End Set
    End Property


    Public Property EInvoiceRegNumber_BRN() As String
        Get
            Return Me.FEInvoiceRegNumber_BRN
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceRegNumber_BRN = Value
        End Set
    End Property
    Public Property EInvoiceRegNumber_ARMY() As String
        Get
            Return Me.FEInvoiceRegNumber_ARMY
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceRegNumber_ARMY = Value
        End Set
    End Property

    Public Property EInvoiceRegSSTNumber() As String
        Get
            Return Me.FEInvoiceRegSSTNumber
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceRegSSTNumber = Value
        End Set
    End Property
    Public Property EInvoiceRegTourismTaxRegNumber() As String
        Get
            Return Me.FEInvoiceRegTourismTaxRegNumber
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceRegTourismTaxRegNumber = Value
        End Set
    End Property

    Public Property EInvoiceRegEmail() As String
        Get
            Return Me.FEInvoiceRegEmail
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceRegEmail = Value
        End Set
    End Property

    Public Property AcEInvoiceSupplierMSICID() As String
        Get
            Return Me.FAcEInvoiceSupplierMSICID
        End Get
        Set(ByVal Value As String)
            Me.FAcEInvoiceSupplierMSICID = Value
        End Set
    End Property

    Public Property EInvoiceRegBusinessActivityDescription() As String
        Get
            Return Me.FEInvoiceRegBusinessActivityDescription
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceRegBusinessActivityDescription = Value
        End Set
    End Property
    Public Property EInvoiceRegContactNumber() As String
        Get
            Return Me.FEInvoiceRegContactNumber
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceRegContactNumber = Value
        End Set
    End Property


    Public Property EInvoiceAddressLine0() As String
        Get
            Return Me.FEInvoiceAddressLine0
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceAddressLine0 = Value
        End Set
    End Property

    Public Property EInvoiceAddressLine1() As String
        Get
            Return Me.FEInvoiceAddressLine1
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceAddressLine1 = Value
        End Set
    End Property

    Public Property EInvoiceAddressLine2() As String
        Get
            Return Me.FEInvoiceAddressLine2
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceAddressLine2 = Value
        End Set
    End Property

    Public Property EInvoiceAddressPostalZone() As String
        Get
            Return Me.FEInvoiceAddressPostalZone
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceAddressPostalZone = Value
        End Set
    End Property

    Public Property EInvoiceAddressCityName() As String
        Get
            Return Me.FEInvoiceAddressCityName
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceAddressCityName = Value
        End Set
    End Property

    Public Property AcEInvoiceAddressStateID() As String
        Get
            Return Me.FAcEInvoiceAddressStateID
        End Get
        Set(ByVal Value As String)
            Me.FAcEInvoiceAddressStateID = Value
        End Set
    End Property


    Public Property AcEInvoiceAddressStateDesc() As String
        Get
            Return Me.FAcEInvoiceAddressStateDesc
        End Get
        Set(ByVal Value As String)
            Me.FAcEInvoiceAddressStateDesc = Value
        End Set
    End Property

    Public Property AcEInvoiceAddressCountryID() As String
        Get
            Return Me.FAcEInvoiceAddressCountryID
        End Get
        Set(ByVal Value As String)
            Me.FAcEInvoiceAddressCountryID = Value
        End Set
    End Property

    Public Property EInvoiceIsSelfBilledSupplier() As String
        Get
            Return Me.FEInvoiceIsSelfBilledSupplier
        End Get
        Set(ByVal Value As String)
            Me.FEInvoiceIsSelfBilledSupplier = Value
        End Set
    End Property
    Public ReadOnly Property EInvoiceSelfBilledSupplier() As Boolean
        Get
            ' Case-sensitive exact match: "Y" gives True; "y", "N" and the empty string set by
            ' DoReinitiateData give False.
            Return Me.FEInvoiceIsSelfBilledSupplier.Equals("Y")
        End Get
    End Property

    ''' <summary>
    ''' Builds a blank supplier with default values and no connection; DoRetrieveSupplierInfo and
    ''' GetSupplierBillingBankAccountInfo need myConnection, which stays unset on this path.
    ''' </summary>
    Sub New()
        Me.FAcSupplierID = String.Empty
        Me.FIsSupplierSKUListExists = False
        Me.DoReinitiateData()
    End Sub

    ''' <summary>
    ''' Loads the supplier immediately. If the query or a conversion fails, the exception leaves the
    ''' constructor and no object is returned.
    ''' </summary>
    Sub New(ByVal strAcSupplierID As String, ByVal paramMyConnection As SqlConnection)
        Me.FAcSupplierID = strAcSupplierID
        Me.FIsSupplierSKUListExists = False
        Me.myConnection = paramMyConnection
        Me.DoRetrieveSupplierInfo(Me.FAcSupplierID)
    End Sub


    'Routine
    Sub DoRetrieveSupplierInfo(ByVal paramSupplierID As String)

        ' The ID is assigned before the reset because DoReinitiateData leaves FAcSupplierID and
        ' myConnection alone; the requested ID therefore survives even when no row is found.
        Me.AcSupplierID = paramSupplierID
        ' Clearing first means that when the instance is reused for another supplier, no value
        ' from the previous supplier can remain if the new lookup returns no row.
        Me.DoReinitiateData()

        ' The procedure is called through a text command whose @AcSupplierID placeholder is bound
        ' by the parameter added below, so the ID is never pasted into the SQL.
        Dim strSQL As String = "EXEC pfGetSupplierInfo @AcSupplierID"
        Dim objTable As New DataTable
        Using da As New SqlDataAdapter(strSQL, myConnection)
            da.SelectCommand.CommandType = CommandType.Text
            ' Allows up to 600 seconds for the procedure, well above the ADO.NET default of 30.
            da.SelectCommand.CommandTimeout = 600
            da.SelectCommand.Parameters.AddWithValue("@AcSupplierID", paramSupplierID)
            da.Fill(objTable)
        End Using

        ' Only the first row is read. With zero rows every field keeps the defaults just set, and
        ' only AcSupplierID reflects the request.
        If objTable.Rows.Count > 0 Then
            Me.AcSupplierName = objTable.Rows(0)("AcSupplierName").ToString
            Me.AcCurrencyID = objTable.Rows(0)("AcCurrencyID").ToString
            Me.AcTermID = objTable.Rows(0)("AcTermID").ToString
            Me.AcTaxID = objTable.Rows(0)("AcTaxID").ToString
            Me.AcTaxIDSST = objTable.Rows(0)("AcTaxIDSST").ToString
            ' Each flag column becomes True only for an exact "Y". For example, "Y" gives True,
            ' while "N" or null (which ToString turns into an empty string) gives False.
            Me.PurchasePriceIsGSTInclusive = objTable.Rows(0)("PurchasePriceIsGSTInclusive").ToString.Equals("Y")
            Me.IsSupplierSKUListExists = objTable.Rows(0)("IsSupplierSKUListExists").ToString.Equals("Y")

            Me.IsAllowExceedCreditTerm = objTable.Rows(0)("IsAllowExceedCreditTerm").ToString.Equals("Y")
            Me.IsAllowExceedCreditLimit = objTable.Rows(0)("IsAllowExceedCreditLimit").ToString.Equals("Y")
            ' Convert.ToDecimal throws on DBNull, so a null limit or balance column aborts the
            ' load. By then the fields set on the lines above already hold the new supplier's
            ' values.
            Me.LocalCreditLimit = Convert.ToDecimal(objTable.Rows(0)("LocalCreditLimit"))
            Me.LocalBalanceAmount = Convert.ToDecimal(objTable.Rows(0)("LocalBalanceAmount"))

            ' Every e-invoice column is copied as text; a database null becomes an empty string
            ' through DBNull.ToString.
            With objTable
                Me.EInvoiceRegName = .Rows(0)("EInvoiceRegName").ToString
                Me.EInvoiceRegTIN = .Rows(0)("EInvoiceRegTIN").ToString
                Me.EInvoiceRegNumber = .Rows(0)("EInvoiceRegNumber").ToString

                Me.EInvoiceIsMalaysian = .Rows(0)("EInvoiceIsMalaysian").ToString
                Me.EInvoiceRegType = .Rows(0)("EInvoiceRegType").ToString


                Me.EInvoiceRegNumber_NRIC = .Rows(0)("EInvoiceRegNumber_NRIC").ToString
                Me.EInvoiceRegNumber_PASSPORT = .Rows(0)("EInvoiceRegNumber_PASSPORT").ToString
                Me.EInvoiceRegNumber_BRN = .Rows(0)("EInvoiceRegNumber_BRN").ToString
                Me.EInvoiceRegNumber_ARMY = .Rows(0)("EInvoiceRegNumber_ARMY").ToString

                Me.EInvoiceRegSSTNumber = .Rows(0)("EInvoiceRegSSTNumber").ToString
                Me.EInvoiceRegTourismTaxRegNumber = .Rows(0)("EInvoiceRegTourismTaxRegNumber").ToString
                Me.EInvoiceRegEmail = .Rows(0)("EInvoiceRegEmail").ToString
                Me.AcEInvoiceSupplierMSICID = .Rows(0)("AcEInvoiceSupplierMSICID").ToString
                Me.EInvoiceRegBusinessActivityDescription = .Rows(0)("EInvoiceRegBusinessActivityDescription").ToString
                Me.EInvoiceRegContactNumber = .Rows(0)("EInvoiceRegContactNumber").ToString
                Me.EInvoiceAddressLine0 = .Rows(0)("EInvoiceAddressLine0").ToString
                Me.EInvoiceAddressLine1 = .Rows(0)("EInvoiceAddressLine1").ToString
                Me.EInvoiceAddressLine2 = .Rows(0)("EInvoiceAddressLine2").ToString

                Me.EInvoiceAddressPostalZone = .Rows(0)("EInvoiceAddressPostalZone").ToString
                Me.EInvoiceAddressCityName = .Rows(0)("EInvoiceAddressCityName").ToString
                Me.AcEInvoiceAddressStateID = .Rows(0)("AcEInvoiceAddressStateID").ToString
                Me.AcEInvoiceAddressStateDesc = .Rows(0)("AcEInvoiceAddressStateDesc").ToString
                Me.AcEInvoiceAddressCountryID = .Rows(0)("AcEInvoiceAddressCountryID").ToString
                Me.EInvoiceIsSelfBilledSupplier = .Rows(0)("EInvoiceIsSelfBilledSupplier").ToString
            End With
        End If

        ' Reset whether or not a row was found, so a reload always starts this counter at zero.
        Me.ExceedCreditTermTransactionCount = 0
    End Sub
    ''' <summary>
    ''' Returns the instance to its defaults: empty strings, False for the GST and SKU flags, zero
    ''' amounts and permissive credit flags. The supplier ID and connection are left unchanged so
    ''' that DoRetrieveSupplierInfo can call this after setting the ID.
    ''' </summary>
    Private Sub DoReinitiateData()
        Me.AcSupplierName = String.Empty
        Me.AcCurrencyID = String.Empty
        Me.AcTermID = String.Empty
        Me.AcTaxID = String.Empty
        Me.AcTaxIDSST = String.Empty
        Me.PurchasePriceIsGSTInclusive = False
        Me.FIsSupplierSKUListExists = False

        ' Because both allow-flags default to True, IsSupplierExceedCreditLimit returns False for
        ' an instance that was never loaded or whose lookup found no row.
        Me.IsAllowExceedCreditTerm = True
        Me.IsAllowExceedCreditLimit = True
        Me.LocalCreditLimit = 0D
        Me.LocalBalanceAmount = 0D
        Me.ExceedCreditTermTransactionCount = 0

        Me.FEInvoiceRegName = String.Empty
        Me.FEInvoiceRegTIN = String.Empty
        Me.FEInvoiceRegNumber = String.Empty
        Me.FEInvoiceIsMalaysian = String.Empty
        Me.FEInvoiceRegType = String.Empty


        Me.FEInvoiceRegNumber_NRIC = String.Empty
        Me.FEInvoiceRegNumber_PASSPORT = String.Empty
        Me.FEInvoiceRegNumber_BRN = String.Empty
        Me.FEInvoiceRegNumber_ARMY = String.Empty

        Me.FEInvoiceRegSSTNumber = String.Empty
        Me.FEInvoiceRegTourismTaxRegNumber = String.Empty
        Me.FEInvoiceRegEmail = String.Empty
        Me.FAcEInvoiceSupplierMSICID = String.Empty
        Me.FEInvoiceRegBusinessActivityDescription = String.Empty
        Me.FEInvoiceRegContactNumber = String.Empty
        Me.FEInvoiceAddressLine0 = String.Empty
        Me.FEInvoiceAddressLine1 = String.Empty
        Me.FEInvoiceAddressLine2 = String.Empty

        Me.FEInvoiceAddressPostalZone = String.Empty
        Me.FEInvoiceAddressCityName = String.Empty
        Me.FAcEInvoiceAddressStateID = String.Empty
        Me.FAcEInvoiceAddressStateDesc = String.Empty
        Me.FAcEInvoiceAddressCountryID = String.Empty
        Me.FEInvoiceIsSelfBilledSupplier = String.Empty

    End Sub

    ' Key : AcSupplier
    Public Function GetSupplierBillingBankAccountInfo(ByVal paramSupplierID As String) As String
        ' Stays empty when no supplier row matches or the column is null, so callers cannot tell a
        ' missing supplier from a blank value.
        Dim strValue As String = String.Empty

        ' Queries by the ID passed in rather than by this instance's AcSupplierID, so any supplier
        ' can be looked up; only myConnection ties it to this object.
        Dim strSQL As String = "SELECT BillingBankAccountInfo FROM AcSupplier WHERE AcSupplierID = @AcSupplierID"
        Dim objTable As New DataTable
        Using da As New SqlDataAdapter(strSQL, myConnection)
            da.SelectCommand.CommandType = CommandType.Text
            da.SelectCommand.CommandTimeout = 600
            da.SelectCommand.Parameters.AddWithValue("@AcSupplierID", paramSupplierID)
            da.Fill(objTable)
        End Using

        If objTable.Rows.Count > 0 Then
            strValue = objTable.Rows(0)("BillingBankAccountInfo").ToString
        End If
        Return strValue
    End Function

    ''' <summary>
    ''' Checks a prospective document against the balance and limit captured at load time. Example:
    ''' balance 8000 plus document 2500 is 10500, which is over a 10000 limit, so the result is
    ''' True. A total of exactly 10000 gives False.
    ''' </summary>
    Public Function IsSupplierExceedCreditLimit(ByVal fDocumentLocalAmount As Decimal) As Boolean
        Dim blnValue As Boolean = False
        ' When exceeding the limit is allowed, the amounts are not compared and the result is
        ' always False.
        If Me.IsAllowExceedCreditLimit = False Then

            If Me.LocalBalanceAmount + fDocumentLocalAmount > Me.LocalCreditLimit Then
                blnValue = True
            End If
        End If
        Return blnValue
    End Function

End Class
