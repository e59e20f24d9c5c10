' Base class for one sync run between a sub-company database and its parent database, meant to be
' subclassed for each data type named in AcClientSocketSyncIDEnum. RunProcess resets the error
' log, stores the trigger and connection, then calls DoProcess_BeforeRun, DoSyncData and
' DoProcess_AfterRun in that order. The run starts as Success; caught errors in the lookup and
' logging helpers switch it to Failed and append to SyncErrorLog. DoProcess_AfterRun then writes
' status, times and log text to the parent database. Progress text appears only when a label has
' been assigned.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors

Public Class SmartSyncBase

    ''' <summary>
    ''' Supplies both connection strings and the AcClientSocketSubCompID; every helper reads it
    ''' without a Nothing check, so it must be set first, as RunProcess does.
    ''' </summary>
    Private _myDBConnection As AcDBConnection
    Private _AcClientSocketSyncID As AcClientSocketSyncIDEnum
    Private _SyncTriggerMethod As SyncTriggerMethodEnum
    ''' <summary>
    ''' Only DoProcess_BeforeRun sets this back to Success; within a run, the shown code only moves
    ''' it from Success to Failed.
    ''' </summary>
    Private _SyncStatus As SyncStatusEnum
    Private _SyncErrorLog As Text.StringBuilder
    Private _SyncStartDate As Date
    Private _SyncEndDate As Date

    'for progress
    Private _pbarMaster As ProgressBarControl
    Private _lblProgress As LabelControl

    Property myDBConnection() As AcDBConnection
        Get
            Return _myDBConnection
        End Get
        Set(ByVal value As AcDBConnection)
            _myDBConnection = value
        End Set
    End Property

    Property AcClientSocketSyncID() As AcClientSocketSyncIDEnum
        Get
            Return _AcClientSocketSyncID
        End Get
        Set(ByVal value As AcClientSocketSyncIDEnum)
            _AcClientSocketSyncID = value
        End Set
    End Property

    Property SyncTriggerMethod() As SyncTriggerMethodEnum
        Get
            Return _SyncTriggerMethod
        End Get
        Set(ByVal value As SyncTriggerMethodEnum)
            _SyncTriggerMethod = value
        End Set
    End Property

    Property SyncStatus() As SyncStatusEnum
        Get
            Return _SyncStatus
        End Get
        Set(ByVal value As SyncStatusEnum)
            _SyncStatus = value
        End Set
    End Property

    Property SyncErrorLog() As Text.StringBuilder
        Get
            Return _SyncErrorLog
        End Get
        Set(ByVal value As Text.StringBuilder)
            _SyncErrorLog = value
        End Set
    End Property

    Protected Property SyncStartDate() As Date
        Get
            Return _SyncStartDate
        End Get
        Set(ByVal value As Date)
            _SyncStartDate = value
        End Set
    End Property

    Protected Property SyncEndDate() As Date
        Get
            Return _SyncEndDate
        End Get
        Set(ByVal value As Date)
            _SyncEndDate = value
        End Set
    End Property

    Property pbarMaster() As ProgressBarControl
        Get
            Return _pbarMaster
        End Get
        Set(ByVal value As ProgressBarControl)
            _pbarMaster = value
        End Set
    End Property

    Property lblProgress() As LabelControl
        Get
            Return _lblProgress
        End Get
        Set(ByVal value As LabelControl)
            _lblProgress = value
        End Set
    End Property

    Function GetLastSyncDateByType() As Date
        ' Defaults to 1 Jan 3000 and is returned unchanged when no row is found or any error
        ' occurs, so callers get a far-future date instead of an exception; an error also marks
        ' the run Failed and goes to SyncErrorLog.
        Dim vLastSyncDateByTag As Date = New Date(3000, 1, 1)
        Dim cnConnection As SqlConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            cnConnection.Open()
            ' create data adapter
            Using da As SqlDataAdapter = New SqlDataAdapter("pfGetAcClientSocketSubCompSyncAsLastSyncDateByID", cnConnection)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                With da.SelectCommand.Parameters
                    .AddWithValue("@AcClientSocketSubCompID", myDBConnection.AcClientSocketSubCompID)
                    ' Enum ToString sends the member name, so StockBrand goes as "StockBrand", not
                    ' its value 18; DoUpdateProcessLog keys its row the same way.
                    .AddWithValue("@AcClientSocketSubCompSyncID", AcClientSocketSyncID.ToString)
                End With

                Dim dtb As DataTable = New DataTable
                da.Fill(dtb)
                If dtb.Rows.Count > 0 Then
                    ' Only the first row is read; a DBNull SyncDate makes Convert.ToDateTime throw
                    ' InvalidCastException, which the Catch turns into Failed and the 3000
                    ' default.
                    vLastSyncDateByTag = Convert.ToDateTime(dtb.Rows(0)("SyncDate"))
                End If
            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)

        Finally
            ' Runs on success and failure alike; Close on a connection that failed to open does
            ' not throw.
            cnConnection.Close()
        End Try

        Return vLastSyncDateByTag

    End Function

    ''' <summary>
    ''' Reads the parent database. With no matching row ExecuteScalar returns Nothing and ToString
    ''' throws, so the result stays an empty string. Unlike GetLastSyncDateByType, errors here leave
    ''' SyncStatus and SyncErrorLog untouched.
    ''' </summary>
    Public Function GetParentCompanyID() As String
        Dim vCompanyID As String = String.Empty
        Dim cnConnection As SqlConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            cnConnection.Open()

            Using cmd As SqlCommand = New SqlCommand("Select AcCompanyID FROM AcClientSocketSubComp WHERE AcClientSocketSubCompID= @AcClientSocketSubCompID", cnConnection)
                cmd.CommandType = CommandType.Text
                cmd.Parameters.AddWithValue("@AcClientSocketSubCompID", myDBConnection.AcClientSocketSubCompID)
                vCompanyID = cmd.ExecuteScalar().ToString
            End Using

        Catch ex As Exception

        Finally
            cnConnection.Close()
        End Try

        Return vCompanyID
    End Function

    ''' <summary>
    ''' Reads the sub-company database through DBConnectionString rather than the parent one. It
    ''' gives the same empty-string result when no row is found or any error occurs, and the error
    ''' is not recorded.
    ''' </summary>
    Public Function GetSubCompany_DefaultAcCostingMethodID(ByVal paramAcCompanyID As String) As String
        Dim vAcCostingMethodID As String = String.Empty
        Dim cnConnection As SqlConnection = New SqlConnection(myDBConnection.DBConnectionString)
        Try
            cnConnection.Open()

            Using cmd As SqlCommand = New SqlCommand("Select AcCostingMethodID FROM AcCompanySystemSetting WHERE AcCompanyID = @AcCompanyID", cnConnection)
                cmd.CommandType = CommandType.Text
                cmd.Parameters.AddWithValue("@AcCompanyID", paramAcCompanyID)
                vAcCostingMethodID = cmd.ExecuteScalar().ToString
            End Using

        Catch ex As Exception

        Finally
            cnConnection.Close()
        End Try

        Return vAcCostingMethodID
    End Function

    Protected Sub DoUpdateProcessLog()
        Dim cn As SqlConnection = New SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            cn.Open()
            Using cmd As SqlCommand = New SqlCommand("pfSetAcClientSocketSubCompSyncAsProcessLog", cn)
                cmd.CommandType = CommandType.StoredProcedure
                With cmd.Parameters
                    .AddWithValue("AcClientSocketSubCompID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcClientSocketSubCompSyncID", AcClientSocketSyncID.ToString)
                    ' SyncStartDate fills both SyncDate and SyncStartTime, so the stored sync date
                    ' carries the start time of the run.
                    .AddWithValue("SyncDate", SyncStartDate)
                    .AddWithValue("SyncStartTime", SyncStartDate)
                    .AddWithValue("SyncEndTime", SyncEndDate)
                    .AddWithValue("SyncStatus", SyncStatus.ToString)
                    .AddWithValue("SyncTriggerMethod", SyncTriggerMethod.ToString)
                    ' Carries every message appended during the run, one per line, including
                    ' failures from GetLastSyncDateByType.
                    .AddWithValue("SyncLog", SyncErrorLog.ToString)
                End With

                cmd.ExecuteNonQuery()

            End Using
        Catch ex As Exception
            ' After a failed log write nothing about this run reaches the head-office log; the
            ' error goes to SyncErrorLog for the caller.
            SyncStatus = SyncStatusEnum.Failed
            If SyncErrorLog IsNot Nothing Then SyncErrorLog.AppendLine(ex.Message)

        Finally
            cn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' SyncErrorLog is replaced before the steps run, so each run logs only its own errors. The
    ''' connection is stored before DoProcess_BeforeRun so all three steps can reach the databases.
    ''' </summary>
    Public Overridable Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)

        SyncErrorLog = New System.Text.StringBuilder

        SyncTriggerMethod = paramSyncTriggerMethod
        myDBConnection = paramAcDBConnection

        ' The three calls are not wrapped in Try. An exception escaping DoSyncData skips
        ' DoProcess_AfterRun, so no end time or log row is written for that run.
        DoProcess_BeforeRun()

        DoSyncData()

        DoProcess_AfterRun()

    End Sub

    Protected Overridable Sub DoProcess_BeforeRun()
        ' Now is local machine time, and the same clock feeds SyncEndDate, so the logged duration
        ' is end minus start.
        SyncStartDate = Now
        SyncStatus = SyncStatusEnum.Success

        SetProgressText("Process start...")
    End Sub

    ''' <summary>
    ''' Empty in the base class, so a plain instance logs a Success run with no data moved. Whatever
    ''' status and log text an override leaves are what DoProcess_AfterRun records.
    ''' </summary>
    Protected Overridable Sub DoSyncData()

    End Sub

    ''' <summary>
    ''' An override that skips MyBase.DoProcess_AfterRun also skips the end time and the log row.
    ''' </summary>
    Protected Overridable Sub DoProcess_AfterRun()
        SyncEndDate = Now
        DoUpdateProcessLog()

        SetProgressText("Process completed.")

    End Sub

    Protected Sub SetProgressText(ByVal paramText As String)
        If Not lblProgress Is Nothing Then
            lblProgress.Text = paramText
            ' DoEvents lets the label repaint while sync work blocks the UI thread. Other queued
            ' UI events can also run here, re-entering the form mid-run.
            System.Windows.Forms.Application.DoEvents()
        End If

    End Sub


    ''' <summary>
    ''' Values start at 1 and rise by one in declaration order, so inserting a member renumbers the
    ''' ones after it. Because names are sent to the database as strings, renaming a member changes
    ''' the stored key.
    ''' </summary>
    Public Enum AcClientSocketSyncIDEnum
        AcTerm = 1
        AcCurrency
        AcSupGroup
        AcSupUDGroup
        Supplier
        AcSupCompanySetting
        AcArea
        AcCusGroup
        AcCusUDGroup
        AcSalesmanGroup
        AcSalesman
        AcMemberEthnic
        AcMemberIncome
        AcMemberOccupation
        AcINCardPackage
        Customer
        AcCusCompanySetting

        'stock module
        StockBrand
        StockGroup
        StockCategory
        StockColor
        StockSize
        StockUDGroup1
        StockUDGroup2
        StockUDGroup3
        StockUOM
        StockCompany
        StockBarcode

        StockSupplierAs
        StockGLPosting

        StockBOM
        StockMatrix
        StockImage

        'pos module
        POSPurHistorySource

        'account
        AccountDepartment
        AccountJob
        AccountChart
        AccountFixAssetLink
        AccountStockLink
        AccountDefaultSetup
        StockDepartment

    End Enum

    ''' <summary>
    ''' Success is 0, so a new instance reports Success before any run.
    ''' </summary>
    Public Enum SyncStatusEnum
        Success
        Failed
    End Enum

    Public Enum SyncTriggerMethodEnum
        Auto
        Manual
    End Enum


End Class
