' Runs one cut-off pass over supplier purchase orders that are waiting for automatic approval,
' reporting progress on caller-supplied DevExpress controls. ProcessAutoApprovalCutOff opens the
' connection and asks a stored procedure for the orders due at the schedule time fixed in the
' constructor and for today's weekday. It then runs the approve, reject, cancel or expire
' procedure for each row, based on its AutoApprovalAction column. Row errors go into SyncErrorLog,
' and results build up in SuccessfulGenDocumentNo. The summary is written through DoAddLog when
' the pass ends.
Imports CsvHelper
Imports DevExpress.Utils.Filtering.Internal
Imports DevExpress.Utils.Filtering
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraSpreadsheet.Commands
Imports FlexCel.Core
Imports Microsoft.VisualBasic.ApplicationServices
Imports Newtonsoft.Json
Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Forms
Imports BoostApiSDK.Models
Imports System.ComponentModel.DataAnnotations
Imports MailBee
Imports BoostApiSDK.Models.PaymentsReconciliationsSummaryResponse
Imports System.Data.OleDb

Public Class SmartAutoApprovalCutOffManager
    Public Property pbarMaster As DevExpress.XtraEditors.ProgressBarControl
    Public Property lblProgress As DevExpress.XtraEditors.LabelControl
    Public Property mmProcessLog As DevExpress.XtraEditors.MemoEdit

    ''' <summary>
    ''' Never cleared by ProcessAutoApprovalCutOff, so a second run on the same instance appends its
    ''' document numbers to the first run's text.
    ''' </summary>
    Public SuccessfulGenDocumentNo As String
    Public Property SyncBy As String
    Public Property SyncErrorLog As System.Text.StringBuilder


    Private myDBConnection As AcDBConnection

    Public Property currentDateTime As DateTime


    ''' <summary>
    ''' Worked out once in the constructor from currentDateTime, so assigning currentDateTime later
    ''' does not change the ScheduleDate sent to the query.
    ''' </summary>
    Private formattedDate As String

    Public Sub New(ByVal paramAcDBConnection As AcDBConnection)
        myDBConnection = paramAcDBConnection
        currentDateTime = DateTime.Now
        formattedDate = currentDateTime.ToString("yyyy/MM/dd HH:mm:ss")

        ' Created once per instance; each ProcessAutoApprovalCutOff call opens it and its Finally
        ' block closes it.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        SyncErrorLog = New System.Text.StringBuilder

    End Sub

#Region "Connection"
    Private myConnection As SqlClient.SqlConnection

    Private IsLockBySaveProcess As Boolean
    Private DocumentAsID As String
