' Lets the user edit the subsidiary and parent database connection settings, stock copy flags and
' customer script options held in the current row of bsAcDBConnection, using the
' dpm20050SetupWizardSubComp dialog. The row's values are copied into the dialog's controls as
' strings and the dialog is shown modally. Only when it returns OK are the control values written
' back, with each check editor stored as "Y" or "N". The row is then committed, the grid and
' binding source are refreshed, and the whole dsMaster is accepted and saved with its schema to
' the embedded database's dataset file before RefreshProperty is called on the same instance. A
' cancelled dialog or a missing current row leaves both the data and the file untouched.
Imports SmartAcc.UtilFunctions
Imports SmartAcc.NetFrameworkFunc
Partial Public Class dpm20010DatabaseAndTaskSetup
    Inherits ValbeRo.smartScreenBase

    ''' <summary>
    ''' Edits the selected connection row in place. The same row object that feeds the dialog is the
    ''' one updated, so no lookup by key is needed when saving.
    ''' </summary>
    Private Sub DoAddSubsidiaryCompanyConnection()
        ' The Using block disposes the dialog on every exit path, including the early Return below
        ' when there is nothing to edit.
        Using dlg As New ValbeRo.dpm20050SetupWizardSubComp

        ' Guards against a missing binding source or an empty list, so the cast on the next line
        ' only runs when a current item exists.
        If bsAcDBConnection Is Nothing OrElse bsAcDBConnection.Current Is Nothing Then Return

        ' Current is cast to DataRowView and unwrapped to its DataRow, so every assignment below
        ' lands directly in the dsMaster table that is later written to disk. A Current of any
        ' other type would throw InvalidCastException here.
        Dim row As DataRow = DirectCast(bsAcDBConnection.Current, DataRowView).Row
        With dlg
            ' ToString turns a DBNull column into an empty string, so a null value shows as blank
            ' text instead of raising an error.
            .txtSubCompDBInstanceName.Text = row("DBInstanceName").ToString
            .txtSubCompDBUserName.Text = row("DBUserName").ToString
            .txtSubCompDBPassword.Text = row("DBPassword").ToString
            ' The check editor receives the stored string exactly as it is. On save, the code
            ' reads Checked instead, so whatever was loaded is rewritten as either "Y" or "N".
            .chkSubCompDBIntegratedSecurity.EditValue = row("DBIsIntegratedSecurity").ToString
            .txtSubCompDBDatabaseName.Text = row("DBDatabaseName").ToString
            .txtSubCompDBConnectionString.Text = row("DBConnectionString").ToString
            ' The parent connection fields mirror the subsidiary ones above. Both sets are loaded
            ' and saved independently of each other.
            .txtParentDBInstanceName.Text = row("ParentDBInstanceName").ToString
            .txtParentDBUserName.Text = row("ParentDBUserName").ToString
            .txtParentDBPassword.Text = row("ParentDBPassword").ToString
            .chkParentDBIntegratedSecurity.EditValue = row("ParentDBIsIntegratedSecurity").ToString
            .txtParentDBConnectionString.Text = row("ParentDBConnectionString").ToString
            .txtParentDBDatabaseName.Text = row("ParentDBDatabaseName").ToString
            ' Each CopyIf column has a check editor with the same suffix. A new flag needs a load
            ' line here and a matching save block below, or its value will not be written back.
            .chkCopyIfNewStockCost.EditValue = row("CopyIfNewStockCost").ToString
            .chkCopyIfNewStockReferenceCost.EditValue = row("CopyIfNewStockReferenceCost").ToString
            .chkCopyIfNewStockCostingMethod.EditValue = row("CopyIfNewStockCostingMethod").ToString
            .chkCopyIfNewStockPrice1.EditValue = row("CopyIfNewStockPrice1").ToString
            .chkCopyIfNewStockPrice2.EditValue = row("CopyIfNewStockPrice2").ToString
            .chkCopyIfNewStockPrice3.EditValue = row("CopyIfNewStockPrice3").ToString
            .chkCopyIfNewStockPrice4.EditValue = row("CopyIfNewStockPrice4").ToString
            .chkCopyIfNewStockPrice5.EditValue = row("CopyIfNewStockPrice5").ToString
            .chkCopyIfChangeStockCost.EditValue = row("CopyIfChangeStockCost").ToString
            .chkCopyIfChangeStockReferenceCost.EditValue = row("CopyIfChangeStockReferenceCost").ToString
            .chkCopyIfChangeStockCostingMethod.EditValue = row("CopyIfChangeStockCostingMethod").ToString
            .chkCopyIfChangeStockPrice1.EditValue = row("CopyIfChangeStockPrice1").ToString
            .chkCopyIfChangeStockPrice2.EditValue = row("CopyIfChangeStockPrice2").ToString
            .chkCopyIfChangeStockPrice3.EditValue = row("CopyIfChangeStockPrice3").ToString
            .chkCopyIfChangeStockPrice4.EditValue = row("CopyIfChangeStockPrice4").ToString
            .chkCopyIfChangeStockPrice5.EditValue = row("CopyIfChangeStockPrice5").ToString
            .chkCopyIfChangeStockIsActive.EditValue = row("CopyIfChangeStockIsActive").ToString
            .chkCopyIfChangeStockAlertLevel.EditValue = row("CopyIfChangeStockAlertLevel").ToString
            .chkCopyIfChangeStockReorderLevel.EditValue = row("CopyIfChangeStockReorderLevel").ToString

            ' These flags follow the same string-in, Checked-out pattern as the stock flags above.
            .chkCopyIfChangeGLDistribution.EditValue = row("CopyIfChangeGLDistribution").ToString
            .chkCopyIfChangeStockCommissionSetting.EditValue = row("CopyIfChangeStockCommissionSetting").ToString
            .chkCopyIfChangeStockExtraRemark.EditValue = row("CopyIfChangeStockExtraRemark").ToString
            .chkCopyIfChangeStockISBN.EditValue = row("CopyIfChangeStockISBN").ToString
            .chkCopyIfChangeStockNotes.EditValue = row("CopyIfChangeStockNotes").ToString
            .chkCopyIfChangeStockBrand.EditValue = row("CopyIfChangeStockBrand").ToString
            .chkCopyIfChangeStockGroup.EditValue = row("CopyIfChangeStockGroup").ToString
            .chkCopyIfChangeStockCategory.EditValue = row("CopyIfChangeStockCategory").ToString
            .chkCopyIfChangeStockColor.EditValue = row("CopyIfChangeStockColor").ToString
            .chkCopyIfChangeStockSize.EditValue = row("CopyIfChangeStockSize").ToString
            .chkCopyIfChangeStockUDGroup1.EditValue = row("CopyIfChangeStockUDGroup1").ToString
            .chkCopyIfChangeStockUDGroup2.EditValue = row("CopyIfChangeStockUDGroup2").ToString
            .chkCopyIfChangeStockUDGroup3.EditValue = row("CopyIfChangeStockUDGroup3").ToString

            ' The ID and branch company are loaded here without conditions, but they are written
            ' back only when the three-part check in the save section passes.
            .txtAcClientSocketSubCompID.Text = row("AcClientSocketSubCompID").ToString
            ' The combo's EditValue is set from the stored company ID. On save the same EditValue,
            ' not the displayed text, goes back into BranchAcCompanyID.
            .cboSubCompDBAcCompanyID.EditValue = row("BranchAcCompanyID").ToString

            .chkIsEnableCustomizeCustomerSelectScript.EditValue = row("IsEnableCustomizeCustomerSelectScript").ToString
            ' Only an exact, case-sensitive "Y" enables the script box and shows its label in
            ' black. Any other value, including the empty string from a null column, disables the
            ' box and greys the label.
            If row("IsEnableCustomizeCustomerSelectScript").ToString = "Y" Then
                .txtCustomizeCustomerSelectScript.Enabled = True
                .lblCustomerSelect.ForeColor = Color.Black
            Else
                .txtCustomizeCustomerSelectScript.Enabled = False
                .lblCustomerSelect.ForeColor = Color.DimGray
            End If
            ' The script text is loaded even when the box is disabled, so a switched-off script
            ' keeps its content.
            .txtCustomizeCustomerSelectScript.Text = row("CustomizeCustomerSelectScript").ToString

            ' Uses the same enable and grey-out rule as the select script, applied to the insert
            ' script controls.
            .chkIsEnableCustomizeCustomerInsertScript.EditValue = row("IsEnableCustomizeCustomerInsertScript").ToString
            If row("IsEnableCustomizeCustomerInsertScript").ToString = "Y" Then
                .txtCustomizeCustomerInsertScript.Enabled = True
                .lblCustomerInsert.ForeColor = Color.Black
            Else
                .txtCustomizeCustomerInsertScript.Enabled = False
                .lblCustomerInsert.ForeColor = Color.DimGray
            End If
            .txtCustomizeCustomerInsertScript.Text = row("CustomizeCustomerInsertScript").ToString

            ' ShowDialog blocks until the dialog closes. Any result other than OK, such as Cancel
            ' or closing the window, skips the whole save path.
            If .ShowDialog() = Windows.Forms.DialogResult.OK Then
                ' BeginEdit keeps each assignment as a proposed value until EndEdit below, so the
                ' row changes as one edit rather than field by field.
                row.BeginEdit()
                row("DBInstanceName") = .txtSubCompDBInstanceName.Text
                row("DBUserName") = .txtSubCompDBUserName.Text
                row("DBPassword") = .txtSubCompDBPassword.Text
                ' Every check editor is saved the same way: checked gives "Y" and anything else
                ' gives "N". For example, a row loaded with an empty DBIsIntegratedSecurity and
                ' left unchecked is saved as "N".
                If .chkSubCompDBIntegratedSecurity.Checked = True Then
                    row("DBIsIntegratedSecurity") = "Y"
                Else
                    row("DBIsIntegratedSecurity") = "N"
                End If

                row("DBDatabaseName") = .txtSubCompDBDatabaseName.Text
                row("DBConnectionString") = .txtSubCompDBConnectionString.Text

                ' Parent connection fields are saved with the same rules as the subsidiary block
                ' above, including the Y/N conversion for integrated security.
                row("ParentDBInstanceName") = .txtParentDBInstanceName.Text
                row("ParentDBUserName") = .txtParentDBUserName.Text
                row("ParentDBPassword") = .txtParentDBPassword.Text
                If .chkParentDBIntegratedSecurity.Checked = True Then
                    row("ParentDBIsIntegratedSecurity") = "Y"
                Else
                    row("ParentDBIsIntegratedSecurity") = "N"
                End If
                row("ParentDBDatabaseName") = .txtParentDBDatabaseName.Text
                row("ParentDBConnectionString") = .txtParentDBConnectionString.Text

                ' The save blocks follow the same order as the load lines. Each one is
                ' independent, so reordering them does not change the result.
                If .chkCopyIfNewStockCost.Checked = True Then
                    row("CopyIfNewStockCost") = "Y"
                Else
                    row("CopyIfNewStockCost") = "N"
                End If

                If .chkCopyIfNewStockReferenceCost.Checked = True Then
                    row("CopyIfNewStockReferenceCost") = "Y"
                Else
                    row("CopyIfNewStockReferenceCost") = "N"
                End If

                If .chkCopyIfNewStockCostingMethod.Checked = True Then
                    row("CopyIfNewStockCostingMethod") = "Y"
                Else
                    row("CopyIfNewStockCostingMethod") = "N"
                End If

                If .chkCopyIfNewStockPrice1.Checked = True Then
                    row("CopyIfNewStockPrice1") = "Y"
                Else
                    row("CopyIfNewStockPrice1") = "N"
                End If

                If .chkCopyIfNewStockPrice2.Checked = True Then
                    row("CopyIfNewStockPrice2") = "Y"
                Else
                    row("CopyIfNewStockPrice2") = "N"
                End If

                If .chkCopyIfNewStockPrice3.Checked = True Then
                    row("CopyIfNewStockPrice3") = "Y"
                Else
                    row("CopyIfNewStockPrice3") = "N"
                End If

                If .chkCopyIfNewStockPrice4.Checked = True Then
                    row("CopyIfNewStockPrice4") = "Y"
                Else
                    row("CopyIfNewStockPrice4") = "N"
                End If

                If .chkCopyIfNewStockPrice5.Checked = True Then
                    row("CopyIfNewStockPrice5") = "Y"
                Else
                    row("CopyIfNewStockPrice5") = "N"
                End If

                ' The CopyIfChange flags are saved with the same checked-to-"Y", else-"N" rule as
                ' the CopyIfNew flags.
                If .chkCopyIfChangeStockCost.Checked = True Then
                    row("CopyIfChangeStockCost") = "Y"
                Else
                    row("CopyIfChangeStockCost") = "N"
                End If

                If .chkCopyIfChangeStockReferenceCost.Checked = True Then
                    row("CopyIfChangeStockReferenceCost") = "Y"
                Else
                    row("CopyIfChangeStockReferenceCost") = "N"
                End If

                If .chkCopyIfChangeStockCostingMethod.Checked = True Then
                    row("CopyIfChangeStockCostingMethod") = "Y"
                Else
                    row("CopyIfChangeStockCostingMethod") = "N"
                End If

                If .chkCopyIfChangeStockPrice1.Checked = True Then
                    row("CopyIfChangeStockPrice1") = "Y"
                Else
                    row("CopyIfChangeStockPrice1") = "N"
                End If

                If .chkCopyIfChangeStockPrice2.Checked = True Then
                    row("CopyIfChangeStockPrice2") = "Y"
                Else
                    row("CopyIfChangeStockPrice2") = "N"
                End If

                If .chkCopyIfChangeStockPrice3.Checked = True Then
                    row("CopyIfChangeStockPrice3") = "Y"
                Else
                    row("CopyIfChangeStockPrice3") = "N"
                End If

                If .chkCopyIfChangeStockPrice4.Checked = True Then
                    row("CopyIfChangeStockPrice4") = "Y"
                Else
                    row("CopyIfChangeStockPrice4") = "N"
                End If

                If .chkCopyIfChangeStockPrice5.Checked = True Then
                    row("CopyIfChangeStockPrice5") = "Y"
                Else
                    row("CopyIfChangeStockPrice5") = "N"
                End If
                If .chkCopyIfChangeStockIsActive.Checked = True Then
                    row("CopyIfChangeStockIsActive") = "Y"
                Else
                    row("CopyIfChangeStockIsActive") = "N"
                End If
                If .chkCopyIfChangeStockAlertLevel.Checked = True Then
                    row("CopyIfChangeStockAlertLevel") = "Y"
                Else
                    row("CopyIfChangeStockAlertLevel") = "N"
                End If

                If .chkCopyIfChangeStockReorderLevel.Checked = True Then
                    row("CopyIfChangeStockReorderLevel") = "Y"
                Else
                    row("CopyIfChangeStockReorderLevel") = "N"
                End If

                ' The GL distribution flag uses a different name pattern from the stock flags, but
                ' it is saved the same way.
                If .chkCopyIfChangeGLDistribution.Checked = True Then
                    row("CopyIfChangeGLDistribution") = "Y"
                Else
                    row("CopyIfChangeGLDistribution") = "N"
                End If

                If .chkCopyIfChangeStockCommissionSetting.Checked = True Then
                    row("CopyIfChangeStockCommissionSetting") = "Y"
                Else
                    row("CopyIfChangeStockCommissionSetting") = "N"
                End If

                If .chkCopyIfChangeStockExtraRemark.Checked = True Then
                    row("CopyIfChangeStockExtraRemark") = "Y"
                Else
                    row("CopyIfChangeStockExtraRemark") = "N"
                End If

                If .chkCopyIfChangeStockISBN.Checked = True Then
                    row("CopyIfChangeStockISBN") = "Y"
                Else
                    row("CopyIfChangeStockISBN") = "N"
                End If

                If .chkCopyIfChangeStockNotes.Checked = True Then
                    row("CopyIfChangeStockNotes") = "Y"
                Else
                    row("CopyIfChangeStockNotes") = "N"
                End If

                If .chkCopyIfChangeStockBrand.Checked = True Then
                    row("CopyIfChangeStockBrand") = "Y"
                Else
                    row("CopyIfChangeStockBrand") = "N"
                End If

                If .chkCopyIfChangeStockGroup.Checked = True Then
                    row("CopyIfChangeStockGroup") = "Y"
                Else
                    row("CopyIfChangeStockGroup") = "N"
                End If

                If .chkCopyIfChangeStockCategory.Checked = True Then
                    row("CopyIfChangeStockCategory") = "Y"
                Else
                    row("CopyIfChangeStockCategory") = "N"
                End If

                If .chkCopyIfChangeStockColor.Checked = True Then
                    row("CopyIfChangeStockColor") = "Y"
                Else
                    row("CopyIfChangeStockColor") = "N"
                End If

                If .chkCopyIfChangeStockSize.Checked = True Then
                    row("CopyIfChangeStockSize") = "Y"
                Else
                    row("CopyIfChangeStockSize") = "N"
                End If

                If .chkCopyIfChangeStockUDGroup1.Checked = True Then
                    row("CopyIfChangeStockUDGroup1") = "Y"
                Else
                    row("CopyIfChangeStockUDGroup1") = "N"
                End If

                If .chkCopyIfChangeStockUDGroup2.Checked = True Then
                    row("CopyIfChangeStockUDGroup2") = "Y"
                Else
                    row("CopyIfChangeStockUDGroup2") = "N"
                End If

                If .chkCopyIfChangeStockUDGroup3.Checked = True Then
                    row("CopyIfChangeStockUDGroup3") = "Y"
                Else
                    row("CopyIfChangeStockUDGroup3") = "N"
                End If

                ' And evaluates all three comparisons with no short-circuit. If the ID is empty or
                ' either combo still shows the placeholder text, both AcClientSocketSubCompID and
                ' BranchAcCompanyID keep their old values while every other field is still saved.
                ' For example, with an ID of "BR01" but the subsidiary combo left on the
                ' placeholder, neither column changes.
                If .txtAcClientSocketSubCompID.Text <> String.Empty And
                    .cboParentDBAcCompanyID.Text <> "[Please choose a Company ID]" And
                    .cboSubCompDBAcCompanyID.Text <> "[Please choose a Company ID]" Then
                    row("AcClientSocketSubCompID") = .txtAcClientSocketSubCompID.Text
                    ' Takes the editor's EditValue rather than its Text, matching how the value
                    ' was loaded, so the stored ID is not replaced by a display string.
                    row("BranchAcCompanyID") = .cboSubCompDBAcCompanyID.EditValue
                End If

                ' The enable flag and the script text are saved separately. A disabled script
                ' still has its text written below.
                If .chkIsEnableCustomizeCustomerSelectScript.Checked = True Then
                    row("IsEnableCustomizeCustomerSelectScript") = "Y"
                Else
                    row("IsEnableCustomizeCustomerSelectScript") = "N"
                End If
                ' The script text is saved even when the flag is "N", so re-enabling the script
                ' later restores what was typed.
                row("CustomizeCustomerSelectScript") = .txtCustomizeCustomerSelectScript.Text

                ' Uses the same flag-then-text sequence as the select script, for the insert
                ' script.
                If .chkIsEnableCustomizeCustomerInsertScript.Checked = True Then
                    row("IsEnableCustomizeCustomerInsertScript") = "Y"
                Else
                    row("IsEnableCustomizeCustomerInsertScript") = "N"
                End If
                row("CustomizeCustomerInsertScript") = .txtCustomizeCustomerInsertScript.Text

                ' Commits the proposed values started by BeginEdit. Only after this do the grid
                ' and binding source see the new data.
                row.EndEdit()
                ' The editor and data are refreshed so the grid shows the values just written into
                ' the row, not stale cell contents.
                gvDBConnection.RefreshEditor(True)
                gvDBConnection.RefreshData()
                ' Ends any pending edit held by the binding source before the dataset is accepted,
                ' so no half-finished edit is left behind.
                bsAcDBConnection.EndEdit()


                ' AcceptChanges marks every row in every table of dsMaster as Unchanged, not just
                ' this row. Any other pending edits in the dataset are therefore committed too,
                ' and no original values remain when it is written out.
                dsMaster.AcceptChanges()

                ' WriteXml replaces the dataset file with the full current contents of dsMaster,
                ' including the schema needed to read the columns back with their types.
                dsMaster.WriteXml(SmartClientEmbeddedDB.Instance().DatasetFile, XmlWriteMode.WriteSchema) 'Always need Schema. Microsoft decided to forbid auto add schema.
                ' Called only after the file has been written, so the refresh runs against the
                ' saved contents.
                SmartClientEmbeddedDB.Instance().RefreshProperty()
            End If
        End With
        End Using
    End Sub

End Class
