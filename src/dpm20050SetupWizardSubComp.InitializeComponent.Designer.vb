Partial Class dpm20050SetupWizardSubComp
    Inherits smartScreenBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(dpm20050SetupWizardSubComp))
        Me.wcMaster = New DevExpress.XtraWizard.WizardControl()
        Me.WelcomeWizardPage1 = New DevExpress.XtraWizard.WelcomeWizardPage()
        Me.MemoEdit1 = New DevExpress.XtraEditors.MemoEdit()
        Me.wpParentCompany = New DevExpress.XtraWizard.WizardPage()
        Me.btnConfigureParentDB = New DevExpress.XtraEditors.SimpleButton()
        Me.LabelControl2 = New DevExpress.XtraEditors.LabelControl()
        Me.txtParentDBConnectionString = New DevExpress.XtraEditors.TextEdit()
        Me.txtParentDBDatabaseName = New DevExpress.XtraEditors.TextEdit()
        Me.txtParentDBInstanceName = New DevExpress.XtraEditors.TextEdit()
        Me.chkParentDBIntegratedSecurity = New DevExpress.XtraEditors.CheckEdit()
        Me.txtParentDBPassword = New DevExpress.XtraEditors.TextEdit()
        Me.txtParentDBUserName = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl7 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl5 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl3 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.CompletionWizardPage1 = New DevExpress.XtraWizard.CompletionWizardPage()
        Me.wpSubCompany = New DevExpress.XtraWizard.WizardPage()
        Me.btnConfigureSubCompDB = New DevExpress.XtraEditors.SimpleButton()
        Me.LabelControl4 = New DevExpress.XtraEditors.LabelControl()
        Me.txtSubCompDBConnectionString = New DevExpress.XtraEditors.TextEdit()
        Me.txtSubCompDBDatabaseName = New DevExpress.XtraEditors.TextEdit()
        Me.txtSubCompDBInstanceName = New DevExpress.XtraEditors.TextEdit()
        Me.chkSubCompDBIntegratedSecurity = New DevExpress.XtraEditors.CheckEdit()
        Me.txtSubCompDBPassword = New DevExpress.XtraEditors.TextEdit()
        Me.txtSubCompDBUserName = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl6 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl8 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl9 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl10 = New DevExpress.XtraEditors.LabelControl()
        Me.wpAdditionalStockSetting = New DevExpress.XtraWizard.WizardPage()
        Me.xtcAdditionalSettings = New DevExpress.XtraTab.XtraTabControl()
        Me.xtpSettingsStockInfo = New DevExpress.XtraTab.XtraTabPage()
        Me.gcStockInformation = New DevExpress.XtraEditors.GroupControl()
        Me.chkCopyIfChangeStockUDGroup3 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockUDGroup2 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockUDGroup1 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockSize = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockColor = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockCategory = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockGroup = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockBrand = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockCostingMethod = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfNewStockCostingMethod = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockNotes = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockReferenceCost = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfNewStockReferenceCost = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockISBN = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockExtraRemark = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockCommissionSetting = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockIsActive = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockReorderLevel = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeGLDistribution = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockAlertLevel = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockPrice5 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockPrice4 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockPrice3 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockPrice2 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockPrice1 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfChangeStockCost = New DevExpress.XtraEditors.CheckEdit()
        Me.LabelControl12 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl11 = New DevExpress.XtraEditors.LabelControl()
        Me.chkCopyIfNewStockPrice5 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfNewStockPrice4 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfNewStockPrice3 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfNewStockPrice2 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfNewStockPrice1 = New DevExpress.XtraEditors.CheckEdit()
        Me.chkCopyIfNewStockCost = New DevExpress.XtraEditors.CheckEdit()
        Me.wpRegisterClientSocket = New DevExpress.XtraWizard.WizardPage()
        Me.btnRetrieveCompanyFromSubsidiaryCompanyServer = New DevExpress.XtraEditors.SimpleButton()
        Me.LabelControl13 = New DevExpress.XtraEditors.LabelControl()
        Me.cboSubCompDBAcCompanyID = New DevExpress.XtraEditors.LookUpEdit()
        Me.btnRetrieveCompanyFromParentServer = New DevExpress.XtraEditors.SimpleButton()
        Me.btnSaveStep3Setting = New DevExpress.XtraEditors.SimpleButton()
        Me.LabelControl22 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl19 = New DevExpress.XtraEditors.LabelControl()
        Me.cboParentDBAcCompanyID = New DevExpress.XtraEditors.LookUpEdit()
        Me.txtAcClientSocketSubCompID = New DevExpress.XtraEditors.TextEdit()
        Me.wpAdditionalCustomerSetting = New DevExpress.XtraWizard.WizardPage()
        Me.lblCustomizeInsertParam = New DevExpress.XtraEditors.HyperlinkLabelControl()
        Me.lblCustomerInsert = New DevExpress.XtraEditors.LabelControl()
        Me.lblCustomerSelect = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl16 = New DevExpress.XtraEditors.LabelControl()
        Me.LabelControl15 = New DevExpress.XtraEditors.LabelControl()
        Me.lblCustomizeSelectParam = New DevExpress.XtraEditors.HyperlinkLabelControl()
        Me.txtCustomizeCustomerInsertScript = New DevExpress.XtraEditors.TextEdit()
        Me.txtCustomizeCustomerSelectScript = New DevExpress.XtraEditors.TextEdit()
        Me.chkIsEnableCustomizeCustomerInsertScript = New DevExpress.XtraEditors.CheckEdit()
        Me.chkIsEnableCustomizeCustomerSelectScript = New DevExpress.XtraEditors.CheckEdit()
        CType(Me.wcMaster, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.wcMaster.SuspendLayout()
        Me.WelcomeWizardPage1.SuspendLayout()
        CType(Me.MemoEdit1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.wpParentCompany.SuspendLayout()
        CType(Me.txtParentDBConnectionString.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtParentDBDatabaseName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtParentDBInstanceName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkParentDBIntegratedSecurity.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtParentDBPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtParentDBUserName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.wpSubCompany.SuspendLayout()
        CType(Me.txtSubCompDBConnectionString.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSubCompDBDatabaseName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSubCompDBInstanceName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkSubCompDBIntegratedSecurity.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSubCompDBPassword.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtSubCompDBUserName.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.wpAdditionalStockSetting.SuspendLayout()
        CType(Me.xtcAdditionalSettings, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.xtcAdditionalSettings.SuspendLayout()
        Me.xtpSettingsStockInfo.SuspendLayout()
        CType(Me.gcStockInformation, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gcStockInformation.SuspendLayout()
        CType(Me.chkCopyIfChangeStockUDGroup3.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockUDGroup2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockUDGroup1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockSize.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockColor.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockCategory.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockGroup.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockBrand.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockCostingMethod.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockCostingMethod.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockNotes.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockReferenceCost.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockReferenceCost.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockISBN.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockExtraRemark.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockCommissionSetting.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockIsActive.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockReorderLevel.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeGLDistribution.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockAlertLevel.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice5.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice4.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice3.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockCost.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice5.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice4.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice3.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice2.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice1.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockCost.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.wpRegisterClientSocket.SuspendLayout()
        CType(Me.cboSubCompDBAcCompanyID.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cboParentDBAcCompanyID.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtAcClientSocketSubCompID.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.wpAdditionalCustomerSetting.SuspendLayout()
        CType(Me.txtCustomizeCustomerInsertScript.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtCustomizeCustomerSelectScript.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkIsEnableCustomizeCustomerInsertScript.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkIsEnableCustomizeCustomerSelectScript.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'wcMaster
        '
        Me.wcMaster.Controls.Add(Me.WelcomeWizardPage1)
        Me.wcMaster.Controls.Add(Me.wpParentCompany)
        Me.wcMaster.Controls.Add(Me.CompletionWizardPage1)
        Me.wcMaster.Controls.Add(Me.wpSubCompany)
        Me.wcMaster.Controls.Add(Me.wpAdditionalStockSetting)
        Me.wcMaster.Controls.Add(Me.wpRegisterClientSocket)
        Me.wcMaster.Controls.Add(Me.wpAdditionalCustomerSetting)
        Me.wcMaster.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wcMaster.ImageWidth = 216
        Me.wcMaster.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.wcMaster.MinimumSize = New System.Drawing.Size(117, 123)
        Me.wcMaster.Name = "wcMaster"
        Me.wcMaster.Pages.AddRange(New DevExpress.XtraWizard.BaseWizardPage() {Me.WelcomeWizardPage1, Me.wpSubCompany, Me.wpParentCompany, Me.wpAdditionalStockSetting, Me.wpAdditionalCustomerSetting, Me.wpRegisterClientSocket, Me.CompletionWizardPage1})
        Me.wcMaster.Size = New System.Drawing.Size(737, 606)
        Me.wcMaster.Text = "Setup Connection Wizard"
        Me.wcMaster.WizardStyle = DevExpress.XtraWizard.WizardStyle.WizardAero
        '
        'WelcomeWizardPage1
        '
        Me.WelcomeWizardPage1.Controls.Add(Me.MemoEdit1)
        Me.WelcomeWizardPage1.IntroductionText = "This screen enabled you to configure connectivity to Headquarter DynaMod Server S" &
    "ocket, Subsidiary Company DynaMod Database, and also Registration of Client Sock" &
    "et for data synchronization process."
        Me.WelcomeWizardPage1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.WelcomeWizardPage1.Name = "WelcomeWizardPage1"
        Me.WelcomeWizardPage1.Size = New System.Drawing.Size(663, 395)
        '
        'MemoEdit1
        '
        Me.MemoEdit1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MemoEdit1.EditValue = resources.GetString("MemoEdit1.EditValue")
        Me.MemoEdit1.Location = New System.Drawing.Point(0, 0)
        Me.MemoEdit1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.MemoEdit1.Name = "MemoEdit1"
        Me.MemoEdit1.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 12.0!)
        Me.MemoEdit1.Properties.Appearance.Options.UseFont = True
        Me.MemoEdit1.Size = New System.Drawing.Size(663, 395)
        Me.MemoEdit1.TabIndex = 0
        '
        'wpParentCompany
        '
        Me.wpParentCompany.Controls.Add(Me.btnConfigureParentDB)
        Me.wpParentCompany.Controls.Add(Me.LabelControl2)
        Me.wpParentCompany.Controls.Add(Me.txtParentDBConnectionString)
        Me.wpParentCompany.Controls.Add(Me.txtParentDBDatabaseName)
        Me.wpParentCompany.Controls.Add(Me.txtParentDBInstanceName)
        Me.wpParentCompany.Controls.Add(Me.chkParentDBIntegratedSecurity)
        Me.wpParentCompany.Controls.Add(Me.txtParentDBPassword)
        Me.wpParentCompany.Controls.Add(Me.txtParentDBUserName)
        Me.wpParentCompany.Controls.Add(Me.LabelControl7)
        Me.wpParentCompany.Controls.Add(Me.LabelControl5)
        Me.wpParentCompany.Controls.Add(Me.LabelControl3)
        Me.wpParentCompany.Controls.Add(Me.LabelControl1)
        Me.wpParentCompany.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.wpParentCompany.Name = "wpParentCompany"
        Me.wpParentCompany.Size = New System.Drawing.Size(663, 395)
        Me.wpParentCompany.Text = "Step 2 of 5: Setup ***[Parent Company]*** Connectivity"
        '
        'btnConfigureParentDB
        '
        Me.btnConfigureParentDB.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.btnConfigureParentDB.Appearance.Options.UseFont = True
        Me.btnConfigureParentDB.ImageOptions.Image = CType(resources.GetObject("btnConfigureParentDB.ImageOptions.Image"), System.Drawing.Image)
        Me.btnConfigureParentDB.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        Me.btnConfigureParentDB.Location = New System.Drawing.Point(309, 306)
        Me.btnConfigureParentDB.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnConfigureParentDB.Name = "btnConfigureParentDB"
        Me.btnConfigureParentDB.Size = New System.Drawing.Size(245, 74)
        Me.btnConfigureParentDB.TabIndex = 23
        Me.btnConfigureParentDB.Text = "Configure Connection"
        '
        'LabelControl2
        '
        Me.LabelControl2.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl2.Appearance.Options.UseFont = True
        Me.LabelControl2.Location = New System.Drawing.Point(109, 261)
        Me.LabelControl2.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl2.Name = "LabelControl2"
        Me.LabelControl2.Size = New System.Drawing.Size(130, 21)
        Me.LabelControl2.TabIndex = 22
        Me.LabelControl2.Text = "Connection String"
        Me.LabelControl2.Visible = False
        '
        'txtParentDBConnectionString
        '
        Me.txtParentDBConnectionString.EditValue = ""
        Me.txtParentDBConnectionString.Location = New System.Drawing.Point(309, 257)
        Me.txtParentDBConnectionString.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtParentDBConnectionString.Name = "txtParentDBConnectionString"
        Me.txtParentDBConnectionString.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.txtParentDBConnectionString.Properties.Appearance.Options.UseFont = True
        Me.txtParentDBConnectionString.Properties.ReadOnly = True
        Me.txtParentDBConnectionString.Size = New System.Drawing.Size(245, 28)
        Me.txtParentDBConnectionString.TabIndex = 5
        Me.txtParentDBConnectionString.Visible = False
        '
        'txtParentDBDatabaseName
        '
        Me.txtParentDBDatabaseName.EditValue = ""
        Me.txtParentDBDatabaseName.Location = New System.Drawing.Point(309, 208)
        Me.txtParentDBDatabaseName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtParentDBDatabaseName.Name = "txtParentDBDatabaseName"
        Me.txtParentDBDatabaseName.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.txtParentDBDatabaseName.Properties.Appearance.Options.UseFont = True
        Me.txtParentDBDatabaseName.Properties.ReadOnly = True
        Me.txtParentDBDatabaseName.Size = New System.Drawing.Size(245, 28)
        Me.txtParentDBDatabaseName.TabIndex = 4
        '
        'txtParentDBInstanceName
        '
        Me.txtParentDBInstanceName.EditValue = ""
        Me.txtParentDBInstanceName.Location = New System.Drawing.Point(309, 15)
        Me.txtParentDBInstanceName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtParentDBInstanceName.Name = "txtParentDBInstanceName"
        Me.txtParentDBInstanceName.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.txtParentDBInstanceName.Properties.Appearance.Options.UseFont = True
        Me.txtParentDBInstanceName.Properties.ReadOnly = True
        Me.txtParentDBInstanceName.Size = New System.Drawing.Size(245, 28)
        Me.txtParentDBInstanceName.TabIndex = 0
        '
        'chkParentDBIntegratedSecurity
        '
        Me.chkParentDBIntegratedSecurity.EditValue = "N"
        Me.chkParentDBIntegratedSecurity.Location = New System.Drawing.Point(309, 162)
        Me.chkParentDBIntegratedSecurity.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkParentDBIntegratedSecurity.Name = "chkParentDBIntegratedSecurity"
        Me.chkParentDBIntegratedSecurity.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.chkParentDBIntegratedSecurity.Properties.Appearance.Options.UseFont = True
        Me.chkParentDBIntegratedSecurity.Properties.Caption = "Integrated Security"
        Me.chkParentDBIntegratedSecurity.Properties.ReadOnly = True
        Me.chkParentDBIntegratedSecurity.Properties.ValueChecked = "Y"
        Me.chkParentDBIntegratedSecurity.Properties.ValueUnchecked = "N"
        Me.chkParentDBIntegratedSecurity.Size = New System.Drawing.Size(245, 25)
        Me.chkParentDBIntegratedSecurity.TabIndex = 3
        '
        'txtParentDBPassword
        '
        Me.txtParentDBPassword.EditValue = ""
        Me.txtParentDBPassword.Location = New System.Drawing.Point(309, 113)
        Me.txtParentDBPassword.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtParentDBPassword.Name = "txtParentDBPassword"
        Me.txtParentDBPassword.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.txtParentDBPassword.Properties.Appearance.Options.UseFont = True
        Me.txtParentDBPassword.Properties.ReadOnly = True
        Me.txtParentDBPassword.Properties.UseSystemPasswordChar = True
        Me.txtParentDBPassword.Size = New System.Drawing.Size(245, 28)
        Me.txtParentDBPassword.TabIndex = 2
        '
        'txtParentDBUserName
        '
        Me.txtParentDBUserName.EditValue = ""
        Me.txtParentDBUserName.Location = New System.Drawing.Point(309, 64)
        Me.txtParentDBUserName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtParentDBUserName.Name = "txtParentDBUserName"
        Me.txtParentDBUserName.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.txtParentDBUserName.Properties.Appearance.Options.UseFont = True
        Me.txtParentDBUserName.Properties.ReadOnly = True
        Me.txtParentDBUserName.Size = New System.Drawing.Size(245, 28)
        Me.txtParentDBUserName.TabIndex = 1
        '
        'LabelControl7
        '
        Me.LabelControl7.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl7.Appearance.Options.UseFont = True
        Me.LabelControl7.Location = New System.Drawing.Point(109, 212)
        Me.LabelControl7.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl7.Name = "LabelControl7"
        Me.LabelControl7.Size = New System.Drawing.Size(145, 21)
        Me.LabelControl7.TabIndex = 15
        Me.LabelControl7.Text = "DynaMod Database"
        '
        'LabelControl5
        '
        Me.LabelControl5.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl5.Appearance.Options.UseFont = True
        Me.LabelControl5.Location = New System.Drawing.Point(109, 117)
        Me.LabelControl5.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl5.Name = "LabelControl5"
        Me.LabelControl5.Size = New System.Drawing.Size(147, 21)
        Me.LabelControl5.TabIndex = 14
        Me.LabelControl5.Text = "Database Password"
        '
        'LabelControl3
        '
        Me.LabelControl3.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl3.Appearance.Options.UseFont = True
        Me.LabelControl3.Location = New System.Drawing.Point(109, 68)
        Me.LabelControl3.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl3.Name = "LabelControl3"
        Me.LabelControl3.Size = New System.Drawing.Size(158, 21)
        Me.LabelControl3.TabIndex = 13
        Me.LabelControl3.Text = "Database User Name"
        '
        'LabelControl1
        '
        Me.LabelControl1.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl1.Appearance.Options.UseFont = True
        Me.LabelControl1.Location = New System.Drawing.Point(109, 19)
        Me.LabelControl1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(188, 21)
        Me.LabelControl1.TabIndex = 12
        Me.LabelControl1.Text = "Database Instance Name"
        '
        'CompletionWizardPage1
        '
        Me.CompletionWizardPage1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.CompletionWizardPage1.Name = "CompletionWizardPage1"
        Me.CompletionWizardPage1.Size = New System.Drawing.Size(663, 395)
        '
        'wpSubCompany
        '
        Me.wpSubCompany.Controls.Add(Me.btnConfigureSubCompDB)
        Me.wpSubCompany.Controls.Add(Me.LabelControl4)
        Me.wpSubCompany.Controls.Add(Me.txtSubCompDBConnectionString)
        Me.wpSubCompany.Controls.Add(Me.txtSubCompDBDatabaseName)
        Me.wpSubCompany.Controls.Add(Me.txtSubCompDBInstanceName)
        Me.wpSubCompany.Controls.Add(Me.chkSubCompDBIntegratedSecurity)
        Me.wpSubCompany.Controls.Add(Me.txtSubCompDBPassword)
        Me.wpSubCompany.Controls.Add(Me.txtSubCompDBUserName)
        Me.wpSubCompany.Controls.Add(Me.LabelControl6)
        Me.wpSubCompany.Controls.Add(Me.LabelControl8)
        Me.wpSubCompany.Controls.Add(Me.LabelControl9)
        Me.wpSubCompany.Controls.Add(Me.LabelControl10)
        Me.wpSubCompany.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.wpSubCompany.Name = "wpSubCompany"
        Me.wpSubCompany.Size = New System.Drawing.Size(663, 395)
        Me.wpSubCompany.Text = "Step 1 of 5: Setup ***[Subsidiary Company]*** Connectivity"
        '
        'btnConfigureSubCompDB
        '
        Me.btnConfigureSubCompDB.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.btnConfigureSubCompDB.Appearance.Options.UseFont = True
        Me.btnConfigureSubCompDB.ImageOptions.Image = CType(resources.GetObject("btnConfigureSubCompDB.ImageOptions.Image"), System.Drawing.Image)
        Me.btnConfigureSubCompDB.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleLeft
        Me.btnConfigureSubCompDB.Location = New System.Drawing.Point(309, 306)
        Me.btnConfigureSubCompDB.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnConfigureSubCompDB.Name = "btnConfigureSubCompDB"
        Me.btnConfigureSubCompDB.Size = New System.Drawing.Size(245, 74)
        Me.btnConfigureSubCompDB.TabIndex = 35
        Me.btnConfigureSubCompDB.Text = "Configure Connection"
        '
        'LabelControl4
        '
        Me.LabelControl4.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl4.Appearance.Options.UseFont = True
        Me.LabelControl4.Location = New System.Drawing.Point(109, 261)
        Me.LabelControl4.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl4.Name = "LabelControl4"
        Me.LabelControl4.Size = New System.Drawing.Size(130, 21)
        Me.LabelControl4.TabIndex = 34
        Me.LabelControl4.Text = "Connection String"
        Me.LabelControl4.Visible = False
        '
        'txtSubCompDBConnectionString
        '
        Me.txtSubCompDBConnectionString.EditValue = ""
        Me.txtSubCompDBConnectionString.Location = New System.Drawing.Point(309, 257)
        Me.txtSubCompDBConnectionString.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtSubCompDBConnectionString.Name = "txtSubCompDBConnectionString"
        Me.txtSubCompDBConnectionString.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.txtSubCompDBConnectionString.Properties.Appearance.Options.UseFont = True
        Me.txtSubCompDBConnectionString.Properties.ReadOnly = True
        Me.txtSubCompDBConnectionString.Size = New System.Drawing.Size(245, 28)
        Me.txtSubCompDBConnectionString.TabIndex = 29
        Me.txtSubCompDBConnectionString.Visible = False
        '
        'txtSubCompDBDatabaseName
        '
        Me.txtSubCompDBDatabaseName.EditValue = ""
        Me.txtSubCompDBDatabaseName.Location = New System.Drawing.Point(309, 208)
        Me.txtSubCompDBDatabaseName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtSubCompDBDatabaseName.Name = "txtSubCompDBDatabaseName"
        Me.txtSubCompDBDatabaseName.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.txtSubCompDBDatabaseName.Properties.Appearance.Options.UseFont = True
        Me.txtSubCompDBDatabaseName.Properties.ReadOnly = True
        Me.txtSubCompDBDatabaseName.Size = New System.Drawing.Size(245, 28)
        Me.txtSubCompDBDatabaseName.TabIndex = 28
        '
        'txtSubCompDBInstanceName
        '
        Me.txtSubCompDBInstanceName.EditValue = ""
        Me.txtSubCompDBInstanceName.Location = New System.Drawing.Point(309, 15)
        Me.txtSubCompDBInstanceName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtSubCompDBInstanceName.Name = "txtSubCompDBInstanceName"
        Me.txtSubCompDBInstanceName.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.txtSubCompDBInstanceName.Properties.Appearance.Options.UseFont = True
        Me.txtSubCompDBInstanceName.Properties.ReadOnly = True
        Me.txtSubCompDBInstanceName.Size = New System.Drawing.Size(245, 28)
        Me.txtSubCompDBInstanceName.TabIndex = 24
        '
        'chkSubCompDBIntegratedSecurity
        '
        Me.chkSubCompDBIntegratedSecurity.EditValue = "N"
        Me.chkSubCompDBIntegratedSecurity.Location = New System.Drawing.Point(309, 162)
        Me.chkSubCompDBIntegratedSecurity.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkSubCompDBIntegratedSecurity.Name = "chkSubCompDBIntegratedSecurity"
        Me.chkSubCompDBIntegratedSecurity.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.chkSubCompDBIntegratedSecurity.Properties.Appearance.Options.UseFont = True
        Me.chkSubCompDBIntegratedSecurity.Properties.Caption = "Integrated Security"
        Me.chkSubCompDBIntegratedSecurity.Properties.ReadOnly = True
        Me.chkSubCompDBIntegratedSecurity.Properties.ValueChecked = "Y"
        Me.chkSubCompDBIntegratedSecurity.Properties.ValueUnchecked = "N"
        Me.chkSubCompDBIntegratedSecurity.Size = New System.Drawing.Size(245, 25)
        Me.chkSubCompDBIntegratedSecurity.TabIndex = 27
        '
        'txtSubCompDBPassword
        '
        Me.txtSubCompDBPassword.EditValue = ""
        Me.txtSubCompDBPassword.Location = New System.Drawing.Point(309, 113)
        Me.txtSubCompDBPassword.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtSubCompDBPassword.Name = "txtSubCompDBPassword"
        Me.txtSubCompDBPassword.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.txtSubCompDBPassword.Properties.Appearance.Options.UseFont = True
        Me.txtSubCompDBPassword.Properties.ReadOnly = True
        Me.txtSubCompDBPassword.Properties.UseSystemPasswordChar = True
        Me.txtSubCompDBPassword.Size = New System.Drawing.Size(245, 28)
        Me.txtSubCompDBPassword.TabIndex = 26
        '
        'txtSubCompDBUserName
        '
        Me.txtSubCompDBUserName.EditValue = ""
        Me.txtSubCompDBUserName.Location = New System.Drawing.Point(309, 64)
        Me.txtSubCompDBUserName.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtSubCompDBUserName.Name = "txtSubCompDBUserName"
        Me.txtSubCompDBUserName.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.txtSubCompDBUserName.Properties.Appearance.Options.UseFont = True
        Me.txtSubCompDBUserName.Properties.ReadOnly = True
        Me.txtSubCompDBUserName.Size = New System.Drawing.Size(245, 28)
        Me.txtSubCompDBUserName.TabIndex = 25
        '
        'LabelControl6
        '
        Me.LabelControl6.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl6.Appearance.Options.UseFont = True
        Me.LabelControl6.Location = New System.Drawing.Point(109, 212)
        Me.LabelControl6.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl6.Name = "LabelControl6"
        Me.LabelControl6.Size = New System.Drawing.Size(145, 21)
        Me.LabelControl6.TabIndex = 33
        Me.LabelControl6.Text = "DynaMod Database"
        '
        'LabelControl8
        '
        Me.LabelControl8.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl8.Appearance.Options.UseFont = True
        Me.LabelControl8.Location = New System.Drawing.Point(109, 117)
        Me.LabelControl8.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl8.Name = "LabelControl8"
        Me.LabelControl8.Size = New System.Drawing.Size(147, 21)
        Me.LabelControl8.TabIndex = 32
        Me.LabelControl8.Text = "Database Password"
        '
        'LabelControl9
        '
        Me.LabelControl9.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl9.Appearance.Options.UseFont = True
        Me.LabelControl9.Location = New System.Drawing.Point(109, 68)
        Me.LabelControl9.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl9.Name = "LabelControl9"
        Me.LabelControl9.Size = New System.Drawing.Size(158, 21)
        Me.LabelControl9.TabIndex = 31
        Me.LabelControl9.Text = "Database User Name"
        '
        'LabelControl10
        '
        Me.LabelControl10.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.LabelControl10.Appearance.Options.UseFont = True
        Me.LabelControl10.Location = New System.Drawing.Point(109, 19)
        Me.LabelControl10.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl10.Name = "LabelControl10"
        Me.LabelControl10.Size = New System.Drawing.Size(188, 21)
        Me.LabelControl10.TabIndex = 30
        Me.LabelControl10.Text = "Database Instance Name"
        '
        'wpAdditionalStockSetting
        '
        Me.wpAdditionalStockSetting.Controls.Add(Me.xtcAdditionalSettings)
        Me.wpAdditionalStockSetting.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.wpAdditionalStockSetting.Name = "wpAdditionalStockSetting"
        Me.wpAdditionalStockSetting.Size = New System.Drawing.Size(663, 395)
        Me.wpAdditionalStockSetting.Text = "Step 3 of 5: Additional Stock Settings"
        '
        'xtcAdditionalSettings
        '
        Me.xtcAdditionalSettings.Dock = System.Windows.Forms.DockStyle.Fill
        Me.xtcAdditionalSettings.Location = New System.Drawing.Point(0, 0)
        Me.xtcAdditionalSettings.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.xtcAdditionalSettings.Name = "xtcAdditionalSettings"
        Me.xtcAdditionalSettings.SelectedTabPage = Me.xtpSettingsStockInfo
        Me.xtcAdditionalSettings.Size = New System.Drawing.Size(663, 395)
        Me.xtcAdditionalSettings.TabIndex = 0
        Me.xtcAdditionalSettings.TabPages.AddRange(New DevExpress.XtraTab.XtraTabPage() {Me.xtpSettingsStockInfo})
        '
        'xtpSettingsStockInfo
        '
        Me.xtpSettingsStockInfo.Controls.Add(Me.gcStockInformation)
        Me.xtpSettingsStockInfo.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.xtpSettingsStockInfo.Name = "xtpSettingsStockInfo"
        Me.xtpSettingsStockInfo.Size = New System.Drawing.Size(661, 365)
        Me.xtpSettingsStockInfo.Text = "Stock Sync Settings"
        '
        'gcStockInformation
        '
        Me.gcStockInformation.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockUDGroup3)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockUDGroup2)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockUDGroup1)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockSize)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockColor)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockCategory)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockGroup)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockBrand)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockCostingMethod)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfNewStockCostingMethod)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockNotes)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockReferenceCost)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfNewStockReferenceCost)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockISBN)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockExtraRemark)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockCommissionSetting)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockIsActive)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockReorderLevel)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeGLDistribution)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockAlertLevel)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockPrice5)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockPrice4)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockPrice3)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockPrice2)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockPrice1)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfChangeStockCost)
        Me.gcStockInformation.Controls.Add(Me.LabelControl12)
        Me.gcStockInformation.Controls.Add(Me.LabelControl11)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfNewStockPrice5)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfNewStockPrice4)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfNewStockPrice3)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfNewStockPrice2)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfNewStockPrice1)
        Me.gcStockInformation.Controls.Add(Me.chkCopyIfNewStockCost)
        Me.gcStockInformation.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gcStockInformation.Location = New System.Drawing.Point(0, 0)
        Me.gcStockInformation.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.gcStockInformation.Name = "gcStockInformation"
        Me.gcStockInformation.Size = New System.Drawing.Size(661, 365)
        Me.gcStockInformation.TabIndex = 128
        Me.gcStockInformation.Text = "Stock Information"
        '
        'chkCopyIfChangeStockUDGroup3
        '
        Me.chkCopyIfChangeStockUDGroup3.Location = New System.Drawing.Point(484, 302)
        Me.chkCopyIfChangeStockUDGroup3.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockUDGroup3.Name = "chkCopyIfChangeStockUDGroup3"
        Me.chkCopyIfChangeStockUDGroup3.Properties.Caption = "Stock UD Group 3"
        Me.chkCopyIfChangeStockUDGroup3.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockUDGroup3.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockUDGroup3.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockUDGroup3.TabIndex = 31
        '
        'chkCopyIfChangeStockUDGroup2
        '
        Me.chkCopyIfChangeStockUDGroup2.Location = New System.Drawing.Point(484, 271)
        Me.chkCopyIfChangeStockUDGroup2.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockUDGroup2.Name = "chkCopyIfChangeStockUDGroup2"
        Me.chkCopyIfChangeStockUDGroup2.Properties.Caption = "Stock UD Group 2"
        Me.chkCopyIfChangeStockUDGroup2.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockUDGroup2.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockUDGroup2.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockUDGroup2.TabIndex = 30
        '
        'chkCopyIfChangeStockUDGroup1
        '
        Me.chkCopyIfChangeStockUDGroup1.Location = New System.Drawing.Point(484, 240)
        Me.chkCopyIfChangeStockUDGroup1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockUDGroup1.Name = "chkCopyIfChangeStockUDGroup1"
        Me.chkCopyIfChangeStockUDGroup1.Properties.Caption = "Stock UD Group 1"
        Me.chkCopyIfChangeStockUDGroup1.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockUDGroup1.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockUDGroup1.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockUDGroup1.TabIndex = 29
        '
        'chkCopyIfChangeStockSize
        '
        Me.chkCopyIfChangeStockSize.Location = New System.Drawing.Point(484, 209)
        Me.chkCopyIfChangeStockSize.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockSize.Name = "chkCopyIfChangeStockSize"
        Me.chkCopyIfChangeStockSize.Properties.Caption = "Stock Size"
        Me.chkCopyIfChangeStockSize.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockSize.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockSize.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockSize.TabIndex = 28
        '
        'chkCopyIfChangeStockColor
        '
        Me.chkCopyIfChangeStockColor.Location = New System.Drawing.Point(484, 177)
        Me.chkCopyIfChangeStockColor.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockColor.Name = "chkCopyIfChangeStockColor"
        Me.chkCopyIfChangeStockColor.Properties.Caption = "Stock Color"
        Me.chkCopyIfChangeStockColor.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockColor.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockColor.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockColor.TabIndex = 27
        '
        'chkCopyIfChangeStockCategory
        '
        Me.chkCopyIfChangeStockCategory.Location = New System.Drawing.Point(484, 146)
        Me.chkCopyIfChangeStockCategory.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockCategory.Name = "chkCopyIfChangeStockCategory"
        Me.chkCopyIfChangeStockCategory.Properties.Caption = "Stock Category"
        Me.chkCopyIfChangeStockCategory.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockCategory.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockCategory.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockCategory.TabIndex = 26
        '
        'chkCopyIfChangeStockGroup
        '
        Me.chkCopyIfChangeStockGroup.Location = New System.Drawing.Point(484, 116)
        Me.chkCopyIfChangeStockGroup.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockGroup.Name = "chkCopyIfChangeStockGroup"
        Me.chkCopyIfChangeStockGroup.Properties.Caption = "Stock Group"
        Me.chkCopyIfChangeStockGroup.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockGroup.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockGroup.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockGroup.TabIndex = 25
        '
        'chkCopyIfChangeStockBrand
        '
        Me.chkCopyIfChangeStockBrand.Location = New System.Drawing.Point(484, 84)
        Me.chkCopyIfChangeStockBrand.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockBrand.Name = "chkCopyIfChangeStockBrand"
        Me.chkCopyIfChangeStockBrand.Properties.Caption = "Stock Brand"
        Me.chkCopyIfChangeStockBrand.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockBrand.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockBrand.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockBrand.TabIndex = 24
        '
        'chkCopyIfChangeStockCostingMethod
        '
        Me.chkCopyIfChangeStockCostingMethod.Location = New System.Drawing.Point(194, 143)
        Me.chkCopyIfChangeStockCostingMethod.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockCostingMethod.Name = "chkCopyIfChangeStockCostingMethod"
        Me.chkCopyIfChangeStockCostingMethod.Properties.Caption = "Costing Method"
        Me.chkCopyIfChangeStockCostingMethod.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockCostingMethod.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockCostingMethod.Size = New System.Drawing.Size(120, 20)
        Me.chkCopyIfChangeStockCostingMethod.TabIndex = 10
        '
        'chkCopyIfNewStockCostingMethod
        '
        Me.chkCopyIfNewStockCostingMethod.Location = New System.Drawing.Point(14, 143)
        Me.chkCopyIfNewStockCostingMethod.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfNewStockCostingMethod.Name = "chkCopyIfNewStockCostingMethod"
        Me.chkCopyIfNewStockCostingMethod.Properties.Caption = "Costing Method"
        Me.chkCopyIfNewStockCostingMethod.Properties.ValueChecked = "Y"
        Me.chkCopyIfNewStockCostingMethod.Properties.ValueUnchecked = "N"
        Me.chkCopyIfNewStockCostingMethod.Size = New System.Drawing.Size(128, 20)
        Me.chkCopyIfNewStockCostingMethod.TabIndex = 2
        '
        'chkCopyIfChangeStockNotes
        '
        Me.chkCopyIfChangeStockNotes.Location = New System.Drawing.Point(330, 302)
        Me.chkCopyIfChangeStockNotes.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockNotes.Name = "chkCopyIfChangeStockNotes"
        Me.chkCopyIfChangeStockNotes.Properties.Caption = "Stock Notes"
        Me.chkCopyIfChangeStockNotes.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockNotes.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockNotes.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockNotes.TabIndex = 23
        '
        'chkCopyIfChangeStockReferenceCost
        '
        Me.chkCopyIfChangeStockReferenceCost.Location = New System.Drawing.Point(194, 114)
        Me.chkCopyIfChangeStockReferenceCost.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockReferenceCost.Name = "chkCopyIfChangeStockReferenceCost"
        Me.chkCopyIfChangeStockReferenceCost.Properties.Caption = "Reference Cost"
        Me.chkCopyIfChangeStockReferenceCost.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockReferenceCost.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockReferenceCost.Size = New System.Drawing.Size(120, 20)
        Me.chkCopyIfChangeStockReferenceCost.TabIndex = 9
        '
        'chkCopyIfNewStockReferenceCost
        '
        Me.chkCopyIfNewStockReferenceCost.Location = New System.Drawing.Point(14, 114)
        Me.chkCopyIfNewStockReferenceCost.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfNewStockReferenceCost.Name = "chkCopyIfNewStockReferenceCost"
        Me.chkCopyIfNewStockReferenceCost.Properties.Caption = "Reference Cost"
        Me.chkCopyIfNewStockReferenceCost.Properties.ValueChecked = "Y"
        Me.chkCopyIfNewStockReferenceCost.Properties.ValueUnchecked = "N"
        Me.chkCopyIfNewStockReferenceCost.Size = New System.Drawing.Size(128, 20)
        Me.chkCopyIfNewStockReferenceCost.TabIndex = 1
        '
        'chkCopyIfChangeStockISBN
        '
        Me.chkCopyIfChangeStockISBN.Location = New System.Drawing.Point(330, 271)
        Me.chkCopyIfChangeStockISBN.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockISBN.Name = "chkCopyIfChangeStockISBN"
        Me.chkCopyIfChangeStockISBN.Properties.Caption = "Stock ISBN"
        Me.chkCopyIfChangeStockISBN.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockISBN.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockISBN.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockISBN.TabIndex = 22
        '
        'chkCopyIfChangeStockExtraRemark
        '
        Me.chkCopyIfChangeStockExtraRemark.Location = New System.Drawing.Point(330, 240)
        Me.chkCopyIfChangeStockExtraRemark.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockExtraRemark.Name = "chkCopyIfChangeStockExtraRemark"
        Me.chkCopyIfChangeStockExtraRemark.Properties.Caption = "Extra Remark"
        Me.chkCopyIfChangeStockExtraRemark.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockExtraRemark.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockExtraRemark.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockExtraRemark.TabIndex = 21
        '
        'chkCopyIfChangeStockCommissionSetting
        '
        Me.chkCopyIfChangeStockCommissionSetting.Location = New System.Drawing.Point(330, 209)
        Me.chkCopyIfChangeStockCommissionSetting.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockCommissionSetting.Name = "chkCopyIfChangeStockCommissionSetting"
        Me.chkCopyIfChangeStockCommissionSetting.Properties.Caption = "Commission"
        Me.chkCopyIfChangeStockCommissionSetting.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockCommissionSetting.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockCommissionSetting.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockCommissionSetting.TabIndex = 20
        '
        'chkCopyIfChangeStockIsActive
        '
        Me.chkCopyIfChangeStockIsActive.Location = New System.Drawing.Point(330, 84)
        Me.chkCopyIfChangeStockIsActive.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockIsActive.Name = "chkCopyIfChangeStockIsActive"
        Me.chkCopyIfChangeStockIsActive.Properties.Caption = "Active"
        Me.chkCopyIfChangeStockIsActive.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockIsActive.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockIsActive.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockIsActive.TabIndex = 16
        '
        'chkCopyIfChangeStockReorderLevel
        '
        Me.chkCopyIfChangeStockReorderLevel.Location = New System.Drawing.Point(330, 145)
        Me.chkCopyIfChangeStockReorderLevel.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockReorderLevel.Name = "chkCopyIfChangeStockReorderLevel"
        Me.chkCopyIfChangeStockReorderLevel.Properties.Caption = "Stock Reorder Level"
        Me.chkCopyIfChangeStockReorderLevel.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockReorderLevel.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockReorderLevel.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockReorderLevel.TabIndex = 18
        '
        'chkCopyIfChangeGLDistribution
        '
        Me.chkCopyIfChangeGLDistribution.Location = New System.Drawing.Point(330, 176)
        Me.chkCopyIfChangeGLDistribution.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeGLDistribution.Name = "chkCopyIfChangeGLDistribution"
        Me.chkCopyIfChangeGLDistribution.Properties.Caption = "GL Distribution"
        Me.chkCopyIfChangeGLDistribution.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeGLDistribution.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeGLDistribution.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeGLDistribution.TabIndex = 19
        '
        'chkCopyIfChangeStockAlertLevel
        '
        Me.chkCopyIfChangeStockAlertLevel.Location = New System.Drawing.Point(330, 116)
        Me.chkCopyIfChangeStockAlertLevel.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockAlertLevel.Name = "chkCopyIfChangeStockAlertLevel"
        Me.chkCopyIfChangeStockAlertLevel.Properties.Caption = "Stock Alert Level"
        Me.chkCopyIfChangeStockAlertLevel.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockAlertLevel.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockAlertLevel.Size = New System.Drawing.Size(156, 20)
        Me.chkCopyIfChangeStockAlertLevel.TabIndex = 17
        '
        'chkCopyIfChangeStockPrice5
        '
        Me.chkCopyIfChangeStockPrice5.Location = New System.Drawing.Point(194, 302)
        Me.chkCopyIfChangeStockPrice5.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockPrice5.Name = "chkCopyIfChangeStockPrice5"
        Me.chkCopyIfChangeStockPrice5.Properties.Caption = "Price 5"
        Me.chkCopyIfChangeStockPrice5.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockPrice5.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockPrice5.Size = New System.Drawing.Size(87, 20)
        Me.chkCopyIfChangeStockPrice5.TabIndex = 15
        '
        'chkCopyIfChangeStockPrice4
        '
        Me.chkCopyIfChangeStockPrice4.Location = New System.Drawing.Point(194, 270)
        Me.chkCopyIfChangeStockPrice4.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockPrice4.Name = "chkCopyIfChangeStockPrice4"
        Me.chkCopyIfChangeStockPrice4.Properties.Caption = "Price 4"
        Me.chkCopyIfChangeStockPrice4.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockPrice4.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockPrice4.Size = New System.Drawing.Size(87, 20)
        Me.chkCopyIfChangeStockPrice4.TabIndex = 14
        '
        'chkCopyIfChangeStockPrice3
        '
        Me.chkCopyIfChangeStockPrice3.Location = New System.Drawing.Point(194, 238)
        Me.chkCopyIfChangeStockPrice3.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockPrice3.Name = "chkCopyIfChangeStockPrice3"
        Me.chkCopyIfChangeStockPrice3.Properties.Caption = "Price 3"
        Me.chkCopyIfChangeStockPrice3.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockPrice3.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockPrice3.Size = New System.Drawing.Size(87, 20)
        Me.chkCopyIfChangeStockPrice3.TabIndex = 13
        '
        'chkCopyIfChangeStockPrice2
        '
        Me.chkCopyIfChangeStockPrice2.Location = New System.Drawing.Point(194, 206)
        Me.chkCopyIfChangeStockPrice2.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockPrice2.Name = "chkCopyIfChangeStockPrice2"
        Me.chkCopyIfChangeStockPrice2.Properties.Caption = "Price 2"
        Me.chkCopyIfChangeStockPrice2.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockPrice2.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockPrice2.Size = New System.Drawing.Size(87, 20)
        Me.chkCopyIfChangeStockPrice2.TabIndex = 12
        '
        'chkCopyIfChangeStockPrice1
        '
        Me.chkCopyIfChangeStockPrice1.Location = New System.Drawing.Point(194, 174)
        Me.chkCopyIfChangeStockPrice1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockPrice1.Name = "chkCopyIfChangeStockPrice1"
        Me.chkCopyIfChangeStockPrice1.Properties.Caption = "Price 1"
        Me.chkCopyIfChangeStockPrice1.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockPrice1.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockPrice1.Size = New System.Drawing.Size(87, 20)
        Me.chkCopyIfChangeStockPrice1.TabIndex = 11
        '
        'chkCopyIfChangeStockCost
        '
        Me.chkCopyIfChangeStockCost.Location = New System.Drawing.Point(194, 84)
        Me.chkCopyIfChangeStockCost.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfChangeStockCost.Name = "chkCopyIfChangeStockCost"
        Me.chkCopyIfChangeStockCost.Properties.Caption = "System Cost"
        Me.chkCopyIfChangeStockCost.Properties.ValueChecked = "Y"
        Me.chkCopyIfChangeStockCost.Properties.ValueUnchecked = "N"
        Me.chkCopyIfChangeStockCost.Size = New System.Drawing.Size(104, 20)
        Me.chkCopyIfChangeStockCost.TabIndex = 8
        '
        'LabelControl12
        '
        Me.LabelControl12.Appearance.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Bold)
        Me.LabelControl12.Appearance.Options.UseFont = True
        Me.LabelControl12.Location = New System.Drawing.Point(194, 31)
        Me.LabelControl12.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl12.Name = "LabelControl12"
        Me.LabelControl12.Size = New System.Drawing.Size(148, 22)
        Me.LabelControl12.TabIndex = 7
        Me.LabelControl12.Text = "Copy If Changes"
        '
        'LabelControl11
        '
        Me.LabelControl11.Appearance.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Bold)
        Me.LabelControl11.Appearance.Options.UseFont = True
        Me.LabelControl11.Location = New System.Drawing.Point(14, 31)
        Me.LabelControl11.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl11.Name = "LabelControl11"
        Me.LabelControl11.Size = New System.Drawing.Size(111, 22)
        Me.LabelControl11.TabIndex = 6
        Me.LabelControl11.Text = "Copy If New"
        '
        'chkCopyIfNewStockPrice5
        '
        Me.chkCopyIfNewStockPrice5.Location = New System.Drawing.Point(14, 302)
        Me.chkCopyIfNewStockPrice5.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfNewStockPrice5.Name = "chkCopyIfNewStockPrice5"
        Me.chkCopyIfNewStockPrice5.Properties.Caption = "Price 5"
        Me.chkCopyIfNewStockPrice5.Properties.ValueChecked = "Y"
        Me.chkCopyIfNewStockPrice5.Properties.ValueUnchecked = "N"
        Me.chkCopyIfNewStockPrice5.Size = New System.Drawing.Size(87, 20)
        Me.chkCopyIfNewStockPrice5.TabIndex = 7
        '
        'chkCopyIfNewStockPrice4
        '
        Me.chkCopyIfNewStockPrice4.Location = New System.Drawing.Point(14, 270)
        Me.chkCopyIfNewStockPrice4.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfNewStockPrice4.Name = "chkCopyIfNewStockPrice4"
        Me.chkCopyIfNewStockPrice4.Properties.Caption = "Price 4"
        Me.chkCopyIfNewStockPrice4.Properties.ValueChecked = "Y"
        Me.chkCopyIfNewStockPrice4.Properties.ValueUnchecked = "N"
        Me.chkCopyIfNewStockPrice4.Size = New System.Drawing.Size(87, 20)
        Me.chkCopyIfNewStockPrice4.TabIndex = 6
        '
        'chkCopyIfNewStockPrice3
        '
        Me.chkCopyIfNewStockPrice3.Location = New System.Drawing.Point(14, 238)
        Me.chkCopyIfNewStockPrice3.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfNewStockPrice3.Name = "chkCopyIfNewStockPrice3"
        Me.chkCopyIfNewStockPrice3.Properties.Caption = "Price 3"
        Me.chkCopyIfNewStockPrice3.Properties.ValueChecked = "Y"
        Me.chkCopyIfNewStockPrice3.Properties.ValueUnchecked = "N"
        Me.chkCopyIfNewStockPrice3.Size = New System.Drawing.Size(87, 20)
        Me.chkCopyIfNewStockPrice3.TabIndex = 5
        '
        'chkCopyIfNewStockPrice2
        '
        Me.chkCopyIfNewStockPrice2.Location = New System.Drawing.Point(14, 206)
        Me.chkCopyIfNewStockPrice2.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfNewStockPrice2.Name = "chkCopyIfNewStockPrice2"
        Me.chkCopyIfNewStockPrice2.Properties.Caption = "Price 2"
        Me.chkCopyIfNewStockPrice2.Properties.ValueChecked = "Y"
        Me.chkCopyIfNewStockPrice2.Properties.ValueUnchecked = "N"
        Me.chkCopyIfNewStockPrice2.Size = New System.Drawing.Size(87, 20)
        Me.chkCopyIfNewStockPrice2.TabIndex = 4
        '
        'chkCopyIfNewStockPrice1
        '
        Me.chkCopyIfNewStockPrice1.Location = New System.Drawing.Point(14, 174)
        Me.chkCopyIfNewStockPrice1.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfNewStockPrice1.Name = "chkCopyIfNewStockPrice1"
        Me.chkCopyIfNewStockPrice1.Properties.Caption = "Price 1"
        Me.chkCopyIfNewStockPrice1.Properties.ValueChecked = "Y"
        Me.chkCopyIfNewStockPrice1.Properties.ValueUnchecked = "N"
        Me.chkCopyIfNewStockPrice1.Size = New System.Drawing.Size(87, 20)
        Me.chkCopyIfNewStockPrice1.TabIndex = 3
        '
        'chkCopyIfNewStockCost
        '
        Me.chkCopyIfNewStockCost.Location = New System.Drawing.Point(14, 84)
        Me.chkCopyIfNewStockCost.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.chkCopyIfNewStockCost.Name = "chkCopyIfNewStockCost"
        Me.chkCopyIfNewStockCost.Properties.Caption = "System Cost"
        Me.chkCopyIfNewStockCost.Properties.ValueChecked = "Y"
        Me.chkCopyIfNewStockCost.Properties.ValueUnchecked = "N"
        Me.chkCopyIfNewStockCost.Size = New System.Drawing.Size(128, 20)
        Me.chkCopyIfNewStockCost.TabIndex = 0
        '
        'wpRegisterClientSocket
        '
        Me.wpRegisterClientSocket.Controls.Add(Me.btnRetrieveCompanyFromSubsidiaryCompanyServer)
        Me.wpRegisterClientSocket.Controls.Add(Me.LabelControl13)
        Me.wpRegisterClientSocket.Controls.Add(Me.cboSubCompDBAcCompanyID)
        Me.wpRegisterClientSocket.Controls.Add(Me.btnRetrieveCompanyFromParentServer)
        Me.wpRegisterClientSocket.Controls.Add(Me.btnSaveStep3Setting)
        Me.wpRegisterClientSocket.Controls.Add(Me.LabelControl22)
        Me.wpRegisterClientSocket.Controls.Add(Me.LabelControl19)
        Me.wpRegisterClientSocket.Controls.Add(Me.cboParentDBAcCompanyID)
        Me.wpRegisterClientSocket.Controls.Add(Me.txtAcClientSocketSubCompID)
        Me.wpRegisterClientSocket.DescriptionText = "You will need to complete Step 1, 2 and 3 then only able to continue with this st" &
    "ep."
        Me.wpRegisterClientSocket.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.wpRegisterClientSocket.Name = "wpRegisterClientSocket"
        Me.wpRegisterClientSocket.Size = New System.Drawing.Size(663, 395)
        Me.wpRegisterClientSocket.Text = "Step 5 of 5: Register Client Socket"
        '
        'btnRetrieveCompanyFromSubsidiaryCompanyServer
        '
        Me.btnRetrieveCompanyFromSubsidiaryCompanyServer.ImageOptions.Image = CType(resources.GetObject("btnRetrieveCompanyFromSubsidiaryCompanyServer.ImageOptions.Image"), System.Drawing.Image)
        Me.btnRetrieveCompanyFromSubsidiaryCompanyServer.Location = New System.Drawing.Point(181, 191)
        Me.btnRetrieveCompanyFromSubsidiaryCompanyServer.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnRetrieveCompanyFromSubsidiaryCompanyServer.Name = "btnRetrieveCompanyFromSubsidiaryCompanyServer"
        Me.btnRetrieveCompanyFromSubsidiaryCompanyServer.Size = New System.Drawing.Size(476, 57)
        Me.btnRetrieveCompanyFromSubsidiaryCompanyServer.TabIndex = 119
        Me.btnRetrieveCompanyFromSubsidiaryCompanyServer.Text = "Retrieve Company from Subsidiary Company DynaMod"
        Me.btnRetrieveCompanyFromSubsidiaryCompanyServer.ToolTip = "Press to retrieve the list of location from connected i-Center"
        Me.btnRetrieveCompanyFromSubsidiaryCompanyServer.ToolTipIconType = DevExpress.Utils.ToolTipIconType.Information
        Me.btnRetrieveCompanyFromSubsidiaryCompanyServer.ToolTipTitle = "Retrieve Location from i-Center"
        '
        'LabelControl13
        '
        Me.LabelControl13.Location = New System.Drawing.Point(26, 270)
        Me.LabelControl13.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl13.Name = "LabelControl13"
        Me.LabelControl13.Size = New System.Drawing.Size(132, 16)
        Me.LabelControl13.TabIndex = 124
        Me.LabelControl13.Text = "Subsidiary Company ID"
        '
        'cboSubCompDBAcCompanyID
        '
        Me.cboSubCompDBAcCompanyID.Location = New System.Drawing.Point(181, 266)
        Me.cboSubCompDBAcCompanyID.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cboSubCompDBAcCompanyID.Name = "cboSubCompDBAcCompanyID"
        Me.cboSubCompDBAcCompanyID.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cboSubCompDBAcCompanyID.Properties.Columns.AddRange(New DevExpress.XtraEditors.Controls.LookUpColumnInfo() {New DevExpress.XtraEditors.Controls.LookUpColumnInfo("AcCompanyID", "Company ID", 23, DevExpress.Utils.FormatType.None, "", True, DevExpress.Utils.HorzAlignment.Default, DevExpress.Data.ColumnSortOrder.None, DevExpress.Utils.DefaultBoolean.[Default]), New DevExpress.XtraEditors.Controls.LookUpColumnInfo("AcCompanyName", "Company Name", 23, DevExpress.Utils.FormatType.None, "", True, DevExpress.Utils.HorzAlignment.Default, DevExpress.Data.ColumnSortOrder.None, DevExpress.Utils.DefaultBoolean.[Default])})
        Me.cboSubCompDBAcCompanyID.Properties.DisplayMember = "AcCompanyID"
        Me.cboSubCompDBAcCompanyID.Properties.KeyMember = "AcCompanyID"
        Me.cboSubCompDBAcCompanyID.Properties.NullText = "[Please choose a Company ID]"
        Me.cboSubCompDBAcCompanyID.Properties.ValueMember = "AcCompanyID"
        Me.cboSubCompDBAcCompanyID.Size = New System.Drawing.Size(476, 22)
        Me.cboSubCompDBAcCompanyID.TabIndex = 120
        Me.cboSubCompDBAcCompanyID.ToolTip = "Your data will syhcronize with the selected company."
        Me.cboSubCompDBAcCompanyID.ToolTipIconType = DevExpress.Utils.ToolTipIconType.Information
        Me.cboSubCompDBAcCompanyID.ToolTipTitle = "Company ID (In Headquarter DynaMod)"
        '
        'btnRetrieveCompanyFromParentServer
        '
        Me.btnRetrieveCompanyFromParentServer.ImageOptions.Image = CType(resources.GetObject("btnRetrieveCompanyFromParentServer.ImageOptions.Image"), System.Drawing.Image)
        Me.btnRetrieveCompanyFromParentServer.Location = New System.Drawing.Point(181, 71)
        Me.btnRetrieveCompanyFromParentServer.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnRetrieveCompanyFromParentServer.Name = "btnRetrieveCompanyFromParentServer"
        Me.btnRetrieveCompanyFromParentServer.Size = New System.Drawing.Size(476, 57)
        Me.btnRetrieveCompanyFromParentServer.TabIndex = 117
        Me.btnRetrieveCompanyFromParentServer.Text = "Retrieve Company from Parent DynaMod"
        Me.btnRetrieveCompanyFromParentServer.ToolTip = "Press to retrieve the list of location from connected i-Center"
        Me.btnRetrieveCompanyFromParentServer.ToolTipIconType = DevExpress.Utils.ToolTipIconType.Information
        Me.btnRetrieveCompanyFromParentServer.ToolTipTitle = "Retrieve Location from i-Center"
        '
        'btnSaveStep3Setting
        '
        Me.btnSaveStep3Setting.ImageOptions.Image = CType(resources.GetObject("btnSaveStep3Setting.ImageOptions.Image"), System.Drawing.Image)
        Me.btnSaveStep3Setting.Location = New System.Drawing.Point(181, 310)
        Me.btnSaveStep3Setting.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.btnSaveStep3Setting.Name = "btnSaveStep3Setting"
        Me.btnSaveStep3Setting.Size = New System.Drawing.Size(476, 57)
        Me.btnSaveStep3Setting.TabIndex = 121
        Me.btnSaveStep3Setting.Text = "Register Client Socket to Parent DynaMod"
        Me.btnSaveStep3Setting.ToolTip = "Register client socket to Parent Company to synchronize data between Branch and P" &
    "arent DynaMod"
        Me.btnSaveStep3Setting.ToolTipIconType = DevExpress.Utils.ToolTipIconType.Information
        Me.btnSaveStep3Setting.ToolTipTitle = "Register Client Socket"
        '
        'LabelControl22
        '
        Me.LabelControl22.Location = New System.Drawing.Point(45, 150)
        Me.LabelControl22.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl22.Name = "LabelControl22"
        Me.LabelControl22.Size = New System.Drawing.Size(110, 16)
        Me.LabelControl22.TabIndex = 123
        Me.LabelControl22.Text = "Parent Company ID"
        '
        'LabelControl19
        '
        Me.LabelControl19.Location = New System.Drawing.Point(66, 36)
        Me.LabelControl19.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.LabelControl19.Name = "LabelControl19"
        Me.LabelControl19.Size = New System.Drawing.Size(90, 16)
        Me.LabelControl19.TabIndex = 122
        Me.LabelControl19.Text = "Client Socket ID"
        '
        'cboParentDBAcCompanyID
        '
        Me.cboParentDBAcCompanyID.Location = New System.Drawing.Point(181, 146)
        Me.cboParentDBAcCompanyID.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.cboParentDBAcCompanyID.Name = "cboParentDBAcCompanyID"
        Me.cboParentDBAcCompanyID.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cboParentDBAcCompanyID.Properties.Columns.AddRange(New DevExpress.XtraEditors.Controls.LookUpColumnInfo() {New DevExpress.XtraEditors.Controls.LookUpColumnInfo("AcCompanyID", "Company ID", 23, DevExpress.Utils.FormatType.None, "", True, DevExpress.Utils.HorzAlignment.Default, DevExpress.Data.ColumnSortOrder.None, DevExpress.Utils.DefaultBoolean.[Default]), New DevExpress.XtraEditors.Controls.LookUpColumnInfo("AcCompanyName", "Company Name", 23, DevExpress.Utils.FormatType.None, "", True, DevExpress.Utils.HorzAlignment.Default, DevExpress.Data.ColumnSortOrder.None, DevExpress.Utils.DefaultBoolean.[Default])})
        Me.cboParentDBAcCompanyID.Properties.DisplayMember = "AcCompanyID"
        Me.cboParentDBAcCompanyID.Properties.KeyMember = "AcCompanyID"
        Me.cboParentDBAcCompanyID.Properties.NullText = "[Please choose a Company ID]"
        Me.cboParentDBAcCompanyID.Properties.ValueMember = "AcCompanyID"
        Me.cboParentDBAcCompanyID.Size = New System.Drawing.Size(476, 22)
        Me.cboParentDBAcCompanyID.TabIndex = 118
        Me.cboParentDBAcCompanyID.ToolTip = "Your data will syhcronize with the selected company."
        Me.cboParentDBAcCompanyID.ToolTipIconType = DevExpress.Utils.ToolTipIconType.Information
        Me.cboParentDBAcCompanyID.ToolTipTitle = "Company ID (In Headquarter DynaMod)"
        '
        'txtAcClientSocketSubCompID
        '
        Me.txtAcClientSocketSubCompID.Location = New System.Drawing.Point(181, 32)
        Me.txtAcClientSocketSubCompID.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.txtAcClientSocketSubCompID.Name = "txtAcClientSocketSubCompID"
        Me.txtAcClientSocketSubCompID.Size = New System.Drawing.Size(476, 22)
        Me.txtAcClientSocketSubCompID.TabIndex = 116
        Me.txtAcClientSocketSubCompID.ToolTip = "Client Socket ID to be registered to Parent Company for Data Sync Process."
        Me.txtAcClientSocketSubCompID.ToolTipIconType = DevExpress.Utils.ToolTipIconType.Information
        Me.txtAcClientSocketSubCompID.ToolTipTitle = "Client Socket ID"
        '
        'wpAdditionalCustomerSetting
        '
        Me.wpAdditionalCustomerSetting.Controls.Add(Me.lblCustomizeInsertParam)
        Me.wpAdditionalCustomerSetting.Controls.Add(Me.lblCustomerInsert)
        Me.wpAdditionalCustomerSetting.Controls.Add(Me.lblCustomerSelect)
        Me.wpAdditionalCustomerSetting.Controls.Add(Me.LabelControl16)
        Me.wpAdditionalCustomerSetting.Controls.Add(Me.LabelControl15)
        Me.wpAdditionalCustomerSetting.Controls.Add(Me.lblCustomizeSelectParam)
        Me.wpAdditionalCustomerSetting.Controls.Add(Me.txtCustomizeCustomerInsertScript)
        Me.wpAdditionalCustomerSetting.Controls.Add(Me.txtCustomizeCustomerSelectScript)
        Me.wpAdditionalCustomerSetting.Controls.Add(Me.chkIsEnableCustomizeCustomerInsertScript)
        Me.wpAdditionalCustomerSetting.Controls.Add(Me.chkIsEnableCustomizeCustomerSelectScript)
        Me.wpAdditionalCustomerSetting.Name = "wpAdditionalCustomerSetting"
        Me.wpAdditionalCustomerSetting.Size = New System.Drawing.Size(663, 395)
        Me.wpAdditionalCustomerSetting.Text = "Step 4 of 5: Additional Customer Settings"
        '
        'lblCustomizeInsertParam
        '
        Me.lblCustomizeInsertParam.Appearance.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCustomizeInsertParam.Appearance.Options.UseFont = True
        Me.lblCustomizeInsertParam.Location = New System.Drawing.Point(189, 365)
        Me.lblCustomizeInsertParam.Name = "lblCustomizeInsertParam"
        Me.lblCustomizeInsertParam.Size = New System.Drawing.Size(294, 18)
        Me.lblCustomizeInsertParam.TabIndex = 11
        Me.lblCustomizeInsertParam.Text = "Hover to view, click to copy script parameter"
        Me.lblCustomizeInsertParam.ToolTip = resources.GetString("lblCustomizeInsertParam.ToolTip")
        Me.lblCustomizeInsertParam.ToolTipIconType = DevExpress.Utils.ToolTipIconType.Information
        Me.lblCustomizeInsertParam.ToolTipTitle = "Insert Customer Parameter"
        Me.lblCustomizeInsertParam.UseMnemonic = False
        '
        'lblCustomerInsert
        '
        Me.lblCustomerInsert.Appearance.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCustomerInsert.Appearance.ForeColor = System.Drawing.Color.Black
        Me.lblCustomerInsert.Appearance.Options.UseFont = True
        Me.lblCustomerInsert.Appearance.Options.UseForeColor = True
        Me.lblCustomerInsert.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.lblCustomerInsert.Location = New System.Drawing.Point(189, 281)
        Me.lblCustomerInsert.Name = "lblCustomerInsert"
        Me.lblCustomerInsert.Size = New System.Drawing.Size(440, 72)
        Me.lblCustomerInsert.TabIndex = 10
        Me.lblCustomerInsert.Text = "*eg: MyCustomSubCustomerInsert, the custom procudure must include the parameter t" &
    "hat exists in the standard procedure pfSyncIMSAcCustomerAddNewUpdateExists, para" &
    "meter may refer to link below"
        '
        'lblCustomerSelect
        '
        Me.lblCustomerSelect.Appearance.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCustomerSelect.Appearance.ForeColor = System.Drawing.Color.Black
        Me.lblCustomerSelect.Appearance.Options.UseFont = True
        Me.lblCustomerSelect.Appearance.Options.UseForeColor = True
        Me.lblCustomerSelect.AutoSizeMode = DevExpress.XtraEditors.LabelAutoSizeMode.Vertical
        Me.lblCustomerSelect.Location = New System.Drawing.Point(189, 84)
        Me.lblCustomerSelect.Name = "lblCustomerSelect"
        Me.lblCustomerSelect.Size = New System.Drawing.Size(457, 54)
        Me.lblCustomerSelect.TabIndex = 9
        Me.lblCustomerSelect.Text = "*eg: MyCustomSubCustomerSelect, the custom procudure must include the parameter t" &
    "hat exists in the standard procedure pfSyncIMSAcCustomerSelect, parameter may ref" &
    "er to link below"
        '
        'LabelControl16
        '
        Me.LabelControl16.Appearance.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelControl16.Appearance.Options.UseFont = True
        Me.LabelControl16.Location = New System.Drawing.Point(69, 248)
        Me.LabelControl16.Name = "LabelControl16"
        Me.LabelControl16.Size = New System.Drawing.Size(109, 18)
        Me.LabelControl16.TabIndex = 8
        Me.LabelControl16.Text = "Procedure Name"
        '
        'LabelControl15
        '
        Me.LabelControl15.Appearance.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelControl15.Appearance.Options.UseFont = True
        Me.LabelControl15.Location = New System.Drawing.Point(69, 51)
        Me.LabelControl15.Name = "LabelControl15"
        Me.LabelControl15.Size = New System.Drawing.Size(109, 18)
        Me.LabelControl15.TabIndex = 7
        Me.LabelControl15.Text = "Procedure Name"
        '
        'lblCustomizeSelectParam
        '
        Me.lblCustomizeSelectParam.Appearance.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCustomizeSelectParam.Appearance.Options.UseFont = True
        Me.lblCustomizeSelectParam.Location = New System.Drawing.Point(189, 150)
        Me.lblCustomizeSelectParam.Name = "lblCustomizeSelectParam"
        Me.lblCustomizeSelectParam.Size = New System.Drawing.Size(294, 18)
        Me.lblCustomizeSelectParam.TabIndex = 6
        Me.lblCustomizeSelectParam.Text = "Hover to view, click to copy script parameter"
        Me.lblCustomizeSelectParam.ToolTip = "Select Customer Parameter (pfSyncIMSAcCustomerSelect)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "@AcClientSocketID NVARCHAR(40)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "@IsUpdateOnly NVARCHAR(1)" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "@LastSyncDate DATETIME"
        Me.lblCustomizeSelectParam.ToolTipIconType = DevExpress.Utils.ToolTipIconType.Information
        Me.lblCustomizeSelectParam.ToolTipTitle = "Select Customer Parameter"
        Me.lblCustomizeSelectParam.UseMnemonic = False
        '
        'txtCustomizeCustomerInsertScript
        '
        Me.txtCustomizeCustomerInsertScript.Location = New System.Drawing.Point(198, 245)
        Me.txtCustomizeCustomerInsertScript.Name = "txtCustomizeCustomerInsertScript"
        Me.txtCustomizeCustomerInsertScript.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCustomizeCustomerInsertScript.Properties.Appearance.Options.UseFont = True
        Me.txtCustomizeCustomerInsertScript.Size = New System.Drawing.Size(219, 24)
        Me.txtCustomizeCustomerInsertScript.TabIndex = 3
        '
        'txtCustomizeCustomerSelectScript
        '
        Me.txtCustomizeCustomerSelectScript.Location = New System.Drawing.Point(198, 48)
        Me.txtCustomizeCustomerSelectScript.Name = "txtCustomizeCustomerSelectScript"
        Me.txtCustomizeCustomerSelectScript.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCustomizeCustomerSelectScript.Properties.Appearance.Options.UseFont = True
        Me.txtCustomizeCustomerSelectScript.Size = New System.Drawing.Size(219, 24)
        Me.txtCustomizeCustomerSelectScript.TabIndex = 2
        '
        'chkIsEnableCustomizeCustomerInsertScript
        '
        Me.chkIsEnableCustomizeCustomerInsertScript.Location = New System.Drawing.Point(51, 208)
        Me.chkIsEnableCustomizeCustomerInsertScript.Name = "chkIsEnableCustomizeCustomerInsertScript"
        Me.chkIsEnableCustomizeCustomerInsertScript.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkIsEnableCustomizeCustomerInsertScript.Properties.Appearance.Options.UseFont = True
        Me.chkIsEnableCustomizeCustomerInsertScript.Properties.Caption = "Is enable customize customer insert script in subsidiary company"
        Me.chkIsEnableCustomizeCustomerInsertScript.Properties.ValueChecked = "Y"
        Me.chkIsEnableCustomizeCustomerInsertScript.Properties.ValueUnchecked = "N"
        Me.chkIsEnableCustomizeCustomerInsertScript.Size = New System.Drawing.Size(553, 25)
        Me.chkIsEnableCustomizeCustomerInsertScript.TabIndex = 1
        '
        'chkIsEnableCustomizeCustomerSelectScript
        '
        Me.chkIsEnableCustomizeCustomerSelectScript.Location = New System.Drawing.Point(51, 11)
        Me.chkIsEnableCustomizeCustomerSelectScript.Name = "chkIsEnableCustomizeCustomerSelectScript"
        Me.chkIsEnableCustomizeCustomerSelectScript.Properties.Appearance.Font = New System.Drawing.Font("Tahoma", 10.2!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkIsEnableCustomizeCustomerSelectScript.Properties.Appearance.Options.UseFont = True
        Me.chkIsEnableCustomizeCustomerSelectScript.Properties.Caption = "Is enable customize customer select script from Parent Company"
        Me.chkIsEnableCustomizeCustomerSelectScript.Properties.ValueChecked = "Y"
        Me.chkIsEnableCustomizeCustomerSelectScript.Properties.ValueUnchecked = "N"
        Me.chkIsEnableCustomizeCustomerSelectScript.Size = New System.Drawing.Size(567, 25)
        Me.chkIsEnableCustomizeCustomerSelectScript.TabIndex = 0
        '
        'dpm20050SetupWizardSubComp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.ClientSize = New System.Drawing.Size(737, 606)
        Me.Controls.Add(Me.wcMaster)
        Me.IconOptions.Icon = CType(resources.GetObject("dpm20050SetupWizardSubComp.IconOptions.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 5, 3, 5)
        Me.Name = "dpm20050SetupWizardSubComp"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Subsidiary Company Connectivity Setup Wizard"
        CType(Me.wcMaster, System.ComponentModel.ISupportInitialize).EndInit()
        Me.wcMaster.ResumeLayout(False)
        Me.WelcomeWizardPage1.ResumeLayout(False)
        CType(Me.MemoEdit1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.wpParentCompany.ResumeLayout(False)
        Me.wpParentCompany.PerformLayout()
        CType(Me.txtParentDBConnectionString.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtParentDBDatabaseName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtParentDBInstanceName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkParentDBIntegratedSecurity.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtParentDBPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtParentDBUserName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.wpSubCompany.ResumeLayout(False)
        Me.wpSubCompany.PerformLayout()
        CType(Me.txtSubCompDBConnectionString.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSubCompDBDatabaseName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSubCompDBInstanceName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkSubCompDBIntegratedSecurity.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSubCompDBPassword.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtSubCompDBUserName.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.wpAdditionalStockSetting.ResumeLayout(False)
        CType(Me.xtcAdditionalSettings, System.ComponentModel.ISupportInitialize).EndInit()
        Me.xtcAdditionalSettings.ResumeLayout(False)
        Me.xtpSettingsStockInfo.ResumeLayout(False)
        CType(Me.gcStockInformation, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gcStockInformation.ResumeLayout(False)
        Me.gcStockInformation.PerformLayout()
        CType(Me.chkCopyIfChangeStockUDGroup3.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockUDGroup2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockUDGroup1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockSize.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockColor.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockCategory.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockGroup.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockBrand.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockCostingMethod.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockCostingMethod.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockNotes.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockReferenceCost.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockReferenceCost.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockISBN.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockExtraRemark.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockCommissionSetting.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockIsActive.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockReorderLevel.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeGLDistribution.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockAlertLevel.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice5.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice4.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice3.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockCost.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice5.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice4.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice3.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice2.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice1.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockCost.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.wpRegisterClientSocket.ResumeLayout(False)
        Me.wpRegisterClientSocket.PerformLayout()
        CType(Me.cboSubCompDBAcCompanyID.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cboParentDBAcCompanyID.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtAcClientSocketSubCompID.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.wpAdditionalCustomerSetting.ResumeLayout(False)
        Me.wpAdditionalCustomerSetting.PerformLayout()
        CType(Me.txtCustomizeCustomerInsertScript.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtCustomizeCustomerSelectScript.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkIsEnableCustomizeCustomerInsertScript.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkIsEnableCustomizeCustomerSelectScript.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
