Partial Class dpm20010DatabaseAndTaskSetup
    Inherits ValbeRo.smartScreenBase

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim GridLevelNode1 As DevExpress.XtraGrid.GridLevelNode = New DevExpress.XtraGrid.GridLevelNode()
        Dim EditorButtonImageOptions1 As DevExpress.XtraEditors.Controls.EditorButtonImageOptions = New DevExpress.XtraEditors.Controls.EditorButtonImageOptions()
        Dim SerializableAppearanceObject1 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject2 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject3 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim SerializableAppearanceObject4 As DevExpress.Utils.SerializableAppearanceObject = New DevExpress.Utils.SerializableAppearanceObject()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(dpm20010DatabaseAndTaskSetup))
        Me.gcDBConnection = New DevExpress.XtraEditors.GroupControl()
        Me.grdDBConnection = New DevExpress.XtraGrid.GridControl()
        Me.bsAcDBConnection = New System.Windows.Forms.BindingSource(Me.components)
        Me.dsMaster = New System.Data.DataSet()
        Me.dtAcDBConnection = New System.Data.DataTable()
        Me.DataColumn1 = New System.Data.DataColumn()
        Me.DataColumn2 = New System.Data.DataColumn()
        Me.DataColumn3 = New System.Data.DataColumn()
        Me.DataColumn4 = New System.Data.DataColumn()
        Me.DataColumn5 = New System.Data.DataColumn()
        Me.DataColumn6 = New System.Data.DataColumn()
        Me.DataColumn7 = New System.Data.DataColumn()
        Me.DataColumn28 = New System.Data.DataColumn()
        Me.DataColumn29 = New System.Data.DataColumn()
        Me.DataColumn31 = New System.Data.DataColumn()
        Me.DataColumn32 = New System.Data.DataColumn()
        Me.DataColumn33 = New System.Data.DataColumn()
        Me.DataColumn34 = New System.Data.DataColumn()
        Me.DataColumn35 = New System.Data.DataColumn()
        Me.DataColumn36 = New System.Data.DataColumn()
        Me.DataColumn37 = New System.Data.DataColumn()
        Me.DataColumn38 = New System.Data.DataColumn()
        Me.DataColumn39 = New System.Data.DataColumn()
        Me.DataColumn40 = New System.Data.DataColumn()
        Me.DataColumn41 = New System.Data.DataColumn()
        Me.DataColumn42 = New System.Data.DataColumn()
        Me.DataColumn43 = New System.Data.DataColumn()
        Me.DataColumn44 = New System.Data.DataColumn()
        Me.DataColumn45 = New System.Data.DataColumn()
        Me.DataColumn46 = New System.Data.DataColumn()
        Me.DataColumn47 = New System.Data.DataColumn()
        Me.DataColumn48 = New System.Data.DataColumn()
        Me.DataColumn49 = New System.Data.DataColumn()
        Me.DataColumn50 = New System.Data.DataColumn()
        Me.DataColumn51 = New System.Data.DataColumn()
        Me.DataColumn52 = New System.Data.DataColumn()
        Me.DataColumn53 = New System.Data.DataColumn()
        Me.DataColumn54 = New System.Data.DataColumn()
        Me.DataColumn55 = New System.Data.DataColumn()
        Me.DataColumn56 = New System.Data.DataColumn()
        Me.DataColumn57 = New System.Data.DataColumn()
        Me.DataColumn58 = New System.Data.DataColumn()
        Me.DataColumn59 = New System.Data.DataColumn()
        Me.DataColumn60 = New System.Data.DataColumn()
        Me.DataColumn61 = New System.Data.DataColumn()
        Me.DataColumn62 = New System.Data.DataColumn()
        Me.DataColumn63 = New System.Data.DataColumn()
        Me.DataColumn64 = New System.Data.DataColumn()
        Me.DataColumn65 = New System.Data.DataColumn()
        Me.DataColumn66 = New System.Data.DataColumn()
        Me.DataColumn67 = New System.Data.DataColumn()
        Me.DataColumn68 = New System.Data.DataColumn()
        Me.DataColumn69 = New System.Data.DataColumn()
        Me.DataColumn70 = New System.Data.DataColumn()
        Me.DataColumn71 = New System.Data.DataColumn()
        Me.DataColumn72 = New System.Data.DataColumn()
        Me.DataColumn73 = New System.Data.DataColumn()
        Me.DataColumn74 = New System.Data.DataColumn()
        Me.dtAcTask = New System.Data.DataTable()
        Me.DataColumn8 = New System.Data.DataColumn()
        Me.DataColumn9 = New System.Data.DataColumn()
        Me.DataColumn10 = New System.Data.DataColumn()
        Me.DataColumn11 = New System.Data.DataColumn()
        Me.DataColumn12 = New System.Data.DataColumn()
        Me.DataColumn13 = New System.Data.DataColumn()
        Me.DataColumn14 = New System.Data.DataColumn()
        Me.DataColumn15 = New System.Data.DataColumn()
        Me.DataColumn16 = New System.Data.DataColumn()
        Me.DataColumn17 = New System.Data.DataColumn()
        Me.DataColumn18 = New System.Data.DataColumn()
        Me.DataColumn19 = New System.Data.DataColumn()
        Me.DataColumn20 = New System.Data.DataColumn()
        Me.DataColumn21 = New System.Data.DataColumn()
        Me.DataColumn22 = New System.Data.DataColumn()
        Me.DataColumn30 = New System.Data.DataColumn()
        Me.dtAcTaskFixTime = New System.Data.DataTable()
        Me.DataColumn23 = New System.Data.DataColumn()
        Me.DataColumn24 = New System.Data.DataColumn()
        Me.DataColumn25 = New System.Data.DataColumn()
        Me.DataColumn26 = New System.Data.DataColumn()
        Me.DataColumn27 = New System.Data.DataColumn()
        Me.gvDBConnection = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.colAcDBConnectionID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colAcDBConnectionName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colIsActive = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkIsActive = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colDBInstanceName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colDBUserName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colDBPassword = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colDBIsIntegratedSecurity = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkDBIsIntegratedSecurity = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colDBConnectionString = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.ribtnConnectionString = New DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit()
        Me.colDBDatabaseName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colAcClientSocketSubCompID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colBranchAcCompanyID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colParentDBDatabaseName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colParentDBInstanceName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colParentDBIsIntegratedSecurity = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colParentDBUserName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colParentDBPassword = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colParentDBConnectionString = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colCopyIfNewStockCost = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfNewStockCost = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfNewStockReferenceCost = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfNewStockReferenceCost = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfNewStockCostingMethod = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfNewStockCostingMethod = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfNewStockPrice1 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfNewStockPrice1 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfNewStockPrice2 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfNewStockPrice2 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfNewStockPrice3 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfNewStockPrice3 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfNewStockPrice4 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfNewStockPrice4 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfNewStockPrice5 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfNewStockPrice5 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockCost = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockCost = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockReferenceCost = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockReferenceCost = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockCostingMethod = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockCostingMethod = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockPrice1 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockPrice1 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockPrice2 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockPrice2 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockPrice3 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockPrice3 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockPrice4 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockPrice4 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockPrice5 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockPrice5 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockIsActive = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockIsActive = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockAlertLevel = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockAlertLevel = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockReorderLevel = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockReorderLevel = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeGLDistribution = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeGLDistribution = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockCommissionSetting = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockCommissionSetting = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockExtraRemark = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockExtraRemark = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockISBN = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockISBN = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockNotes = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockNotes = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockBrand = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockBrand = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockGroup = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockGroup = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockCategory = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockCategory = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockColor = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockColor = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockSize = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockSize = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockUDGroup1 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockUDGroup1 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockUDGroup2 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockUDGroup2 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockUDGroup3 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockUDGroup3 = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCustomizeCustomerInsertScript = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colCustomizeCustomerSelectScript = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colIsEnableCustomizeCustomerInsertScript = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colIsEnableCustomizeCustomerSelectScript = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.SplitterControl1 = New DevExpress.XtraEditors.SplitterControl()
        Me.pnlBottom = New DevExpress.XtraEditors.PanelControl()
        Me.gcTask = New DevExpress.XtraEditors.GroupControl()
        Me.grdTask = New DevExpress.XtraGrid.GridControl()
        Me.bsAcTask = New System.Windows.Forms.BindingSource(Me.components)
        Me.gvTask = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.colAcDBConnectionID1 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colAcTaskID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colExecuteDaily = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkExecuteDaily = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colExecuteMonday = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkExecuteMonday = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colExecuteTuesday = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkExecuteTuesday = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colExecuteWednesday = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkExecuteWednesday = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colExecuteThursday = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkExecuteThursday = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colExecuteFriday = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkExecuteFriday = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colExecuteSaturday = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkExecuteSaturday = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colExecuteSunday = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkExecuteSunday = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colExecuteTimeOption = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.cboExecuteTimeOption = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.colExecuteRecurringInMinutes = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.txtExecuteRecurringInMinutes = New DevExpress.XtraEditors.Repository.RepositoryItemSpinEdit()
        Me.colIsActiveTask = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkIsActiveTask = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colTaskType = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.cboTaskType = New DevExpress.XtraEditors.Repository.RepositoryItemComboBox()
        Me.colCustomScripts = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.mmCustomScripts = New DevExpress.XtraEditors.Repository.RepositoryItemMemoExEdit()
        Me.colTaskDescription = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkExecuteTimeOption = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.rgExecuteTimeOption = New DevExpress.XtraEditors.Repository.RepositoryItemRadioGroup()
        Me.SplitterControl2 = New DevExpress.XtraEditors.SplitterControl()
        Me.gcTaskFixTime = New DevExpress.XtraEditors.GroupControl()
        Me.grdTaskFixTime = New DevExpress.XtraGrid.GridControl()
        Me.bsAcTaskFixTime = New System.Windows.Forms.BindingSource(Me.components)
        Me.gvTaskFixTime = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.colAcDBConnectionID2 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colAcTaskID1 = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colAcTaskFixTimeID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colFixTime = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.txtFixTime = New DevExpress.XtraEditors.Repository.RepositoryItemTimeEdit()
        Me.colIsActiveFixTime = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkIsActiveFixTime = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.PanelControl1 = New DevExpress.XtraEditors.PanelControl()
        Me.txtNotificationLabel = New DevExpress.XtraEditors.TextEdit()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.btnAddSubsidiaryCompanyConnection = New DevExpress.XtraEditors.SimpleButton()
        Me.btnClose = New DevExpress.XtraEditors.SimpleButton()
        Me.btnSave = New DevExpress.XtraEditors.SimpleButton()
        CType(Me.gcDBConnection, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gcDBConnection.SuspendLayout()
        CType(Me.grdDBConnection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bsAcDBConnection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dsMaster, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtAcDBConnection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtAcTask, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtAcTaskFixTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gvDBConnection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkIsActive, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkDBIsIntegratedSecurity, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ribtnConnectionString, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockCost, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockReferenceCost, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockCostingMethod, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockCost, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockReferenceCost, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockCostingMethod, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockIsActive, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockAlertLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockReorderLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeGLDistribution, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockCommissionSetting, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockExtraRemark, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockISBN, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockNotes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockBrand, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockGroup, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockCategory, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockColor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockUDGroup1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockUDGroup2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockUDGroup3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pnlBottom, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlBottom.SuspendLayout()
        CType(Me.gcTask, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gcTask.SuspendLayout()
        CType(Me.grdTask, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bsAcTask, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gvTask, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkExecuteDaily, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkExecuteMonday, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkExecuteTuesday, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkExecuteWednesday, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkExecuteThursday, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkExecuteFriday, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkExecuteSaturday, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkExecuteSunday, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cboExecuteTimeOption, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtExecuteRecurringInMinutes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkIsActiveTask, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cboTaskType, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.mmCustomScripts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkExecuteTimeOption, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.rgExecuteTimeOption, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gcTaskFixTime, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gcTaskFixTime.SuspendLayout()
        CType(Me.grdTaskFixTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bsAcTaskFixTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gvTaskFixTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtFixTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkIsActiveFixTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelControl1.SuspendLayout()
        CType(Me.txtNotificationLabel.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'gcDBConnection
        '
        Me.gcDBConnection.Controls.Add(Me.grdDBConnection)
        Me.gcDBConnection.Dock = System.Windows.Forms.DockStyle.Top
        Me.gcDBConnection.Location = New System.Drawing.Point(0, 89)
        Me.gcDBConnection.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.gcDBConnection.Name = "gcDBConnection"
        Me.gcDBConnection.Size = New System.Drawing.Size(894, 223)
        Me.gcDBConnection.TabIndex = 0
        Me.gcDBConnection.Text = "Database Connections"
        '
        'grdDBConnection
        '
        Me.grdDBConnection.DataSource = Me.bsAcDBConnection
        Me.grdDBConnection.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdDBConnection.EmbeddedNavigator.Buttons.PrevPage.Visible = False
        Me.grdDBConnection.EmbeddedNavigator.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.grdDBConnection.Location = New System.Drawing.Point(2, 28)
        Me.grdDBConnection.MainView = Me.gvDBConnection
        Me.grdDBConnection.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.grdDBConnection.Name = "grdDBConnection"
        Me.grdDBConnection.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.chkIsActive, Me.chkDBIsIntegratedSecurity, Me.ribtnConnectionString, Me.chkCopyIfNewStockCost, Me.chkCopyIfNewStockReferenceCost, Me.chkCopyIfNewStockCostingMethod, Me.chkCopyIfNewStockPrice1, Me.chkCopyIfNewStockPrice2, Me.chkCopyIfNewStockPrice3, Me.chkCopyIfNewStockPrice4, Me.chkCopyIfNewStockPrice5, Me.chkCopyIfChangeStockCost, Me.chkCopyIfChangeStockReferenceCost, Me.chkCopyIfChangeStockCostingMethod, Me.chkCopyIfChangeStockPrice1, Me.chkCopyIfChangeStockPrice2, Me.chkCopyIfChangeStockPrice3, Me.chkCopyIfChangeStockPrice4, Me.chkCopyIfChangeStockPrice5, Me.chkCopyIfChangeStockIsActive, Me.chkCopyIfChangeStockAlertLevel, Me.chkCopyIfChangeStockReorderLevel, Me.chkCopyIfChangeGLDistribution, Me.chkCopyIfChangeStockCommissionSetting, Me.chkCopyIfChangeStockExtraRemark, Me.chkCopyIfChangeStockISBN, Me.chkCopyIfChangeStockNotes, Me.chkCopyIfChangeStockBrand, Me.chkCopyIfChangeStockGroup, Me.chkCopyIfChangeStockCategory, Me.chkCopyIfChangeStockColor, Me.chkCopyIfChangeStockSize, Me.chkCopyIfChangeStockUDGroup1, Me.chkCopyIfChangeStockUDGroup2, Me.chkCopyIfChangeStockUDGroup3})
        Me.grdDBConnection.Size = New System.Drawing.Size(890, 193)
        Me.grdDBConnection.TabIndex = 0
        Me.grdDBConnection.UseEmbeddedNavigator = True
        Me.grdDBConnection.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gvDBConnection})
        '
        'bsAcDBConnection
        '
        '
        'dsMaster
        '
        Me.dsMaster.DataSetName = "dsMaster"
        Me.dsMaster.Relations.AddRange(New System.Data.DataRelation() {New System.Data.DataRelation("rel_Connection_Task", FTableDBConnection, FTableTask, New String() {"AcDBConnectionID"}, New String() {"AcDBConnectionID"}, False), New System.Data.DataRelation("rel_Task_FixTime", FTableTask, FTableFixTime, New String() {"AcTaskID", "AcDBConnectionID"}, New String() {"AcTaskID", "AcDBConnectionID"}, False)})
        Me.dsMaster.Tables.AddRange(New System.Data.DataTable() {Me.dtAcDBConnection, Me.dtAcTask, Me.dtAcTaskFixTime})
        '
        'dtAcDBConnection
        '
        Me.dtAcDBConnection.Columns.AddRange(New System.Data.DataColumn() {Me.DataColumn1, Me.DataColumn2, Me.DataColumn3, Me.DataColumn4, Me.DataColumn5, Me.DataColumn6, Me.DataColumn7, Me.DataColumn28, Me.DataColumn29, Me.DataColumn31, Me.DataColumn32, Me.DataColumn33, Me.DataColumn34, Me.DataColumn35, Me.DataColumn36, Me.DataColumn37, Me.DataColumn38, Me.DataColumn39, Me.DataColumn40, Me.DataColumn41, Me.DataColumn42, Me.DataColumn43, Me.DataColumn44, Me.DataColumn45, Me.DataColumn46, Me.DataColumn47, Me.DataColumn48, Me.DataColumn49, Me.DataColumn50, Me.DataColumn51, Me.DataColumn52, Me.DataColumn53, Me.DataColumn54, Me.DataColumn55, Me.DataColumn56, Me.DataColumn57, Me.DataColumn58, Me.DataColumn59, Me.DataColumn60, Me.DataColumn61, Me.DataColumn62, Me.DataColumn63, Me.DataColumn64, Me.DataColumn65, Me.DataColumn66, Me.DataColumn67, Me.DataColumn68, Me.DataColumn69, Me.DataColumn70, Me.DataColumn71, Me.DataColumn72, Me.DataColumn73, Me.DataColumn74})
        Me.dtAcDBConnection.Constraints.AddRange(New System.Data.Constraint() {New System.Data.UniqueConstraint("Constraint1", New String() {"AcDBConnectionID"}, True)})
        Me.dtAcDBConnection.PrimaryKey = New System.Data.DataColumn() {Me.DataColumn1}
        Me.dtAcDBConnection.TableName = FTableDBConnection
        '
        'DataColumn1
        '
        Me.DataColumn1.AllowDBNull = False
        Me.DataColumn1.Caption = "ID"
        Me.DataColumn1.ColumnName = "AcDBConnectionID"
        Me.DataColumn1.DefaultValue = "DynaMod"
        Me.DataColumn1.MaxLength = 40
        '
        'DataColumn2
        '
        Me.DataColumn2.Caption = "Name"
        Me.DataColumn2.ColumnName = "AcDBConnectionName"
        Me.DataColumn2.DefaultValue = "DynaMod"
        '
        'DataColumn3
        '
        Me.DataColumn3.Caption = "Active"
        Me.DataColumn3.ColumnName = "IsActive"
        Me.DataColumn3.DefaultValue = "Y"
        '
        'DataColumn4
        '
        Me.DataColumn4.Caption = "Instance Name"
        Me.DataColumn4.ColumnName = "DBInstanceName"
        Me.DataColumn4.DefaultValue = ".\smart"
        '
        'DataColumn5
        '
        Me.DataColumn5.Caption = "User Name"
        Me.DataColumn5.ColumnName = "DBUserName"
        Me.DataColumn5.DefaultValue = "sa"
        '
        'DataColumn6
        '
        Me.DataColumn6.Caption = "Password"
        Me.DataColumn6.ColumnName = "DBPassword"
        Me.DataColumn6.DefaultValue = "<password>"
        '
        'DataColumn7
        '
        Me.DataColumn7.Caption = "Integrated Security"
        Me.DataColumn7.ColumnName = "DBIsIntegratedSecurity"
        Me.DataColumn7.DefaultValue = "N"
        '
        'DataColumn28
        '
        Me.DataColumn28.Caption = "Connection String"
        Me.DataColumn28.ColumnName = "DBConnectionString"
        '
        'DataColumn29
        '
        Me.DataColumn29.Caption = "Database Name"
        Me.DataColumn29.ColumnName = "DBDatabaseName"
        '
        'DataColumn31
        '
        Me.DataColumn31.Caption = "Parent DB Instance Name"
        Me.DataColumn31.ColumnName = "ParentDBInstanceName"
        '
        'DataColumn32
        '
        Me.DataColumn32.Caption = "Parent DB User Name"
        Me.DataColumn32.ColumnName = "ParentDBUserName"
        '
        'DataColumn33
        '
        Me.DataColumn33.Caption = "Parent DB Password"
        Me.DataColumn33.ColumnName = "ParentDBPassword"
        '
        'DataColumn34
        '
        Me.DataColumn34.Caption = "Parent DB Is Integrated Security"
        Me.DataColumn34.ColumnName = "ParentDBIsIntegratedSecurity"
        '
        'DataColumn35
        '
        Me.DataColumn35.Caption = "Parent DB Connection String"
        Me.DataColumn35.ColumnName = "ParentDBConnectionString"
        '
        'DataColumn36
        '
        Me.DataColumn36.Caption = "Parent DB Name"
        Me.DataColumn36.ColumnName = "ParentDBDatabaseName"
        '
        'DataColumn37
        '
        Me.DataColumn37.Caption = "Company ID of Sub Company"
        Me.DataColumn37.ColumnName = "BranchAcCompanyID"
        '
        'DataColumn38
        '
        Me.DataColumn38.Caption = "Client Socket ID of Sub Company"
        Me.DataColumn38.ColumnName = "AcClientSocketSubCompID"
        '
        'DataColumn39
        '
        Me.DataColumn39.Caption = "Copy If New Stock Cost"
        Me.DataColumn39.ColumnName = "CopyIfNewStockCost"
        Me.DataColumn39.DefaultValue = "Y"
        '
        'DataColumn40
        '
        Me.DataColumn40.Caption = "Copy If New Stock Price 1"
        Me.DataColumn40.ColumnName = "CopyIfNewStockPrice1"
        Me.DataColumn40.DefaultValue = "Y"
        '
        'DataColumn41
        '
        Me.DataColumn41.Caption = "Copy If New Stock Price 2"
        Me.DataColumn41.ColumnName = "CopyIfNewStockPrice2"
        Me.DataColumn41.DefaultValue = "Y"
        '
        'DataColumn42
        '
        Me.DataColumn42.Caption = "Copy If New Stock Price 3"
        Me.DataColumn42.ColumnName = "CopyIfNewStockPrice3"
        Me.DataColumn42.DefaultValue = "Y"
        '
        'DataColumn43
        '
        Me.DataColumn43.Caption = "Copy If New Stock Price 4"
        Me.DataColumn43.ColumnName = "CopyIfNewStockPrice4"
        Me.DataColumn43.DefaultValue = "Y"
        '
        'DataColumn44
        '
        Me.DataColumn44.Caption = "Copy If New Stock Price 5"
        Me.DataColumn44.ColumnName = "CopyIfNewStockPrice5"
        Me.DataColumn44.DefaultValue = "Y"
        '
        'DataColumn45
        '
        Me.DataColumn45.Caption = "Copy If Change Stock Cost"
        Me.DataColumn45.ColumnName = "CopyIfChangeStockCost"
        Me.DataColumn45.DefaultValue = "Y"
        '
        'DataColumn46
        '
        Me.DataColumn46.Caption = "Copy If Change Stock Price 1"
        Me.DataColumn46.ColumnName = "CopyIfChangeStockPrice1"
        Me.DataColumn46.DefaultValue = "Y"
        '
        'DataColumn47
        '
        Me.DataColumn47.Caption = "Copy If Change Stock Price 2"
        Me.DataColumn47.ColumnName = "CopyIfChangeStockPrice2"
        Me.DataColumn47.DefaultValue = "Y"
        '
        'DataColumn48
        '
        Me.DataColumn48.Caption = "Copy If Change Stock Price 3"
        Me.DataColumn48.ColumnName = "CopyIfChangeStockPrice3"
        Me.DataColumn48.DefaultValue = "Y"
        '
        'DataColumn49
        '
        Me.DataColumn49.Caption = "Copy If Change Stock Price 4"
        Me.DataColumn49.ColumnName = "CopyIfChangeStockPrice4"
        Me.DataColumn49.DefaultValue = "Y"
        '
        'DataColumn50
        '
        Me.DataColumn50.Caption = "Copy If Change Stock Price 5"
        Me.DataColumn50.ColumnName = "CopyIfChangeStockPrice5"
        Me.DataColumn50.DefaultValue = "Y"
        '
        'DataColumn51
        '
        Me.DataColumn51.Caption = "Copy If Change Stock Is Active"
        Me.DataColumn51.ColumnName = "CopyIfChangeStockIsActive"
        Me.DataColumn51.DefaultValue = "Y"
        '
        'DataColumn52
        '
        Me.DataColumn52.Caption = "Copy If Change Stock Alert Level"
        Me.DataColumn52.ColumnName = "CopyIfChangeStockAlertLevel"
        Me.DataColumn52.DefaultValue = "Y"
        '
        'DataColumn53
        '
        Me.DataColumn53.Caption = "Copy If Change Stock Reorder Level"
        Me.DataColumn53.ColumnName = "CopyIfChangeStockReorderLevel"
        Me.DataColumn53.DefaultValue = "Y"
        '
        'DataColumn54
        '
        Me.DataColumn54.Caption = "Copy If Change GL Distribution"
        Me.DataColumn54.ColumnName = "CopyIfChangeGLDistribution"
        Me.DataColumn54.DefaultValue = "Y"
        '
        'DataColumn55
        '
        Me.DataColumn55.Caption = "Copy If Change Stock Commission Setting"
        Me.DataColumn55.ColumnName = "CopyIfChangeStockCommissionSetting"
        Me.DataColumn55.DefaultValue = "Y"
        '
        'DataColumn56
        '
        Me.DataColumn56.Caption = "Copy If Change Stock Extra Remark"
        Me.DataColumn56.ColumnName = "CopyIfChangeStockExtraRemark"
        Me.DataColumn56.DefaultValue = "Y"
        '
        'DataColumn57
        '
        Me.DataColumn57.Caption = "Copy If Change Stock ISBN"
        Me.DataColumn57.ColumnName = "CopyIfChangeStockISBN"
        Me.DataColumn57.DefaultValue = "Y"
        '
        'DataColumn58
        '
        Me.DataColumn58.Caption = "Copy If New Stock Reference Cost"
        Me.DataColumn58.ColumnName = "CopyIfNewStockReferenceCost"
        Me.DataColumn58.DefaultValue = "Y"
        '
        'DataColumn59
        '
        Me.DataColumn59.Caption = "Copy If Change Stock Reference Cost"
        Me.DataColumn59.ColumnName = "CopyIfChangeStockReferenceCost"
        Me.DataColumn59.DefaultValue = "Y"
        '
        'DataColumn60
        '
        Me.DataColumn60.Caption = "Copy If Change Stock Notes"
        Me.DataColumn60.ColumnName = "CopyIfChangeStockNotes"
        Me.DataColumn60.DefaultValue = "Y"
        '
        'DataColumn61
        '
        Me.DataColumn61.Caption = "Copy If New Stock Costing Method"
        Me.DataColumn61.ColumnName = "CopyIfNewStockCostingMethod"
        Me.DataColumn61.DefaultValue = "Y"
        '
        'DataColumn62
        '
        Me.DataColumn62.Caption = "Copy If Change Stock Costing Method"
        Me.DataColumn62.ColumnName = "CopyIfChangeStockCostingMethod"
        Me.DataColumn62.DefaultValue = "Y"
        '
        'DataColumn63
        '
        Me.DataColumn63.Caption = "Copy If Change Stock Brand"
        Me.DataColumn63.ColumnName = "CopyIfChangeStockBrand"
        Me.DataColumn63.DefaultValue = "Y"
        '
        'DataColumn64
        '
        Me.DataColumn64.Caption = "Copy If Change Stock Group"
        Me.DataColumn64.ColumnName = "CopyIfChangeStockGroup"
        Me.DataColumn64.DefaultValue = "Y"
        '
        'DataColumn65
        '
        Me.DataColumn65.Caption = "Copy If Change Stock Category"
        Me.DataColumn65.ColumnName = "CopyIfChangeStockCategory"
        Me.DataColumn65.DefaultValue = "Y"
        '
        'DataColumn66
        '
        Me.DataColumn66.Caption = "Copy If Change Stock Color"
        Me.DataColumn66.ColumnName = "CopyIfChangeStockColor"
        Me.DataColumn66.DefaultValue = "Y"
        '
        'DataColumn67
        '
        Me.DataColumn67.Caption = "Copy If Change Stock Size"
        Me.DataColumn67.ColumnName = "CopyIfChangeStockSize"
        Me.DataColumn67.DefaultValue = "Y"
        '
        'DataColumn68
        '
        Me.DataColumn68.Caption = "Copy If Change Stock User Define Group 1"
        Me.DataColumn68.ColumnName = "CopyIfChangeStockUDGroup1"
        Me.DataColumn68.DefaultValue = "Y"
        '
        'DataColumn69
        '
        Me.DataColumn69.Caption = "Copy If Change Stock User Define Group 2"
        Me.DataColumn69.ColumnName = "CopyIfChangeStockUDGroup2"
        Me.DataColumn69.DefaultValue = "Y"
        '
        'DataColumn70
        '
        Me.DataColumn70.Caption = "Copy If Change Stock User Define Group 3"
        Me.DataColumn70.ColumnName = "CopyIfChangeStockUDGroup3"
        Me.DataColumn70.DefaultValue = "Y"
        '
        'DataColumn71
        '
        Me.DataColumn71.ColumnName = "IsEnableCustomizeCustomerSelectScript"
        Me.DataColumn71.DefaultValue = "N"
        '
        'DataColumn72
        '
        Me.DataColumn72.ColumnName = "CustomizeCustomerSelectScript"
        Me.DataColumn72.DefaultValue = ""
        '
        'DataColumn73
        '
        Me.DataColumn73.ColumnName = "IsEnableCustomizeCustomerInsertScript"
        Me.DataColumn73.DefaultValue = "N"
        '
        'DataColumn74
        '
        Me.DataColumn74.ColumnName = "CustomizeCustomerInsertScript"
        Me.DataColumn74.DefaultValue = ""
        '
        'dtAcTask
        '
        Me.dtAcTask.Columns.AddRange(New System.Data.DataColumn() {Me.DataColumn8, Me.DataColumn9, Me.DataColumn10, Me.DataColumn11, Me.DataColumn12, Me.DataColumn13, Me.DataColumn14, Me.DataColumn15, Me.DataColumn16, Me.DataColumn17, Me.DataColumn18, Me.DataColumn19, Me.DataColumn20, Me.DataColumn21, Me.DataColumn22, Me.DataColumn30})
        Me.dtAcTask.Constraints.AddRange(New System.Data.Constraint() {New System.Data.UniqueConstraint("Constraint1", New String() {"AcTaskID"}, True), New System.Data.UniqueConstraint("Constraint2", New String() {"AcTaskID", "AcDBConnectionID"}, False), New System.Data.ForeignKeyConstraint("rel_Connection_Task", FTableDBConnection, New String() {"AcDBConnectionID"}, New String() {"AcDBConnectionID"}, System.Data.AcceptRejectRule.Cascade, System.Data.Rule.Cascade, System.Data.Rule.Cascade)})
        Me.dtAcTask.PrimaryKey = New System.Data.DataColumn() {Me.DataColumn9}
        Me.dtAcTask.TableName = FTableTask
        '
        'DataColumn8
        '
        Me.DataColumn8.Caption = "Connection ID"
        Me.DataColumn8.ColumnName = "AcDBConnectionID"
        Me.DataColumn8.MaxLength = 40
        '
        'DataColumn9
        '
        Me.DataColumn9.AllowDBNull = False
        Me.DataColumn9.Caption = "Task ID"
        Me.DataColumn9.ColumnName = "AcTaskID"
        Me.DataColumn9.MaxLength = 40
        '
        'DataColumn10
        '
        Me.DataColumn10.Caption = "Daily"
        Me.DataColumn10.ColumnName = "ExecuteDaily"
        Me.DataColumn10.DefaultValue = "Y"
        '
        'DataColumn11
        '
        Me.DataColumn11.Caption = "Monday"
        Me.DataColumn11.ColumnName = "ExecuteMonday"
        Me.DataColumn11.DefaultValue = "N"
        '
        'DataColumn12
        '
        Me.DataColumn12.Caption = "Tuesday"
        Me.DataColumn12.ColumnName = "ExecuteTuesday"
        Me.DataColumn12.DefaultValue = "N"
        '
        'DataColumn13
        '
        Me.DataColumn13.Caption = "Wednesday"
        Me.DataColumn13.ColumnName = "ExecuteWednesday"
        Me.DataColumn13.DefaultValue = "N"
        '
        'DataColumn14
        '
        Me.DataColumn14.Caption = "Thursday"
        Me.DataColumn14.ColumnName = "ExecuteThursday"
        Me.DataColumn14.DefaultValue = "N"
        '
        'DataColumn15
        '
        Me.DataColumn15.Caption = "Friday"
        Me.DataColumn15.ColumnName = "ExecuteFriday"
        Me.DataColumn15.DefaultValue = "N"
        '
        'DataColumn16
        '
        Me.DataColumn16.Caption = "Saturday"
        Me.DataColumn16.ColumnName = "ExecuteSaturday"
        Me.DataColumn16.DefaultValue = "N"
        '
        'DataColumn17
        '
        Me.DataColumn17.Caption = "Sunday"
        Me.DataColumn17.ColumnName = "ExecuteSunday"
        Me.DataColumn17.DefaultValue = "N"
        '
        'DataColumn18
        '
        Me.DataColumn18.Caption = "Execute Option"
        Me.DataColumn18.ColumnName = "ExecuteTimeOption"
        Me.DataColumn18.DefaultValue = "Recurring"
        Me.DataColumn18.MaxLength = 20
        '
        'DataColumn19
        '
        Me.DataColumn19.Caption = "Minutes"
        Me.DataColumn19.ColumnName = "ExecuteRecurringInMinutes"
        Me.DataColumn19.DataType = GetType(Integer)
        Me.DataColumn19.DefaultValue = 60
        '
        'DataColumn20
        '
        Me.DataColumn20.Caption = "Active"
        Me.DataColumn20.ColumnName = "IsActiveTask"
        Me.DataColumn20.DefaultValue = "Y"
        '
        'DataColumn21
        '
        Me.DataColumn21.Caption = "Task"
        Me.DataColumn21.ColumnName = "TaskType"
        Me.DataColumn21.DefaultValue = "Post Cash Sales"
        '
        'DataColumn22
        '
        Me.DataColumn22.Caption = "Custom Scripts"
        Me.DataColumn22.ColumnName = "CustomScripts"
        '
        'DataColumn30
        '
        Me.DataColumn30.Caption = "Task Description"
        Me.DataColumn30.ColumnName = "TaskDescription"
        '
        'dtAcTaskFixTime
        '
        Me.dtAcTaskFixTime.Columns.AddRange(New System.Data.DataColumn() {Me.DataColumn23, Me.DataColumn24, Me.DataColumn25, Me.DataColumn26, Me.DataColumn27})
        Me.dtAcTaskFixTime.Constraints.AddRange(New System.Data.Constraint() {New System.Data.UniqueConstraint("Constraint1", New String() {"AcTaskFixTimeID"}, True), New System.Data.ForeignKeyConstraint("rel_Task_FixTime", FTableTask, New String() {"AcTaskID", "AcDBConnectionID"}, New String() {"AcTaskID", "AcDBConnectionID"}, System.Data.AcceptRejectRule.Cascade, System.Data.Rule.Cascade, System.Data.Rule.Cascade)})
        Me.dtAcTaskFixTime.PrimaryKey = New System.Data.DataColumn() {Me.DataColumn25}
        Me.dtAcTaskFixTime.TableName = FTableFixTime
        '
        'DataColumn23
        '
        Me.DataColumn23.Caption = "Connection ID"
        Me.DataColumn23.ColumnName = "AcDBConnectionID"
        Me.DataColumn23.MaxLength = 40
        '
        'DataColumn24
        '
        Me.DataColumn24.Caption = "Task ID"
        Me.DataColumn24.ColumnName = "AcTaskID"
        Me.DataColumn24.MaxLength = 40
        '
        'DataColumn25
        '
        Me.DataColumn25.AllowDBNull = False
        Me.DataColumn25.Caption = "Fix Time ID"
        Me.DataColumn25.ColumnName = "AcTaskFixTimeID"
        Me.DataColumn25.MaxLength = 40
        '
        'DataColumn26
        '
        Me.DataColumn26.Caption = "Fix Time"
        Me.DataColumn26.ColumnName = "FixTime"
        Me.DataColumn26.DataType = GetType(Date)
        '
        'DataColumn27
        '
        Me.DataColumn27.Caption = "Active"
        Me.DataColumn27.ColumnName = "IsActiveFixTime"
        Me.DataColumn27.DefaultValue = "Y"
        '
        'gvDBConnection
        '
        Me.gvDBConnection.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.colAcDBConnectionID, Me.colAcDBConnectionName, Me.colIsActive, Me.colDBInstanceName, Me.colDBUserName, Me.colDBPassword, Me.colDBIsIntegratedSecurity, Me.colDBConnectionString, Me.colDBDatabaseName, Me.colAcClientSocketSubCompID, Me.colBranchAcCompanyID, Me.colParentDBDatabaseName, Me.colParentDBInstanceName, Me.colParentDBIsIntegratedSecurity, Me.colParentDBUserName, Me.colParentDBPassword, Me.colParentDBConnectionString, Me.colCopyIfNewStockCost, Me.colCopyIfNewStockReferenceCost, Me.colCopyIfNewStockCostingMethod, Me.colCopyIfNewStockPrice1, Me.colCopyIfNewStockPrice2, Me.colCopyIfNewStockPrice3, Me.colCopyIfNewStockPrice4, Me.colCopyIfNewStockPrice5, Me.colCopyIfChangeStockCost, Me.colCopyIfChangeStockReferenceCost, Me.colCopyIfChangeStockCostingMethod, Me.colCopyIfChangeStockPrice1, Me.colCopyIfChangeStockPrice2, Me.colCopyIfChangeStockPrice3, Me.colCopyIfChangeStockPrice4, Me.colCopyIfChangeStockPrice5, Me.colCopyIfChangeStockIsActive, Me.colCopyIfChangeStockAlertLevel, Me.colCopyIfChangeStockReorderLevel, Me.colCopyIfChangeGLDistribution, Me.colCopyIfChangeStockCommissionSetting, Me.colCopyIfChangeStockExtraRemark, Me.colCopyIfChangeStockISBN, Me.colCopyIfChangeStockNotes, Me.colCopyIfChangeStockBrand, Me.colCopyIfChangeStockGroup, Me.colCopyIfChangeStockCategory, Me.colCopyIfChangeStockColor, Me.colCopyIfChangeStockSize, Me.colCopyIfChangeStockUDGroup1, Me.colCopyIfChangeStockUDGroup2, Me.colCopyIfChangeStockUDGroup3, Me.colCustomizeCustomerInsertScript, Me.colCustomizeCustomerSelectScript, Me.colIsEnableCustomizeCustomerInsertScript, Me.colIsEnableCustomizeCustomerSelectScript})
        Me.gvDBConnection.DetailHeight = 431
        Me.gvDBConnection.GridControl = Me.grdDBConnection
        Me.gvDBConnection.Name = "gvDBConnection"
        Me.gvDBConnection.OptionsEditForm.PopupEditFormWidth = 933
        Me.gvDBConnection.OptionsView.ColumnAutoWidth = False
        Me.gvDBConnection.OptionsView.EnableAppearanceEvenRow = True
        Me.gvDBConnection.OptionsView.EnableAppearanceOddRow = True
        Me.gvDBConnection.OptionsView.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowForFocusedRow
        Me.gvDBConnection.OptionsView.ShowDetailButtons = False
        Me.gvDBConnection.OptionsView.ShowGroupPanel = False
        '
        'colAcDBConnectionID
        '
        Me.colAcDBConnectionID.FieldName = "AcDBConnectionID"
        Me.colAcDBConnectionID.MinWidth = 23
        Me.colAcDBConnectionID.Name = "colAcDBConnectionID"
        Me.colAcDBConnectionID.OptionsColumn.ReadOnly = True
        Me.colAcDBConnectionID.Width = 87
        '
        'colAcDBConnectionName
        '
        Me.colAcDBConnectionName.FieldName = "AcDBConnectionName"
        Me.colAcDBConnectionName.MinWidth = 23
        Me.colAcDBConnectionName.Name = "colAcDBConnectionName"
        Me.colAcDBConnectionName.Visible = True
        Me.colAcDBConnectionName.VisibleIndex = 1
        Me.colAcDBConnectionName.Width = 292
        '
        'colIsActive
        '
        Me.colIsActive.ColumnEdit = Me.chkIsActive
        Me.colIsActive.FieldName = "IsActive"
        Me.colIsActive.MinWidth = 23
        Me.colIsActive.Name = "colIsActive"
        Me.colIsActive.Visible = True
        Me.colIsActive.VisibleIndex = 0
        Me.colIsActive.Width = 87
        '
        'chkIsActive
        '
        Me.chkIsActive.AutoHeight = False
        Me.chkIsActive.Name = "chkIsActive"
        Me.chkIsActive.ValueChecked = "Y"
        Me.chkIsActive.ValueUnchecked = "N"
        '
        'colDBInstanceName
        '
        Me.colDBInstanceName.FieldName = "DBInstanceName"
        Me.colDBInstanceName.MinWidth = 23
        Me.colDBInstanceName.Name = "colDBInstanceName"
        Me.colDBInstanceName.OptionsColumn.ReadOnly = True
        Me.colDBInstanceName.Visible = True
        Me.colDBInstanceName.VisibleIndex = 4
        Me.colDBInstanceName.Width = 107
        '
        'colDBUserName
        '
        Me.colDBUserName.FieldName = "DBUserName"
        Me.colDBUserName.MinWidth = 23
        Me.colDBUserName.Name = "colDBUserName"
        Me.colDBUserName.OptionsColumn.ReadOnly = True
        Me.colDBUserName.Width = 87
        '
        'colDBPassword
        '
        Me.colDBPassword.FieldName = "DBPassword"
        Me.colDBPassword.MinWidth = 23
        Me.colDBPassword.Name = "colDBPassword"
        Me.colDBPassword.OptionsColumn.ReadOnly = True
        Me.colDBPassword.Width = 87
        '
        'colDBIsIntegratedSecurity
        '
        Me.colDBIsIntegratedSecurity.ColumnEdit = Me.chkDBIsIntegratedSecurity
        Me.colDBIsIntegratedSecurity.FieldName = "DBIsIntegratedSecurity"
        Me.colDBIsIntegratedSecurity.MinWidth = 23
        Me.colDBIsIntegratedSecurity.Name = "colDBIsIntegratedSecurity"
        Me.colDBIsIntegratedSecurity.OptionsColumn.ReadOnly = True
        Me.colDBIsIntegratedSecurity.Width = 133
        '
        'chkDBIsIntegratedSecurity
        '
        Me.chkDBIsIntegratedSecurity.AutoHeight = False
        Me.chkDBIsIntegratedSecurity.Name = "chkDBIsIntegratedSecurity"
        Me.chkDBIsIntegratedSecurity.ValueChecked = "Y"
        Me.chkDBIsIntegratedSecurity.ValueUnchecked = "N"
        '
        'colDBConnectionString
        '
        Me.colDBConnectionString.ColumnEdit = Me.ribtnConnectionString
        Me.colDBConnectionString.FieldName = "DBConnectionString"
        Me.colDBConnectionString.MinWidth = 23
        Me.colDBConnectionString.Name = "colDBConnectionString"
        Me.colDBConnectionString.Visible = True
        Me.colDBConnectionString.VisibleIndex = 2
        Me.colDBConnectionString.Width = 432
        '
        'ribtnConnectionString
        '
        Me.ribtnConnectionString.AutoHeight = False
        Me.ribtnConnectionString.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton()})
        Me.ribtnConnectionString.Name = "ribtnConnectionString"
        '
        'colDBDatabaseName
        '
        Me.colDBDatabaseName.FieldName = "DBDatabaseName"
        Me.colDBDatabaseName.MinWidth = 23
        Me.colDBDatabaseName.Name = "colDBDatabaseName"
        Me.colDBDatabaseName.OptionsColumn.ReadOnly = True
        Me.colDBDatabaseName.Visible = True
        Me.colDBDatabaseName.VisibleIndex = 3
        Me.colDBDatabaseName.Width = 175
        '
        'colAcClientSocketSubCompID
        '
        Me.colAcClientSocketSubCompID.FieldName = "AcClientSocketSubCompID"
        Me.colAcClientSocketSubCompID.MinWidth = 23
        Me.colAcClientSocketSubCompID.Name = "colAcClientSocketSubCompID"
        Me.colAcClientSocketSubCompID.OptionsColumn.ReadOnly = True
        Me.colAcClientSocketSubCompID.Visible = True
        Me.colAcClientSocketSubCompID.VisibleIndex = 5
        Me.colAcClientSocketSubCompID.Width = 208
        '
        'colBranchAcCompanyID
        '
        Me.colBranchAcCompanyID.FieldName = "BranchAcCompanyID"
        Me.colBranchAcCompanyID.MinWidth = 23
        Me.colBranchAcCompanyID.Name = "colBranchAcCompanyID"
        Me.colBranchAcCompanyID.OptionsColumn.ReadOnly = True
        Me.colBranchAcCompanyID.Visible = True
        Me.colBranchAcCompanyID.VisibleIndex = 6
        Me.colBranchAcCompanyID.Width = 187
        '
        'colParentDBDatabaseName
        '
        Me.colParentDBDatabaseName.FieldName = "ParentDBDatabaseName"
        Me.colParentDBDatabaseName.MinWidth = 23
        Me.colParentDBDatabaseName.Name = "colParentDBDatabaseName"
        Me.colParentDBDatabaseName.OptionsColumn.ReadOnly = True
        Me.colParentDBDatabaseName.Visible = True
        Me.colParentDBDatabaseName.VisibleIndex = 7
        Me.colParentDBDatabaseName.Width = 114
        '
        'colParentDBInstanceName
        '
        Me.colParentDBInstanceName.FieldName = "ParentDBInstanceName"
        Me.colParentDBInstanceName.MinWidth = 23
        Me.colParentDBInstanceName.Name = "colParentDBInstanceName"
        Me.colParentDBInstanceName.OptionsColumn.ReadOnly = True
        Me.colParentDBInstanceName.Visible = True
        Me.colParentDBInstanceName.VisibleIndex = 8
        Me.colParentDBInstanceName.Width = 166
        '
        'colParentDBIsIntegratedSecurity
        '
        Me.colParentDBIsIntegratedSecurity.FieldName = "ParentDBIsIntegratedSecurity"
        Me.colParentDBIsIntegratedSecurity.MinWidth = 23
        Me.colParentDBIsIntegratedSecurity.Name = "colParentDBIsIntegratedSecurity"
        Me.colParentDBIsIntegratedSecurity.OptionsColumn.ReadOnly = True
        Me.colParentDBIsIntegratedSecurity.Width = 206
        '
        'colParentDBUserName
        '
        Me.colParentDBUserName.FieldName = "ParentDBUserName"
        Me.colParentDBUserName.MinWidth = 23
        Me.colParentDBUserName.Name = "colParentDBUserName"
        Me.colParentDBUserName.OptionsColumn.ReadOnly = True
        Me.colParentDBUserName.Width = 143
        '
        'colParentDBPassword
        '
        Me.colParentDBPassword.FieldName = "ParentDBPassword"
        Me.colParentDBPassword.MinWidth = 23
        Me.colParentDBPassword.Name = "colParentDBPassword"
        Me.colParentDBPassword.OptionsColumn.ReadOnly = True
        Me.colParentDBPassword.Width = 136
        '
        'colParentDBConnectionString
        '
        Me.colParentDBConnectionString.FieldName = "ParentDBConnectionString"
        Me.colParentDBConnectionString.MinWidth = 23
        Me.colParentDBConnectionString.Name = "colParentDBConnectionString"
        Me.colParentDBConnectionString.OptionsColumn.ReadOnly = True
        Me.colParentDBConnectionString.Width = 182
        '
        'colCopyIfNewStockCost
        '
        Me.colCopyIfNewStockCost.ColumnEdit = Me.chkCopyIfNewStockCost
        Me.colCopyIfNewStockCost.FieldName = "CopyIfNewStockCost"
        Me.colCopyIfNewStockCost.MinWidth = 23
        Me.colCopyIfNewStockCost.Name = "colCopyIfNewStockCost"
        Me.colCopyIfNewStockCost.OptionsColumn.ReadOnly = True
        Me.colCopyIfNewStockCost.Visible = True
        Me.colCopyIfNewStockCost.VisibleIndex = 9
        Me.colCopyIfNewStockCost.Width = 156
        '
        'chkCopyIfNewStockCost
        '
        Me.chkCopyIfNewStockCost.AutoHeight = False
        Me.chkCopyIfNewStockCost.Name = "chkCopyIfNewStockCost"
        Me.chkCopyIfNewStockCost.ValueChecked = "Y"
        Me.chkCopyIfNewStockCost.ValueUnchecked = "N"
        '
        'colCopyIfNewStockReferenceCost
        '
        Me.colCopyIfNewStockReferenceCost.ColumnEdit = Me.chkCopyIfNewStockReferenceCost
        Me.colCopyIfNewStockReferenceCost.FieldName = "CopyIfNewStockReferenceCost"
        Me.colCopyIfNewStockReferenceCost.MinWidth = 23
        Me.colCopyIfNewStockReferenceCost.Name = "colCopyIfNewStockReferenceCost"
        Me.colCopyIfNewStockReferenceCost.OptionsColumn.ReadOnly = True
        Me.colCopyIfNewStockReferenceCost.Visible = True
        Me.colCopyIfNewStockReferenceCost.VisibleIndex = 10
        Me.colCopyIfNewStockReferenceCost.Width = 218
        '
        'chkCopyIfNewStockReferenceCost
        '
        Me.chkCopyIfNewStockReferenceCost.AutoHeight = False
        Me.chkCopyIfNewStockReferenceCost.Name = "chkCopyIfNewStockReferenceCost"
        Me.chkCopyIfNewStockReferenceCost.ValueChecked = "Y"
        Me.chkCopyIfNewStockReferenceCost.ValueUnchecked = "N"
        '
        'colCopyIfNewStockCostingMethod
        '
        Me.colCopyIfNewStockCostingMethod.ColumnEdit = Me.chkCopyIfNewStockCostingMethod
        Me.colCopyIfNewStockCostingMethod.FieldName = "CopyIfNewStockCostingMethod"
        Me.colCopyIfNewStockCostingMethod.MinWidth = 23
        Me.colCopyIfNewStockCostingMethod.Name = "colCopyIfNewStockCostingMethod"
        Me.colCopyIfNewStockCostingMethod.OptionsColumn.ReadOnly = True
        Me.colCopyIfNewStockCostingMethod.Visible = True
        Me.colCopyIfNewStockCostingMethod.VisibleIndex = 11
        Me.colCopyIfNewStockCostingMethod.Width = 218
        '
        'chkCopyIfNewStockCostingMethod
        '
        Me.chkCopyIfNewStockCostingMethod.AutoHeight = False
        Me.chkCopyIfNewStockCostingMethod.Name = "chkCopyIfNewStockCostingMethod"
        Me.chkCopyIfNewStockCostingMethod.ValueChecked = "Y"
        Me.chkCopyIfNewStockCostingMethod.ValueUnchecked = "N"
        '
        'colCopyIfNewStockPrice1
        '
        Me.colCopyIfNewStockPrice1.ColumnEdit = Me.chkCopyIfNewStockPrice1
        Me.colCopyIfNewStockPrice1.FieldName = "CopyIfNewStockPrice1"
        Me.colCopyIfNewStockPrice1.MinWidth = 23
        Me.colCopyIfNewStockPrice1.Name = "colCopyIfNewStockPrice1"
        Me.colCopyIfNewStockPrice1.OptionsColumn.ReadOnly = True
        Me.colCopyIfNewStockPrice1.Visible = True
        Me.colCopyIfNewStockPrice1.VisibleIndex = 12
        Me.colCopyIfNewStockPrice1.Width = 168
        '
        'chkCopyIfNewStockPrice1
        '
        Me.chkCopyIfNewStockPrice1.AutoHeight = False
        Me.chkCopyIfNewStockPrice1.Name = "chkCopyIfNewStockPrice1"
        Me.chkCopyIfNewStockPrice1.ValueChecked = "Y"
        Me.chkCopyIfNewStockPrice1.ValueUnchecked = "N"
        '
        'colCopyIfNewStockPrice2
        '
        Me.colCopyIfNewStockPrice2.ColumnEdit = Me.chkCopyIfNewStockPrice2
        Me.colCopyIfNewStockPrice2.FieldName = "CopyIfNewStockPrice2"
        Me.colCopyIfNewStockPrice2.MinWidth = 23
        Me.colCopyIfNewStockPrice2.Name = "colCopyIfNewStockPrice2"
        Me.colCopyIfNewStockPrice2.OptionsColumn.ReadOnly = True
        Me.colCopyIfNewStockPrice2.Visible = True
        Me.colCopyIfNewStockPrice2.VisibleIndex = 13
        Me.colCopyIfNewStockPrice2.Width = 168
        '
        'chkCopyIfNewStockPrice2
        '
        Me.chkCopyIfNewStockPrice2.AutoHeight = False
        Me.chkCopyIfNewStockPrice2.Name = "chkCopyIfNewStockPrice2"
        Me.chkCopyIfNewStockPrice2.ValueChecked = "Y"
        Me.chkCopyIfNewStockPrice2.ValueUnchecked = "N"
        '
        'colCopyIfNewStockPrice3
        '
        Me.colCopyIfNewStockPrice3.ColumnEdit = Me.chkCopyIfNewStockPrice3
        Me.colCopyIfNewStockPrice3.FieldName = "CopyIfNewStockPrice3"
        Me.colCopyIfNewStockPrice3.MinWidth = 23
        Me.colCopyIfNewStockPrice3.Name = "colCopyIfNewStockPrice3"
        Me.colCopyIfNewStockPrice3.OptionsColumn.ReadOnly = True
        Me.colCopyIfNewStockPrice3.Visible = True
        Me.colCopyIfNewStockPrice3.VisibleIndex = 14
        Me.colCopyIfNewStockPrice3.Width = 168
        '
        'chkCopyIfNewStockPrice3
        '
        Me.chkCopyIfNewStockPrice3.AutoHeight = False
        Me.chkCopyIfNewStockPrice3.Name = "chkCopyIfNewStockPrice3"
        Me.chkCopyIfNewStockPrice3.ValueChecked = "Y"
        Me.chkCopyIfNewStockPrice3.ValueUnchecked = "N"
        '
        'colCopyIfNewStockPrice4
        '
        Me.colCopyIfNewStockPrice4.ColumnEdit = Me.chkCopyIfNewStockPrice4
        Me.colCopyIfNewStockPrice4.FieldName = "CopyIfNewStockPrice4"
        Me.colCopyIfNewStockPrice4.MinWidth = 23
        Me.colCopyIfNewStockPrice4.Name = "colCopyIfNewStockPrice4"
        Me.colCopyIfNewStockPrice4.OptionsColumn.ReadOnly = True
        Me.colCopyIfNewStockPrice4.Visible = True
        Me.colCopyIfNewStockPrice4.VisibleIndex = 15
        Me.colCopyIfNewStockPrice4.Width = 168
        '
        'chkCopyIfNewStockPrice4
        '
        Me.chkCopyIfNewStockPrice4.AutoHeight = False
        Me.chkCopyIfNewStockPrice4.Name = "chkCopyIfNewStockPrice4"
        Me.chkCopyIfNewStockPrice4.ValueChecked = "Y"
        Me.chkCopyIfNewStockPrice4.ValueUnchecked = "N"
        '
        'colCopyIfNewStockPrice5
        '
        Me.colCopyIfNewStockPrice5.ColumnEdit = Me.chkCopyIfNewStockPrice5
        Me.colCopyIfNewStockPrice5.FieldName = "CopyIfNewStockPrice5"
        Me.colCopyIfNewStockPrice5.MinWidth = 23
        Me.colCopyIfNewStockPrice5.Name = "colCopyIfNewStockPrice5"
        Me.colCopyIfNewStockPrice5.OptionsColumn.ReadOnly = True
        Me.colCopyIfNewStockPrice5.Visible = True
        Me.colCopyIfNewStockPrice5.VisibleIndex = 16
        Me.colCopyIfNewStockPrice5.Width = 168
        '
        'chkCopyIfNewStockPrice5
        '
        Me.chkCopyIfNewStockPrice5.AutoHeight = False
        Me.chkCopyIfNewStockPrice5.Name = "chkCopyIfNewStockPrice5"
        Me.chkCopyIfNewStockPrice5.ValueChecked = "Y"
        Me.chkCopyIfNewStockPrice5.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockCost
        '
        Me.colCopyIfChangeStockCost.ColumnEdit = Me.chkCopyIfChangeStockCost
        Me.colCopyIfChangeStockCost.FieldName = "CopyIfChangeStockCost"
        Me.colCopyIfChangeStockCost.MinWidth = 23
        Me.colCopyIfChangeStockCost.Name = "colCopyIfChangeStockCost"
        Me.colCopyIfChangeStockCost.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockCost.Visible = True
        Me.colCopyIfChangeStockCost.VisibleIndex = 17
        Me.colCopyIfChangeStockCost.Width = 175
        '
        'chkCopyIfChangeStockCost
        '
        Me.chkCopyIfChangeStockCost.AutoHeight = False
        Me.chkCopyIfChangeStockCost.Name = "chkCopyIfChangeStockCost"
        Me.chkCopyIfChangeStockCost.ValueChecked = "Y"
        Me.chkCopyIfChangeStockCost.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockReferenceCost
        '
        Me.colCopyIfChangeStockReferenceCost.ColumnEdit = Me.chkCopyIfChangeStockReferenceCost
        Me.colCopyIfChangeStockReferenceCost.FieldName = "CopyIfChangeStockReferenceCost"
        Me.colCopyIfChangeStockReferenceCost.MinWidth = 23
        Me.colCopyIfChangeStockReferenceCost.Name = "colCopyIfChangeStockReferenceCost"
        Me.colCopyIfChangeStockReferenceCost.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockReferenceCost.Visible = True
        Me.colCopyIfChangeStockReferenceCost.VisibleIndex = 18
        Me.colCopyIfChangeStockReferenceCost.Width = 236
        '
        'chkCopyIfChangeStockReferenceCost
        '
        Me.chkCopyIfChangeStockReferenceCost.AutoHeight = False
        Me.chkCopyIfChangeStockReferenceCost.Name = "chkCopyIfChangeStockReferenceCost"
        Me.chkCopyIfChangeStockReferenceCost.ValueChecked = "Y"
        Me.chkCopyIfChangeStockReferenceCost.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockCostingMethod
        '
        Me.colCopyIfChangeStockCostingMethod.ColumnEdit = Me.chkCopyIfChangeStockCostingMethod
        Me.colCopyIfChangeStockCostingMethod.FieldName = "CopyIfChangeStockCostingMethod"
        Me.colCopyIfChangeStockCostingMethod.MinWidth = 23
        Me.colCopyIfChangeStockCostingMethod.Name = "colCopyIfChangeStockCostingMethod"
        Me.colCopyIfChangeStockCostingMethod.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockCostingMethod.Visible = True
        Me.colCopyIfChangeStockCostingMethod.VisibleIndex = 19
        Me.colCopyIfChangeStockCostingMethod.Width = 236
        '
        'chkCopyIfChangeStockCostingMethod
        '
        Me.chkCopyIfChangeStockCostingMethod.AutoHeight = False
        Me.chkCopyIfChangeStockCostingMethod.Name = "chkCopyIfChangeStockCostingMethod"
        Me.chkCopyIfChangeStockCostingMethod.ValueChecked = "Y"
        Me.chkCopyIfChangeStockCostingMethod.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockPrice1
        '
        Me.colCopyIfChangeStockPrice1.ColumnEdit = Me.chkCopyIfChangeStockPrice1
        Me.colCopyIfChangeStockPrice1.FieldName = "CopyIfChangeStockPrice1"
        Me.colCopyIfChangeStockPrice1.MinWidth = 23
        Me.colCopyIfChangeStockPrice1.Name = "colCopyIfChangeStockPrice1"
        Me.colCopyIfChangeStockPrice1.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockPrice1.Visible = True
        Me.colCopyIfChangeStockPrice1.VisibleIndex = 20
        Me.colCopyIfChangeStockPrice1.Width = 187
        '
        'chkCopyIfChangeStockPrice1
        '
        Me.chkCopyIfChangeStockPrice1.AutoHeight = False
        Me.chkCopyIfChangeStockPrice1.Name = "chkCopyIfChangeStockPrice1"
        Me.chkCopyIfChangeStockPrice1.ValueChecked = "Y"
        Me.chkCopyIfChangeStockPrice1.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockPrice2
        '
        Me.colCopyIfChangeStockPrice2.ColumnEdit = Me.chkCopyIfChangeStockPrice2
        Me.colCopyIfChangeStockPrice2.FieldName = "CopyIfChangeStockPrice2"
        Me.colCopyIfChangeStockPrice2.MinWidth = 23
        Me.colCopyIfChangeStockPrice2.Name = "colCopyIfChangeStockPrice2"
        Me.colCopyIfChangeStockPrice2.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockPrice2.Visible = True
        Me.colCopyIfChangeStockPrice2.VisibleIndex = 21
        Me.colCopyIfChangeStockPrice2.Width = 187
        '
        'chkCopyIfChangeStockPrice2
        '
        Me.chkCopyIfChangeStockPrice2.AutoHeight = False
        Me.chkCopyIfChangeStockPrice2.Name = "chkCopyIfChangeStockPrice2"
        Me.chkCopyIfChangeStockPrice2.ValueChecked = "Y"
        Me.chkCopyIfChangeStockPrice2.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockPrice3
        '
        Me.colCopyIfChangeStockPrice3.ColumnEdit = Me.chkCopyIfChangeStockPrice3
        Me.colCopyIfChangeStockPrice3.FieldName = "CopyIfChangeStockPrice3"
        Me.colCopyIfChangeStockPrice3.MinWidth = 23
        Me.colCopyIfChangeStockPrice3.Name = "colCopyIfChangeStockPrice3"
        Me.colCopyIfChangeStockPrice3.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockPrice3.Visible = True
        Me.colCopyIfChangeStockPrice3.VisibleIndex = 22
        Me.colCopyIfChangeStockPrice3.Width = 187
        '
        'chkCopyIfChangeStockPrice3
        '
        Me.chkCopyIfChangeStockPrice3.AutoHeight = False
        Me.chkCopyIfChangeStockPrice3.Name = "chkCopyIfChangeStockPrice3"
        Me.chkCopyIfChangeStockPrice3.ValueChecked = "Y"
        Me.chkCopyIfChangeStockPrice3.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockPrice4
        '
        Me.colCopyIfChangeStockPrice4.ColumnEdit = Me.chkCopyIfChangeStockPrice4
        Me.colCopyIfChangeStockPrice4.FieldName = "CopyIfChangeStockPrice4"
        Me.colCopyIfChangeStockPrice4.MinWidth = 23
        Me.colCopyIfChangeStockPrice4.Name = "colCopyIfChangeStockPrice4"
        Me.colCopyIfChangeStockPrice4.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockPrice4.Visible = True
        Me.colCopyIfChangeStockPrice4.VisibleIndex = 23
        Me.colCopyIfChangeStockPrice4.Width = 187
        '
        'chkCopyIfChangeStockPrice4
        '
        Me.chkCopyIfChangeStockPrice4.AutoHeight = False
        Me.chkCopyIfChangeStockPrice4.Name = "chkCopyIfChangeStockPrice4"
        Me.chkCopyIfChangeStockPrice4.ValueChecked = "Y"
        Me.chkCopyIfChangeStockPrice4.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockPrice5
        '
        Me.colCopyIfChangeStockPrice5.ColumnEdit = Me.chkCopyIfChangeStockPrice5
        Me.colCopyIfChangeStockPrice5.FieldName = "CopyIfChangeStockPrice5"
        Me.colCopyIfChangeStockPrice5.MinWidth = 23
        Me.colCopyIfChangeStockPrice5.Name = "colCopyIfChangeStockPrice5"
        Me.colCopyIfChangeStockPrice5.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockPrice5.Visible = True
        Me.colCopyIfChangeStockPrice5.VisibleIndex = 24
        Me.colCopyIfChangeStockPrice5.Width = 187
        '
        'chkCopyIfChangeStockPrice5
        '
        Me.chkCopyIfChangeStockPrice5.AutoHeight = False
        Me.chkCopyIfChangeStockPrice5.Name = "chkCopyIfChangeStockPrice5"
        Me.chkCopyIfChangeStockPrice5.ValueChecked = "Y"
        Me.chkCopyIfChangeStockPrice5.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockIsActive
        '
        Me.colCopyIfChangeStockIsActive.ColumnEdit = Me.chkCopyIfChangeStockIsActive
        Me.colCopyIfChangeStockIsActive.FieldName = "CopyIfChangeStockIsActive"
        Me.colCopyIfChangeStockIsActive.MinWidth = 23
        Me.colCopyIfChangeStockIsActive.Name = "colCopyIfChangeStockIsActive"
        Me.colCopyIfChangeStockIsActive.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockIsActive.Visible = True
        Me.colCopyIfChangeStockIsActive.VisibleIndex = 25
        Me.colCopyIfChangeStockIsActive.Width = 198
        '
        'chkCopyIfChangeStockIsActive
        '
        Me.chkCopyIfChangeStockIsActive.AutoHeight = False
        Me.chkCopyIfChangeStockIsActive.Name = "chkCopyIfChangeStockIsActive"
        Me.chkCopyIfChangeStockIsActive.ValueChecked = "Y"
        Me.chkCopyIfChangeStockIsActive.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockAlertLevel
        '
        Me.colCopyIfChangeStockAlertLevel.ColumnEdit = Me.chkCopyIfChangeStockAlertLevel
        Me.colCopyIfChangeStockAlertLevel.FieldName = "CopyIfChangeStockAlertLevel"
        Me.colCopyIfChangeStockAlertLevel.MinWidth = 23
        Me.colCopyIfChangeStockAlertLevel.Name = "colCopyIfChangeStockAlertLevel"
        Me.colCopyIfChangeStockAlertLevel.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockAlertLevel.Visible = True
        Me.colCopyIfChangeStockAlertLevel.VisibleIndex = 26
        Me.colCopyIfChangeStockAlertLevel.Width = 208
        '
        'chkCopyIfChangeStockAlertLevel
        '
        Me.chkCopyIfChangeStockAlertLevel.AutoHeight = False
        Me.chkCopyIfChangeStockAlertLevel.Name = "chkCopyIfChangeStockAlertLevel"
        Me.chkCopyIfChangeStockAlertLevel.ValueChecked = "Y"
        Me.chkCopyIfChangeStockAlertLevel.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockReorderLevel
        '
        Me.colCopyIfChangeStockReorderLevel.ColumnEdit = Me.chkCopyIfChangeStockReorderLevel
        Me.colCopyIfChangeStockReorderLevel.FieldName = "CopyIfChangeStockReorderLevel"
        Me.colCopyIfChangeStockReorderLevel.MinWidth = 23
        Me.colCopyIfChangeStockReorderLevel.Name = "colCopyIfChangeStockReorderLevel"
        Me.colCopyIfChangeStockReorderLevel.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockReorderLevel.Visible = True
        Me.colCopyIfChangeStockReorderLevel.VisibleIndex = 27
        Me.colCopyIfChangeStockReorderLevel.Width = 227
        '
        'chkCopyIfChangeStockReorderLevel
        '
        Me.chkCopyIfChangeStockReorderLevel.AutoHeight = False
        Me.chkCopyIfChangeStockReorderLevel.Name = "chkCopyIfChangeStockReorderLevel"
        Me.chkCopyIfChangeStockReorderLevel.ValueChecked = "Y"
        Me.chkCopyIfChangeStockReorderLevel.ValueUnchecked = "N"
        '
        'colCopyIfChangeGLDistribution
        '
        Me.colCopyIfChangeGLDistribution.ColumnEdit = Me.chkCopyIfChangeGLDistribution
        Me.colCopyIfChangeGLDistribution.FieldName = "CopyIfChangeGLDistribution"
        Me.colCopyIfChangeGLDistribution.MinWidth = 23
        Me.colCopyIfChangeGLDistribution.Name = "colCopyIfChangeGLDistribution"
        Me.colCopyIfChangeGLDistribution.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeGLDistribution.Visible = True
        Me.colCopyIfChangeGLDistribution.VisibleIndex = 28
        Me.colCopyIfChangeGLDistribution.Width = 196
        '
        'chkCopyIfChangeGLDistribution
        '
        Me.chkCopyIfChangeGLDistribution.AutoHeight = False
        Me.chkCopyIfChangeGLDistribution.Name = "chkCopyIfChangeGLDistribution"
        Me.chkCopyIfChangeGLDistribution.ValueChecked = "Y"
        Me.chkCopyIfChangeGLDistribution.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockCommissionSetting
        '
        Me.colCopyIfChangeStockCommissionSetting.ColumnEdit = Me.chkCopyIfChangeStockCommissionSetting
        Me.colCopyIfChangeStockCommissionSetting.FieldName = "CopyIfChangeStockCommissionSetting"
        Me.colCopyIfChangeStockCommissionSetting.MinWidth = 23
        Me.colCopyIfChangeStockCommissionSetting.Name = "colCopyIfChangeStockCommissionSetting"
        Me.colCopyIfChangeStockCommissionSetting.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockCommissionSetting.Visible = True
        Me.colCopyIfChangeStockCommissionSetting.VisibleIndex = 29
        Me.colCopyIfChangeStockCommissionSetting.Width = 257
        '
        'chkCopyIfChangeStockCommissionSetting
        '
        Me.chkCopyIfChangeStockCommissionSetting.AutoHeight = False
        Me.chkCopyIfChangeStockCommissionSetting.Name = "chkCopyIfChangeStockCommissionSetting"
        Me.chkCopyIfChangeStockCommissionSetting.ValueChecked = "Y"
        Me.chkCopyIfChangeStockCommissionSetting.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockExtraRemark
        '
        Me.colCopyIfChangeStockExtraRemark.ColumnEdit = Me.chkCopyIfChangeStockExtraRemark
        Me.colCopyIfChangeStockExtraRemark.FieldName = "CopyIfChangeStockExtraRemark"
        Me.colCopyIfChangeStockExtraRemark.MinWidth = 23
        Me.colCopyIfChangeStockExtraRemark.Name = "colCopyIfChangeStockExtraRemark"
        Me.colCopyIfChangeStockExtraRemark.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockExtraRemark.Visible = True
        Me.colCopyIfChangeStockExtraRemark.VisibleIndex = 30
        Me.colCopyIfChangeStockExtraRemark.Width = 225
        '
        'chkCopyIfChangeStockExtraRemark
        '
        Me.chkCopyIfChangeStockExtraRemark.AutoHeight = False
        Me.chkCopyIfChangeStockExtraRemark.Name = "chkCopyIfChangeStockExtraRemark"
        Me.chkCopyIfChangeStockExtraRemark.ValueChecked = "Y"
        Me.chkCopyIfChangeStockExtraRemark.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockISBN
        '
        Me.colCopyIfChangeStockISBN.ColumnEdit = Me.chkCopyIfChangeStockISBN
        Me.colCopyIfChangeStockISBN.FieldName = "CopyIfChangeStockISBN"
        Me.colCopyIfChangeStockISBN.MinWidth = 23
        Me.colCopyIfChangeStockISBN.Name = "colCopyIfChangeStockISBN"
        Me.colCopyIfChangeStockISBN.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockISBN.Visible = True
        Me.colCopyIfChangeStockISBN.VisibleIndex = 31
        Me.colCopyIfChangeStockISBN.Width = 176
        '
        'chkCopyIfChangeStockISBN
        '
        Me.chkCopyIfChangeStockISBN.AutoHeight = False
        Me.chkCopyIfChangeStockISBN.Name = "chkCopyIfChangeStockISBN"
        Me.chkCopyIfChangeStockISBN.ValueChecked = "Y"
        Me.chkCopyIfChangeStockISBN.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockNotes
        '
        Me.colCopyIfChangeStockNotes.ColumnEdit = Me.chkCopyIfChangeStockNotes
        Me.colCopyIfChangeStockNotes.FieldName = "CopyIfChangeStockNotes"
        Me.colCopyIfChangeStockNotes.MinWidth = 23
        Me.colCopyIfChangeStockNotes.Name = "colCopyIfChangeStockNotes"
        Me.colCopyIfChangeStockNotes.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockNotes.Visible = True
        Me.colCopyIfChangeStockNotes.VisibleIndex = 32
        Me.colCopyIfChangeStockNotes.Width = 182
        '
        'chkCopyIfChangeStockNotes
        '
        Me.chkCopyIfChangeStockNotes.AutoHeight = False
        Me.chkCopyIfChangeStockNotes.Name = "chkCopyIfChangeStockNotes"
        Me.chkCopyIfChangeStockNotes.ValueChecked = "Y"
        Me.chkCopyIfChangeStockNotes.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockBrand
        '
        Me.colCopyIfChangeStockBrand.ColumnEdit = Me.chkCopyIfChangeStockBrand
        Me.colCopyIfChangeStockBrand.FieldName = "CopyIfChangeStockBrand"
        Me.colCopyIfChangeStockBrand.MinWidth = 23
        Me.colCopyIfChangeStockBrand.Name = "colCopyIfChangeStockBrand"
        Me.colCopyIfChangeStockBrand.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockBrand.Visible = True
        Me.colCopyIfChangeStockBrand.VisibleIndex = 33
        Me.colCopyIfChangeStockBrand.Width = 182
        '
        'chkCopyIfChangeStockBrand
        '
        Me.chkCopyIfChangeStockBrand.AutoHeight = False
        Me.chkCopyIfChangeStockBrand.Name = "chkCopyIfChangeStockBrand"
        Me.chkCopyIfChangeStockBrand.ValueChecked = "Y"
        Me.chkCopyIfChangeStockBrand.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockGroup
        '
        Me.colCopyIfChangeStockGroup.ColumnEdit = Me.chkCopyIfChangeStockGroup
        Me.colCopyIfChangeStockGroup.FieldName = "CopyIfChangeStockGroup"
        Me.colCopyIfChangeStockGroup.MinWidth = 23
        Me.colCopyIfChangeStockGroup.Name = "colCopyIfChangeStockGroup"
        Me.colCopyIfChangeStockGroup.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockGroup.Visible = True
        Me.colCopyIfChangeStockGroup.VisibleIndex = 34
        Me.colCopyIfChangeStockGroup.Width = 183
        '
        'chkCopyIfChangeStockGroup
        '
        Me.chkCopyIfChangeStockGroup.AutoHeight = False
        Me.chkCopyIfChangeStockGroup.Name = "chkCopyIfChangeStockGroup"
        Me.chkCopyIfChangeStockGroup.ValueChecked = "Y"
        Me.chkCopyIfChangeStockGroup.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockCategory
        '
        Me.colCopyIfChangeStockCategory.ColumnEdit = Me.chkCopyIfChangeStockCategory
        Me.colCopyIfChangeStockCategory.FieldName = "CopyIfChangeStockCategory"
        Me.colCopyIfChangeStockCategory.MinWidth = 23
        Me.colCopyIfChangeStockCategory.Name = "colCopyIfChangeStockCategory"
        Me.colCopyIfChangeStockCategory.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockCategory.Visible = True
        Me.colCopyIfChangeStockCategory.VisibleIndex = 35
        Me.colCopyIfChangeStockCategory.Width = 201
        '
        'chkCopyIfChangeStockCategory
        '
        Me.chkCopyIfChangeStockCategory.AutoHeight = False
        Me.chkCopyIfChangeStockCategory.Name = "chkCopyIfChangeStockCategory"
        Me.chkCopyIfChangeStockCategory.ValueChecked = "Y"
        Me.chkCopyIfChangeStockCategory.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockColor
        '
        Me.colCopyIfChangeStockColor.ColumnEdit = Me.chkCopyIfChangeStockColor
        Me.colCopyIfChangeStockColor.FieldName = "CopyIfChangeStockColor"
        Me.colCopyIfChangeStockColor.MinWidth = 23
        Me.colCopyIfChangeStockColor.Name = "colCopyIfChangeStockColor"
        Me.colCopyIfChangeStockColor.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockColor.Visible = True
        Me.colCopyIfChangeStockColor.VisibleIndex = 36
        Me.colCopyIfChangeStockColor.Width = 178
        '
        'chkCopyIfChangeStockColor
        '
        Me.chkCopyIfChangeStockColor.AutoHeight = False
        Me.chkCopyIfChangeStockColor.Name = "chkCopyIfChangeStockColor"
        Me.chkCopyIfChangeStockColor.ValueChecked = "Y"
        Me.chkCopyIfChangeStockColor.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockSize
        '
        Me.colCopyIfChangeStockSize.ColumnEdit = Me.chkCopyIfChangeStockSize
        Me.colCopyIfChangeStockSize.FieldName = "CopyIfChangeStockSize"
        Me.colCopyIfChangeStockSize.MinWidth = 23
        Me.colCopyIfChangeStockSize.Name = "colCopyIfChangeStockSize"
        Me.colCopyIfChangeStockSize.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockSize.Visible = True
        Me.colCopyIfChangeStockSize.VisibleIndex = 37
        Me.colCopyIfChangeStockSize.Width = 171
        '
        'chkCopyIfChangeStockSize
        '
        Me.chkCopyIfChangeStockSize.AutoHeight = False
        Me.chkCopyIfChangeStockSize.Name = "chkCopyIfChangeStockSize"
        Me.chkCopyIfChangeStockSize.ValueChecked = "Y"
        Me.chkCopyIfChangeStockSize.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockUDGroup1
        '
        Me.colCopyIfChangeStockUDGroup1.ColumnEdit = Me.chkCopyIfChangeStockUDGroup1
        Me.colCopyIfChangeStockUDGroup1.FieldName = "CopyIfChangeStockUDGroup1"
        Me.colCopyIfChangeStockUDGroup1.MinWidth = 23
        Me.colCopyIfChangeStockUDGroup1.Name = "colCopyIfChangeStockUDGroup1"
        Me.colCopyIfChangeStockUDGroup1.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockUDGroup1.Visible = True
        Me.colCopyIfChangeStockUDGroup1.VisibleIndex = 38
        Me.colCopyIfChangeStockUDGroup1.Width = 262
        '
        'chkCopyIfChangeStockUDGroup1
        '
        Me.chkCopyIfChangeStockUDGroup1.AutoHeight = False
        Me.chkCopyIfChangeStockUDGroup1.Name = "chkCopyIfChangeStockUDGroup1"
        Me.chkCopyIfChangeStockUDGroup1.ValueChecked = "Y"
        Me.chkCopyIfChangeStockUDGroup1.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockUDGroup2
        '
        Me.colCopyIfChangeStockUDGroup2.ColumnEdit = Me.chkCopyIfChangeStockUDGroup2
        Me.colCopyIfChangeStockUDGroup2.FieldName = "CopyIfChangeStockUDGroup2"
        Me.colCopyIfChangeStockUDGroup2.MinWidth = 23
        Me.colCopyIfChangeStockUDGroup2.Name = "colCopyIfChangeStockUDGroup2"
        Me.colCopyIfChangeStockUDGroup2.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockUDGroup2.Visible = True
        Me.colCopyIfChangeStockUDGroup2.VisibleIndex = 39
        Me.colCopyIfChangeStockUDGroup2.Width = 262
        '
        'chkCopyIfChangeStockUDGroup2
        '
        Me.chkCopyIfChangeStockUDGroup2.AutoHeight = False
        Me.chkCopyIfChangeStockUDGroup2.Name = "chkCopyIfChangeStockUDGroup2"
        Me.chkCopyIfChangeStockUDGroup2.ValueChecked = "Y"
        Me.chkCopyIfChangeStockUDGroup2.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockUDGroup3
        '
        Me.colCopyIfChangeStockUDGroup3.ColumnEdit = Me.chkCopyIfChangeStockUDGroup3
        Me.colCopyIfChangeStockUDGroup3.FieldName = "CopyIfChangeStockUDGroup3"
        Me.colCopyIfChangeStockUDGroup3.MinWidth = 23
        Me.colCopyIfChangeStockUDGroup3.Name = "colCopyIfChangeStockUDGroup3"
        Me.colCopyIfChangeStockUDGroup3.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockUDGroup3.Visible = True
        Me.colCopyIfChangeStockUDGroup3.VisibleIndex = 40
        Me.colCopyIfChangeStockUDGroup3.Width = 262
        '
        'chkCopyIfChangeStockUDGroup3
        '
        Me.chkCopyIfChangeStockUDGroup3.AutoHeight = False
        Me.chkCopyIfChangeStockUDGroup3.Name = "chkCopyIfChangeStockUDGroup3"
        Me.chkCopyIfChangeStockUDGroup3.ValueChecked = "Y"
        Me.chkCopyIfChangeStockUDGroup3.ValueUnchecked = "N"
        '
        'colCustomizeCustomerInsertScript
        '
        Me.colCustomizeCustomerInsertScript.FieldName = "CustomizeCustomerInsertScript"
        Me.colCustomizeCustomerInsertScript.MinWidth = 24
        Me.colCustomizeCustomerInsertScript.Name = "colCustomizeCustomerInsertScript"
        Me.colCustomizeCustomerInsertScript.OptionsColumn.AllowEdit = False
        Me.colCustomizeCustomerInsertScript.OptionsColumn.ReadOnly = True
        Me.colCustomizeCustomerInsertScript.Width = 87
        '
        'colCustomizeCustomerSelectScript
        '
        Me.colCustomizeCustomerSelectScript.FieldName = "CustomizeCustomerSelectScript"
        Me.colCustomizeCustomerSelectScript.MinWidth = 24
        Me.colCustomizeCustomerSelectScript.Name = "colCustomizeCustomerSelectScript"
        Me.colCustomizeCustomerSelectScript.OptionsColumn.AllowEdit = False
        Me.colCustomizeCustomerSelectScript.OptionsColumn.ReadOnly = True
        Me.colCustomizeCustomerSelectScript.Width = 87
        '
        'colIsEnableCustomizeCustomerInsertScript
        '
        Me.colIsEnableCustomizeCustomerInsertScript.ColumnEdit = Me.chkIsActive
        Me.colIsEnableCustomizeCustomerInsertScript.FieldName = "IsEnableCustomizeCustomerInsertScript"
        Me.colIsEnableCustomizeCustomerInsertScript.MinWidth = 24
        Me.colIsEnableCustomizeCustomerInsertScript.Name = "colIsEnableCustomizeCustomerInsertScript"
        Me.colIsEnableCustomizeCustomerInsertScript.OptionsColumn.AllowEdit = False
        Me.colIsEnableCustomizeCustomerInsertScript.OptionsColumn.ReadOnly = True
        Me.colIsEnableCustomizeCustomerInsertScript.Width = 87
        '
        'colIsEnableCustomizeCustomerSelectScript
        '
        Me.colIsEnableCustomizeCustomerSelectScript.ColumnEdit = Me.chkIsActive
        Me.colIsEnableCustomizeCustomerSelectScript.FieldName = "IsEnableCustomizeCustomerSelectScript"
        Me.colIsEnableCustomizeCustomerSelectScript.MinWidth = 24
        Me.colIsEnableCustomizeCustomerSelectScript.Name = "colIsEnableCustomizeCustomerSelectScript"
        Me.colIsEnableCustomizeCustomerSelectScript.OptionsColumn.AllowEdit = False
        Me.colIsEnableCustomizeCustomerSelectScript.OptionsColumn.ReadOnly = True
        Me.colIsEnableCustomizeCustomerSelectScript.Width = 87
        '
        'SplitterControl1
        '
        Me.SplitterControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.SplitterControl1.Location = New System.Drawing.Point(0, 312)
        Me.SplitterControl1.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.SplitterControl1.Name = "SplitterControl1"
        Me.SplitterControl1.Size = New System.Drawing.Size(894, 12)
        Me.SplitterControl1.TabIndex = 1
        Me.SplitterControl1.TabStop = False
        '
        'pnlBottom
        '
        Me.pnlBottom.Controls.Add(Me.gcTask)
        Me.pnlBottom.Controls.Add(Me.SplitterControl2)
        Me.pnlBottom.Controls.Add(Me.gcTaskFixTime)
        Me.pnlBottom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlBottom.Location = New System.Drawing.Point(0, 324)
        Me.pnlBottom.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.pnlBottom.Name = "pnlBottom"
        Me.pnlBottom.Size = New System.Drawing.Size(894, 334)
        Me.pnlBottom.TabIndex = 2
        '
        'gcTask
        '
        Me.gcTask.Controls.Add(Me.grdTask)
        Me.gcTask.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gcTask.Location = New System.Drawing.Point(2, 2)
        Me.gcTask.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.gcTask.Name = "gcTask"
        Me.gcTask.Size = New System.Drawing.Size(606, 330)
        Me.gcTask.TabIndex = 0
        Me.gcTask.Text = "Tasks"
        '
        'grdTask
        '
        Me.grdTask.DataSource = Me.bsAcTask
        Me.grdTask.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdTask.EmbeddedNavigator.Buttons.NextPage.Visible = False
        Me.grdTask.EmbeddedNavigator.Buttons.PrevPage.Visible = False
        Me.grdTask.EmbeddedNavigator.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        GridLevelNode1.RelationName = "rel_Task_FixTime"
        Me.grdTask.LevelTree.Nodes.AddRange(New DevExpress.XtraGrid.GridLevelNode() {GridLevelNode1})
        Me.grdTask.Location = New System.Drawing.Point(2, 28)
        Me.grdTask.MainView = Me.gvTask
        Me.grdTask.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.grdTask.Name = "grdTask"
        Me.grdTask.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.chkExecuteDaily, Me.chkExecuteMonday, Me.chkExecuteTuesday, Me.chkExecuteWednesday, Me.chkExecuteThursday, Me.chkExecuteFriday, Me.chkExecuteSaturday, Me.chkExecuteSunday, Me.chkExecuteTimeOption, Me.rgExecuteTimeOption, Me.cboExecuteTimeOption, Me.txtExecuteRecurringInMinutes, Me.chkIsActiveTask, Me.cboTaskType, Me.mmCustomScripts})
        Me.grdTask.Size = New System.Drawing.Size(602, 300)
        Me.grdTask.TabIndex = 0
        Me.grdTask.UseEmbeddedNavigator = True
        Me.grdTask.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gvTask})
        '
        'bsAcTask
        '
        '
        'gvTask
        '
        Me.gvTask.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.colAcDBConnectionID1, Me.colAcTaskID, Me.colExecuteDaily, Me.colExecuteMonday, Me.colExecuteTuesday, Me.colExecuteWednesday, Me.colExecuteThursday, Me.colExecuteFriday, Me.colExecuteSaturday, Me.colExecuteSunday, Me.colExecuteTimeOption, Me.colExecuteRecurringInMinutes, Me.colIsActiveTask, Me.colTaskType, Me.colCustomScripts, Me.colTaskDescription})
        Me.gvTask.DetailHeight = 431
        Me.gvTask.GridControl = Me.grdTask
        Me.gvTask.Name = "gvTask"
        Me.gvTask.OptionsEditForm.PopupEditFormWidth = 933
        Me.gvTask.OptionsView.ColumnAutoWidth = False
        Me.gvTask.OptionsView.ShowButtonMode = DevExpress.XtraGrid.Views.Base.ShowButtonModeEnum.ShowForFocusedRow
        Me.gvTask.OptionsView.ShowDetailButtons = False
        Me.gvTask.OptionsView.ShowGroupPanel = False
        '
        'colAcDBConnectionID1
        '
        Me.colAcDBConnectionID1.FieldName = "AcDBConnectionID"
        Me.colAcDBConnectionID1.MinWidth = 23
        Me.colAcDBConnectionID1.Name = "colAcDBConnectionID1"
        Me.colAcDBConnectionID1.OptionsColumn.ReadOnly = True
        Me.colAcDBConnectionID1.Width = 87
        '
        'colAcTaskID
        '
        Me.colAcTaskID.FieldName = "AcTaskID"
        Me.colAcTaskID.MinWidth = 23
        Me.colAcTaskID.Name = "colAcTaskID"
        Me.colAcTaskID.OptionsColumn.ReadOnly = True
        Me.colAcTaskID.Width = 87
        '
        'colExecuteDaily
        '
        Me.colExecuteDaily.ColumnEdit = Me.chkExecuteDaily
        Me.colExecuteDaily.FieldName = "ExecuteDaily"
        Me.colExecuteDaily.MinWidth = 23
        Me.colExecuteDaily.Name = "colExecuteDaily"
        Me.colExecuteDaily.Visible = True
        Me.colExecuteDaily.VisibleIndex = 2
        Me.colExecuteDaily.Width = 87
        '
        'chkExecuteDaily
        '
        Me.chkExecuteDaily.AutoHeight = False
        Me.chkExecuteDaily.Name = "chkExecuteDaily"
        Me.chkExecuteDaily.ValueChecked = "Y"
        Me.chkExecuteDaily.ValueUnchecked = "N"
        '
        'colExecuteMonday
        '
        Me.colExecuteMonday.ColumnEdit = Me.chkExecuteMonday
        Me.colExecuteMonday.FieldName = "ExecuteMonday"
        Me.colExecuteMonday.MinWidth = 23
        Me.colExecuteMonday.Name = "colExecuteMonday"
        Me.colExecuteMonday.Visible = True
        Me.colExecuteMonday.VisibleIndex = 5
        Me.colExecuteMonday.Width = 87
        '
        'chkExecuteMonday
        '
        Me.chkExecuteMonday.AutoHeight = False
        Me.chkExecuteMonday.Name = "chkExecuteMonday"
        Me.chkExecuteMonday.ValueChecked = "Y"
        Me.chkExecuteMonday.ValueUnchecked = "N"
        '
        'colExecuteTuesday
        '
        Me.colExecuteTuesday.ColumnEdit = Me.chkExecuteTuesday
        Me.colExecuteTuesday.FieldName = "ExecuteTuesday"
        Me.colExecuteTuesday.MinWidth = 23
        Me.colExecuteTuesday.Name = "colExecuteTuesday"
        Me.colExecuteTuesday.Visible = True
        Me.colExecuteTuesday.VisibleIndex = 6
        Me.colExecuteTuesday.Width = 87
        '
        'chkExecuteTuesday
        '
        Me.chkExecuteTuesday.AutoHeight = False
        Me.chkExecuteTuesday.Name = "chkExecuteTuesday"
        Me.chkExecuteTuesday.ValueChecked = "Y"
        Me.chkExecuteTuesday.ValueUnchecked = "N"
        '
        'colExecuteWednesday
        '
        Me.colExecuteWednesday.ColumnEdit = Me.chkExecuteWednesday
        Me.colExecuteWednesday.FieldName = "ExecuteWednesday"
        Me.colExecuteWednesday.MinWidth = 23
        Me.colExecuteWednesday.Name = "colExecuteWednesday"
        Me.colExecuteWednesday.Visible = True
        Me.colExecuteWednesday.VisibleIndex = 7
        Me.colExecuteWednesday.Width = 87
        '
        'chkExecuteWednesday
        '
        Me.chkExecuteWednesday.AutoHeight = False
        Me.chkExecuteWednesday.Name = "chkExecuteWednesday"
        Me.chkExecuteWednesday.ValueChecked = "Y"
        Me.chkExecuteWednesday.ValueUnchecked = "N"
        '
        'colExecuteThursday
        '
        Me.colExecuteThursday.ColumnEdit = Me.chkExecuteThursday
        Me.colExecuteThursday.FieldName = "ExecuteThursday"
        Me.colExecuteThursday.MinWidth = 23
        Me.colExecuteThursday.Name = "colExecuteThursday"
        Me.colExecuteThursday.Visible = True
        Me.colExecuteThursday.VisibleIndex = 8
        Me.colExecuteThursday.Width = 87
        '
        'chkExecuteThursday
        '
        Me.chkExecuteThursday.AutoHeight = False
        Me.chkExecuteThursday.Name = "chkExecuteThursday"
        Me.chkExecuteThursday.ValueChecked = "Y"
        Me.chkExecuteThursday.ValueUnchecked = "N"
        '
        'colExecuteFriday
        '
        Me.colExecuteFriday.ColumnEdit = Me.chkExecuteFriday
        Me.colExecuteFriday.FieldName = "ExecuteFriday"
        Me.colExecuteFriday.MinWidth = 23
        Me.colExecuteFriday.Name = "colExecuteFriday"
        Me.colExecuteFriday.Visible = True
        Me.colExecuteFriday.VisibleIndex = 9
        Me.colExecuteFriday.Width = 87
        '
        'chkExecuteFriday
        '
        Me.chkExecuteFriday.AutoHeight = False
        Me.chkExecuteFriday.Name = "chkExecuteFriday"
        Me.chkExecuteFriday.ValueChecked = "Y"
        Me.chkExecuteFriday.ValueUnchecked = "N"
        '
        'colExecuteSaturday
        '
        Me.colExecuteSaturday.ColumnEdit = Me.chkExecuteSaturday
        Me.colExecuteSaturday.FieldName = "ExecuteSaturday"
        Me.colExecuteSaturday.MinWidth = 23
        Me.colExecuteSaturday.Name = "colExecuteSaturday"
        Me.colExecuteSaturday.Visible = True
        Me.colExecuteSaturday.VisibleIndex = 10
        Me.colExecuteSaturday.Width = 87
        '
        'chkExecuteSaturday
        '
        Me.chkExecuteSaturday.AutoHeight = False
        Me.chkExecuteSaturday.Name = "chkExecuteSaturday"
        Me.chkExecuteSaturday.ValueChecked = "Y"
        Me.chkExecuteSaturday.ValueUnchecked = "N"
        '
        'colExecuteSunday
        '
        Me.colExecuteSunday.ColumnEdit = Me.chkExecuteSunday
        Me.colExecuteSunday.FieldName = "ExecuteSunday"
        Me.colExecuteSunday.MinWidth = 23
        Me.colExecuteSunday.Name = "colExecuteSunday"
        Me.colExecuteSunday.Visible = True
        Me.colExecuteSunday.VisibleIndex = 11
        Me.colExecuteSunday.Width = 87
        '
        'chkExecuteSunday
        '
        Me.chkExecuteSunday.AutoHeight = False
        Me.chkExecuteSunday.Name = "chkExecuteSunday"
        Me.chkExecuteSunday.ValueChecked = "Y"
        Me.chkExecuteSunday.ValueUnchecked = "N"
        '
        'colExecuteTimeOption
        '
        Me.colExecuteTimeOption.ColumnEdit = Me.cboExecuteTimeOption
        Me.colExecuteTimeOption.FieldName = "ExecuteTimeOption"
        Me.colExecuteTimeOption.MinWidth = 23
        Me.colExecuteTimeOption.Name = "colExecuteTimeOption"
        Me.colExecuteTimeOption.Visible = True
        Me.colExecuteTimeOption.VisibleIndex = 3
        Me.colExecuteTimeOption.Width = 120
        '
        'cboExecuteTimeOption
        '
        Me.cboExecuteTimeOption.AutoHeight = False
        Me.cboExecuteTimeOption.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cboExecuteTimeOption.Items.AddRange(New Object() {"Recurring", "Fixed Time"})
        Me.cboExecuteTimeOption.Name = "cboExecuteTimeOption"
        Me.cboExecuteTimeOption.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        '
        'colExecuteRecurringInMinutes
        '
        Me.colExecuteRecurringInMinutes.ColumnEdit = Me.txtExecuteRecurringInMinutes
        Me.colExecuteRecurringInMinutes.FieldName = "ExecuteRecurringInMinutes"
        Me.colExecuteRecurringInMinutes.MinWidth = 23
        Me.colExecuteRecurringInMinutes.Name = "colExecuteRecurringInMinutes"
        Me.colExecuteRecurringInMinutes.Visible = True
        Me.colExecuteRecurringInMinutes.VisibleIndex = 4
        Me.colExecuteRecurringInMinutes.Width = 87
        '
        'txtExecuteRecurringInMinutes
        '
        Me.txtExecuteRecurringInMinutes.AutoHeight = False
        Me.txtExecuteRecurringInMinutes.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo, "", -1, True, False, False, EditorButtonImageOptions1, New DevExpress.Utils.KeyShortcut(System.Windows.Forms.Keys.None), SerializableAppearanceObject1, SerializableAppearanceObject2, SerializableAppearanceObject3, SerializableAppearanceObject4, "", Nothing, Nothing, DevExpress.Utils.ToolTipAnchor.Default)})
        Me.txtExecuteRecurringInMinutes.IsFloatValue = False
        Me.txtExecuteRecurringInMinutes.Mask.EditMask = "N00"
        Me.txtExecuteRecurringInMinutes.Name = "txtExecuteRecurringInMinutes"
        '
        'colIsActiveTask
        '
        Me.colIsActiveTask.ColumnEdit = Me.chkIsActiveTask
        Me.colIsActiveTask.FieldName = "IsActiveTask"
        Me.colIsActiveTask.MinWidth = 23
        Me.colIsActiveTask.Name = "colIsActiveTask"
        Me.colIsActiveTask.Visible = True
        Me.colIsActiveTask.VisibleIndex = 0
        Me.colIsActiveTask.Width = 87
        '
        'chkIsActiveTask
        '
        Me.chkIsActiveTask.AutoHeight = False
        Me.chkIsActiveTask.Name = "chkIsActiveTask"
        Me.chkIsActiveTask.ValueChecked = "Y"
        Me.chkIsActiveTask.ValueUnchecked = "N"
        '
        'colTaskType
        '
        Me.colTaskType.ColumnEdit = Me.cboTaskType
        Me.colTaskType.FieldName = "TaskType"
        Me.colTaskType.MinWidth = 23
        Me.colTaskType.Name = "colTaskType"
        Me.colTaskType.Visible = True
        Me.colTaskType.VisibleIndex = 1
        Me.colTaskType.Width = 350
        '
        'cboTaskType
        '
        Me.cboTaskType.Appearance.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.cboTaskType.Appearance.Options.UseFont = True
        Me.cboTaskType.AppearanceDisabled.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.cboTaskType.AppearanceDisabled.Options.UseFont = True
        Me.cboTaskType.AppearanceDropDown.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.cboTaskType.AppearanceDropDown.Options.UseFont = True
        Me.cboTaskType.AppearanceFocused.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.cboTaskType.AppearanceFocused.Options.UseFont = True
        Me.cboTaskType.AppearanceReadOnly.Font = New System.Drawing.Font("Tahoma", 10.0!)
        Me.cboTaskType.AppearanceReadOnly.Options.UseFont = True
        Me.cboTaskType.AutoHeight = False
        Me.cboTaskType.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.cboTaskType.DropDownRows = 15
        Me.cboTaskType.Items.AddRange(New Object() {"Post Pending Cash Sales", "Post Pending Other Documents", "Post Deferred Stock Cost", "Recalculate Stock Balance", "Recalculate Customer Balance", "Recalculate Member Points", "Reindex Database", "Refresh Lazada Sync Access Token", "Refresh Boost API Token", "Download CalteVan Products", "Download CalteVan Orders", "Generate CalteVan Customer Invoice", "Download CalteVan Customers", "Sync CalteVan Quantity", "Download Lazada Products", "Download Lazada Orders", "Generate Lazada Customer Invoice", "Sync Lazada Quantity", "Download Shopee Products", "Download Shopee Orders", "Generate Shopee Customer Invoice", "Sync Shopee Quantity", "Refresh Shopee Access Token", "Custom Scripts", "Export Data (Excel)", "Export Data (CSV)", "Sync Supplier", "Sync Customer", "Sync Stock", "Sync Stock BOM", "Sync Stock Matrix", "Sync Stock Image", "Sync POS Purchase History Source", "Sync Account", "Sync Stock Supplier", "Norneno Sales Data Interface", "Norneno Inventory Snapshot Data Interface", "SQLACC_UPLOAD_AGENT", "SQLACC_UPLOAD_AREA", "SQLACC_UPLOAD_CURRENCY", "SQLACC_UPLOAD_TERM", "SQLACC_UPLOAD_PROJECT", "SQLACC_UPLOAD_COMPANY_CATEGORY", "SQLACC_UPLOAD_CUSTOMER", "SQLACC_DOWNLOAD_AGENT", "SQLACC_DOWNLOAD_AREA", "SQLACC_DOWNLOAD_CURRENCY", "SQLACC_DOWNLOAD_STOCK_GROUP", "SQLACC_DOWNLOAD_TARIFF", "SQLACC_DOWNLOAD_TERM", "SQLACC_DOWNLOAD_STOCK", "SQLACC_DOWNLOAD_STOCK_CUSTOM_01", "SQLACC_UPLOAD_CASH_SALES", "SQLACC_UPLOAD_CASH_SALES_CUSTOM_01", "SQLACC_UPLOAD_CUSTOMER_INVOICE", "SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01", "SQLACC_UPLOAD_STOCK_TRANSFER", "SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01", "SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE", "SQLACC_DOWNLOAD_CUSTOMER", "SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01", "SQLACC_DOWNLOAD_COMPANY_CATEGORY", "SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01", "WMSBCS_EXPORT_SUPPLIER", "WMSBCS_EXPORT_CUSTOMER", "WMSBCS_EXPORT_LOCATION", "WMSBCS_EXPORT_STOCK", "WMSBCS_EXPORT_STOCK_FULL", "WMSBCS_EXPORT_PURCHASE_ORDER", "WMSBCS_EXPORT_PURCHASE_ORDER_VOID", "WMSBCS_EXPORT_STOCK_TRANSIT", "WMSBCS_EXPORT_PURCHASE_REQUISITION", "WMSBCS_EXPORT_PURCHASE_REQUISITION_VOID", "WMSBCS_EXPORT_SALES_ORDER", "WMSBCS_EXPORT_SALES_ORDER_VOID", "WMSBCS_EXPORT_CUSTOMER_CREDIT_NOTE", "WMSBCS_EXPORT_CUSTOMER_INVOICE", "WMSBCS_IMPORT_SUPPLIER_GRN", "WMSBCS_IMPORT_CUSTOMER_CREDIT_NOTE", "WMSBCS_IMPORT_STOCK_TRANSFER_IBTC", "WMSBCS_IMPORT_STOCK_TRANSIT_IBTC", "WMSBCS_IMPORT_STOCK_TRANSIT_PR", "WMSBCS_IMPORT_CUSTOMER_DO_INTERCO", "WMSBCS_IMPORT_SUPPLIER_GRTN_RTS", "WMSBCS_IMPORT_CUSTOMER_DO_INV", "WMSBCS_IMPORT_STOCK_TRANSFER_WLT", "WMSBCS_IMPORT_STOCK_ADJUSTMENT", "WMSBCS_IMPORT_STOCK_TAKE", "WMSBCS_IMPORT_STOCK_TRANSFER_ZALVENIX", "WMSBCS_IMPORT_STOCK_TRANSIT_ZALVENIX", "WMSBCS_IMPORT_SUPPLIER_PR_ORP", "WMSBCS_IMPORT_SUPPLIER_GRN_ZALVENIX_INTERCO", "WMSBCS_IMPORT_CUSTOMER_INV_ZALVENIX_INTERCO", "BILL-X Upload New Price Products", "SHOPPE2GO Upload New Price Products", "SHOPPE2GO Upload Products Quantity From Excel", "Export Lazada Products to Excel", "Export Shopee Products to Excel", "Sync Lazada Quantity from Excel", "Sync Shopee Quantity from Excel", "Send Scheduled Emails", "Sync Customer Shipping Address", "Download O2O Ecommerce Products", "Download O2O Ecommerce Orders", "Generate O2O Ecommerce Customer Invoice", "LANRONEX_IMPORT_STOCK", "LANRONEX_IMPORT_STOCK_FULL", "LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE", "LANRONEX_EXPORT_POS_SALES", "LANRONEX_EXPORT_POS_SALES_CONFIRM", "Download CalteVan ERP Items", "Download CalteVan ERP Items Delta", "Download CalteVan ERP Products", "Download CalteVan ERP Products Delta", "Download CalteVan ERP Orders", "Download CalteVan ERP Orders Delta", "Generate CalteVan ERP Sales Order", "Generate CalteVan ERP Customer Invoice", "Sync CalteVan ERP Stock Adjustment", "QUAVILOR_OMS_SH_SEND_QUANTITY", "QUAVILOR_OMS_SH_RECEIVE_POS_TOKEN", "BI_ETL_PROJECT", "Refresh TikTok Access Token", "Download TikTok Products", "Download TikTok Orders", "Sync TikTok Quantity", "Generate TikTok Customer Invoice", "RFID Antz Post Mark Sold", "RFID Antz Post Sales Return", "RFID Antz Post E-Commerce Order", "RFID Antz Post Distribution Order", "MYWAVE_POWERBI_FINANCE_ACCOMPANY", "MYWAVE_POWERBI_FINANCE_ACLOCATION", "MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT", "MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB", "MYWAVE_POWERBI_FINANCE_ACFISCALYEAR", "MYWAVE_POWERBI_FINANCE_ACFISCALMONTH", "MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE", "MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE", "MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART", "MYWAVE_POWERBI_FINANCE_ACCUSTOMER", "MYWAVE_POWERBI_FINANCE_ACSUPPLIER", "MYWAVE_POWERBI_FINANCE_ACACCOUNTSTOCKLINK", "MYWAVE_POWERBI_FINANCE_ACACCOUNTFIXEDASSETLINK", "MYWAVE_POWERBI_FINANCE_ACACCOUNTOPENBALANCE", "MYWAVE_POWERBI_FINANCE_ACCUSOPENBALANCE", "MYWAVE_POWERBI_FINANCE_ACSUPOPENBALANCE", "MYWAVE_POWERBI_FINANCE_ACACCOUNTSTOCKBALANCE", "MYWAVE_POWERBI_FINANCE_ACACOUNTGLDETAIL", "ALROVIK_UPLOAD_POS_SALES", "ALROVIK_UPLOAD_POINT_REDEMPTION", "ALROVIK_REQUEST_SALES_RECON", "ALROVIK_IMPORT_STOCK", "ALROVIK_STOCK_MASTER_INTEGRATION", "ALROVIK_STOCK_COST_INTEGRATION", "ALROVIK_STOCK_PRICE_INTEGRATION", "ALROVIK_STOCK_BALANCE_INTEGRATION", "ALROVIK_STOCK_MOVEMENT_INTEGRATION", "SEND SCHEDULED WHATSAPP", "EINVOICE_TIN_VALIDATION_COMPANY", "EINVOICE_TIN_VALIDATION_LOCATION", "EINVOICE_TIN_VALIDATION_CUSTOMER", "EINVOICE_TIN_VALIDATION_SUPPLIER", "EINVOICE_TIN_VALIDATION_ALL", "EINVOICE_CONSOLIDATE_GENERATE", "EINVOICE_DOCUMENTS_SUBMIT", "EINVOICE_DOCUMENTS_GET_SUBMISSION", "EINVOICE_DOCUMENTS_CANCEL", "EINVOICE_EMAIL_CUSTOMER_INVOICE", "EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE", "EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE", "EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE", "EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT", "EINVOICE_EMAIL_CUSTOMER_RECEIPT", "EINVOICE_EMAIL_CASH_SALES", "CA_IMPORT_CUS_INVOICE", "CA_IMPORT_CUS_REFUND_NOTE", "DALLETOR_IMPORT_LOCATION", "DALLETOR_IMPORT_CUSTOMER", "DALLETOR_IMPORT_SUPPLIER", "DALLETOR_IMPORT_STOCK", "DALLETOR_IMPORT_STOCK_HIERARCHY", "DALLETOR_IMPORT_CASH_SALES_IVENDPOS", "DALLETOR_IMPORT_CASH_SALES_SHOPIFY", "VALTERIA_IMPORT_CUS_INVOICE", "VALTERIA_IMPORT_CUS_CREDIT_NOTE", "VALTERIA_IMPORT_CUS_DEBIT_NOTE", "Update_Stock_Company_Quantity_Minimum_Level", "XILNEX_DOWNLOAD_ALL_LOCATION", "XILNEX_SYNC_CASHSALES", "XILNEX_UPLOAD_SALES_INVOICE", "RENDATIX_IMPORT_CUS_CASH_SALES", "BRIDADOR_IMPORT_CUS_CASH_SALES", "AUTO_REPLENISH_DOCUMENT", "DORVITIA_IMPORT_STOCK", "DORVITIA_IMPORT_CUS_INVOICE", "DORVITIA_IMPORT_CUS_CREDIT_NOTE", "DORVITIA_IMPORT_CUS_DEBIT_NOTE", "AUTO_APPROVAL_CUT_OFF", "MELDARIA_IMPORT_CUS_INVOICE", "MELDARIA_IMPORT_CUS_CREDIT_NOTE", "MELDARIA_IMPORT_CUS_DEBIT_NOTE", "MELDARIA_IMPORT_SUP_INVOICE", "MELDARIA_IMPORT_SUP_CREDIT_NOTE", "MELDARIA_IMPORT_SUP_DEBIT_NOTE", "WELVIZO_IMPORT_CUS_CASH_SALES", "WELVIZO_IMPORT_CUS_INVOICE", "WELVIZO_IMPORT_CUS_CREDIT_NOTE", "BRAVATEC_IMPORT_CUS_INVOICE", "BRAVATEC_IMPORT_CUS_CREDIT_NOTE", "BRAVATEC_IMPORT_CUS_DEBIT_NOTE", "BRAVATEC_IMPORT_SUP_INVOICE", "BRAVATEC_IMPORT_SUP_CREDIT_NOTE", "BRAVATEC_IMPORT_SUP_DEBIT_NOTE", "SYLANOR_IMPORT_CUSTOMER", "SYLANOR_IMPORT_CUS_INVOICE", "SYLANOR_IMPORT_CUS_CREDIT_NOTE", "SYLANOR_IMPORT_CUS_DEBIT_NOTE", "SYLANOR_IMPORT_SUPPLIER", "SYLANOR_IMPORT_SUP_INVOICE", "SYLANOR_IMPORT_SUP_CREDIT_NOTE", "SYLANOR_IMPORT_SUP_DEBIT_NOTE", "EVVALOR_IMPORT_CUS_DEBIT_NOTE", "BRAVETOR_IMPORT_CUSTOMER", "BRAVETOR_IMPORT_CUS_INVOICE", "BRAVETOR_IMPORT_CUS_CREDIT_NOTE", "BRAVETOR_IMPORT_CUS_DEBIT_NOTE", "BRAVETOR_IMPORT_SUPPLIER", "BRAVETOR_IMPORT_SUP_INVOICE", "BRAVETOR_IMPORT_SUP_CREDIT_NOTE", "BRAVETOR_IMPORT_SUP_DEBIT_NOTE", "RENDATIX_IMPORT_CUSTOMER", "RENDATIX_IMPORT_CUS_INVOICE", "RENDATIX_IMPORT_CUS_CREDIT_NOTE", "RENDATIX_IMPORT_CUS_DEBIT_NOTE", "RENDATIX_IMPORT_SUPPLIER", "RENDATIX_IMPORT_SUP_INVOICE", "RENDATIX_IMPORT_SUP_CREDIT_NOTE", "RENDATIX_IMPORT_SUP_DEBIT_NOTE", "FENNEVEX_IMPORT_CUS_INVOICE", "FENNEVEX_IMPORT_CUS_CREDIT_NOTE", "FENNEVEX_IMPORT_CUS_DEBIT_NOTE", "Create_CalteVanERP_PurchaseOrder", "MELMERIO_IMPORT_CUSTOMER", "MELMERIO_IMPORT_CUS_INVOICE", "MELMERIO_IMPORT_CASH_SALES", "MELMERIO_IMPORT_CUS_CREDIT_NOTE", "MELMERIO_IMPORT_CUS_DEBIT_NOTE", "MELMERIO_IMPORT_SUPPLIER", "MELMERIO_IMPORT_SUP_INVOICE", "MELMERIO_IMPORT_SUP_CREDIT_NOTE", "MELMERIO_IMPORT_SUP_DEBIT_NOTE", "AUTO_VOID_ALL_EXPIRED_PO", "PROCESS_SCHEDULED_STOCK_PRICE_UPDATER", "PROCESS_PROMOTION_PRICE_IMPACT_SWEEP", "GRABMART_REFRESH_TOKEN", "NOTICE_GRABMART_NEW_MENU_GET_FROM_DYNAMOD", "UPLOAD_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD", "UPDATE_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD", "DELETE_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD", "UPDATE_GRABMART_MENU_ITEM", "UPDATE_GRABMART_MENU_ITEM_MODIFIER", "GRABFOOD_REFRESH_TOKEN", "GRABFOOD_MENU_SYNC_STATE", "UPDATE_GRABFOOD_MENU_ITEM", "UPDATE_GRABFOOD_MENU_ITEM_MODIFIER", "UPLOAD_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD", "UPDATE_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD", "DELETE_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD", "NOTICE_GRABFOOD_NEW_MENU_GET_FROM_DYNAMOD", "SSP_FILE_SYNC", "SHOPIFY_REFRESH_ACCESS_TOKEN", "SHOPIFY_DOWNLOAD_PRODUCTS", "SHOPIFY_DOWNLOAD_ORDERS", "SHOPIFY_SYNC_QUANTITY", "SHOPIFY_GENERATE_CUS_INVOICE", "APPROVAL_EMAIL"})
        Me.cboTaskType.Name = "cboTaskType"
        Me.cboTaskType.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor
        '
        'colCustomScripts
        '
        Me.colCustomScripts.ColumnEdit = Me.mmCustomScripts
        Me.colCustomScripts.FieldName = "CustomScripts"
        Me.colCustomScripts.MinWidth = 23
        Me.colCustomScripts.Name = "colCustomScripts"
        Me.colCustomScripts.Visible = True
        Me.colCustomScripts.VisibleIndex = 12
        Me.colCustomScripts.Width = 106
        '
        'mmCustomScripts
        '
        Me.mmCustomScripts.AutoHeight = False
        Me.mmCustomScripts.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.mmCustomScripts.Name = "mmCustomScripts"
        Me.mmCustomScripts.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.mmCustomScripts.WordWrap = False
        '
        'colTaskDescription
        '
        Me.colTaskDescription.FieldName = "TaskDescription"
        Me.colTaskDescription.MinWidth = 23
        Me.colTaskDescription.Name = "colTaskDescription"
        Me.colTaskDescription.Visible = True
        Me.colTaskDescription.VisibleIndex = 13
        Me.colTaskDescription.Width = 350
        '
        'chkExecuteTimeOption
        '
        Me.chkExecuteTimeOption.AutoHeight = False
        Me.chkExecuteTimeOption.Name = "chkExecuteTimeOption"
        '
        'rgExecuteTimeOption
        '
        Me.rgExecuteTimeOption.Items.AddRange(New DevExpress.XtraEditors.Controls.RadioGroupItem() {New DevExpress.XtraEditors.Controls.RadioGroupItem("Recurring", "Recurring"), New DevExpress.XtraEditors.Controls.RadioGroupItem("Fixed Time", "Fixed Time")})
        Me.rgExecuteTimeOption.Name = "rgExecuteTimeOption"
        '
        'SplitterControl2
        '
        Me.SplitterControl2.Dock = System.Windows.Forms.DockStyle.Right
        Me.SplitterControl2.Location = New System.Drawing.Point(608, 2)
        Me.SplitterControl2.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.SplitterControl2.Name = "SplitterControl2"
        Me.SplitterControl2.Size = New System.Drawing.Size(12, 330)
        Me.SplitterControl2.TabIndex = 1
        Me.SplitterControl2.TabStop = False
        '
        'gcTaskFixTime
        '
        Me.gcTaskFixTime.Controls.Add(Me.grdTaskFixTime)
        Me.gcTaskFixTime.Dock = System.Windows.Forms.DockStyle.Right
        Me.gcTaskFixTime.Location = New System.Drawing.Point(620, 2)
        Me.gcTaskFixTime.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.gcTaskFixTime.Name = "gcTaskFixTime"
        Me.gcTaskFixTime.Size = New System.Drawing.Size(272, 330)
        Me.gcTaskFixTime.TabIndex = 3
        Me.gcTaskFixTime.Text = "Fixed Time Setttings"
        '
        'grdTaskFixTime
        '
        Me.grdTaskFixTime.DataSource = Me.bsAcTaskFixTime
        Me.grdTaskFixTime.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdTaskFixTime.EmbeddedNavigator.Buttons.NextPage.Visible = False
        Me.grdTaskFixTime.EmbeddedNavigator.Buttons.PrevPage.Visible = False
        Me.grdTaskFixTime.EmbeddedNavigator.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.grdTaskFixTime.Location = New System.Drawing.Point(2, 28)
        Me.grdTaskFixTime.MainView = Me.gvTaskFixTime
        Me.grdTaskFixTime.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.grdTaskFixTime.Name = "grdTaskFixTime"
        Me.grdTaskFixTime.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.chkIsActiveFixTime, Me.txtFixTime})
        Me.grdTaskFixTime.Size = New System.Drawing.Size(268, 300)
        Me.grdTaskFixTime.TabIndex = 0
        Me.grdTaskFixTime.UseEmbeddedNavigator = True
        Me.grdTaskFixTime.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gvTaskFixTime})
        '
        'bsAcTaskFixTime
        '
        '
        'gvTaskFixTime
        '
        Me.gvTaskFixTime.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.colAcDBConnectionID2, Me.colAcTaskID1, Me.colAcTaskFixTimeID, Me.colFixTime, Me.colIsActiveFixTime})
        Me.gvTaskFixTime.DetailHeight = 431
        Me.gvTaskFixTime.GridControl = Me.grdTaskFixTime
        Me.gvTaskFixTime.Name = "gvTaskFixTime"
        Me.gvTaskFixTime.OptionsEditForm.PopupEditFormWidth = 933
        Me.gvTaskFixTime.OptionsView.ShowDetailButtons = False
        Me.gvTaskFixTime.OptionsView.ShowGroupPanel = False
        '
        'colAcDBConnectionID2
        '
        Me.colAcDBConnectionID2.FieldName = "AcDBConnectionID"
        Me.colAcDBConnectionID2.MinWidth = 23
        Me.colAcDBConnectionID2.Name = "colAcDBConnectionID2"
        Me.colAcDBConnectionID2.OptionsColumn.ReadOnly = True
        Me.colAcDBConnectionID2.Width = 87
        '
        'colAcTaskID1
        '
        Me.colAcTaskID1.FieldName = "AcTaskID"
        Me.colAcTaskID1.MinWidth = 23
        Me.colAcTaskID1.Name = "colAcTaskID1"
        Me.colAcTaskID1.OptionsColumn.ReadOnly = True
        Me.colAcTaskID1.Width = 87
        '
        'colAcTaskFixTimeID
        '
        Me.colAcTaskFixTimeID.FieldName = "AcTaskFixTimeID"
        Me.colAcTaskFixTimeID.MinWidth = 23
        Me.colAcTaskFixTimeID.Name = "colAcTaskFixTimeID"
        Me.colAcTaskFixTimeID.OptionsColumn.ReadOnly = True
        Me.colAcTaskFixTimeID.Width = 87
        '
        'colFixTime
        '
        Me.colFixTime.ColumnEdit = Me.txtFixTime
        Me.colFixTime.FieldName = "FixTime"
        Me.colFixTime.MinWidth = 23
        Me.colFixTime.Name = "colFixTime"
        Me.colFixTime.Visible = True
        Me.colFixTime.VisibleIndex = 0
        Me.colFixTime.Width = 87
        '
        'txtFixTime
        '
        Me.txtFixTime.AutoHeight = False
        Me.txtFixTime.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.txtFixTime.Name = "txtFixTime"
        '
        'colIsActiveFixTime
        '
        Me.colIsActiveFixTime.ColumnEdit = Me.chkIsActiveFixTime
        Me.colIsActiveFixTime.FieldName = "IsActiveFixTime"
        Me.colIsActiveFixTime.MinWidth = 23
        Me.colIsActiveFixTime.Name = "colIsActiveFixTime"
        Me.colIsActiveFixTime.Visible = True
        Me.colIsActiveFixTime.VisibleIndex = 1
        Me.colIsActiveFixTime.Width = 87
        '
        'chkIsActiveFixTime
        '
        Me.chkIsActiveFixTime.AutoHeight = False
        Me.chkIsActiveFixTime.Name = "chkIsActiveFixTime"
        Me.chkIsActiveFixTime.ValueChecked = "Y"
        Me.chkIsActiveFixTime.ValueUnchecked = "N"
        '
        'PanelControl1
        '
        Me.PanelControl1.Controls.Add(Me.txtNotificationLabel)
        Me.PanelControl1.Controls.Add(Me.LabelControl1)
        Me.PanelControl1.Controls.Add(Me.btnAddSubsidiaryCompanyConnection)
        Me.PanelControl1.Controls.Add(Me.btnClose)
        Me.PanelControl1.Controls.Add(Me.btnSave)
        Me.PanelControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelControl1.Location = New System.Drawing.Point(0, 0)
        Me.PanelControl1.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.PanelControl1.Name = "PanelControl1"
        Me.PanelControl1.Size = New System.Drawing.Size(894, 89)
        Me.PanelControl1.TabIndex = 3
        '
        'txtNotificationLabel
        '
        Me.txtNotificationLabel.Location = New System.Drawing.Point(458, 57)
        Me.txtNotificationLabel.Margin = New System.Windows.Forms.Padding(4)
        Me.txtNotificationLabel.Name = "txtNotificationLabel"
        Me.txtNotificationLabel.Properties.MaxLength = 15
        Me.txtNotificationLabel.Size = New System.Drawing.Size(225, 22)
        Me.txtNotificationLabel.TabIndex = 5
        '
        'LabelControl1
        '
        Me.LabelControl1.Location = New System.Drawing.Point(458, 33)
        Me.LabelControl1.Margin = New System.Windows.Forms.Padding(4)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(97, 16)
        Me.LabelControl1.TabIndex = 4
        Me.LabelControl1.Text = "Notification Label"
        '
        'btnAddSubsidiaryCompanyConnection
        '
        Me.btnAddSubsidiaryCompanyConnection.ImageOptions.Image = CType(resources.GetObject("btnAddSubsidiaryCompanyConnection.ImageOptions.Image"), System.Drawing.Image)
        Me.btnAddSubsidiaryCompanyConnection.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnAddSubsidiaryCompanyConnection.Location = New System.Drawing.Point(124, 7)
        Me.btnAddSubsidiaryCompanyConnection.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.btnAddSubsidiaryCompanyConnection.Name = "btnAddSubsidiaryCompanyConnection"
        Me.btnAddSubsidiaryCompanyConnection.Size = New System.Drawing.Size(313, 74)
        Me.btnAddSubsidiaryCompanyConnection.TabIndex = 3
        Me.btnAddSubsidiaryCompanyConnection.Text = "Configure as Subsidiary Company Connection"
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.ImageOptions.Image = CType(resources.GetObject("btnClose.ImageOptions.Image"), System.Drawing.Image)
        Me.btnClose.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnClose.Location = New System.Drawing.Point(792, 7)
        Me.btnClose.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(88, 74)
        Me.btnClose.TabIndex = 2
        Me.btnClose.Text = "Close"
        '
        'btnSave
        '
        Me.btnSave.ImageOptions.Image = CType(resources.GetObject("btnSave.ImageOptions.Image"), System.Drawing.Image)
        Me.btnSave.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.MiddleCenter
        Me.btnSave.Location = New System.Drawing.Point(14, 7)
        Me.btnSave.Margin = New System.Windows.Forms.Padding(4, 2, 4, 2)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(88, 74)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "Save"
        '
        'dpm20010DatabaseAndTaskSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.ClientSize = New System.Drawing.Size(894, 658)
        Me.Controls.Add(Me.pnlBottom)
        Me.Controls.Add(Me.SplitterControl1)
        Me.Controls.Add(Me.gcDBConnection)
        Me.Controls.Add(Me.PanelControl1)
        Me.IconOptions.Icon = CType(resources.GetObject("dpm20010DatabaseAndTaskSetup.IconOptions.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(5)
        Me.MinimizeBox = False
        Me.Name = "dpm20010DatabaseAndTaskSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Configure Database Connection and Tasks"
        CType(Me.gcDBConnection, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gcDBConnection.ResumeLayout(False)
        CType(Me.grdDBConnection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.bsAcDBConnection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dsMaster, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtAcDBConnection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtAcTask, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtAcTaskFixTime, System.ComponentModel.ISupportInitialize).EndInit()
        ' Bound once the data set has its tables: under Mono a BindingSource drops a DataMember
        ' that its data set does not hold yet, and a Sort on it throws.
        Me.bsAcDBConnection.DataMember = FTableDBConnection
        Me.bsAcDBConnection.DataSource = Me.dsMaster
        Me.bsAcTask.DataMember = "rel_Connection_Task"
        Me.bsAcTask.DataSource = Me.bsAcDBConnection
        Me.bsAcTaskFixTime.DataMember = "rel_Task_FixTime"
        Me.bsAcTaskFixTime.DataSource = Me.bsAcTask
        CType(Me.gvDBConnection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkIsActive, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkDBIsIntegratedSecurity, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ribtnConnectionString, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockCost, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockReferenceCost, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockCostingMethod, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockCost, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockReferenceCost, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockCostingMethod, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockIsActive, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockAlertLevel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockReorderLevel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeGLDistribution, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockCommissionSetting, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockExtraRemark, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockISBN, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockNotes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockBrand, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockGroup, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockCategory, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockColor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockUDGroup1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockUDGroup2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockUDGroup3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pnlBottom, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlBottom.ResumeLayout(False)
        CType(Me.gcTask, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gcTask.ResumeLayout(False)
        CType(Me.grdTask, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.bsAcTask, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gvTask, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkExecuteDaily, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkExecuteMonday, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkExecuteTuesday, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkExecuteWednesday, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkExecuteThursday, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkExecuteFriday, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkExecuteSaturday, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkExecuteSunday, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cboExecuteTimeOption, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtExecuteRecurringInMinutes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkIsActiveTask, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cboTaskType, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.mmCustomScripts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkExecuteTimeOption, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.rgExecuteTimeOption, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gcTaskFixTime, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gcTaskFixTime.ResumeLayout(False)
        CType(Me.grdTaskFixTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.bsAcTaskFixTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gvTaskFixTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtFixTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkIsActiveFixTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PanelControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelControl1.ResumeLayout(False)
        Me.PanelControl1.PerformLayout()
        CType(Me.txtNotificationLabel.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
