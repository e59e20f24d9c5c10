' Holds one customer's account, credit, membership, billing, shipping and e-invoice registration
' details, loaded from SQL Server and used for a credit-limit check. Loading takes two queries on
' the caller's open connection: a stored procedure fills almost every field from its first row,
' then a direct query on AcCustomer fills the currency. The two-argument constructor loads at once
' on fresh fields. DoRetrieveCustomerInfo reuses an instance by first clearing every loaded field
' and then loading again. Load errors are shown in a message box rather than thrown, so the object
' may end up with only some fields filled.
Imports System.Data.SqlClient
Namespace EldeNix.DynaMod.Models
    Public Class AcCustomer
        Private FAcCustomerID As String = String.Empty
        ''' <summary>
        ''' Fields without an initializer start as Nothing, False, 0 or the default date. Only the
        ''' parameterless constructor and DoRetrieveCustomerInfo change them to empty values first.
        ''' The two-argument constructor leaves them at those defaults until InitData overwrites
        ''' them.
        ''' </summary>
        Private FAcCustomerName As String
        Private FIsAllowExceedCreditTerm As Boolean
        Private FIsAllowExceedCreditLimit As Boolean
        ''' <summary>
        ''' Together with FLocalBalanceAmount, this is the input to IsCustomerExceedCreditLimit.
        ''' Both are read from the stored procedure with Convert.ToDecimal.
        ''' </summary>
        Private FLocalCreditLimit As Decimal
        Private FLocalBalanceAmount As Decimal
        Private FIsExceedCreditTerm As Boolean
        ''' <summary>
        ''' InitData sets this to 0 at the end of each load that succeeds. Nothing in this class
        ''' increases it.
        ''' </summary>
        Private FExceedCreditTermTransactionCount As Integer
        Private FIsMember As Boolean
        Private FMemberExpireDate As Date
        Private FMemberNo As String
        Private FPriceCode As String
        Private FAcTaxID As String
        Private FAcTaxIDSST As String
        ''' <summary>
        ''' Filled only by the separate AcCustomer query in InitData, not by the stored procedure.
        ''' </summary>
        Private FAcCurrencyID As String = String.Empty

        Private FBillingAddress1 As String = String.Empty
        Private FBillingAddress2 As String = String.Empty
        Private FBillingAddress3 As String = String.Empty
        Private FBillingAddress4 As String = String.Empty
        Private FBillingPhone1 As String = String.Empty
        Private FBillingPhone2 As String = String.Empty
        Private FBillingFax1 As String = String.Empty
        Private FBillingFax2 As String = String.Empty
        Private FBillingContact1 As String = String.Empty
        Private FBillingContact2 As String = String.Empty

        ''' <summary>
        ''' Loaded from a "Y" flag column. The ShipTo fields below are loaded whether this flag is
        ''' True or False.
        ''' </summary>
        Private FHasShippingAddress As Boolean = False
        Private FShipToAddress1 As String = String.Empty
        Private FShipToAddress2 As String = String.Empty
        Private FShipToAddress3 As String = String.Empty
        Private FShipToAddress4 As String = String.Empty
        Private FShipToPhone1 As String = String.Empty
        Private FShipToPhone2 As String = String.Empty
        Private FShipToFax As String = String.Empty
        Private FShipToContact1 As String = String.Empty
        Private FShipToContact2 As String = String.Empty
        Private FShipToAttention As String = String.Empty

		Private FEInvoiceRegName As String = String.Empty
		Private FEInvoiceRegTIN As String = String.Empty
		Private FEInvoiceRegNumber As String = String.Empty
        ''' <summary>
        ''' Kept as the raw column text rather than a Boolean. This class does not interpret it.
        ''' </summary>
        Private FEInvoiceIsMalaysian As String = String.Empty
		Private FEInvoiceRegType As String = String.Empty
		Private FEInvoiceRegNumber_NRIC As String = String.Empty
		Private FEInvoiceRegNumber_PASSPORT As String = String.Empty
		Private FEInvoiceRegNumber_BRN As String = String.Empty
		Private FEInvoiceRegNumber_ARMY As String = String.Empty
		Private FEInvoiceRegSSTNumber As String = String.Empty
		Private FEInvoiceRegTourismTaxRegNumber As String = String.Empty
		Private FEInvoiceRegEmail As String = String.Empty
		Private FAcEInvoiceSupplierMSICID As String = String.Empty
		Private FEInvoiceRegBusinessActivityDescription As String = String.Empty
		Private FEInvoiceRegContactNumber As String = String.Empty
		Private FEInvoiceAddressLine0 As String = String.Empty
		Private FEInvoiceAddressLine1 As String = String.Empty
		Private FEInvoiceAddressLine2 As String = String.Empty
		Private FEInvoiceAddressPostalZone As String = String.Empty
		Private FEInvoiceAddressCityName As String = String.Empty
		Private FAcEInvoiceAddressStateID As String = String.Empty
		Private FAcEInvoiceAddressStateDesc As String = String.Empty
		Private FAcEInvoiceAddressCountryID As String = String.Empty

        ''' <summary>
        ''' Raw flag text from the stored procedure. EInvoiceNotApplicable turns it into a Boolean.
        ''' </summary>
        Private FEInvoiceIsNotApplicable As String = String.Empty
        'Property for customer date reposited
        Public Property AcCustomerID As String
            Get
                Return FAcCustomerID
            End Get
            Set(value As String)
                FAcCustomerID = value
            End Set
        End Property

        ''' <summary>
        ''' Separate from the stored procedure result, so it stays unchanged if the stored procedure
        ''' returns no row. It is still filled whenever the AcCustomer row exists.
        ''' </summary>
        Public Property AcCurrencyID As String
            Get
                Return FAcCurrencyID
            End Get
            Set(value As String)
                FAcCurrencyID = value
            End Set
        End Property

        Public Property AcCustomerName As String
            Get
                Return FAcCustomerName
            End Get
            Set(value As String)
                FAcCustomerName = value
            End Set
        End Property

        Public Property IsAllowExceedCreditTerm As Boolean
            Get
                Return FIsAllowExceedCreditTerm
            End Get
            Set(value As Boolean)
                FIsAllowExceedCreditTerm = value
            End Set
        End Property
        Public Property IsAllowExceedCreditLimit As Boolean
            Get
                Return FIsAllowExceedCreditLimit
            End Get
            Set(value As Boolean)
                FIsAllowExceedCreditLimit = value
            End Set
        End Property

        ''' <summary>
        ''' Credit ceiling in local currency. The check in IsCustomerExceedCreditLimit compares
        ''' against it with a strict greater-than.
        ''' </summary>
        Public Property LocalCreditLimit As Decimal
            Get
                Return FLocalCreditLimit
            End Get
            Set(value As Decimal)
                FLocalCreditLimit = value
            End Set
        End Property

        ''' <summary>
        ''' Outstanding amount in local currency. The credit check adds the new document's amount to
        ''' it before comparing with the limit.
        ''' </summary>
        Public Property LocalBalanceAmount As Decimal
            Get
                Return FLocalBalanceAmount
            End Get
            Set(value As Decimal)
                FLocalBalanceAmount = value
            End Set
        End Property


        ''' <summary>
        ''' A plain stored count. InitData zeroes it after a successful load, but DoReinitiateData
        ''' does not touch it.
        ''' </summary>
        Public Property ExceedCreditTermTransactionCount As Integer
            Get
                Return FExceedCreditTermTransactionCount
            End Get
            Set(value As Integer)
                FExceedCreditTermTransactionCount = value
            End Set
        End Property

        Public Property AcTaxID As String
            Get
                Return FAcTaxID
            End Get
            Set(value As String)
                FAcTaxID = value
            End Set
        End Property

        Public Property AcTaxIDSST As String
            Get
                Return FAcTaxIDSST
            End Get
            Set(value As String)
                FAcTaxIDSST = value
            End Set
        End Property

        ''' <summary>
        ''' VB string comparison treats Nothing as equal to an empty string, so an unset tax ID
        ''' gives False. A loaded DBNull gives False too, because InitData reads it through
        ''' ToString, which yields "".
        ''' </summary>
        Public ReadOnly Property HasTaxID As Boolean
            Get
                Return AcTaxID <> String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Same rule as HasTaxID, applied to the SST tax ID.
        ''' </summary>
        Public ReadOnly Property HasTaxIDSST As Boolean
            Get
                Return AcTaxIDSST <> String.Empty
            End Get
        End Property
        Public Property IsMember As Boolean
            Get
                Return FIsMember
            End Get
            Set(value As Boolean)
                FIsMember = value
            End Set
        End Property

        Public Property MemberExpireDate As Date
            Get
                Return FMemberExpireDate
            End Get
            Set(value As Date)
                FMemberExpireDate = value
            End Set
        End Property


        Public Property MemberNo As String
            Get
                Return FMemberNo
            End Get
            Set(value As String)
                FMemberNo = value
            End Set
        End Property

        Public Property PriceCode As String
            Get
                Return FPriceCode
            End Get
            Set(value As String)
                FPriceCode = value
            End Set
        End Property

        Public Property BillingAddress1 As String
            Get
                Return FBillingAddress1
            End Get
            Set(value As String)
                FBillingAddress1 = value
            End Set
        End Property
        Public Property BillingAddress2 As String
            Get
                Return FBillingAddress2
            End Get
            Set(value As String)
                FBillingAddress2 = value
            End Set
        End Property

        Public Property BillingAddress3 As String
            Get
                Return FBillingAddress3
            End Get
            Set(value As String)
                FBillingAddress3 = value
            End Set
        End Property

        Public Property BillingAddress4 As String
            Get
                Return FBillingAddress4
            End Get
            Set(value As String)
                FBillingAddress4 = value
            End Set
        End Property

        Public Property BillingPhone1 As String
            Get
                Return FBillingPhone1
            End Get
            Set(value As String)
                FBillingPhone1 = value
            End Set
        End Property

        Public Property BillingPhone2 As String
            Get
                Return FBillingPhone2
            End Get
            Set(value As String)
                FBillingPhone2 = value
            End Set
        End Property

        Public Property BillingFax1 As String
            Get
                Return FBillingFax1
            End Get
            Set(value As String)
                FBillingFax1 = value
            End Set
        End Property

        Public Property BillingFax2 As String
            Get
                Return FBillingFax2
            End Get
            Set(value As String)
                FBillingFax2 = value
            End Set
        End Property

        Public Property BillingContact1 As String
            Get
                Return FBillingContact1
            End Get
            Set(value As String)
                FBillingContact1 = value
            End Set
        End Property

        Public Property BillingContact2 As String
            Get
                Return FBillingContact2
            End Get
            Set(value As String)
                FBillingContact2 = value
            End Set
        End Property

        ''' <summary>
        ''' Only reports the flag. It does not check whether any ShipTo field actually holds text.
        ''' </summary>
        Public Property HasShippingAddress As Boolean
            Get
                Return FHasShippingAddress
            End Get
            Set(value As Boolean)
                FHasShippingAddress = value
            End Set
        End Property

        Public Property ShipToAddress1 As String
            Get
                Return FShipToAddress1
            End Get
            Set(value As String)
                FShipToAddress1 = value
            End Set
        End Property


        Public Property ShipToAddress2 As String
            Get
                Return FShipToAddress2
            End Get
            Set(value As String)
                FShipToAddress2 = value
            End Set
        End Property

        Public Property ShipToAddress3 As String
            Get
                Return FShipToAddress3
            End Get
            Set(value As String)
                FShipToAddress3 = value
            End Set
        End Property

        Public Property ShipToAddress4 As String
            Get
                Return FShipToAddress4
            End Get
            Set(value As String)
                FShipToAddress4 = value
            End Set
        End Property

        Public Property ShipToPhone1 As String
            Get
                Return FShipToPhone1
            End Get
            Set(value As String)
                FShipToPhone1 = value
            End Set
        End Property

        Public Property ShipToPhone2 As String
            Get
                Return FShipToPhone2
            End Get
            Set(value As String)
                FShipToPhone2 = value
            End Set
        End Property

        Public Property ShipToFax As String
            Get
                Return FShipToFax
            End Get
            Set(value As String)
                FShipToFax = value
            End Set
        End Property

        Public Property ShipToContact1 As String
            Get
                Return FShipToContact1
            End Get
            Set(value As String)
                FShipToContact1 = value
            End Set
        End Property

        Public Property ShipToContact2 As String
            Get
                Return FShipToContact2
            End Get
            Set(value As String)
                FShipToContact2 = value
            End Set
        End Property

        Public Property ShipToAttention As String
            Get
                Return FShipToAttention
            End Get
            Set(value As String)
                FShipToAttention = value
            End Set
        End Property

        Public Property EInvoiceRegName As String
            Get
                Return FEInvoiceRegName
            End Get
            Set(value As String)
                FEInvoiceRegName = value
            End Set
        End Property

        Public Property EInvoiceRegTIN As String
            Get
                Return FEInvoiceRegTIN
            End Get
            Set(value As String)
                FEInvoiceRegTIN = value
            End Set
        End Property

        Public Property EInvoiceRegNumber As String
            Get
                Return FEInvoiceRegNumber
            End Get
            Set(value As String)
                FEInvoiceRegNumber = value
            End Set
        End Property

        ''' <summary>
        ''' Holds whatever text the stored procedure returned. No check or conversion is applied
        ''' here.
        ''' </summary>
        Public Property EInvoiceIsMalaysian As String
            Get
                Return FEInvoiceIsMalaysian
            End Get
            Set(value As String)
                FEInvoiceIsMalaysian = value
            End Set
        End Property

        Public Property EInvoiceRegType As String
            Get
                Return FEInvoiceRegType
            End Get
            Set(value As String)
                FEInvoiceRegType = value
            End Set
        End Property

        Public Property EInvoiceRegNumber_NRIC As String
            Get
                Return FEInvoiceRegNumber_NRIC
            End Get
            Set(value As String)
                FEInvoiceRegNumber_NRIC = value
            End Set
        End Property

        Public Property EInvoiceRegNumber_PASSPORT As String
            Get
                Return FEInvoiceRegNumber_PASSPORT
            End Get
            Set(value As String)
                FEInvoiceRegNumber_PASSPORT = value
            End Set
        End Property

        Public Property EInvoiceRegNumber_BRN As String
            Get
                Return FEInvoiceRegNumber_BRN
            End Get
            Set(value As String)
                FEInvoiceRegNumber_BRN = value
            End Set
        End Property

        Public Property EInvoiceRegNumber_ARMY As String
            Get
                Return FEInvoiceRegNumber_ARMY
            End Get
            Set(value As String)
                FEInvoiceRegNumber_ARMY = value
            End Set
        End Property

        Public Property EInvoiceRegSSTNumber As String
            Get
                Return FEInvoiceRegSSTNumber
            End Get
            Set(value As String)
                FEInvoiceRegSSTNumber = value
            End Set
        End Property

        Public Property EInvoiceRegTourismTaxRegNumber As String
            Get
                Return FEInvoiceRegTourismTaxRegNumber
            End Get
            Set(value As String)
                FEInvoiceRegTourismTaxRegNumber = value
            End Set
        End Property

        Public Property EInvoiceRegEmail As String
            Get
                Return FEInvoiceRegEmail
            End Get
            Set(value As String)
                FEInvoiceRegEmail = value
            End Set
        End Property

        Public Property AcEInvoiceSupplierMSICID As String
            Get
                Return FAcEInvoiceSupplierMSICID
            End Get
            Set(value As String)
                FAcEInvoiceSupplierMSICID = value
            End Set
        End Property

        Public Property EInvoiceRegBusinessActivityDescription As String
            Get
                Return FEInvoiceRegBusinessActivityDescription
            End Get
            Set(value As String)
                FEInvoiceRegBusinessActivityDescription = value
            End Set
        End Property

        Public Property EInvoiceRegContactNumber As String
            Get
                Return FEInvoiceRegContactNumber
            End Get
            Set(value As String)
                FEInvoiceRegContactNumber = value
            End Set
        End Property

        Public Property EInvoiceAddressLine0 As String
            Get
                Return FEInvoiceAddressLine0
            End Get
            Set(value As String)
                FEInvoiceAddressLine0 = value
            End Set
        End Property

        Public Property EInvoiceAddressLine1 As String
            Get
                Return FEInvoiceAddressLine1
            End Get
            Set(value As String)
                FEInvoiceAddressLine1 = value
            End Set
        End Property

        Public Property EInvoiceAddressLine2 As String
            Get
                Return FEInvoiceAddressLine2
            End Get
            Set(value As String)
                FEInvoiceAddressLine2 = value
            End Set
        End Property

        Public Property EInvoiceAddressPostalZone As String
            Get
                Return FEInvoiceAddressPostalZone
            End Get
            Set(value As String)
                FEInvoiceAddressPostalZone = value
            End Set
        End Property

        Public Property EInvoiceAddressCityName As String
            Get
                Return FEInvoiceAddressCityName
            End Get
            Set(value As String)
                FEInvoiceAddressCityName = value
            End Set
        End Property

        Public Property AcEInvoiceAddressStateID As String
            Get
                Return FAcEInvoiceAddressStateID
            End Get
            Set(value As String)
                FAcEInvoiceAddressStateID = value
            End Set
        End Property

        Public Property AcEInvoiceAddressStateDesc As String
            Get
                Return FAcEInvoiceAddressStateDesc
            End Get
            Set(value As String)
                FAcEInvoiceAddressStateDesc = value
            End Set
        End Property

        Public Property AcEInvoiceAddressCountryID As String
            Get
                Return FAcEInvoiceAddressCountryID
            End Get
            Set(value As String)
                FAcEInvoiceAddressCountryID = value
            End Set
        End Property
        Public Property EInvoiceIsNotApplicable As String
            Get
                Return FEInvoiceIsNotApplicable
            End Get
            Set(value As String)
                FEInvoiceIsNotApplicable = value
            End Set
        End Property
        ''' <summary>
        ''' True only for an exact, case-sensitive "Y". For example, "y", "N" or an empty string all
        ''' give False.
        ''' </summary>
        Public ReadOnly Property EInvoiceNotApplicable As Boolean
            Get
                Return FEInvoiceIsNotApplicable.Equals("Y")
            End Get
        End Property
        ''' <summary>
        ''' Sets every loaded field to an empty, False, zero or today's-date value without touching
        ''' the database. AcCustomerID keeps its initial empty string.
        ''' </summary>
        Public Sub New()
            DoReinitiateData()
        End Sub

        ''' <summary>
        ''' Loads immediately, without DoReinitiateData, so fields the load does not set keep their
        ''' type defaults. A failed load shows a message box and the constructor still returns
        ''' normally.
        ''' </summary>
        Public Sub New(ByVal strAcCustomerID As String, ByVal paramMyConnection As SqlConnection)
            FAcCustomerID = strAcCustomerID
            InitData(paramMyConnection)
        End Sub


        ''' <summary>
        ''' Runs the stored procedure and the currency query in one Try block, so a failure anywhere
        ''' skips all later steps, including the currency query and the counter reset. Fields
        ''' assigned before the failure keep their new values.
        ''' </summary>
        Private Sub InitData(ByVal paramMyConnection As SqlConnection)
            Try
                ' The command object binds the current AcCustomerID and returns the procedure's
                ' result as a DataTable. AcCustomerID must therefore be set before this method is
                ' called.
                Dim DataCommand As New SymeTra("EXEC dbo.pfGetCustomerInfo @AcCustomerID#s")
                DataCommand.SetParameter("AcCustomerID", Me.AcCustomerID, True)
                Dim DataParam As DataTable = DataCommand.ExecuteDataTable(paramMyConnection)
                ' Only the first row is read, and any further rows are ignored. With no rows every
                ' field keeps its previous value, which after DoReinitiateData means the empty
                ' defaults.
                If DataParam.Rows.Count > 0 Then
                    With DataParam
                        ' The name is assigned straight from the cell rather than through
                        ' ToString. A DBNull name therefore fails the conversion and sends control
                        ' to the Catch, leaving every later field unloaded.
                        Me.AcCustomerName = .Rows(0).Item("AcCustomerName")
                        ' Flag columns become True only for an exact "Y". A DBNull cell becomes ""
                        ' through ToString and so gives False.
                        Me.IsAllowExceedCreditTerm = .Rows(0).Item("IsAllowExceedCreditTerm").ToString.Equals("Y")
                        Me.IsAllowExceedCreditLimit = .Rows(0).Item("IsAllowExceedCreditLimit").ToString.Equals("Y")
                        ' Convert.ToDecimal throws on DBNull, so a null limit or balance ends the
                        ' load in the Catch. Numeric text such as "1500.00" converts to 1500.00.
                        Me.LocalCreditLimit = Convert.ToDecimal(.Rows(0).Item("LocalCreditLimit"))
                        Me.LocalBalanceAmount = Convert.ToDecimal(.Rows(0).Item("LocalBalanceAmount"))
                        ' Text columns are read through ToString, so DBNull becomes an empty
                        ' string rather than Nothing.
                        Me.AcTaxID = .Rows(0).Item("AcTaxID").ToString
                        Me.AcTaxIDSST = .Rows(0).Item("AcTaxIDSST").ToString
                        Me.IsMember = .Rows(0).Item("IsMember").ToString.Equals("Y")
                        ' A null expiry date leaves MemberExpireDate as it is and the load goes on.
                        If Not IsDBNull(.Rows(0).Item("MemberExpireDate")) Then
                            Me.MemberExpireDate = Convert.ToDateTime(.Rows(0).Item("MemberExpireDate"))
                        End If
                        Me.MemberNo = .Rows(0).Item("MemberNo").ToString
                        Me.PriceCode = .Rows(0).Item("PriceCode").ToString

                        Me.BillingAddress1 = .Rows(0).Item("BillingAddress1").ToString
                        Me.BillingAddress2 = .Rows(0).Item("BillingAddress2").ToString
                        Me.BillingAddress3 = .Rows(0).Item("BillingAddress3").ToString
                        Me.BillingAddress4 = .Rows(0).Item("BillingAddress4").ToString

                        ' The result columns are named BillingTel1 and BillingTel2, while the
                        ' properties are named BillingPhone1 and BillingPhone2.
                        Me.BillingPhone1 = .Rows(0).Item("BillingTel1").ToString
                        Me.BillingPhone2 = .Rows(0).Item("BillingTel2").ToString
                        Me.BillingFax1 = .Rows(0).Item("BillingFax1").ToString
                        Me.BillingFax2 = .Rows(0).Item("BillingFax2").ToString
                        Me.BillingContact1 = .Rows(0).Item("BillingContact1").ToString
                        Me.BillingContact2 = .Rows(0).Item("BillingContact2").ToString

                        Me.HasShippingAddress = .Rows(0).Item("HasShippingAddress").ToString.Equals("Y")
                        Me.ShipToAddress1 = .Rows(0).Item("ShipToAddress1").ToString
                        Me.ShipToAddress2 = .Rows(0).Item("ShipToAddress2").ToString
                        Me.ShipToAddress3 = .Rows(0).Item("ShipToAddress3").ToString
                        Me.ShipToAddress4 = .Rows(0).Item("ShipToAddress4").ToString
                        Me.ShipToPhone1 = .Rows(0).Item("ShipToPhone1").ToString
                        Me.ShipToPhone2 = .Rows(0).Item("ShipToPhone2").ToString
                        Me.ShipToFax = .Rows(0).Item("ShipToFax").ToString
                        Me.ShipToContact1 = .Rows(0).Item("ShipToContact1").ToString
                        Me.ShipToContact2 = .Rows(0).Item("ShipToContact2").ToString
                        Me.ShipToAttention = .Rows(0).Item("ShipToAttention").ToString

                        ' Each e-invoice value is copied as plain text with no validation. The
                        ' column names match the property names, so a renamed column fails with an
                        ' error in the Catch.
                        Me.EInvoiceRegName = .Rows(0).Item("EInvoiceRegName").ToString
                        Me.EInvoiceRegTIN = .Rows(0).Item("EInvoiceRegTIN").ToString
                        Me.EInvoiceRegNumber = .Rows(0).Item("EInvoiceRegNumber").ToString
                        Me.EInvoiceIsMalaysian = .Rows(0).Item("EInvoiceIsMalaysian").ToString
                        Me.EInvoiceRegType = .Rows(0).Item("EInvoiceRegType").ToString
                        Me.EInvoiceRegNumber_NRIC = .Rows(0).Item("EInvoiceRegNumber_NRIC").ToString
                        Me.EInvoiceRegNumber_PASSPORT = .Rows(0).Item("EInvoiceRegNumber_PASSPORT").ToString
                        Me.EInvoiceRegNumber_BRN = .Rows(0).Item("EInvoiceRegNumber_BRN").ToString
                        Me.EInvoiceRegNumber_ARMY = .Rows(0).Item("EInvoiceRegNumber_ARMY").ToString
                        Me.EInvoiceRegSSTNumber = .Rows(0).Item("EInvoiceRegSSTNumber").ToString
                        Me.EInvoiceRegTourismTaxRegNumber = .Rows(0).Item("EInvoiceRegTourismTaxRegNumber").ToString
                        Me.EInvoiceRegEmail = .Rows(0).Item("EInvoiceRegEmail").ToString
                        Me.AcEInvoiceSupplierMSICID = .Rows(0).Item("AcEInvoiceSupplierMSICID").ToString
                        Me.EInvoiceRegBusinessActivityDescription = .Rows(0).Item("EInvoiceRegBusinessActivityDescription").ToString
                        Me.EInvoiceRegContactNumber = .Rows(0).Item("EInvoiceRegContactNumber").ToString
                        Me.EInvoiceAddressLine0 = .Rows(0).Item("EInvoiceAddressLine0").ToString
                        Me.EInvoiceAddressLine1 = .Rows(0).Item("EInvoiceAddressLine1").ToString
                        Me.EInvoiceAddressLine2 = .Rows(0).Item("EInvoiceAddressLine2").ToString
                        Me.EInvoiceAddressPostalZone = .Rows(0).Item("EInvoiceAddressPostalZone").ToString
                        Me.EInvoiceAddressCityName = .Rows(0).Item("EInvoiceAddressCityName").ToString
                        Me.AcEInvoiceAddressStateID = .Rows(0).Item("AcEInvoiceAddressStateID").ToString
                        Me.AcEInvoiceAddressStateDesc = .Rows(0).Item("AcEInvoiceAddressStateDesc").ToString
                        Me.AcEInvoiceAddressCountryID = .Rows(0).Item("AcEInvoiceAddressCountryID").ToString
                        Me.EInvoiceIsNotApplicable = .Rows(0).Item("EInvoiceIsNotApplicable").ToString
                    End With
                End If

                ' The customer's currency is read from the AcCustomer row itself.
                Using CurrencyAdapter As New SqlDataAdapter("SELECT AcCurrencyID FROM AcCustomer WHERE AcCustomerID = @AcCustomerID", paramMyConnection)
                    ' The ID is sent as a parameter rather than joined into the SQL text.
                    CurrencyAdapter.SelectCommand.Parameters.AddWithValue("@AcCustomerID", Me.AcCustomerID)
                    Dim CurrencyData As New DataTable
                    CurrencyAdapter.Fill(CurrencyData)
                    ' If no AcCustomer row matches, the currency keeps its previous value, which
                    ' is empty after DoReinitiateData.
                    If CurrencyData.Rows.Count > 0 Then Me.AcCurrencyID = CurrencyData.Rows(0).Item("AcCurrencyID").ToString
                End Using

                ' Reached only when both queries completed without error. A failed load therefore
                ' leaves the counter at its earlier value.
                Me.ExceedCreditTermTransactionCount = 0
            Catch ex As Exception
                ' The exception is not rethrown. Callers receive no error and see only the fields
                ' that were set before the failure.
                MessageBox.Show(String.Format("Failed to initialized customer data. Please try again. {0}{1}", vbNewLine, ex.Message), "Initialize Customer Data", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Returns True only when exceeding is not allowed and balance plus the document amount is
        ''' strictly above the limit. For example, balance 800 plus amount 300 gives 1100, which is
        ''' above a limit of 1000, so the result is True. Balance 700 plus 300 gives exactly 1000,
        ''' so the result is False. When IsAllowExceedCreditLimit is True the result is always
        ''' False, whatever the amounts.
        ''' </summary>
        Public Function IsCustomerExceedCreditLimit(ByVal fDocumentLocalAmount As Decimal) As Boolean
            Dim bResult As Boolean = False

            If Not Me.IsAllowExceedCreditLimit Then
                ' Because of the strict comparison, a zero limit with zero balance flags any
                ' positive amount, while an amount of 0 is not flagged.
                If (Me.LocalBalanceAmount + fDocumentLocalAmount) > Me.LocalCreditLimit Then
                    bResult = True
                End If
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Lets one instance be pointed at another customer. The ID is set first because
        ''' DoReinitiateData leaves AcCustomerID untouched and InitData binds it to both queries.
        ''' </summary>
        Public Sub DoRetrieveCustomerInfo(ByVal paramCustomerID As String, ByVal paramMyConnection As SqlConnection)
            Me.AcCustomerID = paramCustomerID
            ' Clearing before loading stops values from the previous customer from surviving when
            ' the new customer has no stored procedure row, a null column is skipped, or the load
            ' fails partway.
            DoReinitiateData()
            InitData(paramMyConnection)

        End Sub
        ''' <summary>
        ''' Clears every loaded field except AcCustomerID and the transaction counter. Properties
        ''' and backing fields are mixed here, which has the same effect because these setters only
        ''' store the value.
        ''' </summary>
        Private Sub DoReinitiateData()
            Me.AcCustomerName = String.Empty
            Me.AcTaxID = String.Empty
            Me.AcTaxIDSST = String.Empty
            Me.AcCurrencyID = String.Empty
            Me.IsAllowExceedCreditTerm = False
            Me.IsAllowExceedCreditLimit = False
            Me.LocalCreditLimit = 0
            Me.LocalBalanceAmount = 0
            Me.IsMember = False
            ' Today's date is the value that stays when InitData finds a null MemberExpireDate on
            ' a reloaded instance.
            Me.MemberExpireDate = Date.Today
            Me.MemberNo = String.Empty
            Me.PriceCode = String.Empty


            ' From here on the backing fields are written directly. The e-invoice block includes
            ' FEInvoiceIsNotApplicable, so EInvoiceNotApplicable reads False after a reset.
            FBillingAddress1 = String.Empty
            FBillingAddress2 = String.Empty
            FBillingAddress3 = String.Empty
            FBillingAddress4 = String.Empty
            FBillingPhone1 = String.Empty
            FBillingPhone2 = String.Empty
            FBillingFax1 = String.Empty
            FBillingFax2 = String.Empty
            FBillingContact1 = String.Empty
            FBillingContact2 = String.Empty

            FHasShippingAddress = False
            FShipToAddress1 = String.Empty
            FShipToAddress2 = String.Empty
            FShipToAddress3 = String.Empty
            FShipToAddress4 = String.Empty
            FShipToPhone1 = String.Empty
            FShipToPhone2 = String.Empty
            FShipToFax = String.Empty
            FShipToContact1 = String.Empty
            FShipToContact2 = String.Empty
            FShipToContact2 = String.Empty
            FShipToAttention = String.Empty

            FEInvoiceRegName = String.Empty
            FEInvoiceRegTIN = String.Empty
            FEInvoiceRegNumber = String.Empty
            FEInvoiceIsMalaysian = String.Empty
            FEInvoiceRegType = String.Empty
            FEInvoiceRegNumber_NRIC = String.Empty
            FEInvoiceRegNumber_PASSPORT = String.Empty
            FEInvoiceRegNumber_BRN = String.Empty
            FEInvoiceRegNumber_ARMY = String.Empty
            FEInvoiceRegSSTNumber = String.Empty
            FEInvoiceRegTourismTaxRegNumber = String.Empty
            FEInvoiceRegEmail = String.Empty
            FAcEInvoiceSupplierMSICID = String.Empty
            FEInvoiceRegBusinessActivityDescription = String.Empty
            FEInvoiceRegContactNumber = String.Empty
            FEInvoiceAddressLine0 = String.Empty
            FEInvoiceAddressLine1 = String.Empty
            FEInvoiceAddressLine2 = String.Empty
            FEInvoiceAddressPostalZone = String.Empty
            FEInvoiceAddressCityName = String.Empty
            FAcEInvoiceAddressStateID = String.Empty
            FAcEInvoiceAddressStateDesc = String.Empty
            FAcEInvoiceAddressCountryID = String.Empty
            FEInvoiceIsNotApplicable = String.Empty
        End Sub
    End Class
End Namespace
