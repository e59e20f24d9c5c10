' Lets a user choose a SQL Server instance, a database and a login mode, and shows the resulting
' connection string before saving. The read-only properties read the controls live, so a caller
' gets the on-screen values after the dialog closes with Yes or No. Any edit to server, database,
' user, password or the checkbox rebuilds the shown string through getConnectionString. Server
' names are enumerated once and cached, while database names are queried from master on demand.
Imports System.Data.Sql
Imports System.Data.SqlClient
Public Class dpm20020DatabaseSetupDialog

    Dim servers As SqlDataSourceEnumerator = SqlDataSourceEnumerator.Instance()
    ''' <summary>
    ''' Holds the last enumeration result; while it has no rows, a click on the server dropdown
    ''' button enumerates again, so an empty result is retried on the next click.
    ''' </summary>
    Dim tableServers As New DataTable()


#Region "Properties"
    Private FDatabaseInstanceName As String
    Private FDatabaseName As String
    Private FUserName As String
    Private FPassword As String
    Private FIntegratedSecurity As Boolean

    ''' <summary>
    ''' Each property reads its control at call time, so typed text counts the same as a picked list
    ''' item.
    ''' </summary>
    ReadOnly Property DatabaseInstanceName As String
        Get
            Return cboSQLServerInstanceName.Text
        End Get
    End Property

    ReadOnly Property DatabaseName As String
        Get
            Return cboDatabaseName.Text
        End Get
    End Property

    ReadOnly Property UserName As String
        Get
            Return txtUserName.Text
        End Get
    End Property

    ReadOnly Property Password As String
        Get
            Return txtPassword.Text
        End Get
    End Property

    ReadOnly Property IsIntegratedSecurity As Boolean
        Get
            Return chkIntegratedSecurity.Checked
        End Get
    End Property


