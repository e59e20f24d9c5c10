' Declares an integration task that adds no work of its own: running it passes straight to the
' base class, and constructing it only sets its integration task identifier.
Imports System.Data.SqlClient
Imports CsvHelper
Imports DevExpress.Spreadsheet
Imports Newtonsoft.Json

Partial Public Class SmartIntegrationTaskRun_RENDATIX_IMPORT_SUP_INVOICE
	Inherits SmartIntegrationTaskBase
	Dim myConnection As New SqlConnection
	Dim FExpectedColumnList As New List(Of String)
	Dim isHasError As Boolean = False
	Dim ErrorMsg As String = ""
	Dim isMoveToError As Boolean = False
	''' <summary>
	''' The trigger method is forwarded unchanged to the base implementation.
	''' </summary>
	Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
		MyBase.RunProcess(paramSyncTriggerMethod)
	End Sub
	Public Sub New()
		AcIntegrationTaskMID = SmartIntegrationTaskBase.IntegrationTaskEnum.SYLANOR_IMPORT_SUP_INVOICE
	End Sub
End Class
