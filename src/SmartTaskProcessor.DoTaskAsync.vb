Imports System.ServiceProcess
Imports DevExpress.Spreadsheet

Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet
Imports ValbeRo.SmartTaskProcessor


Imports Newtonsoft.Json
Imports EXCELAPI.ExcelEngine
Imports SmartAccLibrary.AccDataReader

Imports SmartAccLibrary.AccClass_SmartEInvoice
Imports SmartAccLibrary.EncryptDecrypt
Imports System.Net.Http


Imports System.Data.OleDb
Imports SmartAccLibrary.ReportClass_Estatement
Imports SmartEInvoiceRestClient

Imports SmartAccLibrary.AccDataReader.ReadingStockBalance
Imports SmartAccLibrary.ReportClass_Report
Imports SmartAccLibrary.ReportClass_Cashflow

Imports SmartAccLibrary.ReportClass_ReportWithSubDetailWithHeader
Imports SmartAccLibrary.ReportClass_AccountDataLoader
Imports SmartGrabFoodSDK
Imports AmazonSp_Integration
Imports SmartAccLibrary.AccClass_Invoice
Imports DevExpress.Data.Extensions
Imports CsvHelper.Configuration

Imports SmartAccLibrary.ReportClass_ReportWithSubDetail
Imports Com.Lazada.Request
Imports Newtonsoft.Json.Linq

Partial Public Class SmartTaskProcessor
    Inherits DevExpress.XtraEditors.XtraUserControl


    ''' <summary>
    ''' Processes queue rows for one task. On a timer pass it takes the due rows that match
    ''' AcTaskID; with isManual set it takes the single row with a matching record ID. Each row gets
    ''' its own SqlConnection and its work is handed to HandleTaskLogicAsync. The row is stamped
    ''' afterwards whatever the outcome.
    ''' </summary>
    Public Async Function DoTaskAsync(ByVal paramTaskID As String, Optional ByVal isManual As Boolean = False, Optional ByVal manualDBConnectionString As String = Nothing) As Task

        Dim strFilter As String

        If isManual Then
            ' A manual run picks the row by record ID whatever its IsProcessed flag, so a finished
            ' job can be run again.
            strFilter = String.Format("TaskRecordID = '{0}'", paramTaskID)
        Else
            strFilter = String.Format("IsProcessed='N' AND AcTaskID = '{0}'", paramTaskID)
        End If

        ' Sorted by TaskTime so the oldest jobs run first. Select returns a fixed array, so runs
        ' queued inside this loop wait for a later pass.
        Dim filteredTaskQueue() As DataRow = dsTaskQueue.Tables(FTableTaskQueue).Select(strFilter, "TaskTime")

        For i As Integer = 0 To filteredTaskQueue.Length - 1

            Dim dr As DataRow = filteredTaskQueue(i)
            ' As in DoTask, a timer run stops at the first row whose time has not come yet.
            If Not isManual AndAlso Convert.ToDateTime(dr("TaskTime")) > Now Then Exit For
            Dim AcTaskID As String = dr("TaskType").ToString
            Dim DBDatabaseName As String = dr("DBDatabaseName").ToString
            ' A manual run takes the connection string from the caller and ignores the row's
            ' stored one, so the caller chooses which database the job runs against.
            Dim DBConnectionString As String = If(isManual, manualDBConnectionString, dr("DBConnectionString").ToString)

            Dim SDAcTaskBegin As DateTime = Now

            Using coon As New SqlClient.SqlConnection(DBConnectionString)
                Try

                    ' OpenAsync is inside the Try, so a connection failure is logged with the
                    ' database name and the Finally below still stamps the row.
                    Await coon.OpenAsync()
                    LogTask($"Task: Database: {DBDatabaseName}", False, "")

                    LogTask($"Task: {AcTaskID} begin {SDAcTaskBegin:dd-MM-yyyy HH:mm:ss}", False, "")

                    ' HandleTaskLogicAsync receives the connection already open. An exception it
                    ' lets out is logged by the Catch and does not stop the later rows.
                    Await HandleTaskLogicAsync(coon, AcTaskID, dr, DBDatabaseName)
                Catch ex As Exception
                    LogTask($"Error: {ex.Message}", True, DBDatabaseName)
                Finally
                    Dim ElapsedTime As TimeSpan = Now.Subtract(SDAcTaskBegin)
                    ' The hh specifier prints only the hour component, 0 to 23. A run of 1 h 2 min
                    ' 5 s shows 01:02:05, and one of 25 h shows 01:00:00.
                    LogTask($"Task: {AcTaskID} end {Now:dd-MM-yyyy HH:mm:ss}, Total Elapsed Time {ElapsedTime:hh\:mm\:ss}", False, "")

                    LogTask("----------------------------------------------------------------------------------------------------", False, "")

                    With dr
                        .BeginEdit()
                        .Item("ProcessTime") = Now
                        .EndEdit()
                    End With
                    ' AcceptChanges covers the whole queue table, so every pending edit in it, not
                    ' only this ProcessTime, is marked unchanged.
                    dsTaskQueue.Tables(FTableTaskQueue).AcceptChanges()

                    If isManual = False Then
                        ' This is set after AcceptChanges, so the row stays Modified, and the
                        ' IsProcessed='N' filter skips it on later timer passes. A manual run
                        ' leaves the flag as it was.
                        dr("IsProcessed") = "Y"
                        ' The next run is queued once for each connection row matching this job's
                        ' AcDBConnectionID.
                        For Each nextTask As DataRow In dsMaster.Tables(FTableDBConnection).Select($"AcDBConnectionID = '{dr("AcDBConnectionID").ToString}'")
                            ' Only the timer path calls DoBuildTaskQueue, passing paramTaskID with
                            ' each matching connection row. A manual run leaves the queue as it
                            ' is.
                            DoBuildTaskQueue(paramTaskID, nextTask)
                        Next
                    End If
                End Try
            End Using

        Next

    End Function
End Class
