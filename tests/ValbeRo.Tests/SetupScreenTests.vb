Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms

''' <summary>
''' The setup screens: the database dialog builds its connection string and reports a failed test
''' connection and database list, Setup Connection's Save writes connections, tasks and fixed
''' times to ValbeRo.dat, the subsidiary-company wizard's Finish writes what it set into the
''' connection row, and its client socket registration writes nothing after a failed duplicate-ID
''' check.
''' </summary>
<Xunit.Collection("SettingsFile")>
Public Class SetupScreenTests

    ''' <summary>
    ''' Points the settings at a copy of the shipped ValbeRo.dat (no connections).
    ''' </summary>
    Friend Shared Function NewSettingsFile() As String
        ' A GUID in the name gives each test its own temporary file.
        Dim strFile As String = Path.Combine(Path.GetTempPath(), "ValbeRo-" & Guid.NewGuid().ToString("N") & ".dat")
        ' The copy starts from the ValbeRo.dat beside the test binaries, so the shipped file is
        ' never changed.
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ValbeRo.dat"), strFile)
        ' DatasetFile lives on a shared instance. The "SettingsFile" xUnit collection keeps these
        ' tests from running in parallel while they redirect it.
        SmartClientEmbeddedDB.Instance().DatasetFile = strFile
        Return strFile
    End Function

    ''' <summary>
    ''' Opens Setup Connection; its Shown handler reads the settings file.
    ''' </summary>
    Private Shared Function OpenSetup() As dpm20010DatabaseAndTaskSetup
        Dim frmSetup As New dpm20010DatabaseAndTaskSetup()
        frmSetup.Show()
        ' DoEvents lets the Shown handler run, so the settings are loaded before the form is
        ' returned.
        Application.DoEvents()
        Return frmSetup
    End Function

    ''' <summary>
    ''' While the returned timer runs, each modal form (message box or dialog) that opens on this
    ''' thread is handed to paramAnswer, which must close it.
    ''' </summary>
    Friend Shared Function AnswerModalForms(paramAnswer As Action(Of Form)) As Timer
        ' A WinForms Timer ticks through the message loop, and a modal dialog's loop pumps it too.
        ' So the handler runs while ShowDialog or a message box is blocking the caller.
        Dim myTimer As New Timer With {.Interval = 100}
        AddHandler myTimer.Tick, Sub(sender, e)
                                     ' The open forms are copied first because closing a form
                                     ' changes Application.OpenForms while it is being walked.
                                     For Each frmOpen As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                         ' A modal form left open is handed over again on every
                                         ' tick. paramAnswer ends it by setting DialogResult.
                                         If frmOpen.Modal AndAlso frmOpen.Visible Then paramAnswer(frmOpen)
                                     Next
                                 End Sub
        myTimer.Start()
        Return myTimer
    End Function

    <Fact>
    Public Sub DatabaseSetupDialog_BuildsTheConnectionString_AndReportsAFailedTestConnectionAndDatabaseList()
        ' Port 0 lets the system pick a free port. After Stop nothing listens there, so a
        ' connection to it is refused quickly.
        Dim myListener As New TcpListener(IPAddress.Loopback, 0)
        myListener.Start()
        ' A closed local port; the short timeout rides in the server field, which the string takes as typed.
        Dim strServer As String = "localhost," & DirectCast(myListener.LocalEndpoint, IPEndPoint).Port.ToString() & ";Connect Timeout=2"
        myListener.Stop()

        Using frmDialog As New dpm20020DatabaseSetupDialog()
            frmDialog.Show()
            frmDialog.cboSQLServerInstanceName.Text = strServer
            frmDialog.cboDatabaseName.Text = "DB1"
            frmDialog.txtUserName.Text = "sa"
            frmDialog.txtPassword.Text = "pw"
            ' With SQL login the string adds Persist Security Info, User ID and Password, in that
            ' order, after the server and catalog.
            Assert.Equal("Data Source=" & strServer & ";Initial Catalog=DB1;Persist Security Info=True;User ID=sa;Password=pw", frmDialog.txtConnectionString.Text)

            frmDialog.btnTestConnect.PerformClick()
            ' With a database name typed, the failure message ends with ": DB1".
            Assert.Equal("Failed to connect to database: DB1", frmDialog.lblStatus.Text)

            frmDialog.chkIntegratedSecurity.Checked = True
            ' Turning on integrated security drops all three login parts and adds Integrated
            ' Security=True.
            Assert.Equal("Data Source=" & strServer & ";Initial Catalog=DB1;Integrated Security=True", frmDialog.txtConnectionString.Text)

            ' With a blank (space-only) name, the status text has no database part.
            frmDialog.cboDatabaseName.Text = " "
            frmDialog.btnTestConnect.PerformClick()
            Assert.Equal("Failed to connect to database", frmDialog.lblStatus.Text)

            ' The database list from the same closed port: the failure is shown, not thrown.
            frmDialog.chkIntegratedSecurity.Checked = False
            Dim myAnswered As New List(Of String)
            Using myTimer As Timer = AnswerModalForms(
                Sub(frmBox)
                    myAnswered.Add(frmBox.Text)
                    frmBox.DialogResult = DialogResult.OK
                End Sub)
                ' OnDropDown is protected, so it is called by reflection, as if the user opened
                ' the database list. The failure must come back as one message box, answered OK.
                GetType(ComboBox).GetMethod("OnDropDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frmDialog.cboDatabaseName, {EventArgs.Empty})
            End Using
            ' Exactly one box, titled "Retrieve Database", opened, and the list was left empty.
            Assert.Equal({"Retrieve Database"}, myAnswered)
            Assert.Empty(frmDialog.cboDatabaseName.Properties.Items)
        End Using
    End Sub

    <Fact>
    Public Sub DatabaseSetupDialog_ReloadsTheDatabaseListForAnotherServer()
        Using myFirst As New ScriptedDatabase(), mySecond As New ScriptedDatabase()
            ' Each scripted server answers the database-list query with a different name, so the
            ' result shows which server was asked.
            myFirst.Answer("sys.databases", JobTestData.NewTable("name", {"FIRSTDB"}))
            mySecond.Answer("sys.databases", JobTestData.NewTable("name", {"SECONDDB"}))
            Using frmDialog As New dpm20020DatabaseSetupDialog()
                frmDialog.Show()
                frmDialog.chkIntegratedSecurity.Checked = False
                frmDialog.txtUserName.Text = "sa"
                frmDialog.txtPassword.Text = "pw"
                Dim myDropDown As Reflection.MethodInfo = GetType(ComboBox).GetMethod("OnDropDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)

                ' The list is opened for the first server, then for the second.
                frmDialog.cboSQLServerInstanceName.Text = New SqlClient.SqlConnectionStringBuilder(myFirst.ConnectionString).DataSource
                myDropDown.Invoke(frmDialog.cboDatabaseName, {EventArgs.Empty})
                Assert.Equal({"FIRSTDB"}, frmDialog.cboDatabaseName.Properties.Items)
                frmDialog.cboSQLServerInstanceName.Text = New SqlClient.SqlConnectionStringBuilder(mySecond.ConnectionString).DataSource
                ' The second drop-down shows SECONDDB alone, so the list is queried again for the
                ' new server rather than kept from the first one.
                myDropDown.Invoke(frmDialog.cboDatabaseName, {EventArgs.Empty})
                Assert.Equal({"SECONDDB"}, frmDialog.cboDatabaseName.Properties.Items)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Save_WritesConnectionsTasksAndFixedTimes_ButNoRecurringReindexTask()
        Dim strFile As String = NewSettingsFile()
        Dim strConnectionID As String
        Using frmSetup As dpm20010DatabaseAndTaskSetup = OpenSetup()
            ' The ID is read after EndEdit, once the row is committed to the bound table. It is
            ' later used to find the row in the file.
            Dim drConnection As DataRowView = DirectCast(frmSetup.bsAcDBConnection.AddNew(), DataRowView)
            drConnection("AcDBConnectionName") = "Main"
            drConnection("DBConnectionString") = "Data Source=localhost;Initial Catalog=DB1;Integrated Security=True"
            frmSetup.bsAcDBConnection.EndEdit()
            strConnectionID = drConnection("AcDBConnectionID").ToString()
            Dim drTask As DataRowView = DirectCast(frmSetup.bsAcTask.AddNew(), DataRowView)
            drTask("TaskType") = "Reindex Database"
            frmSetup.bsAcTask.EndEdit()
            Dim drFixTime As DataRowView = DirectCast(frmSetup.bsAcTaskFixTime.AddNew(), DataRowView)
            ' Only the time of day is checked after reload; the date part of FixTime is not
            ' compared.
            drFixTime("FixTime") = New Date(2000, 1, 1, 6, 30, 0)
            frmSetup.bsAcTaskFixTime.EndEdit()

            ' Every modal form, whether a question or a message, is answered Yes during both
            ' saves.
            Using myTimer As Timer = AnswerModalForms(Sub(frmBox) frmBox.DialogResult = DialogResult.Yes)
                ' A recurring Reindex Database task is refused; a fixed-time one is saved.
                frmSetup.btnSave.PerformClick()
                ' The first Save must write nothing while the task is recurring, so the connection
                ' ID is not yet in the file.
                Assert.DoesNotContain(strConnectionID, File.ReadAllText(strFile))
                drTask("ExecuteTimeOption") = "Fixed Time"
                ' With ExecuteTimeOption set to "Fixed Time", the same Save goes through.
                frmSetup.btnSave.PerformClick()
            End Using
        End Using

        ' A new form reads the file again, so everything below comes from what Save wrote, not
        ' from the first form's data.
        Using frmReload As dpm20010DatabaseAndTaskSetup = OpenSetup()
            Dim drConnection As DataRow = Assert.Single(frmReload.dsMaster.Tables("AcDBConnection").Select("AcDBConnectionID = '" & strConnectionID & "'"))
            Assert.Equal("Data Source=localhost;Initial Catalog=DB1;Integrated Security=True", drConnection("DBConnectionString"))
            Dim drTask As DataRow = Assert.Single(drConnection.GetChildRows("rel_Connection_Task"))
            Assert.Equal("Reindex Database", drTask("TaskType"))
            Assert.Equal("Fixed Time", drTask("ExecuteTimeOption"))
            ' IsActiveTask is never set here, yet "Y" is saved, so a new task starts active.
            Assert.Equal("Y", drTask("IsActiveTask"))
            Dim drFixTime As DataRow = Assert.Single(drTask.GetChildRows("rel_Task_FixTime"))
            ' The fixed time, 6:30, is compared by time of day only.
            Assert.Equal(New TimeSpan(6, 30, 0), CDate(drFixTime("FixTime")).TimeOfDay)
        End Using
        ' The temporary copy is deleted after the form is disposed.
        File.Delete(strFile)
    End Sub

    <Fact>
    Public Sub SubsidiaryWizardFinish_WritesItsFieldsIntoTheConnectionRowAndTheSettingsFile()
        Dim strFile As String = NewSettingsFile()
        Using frmSetup As dpm20010DatabaseAndTaskSetup = OpenSetup()
            Dim drConnection As DataRowView = DirectCast(frmSetup.bsAcDBConnection.AddNew(), DataRowView)
            ' An empty connection row, whose ID lets the wizard's saved fields be read back from
            ' the settings file.
            frmSetup.bsAcDBConnection.EndEdit()
            Dim strConnectionID As String = drConnection("AcDBConnectionID").ToString()

            Using myTimer As Timer = AnswerModalForms(
                Sub(frmOpen)
                    ' Any other modal form, such as a message box, is cancelled, so only the
                    ' wizard is filled in.
                    Dim frmWizard As dpm20050SetupWizardSubComp = TryCast(frmOpen, dpm20050SetupWizardSubComp)
                    If frmWizard Is Nothing Then
                        frmOpen.DialogResult = DialogResult.Cancel
                        Exit Sub
                    End If
                    frmWizard.txtSubCompDBInstanceName.Text = "SUBSRV"
                    frmWizard.txtSubCompDBDatabaseName.Text = "SUBDB"
                    frmWizard.txtSubCompDBConnectionString.Text = "Data Source=SUBSRV;Initial Catalog=SUBDB;Integrated Security=True"
                    frmWizard.chkSubCompDBIntegratedSecurity.Checked = True
                    frmWizard.txtParentDBConnectionString.Text = "Data Source=HQ;Initial Catalog=HQDB;Integrated Security=True"
                    frmWizard.chkCopyIfNewStockPrice2.Checked = True
                    frmWizard.chkCopyIfChangeStockCost.Checked = False
                    frmWizard.chkIsEnableCustomizeCustomerSelectScript.Checked = True
                    frmWizard.txtCustomizeCustomerSelectScript.Text = "pfSelectCustomer"
                    ' Next through the pages; on the last page the same button is Finish.
                    For intPage As Integer = 1 To 20
                        If frmWizard.DialogResult <> DialogResult.None Then Exit For
                        ' The button is the one labelled "Next >" or "Finish" among the children
                        ' of wcMaster's child controls. Single fails if none or several match.
                        Dim btnNext As Button = frmWizard.wcMaster.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.OfType(Of Button)()).Single(Function(b) b.Text = "Next >" OrElse b.Text = "Finish")
                        btnNext.PerformClick()
                    Next
                    ' A wizard that never finished is cancelled, so the Add button returns and the
                    ' asserts below fail instead of the test hanging.
                    If frmWizard.DialogResult = DialogResult.None Then frmWizard.DialogResult = DialogResult.Cancel
                End Sub)
                frmSetup.btnAddSubsidiaryCompanyConnection.PerformClick()
            End Using

            ' The database name appears in the form's bound row. The other fields are read from
            ' the settings file by connection ID.
            Assert.Equal("SUBDB", drConnection("DBDatabaseName"))
            Dim drSaved As DataRow = SmartClientEmbeddedDB.Instance().GetDataRow_TableDBConnection(strConnectionID)
            Assert.Equal("SUBSRV", drSaved("DBInstanceName"))
            Assert.Equal("Data Source=SUBSRV;Initial Catalog=SUBDB;Integrated Security=True", drSaved("DBConnectionString"))
            ' Check boxes are stored as "Y" or "N", shown for both states by the two copy options.
            Assert.Equal("Y", drSaved("DBIsIntegratedSecurity"))
            Assert.Equal("Data Source=HQ;Initial Catalog=HQDB;Integrated Security=True", drSaved("ParentDBConnectionString"))
            Assert.Equal("Y", drSaved("CopyIfNewStockPrice2"))
            Assert.Equal("N", drSaved("CopyIfChangeStockCost"))
            Assert.Equal("Y", drSaved("IsEnableCustomizeCustomerSelectScript"))
            Assert.Equal("pfSelectCustomer", drSaved("CustomizeCustomerSelectScript"))
        End Using
        File.Delete(strFile)
    End Sub

    <Fact>
    Public Sub RegisterClientSocket_WritesNothingWhenTheDuplicateIDCheckFails()
        Using myDb As New ScriptedDatabase(), frmWizard As New dpm20050SetupWizardSubComp()
            ' The duplicate-ID lookup for "SUB-DOWN" is scripted to raise "Check failed".
            myDb.Fail("From AcClientSocketSubComp&&SUB-DOWN", "Check failed")
            frmWizard.Show()
            ' Next up to the Register Client Socket page, where the button is.
            Do Until frmWizard.btnSaveStep3Setting.Visible
                ' Next is clicked until the Register Client Socket button shows, so the fields
                ' below are set on that page.
                frmWizard.wcMaster.Controls.Cast(Of Control)().SelectMany(Function(c) c.Controls.OfType(Of Button)()).Single(Function(b) b.Text = "Next >").PerformClick()
            Loop
            ' Both the duplicate check and the insert run against the scripted database through
            ' this parent connection string.
            frmWizard.txtParentDBConnectionString.Text = myDb.ConnectionString
            frmWizard.cboParentDBAcCompanyID.EditValue = "HQ"
            frmWizard.cboSubCompDBAcCompanyID.EditValue = "SUB"
            Dim myAnswered As New List(Of String)
            Using myTimer As Timer = AnswerModalForms(
                Sub(frmBox)
                    myAnswered.Add(frmBox.Text)
                    frmBox.DialogResult = DialogResult.Yes
                End Sub)
                ' The check fails: only its error is shown and nothing is inserted.
                frmWizard.txtAcClientSocketSubCompID.Text = "SUB-DOWN"
                frmWizard.btnSaveStep3Setting.PerformClick()
                ' Only the check's error box opened. No "Register" question came, so nothing was
                ' asked before stopping.
                Assert.Equal({"Check Client Socket ID Is Exists"}, myAnswered)
                Assert.DoesNotContain(myDb.Requests, Function(r) r.Contains("Insert Into AcClientSocketSubComp"))

                ' A free ID is inserted after the question.
                myAnswered.Clear()
                frmWizard.txtAcClientSocketSubCompID.Text = "SUB-FREE"
                frmWizard.btnSaveStep3Setting.PerformClick()
                ' With a free ID two "Register" boxes open, both answered Yes, and the insert then
                ' carries the new ID.
                Assert.Equal({"Register", "Register"}, myAnswered)
                Assert.Contains(myDb.Requests, Function(r) r.Contains("Insert Into AcClientSocketSubComp") AndAlso r.Contains("SUB-FREE"))
            End Using
        End Using
    End Sub

End Class
