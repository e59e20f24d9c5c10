' Main MDI host window that lives in the system tray. On load it upgrades the embedded client
' database schema, logs the start, opens the process manager child if connection rows exist, then
' hides to the tray. Tray icon, context menu and ribbon buttons all route through MinimizeToTray,
' DoOpenProcessManager, DoOpenSetting and CloseApplication. DoOpenSetting closes the process
' manager child before showing the setup dialog modally, then reopens it. The tray tooltip is
' rebuilt from the embedded database's notification label whenever the window hides or the process
' manager is opened.
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTabbedMdi
Imports SmartAccLibrary.SmartAcc

Public Class dpm00000

    Public bAllowSetup As Boolean = True

    Private bAllowSyncData As Boolean = True

    Public Sub New()
        InitializeComponent()
        Stimulsoft.Base.StiLicense.Key = "YOUR_STIMULSOFT_LICENSE_KEY"
        MailBee.Global.LicenseKey = "YOUR_MAILBEE_LICENSE_KEY"
    End Sub

    ''' <summary>
    ''' Order matters here: the schema upgrade and property refresh run before DoOpenProcessManager
    ''' reads the AcDBConnection table, and the window hides to the tray only after that child has
    ''' been opened.
    ''' </summary>
    Private Sub dpm00000_Load(sender As Object, e As EventArgs) Handles Me.Load

        DefaultBarAndDockingController1.Controller.LookAndFeel.SkinName = "Office 2016 Black"
        Text = String.Format("{0} {1} Build {2}", "DynaMod Process Manager", "2024.4", "0004")
        biSwitch.Caption = "x86 to x64"
        SmartClientEmbeddedDB.Instance.UpgradeSchema()
        SmartClientEmbeddedDB.Instance.RefreshProperty()

        SmartFileLogger.Instance.WriteToLog("Open", "Program")
        Application.DoEvents()

        DoOpenProcessManager()
        Application.DoEvents()

        MinimizeToTray()

    End Sub

    ''' <summary>
    ''' Logs the close and then calls Application.Exit, which ends the message loop for every form,
    ''' unlike the close paths that only hide to the tray.
    ''' </summary>
    Private Sub CloseApplication()
        SmartFileLogger.Instance.WriteToLog("Closed", "Program")
        Application.Exit()
    End Sub

    Private Sub biClose_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles biClose.ItemClick
        MinimizeToTray(True)
    End Sub

    Private Sub MinimizeToTrayToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles MinimizeToTrayToolStripMenuItem.Click
        MinimizeToTray()
    End Sub

    ''' <summary>
    ''' Double-click toggles the window: it is restored maximized only from Minimized, and any other
    ''' state sends it back to the tray.
    ''' </summary>
    Private Sub nfiMain_DoubleClick(sender As Object, e As EventArgs) Handles nfiMain.DoubleClick
        If Me.WindowState = FormWindowState.Minimized Then
            Me.Show()
            Me.WindowState = FormWindowState.Maximized
        Else
            MinimizeToTray(True)
        End If
    End Sub

    ''' <summary>
    ''' Hides only when the minimize checkbox is ticked, unless Close is True, which forces hiding;
    ''' the close button and tray double-click pass True so the program keeps running instead of
    ''' exiting.
    ''' </summary>
    Public Sub MinimizeToTray(Optional Close As Boolean = False)
        If chkMinimize.EditValue = True Or Close Then
            Me.WindowState = FormWindowState.Minimized
            Me.Hide()
            Me.Visible = False
            nfiMain.Visible = True
            RefreshLabel()
            Application.DoEvents()
        End If
    End Sub

    Private Sub RefreshLabel()
        Dim strLabel As String = String.Empty

        strLabel = "DynaMod Process Manager 2024.4 Build 0004"

        If SmartClientEmbeddedDB.Instance.NotificationLabel <> String.Empty Then
            strLabel += " - " & SmartClientEmbeddedDB.Instance.NotificationLabel
        End If

        ' Truncates to the first 63 characters so the tray tooltip stays within the length
        ' NotifyIcon accepts; for example, a 70-character label keeps only characters 0 to 62.
        If strLabel.Length >= 64 Then
            strLabel = strLabel.Substring(0, 63)
        End If

        nfiMain.Text = strLabel
        Application.DoEvents()
    End Sub

    Private Sub CloseToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles CloseToolStripMenuItem.Click
        CloseApplication()
    End Sub

    Private Sub ShowToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ShowToolStripMenuItem.Click
        Me.Show()
        Me.WindowState = FormWindowState.Maximized
    End Sub

    ''' <summary>
    ''' Opens the updater only while bAllowSetup is True; any exception is shown with its full text,
    ''' including the stack trace.
    ''' </summary>
    Private Sub biCheckUpdates_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles biCheckUpdates.ItemClick
        Try
            If bAllowSetup Then
                bAllowSyncData = False
                SmartUpdaterInfo.OpenSmartUpdater()
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "Error on Check Updates", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub biSetupConnectivity_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles biSetupConnectivity.ItemClick
        DoOpenSetting()
    End Sub

    ''' <summary>
    ''' Me.Close closes the main form after confirmation, whereas biClose only hides it to the tray.
    ''' </summary>
    Private Sub btnClose_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles btnClose.ItemClick
        If MessageBox.Show("Are you sure you want to exit the program?",
                           Text, MessageBoxButtons.YesNo,
                           MessageBoxIcon.Question) = DialogResult.Yes Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' If there is at least one AcDBConnection row, the process manager is shown or activated; with
    ''' none, the user is offered the setup dialog instead.
    ''' </summary>
    Private Sub biDownloadUpload_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles biDownloadUpload.ItemClick
        Dim strMsg As String = "No task configuration found.{0}{0}Would you like to " &
            "configure tasks now?"

        If SmartClientEmbeddedDB.Instance.MyDataset.Tables("AcDBConnection").Rows.Count > 0 Then
            DoOpenProcessManager()
        Else
            If MessageBox.Show(String.Format(strMsg, vbCrLf),
                               Text, MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question) = DialogResult.Yes Then
                DoOpenSetting()
            End If
        End If

    End Sub

    ''' <summary>
    ''' An existing process manager anywhere in OpenForms is activated and reused. Otherwise a new
    ''' one is created as an MDI child, but only when connection rows exist. With an empty table
    ''' nothing opens, but the tooltip is still refreshed.
    ''' </summary>
    Private Sub DoOpenProcessManager()


        For Each frm As Form In Application.OpenForms
            If TypeOf frm Is dpm20030ProcessManager Then
                frm.Activate()
                Exit Sub
            End If
        Next

        If SmartClientEmbeddedDB.Instance.MyDataset.Tables("AcDBConnection").Rows.Count > 0 Then
            Dim dpm20030ProcessManager As New dpm20030ProcessManager
            With dpm20030ProcessManager
                .MdiParent = Me
                .Show()
            End With
        End If

        RefreshLabel()
    End Sub

    Private Sub DoOpenSetting()

        ' Closes at most one process manager child, so the setup dialog edits settings while it is
        ' not running.
        For Each frm As XtraForm In Me.MdiChildren
            If TypeOf frm Is dpm20030ProcessManager Then
                frm.Close()
                Exit For
            End If
        Next

        Using dpm20010Setting As New dpm20010DatabaseAndTaskSetup
            dpm20010Setting.ShowDialog(Me)
        End Using

        ' Reopening after the dialog picks up newly saved connections; if every row was removed,
        ' no child is created.
        DoOpenProcessManager()
    End Sub

    ''' <summary>
    ''' Refreshes the clock caption on each tick in day-month-year, 24-hour format.
    ''' </summary>
    Private Sub tmrMaster_Tick(sender As Object, e As EventArgs) Handles tmrMaster.Tick
        Application.DoEvents()
        lblTime.Caption = Now.ToString("dd-MM-yyyy HH:mm:ss")

    End Sub

    Private Sub biSwitch_ItemClick(sender As Object, e As DevExpress.XtraBars.ItemClickEventArgs) Handles biSwitch.ItemClick
        Dim strMsg As String = String.Empty

        strMsg = "Are you sure you want to switch from 32bit to 64bit version?"

        ' The default button is No, so pressing Enter does not start the switch.
        If MessageBox.Show(strMsg, "Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            Try
                ' The switch is started before the close is logged.
                SmartUpdaterInfo.DoSwitch_x86_x64()
                ' CloseApplication runs only if DoSwitch_x86_x64 returns without throwing; on an
                ' exception the message is shown and the program stays open.
                CloseApplication()
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Smart Switcher", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
        End If
    End Sub
End Class
