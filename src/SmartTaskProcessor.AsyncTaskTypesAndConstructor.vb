' Declares part of a DevExpress user control that holds a fixed set of task-type names treated as
' asynchronous and an integer counter that starts at zero. It also supplies the designer-style
' constructor and disposal. The set is built once per instance from SystemTaskTypeToString
' results, so a lookup matches only a string in exactly that form. The default HashSet comparer is
' ordinal and case-sensitive, and any duplicate conversions collapse into one entry.
Imports ValbeRo.SmartLib

Partial Public Class SmartTaskProcessor
    Inherits DevExpress.XtraEditors.XtraUserControl

    'Required by the Windows Form Designer

    Private _tickRunning As Integer = 0

    ' ===== AsyncTaskTypes =====
    Private ReadOnly AsyncTaskTypes As New HashSet(Of String) From {
       SystemTaskTypeToString(SystemTaskType.Download_TikTok_Products),
       SystemTaskTypeToString(SystemTaskType.Download_TikTok_Orders),
       SystemTaskTypeToString(SystemTaskType.Download_CalteVanERP_Products),
       SystemTaskTypeToString(SystemTaskType.Download_CalteVanERP_Items),
       SystemTaskTypeToString(SystemTaskType.Download_CalteVanERP_Orders),
       SystemTaskTypeToString(SystemTaskType.Download_CalteVanERP_Products_Delta),
       SystemTaskTypeToString(SystemTaskType.Download_CalteVanERP_Items_Delta),
       SystemTaskTypeToString(SystemTaskType.Download_CalteVanERP_Orders_Delta),
       SystemTaskTypeToString(SystemTaskType.XILNEX_UPLOAD_SALES_INVOICE),
       SystemTaskTypeToString(SystemTaskType.Create_CalteVanERP_PurchaseOrder),
       SystemTaskTypeToString(SystemTaskType.Send_Scheduled_Emails),
       SystemTaskTypeToString(SystemTaskType.GRABMART_REFRESH_TOKEN),
       SystemTaskTypeToString(SystemTaskType.NOTICE_GRABMART_NEW_MENU_GET_FROM_DYNAMOD),
       SystemTaskTypeToString(SystemTaskType.UPLOAD_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD),
       SystemTaskTypeToString(SystemTaskType.UPDATE_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD),
       SystemTaskTypeToString(SystemTaskType.DELETE_GRABMART_CAMPAIGN_GET_FROM_DYNAMOD),
       SystemTaskTypeToString(SystemTaskType.UPDATE_GRABMART_MENU_ITEM),
       SystemTaskTypeToString(SystemTaskType.UPDATE_GRABMART_MENU_ITEM_MODIFIER),
       SystemTaskTypeToString(SystemTaskType.GRABFOOD_REFRESH_TOKEN),
       SystemTaskTypeToString(SystemTaskType.NOTICE_GRABFOOD_NEW_MENU_GET_FROM_DYNAMOD),
       SystemTaskTypeToString(SystemTaskType.GRABFOOD_MENU_SYNC_STATE),
       SystemTaskTypeToString(SystemTaskType.UPDATE_GRABFOOD_MENU_ITEM),
       SystemTaskTypeToString(SystemTaskType.UPDATE_GRABFOOD_MENU_ITEM_MODIFIER),
       SystemTaskTypeToString(SystemTaskType.UPLOAD_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD),
       SystemTaskTypeToString(SystemTaskType.UPDATE_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD),
       SystemTaskTypeToString(SystemTaskType.DELETE_GRABFOOD_CAMPAIGN_GET_FROM_DYNAMOD),
       SystemTaskTypeToString(SystemTaskType.SSP_FILE_SYNC)
   }

    ''' <summary>
    ''' InitializeComponent runs here so the designer-created controls and the components container
    ''' exist before other code uses them; VB has already run field initializers such as the
    ''' task-type set by this point.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Owned components are released only on an explicit Dispose, not from a finalizer, and
        ' only when the designer created a container.
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        ' The base call comes last so the control itself is torn down after its owned components.
        MyBase.Dispose(disposing)
    End Sub

End Class
