Imports System.Data.SqlClient
Imports System.Text
Imports DevExpress.XtraEditors

''' <summary>
''' Runs the RFID Antz jobs of one company and project. Each DoTask method builds a fresh run item,
''' hands it this manager as its TaskManager together with the shared connection and progress
''' controls, and runs it. The messages of every run are collected in SyncErrorLog, which the caller
''' copies into its own log after each DoTask call.
''' </summary>
Public Class RFIDAntzTaskManager

    Public Property MySyncTriggerMethod As RFIDAntzTaskBase.SyncTriggerMethodEnum = RFIDAntzTaskBase.SyncTriggerMethodEnum.Auto
    Public Property pbarMaster As ProgressBarControl
    Public Property lblProgress As LabelControl
    Public Property SyncErrorLog As StringBuilder
    Public Property SyncBy As String

    Public Property AcCompanyID As String
    Public Property AcRFIDAntzProjectMID As String

    Private FAcDBConnection As AcDBConnection
    ''' <summary>
    ''' The caller's log, handed in at construction. A DoTask call that fails writes its exception
    ''' here.
    ''' </summary>
    Private FCallerSyncErrorLog As StringBuilder

    Private FSettingProjectMID As String
    Private FRFIDAntzAPIURL As String
    Private FRFIDAntzAPIKey As String
    Private FRFIDAntz_DefaultWarehouse_ID As String

    Public Sub New(ByVal paramAcDBConnection As AcDBConnection, ByVal paramSyncErrorLog As StringBuilder)
        FAcDBConnection = paramAcDBConnection
        FCallerSyncErrorLog = paramSyncErrorLog
        SyncErrorLog = New StringBuilder()
    End Sub

#Region "Project Setting"
    ''' <summary>
    ''' Base address of the RFID Antz service; the runs append the resource name ("ECommOrder",
    ''' "DistOrder", "MarkSold", "SalesReturn").
    ''' </summary>
    Public ReadOnly Property RFIDAntzAPIURL As String
        Get
            DoLoadProjectSetting()
            Return FRFIDAntzAPIURL
        End Get
    End Property

    ''' <summary>
    ''' Sent by the runs as the x-api-key header.
    ''' </summary>
    Public ReadOnly Property RFIDAntzAPIKey As String
        Get
            DoLoadProjectSetting()
            Return FRFIDAntzAPIKey
        End Get
    End Property

    Public ReadOnly Property RFIDAntz_DefaultWarehouse_ID As String
        Get
            DoLoadProjectSetting()
            Return FRFIDAntz_DefaultWarehouse_ID
        End Get
    End Property

    ''' <summary>
    ''' Reads the service settings of AcRFIDAntzProjectMID once; they are read again only when the
    ''' project ID changes. A project with no row leaves them empty.
    ''' </summary>
    Private Sub DoLoadProjectSetting()
        If FSettingProjectMID IsNot Nothing AndAlso FSettingProjectMID = AcRFIDAntzProjectMID Then Exit Sub

        FRFIDAntzAPIURL = String.Empty
        FRFIDAntzAPIKey = String.Empty
        FRFIDAntz_DefaultWarehouse_ID = String.Empty

        Using myConnection As New SqlConnection(FAcDBConnection.DBConnectionString)
            Using myCommand As New SqlCommand("SELECT RFIDAntzAPIURL, RFIDAntzAPIKey, RFIDAntz_DefaultWarehouse_ID FROM AcRFIDAntzProjectM WHERE AcRFIDAntzProjectMID = @AcRFIDAntzProjectMID", myConnection)
                myCommand.Parameters.AddWithValue("@AcRFIDAntzProjectMID", AcRFIDAntzProjectMID)
                myConnection.Open()
                Using myReader As SqlDataReader = myCommand.ExecuteReader()
                    If myReader.Read() Then
                        FRFIDAntzAPIURL = myReader("RFIDAntzAPIURL").ToString
                        FRFIDAntzAPIKey = myReader("RFIDAntzAPIKey").ToString
                        FRFIDAntz_DefaultWarehouse_ID = myReader("RFIDAntz_DefaultWarehouse_ID").ToString
                    End If
                End Using
            End Using
        End Using

        FSettingProjectMID = AcRFIDAntzProjectMID
    End Sub
#End Region

#Region "Tasks"
    Public Function DoTask_POST_MARK_SOLD() As Boolean
        Return DoRunTask(New RFIDAntzTaskRun_Post_Mark_Sold)
    End Function

    Public Function DoTask_POST_SALES_RETURN() As Boolean
        Return DoRunTask(New RFIDAntzTaskRun_Post_Sales_Return)
    End Function

    Public Function DoTask_CREATE_ECOM_ORDER() As Boolean
        Return DoRunTask(New RFIDAntzTaskRun_Create_Ecom_Order)
    End Function

    Public Function DoTask_UPDATE_ECOM_ORDER() As Boolean
        Return DoRunTask(New RFIDAntzTaskRun_Update_Ecom_Order)
    End Function

    Public Function DoTask_DELETE_ECOM_ORDER() As Boolean
        Return DoRunTask(New RFIDAntzTaskRun_Delete_Ecom_Order)
    End Function

    Public Function DoTask_VOID_ECOM_ORDER() As Boolean
        Return DoRunTask(New RFIDAntzTaskRun_Void_Ecom_Order)
    End Function

    Public Function DoTask_CREATE_DIST_ORDER() As Boolean
        Return DoRunTask(New RFIDAntzTaskRun_Create_Dist_Order)
    End Function

    Public Function DoTask_UPDATE_DIST_ORDER() As Boolean
        Return DoRunTask(New RFIDAntzTaskRun_Update_Dist_Order)
    End Function

    Public Function DoTask_DELETE_DIST_ORDER() As Boolean
        Return DoRunTask(New RFIDAntzTaskRun_Delete_Dist_Order)
    End Function

    ''' <summary>
    ''' Hands the run item this manager's settings and runs it. Returns True when the run finishes
    ''' without throwing; the run's own messages are added to SyncErrorLog either way.
    ''' </summary>
    Private Function DoRunTask(ByVal paramTaskRunItem As RFIDAntzTaskBase) As Boolean
        Dim vReturn As Boolean = False

        Try
            paramTaskRunItem.TaskManager = Me
            paramTaskRunItem.myDBConnection = FAcDBConnection
            paramTaskRunItem.pbarMaster = pbarMaster
            paramTaskRunItem.lblProgress = lblProgress
            paramTaskRunItem.SyncBy = SyncBy

            paramTaskRunItem.RunProcess(MySyncTriggerMethod)
            vReturn = True

        Catch ex As Exception
            vReturn = False
            If FCallerSyncErrorLog IsNot Nothing Then FCallerSyncErrorLog.AppendLine(ex.Message)
        Finally
            If paramTaskRunItem.SyncErrorLog IsNot Nothing AndAlso paramTaskRunItem.SyncErrorLog.Length > 0 Then
                SyncErrorLog.Append(paramTaskRunItem.SyncErrorLog.ToString)
            End If
        End Try

        Return vReturn
    End Function
#End Region

End Class
