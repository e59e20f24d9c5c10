Imports System.Data.SqlClient
Imports DevExpress.XtraEditors

''' <summary>
''' Adds terms missing from the accounting system and updates the description and days of existing
''' ones.
''' </summary>
Public Class SQLAccountingTaskRun_Upload_Term
    Inherits SQLAccountingTaskBase

    ''' <summary>
    ''' Only forwards to the base implementation and adds no behavior of its own.
    ''' </summary>
    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SQLAccountingTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' This task ID is later passed to the select procedure as AcSQLAccTaskID.
        MyBase.AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_UPLOAD_TERM
    End Sub

    ''' <summary>
    ''' Works in two phases: it reads the terms to send into a DataTable, then writes each row
    ''' through the COM server's Terms business object. If the read fails, the table stays empty, so
    ''' the upload loop runs zero times and only the Failed status and logged message remain.
    ''' </summary>
    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dt As New DataTable
        Dim cn As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            cn.Open()

            Using da As New SqlDataAdapter("pfSyncSQLAccAcTermSelect", cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is in seconds, so this allows ten minutes.
                da.SelectCommand.CommandTimeout = 600
                With da.SelectCommand.Parameters
                    .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                    .AddWithValue("AcSQLAccTaskID", Me.AcSQLAccTaskID)
                    .AddWithValue("IsUpdateOnly", "Y") ' "Y|N"
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                    da.Fill(dt)
                End With
            End Using

        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Closing in Finally releases the connection even when Fill throws.
            cn.Close()
        End Try

        ' There is no per-row Try, so one failing term stops the terms after it.
        Try
            SetProgressText("Upload Terms...")
            Dim cnt As Integer = 0
            Dim totcnt As Integer = dt.Rows.Count
            ' With 3 rows the maximum is 3, and each pass adds one, so the bar reaches 3 on the
            ' last row.
            pbarMaster.Properties.Maximum = totcnt
            pbarMaster.Position = 0

            For Each dr As DataRow In dt.Rows
                cnt += 1
                SetProgressText(String.Format("Upload Terms [{0} / {1}]...", cnt.ToString(), totcnt.ToString()))
                pbarMaster.Position += 1
                ' Lets the UI repaint the progress text and bar between rows.
                Application.DoEvents()

                Dim MyBizObj = MyComServer.BizObjects.Find("Terms")
                Dim MyDataSet = MyBizObj.DataSets.Find("MainDataSet")

                Dim Code As String = dr("AcTermID").ToString
                Dim Description As String = dr("AcTermDesc").ToString
                ' Throws if TermDays is null, which ends the loop.
                Dim TermDay As Integer = Convert.ToInt32(dr("TermDays"))

                ' DBNull means no term with this code exists yet.
                Dim KeyByRef = MyBizObj.FindKeyByRef("Code", Code)

                If IsDBNull(KeyByRef) Then

                    Call MyBizObj.[New]()
                    MyDataSet.FindField("Code").value = Code
                    MyDataSet.FindField("Description").value = Description
                    MyDataSet.FindField("TermDay").value = TermDay
                    ' Active is set only on creation, so an update leaves the existing status
                    ' unchanged.
                    MyDataSet.FindField("IsActive").value = "T"
                Else
                    ' The found key selects the record, Open loads it, and Edit switches it to
                    ' edit mode; fields are set only after these steps.
                    MyBizObj.Params.Find("Code").Value = KeyByRef
                    MyBizObj.Open()
                    MyBizObj.Edit()
                    MyDataSet.FindField("Description").value = Description
                    MyDataSet.FindField("TermDay").value = TermDay
                End If

                ' Save writes either the new record or the edit. If it throws, close is skipped
                ' and the remaining rows are not sent.
                Call MyBizObj.Save()
                MyBizObj.close()

            Next

        Catch ex As Exception
            ' Rows saved before the error stay saved even though the task is marked Failed.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        End Try

    End Sub

End Class
