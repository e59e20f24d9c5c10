' Loads one company's e-invoice settings from the database and uses them to build a REST client
' that logs in to the e-invoice API. The constructor stores the company ID and connection, then
' InitData runs a stored procedure and copies the first returned row into properties. It then
' builds the endpoint set, the API client and the login request. Secrets and certificate passwords
' are held encrypted and decrypted on each read. Callers check IsReadyToUse and then await
' DoLogin, which picks the taxpayer or intermediary login path and stores the access token and
' success flag.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports SmartAccLibrary
Imports SmartAccLibrary.SmartAcc
Imports SmartAccLibrary.SmartAcc.Security

''' <summary>
''' One instance holds the settings of a single company. Its state is filled once by the constructor
''' and updated only by DoLogin or by direct property assignment.
''' </summary>
Public Class SmartEInvoiceRestApiClientManager

    ''' <summary>
    ''' These values name the two login paths chosen in DoLogin: TPS calls LoginAsTaxpayerSystem and
    ''' IS calls LoginAsIntermediarySystem.
    ''' </summary>
    Public Enum ClientLoginOptions
        TPS = 1
        [IS] = 2
    End Enum

    ''' <summary>
    ''' Only InitData sets this. It is True once the settings row has loaded without an exception,
    ''' and DoLogin does nothing while it is False.
    ''' </summary>
    Public Property IsReadyToUse As Boolean = False
    Public Property dtAcEInvoiceStore As DataTable
    Public Property AcEInvoiceStoreID As String = String.Empty
    Public Property AcEInvoiceProjectMID As String = String.Empty
    Public Property APIBaseUrl As String = String.Empty
    Public Property ClientID As String = String.Empty

    Public Property TaxpayerSoftCertFileAttachment As Byte()
    Public Property TaxpayerSoftCertFileName As String = String.Empty
    Public Property IntermediarySoftCertFileAttachment As Byte()
    Public Property IntermediarySoftCertFileName As String = String.Empty
    Public Property ClientSecret_Encrypted As String
    ''' <summary>
    ''' Alias for ClientSecret_Decrypted. InitData reads it when it builds the login request, so
    ''' decryption happens at that point.
    ''' </summary>
    Public ReadOnly Property ClientSecret As String
        Get
            Return ClientSecret_Decrypted
        End Get
    End Property
    ''' <summary>
    ''' Each read builds a new SmartAccSecurity with the fixed triple-DES key and IV and decrypts
    ''' the stored text. If Decrypt throws, the stored encrypted text is returned unchanged instead
    ''' of raising an error.
    ''' </summary>
    Public ReadOnly Property ClientSecret_Decrypted As String
        Get
            Dim result As String = ClientSecret_Encrypted
            Dim mySecurity As New SmartAccSecurity(SmartAccSecureKey.SmartTripleDesKey(), SmartAccSecureKey.SmartTripleDesIV())
            Try
                result = mySecurity.Decrypt(ClientSecret_Encrypted)
            Catch ex As Exception

            End Try

            Return result
        End Get
    End Property

    Public Property TaxpayerSoftCertFilePassword_Encrypted As String
    Public ReadOnly Property TaxpayerSoftCertFilePassword As String
        Get
            Return TaxpayerSoftCertFilePassword_Decrypted
        End Get
    End Property
    ''' <summary>
    ''' Uses the same decrypt-or-return-input pattern as ClientSecret_Decrypted. When the column was
    ''' DBNull, InitData stored an empty string, and that string is what Decrypt receives.
    ''' </summary>
    Public ReadOnly Property TaxpayerSoftCertFilePassword_Decrypted As String
        Get
            Dim result As String = TaxpayerSoftCertFilePassword_Encrypted
            Dim mySecurity As New SmartAccSecurity(SmartAccSecureKey.SmartTripleDesKey(), SmartAccSecureKey.SmartTripleDesIV())
            Try
                result = mySecurity.Decrypt(TaxpayerSoftCertFilePassword_Encrypted)
            Catch ex As Exception

            End Try

            Return result
        End Get
    End Property

    Public Property IntermediarySoftCertFilePassword_Encrypted As String
    Public ReadOnly Property IntermediarySoftCertFilePassword As String
        Get
            Return IntermediarySoftCertFilePassword_Decrypted
        End Get
    End Property
    ''' <summary>
    ''' Same pattern as the taxpayer password: decryption runs on every read, and a failed decrypt
    ''' returns the stored text as is.
    ''' </summary>
    Public ReadOnly Property IntermediarySoftCertFilePassword_Decrypted As String
        Get
            Dim result As String = IntermediarySoftCertFilePassword_Encrypted
            Dim mySecurity As New SmartAccSecurity(SmartAccSecureKey.SmartTripleDesKey(), SmartAccSecureKey.SmartTripleDesIV())
            Try
                result = mySecurity.Decrypt(IntermediarySoftCertFilePassword_Encrypted)
            Catch ex As Exception

            End Try

            Return result
        End Get
    End Property

    Public Property ClientLoginOption As String
    ''' <summary>
    ''' Maps the stored text to the enum. Nothing, an empty string or any text other than "IS" or
    ''' "TPS" gives TPS, so DoLogin always takes one of its two login branches.
    ''' </summary>
    Public ReadOnly Property ClientLoginOptionEnum As ClientLoginOptions
        Get
            Dim result As ClientLoginOptions = ClientLoginOptions.TPS
            If Not (String.IsNullOrEmpty(ClientLoginOption)) Then

                If ClientLoginOption = "IS" Then
                    result = ClientLoginOptions.IS
                ElseIf ClientLoginOption = "TPS" Then
                    result = ClientLoginOptions.TPS
                End If

            End If
            Return result
        End Get
    End Property

    Public Property EInvoiceRegTIN As String = String.Empty
    Public Property EInvoiceRegTIN_IsSoleProprietor As Boolean = False
    ''' <summary>
    ''' These defaults apply only until InitData copies the row. A loaded DBNull column becomes an
    ''' empty string through ToString, not the default.
    ''' </summary>
    Public Property EInvoiceRegType As String = "BRN"
    Public Property EInvoiceRegNumber As String = String.Empty
    Public Property EInvoiceVersion As String = "1.0"
    Public Property InvoicingPortalUrl As String = String.Empty

    Public Property myAPIClient As [SmartEInvoiceRestClient].SmartEInvoiceRestClient.MyInvoisClient
    Public Property myEndpoints As [SmartEInvoiceRestClient].SmartEInvoiceRestClient.MyInvoisEndpoints
    Public Property myLoginRequest As [SmartEInvoiceRestClient].SmartEInvoiceRestClient.MyInvoisLoginRequest
    ''' <summary>
    ''' Declared As Object, so DoLogin reads IsSuccessStatusCode and Data.access_token by late
    ''' binding. A member the response lacks fails only at run time.
    ''' </summary>
    Public Property myLoginResponse As Object = Nothing

    Public Property IsLoginSuccess As Boolean = False
    Public Property BearerAccessToken As String = String.Empty

    Dim FAcCompanyID As String = String.Empty
    Private FAcDbConnection As AcDBConnection

    Public Property AcCompanyID As String
        Get
            Return FAcCompanyID
        End Get
        Set(ByVal value As String)
            FAcCompanyID = value
        End Set
    End Property
    Public Property myDBConnection As AcDBConnection
        Get
            Return FAcDbConnection
        End Get
        Set(ByVal value As AcDBConnection)
            FAcDbConnection = value
        End Set
    End Property
    ''' <summary>
    ''' Loads the settings right away from the database. No network call happens here; login is a
    ''' separate awaited step.
    ''' </summary>
    Public Sub New(ByVal paramAcCompanyID As String, ByVal paramAcDbConnection As AcDBConnection)
        FAcCompanyID = paramAcCompanyID
        FAcDbConnection = paramAcDbConnection
        InitData()
    End Sub

    Private Sub InitData()

        ' The connection string is read outside the Try, so a Nothing connection makes the
        ' constructor throw. An error inside the Try leaves IsReadyToUse False, and the properties
        ' keep whatever was assigned before the failure.
        Using SQLCon = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
            Try
                SQLCon.Open()

                ' Runs the stored procedure through SymeTra with the company ID bound by name.
                ' Only the first row of the result is used; any further rows are ignored.
                Dim cmdAcEInvoiceStore As New SymeTra("EXEC pfGetAcEInvoiceStoreForEInvoiceProcess @AcCompanyID#s")
                cmdAcEInvoiceStore.SetParameter("AcCompanyID", AcCompanyID, True)
                dtAcEInvoiceStore = cmdAcEInvoiceStore.ExecuteDataTable(SQLCon)

                If dtAcEInvoiceStore.Rows.Count > 0 Then
                    Dim dr As DataRow = dtAcEInvoiceStore.Rows(0)
                    ' This is set as soon as a row exists, before any column is read. If a later
                    ' read throws, the Catch sets it back to False.
                    IsReadyToUse = True

                    AcEInvoiceStoreID = dr("AcEInvoiceStoreID").ToString
                    AcEInvoiceProjectMID = dr("AcEInvoiceProjectMID").ToString
                    APIBaseUrl = dr("APIBaseUrl").ToString
                    ClientID = dr("ClientID").ToString

                    ClientSecret_Encrypted = dr("ClientSecret").ToString

                    ClientLoginOption = dr("ClientLoginOption").ToString
                    EInvoiceVersion = dr("EInvoiceVersion").ToString
                    InvoicingPortalUrl = dr("InvoicingPortalUrl").ToString
                    EInvoiceRegTIN = dr("EInvoiceRegTIN").ToString
                    ' Only the exact text "Y" gives True. "N", an empty string or a DBNull column
                    ' (whose ToString is empty) all give False.
                    EInvoiceRegTIN_IsSoleProprietor = dr("EInvoiceRegTIN_IsSoleProprietor").ToString.Equals("Y")
                    EInvoiceRegType = dr("EInvoiceRegType").ToString
                    EInvoiceRegNumber = dr("EInvoiceRegNumber").ToString

                    ' Nullable columns are checked with IsDBNull. A missing certificate becomes
                    ' Nothing, and a missing name or password becomes an empty string.
                    If IsDBNull(dr("TaxpayerSoftCertFileAttachment")) Then
                        TaxpayerSoftCertFileAttachment = Nothing
                    Else
                        TaxpayerSoftCertFileAttachment = dr("TaxpayerSoftCertFileAttachment")
                    End If
                    If IsDBNull(dr("TaxpayerSoftCertFileName")) Then
                        TaxpayerSoftCertFileName = String.Empty
                    Else
                        TaxpayerSoftCertFileName = dr("TaxpayerSoftCertFileName").ToString
                    End If
                    If IsDBNull(dr("TaxpayerSoftCertFilePassword")) Then
                        TaxpayerSoftCertFilePassword_Encrypted = String.Empty

                    Else
                        TaxpayerSoftCertFilePassword_Encrypted = dr("TaxpayerSoftCertFilePassword").ToString
                    End If

                    If IsDBNull(dr("IntermediarySoftCertFileAttachment")) Then
                        IntermediarySoftCertFileAttachment = Nothing
                    Else
                        IntermediarySoftCertFileAttachment = dr("IntermediarySoftCertFileAttachment")
                    End If
                    If IsDBNull(dr("IntermediarySoftCertFileName")) Then
                        IntermediarySoftCertFileName = String.Empty
                    Else
                        IntermediarySoftCertFileName = dr("IntermediarySoftCertFileName").ToString
                    End If
                    If IsDBNull(dr("IntermediarySoftCertFilePassword")) Then
                        IntermediarySoftCertFilePassword_Encrypted = String.Empty

                    Else
                        IntermediarySoftCertFilePassword_Encrypted = dr("IntermediarySoftCertFilePassword").ToString
                    End If

                    ' Each endpoint column is read with ToString, so a DBNull column yields an
                    ' empty endpoint without error. A column absent from the result makes the
                    ' DataRow indexer throw, and the Catch resets IsReadyToUse.
                    myEndpoints = New [SmartEInvoiceRestClient].SmartEInvoiceRestClient.MyInvoisEndpoints() With {
                        .LoginAsTaxpayerSystemEndpoint = dr("LoginAsTaxPayerSystemEndpoint").ToString,
                        .LoginAsIntermediarySystemEndpoint = dr("LoginAsIntermediarySystemEndpoint").ToString,
                        .GetAllDocumentTypesEndpoint = dr("GetAllDocumentTypesEndpoint").ToString,
                        .GetDocumentTypeEndpoint = dr("GetDocumentTypeEndpoint").ToString,
                        .ValidateTaxpayerTinEndpoint = dr("ValidateTaxpayerTINEndpoint").ToString,
                        .SubmitDocumentEndpoint = dr("SubmitDocumentsEndpoint").ToString,
                        .GetDocumentEndpoint = dr("GetDocumentEndpoint").ToString,
                        .GetSubmissionEndpoint = dr("GetSubmissionEndpoint").ToString,
                        .GetDocumentDetailsEndpoint = dr("GetDocumentDetailsEndpoint").ToString,
                        .CancelDocumentEndpoint = dr("CancelDocumentEndpoint").ToString,
                        .RejectDocumentEndpoint = dr("RejectDocumentEndpoint").ToString
                    }
                    myAPIClient = New [SmartEInvoiceRestClient].SmartEInvoiceRestClient.MyInvoisClient(APIBaseUrl, myEndpoints)
                    ' ClientSecret is decrypted once here, so the request holds the plain secret
                    ' as it was at load time. Later changes to ClientSecret_Encrypted do not reach
                    ' myLoginRequest.
                    myLoginRequest = New [SmartEInvoiceRestClient].SmartEInvoiceRestClient.MyInvoisLoginRequest() With {.client_id = ClientID, .client_secret = ClientSecret}


                End If
                ' The Using block disposes the connection on both the normal and the exception
                ' path, so release does not depend on this call being reached.
                SQLCon.Close()


            Catch ex As Exception
                ' Properties copied before the failing read keep their values. After a failure,
                ' only IsReadyToUse reflects the outcome.
                IsReadyToUse = False
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Await this after construction. When IsReadyToUse is False it returns at once and leaves
    ''' IsLoginSuccess and BearerAccessToken at their previous values.
    ''' </summary>
    Public Async Function DoLogin() As Task
        If IsReadyToUse Then
            If ClientLoginOptionEnum = ClientLoginOptions.IS Then
                ' A sole proprietor is identified by the TIN and registration number joined with a
                ' colon; for example, TIN T1 and number R1 give "T1:R1". Other taxpayers pass the
                ' TIN alone.
                If EInvoiceRegTIN_IsSoleProprietor Then
                    Dim taxPayerIDB64 As String = String.Format("{0}:{1}", EInvoiceRegTIN, EInvoiceRegNumber)
                    myLoginResponse = Await myAPIClient.LoginAsIntermediarySystem(myLoginRequest, taxPayerIDB64)
                Else
                    myLoginResponse = Await myAPIClient.LoginAsIntermediarySystem(myLoginRequest, EInvoiceRegTIN)
                End If

            ElseIf ClientLoginOptionEnum = ClientLoginOptions.TPS Then
                myLoginResponse = Await myAPIClient.LoginAsTaxpayerSystem(myLoginRequest)
            End If

            ' A failed response sets IsLoginSuccess to False and clears the token, so a token from
            ' an earlier successful call is not kept alongside a failed login.
            If (myLoginResponse.IsSuccessStatusCode) Then
                IsLoginSuccess = True
                BearerAccessToken = myLoginResponse.Data.access_token

            Else
                IsLoginSuccess = False
                BearerAccessToken = String.Empty
            End If

        End If

    End Function


End Class
