' Keeps the customer insert-script box editable only while its checkbox is checked. It also stops
' the wizard from leaving the additional customer settings page while an enabled select or insert
' script box is empty, reporting one problem at a time.
Imports DevExpress.XtraWizard

Partial Public Class dpm20050SetupWizardSubComp
    Inherits ValbeRo.smartScreenBase

    Private Sub chkIsEnableCustomizeCustomerInsertScript_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIsEnableCustomizeCustomerInsertScript.CheckedChanged
        ' An indeterminate state counts as unchecked, so the box is disabled and the label greyed.
        If Me.chkIsEnableCustomizeCustomerInsertScript.CheckState = CheckState.Checked Then
            Me.txtCustomizeCustomerInsertScript.Enabled = True
            Me.lblCustomerInsert.ForeColor = Color.Black
        Else
            Me.txtCustomizeCustomerInsertScript.Enabled = False
            Me.lblCustomerInsert.ForeColor = Color.DimGray
        End If
    End Sub

    Private Sub wcMaster_NextClick(sender As Object, e As WizardCommandButtonClickEventArgs) Handles wcMaster.NextClick
        ' Only this page is validated; Next on any other page passes through unchanged.
        If e.Page.Name.Equals("wpAdditionalCustomerSetting") Then
            If Me.chkIsEnableCustomizeCustomerSelectScript.CheckState = CheckState.Checked And Me.txtCustomizeCustomerSelectScript.Text = String.Empty Then
                MessageBox.Show("Select Procedure Name cannot be empty.", "Select Procedure Name", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Setting Handled cancels the page move, keeping the user here to enter the name.
                e.Handled = True
                Exit Sub
            End If


            ' This runs only after the select check passes, so if both boxes are empty the select
            ' message appears first.
            If Me.chkIsEnableCustomizeCustomerInsertScript.CheckState = CheckState.Checked And Me.txtCustomizeCustomerInsertScript.Text = String.Empty Then
                MessageBox.Show("Insert Procedure Name cannot be empty.", "Insert Procedure Name", MessageBoxButtons.OK, MessageBoxIcon.Information)
                e.Handled = True
                Exit Sub
            End If
        End If
    End Sub
End Class
