' Identifies this integration task to the base class through its task identifier, and runs it
' entirely through the base implementation without adding any steps of its own.
Imports System.Data.SqlClient
Imports CsvHelper
Imports CsvHelper.Configuration
Imports System.Security.Cryptography.X509Certificates
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit.Import.Doc
Imports FlexCel.XlsAdapter
Imports SmartEInvoiceRestClient.Models

Partial Public Class SmartIntegrationTaskRun_CA_IMPORT_CUS_REFUND_NOTE
    Inherits SmartIntegrationTaskBase

    Private myConnection As SqlConnection = New SqlConnection
    Private FExpectedColumnList As New List(Of String)

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New()

        ' Set in the constructor, so the identifier is already in place before any call to
        ' RunProcess reaches the base logic.
        AcIntegrationTaskMID = IntegrationTaskEnum.CA_IMPORT_CUS_REFUND_NOTE

    End Sub
End Class
