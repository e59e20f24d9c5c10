' Defines an integration task that identifies itself to the shared task framework through its task
' ID and leaves the whole run to the base class. RunProcess only forwards the trigger method.
Imports System.Data.SqlClient
Imports DevExpress.Utils.CommonDialogs.Internal
Imports DevExpress.Utils.DialogService
Imports CsvHelper
Imports CsvHelper.Configuration
Imports MailBee.ImapMail
Imports MailBee
Imports DevExpress.Spreadsheet
Imports MailBee.Pop3Mail
Imports SmartAccLibrary.Shared.SmartAcc_Object
Imports SmartAccLibrary.Shared.SmartAcc_Object.SmartAcc_ObjectEnum
Imports SmartAccLibrary.SmartAcc_Business
Imports SmartAccLibrary
Imports SmartAccLibrary.Shared
Imports DevExpress.XtraEditors


Partial Public Class SmartIntegrationTaskRun_SYLANOR_IMPORT_SUP_CREDIT_NOTE : Inherits SmartIntegrationTaskBase
#Region "Declare Variable"
    Private myConnection As New SqlConnection

    Private FExpectedColumnList As New List(Of String)
    Private isHasError As Boolean = False

    Private ErrorMsg As String = ""

    Private isMoveToError As Boolean = False

#End Region

#Region "Processing Method"
    ''' <summary>
    ''' Adds no steps of its own, so the base run for the given trigger method is the complete
    ''' behaviour.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub
#End Region

    Public Sub New()
        ' Sets the inherited task ID at construction, so it is already in place before RunProcess
        ' can be called.
        AcIntegrationTaskMID = IntegrationTaskEnum.SYLANOR_IMPORT_SUP_CREDIT_NOTE
    End Sub

End Class
