' Copies payment terms from the accounting system's COM server into the local SQL Server database.
' DoSyncData reads every term through the COM server's DBManager and walks the recordset from
' first to last. For each term it calls a stored procedure on one shared connection and advances
' the progress bar and text. A failed procedure call is logged, marks the sync as failed and moves
' on to the next row, while any other error ends the download.
Imports Atp.Smtp
Imports SmartEInvoiceRestClient.EinvoiceMSICService
Imports SmartEInvoiceRestClient.EinvoiceCountryService
Imports SmartEInvoiceRestClient.EinvoiceStateService
Imports SmartEInvoiceRestClient.EinvoiceClassificationCodeService
Imports SmartEInvoiceRestClient.EinvoiceExportSubmissionCsvService
Imports SmartEInvoiceRestClient.Enums
Imports mshtml
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Web.UI
Imports CsvHelper
Imports Newtonsoft.Json
Imports SmartEInvoiceRestClient
Imports DevExpress.Office.PInvoke.NativeMethods

Public Class SQLAccountingTaskRun_Download_Term
    Inherits SQLAccountingTaskBase

#Region "Constructor"
    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub
    Sub New()
        ' The Upload classes pass this same field to their select procedures along with the
        ' project ID.
        AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_DOWNLOAD_TERM
    End Sub
#End Region

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim vSQL As String = "SELECT Code, Description, TermDay FROM Terms ORDER BY Code"

        Dim vRecordSet As Object = Nothing

        SetProgressText("Download Terms...")

        ' One connection serves every per-row procedure call, and the Finally block closes it
        ' whatever happens.
        Dim DBCon As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            DBCon.Open()
            vRecordSet = MyComServer.DBManager.NewDataSet(vSQL)
            Dim vCurRow As Integer = 0
            Dim vTotalNoOfRec As Integer
            ' RecordCount becomes the progress bar maximum, so Position reaches it on the last
            ' row; with zero records the loop body never runs.
            vTotalNoOfRec = vRecordSet.RecordCount
            pbarMaster.Properties.Maximum = vTotalNoOfRec
            pbarMaster.Position = 0
            ' Paired with EnableControls in the Finally block, which is skipped if NewDataSet
            ' threw and vRecordSet is still Nothing.
            vRecordSet.DisableControls()
            vRecordSet.First

            While Not vRecordSet.eof
                vCurRow = vCurRow + 1

                SetProgressText(String.Format("Download Terms [{0} / {1}]...", vCurRow.ToString, vTotalNoOfRec.ToString))

                pbarMaster.Position += 1
                ' DoEvents lets the progress bar and text repaint while this loop holds the
                ' thread.
                System.Windows.Forms.Application.DoEvents()

                Dim vCode As String = vRecordSet.FindField("Code").AsString
                Dim vDescription As String = vRecordSet.FindField("Description").AsString
                ' Value is converted implicitly to Integer, and this line sits outside the per-row
                ' Try, so a value that cannot convert ends the whole download through the outer
                ' Catch.
                Dim vTermDay As Integer = vRecordSet.FindField("TermDay").Value

                Try
                    ' AcUserID is always the literal "SMART", and the 600-second timeout applies
                    ' to each call separately.
                    Using cmd = New SqlCommand("pfSyncSQLAccAcTermAddNewUpdateExists", DBCon)
                        With cmd
                            .CommandType = CommandType.StoredProcedure
                            .CommandTimeout = 600
                            With .Parameters
                                .AddWithValue("AcTermID", vCode)
                                .AddWithValue("AcTermDesc", vDescription)
                                .AddWithValue("TermDays", vTermDay)
                                .AddWithValue("AcUserID", "SMART")
                            End With
                            .ExecuteNonQuery()
                        End With
                    End Using

                Catch ex As Exception
                    ' A failure here only affects this term: the message is logged and the loop
                    ' continues with the next record.
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(ex.Message)

                End Try
                ' Without Next, eof never becomes true and the loop would not end.
                vRecordSet.Next()
            End While
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            DBCon.Close()
            If vRecordSet IsNot Nothing Then
                vRecordSet.EnableControls()
            End If

        End Try

    End Sub
End Class
