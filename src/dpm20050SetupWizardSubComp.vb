' Sets up a subsidiary-company link between two SQL Server databases, one for the parent company
' and one for the subsidiary. Each connection is entered through the shared database setup dialog,
' which writes its results back into this wizard's text boxes. The connection-string boxes then
' drive the company lookups and the client socket registration. Users are expected to configure a
' database first, then load its company list, then register. Finish and Cancel only set
' DialogResult and close, so the caller decides what to do with the entered values.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports SmartAccLibrary

Imports System.Data

Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Controls
Imports DevExpress.Utils

Imports Atp.FileSystem


Partial Public Class dpm20050SetupWizardSubComp
    Inherits ValbeRo.smartScreenBase

    ''' <summary>
    ''' Seeds the setup dialog with the current subsidiary fields and copies the edited values back.
    ''' The connection-string box is filled only here, from the dialog's own connection string.
    ''' DoRetrieveCompanyFromSubdidiaryServer reads that box.
    ''' </summary>
    Private Sub DoConfigureSubCompDB()

        Using vDiag As New dpm20020DatabaseSetupDialog
            With vDiag
                .Text = "Configure Database Connection for Subsidiary Company"

                .cboSQLServerInstanceName.Text = txtSubCompDBInstanceName.Text

                .txtUserName.Text = txtSubCompDBUserName.Text
                .txtPassword.Text = txtSubCompDBPassword.Text
                .chkIntegratedSecurity.Checked = chkSubCompDBIntegratedSecurity.Checked

                .cboDatabaseName.Text = txtSubCompDBDatabaseName.Text

                ' Values are copied back only on a Yes result. Any other close of the dialog
                ' leaves the wizard fields unchanged.
                If .ShowDialog(Me) = Windows.Forms.DialogResult.Yes Then
                    txtSubCompDBInstanceName.Text = .cboSQLServerInstanceName.Text

                    txtSubCompDBUserName.Text = .txtUserName.Text
                    txtSubCompDBPassword.Text = .txtPassword.Text
                    chkSubCompDBIntegratedSecurity.Checked = .chkIntegratedSecurity.Checked

                    txtSubCompDBDatabaseName.Text = .cboDatabaseName.Text

                    txtSubCompDBConnectionString.Text = .txtConnectionString.Text
                End If

            End With
        End Using
    End Sub

    ''' <summary>
    ''' Same round trip as DoConfigureSubCompDB, but for the parent database. The resulting
    ''' connection string is used both by the parent company lookup and by DoRegisterClientSocket.
    ''' </summary>
    Private Sub DoConfigureParentDB()

        Using vDiag As New dpm20020DatabaseSetupDialog
            With vDiag
                .Text = "Configure Database Connection for Parent Company"

                .cboSQLServerInstanceName.Text = txtParentDBInstanceName.Text

                .txtUserName.Text = txtParentDBUserName.Text
                .txtPassword.Text = txtParentDBPassword.Text
                .chkIntegratedSecurity.Checked = chkParentDBIntegratedSecurity.Checked

                .cboDatabaseName.Text = txtParentDBDatabaseName.Text

                If .ShowDialog(Me) = Windows.Forms.DialogResult.Yes Then
                    txtParentDBInstanceName.Text = .cboSQLServerInstanceName.Text

                    txtParentDBUserName.Text = .txtUserName.Text
                    txtParentDBPassword.Text = .txtPassword.Text
                    chkParentDBIntegratedSecurity.Checked = .chkIntegratedSecurity.Checked

                    txtParentDBDatabaseName.Text = .cboDatabaseName.Text

                    txtParentDBConnectionString.Text = .txtConnectionString.Text
                End If

            End With
        End Using
    End Sub

    Private Sub btnConfigureSubCompDB_Click(sender As Object, e As EventArgs) Handles btnConfigureSubCompDB.Click
        DoConfigureSubCompDB()
    End Sub

    Private Sub btnConfigureParentDB_Click(sender As Object, e As EventArgs) Handles btnConfigureParentDB.Click
        DoConfigureParentDB()
    End Sub

    Private Sub wcMaster_FinishClick(sender As Object, e As CancelEventArgs) Handles wcMaster.FinishClick
        ' Yes marks a completed wizard, so the code that opened this form can tell Finish from
        ' Cancel by its DialogResult.
        Me.DialogResult = Windows.Forms.DialogResult.Yes
        Me.Close()
    End Sub

    Private Sub wcMaster_CancelClick(sender As Object, e As CancelEventArgs) Handles wcMaster.CancelClick
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnRetrieveCompanyFromParentServer_Click(sender As Object, e As EventArgs) Handles btnRetrieveCompanyFromParentServer.Click
        DoRetrieveCompanyFromParentServer()
    End Sub

    Private Sub btnRetrieveCompanyFromSubsidiaryCompanyServer_Click(sender As Object, e As EventArgs) Handles btnRetrieveCompanyFromSubsidiaryCompanyServer.Click
        DoRetrieveCompanyFromSubdidiaryServer()
    End Sub

    Private Sub btnSaveStep3Setting_Click(sender As Object, e As EventArgs) Handles btnSaveStep3Setting.Click
        DoRegisterClientSocket()
    End Sub

    ''' <summary>
    ''' Loads every parent company into the lookup, ordered by ID. The lookup displays the name and
    ''' keeps AcCompanyID as its EditValue, and registration later inserts that EditValue.
    ''' </summary>
    Private Sub DoRetrieveCompanyFromParentServer()
        Dim vMsgList = New SmartAccErrMsgList()

        Try

            Dim vConn As New SqlConnection(txtParentDBConnectionString.Text)
            Dim vTable As New DataTable

            ' Fill opens and closes the still-closed connection itself, so no explicit Open is
            ' needed here.
            Using vsda As New SqlDataAdapter("Select AcCompanyID, AcCompanyName From AcCompany ORDER BY AcCompanyID", vConn)
                vsda.Fill(vTable)
                ' Lets the form process pending messages after a possibly slow query.
                Application.DoEvents()
            End Using

            cboParentDBAcCompanyID.Properties.DataSource = vTable
            cboParentDBAcCompanyID.Properties.DisplayMember = "AcCompanyName"
            cboParentDBAcCompanyID.Properties.ValueMember = "AcCompanyID"

            ' Opens the list right away so the user can pick a company as soon as it loads.
            cboParentDBAcCompanyID.ShowPopup()

        Catch ex As Exception
            MessageBox.Show("Unable to retrieve location list from Parent DynaMod database. Please ensure you'd input correct information in Step 2.", "Retrieve Company", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Same lookup as the parent version, but against the subsidiary database. Registration only
    ''' checks that a subsidiary company was chosen; its ID is not written anywhere.
    ''' </summary>
    Private Sub DoRetrieveCompanyFromSubdidiaryServer()
        Dim vMsgList = New SmartAccErrMsgList()

        Try

            Dim vConn As New SqlConnection(txtSubCompDBConnectionString.Text)
            Dim vTable As New DataTable

            Using vsda As New SqlDataAdapter("Select AcCompanyID, AcCompanyName From AcCompany ORDER BY AcCompanyID", vConn)
                vsda.Fill(vTable)
                Application.DoEvents()
            End Using

            cboSubCompDBAcCompanyID.Properties.DataSource = vTable
            cboSubCompDBAcCompanyID.Properties.DisplayMember = "AcCompanyName"
            cboSubCompDBAcCompanyID.Properties.ValueMember = "AcCompanyID"

            cboSubCompDBAcCompanyID.ShowPopup()

        Catch ex As Exception
            MessageBox.Show("Unable to retrieve location list from Parent DynaMod database. Please ensure you'd input correct information in Step 2.", "Retrieve Company", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the client socket ID in the parent database in four stages: check that the ID is
    ''' unused, check both company selections, ask for confirmation, then insert the row and run the
    ''' generation procedure.
    ''' </summary>
    Private Sub DoRegisterClientSocket()
        Dim vMsgList = New SmartAccErrMsgList()

        ' One connection serves both the existence check and the insert. The adapter opens and
        ' closes it on its own, while the insert block opens it explicitly and closes it in
        ' Finally.
        Dim vConn As New SqlConnection(txtParentDBConnectionString.Text)
        Try
            Using vCmd As New SqlCommand("Select 1 As Record From AcClientSocketSubComp Where AcClientSocketSubCompID = @AcClientSocketSubCompID", vConn)
                Dim vTable As New DataTable

                vCmd.Parameters.Add("@AcClientSocketSubCompID", SqlDbType.NVarChar).Value = txtAcClientSocketSubCompID.Text

                Using vsda As New SqlDataAdapter(vCmd)
                    vsda.Fill(vTable)
                    Application.DoEvents()

                    ' Any returned row means the ID is already registered, so the method stops
                    ' before validating the company choices.
                    If vTable.Rows.Count > 0 Then
                        MessageBox.Show(String.Format("Client Socket ID: {0} already exists. Please use another ID.", txtAcClientSocketSubCompID.Text), "Register", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                        Exit Sub
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' ex.ToString() includes the exception type and stack trace, not just the message.
            vMsgList.Add(ex.ToString())

            MessageBox.Show(vMsgList.Text, "Check Client Socket ID Is Exists", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        ' A lookup whose text still equals this prompt is treated as unselected.
        If cboParentDBAcCompanyID.Text = "[Please choose a Company ID]" Then
            MessageBox.Show("Please input for Parent Company ID.", "Register", MessageBoxButtons.OK, MessageBoxIcon.Error)
            cboParentDBAcCompanyID.Focus()
            Exit Sub
        End If

        If cboSubCompDBAcCompanyID.Text = "[Please choose a Company ID]" Then
            MessageBox.Show("Please input for Subsidiary Company ID.", "Register", MessageBoxButtons.OK, MessageBoxIcon.Error)
            cboSubCompDBAcCompanyID.Focus()
            Exit Sub
        End If

        ' Answering No ends the method without writing anything.
        Dim vResult = MessageBox.Show("Register Client Socket?", "Register", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        If vResult = Windows.Forms.DialogResult.Yes Then
            Dim vMagList = New SmartAccErrMsgList()

            Try

                ' CreateBy and EditBy are fixed to 'SMART', both dates come from the server's
                ' GetDate(), and Stamp starts at 0.
                Dim vSql As String = "Insert Into AcClientSocketSubComp(AcClientSocketSubCompID, " & _
                                        "AcClientSocketSubCompDesc, AcCompanyID, CreateBy, " & _
                                        "CreateDate, EditBy, EditDate, Stamp) " &
                                        "VALUES(@AcClientSocketSubCompID, " & _
                                        "@AcClientSocketSubCompDesc, @AcCompanyID, 'SMART', " & _
                                        "GetDate(), 'SMART', GetDate(), 0)"

                vConn.Open()
                Using vCmd As New SqlCommand(vSql, vConn)
                    vCmd.CommandType = CommandType.Text

                    vCmd.Parameters.Add("@AcClientSocketSubCompID", SqlDbType.NVarChar).Value = txtAcClientSocketSubCompID.Text
                    ' The description is filled with the same text as the ID.
                    vCmd.Parameters.Add("@AcClientSocketSubCompDesc", SqlDbType.NVarChar).Value = txtAcClientSocketSubCompID.Text
                    ' This is the AcCompanyID bound as ValueMember during the parent lookup, not
                    ' the displayed company name.
                    vCmd.Parameters.Add("@AcCompanyID", SqlDbType.NVarChar).Value = cboParentDBAcCompanyID.EditValue

                    vCmd.ExecuteNonQuery()
                End Using

                ' Runs only after the insert succeeds, on the same open connection, and is passed
                ' only the new ID. The two commands share no transaction, so if the procedure
                ' fails, the inserted row remains.
                Using vCmd As New SqlCommand("pfGenAcClientSocketSubCompSyncAs", vConn)
                    vCmd.CommandType = CommandType.StoredProcedure

                    vCmd.Parameters.Add("@AcClientSocketSubCompID", SqlDbType.NVarChar).Value = txtAcClientSocketSubCompID.Text
                    vCmd.ExecuteNonQuery()
                End Using

                MessageBox.Show(String.Format("Register Client Socket ID: {0} succeed.", txtAcClientSocketSubCompID.Text), "Register", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub

            Catch ex As Exception
                ' Only the exception message is shown here, unlike the existence check, which
                ' shows the full exception text.
                vMagList.Add(ex.Message.ToString())

                If vMagList.Count > 0 Then
                    MessageBox.Show(String.Format("Register Client Socket ID: {0} failed.{1}{1}{2}", txtAcClientSocketSubCompID.Text, vbCrLf, vMagList.Text), "Register", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
                Exit Sub
            Finally
                ' Runs on success, on failure and on both Exit Sub paths, so the connection opened
                ' above is always closed.
                vConn.Close()
            End Try
        End If
    End Sub

    Private Sub lblCustomizeSelectParam_Click(sender As Object, e As EventArgs) Handles lblCustomizeSelectParam.Click
        ' Clicking the label copies its tooltip text to the clipboard.
        My.Computer.Clipboard.SetText(lblCustomizeSelectParam.ToolTip.ToString())

        MessageBox.Show("Select Customer Parameter copied.", "Select Customer Parameter", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub lblCustomizeInsertParam_Click(sender As Object, e As EventArgs) Handles lblCustomizeInsertParam.Click
        My.Computer.Clipboard.SetText(lblCustomizeInsertParam.ToolTip.ToString())

        MessageBox.Show("Insert Customer Parameter copied.", "Insert Customer Parameter", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' The script box is enabled only in the Checked state; Unchecked and Indeterminate both
    ''' disable it and grey out its label.
    ''' </summary>
    Private Sub chkIsEnableCustomizeCustomerSelectScript_CheckedChanged(sender As Object, e As EventArgs) Handles chkIsEnableCustomizeCustomerSelectScript.CheckedChanged
        If chkIsEnableCustomizeCustomerSelectScript.CheckState = CheckState.Checked Then
            txtCustomizeCustomerSelectScript.Enabled = True
            lblCustomerSelect.ForeColor = Color.Black
        Else
            txtCustomizeCustomerSelectScript.Enabled = False
            lblCustomerSelect.ForeColor = Color.DimGray
        End If
    End Sub

End Class
