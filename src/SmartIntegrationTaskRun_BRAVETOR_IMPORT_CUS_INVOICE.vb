' Defines an integration task that sets its task identifier in the constructor and, when run,
' passes the trigger method straight to the base class's RunProcess without adding steps of its
' own.
Imports DevExpress.XtraEditors
Imports LazopSdk.Channel
Imports System.Data.SqlClient
Imports CsvHelper.Configuration
Imports CsvHelper
Imports Newtonsoft.Json
Imports DevExpress.Utils.StyleFormatConditions
Imports System.Web.UI.WebControls
Imports LazopSdk.Domain
Imports DevExpress.Data.ODataLinq.Helpers
Imports FlexCel.Report
Imports FlexCel.Core
Imports DevExpress.Office.History
Imports DevExpress.ClipboardSource.SpreadsheetML
Imports DevExpress.Spreadsheet
Imports System.IO.Compression

Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_INVOICE
    Inherits SmartIntegrationTaskBase

    Private myConnection As New SqlConnection
    Private FExpectedColumnList As New List(Of String)
    Private isHasError As Boolean = False
    Private ErrorMsg As String = ""
    Private isMoveToError As Boolean = False


    Public Sub New()
        ' Set at construction, so the identifier is in place before any RunProcess call reaches
        ' the base class.
        AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_CUS_INVOICE
    End Sub

    ''' <summary>
    ''' Whatever runs for each trigger method is decided by the base implementation; nothing runs
    ''' before or after it here.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

End Class
