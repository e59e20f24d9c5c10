' Applies stock data already held in the database as one logged batch. DoSyncData first writes a
' batch-start entry to the task log, then asks SmartXilnexDataManager to apply the stock records.
' A reported failure is turned into an exception, so the Catch records it in both the task log and
' SyncErrorLog.
Imports System.Text
Imports System.Windows.Forms
Imports System.Data.SqlClient

Public Class SmartXilnexTaskRun_Apply_Stock_Info
    Inherits SmartXilnexTaskBase

    Private myConnection As New SqlConnection
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SmartXilnexTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub
    Sub New()
        ' Identifies this runner to the base class as the apply-stock-info task.
        AcXilnexTaskMID = SmartXilnexTaskEnum.XILNEX_APPLY_STOCK_INFO
    End Sub
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        ' Millisecond timestamp shared by both task-log entries, so that the start entry and the
        ' error entry belong to the same run.
        Dim strGenDate As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        Dim iBatchRefNo As Integer = 0
        Dim MySmartXilnexDataManager As New SmartXilnexDataManager(myDBConnection.DBConnectionString)

        Dim strAcCompanyID As String = AcCompanyID
        Dim sbErrorData As New StringBuilder
        Dim iDataCount As Integer = 0

        Try
            lblProgress.Text = "Applying new and changes of stock info..."
            DoAddLog(lblProgress.Text)
            ' Lets the form repaint the label before the database work blocks the thread.
            Application.DoEvents()

            Dim strErrorMsg As String = String.Empty
            iBatchRefNo += 1
            AddToTaskLog(strGenDate, iBatchRefNo, 0, 0, 0, String.Empty)
            ' A False result is rethrown, so that its message reaches the Catch and is recorded in
            ' the task log and in SyncErrorLog.
            If MySmartXilnexDataManager.DoSaveToDatabase_Apply_XilnexStock(strErrorMsg) = False Then
                Throw New Exception(strErrorMsg)
            End If

            lblProgress.Text = "Process completed."
            Application.DoEvents()

        Catch ex As Exception
            AddToTaskLog(strGenDate, iBatchRefNo, iDataCount, iDataCount, 0, ex.Message)
            lblProgress.Text = "Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try
    End Sub

End Class
