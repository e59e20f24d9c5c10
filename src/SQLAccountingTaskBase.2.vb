' Base class for one sync task between a SQL Accounting COM server and a SQL Server database.
' RunProcess drives a fixed sequence: it resets the error log and stores the trigger method and
' COM server, DoProcess_BeforeRun stamps the start time and marks the run Success, DoSyncData does
' the task's work, and DoProcess_AfterRun stamps the end time and writes a process-log row through
' a stored procedure. Those steps share SyncStatus, SyncErrorLog and the start and end dates.
' GetLastSyncDateByType reads back the last sync date stored for the same project and task pair.
Imports DevExpress.Utils

Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraBars
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid

Imports DevExpress.Spreadsheet
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports DevExpress.XtraWizard

Imports CsvHelper
Imports CsvHelper.Configuration

Imports System.Net.Http
Imports Newtonsoft.Json

Imports Atp.Ftp

Imports SmartAccLibrary
Imports Stimulsoft.Report
Imports MailBee
Imports MailBee.Mime
Imports MailBee.SmtpMail
Imports DevExpress.Office.Layout
Imports DevExpress.XtraPrint
Imports System.Data.SqlClient
Imports SmartEInvoiceRestClient

Imports LazopSdk
Imports Stimulsoft.Report.Components
Imports DevExpress.DataProcessing
Imports System.ComponentModel.DataAnnotations
Imports ComponentPro.Sftp
Imports ComponentPro.Compression
Imports System.Data.Common
Imports BoostApiSDK
Imports System.Web
Imports System.Text

Public Class SQLAccountingTaskBase

    Public Enum SyncTriggerMethodEnum
        Auto = 0
        Manual = 1
    End Enum

    Public Enum SyncStatusEnum
        Success = 0
        Failed = 1
    End Enum

    ''' <summary>
    ''' Members are sent to the stored procedures by name through ToString(), not by number, so
    ''' renaming a member changes the key stored and looked up in the database.
    ''' </summary>
    Public Enum SQLAccountingTaskEnum
        SQLACC_UPLOAD_AGENT = 1
        SQLACC_DOWNLOAD_AGENT = 2
        SQLACC_UPLOAD_AREA = 3
        SQLACC_DOWNLOAD_AREA = 4
        SQLACC_UPLOAD_TERM = 5
        SQLACC_DOWNLOAD_TERM = 6
        SQLACC_UPLOAD_CURRENCY = 7
        SQLACC_DOWNLOAD_CURRENCY = 8
        SQLACC_UPLOAD_PROJECT = 9
        SQLACC_DOWNLOAD_STOCK_GROUP = 10
        SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST = 11
        SQLACC_DOWNLOAD_TARIFF = 12
        SQLACC_DOWNLOAD_STOCK = 13
        SQLACC_DOWNLOAD_STOCK_CUSTOM_01 = 14
        SQLACC_UPLOAD_COMPANY_CATEGORY = 15
        SQLACC_UPLOAD_CUSTOMER = 16
        SQLACC_DOWNLOAD_COMPANY_CATEGORY = 17
        SQLACC_DOWNLOAD_CUSTOMER = 18
        SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01 = 19
        SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE = 20
        SQLACC_UPLOAD_CASH_SALES = 21
        SQLACC_UPLOAD_CASH_SALES_CUSTOM_01 = 22
        SQLACC_UPLOAD_CUSTOMER_INVOICE = 23
        SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01 = 24
        SQLACC_UPLOAD_STOCK_TRANSFER = 25
        SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01 = 26
        SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01 = 27

    End Enum



#Region "Global Variables"


    Public Property myDBConnection As AcDBConnection


    Public Property MyComServer As Object

    Public Property MySQLAccountingManager As SQLAccountingManager

    Public Property AcSQLAccProjectMID As String

    Public Property AcCompanyID As String
    Public Property AcSQLAccTaskID As SQLAccountingTaskEnum


    Public Property SyncTriggerMethod As SyncTriggerMethodEnum

    Public Property SyncStatus As SyncStatusEnum

    ''' <summary>
    ''' RunProcess replaces this with a new builder for each run, and DoUpdateProcessLog reads it,
    ''' so it must be set before the log is written.
    ''' </summary>
    Public Property SyncErrorLog As Text.StringBuilder
    Public Property SyncBy As String


    Protected Property SyncStartDate As Date
    Protected Property SyncEndDate As Date

    Public Property pbarMaster As ProgressBarControl
    Public Property lblProgress As LabelControl

