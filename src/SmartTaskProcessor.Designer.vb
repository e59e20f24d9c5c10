Partial Class SmartTaskProcessor
    Inherits DevExpress.XtraEditors.XtraUserControl

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SmartTaskProcessor))
        Me.gcPlannedTask = New DevExpress.XtraEditors.GroupControl()
        Me.gcTaskQueue = New DevExpress.XtraGrid.GridControl()
        Me.bsTaskQueue = New System.Windows.Forms.BindingSource(Me.components)
        Me.dsTaskQueue = New System.Data.DataSet()
        Me.dtTaskQueue = New System.Data.DataTable()
        Me.DataColumn30 = New System.Data.DataColumn()
        Me.DataColumn31 = New System.Data.DataColumn()
        Me.DataColumn32 = New System.Data.DataColumn()
        Me.DataColumn33 = New System.Data.DataColumn()
        Me.DataColumn34 = New System.Data.DataColumn()
        Me.DataColumn35 = New System.Data.DataColumn()
        Me.DataColumn36 = New System.Data.DataColumn()
        Me.DataColumn37 = New System.Data.DataColumn()
        Me.DataColumn38 = New System.Data.DataColumn()
        Me.DataColumn40 = New System.Data.DataColumn()
        Me.DataColumn41 = New System.Data.DataColumn()
        Me.DataColumn42 = New System.Data.DataColumn()
        Me.DataColumn43 = New System.Data.DataColumn()
        Me.DataColumn44 = New System.Data.DataColumn()
        Me.DataColumn72 = New System.Data.DataColumn()
        Me.DataColumn73 = New System.Data.DataColumn()
        Me.DataColumn74 = New System.Data.DataColumn()
        Me.DataColumn75 = New System.Data.DataColumn()
        Me.DataColumn76 = New System.Data.DataColumn()
        Me.DataColumn77 = New System.Data.DataColumn()
        Me.DataColumn78 = New System.Data.DataColumn()
        Me.DataColumn79 = New System.Data.DataColumn()
        Me.DataColumn80 = New System.Data.DataColumn()
        Me.DataColumn81 = New System.Data.DataColumn()
        Me.DataColumn82 = New System.Data.DataColumn()
        Me.DataColumn83 = New System.Data.DataColumn()
        Me.DataColumn84 = New System.Data.DataColumn()
        Me.DataColumn85 = New System.Data.DataColumn()
        Me.DataColumn86 = New System.Data.DataColumn()
        Me.DataColumn87 = New System.Data.DataColumn()
        Me.DataColumn88 = New System.Data.DataColumn()
        Me.DataColumn89 = New System.Data.DataColumn()
        Me.DataColumn90 = New System.Data.DataColumn()
        Me.DataColumn91 = New System.Data.DataColumn()
        Me.DataColumn92 = New System.Data.DataColumn()
        Me.DataColumn93 = New System.Data.DataColumn()
        Me.DataColumn94 = New System.Data.DataColumn()
        Me.DataColumn95 = New System.Data.DataColumn()
        Me.DataColumn97 = New System.Data.DataColumn()
        Me.DataColumn100 = New System.Data.DataColumn()
        Me.DataColumn101 = New System.Data.DataColumn()
        Me.DataColumn102 = New System.Data.DataColumn()
        Me.DataColumn108 = New System.Data.DataColumn()
        Me.DataColumn109 = New System.Data.DataColumn()
        Me.DataColumn118 = New System.Data.DataColumn()
        Me.DataColumn119 = New System.Data.DataColumn()
        Me.DataColumn120 = New System.Data.DataColumn()
        Me.DataColumn121 = New System.Data.DataColumn()
        Me.DataColumn122 = New System.Data.DataColumn()
        Me.DataColumn123 = New System.Data.DataColumn()
        Me.DataColumn124 = New System.Data.DataColumn()
        Me.DataColumn125 = New System.Data.DataColumn()
        Me.DataColumn130 = New System.Data.DataColumn()
        Me.DataColumn131 = New System.Data.DataColumn()
        Me.DataColumn132 = New System.Data.DataColumn()
        Me.DataColumn133 = New System.Data.DataColumn()
        Me.dtTaskVersionCompatible = New System.Data.DataTable()
        Me.DataColumn96 = New System.Data.DataColumn()
        Me.DataColumn98 = New System.Data.DataColumn()
        Me.DataColumn99 = New System.Data.DataColumn()
        Me.gvTaskQueue = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.colTaskOrderID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colAcTaskID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colTaskType = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colCustomScripts = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colDBConnectionString = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colTaskTime = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colIsProcessed = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkIsProcessed = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colProcessTime = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colTaskRecordID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colTaskDescription = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colAcDBConnectionName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colDBInstanceName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colDBDatabaseName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colExecuteTimeOption = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colAcClientSocketSubCompID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colAcDBConnectionID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colBranchAcCompanyID = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colCopyIfChangeGLDistribution = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeGLDistribution = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockAlertLevel = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockAlertLevel = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockCommissionSetting = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockCommissionSetting = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockCost = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockCost = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockExtraRemark = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockExtraRemark = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockIsActive = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockIsActive = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockISBN = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockISBN = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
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
        Me.colCopyIfChangeStockReorderLevel = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockReorderLevel = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfNewStockCost = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfNewStockCost = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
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
        Me.colParentDBConnectionString = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colParentDBDatabaseName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colParentDBInstanceName = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.colCopyIfChangeStockNotes = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockNotes = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockReferenceCost = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockReferenceCost = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfNewStockReferenceCost = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfNewStockReferenceCost = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfNewStockCostingMethod = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfNewStockCostingMethod = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.colCopyIfChangeStockCostingMethod = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.chkCopyIfChangeStockCostingMethod = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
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
        Me.gcLog = New DevExpress.XtraEditors.GroupControl()
        Me.gcProcessLog = New DevExpress.XtraEditors.GroupControl()
        Me.mmProcessLog = New DevExpress.XtraEditors.MemoEdit()
        Me.SplitterControl2 = New DevExpress.XtraEditors.SplitterControl()
        Me.gcErrorLog = New DevExpress.XtraEditors.GroupControl()
        Me.mmErrorLog = New DevExpress.XtraEditors.MemoEdit()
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
        Me.DataColumn103 = New System.Data.DataColumn()
        Me.DataColumn104 = New System.Data.DataColumn()
        Me.DataColumn105 = New System.Data.DataColumn()
        Me.DataColumn106 = New System.Data.DataColumn()
        Me.DataColumn107 = New System.Data.DataColumn()
        Me.DataColumn110 = New System.Data.DataColumn()
        Me.DataColumn111 = New System.Data.DataColumn()
        Me.DataColumn112 = New System.Data.DataColumn()
        Me.DataColumn113 = New System.Data.DataColumn()
        Me.DataColumn114 = New System.Data.DataColumn()
        Me.DataColumn115 = New System.Data.DataColumn()
        Me.DataColumn116 = New System.Data.DataColumn()
        Me.DataColumn117 = New System.Data.DataColumn()
        Me.DataColumn126 = New System.Data.DataColumn()
        Me.DataColumn127 = New System.Data.DataColumn()
        Me.DataColumn128 = New System.Data.DataColumn()
        Me.DataColumn129 = New System.Data.DataColumn()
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
        Me.DataColumn39 = New System.Data.DataColumn()
        Me.dtAcTaskFixTime = New System.Data.DataTable()
        Me.DataColumn23 = New System.Data.DataColumn()
        Me.DataColumn24 = New System.Data.DataColumn()
        Me.DataColumn25 = New System.Data.DataColumn()
        Me.DataColumn26 = New System.Data.DataColumn()
        Me.DataColumn27 = New System.Data.DataColumn()
        Me.tmrTaskExecutor = New System.Windows.Forms.Timer(Me.components)
        Me.gcAction = New DevExpress.XtraEditors.GroupControl()
        Me.lblProgress = New DevExpress.XtraEditors.LabelControl()
        Me.pbarMaster = New DevExpress.XtraEditors.ProgressBarControl()
        Me.LabelControl1 = New DevExpress.XtraEditors.LabelControl()
        Me.txtLogLineMaxLimit = New DevExpress.XtraEditors.SpinEdit()
        Me.chkAutoClearLog = New DevExpress.XtraEditors.CheckEdit()
        Me.btnClearLog = New DevExpress.XtraEditors.SimpleButton()
        Me.btnExecuteCurrentTask = New DevExpress.XtraEditors.SimpleButton()
        Me.SplitterControl1 = New DevExpress.XtraEditors.SplitterControl()
        CType(Me.gcPlannedTask, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gcPlannedTask.SuspendLayout()
        CType(Me.gcTaskQueue, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.bsTaskQueue, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dsTaskQueue, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtTaskQueue, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtTaskVersionCompatible, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gvTaskQueue, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkIsProcessed, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeGLDistribution, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockAlertLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockCommissionSetting, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockCost, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockExtraRemark, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockIsActive, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockISBN, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockPrice5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockReorderLevel, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockCost, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockPrice5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockNotes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockReferenceCost, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockReferenceCost, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfNewStockCostingMethod, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockCostingMethod, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockBrand, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockGroup, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockCategory, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockColor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockSize, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockUDGroup1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockUDGroup2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkCopyIfChangeStockUDGroup3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gcLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gcLog.SuspendLayout()
        CType(Me.gcProcessLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gcProcessLog.SuspendLayout()
        CType(Me.mmProcessLog.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gcErrorLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gcErrorLog.SuspendLayout()
        CType(Me.mmErrorLog.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dsMaster, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtAcDBConnection, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtAcTask, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dtAcTaskFixTime, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gcAction, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gcAction.SuspendLayout()
        CType(Me.pbarMaster.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.txtLogLineMaxLimit.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.chkAutoClearLog.Properties, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'gcPlannedTask
        '
        Me.gcPlannedTask.AppearanceCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.gcPlannedTask.AppearanceCaption.Options.UseFont = True
        Me.gcPlannedTask.Controls.Add(Me.gcTaskQueue)
        Me.gcPlannedTask.Dock = System.Windows.Forms.DockStyle.Top
        Me.gcPlannedTask.Location = New System.Drawing.Point(0, 0)
        Me.gcPlannedTask.Name = "gcPlannedTask"
        Me.gcPlannedTask.Size = New System.Drawing.Size(762, 215)
        Me.gcPlannedTask.TabIndex = 0
        Me.gcPlannedTask.Text = "Planned Task"
        '
        'gcTaskQueue
        '
        Me.gcTaskQueue.DataSource = Me.bsTaskQueue
        Me.gcTaskQueue.Dock = System.Windows.Forms.DockStyle.Fill
        '
        'gcTaskQueue.EmbeddedNavigator
        '
        Me.gcTaskQueue.EmbeddedNavigator.Buttons.Append.Visible = False
        Me.gcTaskQueue.EmbeddedNavigator.Buttons.CancelEdit.Visible = False
        Me.gcTaskQueue.EmbeddedNavigator.Buttons.Edit.Visible = False
        Me.gcTaskQueue.EmbeddedNavigator.Buttons.EndEdit.Visible = False
        Me.gcTaskQueue.EmbeddedNavigator.Buttons.NextPage.Visible = False
        Me.gcTaskQueue.EmbeddedNavigator.Buttons.PrevPage.Visible = False
        Me.gcTaskQueue.EmbeddedNavigator.Buttons.Remove.Visible = False
        Me.gcTaskQueue.Location = New System.Drawing.Point(2, 22)
        Me.gcTaskQueue.MainView = Me.gvTaskQueue
        Me.gcTaskQueue.Name = "gcTaskQueue"
        Me.gcTaskQueue.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.chkIsProcessed, Me.chkCopyIfChangeGLDistribution, Me.chkCopyIfChangeStockAlertLevel, Me.chkCopyIfChangeStockCommissionSetting, Me.chkCopyIfChangeStockCost, Me.chkCopyIfChangeStockExtraRemark, Me.chkCopyIfChangeStockIsActive, Me.chkCopyIfChangeStockISBN, Me.chkCopyIfChangeStockPrice1, Me.chkCopyIfChangeStockPrice2, Me.chkCopyIfChangeStockPrice3, Me.chkCopyIfChangeStockPrice4, Me.chkCopyIfChangeStockPrice5, Me.chkCopyIfChangeStockReorderLevel, Me.chkCopyIfNewStockCost, Me.chkCopyIfNewStockPrice1, Me.chkCopyIfNewStockPrice2, Me.chkCopyIfNewStockPrice3, Me.chkCopyIfNewStockPrice4, Me.chkCopyIfNewStockPrice5, Me.chkCopyIfChangeStockNotes, Me.chkCopyIfChangeStockReferenceCost, Me.chkCopyIfNewStockReferenceCost, Me.chkCopyIfNewStockCostingMethod, Me.chkCopyIfChangeStockCostingMethod, Me.chkCopyIfChangeStockBrand, Me.chkCopyIfChangeStockGroup, Me.chkCopyIfChangeStockCategory, Me.chkCopyIfChangeStockColor, Me.chkCopyIfChangeStockSize, Me.chkCopyIfChangeStockUDGroup1, Me.chkCopyIfChangeStockUDGroup2, Me.chkCopyIfChangeStockUDGroup3})
        Me.gcTaskQueue.Size = New System.Drawing.Size(758, 191)
        Me.gcTaskQueue.TabIndex = 0
        Me.gcTaskQueue.UseEmbeddedNavigator = True
        Me.gcTaskQueue.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gvTaskQueue})
        '
        'bsTaskQueue
        '
        '
        'dsTaskQueue
        '
        Me.dsTaskQueue.DataSetName = "NewDataSet"
        Me.dsTaskQueue.Tables.AddRange(New System.Data.DataTable() {Me.dtTaskQueue, Me.dtTaskVersionCompatible})
        '
        'dtTaskQueue
        '
        Me.dtTaskQueue.Columns.AddRange(New System.Data.DataColumn() {Me.DataColumn30, Me.DataColumn31, Me.DataColumn32, Me.DataColumn33, Me.DataColumn34, Me.DataColumn35, Me.DataColumn36, Me.DataColumn37, Me.DataColumn38, Me.DataColumn40, Me.DataColumn41, Me.DataColumn42, Me.DataColumn43, Me.DataColumn44, Me.DataColumn72, Me.DataColumn73, Me.DataColumn74, Me.DataColumn75, Me.DataColumn76, Me.DataColumn77, Me.DataColumn78, Me.DataColumn79, Me.DataColumn80, Me.DataColumn81, Me.DataColumn82, Me.DataColumn83, Me.DataColumn84, Me.DataColumn85, Me.DataColumn86, Me.DataColumn87, Me.DataColumn88, Me.DataColumn89, Me.DataColumn90, Me.DataColumn91, Me.DataColumn92, Me.DataColumn93, Me.DataColumn94, Me.DataColumn95, Me.DataColumn97, Me.DataColumn100, Me.DataColumn101, Me.DataColumn102, Me.DataColumn108, Me.DataColumn109, Me.DataColumn118, Me.DataColumn119, Me.DataColumn120, Me.DataColumn121, Me.DataColumn122, Me.DataColumn123, Me.DataColumn124, Me.DataColumn125, Me.DataColumn130, Me.DataColumn131, Me.DataColumn132, Me.DataColumn133})
        Me.dtTaskQueue.TableName = FTableTaskQueue
        '
        'DataColumn30
        '
        Me.DataColumn30.Caption = "Sequence"
        Me.DataColumn30.ColumnName = "TaskOrderID"
        Me.DataColumn30.DataType = GetType(Integer)
        Me.DataColumn30.DefaultValue = 1
        '
        'DataColumn31
        '
        Me.DataColumn31.Caption = "Task ID"
        Me.DataColumn31.ColumnName = "AcTaskID"
        '
        'DataColumn32
        '
        Me.DataColumn32.Caption = "Task"
        Me.DataColumn32.ColumnName = "TaskType"
        '
        'DataColumn33
        '
        Me.DataColumn33.Caption = "Custom Scripts"
        Me.DataColumn33.ColumnName = "CustomScripts"
        '
        'DataColumn34
        '
        Me.DataColumn34.Caption = "Connection String"
        Me.DataColumn34.ColumnName = "DBConnectionString"
        '
        'DataColumn35
        '
        Me.DataColumn35.Caption = "Processed"
        Me.DataColumn35.ColumnName = "IsProcessed"
        Me.DataColumn35.DefaultValue = "N"
        '
        'DataColumn36
        '
        Me.DataColumn36.Caption = "Task Time"
        Me.DataColumn36.ColumnName = "TaskTime"
        Me.DataColumn36.DataType = GetType(Date)
        '
        'DataColumn37
        '
        Me.DataColumn37.Caption = "Process Time"
        Me.DataColumn37.ColumnName = "ProcessTime"
        Me.DataColumn37.DataType = GetType(Date)
        '
        'DataColumn38
        '
        Me.DataColumn38.ColumnName = "TaskRecordID"
        '
        'DataColumn40
        '
        Me.DataColumn40.Caption = "Task Description"
        Me.DataColumn40.ColumnName = "TaskDescription"
        '
        'DataColumn41
        '
        Me.DataColumn41.Caption = "Connection Name"
        Me.DataColumn41.ColumnName = "AcDBConnectionName"
        '
        'DataColumn42
        '
        Me.DataColumn42.Caption = "DB Instance Name"
        Me.DataColumn42.ColumnName = "DBInstanceName"
        '
        'DataColumn43
        '
        Me.DataColumn43.Caption = "Database"
        Me.DataColumn43.ColumnName = "DBDatabaseName"
        '
        'DataColumn44
        '
        Me.DataColumn44.Caption = "Connection ID"
        Me.DataColumn44.ColumnName = "AcDBConnectionID"
        '
        'DataColumn72
        '
        Me.DataColumn72.ColumnName = "ParentDBInstanceName"
        '
        'DataColumn73
        '
        Me.DataColumn73.ColumnName = "ParentDBDatabaseName"
        '
        'DataColumn74
        '
        Me.DataColumn74.ColumnName = "ParentDBConnectionString"
        '
        'DataColumn75
        '
        Me.DataColumn75.ColumnName = "BranchAcCompanyID"
        '
        'DataColumn76
        '
        Me.DataColumn76.ColumnName = "AcClientSocketSubCompID"
        '
        'DataColumn77
        '
        Me.DataColumn77.ColumnName = "CopyIfNewStockCost"
        '
        'DataColumn78
        '
        Me.DataColumn78.ColumnName = "CopyIfNewStockPrice1"
        '
        'DataColumn79
        '
        Me.DataColumn79.ColumnName = "CopyIfNewStockPrice2"
        '
        'DataColumn80
        '
        Me.DataColumn80.ColumnName = "CopyIfNewStockPrice3"
        '
        'DataColumn81
        '
        Me.DataColumn81.ColumnName = "CopyIfNewStockPrice4"
        '
        'DataColumn82
        '
        Me.DataColumn82.ColumnName = "CopyIfNewStockPrice5"
        '
        'DataColumn83
        '
        Me.DataColumn83.ColumnName = "CopyIfChangeStockCost"
        '
        'DataColumn84
        '
        Me.DataColumn84.ColumnName = "CopyIfChangeStockPrice1"
        '
        'DataColumn85
        '
        Me.DataColumn85.ColumnName = "CopyIfChangeStockPrice2"
        '
        'DataColumn86
        '
        Me.DataColumn86.ColumnName = "CopyIfChangeStockPrice3"
        '
        'DataColumn87
        '
        Me.DataColumn87.ColumnName = "CopyIfChangeStockPrice4"
        '
        'DataColumn88
        '
        Me.DataColumn88.ColumnName = "CopyIfChangeStockPrice5"
        '
        'DataColumn89
        '
        Me.DataColumn89.ColumnName = "CopyIfChangeStockIsActive"
        '
        'DataColumn90
        '
        Me.DataColumn90.ColumnName = "CopyIfChangeStockAlertLevel"
        '
        'DataColumn91
        '
        Me.DataColumn91.ColumnName = "CopyIfChangeStockReorderLevel"
        '
        'DataColumn92
        '
        Me.DataColumn92.ColumnName = "CopyIfChangeGLDistribution"
        '
        'DataColumn93
        '
        Me.DataColumn93.ColumnName = "CopyIfChangeStockCommissionSetting"
        '
        'DataColumn94
        '
        Me.DataColumn94.ColumnName = "CopyIfChangeStockExtraRemark"
        '
        'DataColumn95
        '
        Me.DataColumn95.ColumnName = "CopyIfChangeStockISBN"
        '
        'DataColumn97
        '
        Me.DataColumn97.Caption = "Execute Time Option"
        Me.DataColumn97.ColumnName = "ExecuteTimeOption"
        '
        'DataColumn100
        '
        Me.DataColumn100.ColumnName = "CopyIfNewStockReferenceCost"
        '
        'DataColumn101
        '
        Me.DataColumn101.ColumnName = "CopyIfChangeStockReferenceCost"
        '
        'DataColumn102
        '
        Me.DataColumn102.ColumnName = "CopyIfChangeStockNotes"
        '
        'DataColumn108
        '
        Me.DataColumn108.ColumnName = "CopyIfNewStockCostingMethod"
        '
        'DataColumn109
        '
        Me.DataColumn109.ColumnName = "CopyIfChangeStockCostingMethod"
        '
        'DataColumn118
        '
        Me.DataColumn118.ColumnName = "CopyIfChangeStockBrand"
        '
        'DataColumn119
        '
        Me.DataColumn119.ColumnName = "CopyIfChangeStockGroup"
        '
        'DataColumn120
        '
        Me.DataColumn120.ColumnName = "CopyIfChangeStockCategory"
        '
        'DataColumn121
        '
        Me.DataColumn121.ColumnName = "CopyIfChangeStockColor"
        '
        'DataColumn122
        '
        Me.DataColumn122.ColumnName = "CopyIfChangeStockSize"
        '
        'DataColumn123
        '
        Me.DataColumn123.ColumnName = "CopyIfChangeStockUDGroup1"
        '
        'DataColumn124
        '
        Me.DataColumn124.ColumnName = "CopyIfChangeStockUDGroup2"
        '
        'DataColumn125
        '
        Me.DataColumn125.ColumnName = "CopyIfChangeStockUDGroup3"
        '
        'DataColumn130
        '
        Me.DataColumn130.ColumnName = "IsEnableCustomizeCustomerSelectScript"
        '
        'DataColumn131
        '
        Me.DataColumn131.ColumnName = "CustomizeCustomerSelectScript"
        '
        'DataColumn132
        '
        Me.DataColumn132.ColumnName = "IsEnableCustomizeCustomerInsertScript"
        '
        'DataColumn133
        '
        Me.DataColumn133.ColumnName = "CustomizeCustomerInsertScript"
        '
        'dtTaskVersionCompatible
        '
        Me.dtTaskVersionCompatible.Columns.AddRange(New System.Data.DataColumn() {Me.DataColumn96, Me.DataColumn98, Me.DataColumn99})
        Me.dtTaskVersionCompatible.TableName = FTableTaskVersionCompatible
        '
        'DataColumn96
        '
        Me.DataColumn96.Caption = "AcDBConnectionID"
        Me.DataColumn96.ColumnName = "AcDBConnectionID"
        '
        'DataColumn98
        '
        Me.DataColumn98.ColumnName = "IsVersionCompatible"
        Me.DataColumn98.DefaultValue = "Y"
        '
        'DataColumn99
        '
        Me.DataColumn99.ColumnName = "Message"
        '
        'gvTaskQueue
        '
        Me.gvTaskQueue.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.colTaskOrderID, Me.colAcTaskID, Me.colTaskType, Me.colCustomScripts, Me.colDBConnectionString, Me.colTaskTime, Me.colIsProcessed, Me.colProcessTime, Me.colTaskRecordID, Me.colTaskDescription, Me.colAcDBConnectionName, Me.colDBInstanceName, Me.colDBDatabaseName, Me.colExecuteTimeOption, Me.colAcClientSocketSubCompID, Me.colAcDBConnectionID, Me.colBranchAcCompanyID, Me.colCopyIfChangeGLDistribution, Me.colCopyIfChangeStockAlertLevel, Me.colCopyIfChangeStockCommissionSetting, Me.colCopyIfChangeStockCost, Me.colCopyIfChangeStockExtraRemark, Me.colCopyIfChangeStockIsActive, Me.colCopyIfChangeStockISBN, Me.colCopyIfChangeStockPrice1, Me.colCopyIfChangeStockPrice2, Me.colCopyIfChangeStockPrice3, Me.colCopyIfChangeStockPrice4, Me.colCopyIfChangeStockPrice5, Me.colCopyIfChangeStockReorderLevel, Me.colCopyIfNewStockCost, Me.colCopyIfNewStockPrice1, Me.colCopyIfNewStockPrice2, Me.colCopyIfNewStockPrice3, Me.colCopyIfNewStockPrice4, Me.colCopyIfNewStockPrice5, Me.colParentDBConnectionString, Me.colParentDBDatabaseName, Me.colParentDBInstanceName, Me.colCopyIfChangeStockNotes, Me.colCopyIfChangeStockReferenceCost, Me.colCopyIfNewStockReferenceCost, Me.colCopyIfNewStockCostingMethod, Me.colCopyIfChangeStockCostingMethod, Me.colCopyIfChangeStockBrand, Me.colCopyIfChangeStockGroup, Me.colCopyIfChangeStockCategory, Me.colCopyIfChangeStockColor, Me.colCopyIfChangeStockSize, Me.colCopyIfChangeStockUDGroup1, Me.colCopyIfChangeStockUDGroup2, Me.colCopyIfChangeStockUDGroup3, Me.colCustomizeCustomerInsertScript, Me.colCustomizeCustomerSelectScript, Me.colIsEnableCustomizeCustomerInsertScript, Me.colIsEnableCustomizeCustomerSelectScript})
        Me.gvTaskQueue.GridControl = Me.gcTaskQueue
        Me.gvTaskQueue.Name = "gvTaskQueue"
        Me.gvTaskQueue.OptionsBehavior.ReadOnly = True
        Me.gvTaskQueue.OptionsView.ColumnAutoWidth = False
        Me.gvTaskQueue.OptionsView.ShowGroupPanel = False
        '
        'colTaskOrderID
        '
        Me.colTaskOrderID.FieldName = "TaskOrderID"
        Me.colTaskOrderID.Name = "colTaskOrderID"
        '
        'colAcTaskID
        '
        Me.colAcTaskID.FieldName = "AcTaskID"
        Me.colAcTaskID.Name = "colAcTaskID"
        '
        'colTaskType
        '
        Me.colTaskType.FieldName = "TaskType"
        Me.colTaskType.Name = "colTaskType"
        Me.colTaskType.Visible = True
        Me.colTaskType.VisibleIndex = 2
        Me.colTaskType.Width = 300
        '
        'colCustomScripts
        '
        Me.colCustomScripts.FieldName = "CustomScripts"
        Me.colCustomScripts.Name = "colCustomScripts"
        '
        'colDBConnectionString
        '
        Me.colDBConnectionString.FieldName = "DBConnectionString"
        Me.colDBConnectionString.Name = "colDBConnectionString"
        Me.colDBConnectionString.Width = 300
        '
        'colTaskTime
        '
        Me.colTaskTime.DisplayFormat.FormatString = "yyyy-MM-dd HH:mm:ss"
        Me.colTaskTime.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        Me.colTaskTime.FieldName = "TaskTime"
        Me.colTaskTime.Name = "colTaskTime"
        Me.colTaskTime.Visible = True
        Me.colTaskTime.VisibleIndex = 1
        Me.colTaskTime.Width = 130
        '
        'colIsProcessed
        '
        Me.colIsProcessed.ColumnEdit = Me.chkIsProcessed
        Me.colIsProcessed.FieldName = "IsProcessed"
        Me.colIsProcessed.Name = "colIsProcessed"
        Me.colIsProcessed.Visible = True
        Me.colIsProcessed.VisibleIndex = 3
        Me.colIsProcessed.Width = 84
        '
        'chkIsProcessed
        '
        Me.chkIsProcessed.AutoHeight = False
        Me.chkIsProcessed.Name = "chkIsProcessed"
        Me.chkIsProcessed.ValueChecked = "Y"
        Me.chkIsProcessed.ValueUnchecked = "N"
        '
        'colProcessTime
        '
        Me.colProcessTime.DisplayFormat.FormatString = "yyyy-MM-dd HH:mm:ss"
        Me.colProcessTime.DisplayFormat.FormatType = DevExpress.Utils.FormatType.DateTime
        Me.colProcessTime.FieldName = "ProcessTime"
        Me.colProcessTime.Name = "colProcessTime"
        Me.colProcessTime.Visible = True
        Me.colProcessTime.VisibleIndex = 4
        Me.colProcessTime.Width = 130
        '
        'colTaskRecordID
        '
        Me.colTaskRecordID.FieldName = "TaskRecordID"
        Me.colTaskRecordID.Name = "colTaskRecordID"
        Me.colTaskRecordID.Width = 150
        '
        'colTaskDescription
        '
        Me.colTaskDescription.FieldName = "TaskDescription"
        Me.colTaskDescription.Name = "colTaskDescription"
        Me.colTaskDescription.Visible = True
        Me.colTaskDescription.VisibleIndex = 5
        Me.colTaskDescription.Width = 200
        '
        'colAcDBConnectionName
        '
        Me.colAcDBConnectionName.FieldName = "AcDBConnectionName"
        Me.colAcDBConnectionName.Name = "colAcDBConnectionName"
        Me.colAcDBConnectionName.OptionsColumn.ReadOnly = True
        Me.colAcDBConnectionName.Visible = True
        Me.colAcDBConnectionName.VisibleIndex = 6
        Me.colAcDBConnectionName.Width = 150
        '
        'colDBInstanceName
        '
        Me.colDBInstanceName.FieldName = "DBInstanceName"
        Me.colDBInstanceName.Name = "colDBInstanceName"
        Me.colDBInstanceName.OptionsColumn.ReadOnly = True
        Me.colDBInstanceName.Visible = True
        Me.colDBInstanceName.VisibleIndex = 7
        Me.colDBInstanceName.Width = 150
        '
        'colDBDatabaseName
        '
        Me.colDBDatabaseName.FieldName = "DBDatabaseName"
        Me.colDBDatabaseName.Name = "colDBDatabaseName"
        Me.colDBDatabaseName.OptionsColumn.ReadOnly = True
        Me.colDBDatabaseName.Visible = True
        Me.colDBDatabaseName.VisibleIndex = 0
        Me.colDBDatabaseName.Width = 200
        '
        'colExecuteTimeOption
        '
        Me.colExecuteTimeOption.FieldName = "ExecuteTimeOption"
        Me.colExecuteTimeOption.Name = "colExecuteTimeOption"
        Me.colExecuteTimeOption.OptionsColumn.ReadOnly = True
        '
        'colAcClientSocketSubCompID
        '
        Me.colAcClientSocketSubCompID.FieldName = "AcClientSocketSubCompID"
        Me.colAcClientSocketSubCompID.Name = "colAcClientSocketSubCompID"
        Me.colAcClientSocketSubCompID.OptionsColumn.ReadOnly = True
        '
        'colAcDBConnectionID
        '
        Me.colAcDBConnectionID.FieldName = "AcDBConnectionID"
        Me.colAcDBConnectionID.Name = "colAcDBConnectionID"
        Me.colAcDBConnectionID.OptionsColumn.ReadOnly = True
        '
        'colBranchAcCompanyID
        '
        Me.colBranchAcCompanyID.FieldName = "BranchAcCompanyID"
        Me.colBranchAcCompanyID.Name = "colBranchAcCompanyID"
        Me.colBranchAcCompanyID.OptionsColumn.ReadOnly = True
        '
        'colCopyIfChangeGLDistribution
        '
        Me.colCopyIfChangeGLDistribution.ColumnEdit = Me.chkCopyIfChangeGLDistribution
        Me.colCopyIfChangeGLDistribution.FieldName = "CopyIfChangeGLDistribution"
        Me.colCopyIfChangeGLDistribution.Name = "colCopyIfChangeGLDistribution"
        Me.colCopyIfChangeGLDistribution.OptionsColumn.ReadOnly = True
        '
        'chkCopyIfChangeGLDistribution
        '
        Me.chkCopyIfChangeGLDistribution.AutoHeight = False
        Me.chkCopyIfChangeGLDistribution.Name = "chkCopyIfChangeGLDistribution"
        Me.chkCopyIfChangeGLDistribution.ValueChecked = "Y"
        Me.chkCopyIfChangeGLDistribution.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockAlertLevel
        '
        Me.colCopyIfChangeStockAlertLevel.ColumnEdit = Me.chkCopyIfChangeStockAlertLevel
        Me.colCopyIfChangeStockAlertLevel.FieldName = "CopyIfChangeStockAlertLevel"
        Me.colCopyIfChangeStockAlertLevel.Name = "colCopyIfChangeStockAlertLevel"
        Me.colCopyIfChangeStockAlertLevel.OptionsColumn.ReadOnly = True
        '
        'chkCopyIfChangeStockAlertLevel
        '
        Me.chkCopyIfChangeStockAlertLevel.AutoHeight = False
        Me.chkCopyIfChangeStockAlertLevel.Name = "chkCopyIfChangeStockAlertLevel"
        Me.chkCopyIfChangeStockAlertLevel.ValueChecked = "Y"
        Me.chkCopyIfChangeStockAlertLevel.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockCommissionSetting
        '
        Me.colCopyIfChangeStockCommissionSetting.ColumnEdit = Me.chkCopyIfChangeStockCommissionSetting
        Me.colCopyIfChangeStockCommissionSetting.FieldName = "CopyIfChangeStockCommissionSetting"
        Me.colCopyIfChangeStockCommissionSetting.Name = "colCopyIfChangeStockCommissionSetting"
        Me.colCopyIfChangeStockCommissionSetting.OptionsColumn.ReadOnly = True
        '
        'chkCopyIfChangeStockCommissionSetting
        '
        Me.chkCopyIfChangeStockCommissionSetting.AutoHeight = False
        Me.chkCopyIfChangeStockCommissionSetting.Name = "chkCopyIfChangeStockCommissionSetting"
        Me.chkCopyIfChangeStockCommissionSetting.ValueChecked = "Y"
        Me.chkCopyIfChangeStockCommissionSetting.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockCost
        '
        Me.colCopyIfChangeStockCost.ColumnEdit = Me.chkCopyIfChangeStockCost
        Me.colCopyIfChangeStockCost.FieldName = "CopyIfChangeStockCost"
        Me.colCopyIfChangeStockCost.Name = "colCopyIfChangeStockCost"
        Me.colCopyIfChangeStockCost.OptionsColumn.ReadOnly = True
        '
        'chkCopyIfChangeStockCost
        '
        Me.chkCopyIfChangeStockCost.AutoHeight = False
        Me.chkCopyIfChangeStockCost.Name = "chkCopyIfChangeStockCost"
        Me.chkCopyIfChangeStockCost.ValueChecked = "Y"
        Me.chkCopyIfChangeStockCost.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockExtraRemark
        '
        Me.colCopyIfChangeStockExtraRemark.ColumnEdit = Me.chkCopyIfChangeStockExtraRemark
        Me.colCopyIfChangeStockExtraRemark.FieldName = "CopyIfChangeStockExtraRemark"
        Me.colCopyIfChangeStockExtraRemark.Name = "colCopyIfChangeStockExtraRemark"
        Me.colCopyIfChangeStockExtraRemark.OptionsColumn.ReadOnly = True
        '
        'chkCopyIfChangeStockExtraRemark
        '
        Me.chkCopyIfChangeStockExtraRemark.AutoHeight = False
        Me.chkCopyIfChangeStockExtraRemark.Name = "chkCopyIfChangeStockExtraRemark"
        Me.chkCopyIfChangeStockExtraRemark.ValueChecked = "Y"
        Me.chkCopyIfChangeStockExtraRemark.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockIsActive
        '
        Me.colCopyIfChangeStockIsActive.ColumnEdit = Me.chkCopyIfChangeStockIsActive
        Me.colCopyIfChangeStockIsActive.FieldName = "CopyIfChangeStockIsActive"
        Me.colCopyIfChangeStockIsActive.Name = "colCopyIfChangeStockIsActive"
        Me.colCopyIfChangeStockIsActive.OptionsColumn.ReadOnly = True
        '
        'chkCopyIfChangeStockIsActive
        '
        Me.chkCopyIfChangeStockIsActive.AutoHeight = False
        Me.chkCopyIfChangeStockIsActive.Name = "chkCopyIfChangeStockIsActive"
        Me.chkCopyIfChangeStockIsActive.ValueChecked = "Y"
        Me.chkCopyIfChangeStockIsActive.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockISBN
        '
        Me.colCopyIfChangeStockISBN.ColumnEdit = Me.chkCopyIfChangeStockISBN
        Me.colCopyIfChangeStockISBN.FieldName = "CopyIfChangeStockISBN"
        Me.colCopyIfChangeStockISBN.Name = "colCopyIfChangeStockISBN"
        Me.colCopyIfChangeStockISBN.OptionsColumn.ReadOnly = True
        '
        'chkCopyIfChangeStockISBN
        '
        Me.chkCopyIfChangeStockISBN.AutoHeight = False
        Me.chkCopyIfChangeStockISBN.Name = "chkCopyIfChangeStockISBN"
        Me.chkCopyIfChangeStockISBN.ValueChecked = "Y"
        Me.chkCopyIfChangeStockISBN.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockPrice1
        '
        Me.colCopyIfChangeStockPrice1.ColumnEdit = Me.chkCopyIfChangeStockPrice1
        Me.colCopyIfChangeStockPrice1.FieldName = "CopyIfChangeStockPrice1"
        Me.colCopyIfChangeStockPrice1.Name = "colCopyIfChangeStockPrice1"
        Me.colCopyIfChangeStockPrice1.OptionsColumn.ReadOnly = True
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
        Me.colCopyIfChangeStockPrice2.Name = "colCopyIfChangeStockPrice2"
        Me.colCopyIfChangeStockPrice2.OptionsColumn.ReadOnly = True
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
        Me.colCopyIfChangeStockPrice3.Name = "colCopyIfChangeStockPrice3"
        Me.colCopyIfChangeStockPrice3.OptionsColumn.ReadOnly = True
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
        Me.colCopyIfChangeStockPrice4.Name = "colCopyIfChangeStockPrice4"
        Me.colCopyIfChangeStockPrice4.OptionsColumn.ReadOnly = True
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
        Me.colCopyIfChangeStockPrice5.Name = "colCopyIfChangeStockPrice5"
        Me.colCopyIfChangeStockPrice5.OptionsColumn.ReadOnly = True
        '
        'chkCopyIfChangeStockPrice5
        '
        Me.chkCopyIfChangeStockPrice5.AutoHeight = False
        Me.chkCopyIfChangeStockPrice5.Name = "chkCopyIfChangeStockPrice5"
        Me.chkCopyIfChangeStockPrice5.ValueChecked = "Y"
        Me.chkCopyIfChangeStockPrice5.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockReorderLevel
        '
        Me.colCopyIfChangeStockReorderLevel.ColumnEdit = Me.chkCopyIfChangeStockReorderLevel
        Me.colCopyIfChangeStockReorderLevel.FieldName = "CopyIfChangeStockReorderLevel"
        Me.colCopyIfChangeStockReorderLevel.Name = "colCopyIfChangeStockReorderLevel"
        Me.colCopyIfChangeStockReorderLevel.OptionsColumn.ReadOnly = True
        '
        'chkCopyIfChangeStockReorderLevel
        '
        Me.chkCopyIfChangeStockReorderLevel.AutoHeight = False
        Me.chkCopyIfChangeStockReorderLevel.Name = "chkCopyIfChangeStockReorderLevel"
        Me.chkCopyIfChangeStockReorderLevel.ValueChecked = "Y"
        Me.chkCopyIfChangeStockReorderLevel.ValueUnchecked = "N"
        '
        'colCopyIfNewStockCost
        '
        Me.colCopyIfNewStockCost.ColumnEdit = Me.chkCopyIfNewStockCost
        Me.colCopyIfNewStockCost.FieldName = "CopyIfNewStockCost"
        Me.colCopyIfNewStockCost.Name = "colCopyIfNewStockCost"
        Me.colCopyIfNewStockCost.OptionsColumn.ReadOnly = True
        '
        'chkCopyIfNewStockCost
        '
        Me.chkCopyIfNewStockCost.AutoHeight = False
        Me.chkCopyIfNewStockCost.Name = "chkCopyIfNewStockCost"
        Me.chkCopyIfNewStockCost.ValueChecked = "Y"
        Me.chkCopyIfNewStockCost.ValueUnchecked = "N"
        '
        'colCopyIfNewStockPrice1
        '
        Me.colCopyIfNewStockPrice1.ColumnEdit = Me.chkCopyIfNewStockPrice1
        Me.colCopyIfNewStockPrice1.FieldName = "CopyIfNewStockPrice1"
        Me.colCopyIfNewStockPrice1.Name = "colCopyIfNewStockPrice1"
        Me.colCopyIfNewStockPrice1.OptionsColumn.ReadOnly = True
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
        Me.colCopyIfNewStockPrice2.Name = "colCopyIfNewStockPrice2"
        Me.colCopyIfNewStockPrice2.OptionsColumn.ReadOnly = True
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
        Me.colCopyIfNewStockPrice3.Name = "colCopyIfNewStockPrice3"
        Me.colCopyIfNewStockPrice3.OptionsColumn.ReadOnly = True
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
        Me.colCopyIfNewStockPrice4.Name = "colCopyIfNewStockPrice4"
        Me.colCopyIfNewStockPrice4.OptionsColumn.ReadOnly = True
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
        Me.colCopyIfNewStockPrice5.Name = "colCopyIfNewStockPrice5"
        Me.colCopyIfNewStockPrice5.OptionsColumn.ReadOnly = True
        '
        'chkCopyIfNewStockPrice5
        '
        Me.chkCopyIfNewStockPrice5.AutoHeight = False
        Me.chkCopyIfNewStockPrice5.Name = "chkCopyIfNewStockPrice5"
        Me.chkCopyIfNewStockPrice5.ValueChecked = "Y"
        Me.chkCopyIfNewStockPrice5.ValueUnchecked = "N"
        '
        'colParentDBConnectionString
        '
        Me.colParentDBConnectionString.FieldName = "ParentDBConnectionString"
        Me.colParentDBConnectionString.Name = "colParentDBConnectionString"
        Me.colParentDBConnectionString.OptionsColumn.ReadOnly = True
        '
        'colParentDBDatabaseName
        '
        Me.colParentDBDatabaseName.FieldName = "ParentDBDatabaseName"
        Me.colParentDBDatabaseName.Name = "colParentDBDatabaseName"
        Me.colParentDBDatabaseName.OptionsColumn.ReadOnly = True
        '
        'colParentDBInstanceName
        '
        Me.colParentDBInstanceName.FieldName = "ParentDBInstanceName"
        Me.colParentDBInstanceName.Name = "colParentDBInstanceName"
        Me.colParentDBInstanceName.OptionsColumn.ReadOnly = True
        '
        'colCopyIfChangeStockNotes
        '
        Me.colCopyIfChangeStockNotes.ColumnEdit = Me.chkCopyIfChangeStockNotes
        Me.colCopyIfChangeStockNotes.FieldName = "CopyIfChangeStockNotes"
        Me.colCopyIfChangeStockNotes.Name = "colCopyIfChangeStockNotes"
        Me.colCopyIfChangeStockNotes.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockNotes.Width = 156
        '
        'chkCopyIfChangeStockNotes
        '
        Me.chkCopyIfChangeStockNotes.AutoHeight = False
        Me.chkCopyIfChangeStockNotes.Name = "chkCopyIfChangeStockNotes"
        Me.chkCopyIfChangeStockNotes.ValueChecked = "Y"
        Me.chkCopyIfChangeStockNotes.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockReferenceCost
        '
        Me.colCopyIfChangeStockReferenceCost.ColumnEdit = Me.chkCopyIfChangeStockReferenceCost
        Me.colCopyIfChangeStockReferenceCost.FieldName = "CopyIfChangeStockReferenceCost"
        Me.colCopyIfChangeStockReferenceCost.Name = "colCopyIfChangeStockReferenceCost"
        Me.colCopyIfChangeStockReferenceCost.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockReferenceCost.Width = 203
        '
        'chkCopyIfChangeStockReferenceCost
        '
        Me.chkCopyIfChangeStockReferenceCost.AutoHeight = False
        Me.chkCopyIfChangeStockReferenceCost.Name = "chkCopyIfChangeStockReferenceCost"
        Me.chkCopyIfChangeStockReferenceCost.ValueChecked = "Y"
        Me.chkCopyIfChangeStockReferenceCost.ValueUnchecked = "N"
        '
        'colCopyIfNewStockReferenceCost
        '
        Me.colCopyIfNewStockReferenceCost.ColumnEdit = Me.chkCopyIfNewStockReferenceCost
        Me.colCopyIfNewStockReferenceCost.FieldName = "CopyIfNewStockReferenceCost"
        Me.colCopyIfNewStockReferenceCost.Name = "colCopyIfNewStockReferenceCost"
        Me.colCopyIfNewStockReferenceCost.OptionsColumn.ReadOnly = True
        Me.colCopyIfNewStockReferenceCost.Width = 187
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
        Me.colCopyIfNewStockCostingMethod.Name = "colCopyIfNewStockCostingMethod"
        Me.colCopyIfNewStockCostingMethod.OptionsColumn.ReadOnly = True
        Me.colCopyIfNewStockCostingMethod.Width = 187
        '
        'chkCopyIfNewStockCostingMethod
        '
        Me.chkCopyIfNewStockCostingMethod.AutoHeight = False
        Me.chkCopyIfNewStockCostingMethod.Name = "chkCopyIfNewStockCostingMethod"
        Me.chkCopyIfNewStockCostingMethod.ValueChecked = "Y"
        Me.chkCopyIfNewStockCostingMethod.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockCostingMethod
        '
        Me.colCopyIfChangeStockCostingMethod.ColumnEdit = Me.chkCopyIfChangeStockCostingMethod
        Me.colCopyIfChangeStockCostingMethod.FieldName = "CopyIfChangeStockCostingMethod"
        Me.colCopyIfChangeStockCostingMethod.Name = "colCopyIfChangeStockCostingMethod"
        Me.colCopyIfChangeStockCostingMethod.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockCostingMethod.Width = 203
        '
        'chkCopyIfChangeStockCostingMethod
        '
        Me.chkCopyIfChangeStockCostingMethod.AutoHeight = False
        Me.chkCopyIfChangeStockCostingMethod.Name = "chkCopyIfChangeStockCostingMethod"
        Me.chkCopyIfChangeStockCostingMethod.ValueChecked = "Y"
        Me.chkCopyIfChangeStockCostingMethod.ValueUnchecked = "N"
        '
        'colCopyIfChangeStockBrand
        '
        Me.colCopyIfChangeStockBrand.ColumnEdit = Me.chkCopyIfChangeStockBrand
        Me.colCopyIfChangeStockBrand.FieldName = "CopyIfChangeStockBrand"
        Me.colCopyIfChangeStockBrand.Name = "colCopyIfChangeStockBrand"
        Me.colCopyIfChangeStockBrand.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockBrand.Width = 156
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
        Me.colCopyIfChangeStockGroup.Name = "colCopyIfChangeStockGroup"
        Me.colCopyIfChangeStockGroup.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockGroup.Width = 157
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
        Me.colCopyIfChangeStockCategory.Name = "colCopyIfChangeStockCategory"
        Me.colCopyIfChangeStockCategory.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockCategory.Width = 173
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
        Me.colCopyIfChangeStockColor.Name = "colCopyIfChangeStockColor"
        Me.colCopyIfChangeStockColor.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockColor.Width = 153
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
        Me.colCopyIfChangeStockSize.Name = "colCopyIfChangeStockSize"
        Me.colCopyIfChangeStockSize.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockSize.Width = 147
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
        Me.colCopyIfChangeStockUDGroup1.Name = "colCopyIfChangeStockUDGroup1"
        Me.colCopyIfChangeStockUDGroup1.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockUDGroup1.Width = 180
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
        Me.colCopyIfChangeStockUDGroup2.Name = "colCopyIfChangeStockUDGroup2"
        Me.colCopyIfChangeStockUDGroup2.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockUDGroup2.Width = 180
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
        Me.colCopyIfChangeStockUDGroup3.Name = "colCopyIfChangeStockUDGroup3"
        Me.colCopyIfChangeStockUDGroup3.OptionsColumn.ReadOnly = True
        Me.colCopyIfChangeStockUDGroup3.Width = 180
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
        Me.colCustomizeCustomerInsertScript.MinWidth = 21
        Me.colCustomizeCustomerInsertScript.Name = "colCustomizeCustomerInsertScript"
        Me.colCustomizeCustomerInsertScript.OptionsColumn.AllowEdit = False
        Me.colCustomizeCustomerInsertScript.OptionsColumn.ReadOnly = True
        '
        'colCustomizeCustomerSelectScript
        '
        Me.colCustomizeCustomerSelectScript.FieldName = "CustomizeCustomerSelectScript"
        Me.colCustomizeCustomerSelectScript.MinWidth = 21
        Me.colCustomizeCustomerSelectScript.Name = "colCustomizeCustomerSelectScript"
        Me.colCustomizeCustomerSelectScript.OptionsColumn.AllowEdit = False
        Me.colCustomizeCustomerSelectScript.OptionsColumn.ReadOnly = True
        '
        'colIsEnableCustomizeCustomerInsertScript
        '
        Me.colIsEnableCustomizeCustomerInsertScript.ColumnEdit = Me.chkIsProcessed
        Me.colIsEnableCustomizeCustomerInsertScript.FieldName = "IsEnableCustomizeCustomerInsertScript"
        Me.colIsEnableCustomizeCustomerInsertScript.MinWidth = 21
        Me.colIsEnableCustomizeCustomerInsertScript.Name = "colIsEnableCustomizeCustomerInsertScript"
        Me.colIsEnableCustomizeCustomerInsertScript.OptionsColumn.AllowEdit = False
        Me.colIsEnableCustomizeCustomerInsertScript.OptionsColumn.ReadOnly = True
        '
        'colIsEnableCustomizeCustomerSelectScript
        '
        Me.colIsEnableCustomizeCustomerSelectScript.ColumnEdit = Me.chkIsProcessed
        Me.colIsEnableCustomizeCustomerSelectScript.FieldName = "IsEnableCustomizeCustomerSelectScript"
        Me.colIsEnableCustomizeCustomerSelectScript.MinWidth = 21
        Me.colIsEnableCustomizeCustomerSelectScript.Name = "colIsEnableCustomizeCustomerSelectScript"
        Me.colIsEnableCustomizeCustomerSelectScript.OptionsColumn.AllowEdit = False
        Me.colIsEnableCustomizeCustomerSelectScript.OptionsColumn.ReadOnly = True
        '
        'gcLog
        '
        Me.gcLog.AppearanceCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.gcLog.AppearanceCaption.Options.UseFont = True
        Me.gcLog.BorderStyle = DevExpress.XtraEditors.Controls.BorderStyles.NoBorder
        Me.gcLog.Controls.Add(Me.gcProcessLog)
        Me.gcLog.Controls.Add(Me.SplitterControl2)
        Me.gcLog.Controls.Add(Me.gcErrorLog)
        Me.gcLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gcLog.Location = New System.Drawing.Point(0, 227)
        Me.gcLog.Name = "gcLog"
        Me.gcLog.Size = New System.Drawing.Size(762, 199)
        Me.gcLog.TabIndex = 1
        '
        'gcProcessLog
        '
        Me.gcProcessLog.Controls.Add(Me.mmProcessLog)
        Me.gcProcessLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gcProcessLog.Location = New System.Drawing.Point(0, 0)
        Me.gcProcessLog.Name = "gcProcessLog"
        Me.gcProcessLog.Size = New System.Drawing.Size(407, 199)
        Me.gcProcessLog.TabIndex = 1
        Me.gcProcessLog.Text = "Process Log"
        '
        'mmProcessLog
        '
        Me.mmProcessLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.mmProcessLog.Location = New System.Drawing.Point(2, 22)
        Me.mmProcessLog.Name = "mmProcessLog"
        Me.mmProcessLog.Properties.ReadOnly = True
        Me.mmProcessLog.Properties.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.mmProcessLog.Size = New System.Drawing.Size(403, 175)
        Me.mmProcessLog.TabIndex = 0
        '
        'SplitterControl2
        '
        Me.SplitterControl2.Dock = System.Windows.Forms.DockStyle.Right
        Me.SplitterControl2.Location = New System.Drawing.Point(407, 0)
        Me.SplitterControl2.Name = "SplitterControl2"
        Me.SplitterControl2.Size = New System.Drawing.Size(12, 199)
        Me.SplitterControl2.TabIndex = 3
        Me.SplitterControl2.TabStop = False
        '
        'gcErrorLog
        '
        Me.gcErrorLog.AppearanceCaption.ForeColor = System.Drawing.Color.Red
        Me.gcErrorLog.AppearanceCaption.Options.UseForeColor = True
        Me.gcErrorLog.Controls.Add(Me.mmErrorLog)
        Me.gcErrorLog.Dock = System.Windows.Forms.DockStyle.Right
        Me.gcErrorLog.Location = New System.Drawing.Point(419, 0)
        Me.gcErrorLog.Name = "gcErrorLog"
        Me.gcErrorLog.Size = New System.Drawing.Size(343, 199)
        Me.gcErrorLog.TabIndex = 2
        Me.gcErrorLog.Text = "Error Log"
        '
        'mmErrorLog
        '
        Me.mmErrorLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.mmErrorLog.Location = New System.Drawing.Point(2, 22)
        Me.mmErrorLog.Name = "mmErrorLog"
        Me.mmErrorLog.Properties.ReadOnly = True
        Me.mmErrorLog.Properties.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.mmErrorLog.Size = New System.Drawing.Size(339, 175)
        Me.mmErrorLog.TabIndex = 1
        '
        'dsMaster
        '
        Me.dsMaster.DataSetName = "dsMaster"
        Me.dsMaster.Relations.AddRange(New System.Data.DataRelation() {New System.Data.DataRelation("rel_Connection_Task", FTableDBConnection, FTableTask, New String() {"AcDBConnectionID"}, New String() {"AcDBConnectionID"}, False), New System.Data.DataRelation("rel_Task_FixTime", FTableTask, FTableFixTime, New String() {"AcTaskID", "AcDBConnectionID"}, New String() {"AcTaskID", "AcDBConnectionID"}, False)})
        Me.dsMaster.Tables.AddRange(New System.Data.DataTable() {Me.dtAcDBConnection, Me.dtAcTask, Me.dtAcTaskFixTime})
        '
        'dtAcDBConnection
        '
        Me.dtAcDBConnection.Columns.AddRange(New System.Data.DataColumn() {Me.DataColumn1, Me.DataColumn2, Me.DataColumn3, Me.DataColumn4, Me.DataColumn5, Me.DataColumn6, Me.DataColumn7, Me.DataColumn28, Me.DataColumn29, Me.DataColumn45, Me.DataColumn46, Me.DataColumn47, Me.DataColumn48, Me.DataColumn49, Me.DataColumn50, Me.DataColumn51, Me.DataColumn52, Me.DataColumn53, Me.DataColumn54, Me.DataColumn55, Me.DataColumn56, Me.DataColumn57, Me.DataColumn58, Me.DataColumn59, Me.DataColumn60, Me.DataColumn61, Me.DataColumn62, Me.DataColumn63, Me.DataColumn64, Me.DataColumn65, Me.DataColumn66, Me.DataColumn67, Me.DataColumn68, Me.DataColumn69, Me.DataColumn70, Me.DataColumn71, Me.DataColumn103, Me.DataColumn104, Me.DataColumn105, Me.DataColumn106, Me.DataColumn107, Me.DataColumn110, Me.DataColumn111, Me.DataColumn112, Me.DataColumn113, Me.DataColumn114, Me.DataColumn115, Me.DataColumn116, Me.DataColumn117, Me.DataColumn126, Me.DataColumn127, Me.DataColumn128, Me.DataColumn129})
        Me.dtAcDBConnection.Constraints.AddRange(New System.Data.Constraint() {New System.Data.UniqueConstraint("Constraint1", New String() {"AcDBConnectionID"}, True)})
        Me.dtAcDBConnection.PrimaryKey = New System.Data.DataColumn() {Me.DataColumn1}
        Me.dtAcDBConnection.TableName = FTableDBConnection
        '
        'DataColumn1
        '
        Me.DataColumn1.AllowDBNull = False
        Me.DataColumn1.Caption = "ID"
        Me.DataColumn1.ColumnName = "AcDBConnectionID"
        Me.DataColumn1.DefaultValue = "GalsaRo"
        Me.DataColumn1.MaxLength = 40
        '
        'DataColumn2
        '
        Me.DataColumn2.Caption = "Name"
        Me.DataColumn2.ColumnName = "AcDBConnectionName"
        Me.DataColumn2.DefaultValue = "GalsaRo"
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
        Me.DataColumn6.DefaultValue = "YOUR_DB_PASSWORD"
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
        'DataColumn45
        '
        Me.DataColumn45.ColumnName = "ParentDBInstanceName"
        '
        'DataColumn46
        '
        Me.DataColumn46.ColumnName = "ParentDBUserName"
        '
        'DataColumn47
        '
        Me.DataColumn47.ColumnName = "ParentDBPassword"
        '
        'DataColumn48
        '
        Me.DataColumn48.ColumnName = "ParentDBIsIntegratedSecurity"
        '
        'DataColumn49
        '
        Me.DataColumn49.ColumnName = "ParentDBConnectionString"
        '
        'DataColumn50
        '
        Me.DataColumn50.ColumnName = "ParentDBDatabaseName"
        '
        'DataColumn51
        '
        Me.DataColumn51.ColumnName = "BranchAcCompanyID"
        '
        'DataColumn52
        '
        Me.DataColumn52.ColumnName = "AcClientSocketSubCompID"
        '
        'DataColumn53
        '
        Me.DataColumn53.ColumnName = "CopyIfNewStockCost"
        '
        'DataColumn54
        '
        Me.DataColumn54.ColumnName = "CopyIfNewStockPrice1"
        '
        'DataColumn55
        '
        Me.DataColumn55.ColumnName = "CopyIfNewStockPrice2"
        '
        'DataColumn56
        '
        Me.DataColumn56.ColumnName = "CopyIfNewStockPrice3"
        '
        'DataColumn57
        '
        Me.DataColumn57.ColumnName = "CopyIfNewStockPrice4"
        '
        'DataColumn58
        '
        Me.DataColumn58.ColumnName = "CopyIfNewStockPrice5"
        '
        'DataColumn59
        '
        Me.DataColumn59.ColumnName = "CopyIfChangeStockCost"
        '
        'DataColumn60
        '
        Me.DataColumn60.ColumnName = "CopyIfChangeStockPrice1"
        '
        'DataColumn61
        '
        Me.DataColumn61.ColumnName = "CopyIfChangeStockPrice2"
        '
        'DataColumn62
        '
        Me.DataColumn62.ColumnName = "CopyIfChangeStockPrice3"
        '
        'DataColumn63
        '
        Me.DataColumn63.ColumnName = "CopyIfChangeStockPrice4"
        '
        'DataColumn64
        '
        Me.DataColumn64.ColumnName = "CopyIfChangeStockPrice5"
        '
        'DataColumn65
        '
        Me.DataColumn65.ColumnName = "CopyIfChangeStockIsActive"
        '
        'DataColumn66
        '
        Me.DataColumn66.ColumnName = "CopyIfChangeStockAlertLevel"
        '
        'DataColumn67
        '
        Me.DataColumn67.ColumnName = "CopyIfChangeStockReorderLevel"
        '
        'DataColumn68
        '
        Me.DataColumn68.ColumnName = "CopyIfChangeGLDistribution"
        '
        'DataColumn69
        '
        Me.DataColumn69.ColumnName = "CopyIfChangeStockCommissionSetting"
        '
        'DataColumn70
        '
        Me.DataColumn70.ColumnName = "CopyIfChangeStockExtraRemark"
        '
        'DataColumn71
        '
        Me.DataColumn71.ColumnName = "CopyIfChangeStockISBN"
        '
        'DataColumn103
        '
        Me.DataColumn103.ColumnName = "CopyIfNewStockReferenceCost"
        '
        'DataColumn104
        '
        Me.DataColumn104.ColumnName = "CopyIfChangeStockReferenceCost"
        '
        'DataColumn105
        '
        Me.DataColumn105.ColumnName = "CopyIfChangeStockNotes"
        '
        'DataColumn106
        '
        Me.DataColumn106.ColumnName = "CopyIfNewStockCostingMethod"
        '
        'DataColumn107
        '
        Me.DataColumn107.ColumnName = "CopyIfChangeStockCostingMethod"
        '
        'DataColumn110
        '
        Me.DataColumn110.ColumnName = "CopyIfChangeStockBrand"
        '
        'DataColumn111
        '
        Me.DataColumn111.ColumnName = "CopyIfChangeStockGroup"
        '
        'DataColumn112
        '
        Me.DataColumn112.ColumnName = "CopyIfChangeStockCategory"
        '
        'DataColumn113
        '
        Me.DataColumn113.ColumnName = "CopyIfChangeStockColor"
        '
        'DataColumn114
        '
        Me.DataColumn114.ColumnName = "CopyIfChangeStockSize"
        '
        'DataColumn115
        '
        Me.DataColumn115.ColumnName = "CopyIfChangeStockUDGroup1"
        '
        'DataColumn116
        '
        Me.DataColumn116.ColumnName = "CopyIfChangeStockUDGroup2"
        '
        'DataColumn117
        '
        Me.DataColumn117.ColumnName = "CopyIfChangeStockUDGroup3"
        '
        'DataColumn126
        '
        Me.DataColumn126.ColumnName = "IsEnableCustomizeCustomerSelectScript"
        '
        'DataColumn127
        '
        Me.DataColumn127.ColumnName = "CustomizeCustomerSelectScript"
        '
        'DataColumn128
        '
        Me.DataColumn128.ColumnName = "IsEnableCustomizeCustomerInsertScript"
        '
        'DataColumn129
        '
        Me.DataColumn129.ColumnName = "CustomizeCustomerInsertScript"
        '
        'dtAcTask
        '
        Me.dtAcTask.Columns.AddRange(New System.Data.DataColumn() {Me.DataColumn8, Me.DataColumn9, Me.DataColumn10, Me.DataColumn11, Me.DataColumn12, Me.DataColumn13, Me.DataColumn14, Me.DataColumn15, Me.DataColumn16, Me.DataColumn17, Me.DataColumn18, Me.DataColumn19, Me.DataColumn20, Me.DataColumn21, Me.DataColumn22, Me.DataColumn39})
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
        'DataColumn39
        '
        Me.DataColumn39.Caption = "Task Description"
        Me.DataColumn39.ColumnName = "TaskDescription"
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
        'tmrTaskExecutor
        '
        Me.tmrTaskExecutor.Enabled = True
        Me.tmrTaskExecutor.Interval = 1000
        '
        'gcAction
        '
        Me.gcAction.AppearanceCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.gcAction.AppearanceCaption.Options.UseFont = True
        Me.gcAction.Controls.Add(Me.lblProgress)
        Me.gcAction.Controls.Add(Me.pbarMaster)
        Me.gcAction.Controls.Add(Me.LabelControl1)
        Me.gcAction.Controls.Add(Me.txtLogLineMaxLimit)
        Me.gcAction.Controls.Add(Me.chkAutoClearLog)
        Me.gcAction.Controls.Add(Me.btnClearLog)
        Me.gcAction.Controls.Add(Me.btnExecuteCurrentTask)
        Me.gcAction.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.gcAction.Location = New System.Drawing.Point(0, 426)
        Me.gcAction.Name = "gcAction"
        Me.gcAction.Size = New System.Drawing.Size(762, 103)
        Me.gcAction.TabIndex = 2
        Me.gcAction.Text = "Action"
        '
        'lblProgress
        '
        Me.lblProgress.Location = New System.Drawing.Point(348, 51)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(4, 13)
        Me.lblProgress.TabIndex = 6
        Me.lblProgress.Text = "-"
        '
        'pbarMaster
        '
        Me.pbarMaster.Location = New System.Drawing.Point(346, 68)
        Me.pbarMaster.Name = "pbarMaster"
        Me.pbarMaster.Properties.ShowTitle = True
        Me.pbarMaster.Size = New System.Drawing.Size(248, 18)
        Me.pbarMaster.TabIndex = 5
        '
        'LabelControl1
        '
        Me.LabelControl1.Location = New System.Drawing.Point(573, 28)
        Me.LabelControl1.Name = "LabelControl1"
        Me.LabelControl1.Size = New System.Drawing.Size(21, 13)
        Me.LabelControl1.TabIndex = 4
        Me.LabelControl1.Text = "lines"
        '
        'txtLogLineMaxLimit
        '
        Me.txtLogLineMaxLimit.EditValue = New Decimal(New Integer() {10000, 0, 0, 0})
        Me.txtLogLineMaxLimit.Location = New System.Drawing.Point(499, 25)
        Me.txtLogLineMaxLimit.Name = "txtLogLineMaxLimit"
        Me.txtLogLineMaxLimit.Properties.Buttons.AddRange(New DevExpress.XtraEditors.Controls.EditorButton() {New DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo)})
        Me.txtLogLineMaxLimit.Properties.MaxValue = New Decimal(New Integer() {100000, 0, 0, 0})
        Me.txtLogLineMaxLimit.Properties.MinValue = New Decimal(New Integer() {1, 0, 0, 0})
        Me.txtLogLineMaxLimit.Size = New System.Drawing.Size(68, 20)
        Me.txtLogLineMaxLimit.TabIndex = 3
        '
        'chkAutoClearLog
        '
        Me.chkAutoClearLog.EditValue = True
        Me.chkAutoClearLog.Location = New System.Drawing.Point(346, 25)
        Me.chkAutoClearLog.Name = "chkAutoClearLog"
        Me.chkAutoClearLog.Properties.Caption = "Automatic Clear Log every"
        Me.chkAutoClearLog.Size = New System.Drawing.Size(161, 19)
        Me.chkAutoClearLog.TabIndex = 2
        '
        'btnClearLog
        '
        Me.btnClearLog.ImageOptions.Image = CType(resources.GetObject("btnClearLog.ImageOptions.Image"), System.Drawing.Image)
        Me.btnClearLog.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.TopCenter
        Me.btnClearLog.Location = New System.Drawing.Point(179, 23)
        Me.btnClearLog.Name = "btnClearLog"
        Me.btnClearLog.Size = New System.Drawing.Size(141, 64)
        Me.btnClearLog.TabIndex = 1
        Me.btnClearLog.Text = "Clear Log"
        '
        'btnExecuteCurrentTask
        '
        Me.btnExecuteCurrentTask.ImageOptions.Image = CType(resources.GetObject("btnExecuteCurrentTask.ImageOptions.Image"), System.Drawing.Image)
        Me.btnExecuteCurrentTask.ImageOptions.Location = DevExpress.XtraEditors.ImageLocation.TopCenter
        Me.btnExecuteCurrentTask.Location = New System.Drawing.Point(19, 23)
        Me.btnExecuteCurrentTask.Name = "btnExecuteCurrentTask"
        Me.btnExecuteCurrentTask.Size = New System.Drawing.Size(141, 64)
        Me.btnExecuteCurrentTask.TabIndex = 0
        Me.btnExecuteCurrentTask.Text = "Execute Selected Task"
        '
        'SplitterControl1
        '
        Me.SplitterControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.SplitterControl1.Location = New System.Drawing.Point(0, 215)
        Me.SplitterControl1.Name = "SplitterControl1"
        Me.SplitterControl1.Size = New System.Drawing.Size(762, 12)
        Me.SplitterControl1.TabIndex = 3
        Me.SplitterControl1.TabStop = False
        '
        'SmartTaskProcessor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.gcLog)
        Me.Controls.Add(Me.SplitterControl1)
        Me.Controls.Add(Me.gcAction)
        Me.Controls.Add(Me.gcPlannedTask)
        Me.Name = "SmartTaskProcessor"
        Me.Size = New System.Drawing.Size(762, 529)
        CType(Me.gcPlannedTask, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gcPlannedTask.ResumeLayout(False)
        CType(Me.gcTaskQueue, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.bsTaskQueue, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dsTaskQueue, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtTaskQueue, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtTaskVersionCompatible, System.ComponentModel.ISupportInitialize).EndInit()
        ' Bound once the data set has its tables: under Mono a BindingSource drops a DataMember
        ' that its data set does not hold yet, and a Sort on it throws.
        Me.bsTaskQueue.DataMember = FTableTaskQueue
        Me.bsTaskQueue.DataSource = Me.dsTaskQueue
        Me.bsTaskQueue.Sort = "IsProcessed, TaskTime"
        CType(Me.gvTaskQueue, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkIsProcessed, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeGLDistribution, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockAlertLevel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockCommissionSetting, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockCost, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockExtraRemark, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockIsActive, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockISBN, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockPrice5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockReorderLevel, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockCost, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockPrice5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockNotes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockReferenceCost, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockReferenceCost, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfNewStockCostingMethod, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockCostingMethod, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockBrand, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockGroup, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockCategory, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockColor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockSize, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockUDGroup1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockUDGroup2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkCopyIfChangeStockUDGroup3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gcLog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gcLog.ResumeLayout(False)
        CType(Me.gcProcessLog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gcProcessLog.ResumeLayout(False)
        CType(Me.mmProcessLog.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gcErrorLog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gcErrorLog.ResumeLayout(False)
        CType(Me.mmErrorLog.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dsMaster, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtAcDBConnection, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtAcTask, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dtAcTaskFixTime, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gcAction, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gcAction.ResumeLayout(False)
        Me.gcAction.PerformLayout()
        CType(Me.pbarMaster.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.txtLogLineMaxLimit.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.chkAutoClearLog.Properties, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
