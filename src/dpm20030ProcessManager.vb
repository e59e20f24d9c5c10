''' <summary>
''' On load, creates a SmartTaskProcessor control, initialises it for all connections, fills it into
''' a new "Schedule Tasks" tab on xtcMaster, and only then calls its EWalletTask.
''' </summary>
Public Class dpm20030ProcessManager
    Private Const FTableDBConnection = "AcDBConnection"
    Private Const FTableTask = "AcTask"
    Private Const FTableFixTime = "AcTaskFixTime"

    Private Sub dpm20030ProcessManager_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        DoInitData()
    End Sub

    Private Sub DoInitData()
        'Create the tab for Task Scheduler
        Dim tabTaskScheduler As New DevExpress.XtraTab.XtraTabPage

        tabTaskScheduler.Text = "Schedule Tasks"
        Dim usr As New SmartTaskProcessor()

        usr.DoInitDataForAllConnection()
        usr.Dock = DockStyle.Fill
        tabTaskScheduler.Controls.Add(usr)
        Me.xtcMaster.TabPages.Add(tabTaskScheduler)
        ' Called only once the control has been docked and its tab added to xtcMaster.
        usr.EWalletTask()
    End Sub

End Class
