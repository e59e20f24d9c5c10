' Runs the subsidiary-company wizard against the connection row currently selected in
' bsAcDBConnection and writes its answers back into that same row. The row's own database fields,
' a second set of parent database fields, a long series of Y/N copy-if flags, a client socket ID,
' a branch company ID and two optional customer scripts are loaded into the wizard's controls
' before it opens. When the wizard closes with Yes, every value is copied back inside one
' BeginEdit/EndEdit and the grid is refreshed. The whole dsMaster is then accepted and written to
' the embedded settings file. DoSaveSettings' confirmation prompt and Reindex Database check are
' not applied on this path. The class also declares repository check editors for many of the same
' copy-if flags.
Imports DevExpress.XtraEditors
Imports SmartUtil

Partial Public Class dpm20010DatabaseAndTaskSetup
    Inherits smartScreenBase

    ''' <summary>
    ''' Repository check editors for copy-if flags, declared WithEvents so handlers in this class
    ''' can attach to them through Handles clauses. The wizard code below uses the wizard form's own
    ''' controls of the same names, not these fields.
    ''' </summary>
    Friend WithEvents chkCopyIfNewStockCost As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockReferenceCost As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockCostingMethod As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockPrice1 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockPrice2 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockPrice3 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockPrice4 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfNewStockPrice5 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockCost As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockReferenceCost As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockCostingMethod As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice1 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice2 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice3 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice4 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice5 As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockIsActive As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockAlertLevel As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeStockReorderLevel As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
    Friend WithEvents chkCopyIfChangeGLDistribution As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit

    ''' <summary>
    ''' Does nothing when bsAcDBConnection is Nothing or has no current row. The wizard form is
    ''' created before that check, and Using disposes it on the early exit as well.
    ''' </summary>
    Private Sub DoAddSubsidiaryCompanyConnection()
        Using setupwizardform As New dpm20050SetupWizardSubComp()
            If bsAcDBConnection?.Current Is Nothing Then Exit Sub
            Dim currentView As System.Data.DataRowView = bsAcDBConnection.Current
            ' All reads and writes go through the underlying DataRow, so changes land directly in
            ' the dsMaster table shown in the connection grid.
            Dim currentRow As System.Data.DataRow = currentView.Row
            With setupwizardform
                ' ToString turns a DBNull column into an empty string, so a missing value shows as
                ' an empty box. Every column named below must exist in the connection table, or
                ' the indexer throws before the wizard opens.
                .txtSubCompDBInstanceName.Text = currentRow("DBInstanceName").ToString()
                .txtSubCompDBUserName.Text = currentRow("DBUserName").ToString()
                .txtSubCompDBPassword.Text = currentRow("DBPassword").ToString()
                .chkSubCompDBIntegratedSecurity.EditValue = currentRow("DBIsIntegratedSecurity").ToString()
                .txtSubCompDBDatabaseName.Text = currentRow("DBDatabaseName").ToString()
                .txtSubCompDBConnectionString.Text = currentRow("DBConnectionString").ToString()

                ' The parent database is kept as a second full set of connection fields on the
                ' same row and is edited alongside the subsidiary's own.
                .txtParentDBInstanceName.Text = currentRow("ParentDBInstanceName").ToString()
                .txtParentDBUserName.Text = currentRow("ParentDBUserName").ToString()
                .txtParentDBPassword.Text = currentRow("ParentDBPassword").ToString()
                .chkParentDBIntegratedSecurity.EditValue = currentRow("ParentDBIsIntegratedSecurity").ToString()
                .txtParentDBConnectionString.Text = currentRow("ParentDBConnectionString").ToString()
                .txtParentDBDatabaseName.Text = currentRow("ParentDBDatabaseName").ToString()

                ' Each copy-if flag's stored text goes into its check editor as EditValue. On
                ' Finish it comes back through Checked, so whatever text was stored, the saved
                ' value is exactly Y or N.
                .chkCopyIfNewStockCost.EditValue = currentRow("CopyIfNewStockCost").ToString()
                .chkCopyIfNewStockReferenceCost.EditValue = currentRow("CopyIfNewStockReferenceCost").ToString()
                .chkCopyIfNewStockCostingMethod.EditValue = currentRow("CopyIfNewStockCostingMethod").ToString()
                .chkCopyIfNewStockPrice1.EditValue = currentRow("CopyIfNewStockPrice1").ToString()
                .chkCopyIfNewStockPrice2.EditValue = currentRow("CopyIfNewStockPrice2").ToString()
                .chkCopyIfNewStockPrice3.EditValue = currentRow("CopyIfNewStockPrice3").ToString()
                .chkCopyIfNewStockPrice4.EditValue = currentRow("CopyIfNewStockPrice4").ToString()
                .chkCopyIfNewStockPrice5.EditValue = currentRow("CopyIfNewStockPrice5").ToString()

                ' The copy-if-change flags use the same load pattern; this list and the write-back
                ' blocks below must name the same columns, or a flag is shown but never saved, or
                ' saved without being shown.
                .chkCopyIfChangeStockCost.EditValue = currentRow("CopyIfChangeStockCost").ToString()
                .chkCopyIfChangeStockReferenceCost.EditValue = currentRow("CopyIfChangeStockReferenceCost").ToString()
                .chkCopyIfChangeStockCostingMethod.EditValue = currentRow("CopyIfChangeStockCostingMethod").ToString()
                .chkCopyIfChangeStockPrice1.EditValue = currentRow("CopyIfChangeStockPrice1").ToString()
                .chkCopyIfChangeStockPrice2.EditValue = currentRow("CopyIfChangeStockPrice2").ToString()
                .chkCopyIfChangeStockPrice3.EditValue = currentRow("CopyIfChangeStockPrice3").ToString()
                .chkCopyIfChangeStockPrice4.EditValue = currentRow("CopyIfChangeStockPrice4").ToString()
                .chkCopyIfChangeStockPrice5.EditValue = currentRow("CopyIfChangeStockPrice5").ToString()
                .chkCopyIfChangeStockIsActive.EditValue = currentRow("CopyIfChangeStockIsActive").ToString()
                .chkCopyIfChangeStockAlertLevel.EditValue = currentRow("CopyIfChangeStockAlertLevel").ToString()
                .chkCopyIfChangeStockReorderLevel.EditValue = currentRow("CopyIfChangeStockReorderLevel").ToString()
                .chkCopyIfChangeGLDistribution.EditValue = currentRow("CopyIfChangeGLDistribution").ToString()
                .chkCopyIfChangeStockCommissionSetting.EditValue = currentRow("CopyIfChangeStockCommissionSetting").ToString()
                .chkCopyIfChangeStockExtraRemark.EditValue = currentRow("CopyIfChangeStockExtraRemark").ToString()
                .chkCopyIfChangeStockISBN.EditValue = currentRow("CopyIfChangeStockISBN").ToString()
                .chkCopyIfChangeStockNotes.EditValue = currentRow("CopyIfChangeStockNotes").ToString()
                .chkCopyIfChangeStockBrand.EditValue = currentRow("CopyIfChangeStockBrand").ToString()
                .chkCopyIfChangeStockGroup.EditValue = currentRow("CopyIfChangeStockGroup").ToString()
                .chkCopyIfChangeStockCategory.EditValue = currentRow("CopyIfChangeStockCategory").ToString()
                .chkCopyIfChangeStockColor.EditValue = currentRow("CopyIfChangeStockColor").ToString()
                .chkCopyIfChangeStockSize.EditValue = currentRow("CopyIfChangeStockSize").ToString()
                .chkCopyIfChangeStockUDGroup1.EditValue = currentRow("CopyIfChangeStockUDGroup1").ToString()
                .chkCopyIfChangeStockUDGroup2.EditValue = currentRow("CopyIfChangeStockUDGroup2").ToString()
                .chkCopyIfChangeStockUDGroup3.EditValue = currentRow("CopyIfChangeStockUDGroup3").ToString()

                ' The socket ID and branch company are always loaded, but they are written back
                ' only when the condition checked after the wizard closes holds.
                .txtAcClientSocketSubCompID.Text = currentRow("AcClientSocketSubCompID").ToString()
                .cboSubCompDBAcCompanyID.EditValue = currentRow("BranchAcCompanyID").ToString()

                ' Each customer script has its own enable flag. The script box is enabled with a
                ' black label only when the flag is exactly Y; otherwise the box is disabled with
                ' a dimmed label. The script text is loaded either way.
                .chkIsEnableCustomizeCustomerSelectScript.EditValue = currentRow("IsEnableCustomizeCustomerSelectScript").ToString()
                If currentRow("IsEnableCustomizeCustomerSelectScript").ToString() = "Y" Then
                    .txtCustomizeCustomerSelectScript.Enabled = True
                    .lblCustomerSelect.ForeColor = System.Drawing.Color.Black
                Else
                    .txtCustomizeCustomerSelectScript.Enabled = False
                    .lblCustomerSelect.ForeColor = System.Drawing.Color.DimGray
                End If
                .txtCustomizeCustomerSelectScript.Text = currentRow("CustomizeCustomerSelectScript").ToString()
                ' Same enable rule as the select script, using the insert-script flag.
                .chkIsEnableCustomizeCustomerInsertScript.EditValue = currentRow("IsEnableCustomizeCustomerInsertScript").ToString()
                If currentRow("IsEnableCustomizeCustomerInsertScript").ToString() = "Y" Then
                    .txtCustomizeCustomerInsertScript.Enabled = True
                    .lblCustomerInsert.ForeColor = System.Drawing.Color.Black
                Else
                    .txtCustomizeCustomerInsertScript.Enabled = False
                    .lblCustomerInsert.ForeColor = System.Drawing.Color.DimGray
                End If
                .txtCustomizeCustomerInsertScript.Text = currentRow("CustomizeCustomerInsertScript").ToString()

                ' Any result other than Yes (the wizard's Finish) leaves the row and the settings file untouched.
                If .ShowDialog() = DialogResult.Yes Then
                    ' BeginEdit holds back the row change events until EndEdit, so the many
                    ' assignments below are seen as a single update of the row.
                    currentRow.BeginEdit()
                    currentRow("DBInstanceName") = .txtSubCompDBInstanceName.Text
                    currentRow("DBUserName") = .txtSubCompDBUserName.Text
                    currentRow("DBPassword") = .txtSubCompDBPassword.Text
                    ' Integrated security goes back as Y or N from Checked, the same format
                    ' DataTable_NewRow and the connection dialog use.
                    If .chkSubCompDBIntegratedSecurity.Checked = True Then
                        currentRow("DBIsIntegratedSecurity") = "Y"
                    Else
                        currentRow("DBIsIntegratedSecurity") = "N"
                    End If
                    currentRow("DBDatabaseName") = .txtSubCompDBDatabaseName.Text
                    ' The connection string is stored as the wizard holds it, not rebuilt from the
                    ' separate fields above.
                    currentRow("DBConnectionString") = .txtSubCompDBConnectionString.Text

                    ' Parent database fields are saved under the same rules as the subsidiary's
                    ' own.
                    currentRow("ParentDBInstanceName") = .txtParentDBInstanceName.Text
                    currentRow("ParentDBUserName") = .txtParentDBUserName.Text
                    currentRow("ParentDBPassword") = .txtParentDBPassword.Text
                    If .chkParentDBIntegratedSecurity.Checked = True Then
                        currentRow("ParentDBIsIntegratedSecurity") = "Y"
                    Else
                        currentRow("ParentDBIsIntegratedSecurity") = "N"
                    End If
                    currentRow("ParentDBDatabaseName") = .txtParentDBDatabaseName.Text
                    currentRow("ParentDBConnectionString") = .txtParentDBConnectionString.Text

                    ' Every copy-if flag follows one rule: Checked becomes Y and anything else
                    ' becomes N. Adding a flag means adding a column, a load line above and a
                    ' block here.
                    If .chkCopyIfNewStockCost.Checked = True Then
                        currentRow("CopyIfNewStockCost") = "Y"
                    Else
                        currentRow("CopyIfNewStockCost") = "N"
                    End If
                    If .chkCopyIfNewStockReferenceCost.Checked = True Then
                        currentRow("CopyIfNewStockReferenceCost") = "Y"
                    Else
                        currentRow("CopyIfNewStockReferenceCost") = "N"
                    End If
                    If .chkCopyIfNewStockCostingMethod.Checked = True Then
                        currentRow("CopyIfNewStockCostingMethod") = "Y"
                    Else
                        currentRow("CopyIfNewStockCostingMethod") = "N"
                    End If
                    If .chkCopyIfNewStockPrice1.Checked = True Then
                        currentRow("CopyIfNewStockPrice1") = "Y"
                    Else
                        currentRow("CopyIfNewStockPrice1") = "N"
                    End If
                    If .chkCopyIfNewStockPrice2.Checked = True Then
                        currentRow("CopyIfNewStockPrice2") = "Y"
                    Else
                        currentRow("CopyIfNewStockPrice2") = "N"
                    End If
                    If .chkCopyIfNewStockPrice3.Checked = True Then
                        currentRow("CopyIfNewStockPrice3") = "Y"
                    Else
                        currentRow("CopyIfNewStockPrice3") = "N"
                    End If
                    If .chkCopyIfNewStockPrice4.Checked = True Then
                        currentRow("CopyIfNewStockPrice4") = "Y"
                    Else
                        currentRow("CopyIfNewStockPrice4") = "N"
                    End If
                    If .chkCopyIfNewStockPrice5.Checked = True Then
                        currentRow("CopyIfNewStockPrice5") = "Y"
                    Else
                        currentRow("CopyIfNewStockPrice5") = "N"
                    End If

                    ' Copy-if-change flags are written in the same order in which they were
                    ' loaded.
                    If .chkCopyIfChangeStockCost.Checked = True Then
                        currentRow("CopyIfChangeStockCost") = "Y"
                    Else
                        currentRow("CopyIfChangeStockCost") = "N"
                    End If
                    If .chkCopyIfChangeStockReferenceCost.Checked = True Then
                        currentRow("CopyIfChangeStockReferenceCost") = "Y"
                    Else
                        currentRow("CopyIfChangeStockReferenceCost") = "N"
                    End If
                    If .chkCopyIfChangeStockCostingMethod.Checked = True Then
                        currentRow("CopyIfChangeStockCostingMethod") = "Y"
                    Else
                        currentRow("CopyIfChangeStockCostingMethod") = "N"
                    End If
                    If .chkCopyIfChangeStockPrice1.Checked = True Then
                        currentRow("CopyIfChangeStockPrice1") = "Y"
                    Else
                        currentRow("CopyIfChangeStockPrice1") = "N"
                    End If
                    If .chkCopyIfChangeStockPrice2.Checked = True Then
                        currentRow("CopyIfChangeStockPrice2") = "Y"
                    Else
                        currentRow("CopyIfChangeStockPrice2") = "N"
                    End If
                    If .chkCopyIfChangeStockPrice3.Checked = True Then
                        currentRow("CopyIfChangeStockPrice3") = "Y"
                    Else
                        currentRow("CopyIfChangeStockPrice3") = "N"
                    End If
                    If .chkCopyIfChangeStockPrice4.Checked = True Then
                        currentRow("CopyIfChangeStockPrice4") = "Y"
                    Else
                        currentRow("CopyIfChangeStockPrice4") = "N"
                    End If
                    If .chkCopyIfChangeStockPrice5.Checked = True Then
                        currentRow("CopyIfChangeStockPrice5") = "Y"
                    Else
                        currentRow("CopyIfChangeStockPrice5") = "N"
                    End If
                    If .chkCopyIfChangeStockIsActive.Checked = True Then
                        currentRow("CopyIfChangeStockIsActive") = "Y"
                    Else
                        currentRow("CopyIfChangeStockIsActive") = "N"
                    End If
                    If .chkCopyIfChangeStockAlertLevel.Checked = True Then
                        currentRow("CopyIfChangeStockAlertLevel") = "Y"
                    Else
                        currentRow("CopyIfChangeStockAlertLevel") = "N"
                    End If
                    If .chkCopyIfChangeStockReorderLevel.Checked = True Then
                        currentRow("CopyIfChangeStockReorderLevel") = "Y"
                    Else
                        currentRow("CopyIfChangeStockReorderLevel") = "N"
                    End If
                    If .chkCopyIfChangeGLDistribution.Checked = True Then
                        currentRow("CopyIfChangeGLDistribution") = "Y"
                    Else
                        currentRow("CopyIfChangeGLDistribution") = "N"
                    End If
                    ' These later copy-if-change flags have wizard controls but no matching field
                    ' in this class; they are saved exactly like the rest.
                    If .chkCopyIfChangeStockCommissionSetting.Checked = True Then
                        currentRow("CopyIfChangeStockCommissionSetting") = "Y"
                    Else
                        currentRow("CopyIfChangeStockCommissionSetting") = "N"
                    End If
                    If .chkCopyIfChangeStockExtraRemark.Checked = True Then
                        currentRow("CopyIfChangeStockExtraRemark") = "Y"
                    Else
                        currentRow("CopyIfChangeStockExtraRemark") = "N"
                    End If
                    If .chkCopyIfChangeStockISBN.Checked = True Then
                        currentRow("CopyIfChangeStockISBN") = "Y"
                    Else
                        currentRow("CopyIfChangeStockISBN") = "N"
                    End If
                    If .chkCopyIfChangeStockNotes.Checked = True Then
                        currentRow("CopyIfChangeStockNotes") = "Y"
                    Else
                        currentRow("CopyIfChangeStockNotes") = "N"
                    End If
                    If .chkCopyIfChangeStockBrand.Checked = True Then
                        currentRow("CopyIfChangeStockBrand") = "Y"
                    Else
                        currentRow("CopyIfChangeStockBrand") = "N"
                    End If
                    If .chkCopyIfChangeStockGroup.Checked = True Then
                        currentRow("CopyIfChangeStockGroup") = "Y"
                    Else
                        currentRow("CopyIfChangeStockGroup") = "N"
                    End If
                    If .chkCopyIfChangeStockCategory.Checked = True Then
                        currentRow("CopyIfChangeStockCategory") = "Y"
                    Else
                        currentRow("CopyIfChangeStockCategory") = "N"
                    End If
                    If .chkCopyIfChangeStockColor.Checked = True Then
                        currentRow("CopyIfChangeStockColor") = "Y"
                    Else
                        currentRow("CopyIfChangeStockColor") = "N"
                    End If
                    If .chkCopyIfChangeStockSize.Checked = True Then
                        currentRow("CopyIfChangeStockSize") = "Y"
                    Else
                        currentRow("CopyIfChangeStockSize") = "N"
                    End If
                    If .chkCopyIfChangeStockUDGroup1.Checked = True Then
                        currentRow("CopyIfChangeStockUDGroup1") = "Y"
                    Else
                        currentRow("CopyIfChangeStockUDGroup1") = "N"
                    End If
                    If .chkCopyIfChangeStockUDGroup2.Checked = True Then
                        currentRow("CopyIfChangeStockUDGroup2") = "Y"
                    Else
                        currentRow("CopyIfChangeStockUDGroup2") = "N"
                    End If
                    If .chkCopyIfChangeStockUDGroup3.Checked = True Then
                        currentRow("CopyIfChangeStockUDGroup3") = "Y"
                    Else
                        currentRow("CopyIfChangeStockUDGroup3") = "N"
                    End If

                    ' The socket ID and branch company are saved only when the socket ID is not
                    ' empty and both company combos show something other than their prompt text.
                    ' For example, a blank socket ID keeps the previous values even if a company
                    ' was chosen. The condition reads the parent combo's Text, but only the
                    ' subsidiary combo's EditValue is stored.
                    If .txtAcClientSocketSubCompID.Text <> String.Empty And .cboParentDBAcCompanyID.Text <> "[Please choose a Company ID]" And .cboSubCompDBAcCompanyID.Text <> "[Please choose a Company ID]" Then
                        currentRow("AcClientSocketSubCompID") = .txtAcClientSocketSubCompID.Text
                        currentRow("BranchAcCompanyID") = .cboSubCompDBAcCompanyID.EditValue
                    End If

                    ' Enable flags and script texts are saved as they stand, so a disabled script
                    ' keeps its text and shows it again once re-enabled.
                    If .chkIsEnableCustomizeCustomerSelectScript.Checked = True Then
                        currentRow("IsEnableCustomizeCustomerSelectScript") = "Y"
                    Else
                        currentRow("IsEnableCustomizeCustomerSelectScript") = "N"
                    End If
                    currentRow("CustomizeCustomerSelectScript") = .txtCustomizeCustomerSelectScript.Text
                    If .chkIsEnableCustomizeCustomerInsertScript.Checked = True Then
                        currentRow("IsEnableCustomizeCustomerInsertScript") = "Y"
                    Else
                        currentRow("IsEnableCustomizeCustomerInsertScript") = "N"
                    End If
                    currentRow("CustomizeCustomerInsertScript") = .txtCustomizeCustomerInsertScript.Text

                    ' Ending the edit here raises the row change events once for all the fields
                    ' above.
                    currentRow.EndEdit()
                    gvDBConnection.RefreshEditor(True)
                    gvDBConnection.RefreshData()
                    ' Commits any grid cell still being edited; AcceptChanges then marks every row
                    ' in all of dsMaster as unchanged.
                    bsAcDBConnection.EndEdit()
                    dsMaster.AcceptChanges()
                    ' The entire dataset is written, including unsaved edits from the task and
                    ' fixed-time grids. The notification label text box is not copied into the
                    ' setting table on this path. An exception from WriteXml is not caught here
                    ' and propagates out of this method.
                    dsMaster.WriteXml(SmartClientEmbeddedDB.Instance().DatasetFile, System.Data.XmlWriteMode.WriteSchema)
                    SmartClientEmbeddedDB.Instance().RefreshProperty()
                End If
            End With
        End Using
    End Sub

End Class
