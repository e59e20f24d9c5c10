' Defines an integration task whose run step only calls the base task's RunProcess, and whose
' constructor sets the inherited task identifier.
Imports System.Data.SqlClient
Imports SmartAccLibrary
Imports DevExpress.Export.Xl
Imports DevExpress.Spreadsheet
Imports FlexCel.Render

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_CREDIT_NOTE
    Inherits SmartIntegrationTaskBase
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        ' The trigger method is passed on unchanged, and nothing else runs after it returns.
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub
    Private myConnection As New SqlConnection
    Private FExpectedColumnList As New List(Of String)

    Private isHasError As Boolean = False
    Private ErrorMsg As String = ""
    Private isMoveToError As Boolean = False

    Public Sub New()
        AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_SUP_CREDIT_NOTE
    End Sub

End Class
