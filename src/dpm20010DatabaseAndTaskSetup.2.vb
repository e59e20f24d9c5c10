' Backs a setup screen for database connections, the tasks scheduled on each connection, each
' task's fixed run times and a notification label, all held in tables of dsMaster. The constructor
' hooks dataset events on the connection, task and fixed-time tables, so every new row gets an ID
' and defaults from DataTable_NewRow. New task rows take their connection ID from
' bsAcDBConnection's current row, and new fixed-time rows take both IDs from bsAcTask's current
' row; this is what links the grids parent to child. When the form is shown, dsMaster is filled
' from the embedded database's settings file. Saving commits open edits, copies the label into the
' setting table, blocks active recurring Reindex Database tasks, then writes the whole dataset
' back to that file.
Imports DevExpress.Utils
Imports DevExpress.XtraEditors.DXErrorProvider
Imports System.ComponentModel.DataAnnotations
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Partial Public Class dpm20010DatabaseAndTaskSetup
    Inherits smartScreenBase

#Region " Constants "
#End Region

#Region " Constructor "
    ''' <summary>
    ''' Event hooking runs after InitializeComponent because AddHandlerForDatatable looks each table
    ''' up by name in dsMaster and fails if it is not there yet. The setting table is never hooked,
    ''' so its rows get no defaults.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandlerForDatatable(Me.dsMaster, FTableDBConnection)
        AddHandlerForDatatable(Me.dsMaster, FTableTask)
        AddHandlerForDatatable(Me.dsMaster, FTableFixTime)

    End Sub

    ''' <summary>
    ''' Closing does not write anything; edits reach the settings file only through Save or the
    ''' subsidiary wizard.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()

    End Sub

#End Region

#Region "Grid Events"

    ''' <summary>
    ''' TableNewRow fires when NewRow is called, before the row is added, so values set here become
    ''' the row's starting contents. The table name picks the set of defaults, and rows of any other
    ''' table pass through untouched.
    ''' </summary>
    Protected Overridable Sub DataTable_NewRow(sender As Object, e As System.Data.DataTableNewRowEventArgs)

        If e.Row.Table.TableName.Equals(FTableDBConnection) Then

            ' Each connection gets a fresh GUID string as its key, which task and fixed-time rows
            ' copy to link back to it.
            e.Row("AcDBConnectionID") = Guid.NewGuid.ToString
            e.Row("IsActive") = "Y"
            e.Row("AcDBConnectionName") = "Default"
            e.Row("DBInstanceName") = ".\smart"
            e.Row("DBUserName") = "sa"
            e.Row("DBPassword") = "<password>"
            e.Row("DBIsIntegratedSecurity") = "N"
            e.Row("DBDatabaseName") = "DynaMod"
            ' The stored connection string repeats the instance, database, user and password
            ' defaults above; the connection dialog later replaces it as a whole instead of
            ' rebuilding it from those parts.
            e.Row("DBConnectionString") = "Data Source=.\smart;Initial Catalog=DynaMod;Persist Security Info=True;User ID=sa;Password=<password>;Asynchronous Processing = True"

        ElseIf e.Row.Table.TableName.Equals(FTableTask) Then

            ' A new task takes the connection ID of the selected connection row. If no connection
            ' is current, drv is Nothing and the connection ID is left unset.
            Dim drv As DataRowView = CType(bsAcDBConnection.Current, DataRowView)

            If drv IsNot Nothing Then e.Row("AcDBConnectionID") = drv.Row("AcDBConnectionID").ToString
            e.Row("AcTaskID") = Guid.NewGuid.ToString
            e.Row("TaskDescription") = String.Empty
            e.Row("IsActiveTask") = "Y"
            e.Row("ExecuteDaily") = "Y"
            e.Row("ExecuteMonday") = "Y"
            e.Row("ExecuteTuesday") = "Y"
            e.Row("ExecuteWednesday") = "Y"
            e.Row("ExecuteThursday") = "Y"
            e.Row("ExecuteFriday") = "Y"
            e.Row("ExecuteSaturday") = "Y"
            e.Row("ExecuteSunday") = "Y"
            ' A new task is Recurring every 10 minutes. DoSaveSettings refuses an active Recurring
            ' task of type Reindex Database, so a row switched to that type must also leave
            ' Recurring or be made inactive before saving.
            e.Row("ExecuteTimeOption") = "Recurring"
            e.Row("ExecuteRecurringInMinutes") = 10
            e.Row("TaskType") = "Post Pending Cash Sales"

        ElseIf e.Row.Table.TableName.Equals(FTableFixTime) Then

            ' Both IDs come from the task row that is current in bsAcTask, so fixed times belong
            ' to whichever task is selected when the row is added.
            Dim drv As DataRowView = CType(bsAcTask.Current, DataRowView)

            e.Row("AcDBConnectionID") = drv.Row("AcDBConnectionID").ToString
            e.Row("AcTaskID") = drv.Row("AcTaskID").ToString
            e.Row("AcTaskFixTimeID") = Guid.NewGuid.ToString
            e.Row("IsActiveFixTime") = "Y"
            ' Each new fixed time starts at 00:00.
            e.Row("FixTime") = New DateTime(2000, 1, 1, 0, 0, 0)

        End If

    End Sub
