' Defines an integration task that inherits its run behaviour from SmartIntegrationTaskBase. The
' constructor assigns the task identifier, and RunProcess passes the trigger method straight to
' the base implementation and adds nothing of its own. The fields hold a SQL connection, an
' expected-column list and error-tracking flags.
Imports CsvHelper
Imports System.Activities.Expressions
Imports System.Data.SqlClient
Imports SmartIntegrationService
Imports DevExpress.Office.PInvoke
Imports DevExpress.XtraSpreadsheet.Commands
Imports DevExpress.XtraPrinting.Native
Imports SmartAccLibrary.ServiceReference1
Imports System.Data.Entity.Core.Common.CommandTrees.ExpressionBuilder
Imports Atp.FileSystem
Imports DevExpress.Spreadsheet
Imports Newtonsoft.Json
Imports DevExpress.XtraEditors
Imports Atp.Ftp
Imports Stimulsoft.Base
Imports WApp
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports Haley.Models.IssueReceive
Imports Haley.Utils
Imports TALRORIA.Utils

Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase

    ''' <summary>
    ''' A fresh SqlConnection is created for each task instance, with no connection string set here.
    ''' </summary>
    Dim myConnection As New SqlClient.SqlConnection

    Dim FExpectedColumnList As New List(Of String)
    Dim isHasError As Boolean = False 'เก็บสถานะว่ามีรายการไหนผิดรึเปล่า
    Dim ErrorMsg As String = ""

    Dim isMoveToError As Boolean = False


    ''' <summary>
    ''' Adds no steps, so each run behaves exactly as the base class does for the given trigger
    ''' method.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub


    Public Sub New()
        MyBase.New()
        ' Assigned after MyBase.New, so this value replaces any identifier the base constructor
        ' might set.
        Me.AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_CUS_CREDIT_NOTE


    End Sub

End Class
