' Edits database connections, their scheduled tasks and each task's fixed run times, plus a
' notification label, all held in the dsMaster DataSet. The Shown handler loads the DataSet from
' SmartClientEmbeddedDB's XML file, and the save button writes the whole DataSet back to that
' file. DataTable_NewRow fills default values into new rows. It links each child row to its parent
' through the current rows of bsAcDBConnection and bsAcTask, so the parent row must be selected
' before a child row is added. Saving commits pending edits, copies the label into AcSetting, and
' refuses to save recurring active Reindex Database tasks. It then asks for confirmation before
' writing.
Imports System.Linq
Imports DevExpress.XtraGrid.Views.Grid

Partial Public Class dpm20010DatabaseAndTaskSetup
    Inherits smartScreenBase

    Friend WithEvents gvDBConnection As DevExpress.XtraGrid.Views.Grid.GridView
    ''' <summary>
    ''' Holds the AcDBConnection, AcTask, AcTaskFixTime and AcSetting tables; the whole set is what
    ''' gets read from and written to the XML file.
    ''' </summary>
    Friend WithEvents dsMaster As System.Data.DataSet
    ''' <summary>
    ''' The current row here is the parent that new tasks copy their AcDBConnectionID from, and it
    ''' is the row the connection dialog edits.
    ''' </summary>
    Friend WithEvents bsAcDBConnection As System.Windows.Forms.BindingSource
    ''' <summary>
    ''' The current row here supplies both keys for new AcTaskFixTime rows.
    ''' </summary>
    Friend WithEvents bsAcTask As System.Windows.Forms.BindingSource
    Friend WithEvents chkCopyIfChangeStockCommissionSetting As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockExtraRemark As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockISBN As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockNotes As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockBrand As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockGroup As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockCategory As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockColor As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockSize As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockUDGroup1 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockUDGroup2 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockUDGroup3 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents DataColumn71 As System.Data.DataColumn
    Friend WithEvents DataColumn72 As System.Data.DataColumn
    Friend WithEvents DataColumn73 As System.Data.DataColumn
    Friend WithEvents DataColumn74 As System.Data.DataColumn
    Friend WithEvents colCustomizeCustomerInsertScript As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colCustomizeCustomerSelectScript As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colIsEnableCustomizeCustomerInsertScript As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents colIsEnableCustomizeCustomerSelectScript As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents txtNotificationLabel As DevExpress.XtraEditors.TextEdit
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl

#Region "Implementation Function"
    ''' <summary>
    ''' These names index dsMaster.Tables directly, so they must match the table names in the
    ''' DataSet exactly.
    ''' </summary>
    Private Const FTableDBConnection As String = "AcDBConnection"
    Private Const FTableTask As String = "AcTask"
    Private Const FTableFixTime As String = "AcTaskFixTime"
    ''' <summary>
    ''' AcSetting gets no change handlers, and Shown may create it at runtime if the loaded DataSet
    ''' lacks it.
    ''' </summary>
    Private Const FTableSetting As String = "AcSetting"

    ''' <summary>
    ''' Handlers are attached after InitializeComponent because dsMaster and its tables only exist
    ''' once that call has run.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandlerForDatatable(dsMaster, FTableDBConnection)
        AddHandlerForDatatable(dsMaster, FTableTask)
        AddHandlerForDatatable(dsMaster, FTableFixTime)

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

#End Region