#End Region

#Region "Gid ButtonClick"
    ''' <summary>
    ''' Opens the connection dialog filled from the current connection row and writes back only when
    ''' it closes with Yes; any other result leaves the row unchanged.
    ''' </summary>
    Private Sub ribtnConnectionString_ButtonClick(sender As Object, e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles ribtnConnectionString.ButtonClick

        Using frmConnectionDialog As New dpm20020DatabaseSetupDialog
            Dim drv As DataRowView = CType(bsAcDBConnection.Current, DataRowView)

            With frmConnectionDialog
                .cboSQLServerInstanceName.Text = drv.Row("DBInstanceName").ToString
                .txtUserName.Text = drv.Row("DBUserName").ToString
                .txtPassword.Text = drv.Row("DBPassword").ToString
                ' The stored Y/N text goes into the check editor as EditValue; the write-back
                ' below reads Checked instead, so the saved flag is always exactly Y or N.
                .chkIntegratedSecurity.EditValue = drv.Row("DBIsIntegratedSecurity").ToString
                .cboDatabaseName.Text = drv.Row("DBDatabaseName").ToString

                If .ShowDialog(Me) = System.Windows.Forms.DialogResult.Yes Then

                    ' Between BeginEdit and EndEdit, RowChanging and RowChanged are held back and
                    ' fire once for the whole update.
                    drv.Row.BeginEdit()
                    drv.Row("DBInstanceName") = .cboSQLServerInstanceName.Text
                    drv.Row("DBUserName") = .txtUserName.Text
                    drv.Row("DBPassword") = .txtPassword.Text

                    If .chkIntegratedSecurity.Checked Then
                        drv.Row("DBIsIntegratedSecurity") = "Y"
                    Else
                        drv.Row("DBIsIntegratedSecurity") = "N"
                    End If

                    drv.Row("DBDatabaseName") = .cboDatabaseName.Text
                    ' The connection string is stored as the dialog's own text box holds it, not
                    ' assembled from the fields above.
                    drv.Row("DBConnectionString") = .txtConnectionString.Text
                    drv.Row.EndEdit()
                    ' Refreshing the editor and data makes the grid show the new values without
                    ' the user moving off the row.
                    gvDBConnection.RefreshEditor(True)
                    gvDBConnection.RefreshData()

                End If
            End With
        End Using

    End Sub

#End Region

#Region " Dataset's Event Handlers "
    ''' <summary>
    ''' Wires seven events of one named table to this form's overridable handlers. AddHandler does
    ''' not check for duplicates, so calling this twice for a table would run each handler twice.
    ''' </summary>
    Protected Sub AddHandlerForDatatable(ByVal ds As DataSet, ByVal strTableName As String)

        'Event Handler for Row
        AddHandler ds.Tables(strTableName).TableNewRow, AddressOf DataTable_NewRow
        AddHandler ds.Tables(strTableName).ColumnChanging, AddressOf Column_Changing
        AddHandler ds.Tables(strTableName).ColumnChanged, AddressOf Column_Changed

        AddHandler ds.Tables(strTableName).RowChanging, AddressOf Row_Changing
        AddHandler ds.Tables(strTableName).RowChanged, AddressOf Row_Changed
        AddHandler ds.Tables(strTableName).RowDeleting, AddressOf Row_Deleting
        AddHandler ds.Tables(strTableName).RowDeleted, AddressOf Row_Deleted

    End Sub

    ''' <summary>
    ''' The row and column hooks below are empty here; only DataTable_NewRow does work, and a
    ''' derived form may override the rest.
    ''' </summary>
    Protected Overridable Sub Row_Deleting(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
    End Sub

    Protected Overridable Sub Row_Deleted(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
    End Sub

    Protected Overridable Sub Row_Changing(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
    End Sub

    Protected Overridable Sub Row_Changed(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
    End Sub

    Protected Overridable Sub Column_Changing(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    End Sub

    Protected Overridable Sub Column_Changed(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    End Sub

#End Region

#Region " Save Settings "
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        DoSaveSettings()

    End Sub

    ''' <summary>
    ''' EndEdit on the three binding sources first commits any cell still being typed, so its value
    ''' is in the tables before anything is checked or written.
    ''' </summary>
    Private Sub DoSaveSettings()

        Me.bsAcTaskFixTime.EndEdit()
        Me.bsAcTask.EndEdit()
        Me.bsAcDBConnection.EndEdit()

        ' Every existing setting row receives the label; an empty table gets one new row instead,
        ' so afterwards the table holds at least one row.
        If Me.dsMaster.Tables(FTableSetting).Rows.Count > 0 Then
            For Each drSetting As DataRow In Me.dsMaster.Tables(FTableSetting).Rows
                drSetting.BeginEdit()
                drSetting.Item("NotificationLabel") = txtNotificationLabel.Text
                drSetting.EndEdit()
            Next
        Else
            Dim drSetting As DataRow = Me.dsMaster.Tables(FTableSetting).NewRow
            drSetting.Item("NotificationLabel") = txtNotificationLabel.Text
            Me.dsMaster.Tables(FTableSetting).Rows.Add(drSetting)
        End If

        ' After AcceptChanges, deleted rows are gone and every remaining row counts as unchanged;
        ' this happens before the check below, even when that check stops the save.
        Me.dsMaster.AcceptChanges()

        ' The Select filter counts active, Recurring Reindex Database tasks; a single matching row
        ' gives Length 1 and ends the method before the confirmation prompt.
        If Me.dsMaster.Tables(FTableTask).Select("TaskType = 'Reindex Database' AND IsActiveTask = 'Y' AND ExecuteTimeOption = 'Recurring'").Length > 0 Then
            MessageBox.Show(String.Format("Unable to save settings due to there's configured active [Reindex Database] task(s).{0}{0}[Reindex Database] task only allowed for [Fixed Time] execution.{0}{0}Please reconfigure it accordingly.", vbNewLine), "Save Settings", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If


        If MessageBox.Show("Are you sure you want to save the settings?", "Save Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
            Try
                ' WriteSchema puts the schema inline ahead of the data, though the Shown handler
                ' later reads with IgnoreSchema and does not use it.
                Me.dsMaster.WriteXml(SmartClientEmbeddedDB.Instance.DatasetFile, System.Data.XmlWriteMode.WriteSchema)
                ' Reached only when WriteXml succeeds; an exception from either call is shown as
                ' an error message.
                SmartClientEmbeddedDB.Instance.RefreshProperty()
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Save Settings", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

    End Sub
#End Region

#Region " Form Event Handlers "
    ''' <summary>
    ''' Runs once, when the form first appears, after the constructor has hooked the table events. A
    ''' read failure is reported and the form stays open with whatever dsMaster already held.
    ''' </summary>
    Private Sub dpm20010DatabaseAndTaskSetup_Shown(sender As Object, e As EventArgs) Handles Me.Shown

        Try
            ' IgnoreSchema reads only data that fits tables and columns dsMaster already has and
            ' discards the rest of the file's contents.
            Me.dsMaster.ReadXml(SmartClientEmbeddedDB.Instance.DatasetFile, XmlReadMode.IgnoreSchema)
            ' When the setting table is missing, it is built after the read with one label column
            ' and one row seeded from SmartClientEmbeddedDB's current label rather than from the
            ' file.
            If Not Me.dsMaster.Tables.Contains(FTableSetting) Then
                Me.dsMaster.Tables.Add(FTableSetting)
                Me.dsMaster.Tables(FTableSetting).Columns.Add("NotificationLabel", GetType(System.String))
                Dim drSetting As DataRow = Me.dsMaster.Tables(FTableSetting).NewRow
                drSetting.Item("NotificationLabel") = SmartClientEmbeddedDB.Instance.NotificationLabel
                Me.dsMaster.Tables(FTableSetting).Rows.Add(drSetting)
            End If

            ' The text box is filled from SmartClientEmbeddedDB in both cases, whether the setting
            ' table came from the file or was just built.
            txtNotificationLabel.Text = SmartClientEmbeddedDB.Instance.NotificationLabel

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Read Properties", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' The wizard edits the currently selected connection row in place rather than adding a new
    ''' connection.
    ''' </summary>
    Private Sub btnAddSubsidiaryCompanyConnection_Click(sender As Object, e As EventArgs) Handles btnAddSubsidiaryCompanyConnection.Click
        DoAddSubsidiaryCompanyConnection()
    End Sub

#End Region

End Class
