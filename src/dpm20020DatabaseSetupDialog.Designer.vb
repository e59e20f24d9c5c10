<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dpm20020DatabaseSetupDialog
    Inherits smartScreenBase

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(dpm20020DatabaseSetupDialog))
        Me.PanelControl1 = New DevExpress.XtraEditors.PanelControl()
        Me.btnClose = New DevExpress.XtraEditors.SimpleButton()
        Me.btnSave = New DevExpress.XtraEditors.SimpleButton()
        Me.pnlMaster = New DevExpress.XtraEditors.PanelControl()
        Me.lblStatus = New DevExpress.XtraEditors.LabelControl()
        Me.btnTestConnect = New DevExpress.XtraEditors.SimpleButton()
        Me.cboDatabaseName = New DevExpress.XtraEditors.ComboBoxEdit()
        Me.LabelControl7 = New DevExpress.XtraEditors.LabelControl()
        Me.chkIntegratedSecurity = New DevExpress.XtraEditors.CheckEdit()
        Me.LabelControl6 = New DevExpress.XtraEditors.LabelControl()
        Me.txtPassword = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl5 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl4 = New DevExpress.XtraEditors.LabelControl()
        Me.txtUserName = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl3 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl2 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.txtConnectionString = New DevExpress.XtraEditors.TextEdit()
        Me.cboSQLServerInstanceName = New DevExpress.XtraEditors.ComboBoxEdit()
        CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelControl1.SuspendLayout()
        CType(Me.pnlMaster, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlMaster.SuspendLayout()
        CType(Me.cboDatabaseName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkIntegratedSecurity.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtUserName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtConnectionString.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cboSQLServerInstanceName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PanelControl1
        '
        Me.PanelControl1.Controls.Add(Me.btnClose)
        Me.PanelControl1.Controls.Add(Me.btnSave)
        Me.PanelControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelControl1.Location = New System.Drawing.Point(0, 0)
        Me.PanelControl1.Name = "PanelControl1"
        Me.PanelControl1.Size = New System.Drawing.Size(498, 72)
        Me.PanelControl1.TabIndex = 0
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.ImageOptions.Image = CType(resources.GetObject("btnClose.ImageOptions.Image"), System.Drawing.Image)
        Me.btnClose.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnClose.Location = New System.Drawing.Point(411, 6)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 60)
        Me.btnClose.TabIndex = 1
        Me.btnClose.Text = "Close"
        '
        'btnSave
        '
        Me.btnSave.ImageOptions.Image = CType(resources.GetObject("btnSave.ImageOptions.Image"), System.Drawing.Image)
        Me.btnSave.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnSave.Location = New System.Drawing.Point(12, 6)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 60)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "Save"
        '
        'pnlMaster
        '
        Me.pnlMaster.Controls.Add(Me.lblStatus)
        Me.pnlMaster.Controls.Add(Me.btnTestConnect)
        Me.pnlMaster.Controls.Add(Me.cboDatabaseName)
        Me.pnlMaster.Controls.Add(Me.LabelControl7)
        Me.pnlMaster.Controls.Add(Me.chkIntegratedSecurity)
        Me.pnlMaster.Controls.Add(Me.LabelControl6)
        Me.pnlMaster.Controls.Add(Me.txtPassword)
        Me.pnlMaster.Controls.Add(Me.LabelControl5)
        Me.pnlMaster.Controls.Add(Me.LabelControl4)
        Me.pnlMaster.Controls.Add(Me.txtUserName)
        Me.pnlMaster.Controls.Add(Me.LabelControl3)
        Me.pnlMaster.Controls.Add(Me.LabelControl2)
        Me.pnlMaster.Controls.Add(Me.LabelControl1)
        Me.pnlMaster.Controls.Add(Me.txtConnectionString)
        Me.pnlMaster.Controls.Add(Me.cboSQLServerInstanceName)
        Me.pnlMaster.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMaster.Location = New System.Drawing.Point(0, 72)
        Me.pnlMaster.Name = "pnlMaster"
        Me.pnlMaster.Size = New System.Drawing.Size(498, 384)
        Me.pnlMaster.TabIndex = 1
        '
        'lblStatus
        '
        Me.lblStatus.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.lblStatus.Appearance.Options.UseFont = True
        Me.lblStatus.Location = New System.Drawing.Point(39, 359)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(6, 16)
        Me.lblStatus.TabIndex = 15
        Me.lblStatus.Text = "-"
        '
        'btnTestConnect
        '
        Me.btnTestConnect.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.btnTestConnect.Appearance.Options.UseFont = True
        Me.btnTestConnect.ImageOptions.Image = CType(resources.GetObject("btnTestConnect.ImageOptions.Image"), System.Drawing.Image)
        Me.btnTestConnect.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnTestConnect.Location = New System.Drawing.Point(190, 230)
        Me.btnTestConnect.Name = "btnTestConnect"
        Me.btnTestConnect.Size = New System.Drawing.Size(210, 60)
        Me.btnTestConnect.TabIndex = 5
        Me.btnTestConnect.Text = "Test Connect"
        '
        'cboDatabaseName
        '
        Me.cboDatabaseName.EditValue = "DynaMod"
        Me.cboDatabaseName.Location = New System.Drawing.Point(190, 186)
        Me.cboDatabaseName.Name = "cboDatabaseName"
        Me.cboDatabaseName.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.cboDatabaseName.Properties.Appearance.Options.UseFont = True
        Me.cboDatabaseName.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis)})
        Me.cboDatabaseName.Size = New System.Drawing.Size(210, 22)
        Me.cboDatabaseName.TabIndex = 4
        '
        'LabelControl7
        '
        Me.LabelControl7.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl7.Appearance.Options.UseFont = True
        Me.LabelControl7.Location = New System.Drawing.Point(39, 192)
        Me.LabelControl7.Name = "LabelControl7"
        Me.LabelControl7.Size = New System.Drawing.Size(109, 16)
        Me.LabelControl7.TabIndex = 11
        Me.LabelControl7.Text = "DynaMod Database"
        '
        'chkIntegratedSecurity
        '
        Me.chkIntegratedSecurity.EditValue = "N"
        Me.chkIntegratedSecurity.Location = New System.Drawing.Point(190, 150)
        Me.chkIntegratedSecurity.Name = "chkIntegratedSecurity"
        Me.chkIntegratedSecurity.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.chkIntegratedSecurity.Properties.Appearance.Options.UseFont = True
        Me.chkIntegratedSecurity.Properties.Caption = "Integrated Security"
        Me.chkIntegratedSecurity.Properties.ValueChecked = "Y"
        Me.chkIntegratedSecurity.Properties.ValueUnchecked = "N"
        Me.chkIntegratedSecurity.Size = New System.Drawing.Size(210, 20)
        Me.chkIntegratedSecurity.TabIndex = 3
        '
        'LabelControl6
        '
        Me.LabelControl6.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl6.Appearance.Options.UseFont = True
        Me.LabelControl6.Location = New System.Drawing.Point(411, 108)
        Me.LabelControl6.Name = "LabelControl6"
        Me.LabelControl6.Size = New System.Drawing.Size(56, 16)
        Me.LabelControl6.TabIndex = 9
        Me.LabelControl6.Text = "eg: smart"
        '
        'txtPassword
        '
        Me.txtPassword.EditValue = ""
        Me.txtPassword.Location = New System.Drawing.Point(190, 108)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.txtPassword.Properties.Appearance.Options.UseFont = True
        Me.txtPassword.Properties.UseSystemPasswordChar = True
        Me.txtPassword.Size = New System.Drawing.Size(210, 22)
        Me.txtPassword.TabIndex = 2
        '
        'LabelControl5
        '
        Me.LabelControl5.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl5.Appearance.Options.UseFont = True
        Me.LabelControl5.Location = New System.Drawing.Point(39, 110)
        Me.LabelControl5.Name = "LabelControl5"
        Me.LabelControl5.Size = New System.Drawing.Size(112, 16)
        Me.LabelControl5.TabIndex = 7
        Me.LabelControl5.Text = "Database Password"
        '
        'LabelControl4
        '
        Me.LabelControl4.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl4.Appearance.Options.UseFont = True
        Me.LabelControl4.Location = New System.Drawing.Point(411, 69)
        Me.LabelControl4.Name = "LabelControl4"
        Me.LabelControl4.Size = New System.Drawing.Size(36, 16)
        Me.LabelControl4.TabIndex = 6
        Me.LabelControl4.Text = "eg: sa"
        '
        'txtUserName
        '
        Me.txtUserName.EditValue = "sa"
        Me.txtUserName.Location = New System.Drawing.Point(190, 69)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.txtUserName.Properties.Appearance.Options.UseFont = True
        Me.txtUserName.Size = New System.Drawing.Size(210, 22)
        Me.txtUserName.TabIndex = 1
        '
        'LabelControl3
        '
        Me.LabelControl3.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl3.Appearance.Options.UseFont = True
        Me.LabelControl3.Location = New System.Drawing.Point(39, 71)
        Me.LabelControl3.Name = "LabelControl3"
        Me.LabelControl3.Size = New System.Drawing.Size(120, 16)
        Me.LabelControl3.TabIndex = 4
        Me.LabelControl3.Text = "Database User Name"
        '
        'LabelControl2
        '
        Me.LabelControl2.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl2.Appearance.Options.UseFont = True
        Me.LabelControl2.Location = New System.Drawing.Point(411, 28)
        Me.LabelControl2.Name = "LabelControl2"
        Me.LabelControl2.Size = New System.Drawing.Size(65, 16)
        Me.LabelControl2.TabIndex = 3
        Me.LabelControl2.Text = "eg: .\smart"
        '
        'LabelControl1
        '
        Me.LabelControl1.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl1.Appearance.Options.UseFont = True
        Me.LabelControl1.Location = New System.Drawing.Point(39, 29)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(142, 16)
        Me.LabelControl1.TabIndex = 2
        Me.LabelControl1.Text = "Database Instance Name"
        '
        'txtConnectionString
        '
        Me.txtConnectionString.Location = New System.Drawing.Point(41, 319)
        Me.txtConnectionString.Name = "txtConnectionString"
        Me.txtConnectionString.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.txtConnectionString.Properties.Appearance.Options.UseFont = True
        Me.txtConnectionString.Properties.ReadOnly = True
        Me.txtConnectionString.Size = New System.Drawing.Size(435, 22)
        Me.txtConnectionString.TabIndex = 6
        Me.txtConnectionString.TabStop = False
        '
        'cboSQLServerInstanceName
        '
        Me.cboSQLServerInstanceName.EditValue = ".\smart"
        Me.cboSQLServerInstanceName.Location = New System.Drawing.Point(190, 28)
        Me.cboSQLServerInstanceName.Name = "cboSQLServerInstanceName"
        Me.cboSQLServerInstanceName.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.cboSQLServerInstanceName.Properties.Appearance.Options.UseFont = True
        Me.cboSQLServerInstanceName.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Ellipsis)})
        Me.cboSQLServerInstanceName.Size = New System.Drawing.Size(210, 22)
        Me.cboSQLServerInstanceName.TabIndex = 0
        '
        'dpm20020DatabaseSetupDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(498, 456)
        Me.Controls.Add(Me.pnlMaster)
        Me.Controls.Add(Me.PanelControl1)
        Me.MaximizeBox = False
        Me.Name = "dpm20020DatabaseSetupDialog"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Configure Database Connection"
        CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelControl1.ResumeLayout(False)
        CType(Me.pnlMaster, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlMaster.ResumeLayout(False)
        Me.pnlMaster.PerformLayout()
        CType(Me.cboDatabaseName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkIntegratedSecurity.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtUserName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtConnectionString.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cboSQLServerInstanceName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelControl1 As DevExpress.XtraEditors.PanelControl
    Friend WithEvents btnClose As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnSave As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents pnlMaster As DevExpress.XtraEditors.PanelControl
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl2 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl3 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl4 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl5 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl6 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl7 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents btnTestConnect As DevExpress.XtraEditors.SimpleButton
    Public WithEvents txtConnectionString As DevExpress.XtraEditors.TextEdit
    Public WithEvents cboSQLServerInstanceName As DevExpress.XtraEditors.ComboBoxEdit
    Public WithEvents txtUserName As DevExpress.XtraEditors.TextEdit
    Public WithEvents txtPassword As DevExpress.XtraEditors.TextEdit
    Public WithEvents chkIntegratedSecurity As DevExpress.XtraEditors.CheckEdit
    Public WithEvents cboDatabaseName As DevExpress.XtraEditors.ComboBoxEdit
    Friend WithEvents lblStatus As DevExpress.XtraEditors.LabelControl
End Class