#End Region

    Public Function GetLastSyncDateByType() As Date
        ' This far-future date is returned when no row is found or any step fails. Every exception
        ' is swallowed, including a LastSyncDate value that cannot convert to a date, so callers
        ' never see an error here.
        Dim ReturnValue As Date = New Date(3000, 1, 1)
        Dim connect As New SqlConnection(myDBConnection.DBConnectionString)

        Try
            connect.Open()
            Using command As New SqlDataAdapter("pfGetAcSQLAccProjectTaskAsLastSyncDateByID", connect)
                command.SelectCommand.CommandType = CommandType.StoredProcedure
                With command.SelectCommand.Parameters
                    .AddWithValue("@AcSQLAccProjectMID", AcSQLAccProjectMID)
                    .AddWithValue("@AcSQLAccTaskID", AcSQLAccTaskID.ToString())
                End With
                Dim dt As New DataTable
                command.Fill(dt)
                If dt.Rows.Count > 0 Then
                    ' Only the first row is used, even if the procedure returns several.
                    ReturnValue = Convert.ToDateTime(dt.Rows(0)("LastSyncDate"))
                End If
            End Using
        Catch ex As Exception

        Finally
            connect.Close()
        End Try

        Return ReturnValue
    End Function

    Protected Sub DoUpdateProcessLog()

        Dim connect As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            connect.Open()
            Using command As New SqlCommand("pfSetAcSQLAccProjectTaskAsProcessLog", connect)
                command.CommandType = CommandType.StoredProcedure
                With command.Parameters
                    .AddWithValue("AcSQLAccProjectMID", AcSQLAccProjectMID)
                    .AddWithValue("AcSQLAccTaskID", AcSQLAccTaskID.ToString())
                    ' LastSyncDate gets the run's start time, the same value passed as
                    ' SyncStartTime, not its end time.
                    .AddWithValue("LastSyncDate", SyncStartDate)
                    .AddWithValue("SyncStartTime", SyncStartDate)
                    .AddWithValue("SyncEndTime", SyncEndDate)
                    .AddWithValue("SyncStatus", SyncStatus.ToString())
                    .AddWithValue("SyncTriggerMethod", SyncTriggerMethod.ToString())
                    .AddWithValue("SyncBy", SyncBy)
                    .AddWithValue("SyncLog", SyncErrorLog.ToString())
                End With
                command.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' A logging failure is only reflected in SyncStatus in memory, because the status has
            ' already been sent in the call that failed.
            SyncStatus = SyncStatusEnum.Failed
        Finally
            connect.Close()
        End Try

    End Sub


    ''' <summary>
    ''' The order matters: the error log must exist before DoSyncData appends to it and before
    ''' DoProcess_AfterRun logs it.
    ''' </summary>
    Public Overridable Sub RunProcess(ByRef paramComServer As Object,
                                      paramSyncTriggerMethod As SyncTriggerMethodEnum)

        SyncErrorLog = New System.Text.StringBuilder
        SyncTriggerMethod = paramSyncTriggerMethod
        MyComServer = paramComServer

        Me.DoProcess_BeforeRun()
        Me.DoSyncData()

        Me.DoProcess_AfterRun()

    End Sub

    Protected Overridable Sub DoProcess_BeforeRun()

        Me.SyncStartDate = Now
        ' Each run starts as Success, so a Failed status from an earlier run on the same instance
        ' does not carry over. Overrides of DoSyncData must set Failed themselves.
        Me.SyncStatus = SyncStatusEnum.Success
        SetProgressText("Process start...")

    End Sub

    ''' <summary>
    ''' This is empty in the base class, so a task that does not override it logs a successful run
    ''' that did nothing.
    ''' </summary>
    Protected Overridable Sub DoSyncData()

    End Sub

    Protected Overridable Sub DoProcess_AfterRun()

        Me.SyncEndDate = Now

        ' The log is written before the final progress text, so "Process completed." appears even
        ' when logging failed.
        Me.DoUpdateProcessLog()

        SetProgressText("Process completed.")
    End Sub

    Protected Sub SetProgressText(ByVal paramText As String)

        ' Without a label, as in unattended runs, progress text is dropped silently.
        If lblProgress Is Nothing Then
            Exit Sub

        End If
        lblProgress.Text = paramText
        ' Pumps pending window messages so the label repaints while a long sync blocks the UI
        ' thread.
        Application.DoEvents()

    End Sub

End Class