#End Region

    ''' <summary>
    ''' pbarMaster and lblProgress must be assigned before calling, because the Finally block uses
    ''' them unconditionally. A missing mmProcessLog only silences logging.
    ''' </summary>
    Public Sub ProcessAutoApprovalCutOff()

        If SyncErrorLog Is Nothing Then
            SyncErrorLog = New StringBuilder()
        End If

        Try

            myConnection.Open()

            Dim vdtTodayPO As New DataTable
            ' Read at call time, unlike ScheduleDate, which was fixed at construction. The weekday
            ' name in English, such as "Monday", is passed to the procedure.
            Dim vTodayDayOfWeek = DateTime.Today.DayOfWeek.ToString()
            Dim vSqlCommand As String = "EXEC pfGetAcApprovalSupPurchaseOrderM_IsAutoApproval @ScheduleDate, @TodayDayOfWeek"
            Using vCmd As New SqlClient.SqlDataAdapter(vSqlCommand, myConnection)
                vCmd.SelectCommand.CommandType = CommandType.Text
                ' 10 * 60 = 600 seconds, instead of the 30-second default, for the fetch of due
                ' orders.
                vCmd.SelectCommand.CommandTimeout = 10 * 60   'Default 'SQLCommand.CommandTimeout = 30 seconds
                vCmd.SelectCommand.Parameters.AddWithValue("ScheduleDate", formattedDate)
                vCmd.SelectCommand.Parameters.AddWithValue("TodayDayOfWeek", vTodayDayOfWeek)
                vCmd.Fill(vdtTodayPO)
            End Using

            If vdtTodayPO.Rows.Count > 0 Then

                Dim vTotalRows = vdtTodayPO.Rows.Count

                ' The bar's maximum is the row count and it moves one step before each row, so
                ' with 4 rows it reads 1, 2, 3, 4.
                pbarMaster.Properties.Maximum = vTotalRows
                pbarMaster.Position = 0

                For Each vItemRow As DataRow In vdtTodayPO.Rows
                    pbarMaster.Position += 1
                    ' Pumps pending window messages so the bar and log repaint while the loop
                    ' keeps the calling thread busy.
                    Application.DoEvents()
                    Try
                        ' Any value other than the four handled actions falls through to the skip
                        ' log message, and the row is left untouched.
                        If vItemRow.Item("AutoApprovalAction") = "Approved" Then
                            Dim vSQLCmd As New SymeTra("EXEC pfAcApprovalSupPurchaseOrderM_SetApprovalFlow_Approve_Auto @DocumentNumber#s, @AcUserID#s, @DocumentApprovalRemark#s")
                            vSQLCmd.SetParameter("DocumentNumber", vItemRow.Item("AcApprovalSupPurchaseOrderMID"))
                            vSQLCmd.SetParameter("AcUserID", "PROCESS MANAGER", True)
                            vSQLCmd.SetParameter("DocumentApprovalRemark", "", True)
                            vSQLCmd.ExecuteNonQueryCommand(myConnection)

                            'Get Generated Document No
                            Dim dtRv As DataTable = New DataTable
                            ' Reads back the purchase order that the approve procedure produced.
                            ' If no row comes back, Rows(0) throws after the approval has already
                            ' run, and the inner Catch records the message.
                            Dim strSQLCmd As String = "SELECT AcSupPurchaseOrderMID FROM AcApprovalSupPurchaseOrderM
	                                            WHERE AcApprovalSupPurchaseOrderMID = @DocumentNo"
                            Using vCmd As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(strSQLCmd, myConnection)
                                vCmd.SelectCommand.Parameters.AddWithValue("@DocumentNo", vItemRow.Item("AcApprovalSupPurchaseOrderMID"))
                                vCmd.Fill(dtRv)
                            End Using

                            ' The first successful row fixes the label. Later rows of any action
                            ' just add ", id", so an Approved row PO1 followed by a Rejected
                            ' approval A2 gives "Success Generate Document No: PO1, A2".
                            If String.IsNullOrEmpty(SuccessfulGenDocumentNo) Then
                                SuccessfulGenDocumentNo = "Success Generate Document No: " & dtRv.Rows(0)("AcSupPurchaseOrderMID").ToString()
                            Else
                                SuccessfulGenDocumentNo += ", " & dtRv.Rows(0)("AcSupPurchaseOrderMID").ToString()
                            End If
                        ElseIf vItemRow.Item("AutoApprovalAction") = "Rejected" Then
                            Dim vSQLCmd As New SymeTra("EXEC pfAcApprovalSupPurchaseOrderM_SetApprovalFlow_Reject_Auto @DocumentNumber#s, @AcUserID#s, @DocumentApprovalRemark#s")
                            vSQLCmd.SetParameter("DocumentNumber", vItemRow.Item("AcApprovalSupPurchaseOrderMID"))
                            vSQLCmd.SetParameter("AcUserID", "PROCESS MANAGER", True)
                            vSQLCmd.SetParameter("DocumentApprovalRemark", "", True)
                            vSQLCmd.ExecuteNonQueryCommand(myConnection)

                            If String.IsNullOrEmpty(SuccessfulGenDocumentNo) Then
                                ' Reject, cancel and expire report the approval record's own id,
                                ' because no new document number is read back for them.
                                SuccessfulGenDocumentNo = "Rejected Document No: " & vItemRow.Item("AcApprovalSupPurchaseOrderMID").ToString()
                            Else
                                SuccessfulGenDocumentNo += ", " & vItemRow.Item("AcApprovalSupPurchaseOrderMID").ToString()
                            End If
                        ElseIf vItemRow.Item("AutoApprovalAction") = "Canceled" Then
                            Dim vSQLCmd As New SymeTra("EXEC pfAcApprovalSupPurchaseOrderM_SetApprovalFlow_Cancel_Auto @DocumentNumber#s, @AcUserID#s, @DocumentApprovalRemark#s")
                            vSQLCmd.SetParameter("DocumentNumber", vItemRow.Item("AcApprovalSupPurchaseOrderMID"))
                            vSQLCmd.SetParameter("AcUserID", "PROCESS MANAGER", True)
                            vSQLCmd.SetParameter("DocumentApprovalRemark", "", True)
                            vSQLCmd.ExecuteNonQueryCommand(myConnection)

                            If String.IsNullOrEmpty(SuccessfulGenDocumentNo) Then
                                SuccessfulGenDocumentNo = "Created Cancelled Document No: " & vItemRow.Item("AcApprovalSupPurchaseOrderMID").ToString()
                            Else
                                SuccessfulGenDocumentNo += ", " & vItemRow.Item("AcApprovalSupPurchaseOrderMID").ToString()
                            End If
                        ElseIf vItemRow.Item("AutoApprovalAction") = "Expired" Then
                            Dim vSQLCmd As New SymeTra("EXEC pfAcApprovalSupPurchaseOrderM_SetApprovalFlow_Expired_Auto @DocumentNumber#s, @AcUserID#s, @DocumentApprovalRemark#s")
                            vSQLCmd.SetParameter("DocumentNumber", vItemRow.Item("AcApprovalSupPurchaseOrderMID"))
                            vSQLCmd.SetParameter("AcUserID", "PROCESS MANAGER", True)
                            vSQLCmd.SetParameter("DocumentApprovalRemark", "", True)
                            vSQLCmd.ExecuteNonQueryCommand(myConnection)

                            If String.IsNullOrEmpty(SuccessfulGenDocumentNo) Then
                                SuccessfulGenDocumentNo = "Created Expired Document No: " & vItemRow.Item("AcApprovalSupPurchaseOrderMID").ToString()
                            Else
                                SuccessfulGenDocumentNo += ", " & vItemRow.Item("AcApprovalSupPurchaseOrderMID").ToString()
                            End If
                        Else
                            DoAddLog("Auto approval skipped: Wrong Action")
                        End If

                    Catch ex As Exception
                        ' A failing row is logged and the loop moves on, so one bad order does not
                        ' stop the rest.
                        SyncErrorLog.AppendLine(ex.Message)
                        Continue For
                    End Try
                Next
            Else
                DoAddLog("Auto approval skipped: 0 Record")
            End If

        Catch ex As Exception
            ' Reached when opening the connection or fetching the due orders fails; no rows are
            ' processed then.
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Runs on success or failure. It closes the connection, forces the bar to 100 of 100
            ' and logs the summary, which is just a blank line if nothing succeeded.
            myConnection.Close()
            pbarMaster.Properties.Maximum = 100
            pbarMaster.Position = 100
            lblProgress.Text = "Process Completed"
            Application.DoEvents()

            DoAddLog(SuccessfulGenDocumentNo)
        End Try

    End Sub


#Region "Progress Bar"

    ''' <summary>
    ''' Writes one line to the memo when one is assigned. It uses Invoke to move onto the memo's UI
    ''' thread when called from another thread, and otherwise does nothing.
    ''' </summary>
    Protected Sub DoAddLog(ByVal paramLog As String)
        If mmProcessLog IsNot Nothing Then
            If mmProcessLog.InvokeRequired = True Then
                mmProcessLog.Invoke(New MethodInvoker(Sub() mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbNewLine))))
            Else
                mmProcessLog.MaskBox.AppendText(String.Format("{0}{1}", paramLog, vbNewLine))
            End If
        End If
    End Sub

#End Region

End Class
