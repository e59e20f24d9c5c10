' Declares an integration task that records its task identifier when constructed and hands its run
' step straight to the base class, so the shown code adds no processing of its own.
Imports System.ComponentModel.Design
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit.Model
Imports FlexCel.XlsAdapter
Imports FlexCel.Core
Imports DevExpress.XtraSpreadsheet.Model
Imports DevExpress.Spreadsheet

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase
    Dim myConnection As New SqlConnection
    Dim FExpectedColumnList As New List(Of String)
    Dim isHasError As Boolean = False
    Dim ErrorMsg As String = ""
    Dim isMoveToError As Boolean = False
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartIntegrationTaskBase.SyncTriggerMethodEnum)
        ' Passes the trigger method on unchanged.
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub
    ''' <summary>
    ''' Sets the task value to SYLANOR_IMPORT_SUP_DEBIT_NOTE on every new instance, before
    ''' RunProcess can be called on it.
    ''' </summary>
    Public Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_SUP_DEBIT_NOTE
    End Sub
End Class