#End Region

    Private Sub btnTestConnect_Click(sender As Object, e As EventArgs) Handles btnTestConnect.Click
        TestDatabaseConnection()
    End Sub

    Private Sub dpm20020DatabaseSetupDialog_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Fills the connection-string box once the form is visible, so it matches the initial
        ' control values even if no change event has fired.
        ValidateConnectionString()
    End Sub

    ''' <summary>
    ''' Example: server SRV\SQL1, database Sales and the checkbox on give Data
    ''' Source=SRV\SQL1;Initial Catalog=Sales;Integrated Security=True; with it off, User ID and
    ''' Password are appended instead.
    ''' </summary>
    Private Function getConnectionString() As String
        Dim strConnectionString As String = String.Empty

        If IsIntegratedSecurity Then
            strConnectionString = $"Data Source={DatabaseInstanceName};Initial Catalog={DatabaseName};Integrated Security=True"
        Else
            strConnectionString = $"Data Source={DatabaseInstanceName};Initial Catalog={DatabaseName};Persist Security Info=True;User ID={UserName};Password={Password}"
        End If
        Return strConnectionString
    End Function

    Private Function getYNFromBoolean(value As Boolean) As String
        If value = True Then
            Return "Y"
        Else
            Return "N"
        End If
    End Function
    Private Sub cboSQLServerInstanceName_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles cboSQLServerInstanceName.ButtonClick

        ' After one lookup has found servers, later button clicks reuse the items already added.
        If tableServers.Rows.Count = 0 Then
            ' The typed text is kept because the box shows a wait message during the lookup.
            Dim strSave As String = cboSQLServerInstanceName.Text

            Try
                cboSQLServerInstanceName.EditValue = "Retrieving...please wait."
                tableServers = servers.GetDataSources()

                Dim servernames As New List(Of String)()

                For Each row As DataRow In tableServers.Rows

                    ' A default instance has an empty InstanceName and is listed by server name
                    ' alone; a named one is joined with a backslash, so SRV and SQL1 give
                    ' SRV\SQL1.
                    If String.IsNullOrEmpty(row("InstanceName").ToString()) Then
                        servernames.Add(row("ServerName").ToString())
                    Else
                        servernames.Add(row("ServerName").ToString() _
                                & "\" + row("InstanceName").ToString())
                    End If

                Next

                cboSQLServerInstanceName.Properties.Items.AddRange(servernames)

            Finally
                ' Restores the saved text when servers were found and blanks the box otherwise,
                ' clearing the wait message; with no Catch, an enumeration error still propagates
                ' after this runs.
                If cboSQLServerInstanceName.Properties.Items.Count > 0 Then
                    cboSQLServerInstanceName.EditValue = strSave
                Else
                    cboSQLServerInstanceName.EditValue = String.Empty
                End If

            End Try
        End If

    End Sub

    Private Sub cboDatabaseName_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles cboDatabaseName.ButtonClick
        Dim databaseNames As New List(Of String)
        Dim sqlConnectionString As String
        Dim sqlQuery As String

        If cboSQLServerInstanceName.Text = "" Then
            MessageBox.Show("You must select a server.", "Retrieve Database", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Dim InstanceName As String = cboSQLServerInstanceName.Text

        ' Connects to master rather than the chosen database, since the target may not be picked
        ' yet.
        If IsIntegratedSecurity Then
            sqlConnectionString = "Data Source=" & InstanceName & " ;" & "Integrated Security=True;Initial Catalog=master"
        Else
            sqlConnectionString = $"Data Source={InstanceName} ;User ID={UserName};Password={Password};Initial Catalog=master"
        End If

        ' Saved for the same reason as in the server lookup: the wait message overwrites the text.
        Dim strSave As String = cboDatabaseName.Text

        ' Databases are fetched while the list is empty; a change of server empties it, so the
        ' list is read again for the new server.
        If cboDatabaseName.Properties.Items.Count = 0 Then

            Try

                cboDatabaseName.EditValue = "Retrieving...please wait."
                ' An error from Open or the query is shown in a message box, and the Finally block
                ' resets the text.
                Using sqlConnection As New SqlClient.SqlConnection(sqlConnectionString)
                    sqlConnection.Open()
                    sqlQuery = "select name from sys.databases order by name;"
                    Dim sqlCommand As New SqlClient.SqlCommand(sqlQuery, sqlConnection)
                    Dim dataReader As SqlDataReader = sqlCommand.ExecuteReader()

                    While dataReader.Read()
                        databaseNames.Add(dataReader.Item(0).ToString)
                    End While

                    cboDatabaseName.Properties.Items.AddRange(databaseNames)
                End Using
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Retrieve Database", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                If cboDatabaseName.Properties.Items.Count > 0 Then
                    cboDatabaseName.EditValue = strSave
                Else
                    cboDatabaseName.EditValue = String.Empty
                End If

            End Try
        End If

    End Sub

    Private Sub ValidateConnectionString()
        txtConnectionString.EditValue = Me.getConnectionString()
    End Sub

    Private Sub cboSQLServerInstanceName_TextChanged(sender As Object, e As EventArgs) Handles cboSQLServerInstanceName.TextChanged
        ' Runs on every keystroke, so even a partly typed server name drops the database list and
        ' rebuilds the string.
        cboDatabaseName.Properties.Items.Clear()
        ValidateConnectionString()
    End Sub

    Private Sub txtUserName_TextChanged(sender As Object, e As EventArgs) Handles txtUserName.TextChanged
        ValidateConnectionString()
    End Sub

    Private Sub txtPassword_TextChanged(sender As Object, e As EventArgs) Handles txtPassword.TextChanged
        ValidateConnectionString()
    End Sub

    Private Sub txtDatabaseName_EditValueChanged(sender As Object, e As EventArgs)
        ValidateConnectionString()
    End Sub

    Private Sub cboDatabaseName_TextChanged(sender As Object, e As EventArgs) Handles cboDatabaseName.TextChanged
        ValidateConnectionString()
    End Sub

    Private Sub chkIntegratedSecurity_CheckedChanged(sender As Object, e As EventArgs) Handles chkIntegratedSecurity.CheckedChanged
        ValidateConnectionString()
    End Sub

    ''' <summary>
    ''' Returns True only when Open succeeds with the current string; a blank or all-space database
    ''' name fails at once without connecting. The outcome is shown through RefreshLabelStatus, and
    ''' the button handler ignores the return value.
    ''' </summary>
    Private Function TestDatabaseConnection() As Boolean
        Dim bIsSuccess As Boolean = False

        If DatabaseName.Trim = String.Empty Then
            RefreshLabelStatus("Failed to connect to database", False)
            Return False
        End If

        Dim cnConnection As New SqlConnection(Me.getConnectionString())

        Try
            cnConnection.Open()
            RefreshLabelStatus($"Success to connect to database: {DatabaseName}", True)
            bIsSuccess = True
        Catch ex As Exception
            RefreshLabelStatus($"Failed to connect to database: {DatabaseName}", False)
            bIsSuccess = False
        Finally
            ' Runs whether or not Open succeeded, so the connection is released in both cases.
            cnConnection.Close()
        End Try

        Return bIsSuccess
    End Function

    ''' <summary>
    ''' Message and colour change together: green for success, red for failure.
    ''' </summary>
    Private Sub RefreshLabelStatus(ByVal strMessage As String, ByVal bIsSuccess As Boolean)
        lblStatus.Text = strMessage
        If bIsSuccess = True Then
            lblStatus.Appearance.ForeColor = Color.Green
        Else
            lblStatus.Appearance.ForeColor = Color.Red
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' No and Yes tell the caller whether to take the property values; the dialog stores
        ' nothing itself.
        Me.DialogResult = DialogResult.No
        Me.Close()
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Me.DialogResult = DialogResult.Yes
        Me.Close()
    End Sub
End Class
