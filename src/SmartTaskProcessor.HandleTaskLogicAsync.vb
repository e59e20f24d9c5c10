' Runs one scheduled task row by matching its task-type string to one routine on a new
' SmartSyncManager and awaiting that routine. The manager is built from the row and given this
' control's progress bar, progress label and process log memo before the routine runs, so its
' progress shows on this control. Each routine's error text ends up in one variable, either as the
' routine's return value or read back from the manager's SyncErrorLog. Non-empty text is then
' passed to LogTask with the display name of the process and the database name. An unmatched task
' type runs nothing and logs nothing.
Imports System.Data.SqlClient

Partial Public Class SmartTaskProcessor
    Inherits DevExpress.XtraEditors.XtraUserControl

    '------------------------------------------------------------------------------- start Xilnex Task Logic ----------------------------------------------------------------------------------------------
    Private Async Function HandleTaskLogicAsync(connection As SqlConnection, taskType As String, oRow As DataRow, dbName As String) As Task

        ' A new manager is built on every call from the task row, so no manager state carries from
        ' one task to the next.
        Dim ip As New SmartSyncManager(oRow)

        ' These three assignments must come before the Select Case, because the routine called
        ' below is the code that can use the controls for progress and log output.
        ip.pbarMaster = pbarMaster
        ip.lblProgress = lblProgress
        ip.mmProcessLog = mmProcessLog

        ' Both stay Nothing when no Case matches, and the check at the end then skips logging.
        Dim errorMessage As String = Nothing
        Dim processName As String = Nothing

        ' Cases are string comparisons, tested top to bottom with SystemTaskTypeToString called
        ' for each one, and the first match wins. If two task types gave the same string, only the
        ' earlier Case would run. Exceptions from a routine are not caught here and reach the
        ' caller of this function.
        Select Case taskType
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_TikTok_Products)
                processName = "Download TikTok Products"
                ' Routines called this way return their error text directly. Nothing or an empty
                ' string counts as success.
                errorMessage = Await ip.DoProcess_Download_TikTok_Products_Async(connection)
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_TikTok_Orders)
                processName = "Download TikTok Orders"
                errorMessage = Await ip.DoProcess_Download_TikTok_Orders_Async(connection)
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVanERP_Products)
                processName = "Download CalteVanERP Products"
                errorMessage = Await ip.DoProcess_Download_CalteVanERP_Products(connection)
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVanERP_Items)
                processName = "Download CalteVanERP Items"
                errorMessage = Await ip.DoProcess_Download_CalteVanERP_Items(connection)
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVanERP_Orders)
                processName = "Download CalteVanERP Orders"
                errorMessage = Await ip.DoProcess_Download_CalteVanERP_Orders(connection)
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVanERP_Products_Delta)
                processName = "Download CalteVanERP Products Delta"
                errorMessage = Await ip.DoProcess_Download_CalteVanERP_Products_Delta(connection)
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVanERP_Items_Delta)
                processName = "Download CalteVanERP Items Delta"
                errorMessage = Await ip.DoProcess_Download_CalteVanERP_Items_Delta(connection)
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVanERP_Orders_Delta)
                processName = "Download CalteVanERP Orders Delta"
                errorMessage = Await ip.DoProcess_Download_CalteVanERP_Orders_Delta(connection)
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.XILNEX_UPLOAD_SALES_INVOICE)
                processName = "Upload Xilnex Sales Invoice"
                errorMessage = Await ip.DoProcess_XILNEX_Upload_Sales_Invoice(connection)
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Create_CalteVanERP_PurchaseOrder)
                processName = "Add CalteVanERP PurchaseOrder"
                errorMessage = Await ip.DoProcess_create_CalteVanERP_PurchaseOrder(connection)
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Send_Scheduled_Emails)
                processName = "Add Send Scheduled Email"
                errorMessage = Await ip.DoProcess_Send_Scheduled_Emails_Async(connection)
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.GRABMART_REFRESH_TOKEN)
                processName = "GrabMart Refresh Token"
                ' This routine returns no text and writes its errors into SyncErrorLog instead. A
                ' fresh StringBuilder is set first so the text read back covers only this run. An
                ' empty builder gives an empty string, which the final check treats as success.
                ip.SyncErrorLog = New System.Text.StringBuilder
                Await ip.DoProcess_GRABMART_REFRESH_TOKEN()
                errorMessage = ip.SyncErrorLog.ToString
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.GRABFOOD_REFRESH_TOKEN)
                processName = "GrabFood Refresh Token"
                ' Same pattern as GrabMart refresh: reset SyncErrorLog, await the routine, then
                ' read the log back as the error text.
                ip.SyncErrorLog = New System.Text.StringBuilder
                Await ip.DoProcess_GRABFOOD_REFRESH_TOKEN()
                errorMessage = ip.SyncErrorLog.ToString
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.NOTICE_GRABFOOD_NEW_MENU_GET_FROM_DYNAMOD)
                processName = "Notice GrabFood New Menu"
                ip.SyncErrorLog = New System.Text.StringBuilder
                ' The order of steps matters here: reset the log, await the routine, then read the
                ' log. Reading it before the Await completes would miss errors the routine adds.
                Await ip.DoProcess_NOTICE_GRABFOOD_NEW_MENU_GET_FROM_DYNAMOD()
                errorMessage = ip.SyncErrorLog.ToString
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.GRABFOOD_MENU_SYNC_STATE)
                processName = "GrabFood Menu Sync State"
                ip.SyncErrorLog = New System.Text.StringBuilder
                Await ip.DoProcess_GRABFOOD_MENU_SYNC_STATE()
                errorMessage = ip.SyncErrorLog.ToString
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.UPDATE_GRABFOOD_MENU_ITEM)
                processName = "Update GrabFood Menu Item"
                ' The Grab menu-item and campaign routines from here down are called without the
                ' connection, unlike the download and upload routines above.
                errorMessage = Await ip.DoProcess_Update_GrabFood_Menu_Item()
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.UPDATE_GRABFOOD_MENU_ITEM_MODIFIER)
                processName = "Update GrabFood Menu Item Modifier"
                errorMessage = Await ip.DoProcess_Update_GrabFood_Menu_Item_Modifier()
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.UPLOAD_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD)
                processName = "Upload GrabFood Campaign Get From GalsaRo"
                errorMessage = Await ip.DoProcess_UPLOAD_GRABFOOD_CAMPAIGN_FROM_DYNAMOD()
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.UPDATE_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD)
                processName = "Update GrabFood Campaign Get From GalsaRo"
                errorMessage = Await ip.DoProcess_UPDATE_GRABFOOD_CAMPAIGN_FROM_DYNAMOD()
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DELETE_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD)
                processName = "Delete GrabFood Campaign Get From GalsaRo"
                errorMessage = Await ip.DoProcess_DELETE_GRABFOOD_CAMPAIGN_FROM_DYNAMOD()
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.NOTICE_GRABMART_NEW_MENU_GET_FROM_DYNAMOD)
                processName = "Notice GrabMart New Menu Get From GalsaRo"
                ip.SyncErrorLog = New System.Text.StringBuilder
                ' Same log-reset pattern as the GrabFood menu notice.
                Await ip.DoProcess_NOTICE_GRABMART_NEW_MENU_GET_FROM_DYNAMOD()
                errorMessage = ip.SyncErrorLog.ToString
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.UPLOAD_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD)
                processName = "Upload GrabMart Campaign Get From GalsaRo"
                errorMessage = Await ip.DoProcess_UPLOAD_GRABMART_CAMPAIGN_FROM_DYNAMOD()
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.UPDATE_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD)
                processName = "Update GrabMart Campaign Get From GalsaRo"
                errorMessage = Await ip.DoProcess_UPDATE_GRABMART_CAMPAIGN_FROM_DYNAMOD()
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DELETE_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD)
                processName = "Delete GrabMart Campaign Get From GalsaRo"
                errorMessage = Await ip.DoProcess_DELETE_GRABMART_CAMPAIGN_FROM_DYNAMOD()
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.UPDATE_GRABMART_MENU_ITEM)
                processName = "Update GrabMart Menu Item"
                errorMessage = Await ip.DoProcess_Update_GrabMart_Menu_Item()
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.UPDATE_GRABMART_MENU_ITEM_MODIFIER)
                processName = "Update GrabMart Menu Item Modifier"
                errorMessage = Await ip.DoProcess_Update_GrabMart_Menu_Item_Modifier()
            Case SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SSP_FILE_SYNC)
                processName = "SSP File Sync"
                ' This is the last Case and there is no Case Else, so a task type outside this
                ' list leaves errorMessage as Nothing.
                errorMessage = Await ip.DoProcess_SSP_FILE_SYNC()

        End Select

        '--- check result ----
        If Not String.IsNullOrEmpty(errorMessage) Then
            ' The message puts the display name in brackets before the error text. For example,
            ' processName "SSP File Sync" with errorMessage "timeout" gives "Error on [SSP File
            ' Sync]: timeout". That message is passed to LogTask with True and dbName.
            Me.LogTask(String.Format("Error on [{0}]: {1}", processName, errorMessage), True, dbName)
        End If

    End Function
    '------------------------------------------------------------------------------- end Xilnex Task Logic ----------------------------------------------------------------------------------------------

End Class
