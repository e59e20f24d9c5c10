' Defines an integration task that sets its task identifier when constructed and passes all run
' processing to SmartIntegrationTaskBase. The other half of this partial class may add the work
' behind the declared fields.
Imports System.Data.SqlClient
Imports CsvHelper
Imports System.ComponentModel.DataAnnotations
Imports System.Reflection
Imports System.Data.Common
Imports DevExpress.XtraSpreadsheet
Imports System.Net.Mail
Imports DevExpress.Spreadsheet

Partial Public Class SmartIntegrationTaskRun_BRAVETOR_IMPORT_CUS_DEBIT_NOTE
    Inherits SmartIntegrationTaskBase

#Region "Private Var"
    Private myConnection As New SqlConnection

    ''' <summary>
    ''' Holds the literal header text "Document Number Original", kept in one field so every lookup
    ''' uses the same spelling.
    ''' </summary>
    Private colNameDocNumOri As String = "Document Number Original"

    Private FExpectedColumnList As New List(Of String)

    Private isHasError As Boolean = False
    Private ErrorMsg As String = ""
    Private isMoveToError As Boolean = False

#End Region

#Region "Process Handling"
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        ' Passes the trigger method on unchanged.
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
#End Region

    Public Sub New()
        MyBase.New()

        '---- set identity to this module from list of eCCSIntegrationTasks ENUM. ----
        '---- must be matched with ID in integration_task table. ----
        AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_CUS_DEBIT_NOTE

    End Sub

End Class
