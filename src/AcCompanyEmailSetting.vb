''' <summary>
''' Holds one company's outgoing email configuration, loaded from the AcCompanyEmailSetting table by
''' setting ID and company ID. The constructor stores both IDs and hands them to InitData, which
''' first resets every field to a default and then overwrites the fields from the first matching
''' row. RefreshData reruns the same load with the IDs currently held. After loading, AuthMethod
''' decides which related objects are built on the same connection: an OAuth client and token for
''' "OAuth2", a service client for "ServiceApi", and none otherwise. Read-only properties turn the
''' stored Y/N flags into Booleans, scale the timeout and decrypt the password on demand.
''' </summary>
Public Class AcCompanyEmailSetting

    ''' <summary>
    ''' Key of the loaded row; InitData empties it before querying, so it keeps a value only when a
    ''' row is found.
    ''' </summary>
    Private FAcCompanyEmailSettingID As String
    Private FAcCompanyEmailSettingDesc As String
    Private FAcCompanyID As String
    Private FCompanyEmailAddress As String
    Private FCompanyEmailName As String
    Private FOutgoingMailServerSMTP As String
    ''' <summary>
    ''' Port and timeout are read with Convert.ToInt32, so a DBNull in either column makes InitData
    ''' throw instead of keeping the default.
    ''' </summary>
    Private FOutgoingMailServerPort As Integer
    Private FMailServerTimeout As Integer
    ''' <summary>
    ''' Flag fields hold "Y" or "N" text; only an exact, case-sensitive "Y" counts as true in
    ''' EnableAuthentication and EnableSSL.
    ''' </summary>
    Private FIsEnableAuthentication As String
    Private FLoginUserName As String
    ''' <summary>
    ''' Password exactly as read from the table; LoginPassword_Decrypted decrypts it on each read,
    ''' and the setter stores whatever it is given without encrypting it.
    ''' </summary>
    Private FLoginPassword As String
    Private FIsRememberPassword As String
    Private FIsEnableSSL As String
    Private FAuthMethod As String
    Private FAcEmailOAuthClientID As String
    Private FAcEmailOAuthTokenID As String
    Private FAcEmailServiceClientID As String
    ''' <summary>
    ''' These are filled only when AuthMethod selects them in InitData and are otherwise Nothing, so
    ''' callers must check AuthMethod or test for Nothing before use.
    ''' </summary>
    Private FAcEmailOAuthToken As AcEmailOAuthToken
    Private FAcEmailOAuthClient As AcEmailOAuthClient
    Private FAcEmailServiceClient As AcEmailServiceClient

    Public ReadOnly Property MailServerTimeout_Seconds As Integer
        Get
            ' The result is 1000 times the stored value: the default 60 gives 60000, which is
            ' milliseconds when MailServerTimeout holds seconds.
            Return FMailServerTimeout * 1000
        End Get
    End Property

    Public ReadOnly Property LoginPassword_Decrypted As String
        Get
            ' Starts from the stored text so that, if Decrypt throws, the empty Catch lets the
            ' undecrypted value be returned unchanged.
            Dim FLoginPasswordDecrypted As String = Me.FLoginPassword
            ' A new security object is built on every read from the key and IV constants in
            ' SmartAccSecureKey.
            Dim mySmartSecurity As New SmartAccLibrary.SmartAcc.Security.SmartAccSecurity(SmartAccLibrary.SmartAccSecureKey.SmartTripleDesKey, SmartAccLibrary.SmartAccSecureKey.SmartTripleDesIV)

            Try
                FLoginPasswordDecrypted = mySmartSecurity.Decrypt(Me.FLoginPassword)
            Catch ex As Exception

            End Try
            Return FLoginPasswordDecrypted
        End Get
    End Property

    Public ReadOnly Property EnableAuthentication As Boolean
        Get
            ' Case-sensitive match: "y" or "Yes" yields False, and a flag set to Nothing through
            ' the setter makes this getter throw.
            Return CBool(Me.FIsEnableAuthentication.Equals("Y"))
        End Get
    End Property

    Public ReadOnly Property EnableSSL As Boolean
        Get
            Return CBool(Me.FIsEnableSSL.Equals("Y"))
        End Get
    End Property

    Public Property AcCompanyEmailSettingID As String
        Get
            Return FAcCompanyEmailSettingID
        End Get
        Set(value As String)
            FAcCompanyEmailSettingID = value
        End Set
    End Property

    Public Property AcCompanyEmailSettingDesc As String
        Get
            Return FAcCompanyEmailSettingDesc
        End Get
        Set(value As String)
            FAcCompanyEmailSettingDesc = value
        End Set
    End Property

    Public Property AcCompanyID As String
        Get
            Return FAcCompanyID
        End Get
        Set(value As String)
            FAcCompanyID = value
        End Set
    End Property

    Public Property CompanyEmailAddress As String
        Get
            Return FCompanyEmailAddress
        End Get
        Set(value As String)
            FCompanyEmailAddress = value
        End Set
    End Property

    Public Property CompanyEmailName As String
        Get
            Return FCompanyEmailName
        End Get
        Set(value As String)
            FCompanyEmailName = value
        End Set
    End Property

    Public Property OutgoingMailServerSMTP As String
        Get
            Return FOutgoingMailServerSMTP
        End Get
        Set(value As String)
            FOutgoingMailServerSMTP = value
        End Set
    End Property

    Public Property OutgoingMailServerPort As Integer
        Get
            Return FOutgoingMailServerPort
        End Get
        Set(value As Integer)
            FOutgoingMailServerPort = value
        End Set
    End Property

    Public Property MailServerTimeout As Integer
        Get
            Return FMailServerTimeout
        End Get
        Set(value As Integer)
            FMailServerTimeout = value
        End Set
    End Property

    Public Property IsEnableAuthentication As String
        Get
            Return FIsEnableAuthentication
        End Get
        Set(value As String)
            FIsEnableAuthentication = value
        End Set
    End Property

    Public Property LoginUserName As String
        Get
            Return FLoginUserName
        End Get
        Set(value As String)
            FLoginUserName = value
        End Set
    End Property

    Public Property LoginPassword As String
        Get
            Return FLoginPassword
        End Get
        Set(value As String)
            FLoginPassword = value
        End Set
    End Property

    Public Property IsRememberPassword As String
        Get
            Return FIsRememberPassword
        End Get
        Set(value As String)
            FIsRememberPassword = value
        End Set
    End Property

    Public Property IsEnableSSL As String
        Get
            Return FIsEnableSSL
        End Get
        Set(value As String)
            FIsEnableSSL = value
        End Set
    End Property

    Public Property AuthMethod As String
        Get
            Return FAuthMethod
        End Get
        Set(value As String)
            FAuthMethod = value
        End Set
    End Property

    Public Property AcEmailOAuthClientID As String
        Get
            Return FAcEmailOAuthClientID
        End Get
        Set(value As String)
            FAcEmailOAuthClientID = value
        End Set
    End Property

    Public Property AcEmailOAuthTokenID As String
        Get
            Return FAcEmailOAuthTokenID
        End Get
        Set(value As String)
            FAcEmailOAuthTokenID = value
        End Set
    End Property

    Public Property AcEmailServiceClientID As String
        Get
            Return FAcEmailServiceClientID
        End Get
        Set(value As String)
            FAcEmailServiceClientID = value
        End Set
    End Property

    Public Property MyAcEmailOAuthToken As AcEmailOAuthToken
        Get
            Return FAcEmailOAuthToken
        End Get
        Set(value As AcEmailOAuthToken)
            FAcEmailOAuthToken = value
        End Set
    End Property

    Public Property MyAcEmailOAuthClient As AcEmailOAuthClient
        Get
            Return FAcEmailOAuthClient
        End Get
        Set(value As AcEmailOAuthClient)
            FAcEmailOAuthClient = value
        End Set
    End Property

    Public Property MyAcEmailServiceClient As AcEmailServiceClient
        Get
            Return FAcEmailServiceClient
        End Get
        Set(value As AcEmailServiceClient)
            FAcEmailServiceClient = value
        End Set
    End Property

    ''' <summary>
    ''' The IDs assigned here are passed straight to InitData, which overwrites them: the company ID
    ''' keeps the parameter value, while the setting ID is emptied unless a row is found.
    ''' </summary>
    Public Sub New(ByVal paramAcCompanyEmailSettingID As String, ByVal paramAcCompanyID As String, ByVal paramDbConnection As SqlClient.SqlConnection)
        Me.FAcCompanyEmailSettingID = paramAcCompanyEmailSettingID
        Me.FAcCompanyID = paramAcCompanyID
        InitData(Me.FAcCompanyEmailSettingID, Me.FAcCompanyID, paramDbConnection)
    End Sub

    ''' <summary>
    ''' Resets every field to its default before querying, so a missing row leaves a blank setting
    ''' with a timeout of 60, authentication and remember-password on, SSL off and Basic auth.
    ''' Calling it again on an existing object discards all earlier loaded values and related
    ''' objects.
    ''' </summary>
    Public Sub InitData(ByVal paramAcCompanyEmailSettingID As String, ByVal paramAcCompanyID As String, ByVal paramDbConnection As SqlClient.SqlConnection)
        Me.FAcCompanyEmailSettingID = String.Empty
        Me.FAcCompanyEmailSettingDesc = String.Empty
        Me.FAcCompanyID = paramAcCompanyID
        Me.FCompanyEmailAddress = String.Empty
        Me.FCompanyEmailName = String.Empty
        Me.FOutgoingMailServerSMTP = String.Empty
        Me.FOutgoingMailServerPort = 0
        Me.FMailServerTimeout = 60 'SECOND
        Me.FIsEnableAuthentication = "Y"
        Me.FLoginUserName = String.Empty
        Me.FLoginPassword = String.Empty
        Me.FIsRememberPassword = "Y"
        Me.FIsEnableSSL = "N"
        Me.FAuthMethod = "Basic"
        Me.FAcEmailOAuthClientID = String.Empty
        Me.FAcEmailOAuthTokenID = String.Empty
        Me.FAcEmailServiceClientID = String.Empty

        Me.FAcEmailOAuthClient = Nothing
        Me.FAcEmailOAuthToken = Nothing
        Me.FAcEmailServiceClient = Nothing

        ' Both IDs filter the query; if several rows match, only the first is used.
        Dim cmd As New SymeTra("SELECT * FROM AcCompanyEmailSetting WHERE AcCompanyEmailSettingID = @AcCompanyEmailSettingID#s AND AcCompanyID = @AcCompanyID#s")
        cmd.SetParameter("AcCompanyEmailSettingID", paramAcCompanyEmailSettingID, True)
        cmd.SetParameter("AcCompanyID", paramAcCompanyID, True)
        Dim myDT As DataTable = cmd.ExecuteDataTable(paramDbConnection)
        ' With no matching row, the defaults set above stay in place and no exception is raised.
        If (myDT.Rows.Count > 0) Then
            With myDT.Rows(0)
                ' ToString turns DBNull text columns into empty strings.
                Me.FAcCompanyEmailSettingID = .Item("AcCompanyEmailSettingID").ToString
                Me.FAcCompanyEmailSettingDesc = .Item("AcCompanyEmailSettingDesc").ToString
                ' The company ID comes from the parameter, not the row, and equals the value used
                ' in the filter.
                Me.FAcCompanyID = paramAcCompanyID
                Me.FCompanyEmailAddress = .Item("CompanyEmailAddress").ToString
                Me.FCompanyEmailName = .Item("CompanyEmailName").ToString
                Me.FOutgoingMailServerSMTP = .Item("OutgoingMailServerSMTP").ToString
                Me.FOutgoingMailServerPort = Convert.ToInt32(.Item("OutgoingMailServerPort"))
                Me.FMailServerTimeout = Convert.ToInt32(.Item("MailServerTimeout"))
                Me.FIsEnableAuthentication = .Item("IsEnableAuthentication").ToString()
                Me.FLoginUserName = .Item("LoginUserName").ToString()
                Me.FLoginPassword = .Item("LoginPassword").ToString()
                Me.FIsRememberPassword = .Item("IsRememberPassword").ToString()
                Me.FIsEnableSSL = .Item("IsEnableSSL").ToString()
                Me.FAuthMethod = .Item("AuthMethod").ToString()
                Me.FAcEmailOAuthClientID = .Item("AcEmailOAuthClientID").ToString()
                Me.FAcEmailOAuthTokenID = .Item("AcEmailOAuthTokenID").ToString()
                Me.FAcEmailServiceClientID = .Item("AcEmailServiceClientID").ToString()

                ' Exact, case-sensitive compare on the stored method; "Basic" or any other value
                ' builds no related object, so all three stay Nothing from the reset above. The
                ' related objects load through the same connection, so it must still be usable at
                ' this point.
                If (Me.FAuthMethod.Equals("OAuth2")) Then
                    Me.FAcEmailOAuthClient = New AcEmailOAuthClient(Me.FAcEmailOAuthClientID, paramDbConnection)
                    Me.FAcEmailOAuthToken = New AcEmailOAuthToken(Me.FAcEmailOAuthTokenID, paramDbConnection)
                ElseIf (Me.FAuthMethod.Equals("ServiceApi")) Then
                    Me.FAcEmailServiceClient = New AcEmailServiceClient(Me.FAcEmailServiceClientID, paramDbConnection)
                End If
            End With
        End If
    End Sub

    Public Sub RefreshData(ByVal paramDbConnection As SqlClient.SqlConnection)
        ' Reloads using the IDs currently held, including any set through the property setters
        ' since the last load.
        InitData(Me.FAcCompanyEmailSettingID, Me.FAcCompanyID, paramDbConnection)
    End Sub

End Class
