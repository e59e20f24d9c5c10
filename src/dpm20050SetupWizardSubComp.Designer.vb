<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class dpm20050SetupWizardSubComp
    Inherits smartScreenBase

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents wcMaster As DevExpress.XtraWizard.WizardControl
    Friend WithEvents WelcomeWizardPage1 As DevExpress.XtraWizard.WelcomeWizardPage
    Friend WithEvents wpParentCompany As DevExpress.XtraWizard.WizardPage
    Friend WithEvents CompletionWizardPage1 As DevExpress.XtraWizard.CompletionWizardPage
    Friend WithEvents MemoEdit1 As DevExpress.XtraEditors.MemoEdit
    Friend WithEvents wpSubCompany As DevExpress.XtraWizard.WizardPage
    Friend WithEvents wpAdditionalStockSetting As DevExpress.XtraWizard.WizardPage
    Friend WithEvents wpRegisterClientSocket As DevExpress.XtraWizard.WizardPage
    Friend WithEvents LabelControl7 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl5 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl3 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl1 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl2 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents btnConfigureParentDB As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnConfigureSubCompDB As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl4 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl6 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl8 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl9 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl10 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents xtcAdditionalSettings As DevExpress.XtraTab.XtraTabControl
    Friend WithEvents xtpSettingsStockInfo As DevExpress.XtraTab.XtraTabPage
    Friend WithEvents gcStockInformation As DevExpress.XtraEditors.GroupControl
    Friend WithEvents chkCopyIfChangeStockExtraRemark As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockCommissionSetting As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockIsActive As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockReorderLevel As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeGLDistribution As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockAlertLevel As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice5 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice4 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice3 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice2 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockPrice1 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockCost As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents LabelControl12 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl11 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents chkCopyIfNewStockPrice5 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfNewStockPrice4 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfNewStockPrice3 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfNewStockPrice2 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfNewStockPrice1 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfNewStockCost As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockISBN As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents btnRetrieveCompanyFromSubsidiaryCompanyServer As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl13 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents cboSubCompDBAcCompanyID As DevExpress.XtraEditors.LookUpEdit
    Friend WithEvents btnRetrieveCompanyFromParentServer As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnSaveStep3Setting As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents LabelControl22 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl19 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents cboParentDBAcCompanyID As DevExpress.XtraEditors.LookUpEdit
    Friend WithEvents txtAcClientSocketSubCompID As DevExpress.XtraEditors.TextEdit
    Friend WithEvents chkCopyIfChangeStockReferenceCost As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfNewStockReferenceCost As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockNotes As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockCostingMethod As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfNewStockCostingMethod As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockUDGroup3 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockUDGroup2 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockUDGroup1 As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockSize As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockColor As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockCategory As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockGroup As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkCopyIfChangeStockBrand As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents wpAdditionalCustomerSetting As DevExpress.XtraWizard.WizardPage
    Friend WithEvents chkIsEnableCustomizeCustomerInsertScript As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents chkIsEnableCustomizeCustomerSelectScript As DevExpress.XtraEditors.CheckEdit
    Friend WithEvents txtCustomizeCustomerInsertScript As DevExpress.XtraEditors.TextEdit
    Friend WithEvents txtCustomizeCustomerSelectScript As DevExpress.XtraEditors.TextEdit
    Friend WithEvents lblCustomizeSelectParam As DevExpress.XtraEditors.HyperlinkLabelControl
    Friend WithEvents lblCustomerSelect As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl16 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents LabelControl15 As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblCustomerInsert As DevExpress.XtraEditors.LabelControl
    Friend WithEvents lblCustomizeInsertParam As DevExpress.XtraEditors.HyperlinkLabelControl

    Public Sub New()
        InitializeComponent()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