#Region "Button Clicks"

    ''' <summary>
    ''' Runs when any wired table creates a row, and picks the defaults by table name. Keys are new
    ''' GUID strings, and flags use "Y"/"N" text rather than booleans.
    ''' </summary>
    Protected Overridable Sub DataTable_NewRow(ByVal sender As Object, ByVal e As System.Data.DataTableNewRowEventArgs)
        If e.Row.Table.TableName.Equals(FTableDBConnection) Then
            e.Row("AcDBConnectionID") = System.Guid.NewGuid().ToString()
            e.Row("IsActive") = "Y"
            e.Row("AcDBConnectionName") = "Default"
            e.Row("DBInstanceName") = ".\smart"
            e.Row("DBUserName") = "sa"
            e.Row("DBPassword") = "<password>"
            e.Row("DBIsIntegratedSecurity") = "N"
            e.Row("DBDatabaseName") = "DynaMod"
            e.Row("DBConnectionString") = "Data Source=.\smart;Initial Catalog=DynaMod;Persist Security Info=True;User ID=sa;Password=<password>"
        ElseIf e.Row.Table.TableName.Equals(FTableTask) Then
            ' The new task belongs to whichever connection is selected, so a connection row must
            ' be current when a task is added.
            Dim drParent As System.Data.DataRow = CType(bsAcDBConnection.Current, System.Data.DataRowView).Row
            e.Row("AcDBConnectionID") = drParent("AcDBConnectionID").ToString()
            e.Row("AcTaskID") = System.Guid.NewGuid().ToString()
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
            ' Defaults to running on every day, repeating every 10 minutes.
            e.Row("ExecuteTimeOption") = "Recurring"
            e.Row("ExecuteRecurringInMinutes") = 10
            e.Row("TaskType") = "Post Pending Cash Sales"
        ElseIf e.Row.Table.TableName.Equals(FTableFixTime) Then
            ' A fixed time copies both the connection key and the task key from the selected task,
            ' tying it to that task and its connection.
            Dim drParent As System.Data.DataRow = CType(bsAcTask.Current, System.Data.DataRowView).Row
            e.Row("AcDBConnectionID") = drParent("AcDBConnectionID").ToString()
            e.Row("AcTaskID") = drParent("AcTaskID").ToString()
            e.Row("AcTaskFixTimeID") = System.Guid.NewGuid().ToString()
            e.Row("IsActiveFixTime") = "Y"
            ' The default time of day is 00:00:00.
            e.Row("FixTime") = New Date(2000, 1, 1, 0, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' Pre-fills the dialog from the selected connection row and writes the values back only if the
    ''' dialog returns Yes. The stored connection string is taken from the dialog's text box rather
    ''' than built here.
    ''' </summary>
    Private Sub ribtnConnectionString_ButtonClick(ByVal sender As System.Object, ByVal e As DevExpress.XtraEditors.Controls.ButtonPressedEventArgs) Handles ribtnConnectionString.ButtonClick
        Using frmConnectionDialog As dpm20020DatabaseSetupDialog = New dpm20020DatabaseSetupDialog()
            Dim drCurrent As System.Data.DataRow = CType(bsAcDBConnection.Current, System.Data.DataRowView).Row
            With frmConnectionDialog
                .cboSQLServerInstanceName.Text = drCurrent("DBInstanceName").ToString()
                .txtUserName.Text = drCurrent("DBUserName").ToString()
                .txtPassword.Text = drCurrent("DBPassword").ToString()
                .chkIntegratedSecurity.EditValue = drCurrent("DBIsIntegratedSecurity").ToString()
                .cboDatabaseName.Text = drCurrent("DBDatabaseName").ToString()

                ' Any result other than Yes leaves the row unchanged.
                If (.ShowDialog(Me) = System.Windows.Forms.DialogResult.Yes) Then
                    ' Grouping the writes between BeginEdit and EndEdit makes the row-level change
                    ' events fire once for the whole set instead of once per column.
                    drCurrent.BeginEdit()
                    drCurrent("DBInstanceName") = .cboSQLServerInstanceName.Text
                    drCurrent("DBUserName") = .txtUserName.Text
                    drCurrent("DBPassword") = .txtPassword.Text
                    ' The checkbox state is turned into the table's "Y"/"N" convention.
                    If .chkIntegratedSecurity.Checked Then
                        drCurrent("DBIsIntegratedSecurity") = "Y"
                    Else
                        drCurrent("DBIsIntegratedSecurity") = "N"
                    End If
                    drCurrent("DBDatabaseName") = .cboDatabaseName.Text
                    drCurrent("DBConnectionString") = .txtConnectionString.Text
                    drCurrent.EndEdit()

                    ' Refreshes both the open in-place editor and the grid rows so the new
                    ' connection values show at once.
                    gvDBConnection.RefreshEditor(True)
                    gvDBConnection.RefreshData()
                End If
            End With
        End Using
    End Sub

#Region "Setup Data Change Handler"
    ''' <summary>
    ''' Wires the defaulting handler and six overridable change and delete hooks to the named table.
    ''' The hooks are empty here, so a derived screen can react to edits without rewiring events.
    ''' </summary>
    Protected Sub AddHandlerForDatatable(ByVal ds As System.Data.DataSet, ByVal strTableName As String)
        AddHandler ds.Tables(strTableName).TableNewRow, AddressOf DataTable_NewRow

        AddHandler ds.Tables(strTableName).ColumnChanging, AddressOf Column_Changing
        AddHandler ds.Tables(strTableName).ColumnChanged, AddressOf Column_Changed
        AddHandler ds.Tables(strTableName).RowChanging, AddressOf Row_Changing
        AddHandler ds.Tables(strTableName).RowChanged, AddressOf Row_Changed
        AddHandler ds.Tables(strTableName).RowDeleting, AddressOf Row_Deleting
        AddHandler ds.Tables(strTableName).RowDeleted, AddressOf Row_Deleted
    End Sub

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

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        DoSaveSettings()
    End Sub

    ''' <summary>
    ''' Edits are ended from child to parent so pending grid input reaches the rows before anything
    ''' is read or written.
    ''' </summary>
    Private Sub DoSaveSettings()
        Me.bsAcTaskFixTime.EndEdit()
        Me.bsAcTask.EndEdit()
        Me.bsAcDBConnection.EndEdit()

        ' Every existing AcSetting row receives the label; if the table is empty, one row is added
        ' instead.
        If (dsMaster.Tables(FTableSetting).Rows.Count > 0) Then
            For Each dr As System.Data.DataRow In dsMaster.Tables(FTableSetting).Rows
                With dr
                    .BeginEdit()
                    .Item("NotificationLabel") = Me.txtNotificationLabel.Text
                    .EndEdit()
                End With
            Next
        Else
            Dim drNew As System.Data.DataRow = Me.dsMaster.Tables(FTableSetting).NewRow()
            drNew("NotificationLabel") = Me.txtNotificationLabel.Text
            Me.dsMaster.Tables(FTableSetting).Rows.Add(drNew)
        End If

        ' Marks every row as unchanged; WriteXml still writes the current values.
        dsMaster.AcceptChanges()

        ' Blocks the save when any task is an active Reindex Database task set to Recurring. For
        ' example, the same task with IsActiveTask "N", or with any ExecuteTimeOption other than
        ' "Recurring", passes this check.
        Dim drs As DataRow() = dsMaster.Tables(FTableTask).Select("TaskType = 'Reindex Database' AND IsActiveTask = 'Y' AND ExecuteTimeOption = 'Recurring'")
        If drs.Length > 0 Then
            MessageBox.Show($"Unable to save settings due to there's configured active [Reindex Database] task(s).{vbCrLf}{vbCrLf}[Reindex Database] task only allowed for [Fixed Time] execution.{vbCrLf}{vbCrLf}Please reconfigure it accordingly.", "Save Settings", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If

        ' Nothing is written unless the user answers Yes.
        If System.Windows.Forms.MessageBox.Show("Are you sure you want to save the settings?", "Save Settings", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question) = System.Windows.Forms.DialogResult.Yes Then
            Try
                ' WriteSchema embeds the table structure in the file alongside the data.
                Me.dsMaster.WriteXml(SmartClientEmbeddedDB.Instance.DatasetFile, System.Data.XmlWriteMode.WriteSchema)

                ' Runs only after the write succeeds; an exception from either call is reported in
                ' a message box.
                SmartClientEmbeddedDB.Instance.RefreshProperty()

            Catch ex As Exception
                System.Windows.Forms.MessageBox.Show(ex.Message, "Save Settings", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The file is read with IgnoreSchema, so its embedded schema is ignored and data for tables
    ''' not already defined in dsMaster is skipped.
    ''' </summary>
    Private Sub dpm20010DatabaseAndTaskSetup_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            Me.dsMaster.ReadXml(SmartClientEmbeddedDB.Instance.DatasetFile, System.Data.XmlReadMode.IgnoreSchema)

            ' If AcSetting is not part of the DataSet, it is created with one NotificationLabel
            ' row seeded from SmartClientEmbeddedDB's current label.
            If Not (dsMaster.Tables.Contains(FTableSetting)) Then
                dsMaster.Tables.Add(FTableSetting)
                dsMaster.Tables(FTableSetting).Columns.Add("NotificationLabel", GetType(String))
                Dim drNew As System.Data.DataRow = Me.dsMaster.Tables(FTableSetting).NewRow()
                drNew("NotificationLabel") = SmartClientEmbeddedDB.Instance.NotificationLabel
                Me.dsMaster.Tables(FTableSetting).Rows.Add(drNew)
            End If
            ' The text box is filled from SmartClientEmbeddedDB's NotificationLabel, not from the
            ' AcSetting row.
            Me.txtNotificationLabel.Text = SmartClientEmbeddedDB.Instance.NotificationLabel
        Catch ex As Exception
            ' Any failure while loading or creating the settings table is reported, and the form
            ' stays open with whatever was loaded.
            System.Windows.Forms.MessageBox.Show(ex.Message, "Read Properties", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnAddSubsidiaryCompanyConnection_Click(sender As Object, e As EventArgs) Handles btnAddSubsidiaryCompanyConnection.Click
        DoAddSubsidiaryCompanyConnection()
    End Sub

#End Region

End Class
